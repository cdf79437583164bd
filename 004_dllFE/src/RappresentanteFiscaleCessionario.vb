''' <summary>
''' Plain data holder: one IdFiscaleIVA and three public string fields, with no validation.
''' </summary>
Public Class RappresentanteFiscaleCessionario
    Public IdFiscaleIVA As IdFiscaleIVA
    Public Denominazione As String
    Public Nome As String
    Public Cognome As String

End Class
