''' <summary>
''' A single-string holder written as one RiferimentoFase child element.
''' </summary>
Public Class DatiSAL
    Public RiferimentoFase As String
End Class
