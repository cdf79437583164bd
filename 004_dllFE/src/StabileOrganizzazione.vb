''' <summary>
''' Six public string fields with no trimming or length limits; Provincia starts as Nothing.
''' </summary>
Public Class StabileOrganizzazione
    Public Indirizzo As String
    Public NumeroCivico As String
    Public CAP As String
    Public Comune As String
    Public Provincia As String = Nothing
    Public Nazione As String
End Class
