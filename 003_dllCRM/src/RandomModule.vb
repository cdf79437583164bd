Module RandomModule
    'Variable rnd obbligatoriamente fuori dalle funzioni e dichiarata qui'
    Private rnd As Random = Nothing


    ''' <summary>
    ''' Per inizializzare il generatore random all'randomizzazione... su vb6 = Randomized
    ''' </summary>
    Private Sub RandomizeTimer()
        Dim newSeed As Integer
        newSeed = CLng(DateTime.Now.TimeOfDay.TotalMilliseconds) And &H7FFFFFFF
        rnd = New Random(newSeed)

    End Sub
    ''' <summary>
    ''' Seeded lazily on first call; the upper bound is exclusive, so with the default offset of 1,
    ''' n = 6 returns 1 to 6.
    ''' </summary>
    Public Function GetNumeroCasuale(ByVal n As Integer, Optional ByVal offSet As Integer = 1) As Integer
        If rnd Is Nothing Then RandomizeTimer()
        Return rnd.Next(1, n + offSet)

    End Function

End Module
