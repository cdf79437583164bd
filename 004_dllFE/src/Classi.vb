' Defines the data classes that XmlSerializer turns into invoice XML: party classes such as
' CedentePrestatore and CessionarioCommittente, their registry data, linked documents, stamp duty,
' pension fund, goods lines and attachments. Classes nest by holding each other as public fields
' or properties, so building a document means filling an object tree from the party classes down
' to Anagrafica. Setters in Anagrafica, Allegati and DatiAnagraficiTerzoIntermediario clean input
' on assignment by trimming, truncating or blanking out-of-range values, while the other members
' store what they are given. Reference members left as Nothing are omitted from the serialized
' output.
Imports System.Xml.Serialization
#Region "Informazioni"

#Region "Classi per i dati informativi"
''' <summary>
''' Name block shared by the party classes. Every setter returns Nothing for Nothing input and
''' otherwise trims surrounding whitespace before applying its rule, so a stored value never has
''' leading or trailing spaces.
''' </summary>
Public Class Anagrafica
    Private vDenominazione As String
    Private vNome As String
    Private vCognome As String
    Private vTitolo As String
    Private vCodEORI As String

    Public Property Denominazione As String
        Get
            Return vDenominazione
        End Get
        Set(value As String)
            If IsNothing(value) Then
                vDenominazione = Nothing
            Else
                ' Trimming happens before the length check, so padding never counts toward the 80
                ' limit: "  Alfa Beta  " is stored as "Alfa Beta".
                Dim temp As String = value.Trim()
                ' Longer text is cut, not rejected: a 95-character trimmed value keeps its first
                ' 80 characters and silently loses the last 15.
                If temp.Length > 80 Then
                    ''riduco la stringa
                    vDenominazione = temp.Substring(0, 80)
                Else
                    vDenominazione = temp
                End If
            End If
        End Set
    End Property
    Public Property Nome As String
        Get
            Return vNome
        End Get
        Set(value As String)
            If IsNothing(value) Then
                vNome = Nothing
            Else
                Dim temp As String = value.Trim()
                ' Same trim-then-cut rule as Denominazione, with the 60-character limit that Nome
                ' and Cognome share.
                If temp.Length > 60 Then
                    ''riduco la stringa
                    vNome = temp.Substring(0, 60)
                Else
                    vNome = temp
                End If
            End If
        End Set
    End Property
    Public Property Cognome As String
        Get
            Return vCognome
        End Get
        Set(value As String)
            If IsNothing(value) Then
                vCognome = Nothing
            Else
                Dim temp As String = value.Trim()
                If temp.Length > 60 Then
                    ''riduco la stringa
                    vCognome = temp.Substring(0, 60)
                Else
                    vCognome = temp
                End If
            End If
        End Set
    End Property
    Public Property Titolo As String
        Get
            Return vTitolo
        End Get
        Set(value As String)
            If IsNothing(value) Then
                vTitolo = Nothing
            Else
                Dim temp As String = value.Trim()
                ' Titolo is capped at 10 characters, so a 12-character title loses its last 2.
                If temp.Length > 10 Then
                    ''riduco la stringa
                    vTitolo = temp.Substring(0, 10)
                Else
                    vTitolo = temp
                End If
            End If
        End Set
    End Property
    Public Property CodEORI As String
        Get
            Return vCodEORI
        End Get
        Set(value As String)
            If IsNothing(value) Then
                vCodEORI = Nothing
            Else
                Dim temp As String = value.Trim()
                ' Unlike the other setters, an out-of-range value is discarded rather than cut:
                ' only trimmed lengths 13 through 17 are kept, so a 12- or 18-character code
                ' leaves CodEORI as Nothing and the element is left out of the output.
                If temp.Length < 13 Or temp.Length > 17 Then
                    ''stringa ritorna null
                    vCodEORI = Nothing
                Else
                    vCodEORI = temp
                End If
            End If
        End Set
    End Property

End Class

''' <summary>
''' Plain fields with no checks: values are stored and serialized exactly as assigned, so any length
''' or format rule has to be applied by the caller.
''' </summary>
Public Class DatiAnagrafici
    Public IdFiscaleIVA As IdFiscaleIVA
    Public CodiceFiscale As String
    Public Anagrafica As Anagrafica
    Public AlboProfessionale As String
    Public ProvinciaAlbo As String
    Public NumeroIscrizioneAlbo As String
    Public DataIscrizioneAlbo As String
    Public RegimeFiscale As String
End Class

''' <summary>
''' Unlike DatiAnagrafici, this class normalizes CodiceFiscale on assignment; IdFiscaleIVA and
''' Anagrafica are auto-implemented properties that store whatever is assigned.
''' </summary>
Public Class DatiAnagraficiTerzoIntermediario
    Private vIdFiscaleIVA As IdFiscaleIVA
    Private vCodiceFiscale As String
    Private vAnagrafica As Anagrafica

    Public Property IdFiscaleIVA As IdFiscaleIVA
    Public Property CodiceFiscale As String
        Get
            Return vCodiceFiscale
        End Get
        Set(value As String)
            If IsNothing(value) Then
                vCodiceFiscale = Nothing
                Exit Property
            End If
            Dim temp As String = value.Trim()
            ' Replace removes every space, interior ones included, so "AB 12" becomes "AB12";
            ' other interior whitespace such as tabs is left in place and still counts toward the
            ' length.
            While InStr(temp, " ") > 0
                temp = Replace(temp, " ", "")
            End While

            ' Only 11 to 16 characters are accepted once spaces are gone, a company's 11 or a
            ' person's 16. For example, "AB 123 456 789 01" becomes 13 characters and is kept.
            If temp.Length >= 11 And temp.Length <= 16 Then
                vCodiceFiscale = temp
            Else
                ' A rejected value is stored as an empty string, not Nothing, so it still
                ' serializes as an empty element; only a Nothing input leaves the property Nothing
                ' and drops the element.
                vCodiceFiscale = ""
            End If
        End Set
    End Property
    Public Property Anagrafica As Anagrafica
End Class

''' <summary>
''' Has the same fields as DatiAnagrafici and likewise applies no checks.
''' </summary>
Public Class DatiAnagraficiVettore
    Public IdFiscaleIVA As IdFiscaleIVA
    Public CodiceFiscale As String
    Public Anagrafica As Anagrafica
    Public AlboProfessionale As String
    Public ProvinciaAlbo As String
    Public NumeroIscrizioneAlbo As String
    Public DataIscrizioneAlbo As String
    Public RegimeFiscale As String
