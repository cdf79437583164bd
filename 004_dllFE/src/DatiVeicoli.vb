''' <summary>
''' Two string fields, Data and TotalePercorso, written as child elements.
''' </summary>
Public Class DatiVeicoli
    Public Data As String
    Public TotalePercorso As String
End Class
