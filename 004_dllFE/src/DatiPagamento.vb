' Payment terms string, plus DettaglioPagamento elements repeated with no wrapper.
Imports System.Xml.Serialization

Public Class DatiPagamento
    Public CondizioniPagamento As String
    <XmlElement()>
    Public DettaglioPagamento As List(Of DettaglioPagamento)
End Class