End Class

Public Class ContattiTrasmittente
    Public Telefono As String
    Public Email As String
End Class
#End Region

#Region "Classi collegate a DatiGeneraliDocumento"
Public Class DatiFattureCollegate
    ''' <summary>
    ''' XmlElement on a list writes each string as its own sibling RiferimentoNumeroLinea element
    ''' with no wrapper; the Nothing default writes none.
    ''' </summary>
    <XmlElement(ElementName:="RiferimentoNumeroLinea")>
    Public RiferimentoNumeroLinea As List(Of String) = Nothing
    Public IdDocumento As String
    Public Data As String = Nothing
    Public NumItem As String = Nothing
    Public CodiceCommessaConvenzione As String = Nothing
    Public CodiceCUP As String = Nothing
    Public CodiceCIG As String = Nothing
End Class

Public Class DatiContratto
    ''' <summary>
    ''' Same list serialization as in DatiFattureCollegate.
    ''' </summary>
    <XmlElement(ElementName:="RiferimentoNumeroLinea")>
    Public RiferimentoNumeroLinea As List(Of String) = Nothing
    Public IdDocumento As String
    Public Data As String = Nothing
    Public NumItem As String = Nothing
    Public CodiceCommessaConvenzione As String = Nothing
    Public CodiceCUP As String = Nothing
    Public CodiceCIG As String = Nothing
End Class

Public Class DatiConvenzione
    ''' <summary>
    ''' Same list serialization as in DatiFattureCollegate.
    ''' </summary>
    <XmlElement(ElementName:="RiferimentoNumeroLinea")>
    Public RiferimentoNumeroLinea As List(Of String) = Nothing
    Public IdDocumento As String
    Public Data As String = Nothing
    Public NumItem As String = Nothing
    Public CodiceCommessaConvenzione As String = Nothing
    Public CodiceCUP As String = Nothing
    Public CodiceCIG As String = Nothing
