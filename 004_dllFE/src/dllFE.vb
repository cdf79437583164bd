' Exposes to COM clients a toolkit for electronic invoices modelled by the FatturaElettronica
' object tree. Helper methods add child items to the tree's lists, creating each list on first
' use, and find or create related-document, DDT and linked-invoice entries keyed by document
' number. WriteFatturaPE serializes a finished tree to an XML file with a fixed namespace and
' prefixes, then SchemaLocation reopens that file to stamp the schema location on the root
' element. LoadFE goes the other way: it first extracts the signed content when the file is a .p7m
' envelope, and returns a tree that the Get* readers flatten into disconnected ADODB recordsets
' for lines, VAT summaries, payments and DDTs. Further Get* methods return fixed code tables as
' recordsets whose rows carry the format versions each code applies to. The only state held
' between calls is the chosen format version and two per-invoice fields that IniFE resets.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.X509.Store
Imports BouncyCastle = Org.BouncyCastle


''' <summary>
''' The three GUIDs given to ComClass repeat ClassId, InterfaceId and EventsId below, so a change to
''' one must be made in both places.
''' </summary>
<ComClass("D470C01B-EBCC-41BB-B93B-1F6DAA1D0DD3", "3A413B21-41C1-433F-ACEC-E45EEB60AE0E", "0F99B558-3C65-478D-8A22-8DC1D677BBF5")>
Public Class dllFE
#Region "COM GUIDs"
    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "D470C01B-EBCC-41BB-B93B-1F6DAA1D0DD3"
    Public Const InterfaceId As String = "3A413B21-41C1-433F-ACEC-E45EEB60AE0E"
    Public Const EventsId As String = "0F99B558-3C65-478D-8A22-8DC1D677BBF5"
