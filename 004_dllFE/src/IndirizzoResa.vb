' Plain classes describing an electronic invoice as an XML tree, written and read with
' XmlSerializer. FatturaElettronica is the root, with a versione attribute, one header and one
' body, and each nested public field becomes a child element of the same name. Only the two
' identifier classes check their values, in property setters.
Imports System.Xml.Serialization

Public Class IndirizzoResa
        Public Indirizzo As String
        Public NumeroCivico As String
        Public CAP As String
        Public Comune As String
        ''' <summary>
        ''' Left as Nothing, so no Provincia element is written unless it is assigned.
        ''' </summary>
        Public Provincia As String = Nothing
        Public Nazione As String
    End Class

    <Serializable()> Public Class FatturaElettronica
        <XmlAttributeAttribute("versione")> Public versione As String
        Public FatturaElettronicaHeader As FatturaElettronicaHeader
        Public FatturaElettronicaBody As FatturaElettronicaBody
    End Class

    Public Class FatturaElettronicaHeader
        Public DatiTrasmissione As DatiTrasmissione
        Public CedentePrestatore As CedentePrestatore
        Public RappresentanteFiscale As RappresentanteFiscale
        Public CessionarioCommittente As CessionarioCommittente
        Public TerzoIntermediarioOSoggettoEmittente As TerzoIntermediarioOSoggettoEmittente
        Public SoggettoEmittente As String 'TZ
    End Class

    Public Class FatturaElettronicaBody
        Public DatiGenerali As DatiGenerali
        Public DatiBeniServizi As DatiBeniServizi
        Public DatiVeicoli As DatiVeicoli
        ''' <summary>
        ''' Without a wrapper element, each DatiPagamento item is written as a repeated sibling
        ''' directly inside the body, and Allegati below works the same way.
        ''' </summary>
        <XmlElement>
        Public DatiPagamento As List(Of DatiPagamento)
        <XmlElement>
        Public Allegati As List(Of Allegati)
    End Class

    Public Class FatturaPrincipale
        Public NumeroFatturaPrincipale As String
        Public DataFatturaPrincipale As String
    End Class

    Public Class IdFiscaleIVA
        ''' <summary>
        ''' Defaults to "IT", and the setter replaces it only with a value of exactly two
        ''' characters, silently ignoring any other length.
        ''' </summary>
        Private vIdPaese As String = "IT"
        Private vIdCodice As String = Nothing

        Public Property IdPaese As String
            Get
                Return vIdPaese
            End Get
            Set(value As String)
                ' A Nothing value throws here, because Length is read before any check.
                If value.Length = 2 Then
                    vIdPaese = value
                End If
            End Set
        End Property

        Public Property IdCodice As String
            Get
                Return vIdCodice
            End Get

            Set(value As String)
                ' The limit is tested on the trimmed text but the cut is taken from the original,
                ' so leading spaces count among the 28 kept characters.
                If value.Trim.Length > 28 Then
                    vIdCodice = value.Substring(0, 28)
                Else
                    vIdCodice = value
                End If
            End Set
        End Property
    End Class

    Public Class IdTrasmittente
        Private vIdPaese As String = "IT"
        Private vIdCodice As String


        Public Property IdPaese As String
            Get
                Return vIdPaese
            End Get
            Set(value As String)
                If value.Length = 2 Then
                    vIdPaese = value
                End If

            End Set
        End Property

        Public Property IdCodice As String
            Get
                Return vIdCodice
            End Get

            Set(value As String)
                ' Stored as given, without the 28-character cap that IdFiscaleIVA applies.
                vIdCodice = value

            End Set
        End Property
    End Class

    Public Class IscrizioneREA
        Public Ufficio As String
        Public NumeroREA As String
        Public CapitaleSociale As String
        Public SocioUnico As String
        Public StatoLiquidazione As String
    End Class