End Class

Public Class DatiDDT
    ''' <summary>
    ''' This auto-implemented list starts as Nothing, so callers must create it before adding line
    ''' references; each entry serializes as a separate element.
    ''' </summary>
    <XmlElement(ElementName:="RiferimentoNumeroLinea")>
    Public Property RiferimentoNumeroLinea As List(Of String)
    Public NumeroDDT As String
    Public DataDDT As String
End Class

Public Class DatiBollo
    ''' <summary>
    ''' Defaults to "SI", so every new DatiBollo writes BolloVirtuale unless the caller changes or
    ''' clears it; NumeroBollo starts as Nothing and is left out.
    ''' </summary>
    Public BolloVirtuale As String = "SI"
    Public NumeroBollo As String = Nothing
    Public ImportoBollo As String
End Class

''' <summary>
''' All amounts and rates are strings, so the number format, including decimal separator and digit
''' count, is exactly what the caller supplies.
''' </summary>
Public Class DatiCassaPrevidenziale
    Public TipoCassa As String
    Public AlCassa As String
    Public ImportoContributoCassa As String
    Public ImponibileCassa As String
    Public AliquotaIVA As String
    Public Ritenuta As String
    Public Natura As String
    Public RiferimentoAmministrazione As String
End Class
#End Region

#Region "Classi collegate a DatiBeniServizi"
Public Class DatiBeniServizi
    ''' <summary>
    ''' XmlElement without a name keeps the property name and writes each list item as a repeated
    ''' element directly under DatiBeniServizi, with no wrapping list element.
    ''' </summary>
    <XmlElement()>
    Public Property DettaglioLinee As List(Of DettaglioLinee)
    <XmlElement()>
    Public Property DatiRiepilogo As List(Of DatiRiepilogo)
End Class

Public Class CodiceArticolo
    Public CodiceTipo As String
    Public CodiceValore As String
End Class

#End Region

#Region "Classi collegate a DatiDocumento"
''' <summary>
''' These setters truncate like Anagrafica but do not trim, so surrounding spaces are kept and count
''' toward the limit: a 65-character name with 5 leading spaces keeps those spaces and loses its
''' last 5 characters.
''' </summary>
Public Class Allegati
    Private vNomeAttachment As String
    Private vAlgoritmoCompressione As String
    Private vFormatoAttachment As String
    Private vDescrizioneAttachment As String
    Private vAttachment As String

    Public Property NomeAttachment As String
        Get
            Return vNomeAttachment
        End Get
        Set(value As String)
            If IsNothing(value) Then
                vNomeAttachment = Nothing

            Else
                If value.Length <= 60 Then
                    vNomeAttachment = value
                Else
                    vNomeAttachment = value.Substring(0, 60)
                End If

            End If
        End Set
    End Property
    Public Property AlgoritmoCompressione As String
        Get
            Return vAlgoritmoCompressione
        End Get
        Set(value As String)
            If IsNothing(value) Then
                vAlgoritmoCompressione = Nothing

            Else
                If value.Length <= 10 Then
                    vAlgoritmoCompressione = value
                Else
                    vAlgoritmoCompressione = value.Substring(0, 10)
                End If

            End If
        End Set
    End Property
    Public Property FormatoAttachment As String
        Get
            Return vFormatoAttachment
        End Get
        Set(value As String)
            If IsNothing(value) Then
                vFormatoAttachment = Nothing

            Else
                If value.Length <= 10 Then
                    vFormatoAttachment = value
                Else
                    vFormatoAttachment = value.Substring(0, 10)
                End If

            End If
        End Set
    End Property
    Public Property DescrizioneAttachment As String
        Get
            Return vDescrizioneAttachment
        End Get
        Set(value As String)
            If IsNothing(value) Then
                vDescrizioneAttachment = Nothing

            Else
                If value.Length <= 100 Then
                    vDescrizioneAttachment = value
                Else
                    vDescrizioneAttachment = value.Substring(0, 100)
                End If

            End If
        End Set
    End Property
    ''' <summary>
    ''' Attachment has no length limit or check; it stores the content exactly as given.
    ''' </summary>
    Public Property Attachment As String