#End Region

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    ' 
    Protected Enum FEVers
        ''' <summary>
        ''' Format versions the class can be set to. FEVersion maps them to and from their textual
        ''' form.
        ''' </summary>
        V121
        V130
    End Enum
    ''' <summary>
    ''' Cleared by IniFE. Within this class no other method sets it.
    ''' </summary>
    Private errore As Boolean
    ''' <summary>
    ''' Cleared to Nothing by IniFE, which lets each invoice start without the previous one's
    ''' transmission data.
    ''' </summary>
    Private vDatiTrasmissione As DatiTrasmissione
    ''' <summary>
    ''' Starts at V121, so a new instance reports "1.2.1" until FEVersion is assigned.
    ''' </summary>
    Private vFEVersion As FEVers = FEVers.V121
    ''' <summary>
    ''' Cached text form of vFEVersion. It is filled only by SetFEVersion, which is why both the
    ''' constructor and the FEVersion setter call it after changing the enum.
    ''' </summary>
    Private FEVersString As String

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Without this call FEVersString would stay Nothing, and reading FEVersion before any
        ' assignment would return Nothing instead of "1.2.1".
        SetFEVersion()
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Converts the enum to the string the FEVersion getter returns. Any value outside the two
    ''' known members falls back to "1.2.1", the same default the setter uses.
    ''' </summary>
    Private Sub SetFEVersion()
        Select Case vFEVersion
            Case FEVers.V121
                FEVersString = "1.2.1"
            Case FEVers.V130
                FEVersString = "1.3"
            Case Else
                FEVersString = "1.2.1"
        End Select
    End Sub
    Sub CreaFE(path As String)
        MsgBox("path:" & path)
    End Sub
    ''' <summary>
    ''' Resets the per-invoice fields before a new invoice is built. The chosen format version is
    ''' deliberately left as it is.
    ''' </summary>
    Sub IniFE()
        errore = False
        vDatiTrasmissione = Nothing
    End Sub
    ''' <summary>
    ''' Accepts loosely written versions and normalises them. Setting "1.3.0" selects V130, and
    ''' reading the property back then gives "1.3". Any unknown text, such as "2.0" or "", silently
    ''' selects 1.2.1. WriteFatturaPE does not read this property: the version it writes comes from
    ''' FormatoTrasmissione, and its namespace is fixed.
    ''' </summary>
    Public Property FEVersion As String
        Get
            Return FEVersString
        End Get
        Set(value As String)
            Select Case value
                Case "1.2.1"
                    vFEVersion = FEVers.V121
                Case "1.3", "1.3.0"
                    vFEVersion = FEVers.V130
                Case Else
                    vFEVersion = FEVers.V121
            End Select
            ' Refreshes the cached string so that the getter reflects the new choice at once.
            SetFEVersion()
        End Set
    End Property
    ''' <summary>
    ''' Appends a discount or surcharge to the document's general data. The list is created on the
    ''' first call, so the caller never has to initialise it. Duplicates are not checked, and the
    ''' same object added twice appears twice.
    ''' </summary>
    Sub AddScontoMagg2DatiGeneraliDocumento(DatiGeneraliDocumento As DatiGeneraliDocumento, ScontoMagg As ScontoMaggiorazione)
        If IsNothing(DatiGeneraliDocumento.ScontoMaggiorazione) Then DatiGeneraliDocumento.ScontoMaggiorazione = New List(Of ScontoMaggiorazione)
        DatiGeneraliDocumento.ScontoMaggiorazione.Add(ScontoMagg)
    End Sub
    ''' <summary>
    ''' Returns the very line it was given, so a COM client can add the line and keep filling in its
    ''' fields through the returned reference. Those edits show in the list because the same object
    ''' is stored there.
    ''' </summary>
    Function AddDettaglioLinee2DatiBeniServizi(DatiBeniServizi As DatiBeniServizi, linea As DettaglioLinee) As DettaglioLinee
        If IsNothing(DatiBeniServizi.DettaglioLinee) Then DatiBeniServizi.DettaglioLinee = New List(Of DettaglioLinee)
        DatiBeniServizi.DettaglioLinee.Add(linea)
        Return linea
    End Function
    ''' <summary>
    ''' Gives 0 when the list was never created. The result is a Short, so a list of more than 32767
    ''' lines would not fit, and the conversion throws an OverflowException.
    ''' </summary>
    Function DatiBeniServiziLineeCount(DatiBeniServizi As DatiBeniServizi) As Short
        If IsNothing(DatiBeniServizi.DettaglioLinee) Then Return 0
        Return DatiBeniServizi.DettaglioLinee.Count
    End Function
    ''' <summary>
    ''' The index is zero-based, so the first line is index 0 and not its NumeroLinea. An index at
    ''' or past the count throws ArgumentOutOfRangeException. Nothing is returned only when no line
    ''' has ever been added.
    ''' </summary>
    Function DatiBeniServiziGetLinea(DatiBeniServizi As DatiBeniServizi, index As Short) As DettaglioLinee
        If IsNothing(DatiBeniServizi.DettaglioLinee) Then Return Nothing
        Return DatiBeniServizi.DettaglioLinee(index)
    End Function
    ''' <summary>
    ''' Appends a VAT summary block. The list is created on first use, in the same way as the line
    ''' list.
    ''' </summary>
    Sub AddDatiRiepilogo2DatiBeniServizi(DatiBeniServizi As DatiBeniServizi, riepilogo As DatiRiepilogo)
        If IsNothing(DatiBeniServizi.DatiRiepilogo) Then DatiBeniServizi.DatiRiepilogo = New List(Of DatiRiepilogo)
        DatiBeniServizi.DatiRiepilogo.Add(riepilogo)
    End Sub
    ''' <summary>
    ''' Attaches extra management data to a single line. That line's list is created on the first
    ''' call.
    ''' </summary>
    Sub AddAltriDatiGestionali2DettaglioLinee(linea As DettaglioLinee, AltriDatiGestionali As AltriDatiGestionali)
        If IsNothing(linea.AltriDatiGestionali) Then linea.AltriDatiGestionali = New List(Of AltriDatiGestionali)
        linea.AltriDatiGestionali.Add(AltriDatiGestionali)
    End Sub
    ''' <summary>
    ''' Routes a related-document reference to one of five find-or-create helpers: 1 goes to
    ''' purchase orders, 2 to contracts, 3 to conventions, 4 to receipts and 5 to linked invoices.
    ''' Any other code adds nothing and raises no error.
    ''' </summary>
    Sub AddCorrelati(DatiGenerali As DatiGenerali, vTipoDocC As Integer, IDDocumento As String, JSonRighe As String, Data As String, NumItem As String, CodiceCommessaConvenzione As String, CodiceCUP As String, CodiceCIG As String)
        Select Case vTipoDocC
            Case 1 ' ORDINE ACQUISTO
                AddOrdineAcquisto(DatiGenerali, IDDocumento, JSonRighe, Data, NumItem, CodiceCommessaConvenzione, CodiceCUP, CodiceCIG)
            Case 2 'CONTRATTO
                AddContratto(DatiGenerali, IDDocumento, JSonRighe, Data, NumItem, CodiceCommessaConvenzione, CodiceCUP, CodiceCIG)
            Case 3 'CONVENZIONE
                AddConvenzione(DatiGenerali, IDDocumento, JSonRighe, Data, NumItem, CodiceCommessaConvenzione, CodiceCUP, CodiceCIG)
            Case 4 'RICEZIONE
                AddRicezione(DatiGenerali, IDDocumento, JSonRighe, Data, NumItem, CodiceCommessaConvenzione, CodiceCUP, CodiceCIG)
            Case 5 'FATTURE COLLEGATE
                AddFattureCollegate(DatiGenerali, IDDocumento, JSonRighe, Data, NumItem, CodiceCommessaConvenzione, CodiceCUP, CodiceCIG)
        End Select
    End Sub
    ''' <summary>
    ''' Adds a linked-invoice reference unless an entry with the same IdDocumento already exists. If
    ''' one exists, the call changes nothing: the new date, codes and line numbers are discarded and
    ''' not merged.
    ''' </summary>
    Sub AddFattureCollegate(DatiGenerali As DatiGenerali, IDDocumento As String, JSonRighe As String, Data As String, NumItem As String, CodiceCommessaConvenzione As String, CodiceCUP As String, CodiceCIG As String)
        If IsNothing(DatiGenerali.DatiFattureCollegate) Then DatiGenerali.DatiFattureCollegate = New List(Of DatiFattureCollegate)
        Dim tmp As DatiFattureCollegate
        Try
            ' First throws InvalidOperationException when no entry matches, and that exception is
            ' what sends control into the Catch block that creates the entry. Any other exception
            ' raised by the query also leads to creation. A match is kept in tmp and not otherwise
            ' used.
            tmp = (From p In DatiGenerali.DatiFattureCollegate
                   Where p.IdDocumento = IDDocumento
                   ).First
        Catch ex As Exception
            Dim curr As New DatiFattureCollegate
            curr.IdDocumento = IDDocumento
            ' An empty string means the value was not supplied, so that field keeps whatever the
            ' new object holds by default instead of being set to "".
            If Data <> "" Then curr.Data = Data
            If NumItem <> "" Then curr.NumItem = NumItem
            If CodiceCommessaConvenzione <> "" Then curr.CodiceCommessaConvenzione = CodiceCommessaConvenzione
            If CodiceCUP <> "" Then curr.CodiceCUP = CodiceCUP
            If CodiceCIG <> "" Then curr.CodiceCIG = CodiceCIG
            ' JSonRighe must be a JSON array of strings. For example, ["1","4"] gives two line
            ' references, "1" and "4". Malformed JSON throws from inside the Catch block, so that
            ' error reaches the caller and no entry is added.
            Dim ListRighe As List(Of String) = JsonConvert.DeserializeObject(Of List(Of String))(JSonRighe)
            ' If the JSON text is null, the list is Nothing and this loop throws, which also
            ' leaves the entry out. An empty array [] leaves RiferimentoNumeroLinea as Nothing.
            For Each riga As String In ListRighe
                If IsNothing(curr.RiferimentoNumeroLinea) Then curr.RiferimentoNumeroLinea = New List(Of String)
                curr.RiferimentoNumeroLinea.Add(riga)
            Next
            ' The entry is added only after every field is filled, so a failure part way through
            ' leaves the collection unchanged.
            DatiGenerali.DatiFattureCollegate.Add(curr)
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same find-or-create rules as AddFattureCollegate, applied to receipt references
    ''' in DatiRicezione.
    ''' </summary>
    Sub AddRicezione(DatiGenerali As DatiGenerali, IDDocumento As String, JSonRighe As String, Data As String, NumItem As String, CodiceCommessaConvenzione As String, CodiceCUP As String, CodiceCIG As String)
        If IsNothing(DatiGenerali.DatiRicezione) Then DatiGenerali.DatiRicezione = New List(Of DatiRicezione)
        Dim tmp As DatiRicezione
        Try
            tmp = (From p In DatiGenerali.DatiRicezione
                   Where p.IdDocumento = IDDocumento
                   ).First
        Catch ex As Exception
            Dim curr As New DatiRicezione
            curr.IdDocumento = IDDocumento
            If Data <> "" Then curr.Data = Data
            If NumItem <> "" Then curr.NumItem = NumItem
            If CodiceCommessaConvenzione <> "" Then curr.CodiceCommessaConvenzione = CodiceCommessaConvenzione
            If CodiceCUP <> "" Then curr.CodiceCUP = CodiceCUP
            If CodiceCIG <> "" Then curr.CodiceCIG = CodiceCIG
            Dim ListRighe As List(Of String) = JsonConvert.DeserializeObject(Of List(Of String))(JSonRighe)
            For Each riga As String In ListRighe
                If IsNothing(curr.RiferimentoNumeroLinea) Then curr.RiferimentoNumeroLinea = New List(Of String)
                curr.RiferimentoNumeroLinea.Add(riga)
            Next
            DatiGenerali.DatiRicezione.Add(curr)
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same find-or-create rules as AddFattureCollegate, applied to convention
    ''' references in DatiConvenzione.
    ''' </summary>
    Sub AddConvenzione(DatiGenerali As DatiGenerali, IDDocumento As String, JSonRighe As String, Data As String, NumItem As String, CodiceCommessaConvenzione As String, CodiceCUP As String, CodiceCIG As String)
        If IsNothing(DatiGenerali.DatiConvenzione) Then DatiGenerali.DatiConvenzione = New List(Of DatiConvenzione)
        Dim tmp As DatiConvenzione
        Try
            tmp = (From p In DatiGenerali.DatiConvenzione
                   Where p.IdDocumento = IDDocumento
                   ).First
        Catch ex As Exception
            Dim curr As New DatiConvenzione
            curr.IdDocumento = IDDocumento
            If Data <> "" Then curr.Data = Data
            If NumItem <> "" Then curr.NumItem = NumItem
            If CodiceCommessaConvenzione <> "" Then curr.CodiceCommessaConvenzione = CodiceCommessaConvenzione
            If CodiceCUP <> "" Then curr.CodiceCUP = CodiceCUP
            If CodiceCIG <> "" Then curr.CodiceCIG = CodiceCIG
            Dim ListRighe As List(Of String) = JsonConvert.DeserializeObject(Of List(Of String))(JSonRighe)
            For Each riga As String In ListRighe
                If IsNothing(curr.RiferimentoNumeroLinea) Then curr.RiferimentoNumeroLinea = New List(Of String)
                curr.RiferimentoNumeroLinea.Add(riga)
            Next
            DatiGenerali.DatiConvenzione.Add(curr)
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same find-or-create rules as AddFattureCollegate, applied to contract references
    ''' in DatiContratto.
    ''' </summary>
    Sub AddContratto(DatiGenerali As DatiGenerali, IDDocumento As String, JSonRighe As String, Data As String, NumItem As String, CodiceCommessaConvenzione As String, CodiceCUP As String, CodiceCIG As String)
        If IsNothing(DatiGenerali.DatiContratto) Then DatiGenerali.DatiContratto = New List(Of DatiContratto)
        Dim tmp As DatiContratto
        Try
            tmp = (From p In DatiGenerali.DatiContratto
                   Where p.IdDocumento = IDDocumento
                   ).First
        Catch ex As Exception
            Dim curr As New DatiContratto
            curr.IdDocumento = IDDocumento
            If Data <> "" Then curr.Data = Data
            If NumItem <> "" Then curr.NumItem = NumItem
            If CodiceCommessaConvenzione <> "" Then curr.CodiceCommessaConvenzione = CodiceCommessaConvenzione
            If CodiceCUP <> "" Then curr.CodiceCUP = CodiceCUP
            If CodiceCIG <> "" Then curr.CodiceCIG = CodiceCIG
            Dim ListRighe As List(Of String) = JsonConvert.DeserializeObject(Of List(Of String))(JSonRighe)
            For Each riga As String In ListRighe
                If IsNothing(curr.RiferimentoNumeroLinea) Then curr.RiferimentoNumeroLinea = New List(Of String)
                curr.RiferimentoNumeroLinea.Add(riga)
            Next
            DatiGenerali.DatiContratto.Add(curr)
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same find-or-create rules as AddFattureCollegate, applied to purchase-order
    ''' references in DatiOrdineAcquisto.
    ''' </summary>
    Sub AddOrdineAcquisto(DatiGenerali As DatiGenerali, IDDocumento As String, JSonRighe As String, Data As String, NumItem As String, CodiceCommessaConvenzione As String, CodiceCUP As String, CodiceCIG As String)
        If IsNothing(DatiGenerali.DatiOrdineAcquisto) Then DatiGenerali.DatiOrdineAcquisto = New List(Of DatiOrdineAcquisto)
        Dim tmp As DatiOrdineAcquisto
        Try
            tmp = (From p In DatiGenerali.DatiOrdineAcquisto
                   Where p.IdDocumento = IDDocumento
                   ).First
        Catch ex As Exception
            Dim curr As New DatiOrdineAcquisto
            curr.IdDocumento = IDDocumento
            If Data <> "" Then curr.Data = Data
            If NumItem <> "" Then curr.NumItem = NumItem
            If CodiceCommessaConvenzione <> "" Then curr.CodiceCommessaConvenzione = CodiceCommessaConvenzione
            If CodiceCUP <> "" Then curr.CodiceCUP = CodiceCUP
            If CodiceCIG <> "" Then curr.CodiceCIG = CodiceCIG
            Dim ListRighe As List(Of String) = JsonConvert.DeserializeObject(Of List(Of String))(JSonRighe)
            For Each riga As String In ListRighe
                If IsNothing(curr.RiferimentoNumeroLinea) Then curr.RiferimentoNumeroLinea = New List(Of String)
                curr.RiferimentoNumeroLinea.Add(riga)
            Next
            DatiGenerali.DatiOrdineAcquisto.Add(curr)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike AddFattureCollegate, repeated calls for the same invoice number accumulate line
    ''' references on the existing entry. This lets one call be made per invoice line. Repeating the
    ''' same Riga stores it twice.
    ''' </summary>
    Sub AddDatiFattureCollegate(DatiGenerali As DatiGenerali, NumeroFatt As String, DataFatt As String, Riga As String)
        If IsNothing(DatiGenerali.DatiFattureCollegate) Then DatiGenerali.DatiFattureCollegate = New List(Of DatiFattureCollegate)
        Dim tmp As DatiFattureCollegate
        Try
            tmp = (From p In DatiGenerali.DatiFattureCollegate
                   Where p.IdDocumento = NumeroFatt
                   ).First
            ' Riga is compared as a number. "3" is added, while "", "0" or a negative value adds no
            ' line reference.
            If Val(Riga) > 0 Then
                If IsNothing(tmp.RiferimentoNumeroLinea) Then tmp.RiferimentoNumeroLinea = New List(Of String)
                tmp.RiferimentoNumeroLinea.Add(Riga)
            End If
        Catch ex As Exception
            ' Reached when no entry has IdDocumento equal to NumeroFatt, through the exception
            ' that First throws.
            Dim nuovo = New DatiFattureCollegate()
            nuovo.IdDocumento = NumeroFatt
            ' The date is stored even when it is empty. An existing entry keeps its first date,
            ' and later DataFatt values are ignored.
            nuovo.Data = DataFatt
            ' Val reads the leading number but the raw text is stored. Riga "12abc" passes the
            ' test as 12, and "12abc" is what is added.
            If Val(Riga) > 0 Then
                nuovo.RiferimentoNumeroLinea = New List(Of String)
                nuovo.RiferimentoNumeroLinea.Add(Riga)
            End If
            DatiGenerali.DatiFattureCollegate.Add(nuovo)
        End Try
    End Sub
    ''' <summary>
    ''' Groups line references by DDT number, in the same way AddDatiFattureCollegate groups them by
    ''' invoice number. Only NumeroDDT is compared, so two DDTs with the same number but different
    ''' dates share one entry, and the first date wins.
    ''' </summary>
    Sub AddDatiDDT(DatiGenerali As DatiGenerali, NumeroDDT As String, DataDDT As String, Riga As String)
        If IsNothing(DatiGenerali.DatiDDT) Then DatiGenerali.DatiDDT = New List(Of DatiDDT)
        Dim tmp As DatiDDT
        Try
            tmp = (From p In DatiGenerali.DatiDDT
                   Where p.NumeroDDT = NumeroDDT
                   ).First
            ' A Riga of "" or "0" adds the DDT without line references. GetListaDDTDett reads such
            ' a DDT as covering every invoice line.
            If Val(Riga) > 0 Then
                If IsNothing(tmp.RiferimentoNumeroLinea) Then tmp.RiferimentoNumeroLinea = New List(Of String)
                tmp.RiferimentoNumeroLinea.Add(Riga)
            End If
        Catch ex As Exception
            Dim nuovo = New DatiDDT()
            nuovo.NumeroDDT = NumeroDDT
            nuovo.DataDDT = DataDDT
            If Val(Riga) > 0 Then
                nuovo.RiferimentoNumeroLinea = New List(Of String)
                nuovo.RiferimentoNumeroLinea.Add(Riga)
            End If
            DatiGenerali.DatiDDT.Add(nuovo)
        End Try
    End Sub
    ''' <summary>
    ''' Appends a payment block to the body. The list is created on first use.
    ''' </summary>
    Sub AddDatoPagamento2Body(body As FatturaElettronicaBody, DatoPagamento As DatiPagamento)
        If IsNothing(body.DatiPagamento) Then body.DatiPagamento = New List(Of DatiPagamento)
        body.DatiPagamento.Add(DatoPagamento)
    End Sub
    ''' <summary>
    ''' Gives 0 when the list was never created. Like DatiBeniServiziLineeCount, it returns a Short.
    ''' </summary>
    Function GetDatiPagamentoLenght(body As FatturaElettronicaBody) As Short
        If IsNothing(body.DatiPagamento) Then Return 0
        Return body.DatiPagamento.Count
    End Function

    ''' <summary>
    ''' Embeds a file as a Base64 attachment. A path that does not exist adds nothing and raises no
    ''' error.
    ''' </summary>
    Sub AddAttachment(body As FatturaElettronicaBody, vFileName As String, vNomeAttachment As String)
        If IO.File.Exists(vFileName) Then
            If IsNothing(body.Allegati) Then body.Allegati = New List(Of Allegati)
            Dim tmp = New Allegati
            ' FormatoAttachment gets the lowercased extension without its leading dot, the form
            ' GetAttachment matches. For example, "C:\Doc\Offer.PDF" gives "pdf".
            tmp.FormatoAttachment = IO.Path.GetExtension(vFileName).ToLower.TrimStart("."c)
            tmp.NomeAttachment = vNomeAttachment
            ' A failed read, for example on a file still held open by another process, is retried
            ' every 100 ms. The loop ends only when a read succeeds, so the call blocks until
            ' then.
            Dim bRetry As Boolean = True
            Dim bytes As Byte() = Nothing
            While bRetry
                Try
                    bytes = IO.File.ReadAllBytes(vFileName)
                    bRetry = False
                Catch ert As Exception
                    System.Threading.Thread.Sleep(100)
                End Try
            End While
            ' Base64 turns every 3 bytes into 4 characters. A 300,000-byte PDF therefore becomes
            ' 400,000 characters in the XML.
            tmp.Attachment = Convert.ToBase64String(bytes)
            body.Allegati.Add(tmp)
        End If
    End Sub
    Sub AddDettaglioPagamento2DatiPagamento(DatiPagamento As DatiPagamento, DettaglioPagamento As DettaglioPagamento)
        If IsNothing(DatiPagamento.DettaglioPagamento) Then DatiPagamento.DettaglioPagamento = New List(Of DettaglioPagamento)
        DatiPagamento.DettaglioPagamento.Add(DettaglioPagamento)
    End Sub

    ''' <summary>
    ''' Appends a social-security fund block to the document's general data. The list is created on
    ''' first use.
    ''' </summary>
    Sub AddDatiCassaPrevidenziale(datiGeneraliDocumento As DatiGeneraliDocumento, datiCassaPrevidenziale As DatiCassaPrevidenziale)
        If IsNothing(datiGeneraliDocumento.DatiCassaPrevidenziale) Then
            datiGeneraliDocumento.DatiCassaPrevidenziale = New List(Of DatiCassaPrevidenziale)
        End If
        datiGeneraliDocumento.DatiCassaPrevidenziale.Add(datiCassaPrevidenziale)

    End Sub

    ''' <summary>
    ''' Serializes the invoice tree to FilePath and then adds the schema location. Every failure
    ''' ends in a critical message box instead of an exception, so the caller cannot tell success
    ''' from failure. After a failure the file may be missing or only partly written.
    ''' </summary>
    Public Sub WriteFatturaPE(FilePath As String, nodoPrincipale As FatturaElettronica)
        Try

            ' This namespace is fixed whatever FEVersion holds. It becomes both the root's
            ' namespace and the "p" prefix below.
            Dim vNameSpace As String = "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2"
            Dim attrOverrides As New XmlAttributeOverrides()
            ' Puts the root element in the invoice namespace, whatever namespace the class itself
            ' declares.
            attrOverrides.Add(GetType(FatturaElettronica), New XmlAttributes() With {
                .XmlRoot = New XmlRootAttribute With {
                    .Namespace = vNameSpace
                }
            })
            ' Header and body are forced into no namespace. Since the invoice namespace is bound
            ' only to the "p" prefix and never declared as the default namespace, only the root is
            ' written with p: and its children appear unprefixed.
            Dim myAttrsProl = New XmlAttributes
            myAttrsProl.XmlElements.Add(New XmlElementAttribute With {
                .Namespace = ""
            })
            attrOverrides.Add(GetType(FatturaElettronica), "FatturaElettronicaHeader", myAttrsProl)
            attrOverrides.Add(GetType(FatturaElettronica), "FatturaElettronicaBody", myAttrsProl)
            ' The root's versione attribute is copied from FormatoTrasmissione just before
            ' writing. The tree must therefore already contain the header and DatiTrasmissione, or
            ' this line throws and the message box is shown.
            nodoPrincipale.versione = nodoPrincipale.FatturaElettronicaHeader.DatiTrasmissione.FormatoTrasmissione
            Dim vSerializer As New XmlSerializer(nodoPrincipale.GetType(), attrOverrides)
            ' Fixes the prefixes used in the output: xsi for the schema-instance namespace, which
            ' SchemaLocation relies on later, p for the invoice and ds for XML signatures.
            Dim xmlNameSpace = New XmlSerializerNamespaces()
            xmlNameSpace.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance")
            xmlNameSpace.Add("p", vNameSpace)
            xmlNameSpace.Add("ds", "http://www.w3.org/2000/09/xmldsig#")
            ' File.Delete does nothing when the file is absent, and deleting first makes sure no
            ' leftover content from a longer earlier file survives.
            IO.File.Delete(FilePath)
            Dim s As System.IO.FileStream = IO.File.Create(FilePath)
            Try
                ' UTF8Encoding created with no arguments writes no byte order mark.
                vSerializer.Serialize(New IO.StreamWriter(s, New UTF8Encoding()), nodoPrincipale, xmlNameSpace)
            Finally
                ' The stream must be closed before SchemaLocation reloads the file from disk.
                ' Otherwise the reload could see incomplete content or find the file locked.
                s.Close()
            End Try
            ' Runs inside the same Try, so a failure to reload or save the file also ends in the
            ' message box.
            SchemaLocation(FilePath)
        Catch ex As Exception
            MsgBox("dllFE Error:" & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the invoice tree read from an XML or .p7m file, or Nothing when extraction, parsing
    ''' or deserialization fails. Message boxes appear only while a debugger is attached, so a
    ''' normal caller must test the result for Nothing.
    ''' </summary>
    Public Function LoadFE(vFileName As String) As FatturaElettronica
        Dim nomeFile As String = vFileName
        Dim Estensione As String = IO.Path.GetExtension(vFileName).ToLower
        ' The extension is compared after lowercasing, so ".P7M" is accepted as well. The file
        ' actually parsed is then the extracted copy, and it is left on disk afterwards.
        If Estensione = ".p7m" Then
            nomeFile = GetP7MDecryptedFile(vFileName)
            If nomeFile = "" Then Return Nothing
        End If

        Dim tmp As FatturaElettronica = Nothing
        Dim vNameSpace As String = "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2"

        Try
            Dim XmlD As New XmlDocument
            ' With no resolver set, DTDs and external entities referenced by the file are not
            ' fetched while it loads.
            XmlD.XmlResolver = Nothing
            XmlD.Load(nomeFile)
            Dim pe = XmlD.DocumentElement
            ' This first pass only reads the root's namespace. That lets deserialization accept
            ' files whose root uses a namespace other than the one WriteFatturaPE writes.
            vNameSpace = pe.NamespaceURI
        Catch ex As Exception
            If System.Diagnostics.Debugger.IsAttached Then MsgBox(Err.Description)
            Return Nothing
        End Try

        Try
            ' These are the same overrides as in WriteFatturaPE, but the root namespace is the one
            ' read from the file. Header and body must still be unqualified for them to be
            ' recognised.
            Dim attrOverrides As New XmlAttributeOverrides()
            attrOverrides.Add(GetType(FatturaElettronica), New XmlAttributes() With {
                .XmlRoot = New XmlRootAttribute With {
                    .Namespace = vNameSpace
                }
            })
            Dim myAttrsProl = New XmlAttributes
            myAttrsProl.XmlElements.Add(New XmlElementAttribute With {
                .Namespace = ""
            })
            attrOverrides.Add(GetType(FatturaElettronica), "FatturaElettronicaHeader", myAttrsProl)
            attrOverrides.Add(GetType(FatturaElettronica), "FatturaElettronicaBody", myAttrsProl)
            Dim XmlS As New XmlSerializer(GetType(FatturaElettronica), attrOverrides)
            ' The file is opened a second time, because the XmlDocument above served only to find
            ' the namespace.
            Dim sReader = New IO.StreamReader(nomeFile)
            Try
                ' Deserialize returns Object, and the assignment converts it to
                ' FatturaElettronica.
                tmp = XmlS.Deserialize(sReader)
            Finally
                sReader.Close()
            End Try

        Catch ex As Exception
            If System.Diagnostics.Debugger.IsAttached Then MsgBox(ex.Message)
            Return Nothing

        End Try
        Return tmp
    End Function
    ''' <summary>
    ''' Reopens the file just written and adds an xsi:schemaLocation attribute to its root, pairing
    ''' the invoice namespace with the location of its schema. The file is then saved over itself.
    ''' </summary>
    Private Sub SchemaLocation(path As String)
        Dim vSchemaLocation As String
        Dim doc = New XmlDocument()
        ' PreserveWhitespace keeps the serializer's indentation and line breaks unchanged when the
        ' document is saved back.
        doc.PreserveWhitespace = True
        doc.Load(path)
        vSchemaLocation = "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2 http://www.fatturapa.gov.it/export/fatturazione/sdi/fatturapa/v1.2/Schema_del_file_xml_FatturaPA_versione_1.2.xsd"
        Dim attr As XmlAttribute

        ' The attribute uses the same xsi prefix and namespace that WriteFatturaPE declared, so no
        ' second declaration is added to the root.
        attr = doc.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
        attr.Value = vSchemaLocation
        doc.DocumentElement.SetAttributeNode(attr)
        doc.Save(path)
    End Sub
    ''' <summary>
    ''' A new open recordset for a code table: id, code, description and the versions of the
    ''' format that the code is valid in (last and first; "" for no limit).
    ''' </summary>
    Private Function GetRecordset() As ADODB.Recordset
        ' The recordset is built in memory and opened with no connection, so it lives only as long
        ' as the caller holds it. Codice allows 10 characters and Descrizione 526.
        GetRecordset = New ADODB.Recordset()
        With GetRecordset
            .Fields.Append("ID", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("Codice", ADODB.DataTypeEnum.adVarChar, 10)
            .Fields.Append("Descrizione", ADODB.DataTypeEnum.adVarChar, 526)
            .Fields.Append("VersioneFine", ADODB.DataTypeEnum.adVarChar, 10)
            .Fields.Append("VersioneInizio", ADODB.DataTypeEnum.adVarChar, 10)
            .Open()
        End With
    End Function
    ''' <summary>
    ''' Appends one row and commits it at once. AddNew followed by Update leaves the new row as the
    ''' current record.
    ''' </summary>
    Private Sub AddData(rs As ADODB.Recordset, id As Integer, code As String, description As String, versioneFine As String, versioneInizio As String)
        With rs
            .AddNew()
            .Fields("ID").Value = id
            .Fields("Codice").Value = code
            .Fields("Descrizione").Value = description
            .Fields("VersioneFine").Value = versioneFine
            .Fields("VersioneInizio").Value = versioneInizio
            .Update()
        End With
    End Sub
    ''' <summary>
    ''' Tax regime codes in the order they are inserted. A blank VersioneFine means the code is
    ''' still valid, and the table is returned unfiltered: neither FEVersion nor any other setting
    ''' removes rows.
    ''' </summary>
    Public Function GetRegimeFiscale() As ADODB.Recordset
        GetRegimeFiscale = GetRecordset()
        AddData(GetRegimeFiscale, 1, "RF01", "Ordinario", "", "1.2.1")
        AddData(GetRegimeFiscale, 2, "RF02", "Contribuenti minimi (art. 1, c.96-117, L. 244/2007)", "", "1.2.1")
        ' Here both bounds are "1.2.1", so RF03 applies only from 1.2.1 through 1.2.1, that is, to
        ' 1.2.1 alone.
        AddData(GetRegimeFiscale, 3, "RF03", "Nuove iniziative produttive (art.13, L. 388/2000)", "1.2.1", "1.2.1")
        AddData(GetRegimeFiscale, 4, "RF04", "Agricoltura e attività connesse e pesca (artt. 34 e 34-bis, D.P.R. 633/1972)", "", "1.2.1")
        AddData(GetRegimeFiscale, 5, "RF05", "Vendita sali e tabacchi (art. 74, c.1, D.P.R. 633/1972)", "", "1.2.1")
        AddData(GetRegimeFiscale, 6, "RF06", "Commercio dei fiammiferi (art. 74, c.1, D.P.R. 633/1972)", "", "1.2.1")
        AddData(GetRegimeFiscale, 7, "RF07", "Editoria (art. 74, c.1, D.P.R. 633/1972)", "", "1.2.1")
        AddData(GetRegimeFiscale, 8, "RF08", "Gestione di servizi di telefonia pubblica (art. 74, c.1,D.P.R. 633/1972)", "", "1.2.1")
        AddData(GetRegimeFiscale, 9, "RF09", "Rivendita di documenti di trasporto pubblico e di sosta (art. 74, c.1, D.P.R. 633/1972)", "", "1.2.1")
        AddData(GetRegimeFiscale, 10, "RF10", "Intrattenimenti, giochi e altre attività di cui alla tariffa allegata al D.P.R. n. 640/72 (art. 74, c.6, D.P.R. 633/1972)", "", "1.2.1")
        AddData(GetRegimeFiscale, 11, "RF11", "Agenzie di viaggi e turismo (art. 74-ter, D.P.R. 633/1972)", "", "1.2.1")
        AddData(GetRegimeFiscale, 12, "RF12", "Agriturismo (art. 5, c.2, L. 413/1991)", "", "1.2.1")
        AddData(GetRegimeFiscale, 13, "RF13", "Vendite a domicilio (art. 25-bis, c.6, D.P.R. 600/1973)", "", "1.2.1")
        AddData(GetRegimeFiscale, 14, "RF14", "Rivendita di beni usati, di oggetti d’arte, d’antiquariato o da collezione (art. 36, D.L. 41/1995)", "", "1.2.1")
        AddData(GetRegimeFiscale, 15, "RF15", "Agenzie di vendite all’asta di oggetti d’arte, antiquariato o da collezione (art. 40-bis, D.L. 41/1995)", "", "1.2.1")
        AddData(GetRegimeFiscale, 16, "RF16", "IVA per cassa P.A. (art. 6, c.5, D.P.R. 633/1972)", "", "1.2.1")
        AddData(GetRegimeFiscale, 17, "RF17", "IVA per cassa (art. 32-bis, D.L. 83/2012)", "", "1.2.1")
        ' RF19 is inserted before RF18, so a caller walking the rows in order sees RF19 first even
        ' though its ID is larger.
        AddData(GetRegimeFiscale, 19, "RF19", "Regime forfettario", "", "1.2.1")
        AddData(GetRegimeFiscale, 18, "RF18", "Altro", "", "1.2.1")
        ' Each code-table method ends by moving to the first row, so the caller can read from the
        ' top without repositioning.
        GetRegimeFiscale.MoveFirst()
    End Function
    ''' <summary>
    ''' Social-security fund codes. Every row is valid from 1.2.1 onward with no end version.
    ''' </summary>
    Public Function GetTipoCassaPrevidenziale() As ADODB.Recordset
        GetTipoCassaPrevidenziale = GetRecordset()
        AddData(GetTipoCassaPrevidenziale, 1, "TC01", "Cassa Nazionale Previdenza e Assistenza Avvocati e Procuratori Legali", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 2, "TC02", "Cassa Previdenza Dottori Commercialisti", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 3, "TC03", "Previdenza e Assistenza Geometri", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 4, "TC04", "Cassa Nazionale Previdenza e Assistenza Ingegneri e Architetti Liberi Professionisti", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 5, "TC05", "Cassa Nazionale del Notariato", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 6, "TC06", "Cassa Nazionale Previdenza e Assistenza Ragionieri e Periti Commerciali", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 7, "TC07", "Ente Nazionale Assistenza Agenti e Rappresentanti di Commercio (ENASARCO)", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 8, "TC08", "Ente Nazionale Previdenza e Assistenza Consulenti del Lavoro (ENPACL)", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 9, "TC09", "Ente Nazionale Previdenza e Assistenza Medici (ENPAM)", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 10, "TC10", "Ente Nazionale Previdenza e Assistenza Farmacisti (ENPAF)", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 11, "TC11", "Ente Nazionale Previdenza e Assistenza Veterinari (ENPAV)", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 12, "TC12", "Ente Nazionale Previdenza e Assistenza Impiegati dell'Agricoltura (ENPAIA)", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 13, "TC13", "Fondo Previdenza Impiegati Imprese di Spedizione e Agenzie Marittime", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 14, "TC14", "Istituto Nazionale Previdenza Giornalisti Italiani (INPGI)", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 15, "TC15", "Opera Nazionale Assistenza Orfani Sanitari Italiani (ONAOSI)", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 16, "TC16", "Cassa Autonoma Assistenza Integrativa Giornalisti Italiani (CASAGIT)", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 17, "TC17", "Ente Previdenza Periti Industriali e Periti Industriali Laureati (EPPI)", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 18, "TC18", "Ente Previdenza e Assistenza Pluricategoriale (EPAP)", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 19, "TC19", "Ente Nazionale Previdenza e Assistenza Biologi (ENPAB)", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 20, "TC20", "Ente Nazionale Previdenza e Assistenza Professione Infermieristica (ENPAPI)", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 21, "TC21", "Ente Nazionale Previdenza e Assistenza Psicologi (ENPAP)", "", "1.2.1")
        AddData(GetTipoCassaPrevidenziale, 22, "TC22", "INPS", "", "1.2.1")
        GetTipoCassaPrevidenziale.MoveFirst()
    End Function
    ''' <summary>
    ''' Document type codes. The ID equals the numeric part of the code, which is why the IDs jump
    ''' from 6 to 16.
    ''' </summary>
    Public Function GetTipoDocumento() As ADODB.Recordset
        GetTipoDocumento = GetRecordset()
        AddData(GetTipoDocumento, 1, "TD01", "Fattura", "", "1.2.1")
        AddData(GetTipoDocumento, 2, "TD02", "Acconto/Anticipo su fattura", "", "1.2.1")
        AddData(GetTipoDocumento, 3, "TD03", "Acconto/Anticipo su parcella", "", "1.2.1")
        AddData(GetTipoDocumento, 4, "TD04", "Nota di Credito", "", "1.2.1")
        AddData(GetTipoDocumento, 5, "TD05", "Nota di Debito", "", "1.2.1")
        AddData(GetTipoDocumento, 6, "TD06", "Parcella", "", "1.2.1")
        ' Codes from TD16 onward carry a start version of "1.3", so a caller working in 1.2.1
        ' would leave them out.
        AddData(GetTipoDocumento, 16, "TD16", "Integr.fattura reverse charge interno", "", "1.3")
        AddData(GetTipoDocumento, 17, "TD17", "Integr./autofattura per acquisto servizi dall'estero", "", "1.3")
        AddData(GetTipoDocumento, 18, "TD18", "Integrazione per acquisto di beni intracomunitari", "", "1.3")
        AddData(GetTipoDocumento, 19, "TD19", "Integrazione/autofattura per acquisto di beni ex art.17 c.2 DPR 633/72", "", "1.3")
        AddData(GetTipoDocumento, 20, "TD20", "Autofattura per regolarizzazione e integrazione delle fatture (ex art.6 c.8 d.lgs. 471/97 o art.46 c.5 D.L. 331/93)", "", "1.3")
        AddData(GetTipoDocumento, 21, "TD21", "Autofattura per splafonamento", "", "1.3")
        AddData(GetTipoDocumento, 22, "TD22", "Estrazione beni da Deposito IVA", "", "1.3")
        AddData(GetTipoDocumento, 23, "TD23", "Estrazione beni da Deposito IVA con versamento dell'IVA", "", "1.3")
        AddData(GetTipoDocumento, 24, "TD24", "Fattura differita di cui all'art. 21, comma 4, lett. a)", "", "1.3")
        AddData(GetTipoDocumento, 25, "TD25", "Fattura differita di cui all'art. 21, comma 4, terzo periodo lett. b)", "", "1.3")
        AddData(GetTipoDocumento, 26, "TD26", "Cessione di beni ammortizzabili e per passaggi interni (ex art.36 DPR 633/72)", "", "1.3")
        AddData(GetTipoDocumento, 27, "TD27", "Fattura per autoconsumo o per cessioni gratuite senza rivalsa", "", "1.3")
        GetTipoDocumento.MoveFirst()

    End Function
    ''' <summary>
    ''' Payment condition codes, all of them valid from 1.2.1 with no end.
    ''' </summary>
    Public Function GetTipoPagamento() As ADODB.Recordset
        GetTipoPagamento = GetRecordset()
        AddData(GetTipoPagamento, 1, "TP01", "Pagamento a rate", "", "1.2.1")
        AddData(GetTipoPagamento, 2, "TP02", "Pagamento completo", "", "1.2.1")
        AddData(GetTipoPagamento, 3, "TP03", "Anticipo", "", "1.2.1")
        GetTipoPagamento.MoveFirst()
    End Function
    ''' <summary>
    ''' Nature codes for operations without VAT. Each ID is the code's digits with the dot removed,
    ''' so "N2.1" becomes 21 and "N6.8" becomes 68.
    ''' </summary>
    Public Function GetNaturaOperazNonImponibili() As ADODB.Recordset
        GetNaturaOperazNonImponibili = GetRecordset()
        AddData(GetNaturaOperazNonImponibili, 1, "N1", "Escluse ex art.15", "", "1.2.1")
        ' N2 has both bounds at "1.2.1", so it applies only to 1.2.1. From 1.3 the N2.x rows that
        ' follow apply instead. N3 and N6 follow the same pattern.
        AddData(GetNaturaOperazNonImponibili, 2, "N2", "Non soggette", "1.2.1", "1.2.1")
        AddData(GetNaturaOperazNonImponibili, 21, "N2.1", "Non soggette ad IVA ai sensi degli artt. da 7 a 7-septies del DPR 633/72", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 22, "N2.2", "Non soggette - altri casi", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 3, "N3", "Non imponibili", "1.2.1", "1.2.1")
        AddData(GetNaturaOperazNonImponibili, 31, "N3.1", "Non imponibili - esportazioni", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 32, "N3.2", "Non imponibili - cessioni intracomunitarie", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 33, "N3.3", "Non imponibili - cessioni verso San Marino", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 34, "N3.4", "Non imponibili - operazioni assimilate alle cessioni all'esportazione", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 35, "N3.5", "Non imponibili - a seguito di dichiarazioni d'intento", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 36, "N3.6", "Non imponibili - altre operazioni che non concorrono alla formazione del plafond", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 4, "N4", "Esenti", "", "1.2.1")
        AddData(GetNaturaOperazNonImponibili, 5, "N5", "Regime del margine / IVA non esposta in fattura", "", "1.2.1")
        AddData(GetNaturaOperazNonImponibili, 6, "N6", "Inversione contabile (reverse charge)", "1.2.1", "1.2.1")
        AddData(GetNaturaOperazNonImponibili, 61, "N6.1", "Inversione contabile - cessione di rottami e altri materiali di recupero", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 62, "N6.2", "Inversione contabile - cessione di oro e argento puro", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 63, "N6.3", "Inversione contabile - subappalto nel settore edile", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 64, "N6.4", "Inversione contabile - cessione di fabbricati", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 65, "N6.5", "Inversione contabile - cessione di telefoni cellulari", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 66, "N6.6", "Inversione contabile - cessione di prodotti elettronici", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 67, "N6.7", "Inversione contabile - prestazioni comparto edile e settori connessi", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 68, "N6.8", "Inversione contabile - operazioni settore energetico", "", "1.3")
        AddData(GetNaturaOperazNonImponibili, 69, "N6.9", "Inversione contabile - altri casi", "", "1.2.1")
        AddData(GetNaturaOperazNonImponibili, 7, "N7", "IVA assolta in altro stato UE", "", "1.2.1")
        GetNaturaOperazNonImponibili.MoveFirst()
    End Function
    ''' <summary>
    ''' Withholding types. RT03 to RT06 start at "1.3", so only RT01 and RT02 apply to 1.2.1.
    ''' </summary>
    Public Function GetTipoRitenuta() As ADODB.Recordset
        GetTipoRitenuta = GetRecordset()
        AddData(GetTipoRitenuta, 1, "RT01", "Ritenuta persone fisiche", "", "1.2.1")
        AddData(GetTipoRitenuta, 2, "RT02", "Ritenuta persone giuridiche", "", "1.2.1")
        AddData(GetTipoRitenuta, 3, "RT03", "Contributo INPS", "", "1.3")
        AddData(GetTipoRitenuta, 4, "RT04", "Contributo ENASARCO", "", "1.3")
        AddData(GetTipoRitenuta, 5, "RT05", "Contributo ENPAM", "", "1.3")
        AddData(GetTipoRitenuta, 6, "RT06", "Altro contributo previdenziale", "", "1.3")
        GetTipoRitenuta.MoveFirst()
    End Function
    ''' <summary>
    ''' Payment reason codes for withholding. The codes are letters and not numbers, so the ID
    ''' column is the only ordinal.
    ''' </summary>
    Public Function GetCausalePagamentoRitenuta() As ADODB.Recordset
        GetCausalePagamentoRitenuta = GetRecordset()
        AddData(GetCausalePagamentoRitenuta, 1, "A", "Prestazioni di lavoro autonomo rientranti nell’esercizio di arte o professione abituale", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 2, "B", "Utilizzazione economica, da parte dell’autore o dell’inventore, di opere dell’ingegno, di brevetti industriali e di processi, formule o informazioni relativi ad esperienze acquisite in campo industriale, commerciale scientifico", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 3, "C", "Utili derivanti da contratti di associazione in partecipazione e da contratti di cointeressenza, quando l’apporto è costituito esclusivamente dalla prestazione di lavoro", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 4, "D", "Utili spettanti ai soci promotori ed ai soci fondatori delle società di capitali", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 5, "E", "Levata di protesti cambiari da parte dei segretari comunali", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 6, "F", "Prestazioni rese dagli sportivi con contratto di lavoro autonomo", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 7, "G", "Indennità corrisposte per la cessazione di attività sportiva professionale", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 8, "H", "Indennità corrisposte per la cessazione dei rapporti di agenzia delle persone fisiche e delle società di persone con esclusione delle somme maturate entro il 31 dicembre 2003, già imputate per competenza e tassate come reddito d’impresa", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 9, "I", "Indennità corrisposte per la cessazione da funzioni notarili", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 10, "L", "Utilizzazione economica, da parte di soggetto diverso dall’autore o dall’inventore, di opere dell’ingegno, di brevetti industriali e di processi, formule e informazioni relativi ad esperienze acquisite in campo industriale, commerciale o scientificoo, che sono percepiti dagli aventi causa a titolo gratuito (ad es. eredi e legatari dell’autore e inventore)", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 11, "M", "Prestazioni di lavoro autonomo non esercitate abitualmente, obblighi di fare, di non fare o permettere", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 12, "N", "Indennità di trasferta, rimborso forfetario di spese, premi e compensi erogati", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 13, "O", "Prestazioni di lavoro autonomo non esercitate abitualmente, obblighi di fare, di non fare o permettere, per le quali non sussiste l’obbligo di iscrizione alla gestione separata (Cir. INPS n. 104/2001)", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 14, "P", "Compensi corrisposti a soggetti non residenti privi di stabile organizzazione per l’uso o la concessione in uso di attrezzature industriali, commerciali o scientifiche che si trovano nel territorio dello Stato ovvero a società svizzere o stabili organizzazioni di società svizzere che possiedono i requisiti di cui all’art. 15, comma 2 dell’Accordo tra la Comunità europea e la Confederazione svizzera del 26 ottobre 2004 (pubblicato in G.U.C.E. del 29 dicembre 2004 n. L385/30)", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 15, "Q", "Provvigioni corrisposte ad agente o rappresentante di commercio monomandatario", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 16, "R", "Provvigioni corrisposte ad agente o rappresentante di commercio plurimandatario", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 17, "S", "Provvigioni corrisposte a commissionario", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 18, "T", "Provvigioni corrisposte a mediatore", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 19, "U", "Provvigioni corrisposte a procacciatore di affari", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 20, "V", "Provvigioni corrisposte a incaricato per le vendite a domicilio; provvigioni corrisposte a incaricato per la vendita porta a porta e per la vendita ambulante di giornali quotidiani e periodici (L. 25 febbraio 1987, n. 67)", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 21, "W", "Corrispettivi erogati nel 2008 per prestazioni relative a contratti d’appalto cui si sono resi applicabili le disposizioni contenute nell’art. 25-ter del D.P.R. n. 600 del 1973", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 22, "X", "Canoni corrisposti nel 2004 da società o enti residenti ovvero da stabili organizzazioni di società estere di cui all’art. 26-quater, comma 1, lett. a) e b) del D.P.R. 600/73, a società o stabili organizzazioni di società, situate in altro stato membro dell’Unione Europea in presenza dei requisiti di cui al citato art. 26-quater, del D.P.R. 600/73, per i quali è stato effettuato, nell’anno 2006, il rimborso della ritenuta ai sensi dell’art. 4 del D.Lgs. 30 maggio 2005 n. 143", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 23, "Y", "Canoni corrisposti dal 1° gennaio 2005 al 26 luglio 2005 da società o enti residenti ovvero da stabili organizzazioni di società estere di cui all’art. 26-quater, comma 1, lett. a) e b) del D.P.R. n. 600 del 1973, a società o stabili organizzazioni di società, situate in altro stato membro dell’Unione Europea in presenza dei requisiti di cui al citato art. 26-quater, del D.P.R. n. 600 del 1973, per i quali è stato effettuato, nell’anno 2006, il rimborso della ritenuta ai sensi dell’art. 4 del D.Lgs. 30 maggio 2005 n. 143", "", "1.2.1")
        AddData(GetCausalePagamentoRitenuta, 24, "Z", "Titolo diverso dai precedenti.", "", "1.2.1")
        ' This row and the ones after it start at "1.3" and complement the single-letter codes
        ' above.
        AddData(GetCausalePagamentoRitenuta, 25, "L1", "Utilizzazione economica di opere dell’ingegno, di brevetti industriali e di processi, formule e informazioni relativi a esperienze acquisite in campo industriale, commerciale o scientifico, che sono percepiti da soggetti che abbiano acquistato a titolo oneroso i diritti alla loro utilizzazione", "", "1.3")
        AddData(GetCausalePagamentoRitenuta, 26, "M1", "Redditi derivanti dall’assunzione di obblighi di fare, di non fare o permettere", "", "1.3")
        AddData(GetCausalePagamentoRitenuta, 27, "M2", "Prestazioni di lavoro autonomo non esercitate abitualmente per le quali sussiste l’obbligo di iscrizione alla Gestione Separata ENPAPI", "", "1.3")
        AddData(GetCausalePagamentoRitenuta, 28, "O1", "Redditi derivanti dall’assunzione di obblighi di fare, di non fare o permettere, per le quali non sussiste l’obbligo di iscrizione alla gestione separata (Circ. INPS n. 104/2001)", "", "1.3")
        AddData(GetCausalePagamentoRitenuta, 29, "V1", "Redditi derivanti da attività commerciali non esercitate abitualmente (ad esempio, provvigioni corrisposte per prestazioni occasionali ad agente o rappresentante di commercio, mediatore, procacciatore d’affari)", "", "1.3")
        AddData(GetCausalePagamentoRitenuta, 24, "ZO", "Titolo diverso dai precedenti.", "", "1.3")
        GetCausalePagamentoRitenuta.MoveFirst()
    End Function
    ''' <summary>
    ''' Codes describing a line as a discount, premium, rebate or accessory expense, all valid from
    ''' 1.2.1.
    ''' </summary>
    Public Function GetTipoCessionePrestazione() As ADODB.Recordset
        GetTipoCessionePrestazione = GetRecordset()
        AddData(GetTipoCessionePrestazione, 1, "SC", "Sconto", "", "1.2.1")
        AddData(GetTipoCessionePrestazione, 2, "PR", "Premio", "", "1.2.1")
        AddData(GetTipoCessionePrestazione, 3, "AB", "Abbuono", "", "1.2.1")
        AddData(GetTipoCessionePrestazione, 4, "AC", "Spesa accessoria", "", "1.2.1")
        GetTipoCessionePrestazione.MoveFirst()
    End Function
    ''' <summary>
    ''' Payment method codes. Only MP23 starts at "1.3". GetDatiPagamento treats MP12 specially.
    ''' </summary>
    Public Function GetModalitaPagamento() As ADODB.Recordset
        GetModalitaPagamento = GetRecordset()
        AddData(GetModalitaPagamento, 1, "MP01", "Contanti", "", "1.2.1")
        AddData(GetModalitaPagamento, 2, "MP02", "Assegno", "", "1.2.1")
        AddData(GetModalitaPagamento, 3, "MP03", "Assegno circolare", "", "1.2.1")
        AddData(GetModalitaPagamento, 4, "MP04", "Contanti presso Tesoreria", "", "1.2.1")
        AddData(GetModalitaPagamento, 5, "MP05", "Bonifico", "", "1.2.1")
        AddData(GetModalitaPagamento, 6, "MP06", "Vaglia cambiario", "", "1.2.1")
        AddData(GetModalitaPagamento, 7, "MP07", "Bollettino bancario", "", "1.2.1")
        AddData(GetModalitaPagamento, 8, "MP08", "Carta di credito", "", "1.2.1")
        AddData(GetModalitaPagamento, 9, "MP09", "RID", "", "1.2.1")
        AddData(GetModalitaPagamento, 10, "MP10", "RID utenze", "", "1.2.1")
        AddData(GetModalitaPagamento, 11, "MP11", "RID veloce", "", "1.2.1")
        AddData(GetModalitaPagamento, 12, "MP12", "Riba", "", "1.2.1")
        AddData(GetModalitaPagamento, 13, "MP13", "MAV", "", "1.2.1")
        AddData(GetModalitaPagamento, 14, "MP14", "Quietanza erario stato", "", "1.2.1")
        AddData(GetModalitaPagamento, 15, "MP15", "Giroconto su conti di contabilità speciale", "", "1.2.1")
        AddData(GetModalitaPagamento, 16, "MP16", "Domiciliazione bancaria", "", "1.2.1")
        AddData(GetModalitaPagamento, 17, "MP17", "Domiciliazione postale", "", "1.2.1")
        AddData(GetModalitaPagamento, 18, "MP18", "Bollettino di c/c postale", "", "1.2.1")
        AddData(GetModalitaPagamento, 19, "MP19", "SEPA Direct Debit", "", "1.2.1")
        AddData(GetModalitaPagamento, 20, "MP20", "SEPA Direct Debit CORE", "", "1.2.1")
        AddData(GetModalitaPagamento, 21, "MP21", "SEPA Direct Debit B2B", "", "1.2.1")
        AddData(GetModalitaPagamento, 22, "MP22", "Trattenuta su somme già riscosse", "", "1.2.1")
        AddData(GetModalitaPagamento, 23, "MP23", "PagoPA", "", "1.3")
        GetModalitaPagamento.MoveFirst()
    End Function
    ''' <summary>
    ''' Two-row table telling whether the company has a single shareholder.
    ''' </summary>
    Public Function GetSocioUnico() As ADODB.Recordset
        GetSocioUnico = GetRecordset()
        AddData(GetSocioUnico, 1, "SU", "Società a socio unico", "", "1.2.1")
        AddData(GetSocioUnico, 2, "SM", "Società NON a socio unico", "", "1.2.1")
        GetSocioUnico.MoveFirst()
    End Function
    ''' <summary>
    ''' Two-row table telling whether the company is in liquidation.
    ''' </summary>
    Public Function GetStatoLiquidazione() As ADODB.Recordset
        GetStatoLiquidazione = GetRecordset()
        AddData(GetStatoLiquidazione, 1, "LS", "Società in stato di liquidazione", "", "1.2.1")
        AddData(GetStatoLiquidazione, 2, "LN", "Società NON in stato di liquidazione", "", "1.2.1")
        GetStatoLiquidazione.MoveFirst()

    End Function
    ''' <summary>
    ''' Chooses between discount and surcharge for a ScontoMaggiorazione entry.
    ''' </summary>
    Public Function GetTipoScontoMaggiorazione() As ADODB.Recordset
        GetTipoScontoMaggiorazione = GetRecordset()
        AddData(GetTipoScontoMaggiorazione, 1, "SC", "Sconto", "", "1.2.1")
        AddData(GetTipoScontoMaggiorazione, 2, "MG", "Maggiorazione", "", "1.2.1")
        GetTipoScontoMaggiorazione.MoveFirst()
    End Function
    ''' <summary>
    ''' Lists the instalments of one payment block with a 1-based running IDScad. A block with no
    ''' DettaglioPagamento list makes the loop throw to the caller, because nothing here catches it.
    ''' </summary>
    Public Function GetScadenze(data As DatiPagamento) As ADODB.Recordset
        GetScadenze = New ADODB.Recordset()

        With GetScadenze
            .Fields.Append("IDScad", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("ModalitaPagamento", ADODB.DataTypeEnum.adVarChar, 4)
            .Fields.Append("DataScadenzaPagamento", ADODB.DataTypeEnum.adDate)
            .Fields.Append("ImportoPagamento", ADODB.DataTypeEnum.adDouble)
            .Open()
        End With
        Dim i As Integer = 0
        Dim curr As DettaglioPagamento
        For Each curr In data.DettaglioPagamento
            With GetScadenze
                .AddNew()
                i += 1
                .Fields("IDScad").Value = i
                ' The field holds 4 characters, enough for codes such as "MP05".
                .Fields("ModalitaPagamento").Value = StrNormalize(curr.ModalitaPagamento)
                ' The date is cut by fixed positions: characters 0-3 are the year, 5-6 the month
                ' and 8-9 the day. A date not written as YYYY-MM-DD either throws or gives a wrong
                ' date. A missing date throws.
                Dim data1 = New Date(CInt(curr.DataScadenzaPagamento.Substring(0, 4)), CInt(curr.DataScadenzaPagamento.Substring(5, 2)), CInt(curr.DataScadenzaPagamento.Substring(8, 2)))
                .Fields("DataScadenzaPagamento").Value = data1
                ' Val reads the point as the decimal separator whatever the culture, so "1234.50"
                ' gives 1234.5.
                .Fields("ImportoPagamento").Value = Val(curr.ImportoPagamento)
                .Update()
            End With
        Next
        GetScadenze.MoveFirst()
    End Function
    ''' <summary>
    ''' Flattens the VAT summaries of one goods-and-services block with a 1-based running ID.
    ''' DatiRiepilogo must exist, or the loop throws to the caller.
    ''' </summary>
    Public Function GetRiepilogoIVA(data As DatiBeniServizi) As ADODB.Recordset
        GetRiepilogoIVA = New ADODB.Recordset()

        With GetRiepilogoIVA
            .Fields.Append("ID", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("AliquotaIVA", ADODB.DataTypeEnum.adDouble)
            .Fields.Append("Importo", ADODB.DataTypeEnum.adDouble)
            .Fields.Append("Imposta", ADODB.DataTypeEnum.adDouble)
            .Fields.Append("EsigibilitaIVA", ADODB.DataTypeEnum.adVarChar, 1)
            .Open()
        End With

        Dim i As Integer = 0
        Dim curr As DatiRiepilogo
        For Each curr In data.DatiRiepilogo
            With GetRiepilogoIVA
                .AddNew()
                i += 1
                .Fields("ID").Value = i
                ' Same culture-free parsing as in GetScadenze.
                .Fields("AliquotaIVA").Value = Val(curr.AliquotaIVA)
                .Fields("Importo").Value = Val(curr.ImponibileImporto)
                .Fields("Imposta").Value = Val(curr.Imposta)
                ' The field holds a single character, and the value is copied as read.
                .Fields("EsigibilitaIVA").Value = curr.EsigibilitaIVA
                .Update()
            End With
        Next
        GetRiepilogoIVA.MoveFirst()

    End Function
    ''' <summary>
    ''' Checks the signatures of a CMS/PKCS#7 envelope and writes its signed content to a file in
    ''' the user's local application-data folder. It returns that file's path, or "" if any signer
    ''' fails to verify or any step throws.
    ''' </summary>
    Private Function GetP7MDecryptedFile(fileName As String) As String
        ' The file is opened before the Try, so a missing or locked .p7m throws straight to
        ' LoadFE, which passes it on to its own caller, instead of producing "".
        Dim fIn As New System.IO.FileStream(fileName, IO.FileMode.Open)
        Dim Corretto As Boolean = True
        Try
            Dim cms = New CmsSignedData(fIn)
            ' The certificates come only from those embedded in the envelope.
            Dim certStore = cms.GetCertificates("Collection")
            Dim signerInfos = cms.GetSignerInfos()
            Dim signers = signerInfos.GetSigners()
            ' Every signer must verify. The first one with no certificate that verifies it stops
            ' the loop and makes the whole file rejected.
            For Each signer In signers
                Dim sInfo = TryCast(signer, SignerInformation)
                Dim verificato As Boolean = False
                If sInfo IsNot Nothing Then
                    ' Only embedded certificates matching the signer's identifier are tried, and
                    ' one successful Verify is enough for that signer.
                    Dim certs = certStore.GetMatches(sInfo.SignerID)
                    For Each cert In certs
                        Dim x509Cert = TryCast(cert, BouncyCastle.X509.X509Certificate)
                        If x509Cert IsNot Nothing AndAlso sInfo.Verify(x509Cert.GetPublicKey()) Then
                            verificato = True
                            Exit For
                        End If
                    Next
                End If
                If Not verificato Then
                    Corretto = False
                    Exit For
                End If
            Next
            If Not Corretto Then Return ""
            ' The path is lowercased and every ".p7m" is removed before the last segment after "\"
            ' is taken. For example, "C:\In\Invoice.XML.P7M" becomes "invoice.xml".
            Dim fn As String = Replace(fileName.ToLower, ".p7m", "")
            Dim spl() As String = Split(fn, "\")

            ' Extracting two envelopes with the same inner name overwrites the earlier copy,
            ' because an existing file is deleted first.
            fn = Application.LocalUserAppDataPath & "\" & spl(UBound(spl))
            If IO.File.Exists(fn) Then IO.File.Delete(fn)
            Dim fOut As New IO.FileStream(fn, IO.FileMode.Create, IO.FileAccess.Write)
            ' An envelope with no embedded content leaves SignedContent Nothing. The exception
            ' that follows is caught, after the output is closed, and "" is returned.
            Try
                cms.SignedContent.Write(fOut)
            Finally
                fOut.Close()
            End Try
            fOut = Nothing
            ' The path is returned only after the output stream is closed, so LoadFE can open the
            ' file at once.
            Return fn
        Catch ex As Exception
            ' Any failure, whether in parsing, verifying or writing, is reported only as "". The
            ' Finally below still closes the input.
            Corretto = False
            Return ""
        Finally
            fIn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lists the invoice's DDTs. Every row carries the caller's ID, which is not a running number,
    ''' so the rows can be joined back to the caller's own record. DatiDDT must exist, or the loop
    ''' throws.
    ''' </summary>
    Public Function GetListaDDT(XMLData As FatturaElettronica, ID As Short) As ADODB.Recordset
        GetListaDDT = New ADODB.Recordset()
        With GetListaDDT
            .Fields.Append("ID", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("NumeroDDT", ADODB.DataTypeEnum.adVarChar, 20)
            .Fields.Append("DataDDT", ADODB.DataTypeEnum.adDate)
            .Open()
        End With
        Dim curr As DatiDDT
        For Each curr In XMLData.FatturaElettronicaBody.DatiGenerali.DatiDDT
            ' A DDT lacking either its number or its date is skipped and not reported.
            If Not IsNothing(curr.NumeroDDT) And Not IsNothing(curr.DataDDT) Then
                With GetListaDDT
                    .AddNew()
                    .Fields("ID").Value = ID
                    .Fields("NumeroDDT").Value = StrNormalize(curr.NumeroDDT)
                    ' Uses the same fixed-position date cut as GetScadenze.
                    Dim data1 = New Date(CInt(curr.DataDDT.Substring(0, 4)), CInt(curr.DataDDT.Substring(5, 2)), CInt(curr.DataDDT.Substring(8, 2)))
                    .Fields("DataDDT").Value = data1
                    .Update()
                End With
            End If
        Next
        ' There is no MoveFirst here, unlike most of the readers, so the cursor stays where the
        ' last Update left it.
        Return (GetListaDDT)
    End Function
    ''' <summary>
    ''' Expands each DDT into the invoice lines it covers, one row for each pair of DDT and line.
    ''' The same ID is copied onto every row, as in GetListaDDT.
    ''' </summary>
    Public Function GetListaDDTDett(XMLData As FatturaElettronica, ID As Short) As ADODB.Recordset
        GetListaDDTDett = New ADODB.Recordset()
        With GetListaDDTDett
            .Fields.Append("ID", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("NumeroDDT", ADODB.DataTypeEnum.adVarChar, 20)
            .Fields.Append("Riga", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("Codice", ADODB.DataTypeEnum.adVarChar, 50)
            .Fields.Append("Descr", ADODB.DataTypeEnum.adVarChar, 1000)
            .Fields.Append("Qta", ADODB.DataTypeEnum.adDouble)
            .Fields.Append("PzUn", ADODB.DataTypeEnum.adDouble)
            .Fields.Append("PzTot", ADODB.DataTypeEnum.adDouble)
            .Fields.Append("Aliquota", ADODB.DataTypeEnum.adDouble)
            .Open()
        End With
        Dim curr As DatiDDT
        For Each curr In XMLData.FatturaElettronicaBody.DatiGenerali.DatiDDT
            If Not IsNothing(curr.NumeroDDT) And Not IsNothing(curr.DataDDT) Then
                ' A DDT with no line references is taken to cover every line of the invoice. All
                ' lines are therefore listed under it.
                If IsNothing(curr.RiferimentoNumeroLinea) Then
                    For Each lin As DettaglioLinee In XMLData.FatturaElettronicaBody.DatiBeniServizi.DettaglioLinee
                        With GetListaDDTDett
                            .AddNew()
                            .Fields("ID").Value = ID
                            .Fields("NumeroDDT").Value = StrNormalize(curr.NumeroDDT)
                            .Fields("Riga").Value = lin.NumeroLinea
                            If Not (IsNothing(lin.CodiceArticolo)) AndAlso Not (IsNothing(lin.CodiceArticolo.CodiceValore)) Then
                                .Fields("Codice").Value = StrNormalize(lin.CodiceArticolo.CodiceValore)
                            Else
                                .Fields("Codice").Value = ""
                            End If
                            If Not IsNothing(lin.Descrizione) Then
                                .Fields("Descr").Value = StrNormalize(lin.Descrizione)
                            Else
                                ' A missing description is replaced by fixed Italian text instead
                                ' of being left empty, so the gap stays visible to whoever reads
                                ' the row.
                                .Fields("Descr").Value = "(errore nella lettura della descrizione)"
                            End If
                            If Not IsNothing(lin.Quantita) Then
                                .Fields("Qta").Value = Val(lin.Quantita)
                            Else
                                ' A missing quantity counts as 1, so a line that gives only a
                                ' total still shows a quantity.
                                .Fields("Qta").Value = 1

                            End If
                            .Fields("PzUn").Value = Val(lin.PrezzoUnitario)
                            .Fields("PzTot").Value = Val(lin.PrezzoTotale)
                            .Fields("Aliquota").Value = Val(lin.AliquotaIVA)
                            .Update()
                        End With
                    Next
                Else
                    For Each rif As String In curr.RiferimentoNumeroLinea
                        ' References are matched to NumeroLinea by numeric value, so "05" matches
                        ' line "5". A reference to a line that does not exist adds no row, and a
                        ' reference listed twice adds the line twice.
                        Dim sel = XMLData.FatturaElettronicaBody.DatiBeniServizi.DettaglioLinee.Where(Function(c) Val(c.NumeroLinea) = Val(rif)).ToList
                        For Each lin As DettaglioLinee In sel
                            With GetListaDDTDett
                                .AddNew()
                                .Fields("ID").Value = ID
                                .Fields("NumeroDDT").Value = StrNormalize(curr.NumeroDDT)
                                .Fields("Riga").Value = lin.NumeroLinea
                                If Not (IsNothing(lin.CodiceArticolo)) AndAlso Not (IsNothing(lin.CodiceArticolo.CodiceValore)) Then
                                    .Fields("Codice").Value = StrNormalize(lin.CodiceArticolo.CodiceValore)
                                Else
                                    .Fields("Codice").Value = ""
                                End If
                                If Not IsNothing(lin.Descrizione) Then
                                    .Fields("Descr").Value = StrNormalize(lin.Descrizione)
                                Else
                                    .Fields("Descr").Value = "(errore nella lettura della descrizione)"
                                End If
                                If Not IsNothing(lin.Quantita) Then
                                    .Fields("Qta").Value = Val(lin.Quantita)
                                Else
                                    .Fields("Qta").Value = 1
                                End If
                                .Fields("PzUn").Value = Val(lin.PrezzoUnitario)
                                .Fields("PzTot").Value = Val(lin.PrezzoTotale)
                                .Fields("Aliquota").Value = Val(lin.AliquotaIVA)
                                .Update()
                            End With
                        Next
                    Next
                End If
            End If
        Next
        Return (GetListaDDTDett)
    End Function
    ''' <summary>
    ''' One row for each invoice line, all carrying the caller's ID. The defaults for missing code,
    ''' description and quantity are the same as in GetListaDDTDett.
    ''' </summary>
    Public Function GetDettaglioFE(XMLData As FatturaElettronica, ID As Short) As ADODB.Recordset
        GetDettaglioFE = New ADODB.Recordset()
        With GetDettaglioFE
            .Fields.Append("ID", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("Riga", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("Codice", ADODB.DataTypeEnum.adVarChar, 50)
            .Fields.Append("Descr", ADODB.DataTypeEnum.adVarChar, 1000)
            .Fields.Append("Qta", ADODB.DataTypeEnum.adDouble)
            .Fields.Append("PzUn", ADODB.DataTypeEnum.adDouble)
            .Fields.Append("PzTot", ADODB.DataTypeEnum.adDouble)
            .Fields.Append("Aliquota", ADODB.DataTypeEnum.adDouble)
            .Open()
        End With
        Dim curr As DettaglioLinee
        For Each curr In XMLData.FatturaElettronicaBody.DatiBeniServizi.DettaglioLinee
            With GetDettaglioFE
                .AddNew()
                .Fields("ID").Value = ID
                ' Here the line number goes through Val before it is stored. GetListaDDTDett
                ' assigns the raw text instead.
                .Fields("Riga").Value = Val(curr.NumeroLinea)
                If Not (IsNothing(curr.CodiceArticolo)) AndAlso Not (IsNothing(curr.CodiceArticolo.CodiceValore)) Then
                    .Fields("Codice").Value = StrNormalize(curr.CodiceArticolo.CodiceValore)
                Else
                    .Fields("Codice").Value = ""
                End If
                If Not IsNothing(curr.Descrizione) Then
                    .Fields("Descr").Value = StrNormalize(curr.Descrizione)
                Else
                    .Fields("Descr").Value = "(errore nella lettura della descrizione)"
                End If
                If Not IsNothing(curr.Quantita) Then
                    .Fields("Qta").Value = Val(curr.Quantita)
                Else
                    .Fields("Qta").Value = 1
                End If
                .Fields("PzUn").Value = Val(curr.PrezzoUnitario)
                .Fields("PzTot").Value = Val(curr.PrezzoTotale)
                .Fields("Aliquota").Value = Val(curr.AliquotaIVA)
                .Update()
            End With
        Next
        GetDettaglioFE.MoveFirst()
    End Function
    ''' <summary>
    ''' Rows are the same as in GetRiepilogoIVA, except that they carry the caller's ID and drop the
    ''' VAT exigibility column.
    ''' </summary>
    Public Function GetDatiRiepilogo(XMLData As FatturaElettronica, ID As Short) As ADODB.Recordset
        GetDatiRiepilogo = New ADODB.Recordset()
        With GetDatiRiepilogo
            .Fields.Append("ID", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("Aliquota", ADODB.DataTypeEnum.adDouble)
            .Fields.Append("Importo", ADODB.DataTypeEnum.adDouble)
            .Fields.Append("Imposta", ADODB.DataTypeEnum.adDouble)
            .Open()
        End With
        Dim curr As DatiRiepilogo
        For Each curr In XMLData.FatturaElettronicaBody.DatiBeniServizi.DatiRiepilogo
            With GetDatiRiepilogo
                .AddNew()
                .Fields("ID").Value = ID
                .Fields("Aliquota").Value = Val(curr.AliquotaIVA)
                .Fields("Importo").Value = Val(curr.ImponibileImporto)
                .Fields("Imposta").Value = Val(curr.Imposta)
                .Update()
            End With
        Next
        GetDatiRiepilogo.MoveFirst()
    End Function
    ''' <summary>
    ''' One row for each instalment across all payment blocks. If anything fails, a single cash row
    ''' covering the whole document is added instead, after any rows already written.
    ''' </summary>
    Public Function GetDatiPagamento(XMLData As FatturaElettronica, ID As Short) As ADODB.Recordset
        GetDatiPagamento = New ADODB.Recordset()
        With GetDatiPagamento
            .Fields.Append("ID", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("ModalitaPagamento", ADODB.DataTypeEnum.adVarChar, 4)
            .Fields.Append("DataScad", ADODB.DataTypeEnum.adDate)
            .Fields.Append("Importo", ADODB.DataTypeEnum.adDouble)
            .Fields.Append("Riba", ADODB.DataTypeEnum.adBoolean)
            .Open()
        End With
        Try
            Dim curr As DatiPagamento
            For Each curr In XMLData.FatturaElettronicaBody.DatiPagamento
                Dim det As DettaglioPagamento
                For Each det In curr.DettaglioPagamento
                    With GetDatiPagamento
                        .AddNew()
                        .Fields("ID").Value = ID
                        .Fields("ModalitaPagamento").Value = StrNormalize(det.ModalitaPagamento)
                        ' When there is no due date, the first present date in this order is used:
                        ' reference date, early-payment limit, then penalty start. If none is
                        ' present, DataScad is left unset.
                        If Not IsNothing(det.DataScadenzaPagamento) Then
                            .Fields("DataScad").Value = DeconvertData(det.DataScadenzaPagamento)
                        ElseIf Not IsNothing(det.DataRiferimentoTerminiPagamento) Then
                            .Fields("DataScad").Value = DeconvertData(det.DataRiferimentoTerminiPagamento)
                        ElseIf Not IsNothing(det.DataLimitePagamentoAnticipato) Then
                            .Fields("DataScad").Value = DeconvertData(det.DataLimitePagamentoAnticipato)
                        ElseIf Not IsNothing(det.DataDecorrenzaPenale) Then
                            .Fields("DataScad").Value = DeconvertData(det.DataDecorrenzaPenale)
                        End If
                        .Fields("Importo").Value = Val(det.ImportoPagamento)
                        ' True only for the exact raw code "MP12". The comparison is made before
                        ' StrNormalize and is case-sensitive.
                        .Fields("Riba").Value = det.ModalitaPagamento = "MP12"
                        .Update()
                    End With
                Next
            Next
        Catch ex As Exception
            ' Reached, for example, when the body has no DatiPagamento at all, since the For Each
            ' over Nothing throws. The fallback treats the invoice as paid in cash for its full
            ' total.
            With GetDatiPagamento
                .AddNew()
                .Fields("ID").Value = ID
                .Fields("ModalitaPagamento").Value = "MP01"
                ' The document date is assigned as it is read, without passing through
                ' DeconvertData.
                .Fields("DataScad").Value = XMLData.FatturaElettronicaBody.DatiGenerali.DatiGeneraliDocumento.Data
                .Fields("Importo").Value = Val(XMLData.FatturaElettronicaBody.DatiGenerali.DatiGeneraliDocumento.ImportoTotaleDocumento)
                .Fields("Riba").Value = 0
                .Update()
            End With

        End Try

        GetDatiPagamento.MoveFirst()
    End Function

    ''' <summary>
    ''' Writes each PDF attachment to vFileName. Every one deletes the previous file, so when there
    ''' are several PDFs only the last one survives. Attachments in other formats are skipped.
    ''' </summary>
    Public Sub GetAttachment(XMLData As FatturaElettronica, vFileName As String)
        For Each allegato In XMLData.FatturaElettronicaBody.Allegati
            If Not IsNothing(allegato) Then
                ' The format is lowercased first, so "PDF" and "pdf" both match. An attachment
                ' without a format throws.
                Select Case allegato.FormatoAttachment.ToLower
                    Case "pdf"
                        Dim bytes() As Byte = Convert.FromBase64String(allegato.Attachment)
                        If IO.File.Exists(vFileName) Then IO.File.Delete(vFileName)
                        IO.File.WriteAllBytes(vFileName, bytes)
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns a YYYY-MM-DD value into a date. Only the first 10 characters are used, so a value with
    ''' a time part is accepted as well.
    ''' </summary>
    Private Function DeconvertData(vDateFE As String) As DateTime
        Dim stDate() As String
        ' A value shorter than 10 characters makes Substring throw, and a non-numeric part makes
        ' CInt throw.
        stDate = Split(vDateFE.Substring(0, 10), "-")
        ' DateSerial rolls over values that are out of range. A month of 13, for example, becomes
        ' January of the following year, so such input produces a date without raising an error.
        Return DateSerial(CInt(stDate(0)), CInt(stDate(1)), CInt(stDate(2)))
    End Function

    Private Sub dllFE_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub
End Class
