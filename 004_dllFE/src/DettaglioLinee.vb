' A line item exposed as properties for XmlSerializer. Descrizione is the exception: its setter
' rewrites the text before storing it. AltriDatiGestionali repeats as sibling elements with no
' wrapper.
Imports System.Xml.Serialization

Public Class DettaglioLinee
    Public Property NumeroLinea As String
    Public Property TipoCessionePrestazione As String
    Public Property CodiceArticolo As CodiceArticolo
    ''' <summary>
    ''' Backing field for Descrizione. The getter returns exactly what the setter left here.
    ''' </summary>
    Dim vDescrizione As String
    Public Property Descrizione As String
        Get
            Return vDescrizione
        End Get
        Set(value As String)

            vDescrizione = value
            ' The replacements run in order on the stored copy. For example, "Prezzo <10€>" is
            ' stored as "Prezzo (10euro)", so the getter returns no angle brackets or euro signs.
            vDescrizione = Replace(vDescrizione, "<", "(")
            vDescrizione = Replace(vDescrizione, ">", ")")
            vDescrizione = Replace(vDescrizione, "€", "euro")
        End Set
    End Property

    Public Property Quantita As String
    Public Property UnitaMisura As String
    Public Property DataInizioPeriodo As String
    Public Property DataFinePeriodo As String
    Public Property PrezzoUnitario As String
    Public Property ScontoMaggiorazione As ScontoMaggiorazione
    Public Property PrezzoTotale As String
    Public Property AliquotaIVA As String
    Public Property Ritenuta As String
    Public Property Natura As String
    Public Property RiferimentoAmministrazione As String
    <XmlElement()>
    Public Property AltriDatiGestionali As List(Of AltriDatiGestionali)

End Class