End Class

''' <summary>
''' The reference fields default to Nothing, so only those the caller sets appear in the output.
''' </summary>
Public Class AltriDatiGestionali
    Public TipoDato As String
    Public RiferimentoTesto As String = Nothing
    Public RiferimentoNumero As String = Nothing
    Public RiferimentoData As String = Nothing
End Class
#End Region

#Region "Classi collegate a DatiOrdineAcquisto"

#End Region

#Region "Classi collegate a FatturePrincipale"
#End Region

#End Region

#Region "Soggetti"

#Region "CedentePrestatore"
''' <summary>
''' Top-level holder for one party; any nested object left as Nothing is omitted, so a part such as
''' StabileOrganizzazione is skipped simply by not assigning it.
''' </summary>
Public Class CedentePrestatore
    Public DatiAnagrafici As DatiAnagrafici
    Public Sede As Sede
    Public StabileOrganizzazione As StabileOrganizzazione
    Public IscrizioneREA As IscrizioneREA
    Public Contatti As Contatti
    Public RiferimentoAmministrazione As String

End Class

Public Class Contatti
    Public Telefono As String
    Public Fax As String
    Public Email As String
End Class
#End Region

#Region "CessionarioCommittente"
Public Class CessionarioCommittente
    Public DatiAnagrafici As DatiAnagrafici
    Public Sede As Sede
    Public StabileOrganizzazione As StabileOrganizzazione
    Public RappresentanteFiscale As RappresentanteFiscale

End Class
#End Region

#Region "TerzoIntermediarioOSoggettoEmittente"
Partial Public Class TerzoIntermediarioOSoggettoEmittente
    Public DatiAnagraficiTerzoIntermediario As DatiAnagraficiTerzoIntermediario

    ''' <summary>
    ''' Builds and returns a new object; it neither reads nor changes the instance it is called on,
    ''' so any existing instance can be used to call it.
    ''' </summary>
    Public Function getObj(id As String, denom As String) As TerzoIntermediarioOSoggettoEmittente
        Dim oC As New TerzoIntermediarioOSoggettoEmittente
        With oC
            .DatiAnagraficiTerzoIntermediario = New DatiAnagraficiTerzoIntermediario
            .DatiAnagraficiTerzoIntermediario.IdFiscaleIVA = New IdFiscaleIVA
            .DatiAnagraficiTerzoIntermediario.IdFiscaleIVA.IdPaese = "abcde"
            ' The id is passed on unchanged by this method.
            .DatiAnagraficiTerzoIntermediario.IdFiscaleIVA.IdCodice = id
            ' This passes through the CodiceFiscale setter and ends up as an empty string, because
            ' a length of 0 fails the 11 to 16 range.
            .DatiAnagraficiTerzoIntermediario.CodiceFiscale = ""
            .DatiAnagraficiTerzoIntermediario.Anagrafica = New Anagrafica
            ' Goes through the Denominazione setter, so denom is trimmed and cut to 80 characters,
            ' and a Nothing denom leaves Denominazione as Nothing.
            .DatiAnagraficiTerzoIntermediario.Anagrafica.Denominazione = denom
        End With

        Return oC
    End Function
End Class

#End Region

#End Region

#Region "DatiTrasporto"
Public Class DatiCosegnaTrasporto
    ''' <summary>
    ''' The explicit element names match the field names, so renaming a field does not change the
    ''' XML.
    ''' </summary>
    <XmlElement("CodiceEORI")>
    Public CodiceEORI As String

    <XmlElement("SedeResa")>
    Public SedeResa As IndirizzoResa
End Class

#End Region
