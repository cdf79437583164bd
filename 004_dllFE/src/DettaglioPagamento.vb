''' <summary>
''' One instalment. Dates are yyyy-MM-dd strings and the amount uses "." as the decimal point;
''' fields left Nothing are omitted from the XML.
''' </summary>
Public Class DettaglioPagamento
    Public ModalitaPagamento As String
    Public DataRiferimentoTerminiPagamento As String
    Public DataScadenzaPagamento As String
    Public ImportoPagamento As String
    Public DataLimitePagamentoAnticipato As String
    Public DataDecorrenzaPenale As String
End Class
