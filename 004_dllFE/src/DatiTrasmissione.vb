''' <summary>
''' Transmission header fields written as child elements. PECDestinatario starts as Nothing, so it
''' is left out unless it is set.
''' </summary>
Public Class DatiTrasmissione
    Public IdTrasmittente As IdTrasmittente
    Public ProgressivoInvio As String
    Public FormatoTrasmissione As String
    Public CodiceDestinatario As String
    Public ContattiTrasmittente As ContattiTrasmittente

    Public PECDestinatario As String = Nothing
End Class
