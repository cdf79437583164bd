' Plain fields that XmlSerializer writes as child elements of one block. Single objects nest as
' one element each. Lists marked XmlElement repeat as sibling elements with no wrapper.
Imports System.Xml.Serialization

Public Class DatiGenerali
    Public DatiGeneraliDocumento As DatiGeneraliDocumento
    <XmlElement()>
    Public DatiOrdineAcquisto As List(Of DatiOrdineAcquisto)
    <XmlElement()>
    Public DatiContratto As List(Of DatiContratto)
    <XmlElement()>
    Public DatiConvenzione As List(Of DatiConvenzione)
    <XmlElement()>
    Public DatiRicezione As List(Of DatiRicezione)
    <XmlElement()>
    Public DatiFattureCollegate As List(Of DatiFattureCollegate)
    Public DatiSAL As DatiSAL
    <XmlElement()>
    Public DatiDDT As List(Of DatiDDT)
    ''' <summary>
    ''' The element name comes from the field name, so this is written as DatiTrasporto and not
    ''' under its type's name.
    ''' </summary>
    Public DatiTrasporto As DatiCosegnaTrasporto
    Public FatturaPrincipale As FatturaPrincipale
End Class
