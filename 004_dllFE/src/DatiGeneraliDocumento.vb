' Document header data for XmlSerializer. Amounts, dates and codes are strings written as given,
' nested objects become child elements, and the two lists repeat without wrappers.
Imports System.Xml.Serialization

Public Class DatiGeneraliDocumento
    Public TipoDocumento As String
    Public Divisa As String
    Public Data As String
    Public Numero As String
    Public DatiRitenuta As DatiRitenuta
    Public DatiBollo As DatiBollo
    <XmlElement()>
    Public DatiCassaPrevidenziale As List(Of DatiCassaPrevidenziale)
    <XmlElement()>
    Public ScontoMaggiorazione As List(Of ScontoMaggiorazione)
    Public ImportoTotaleDocumento As String
    Public Arrotondamento As String
    Public Causale As String
    Public Art73 As String
End Class
