' A reference record like the purchase-order one. Unset Nothing fields drop out of the output.
Imports System.Xml.Serialization
Public Class DatiRicezione
    ''' <summary>
    ''' Each string in the list becomes its own RiferimentoNumeroLinea element.
    ''' </summary>
    <XmlElement("RiferimentoNumeroLinea")>
    Public RiferimentoNumeroLinea As List(Of String) = Nothing
    Public IdDocumento As String
    Public Data As String = Nothing
    Public NumItem As String = Nothing
    Public CodiceCommessaConvenzione As String = Nothing
    Public CodiceCUP As String = Nothing
    Public CodiceCIG As String = Nothing
End Class
