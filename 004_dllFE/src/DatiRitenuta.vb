''' <summary>
''' Withholding values kept as strings and written as four child elements.
''' </summary>
Public Class DatiRitenuta
    Public TipoRitenuta As String
    Public ImportoRitenuta As String
    Public AliquotaRitenuta As String
    Public CausalePagamento As String
End Class
