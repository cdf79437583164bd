' Connects a local Jet database and a remote CRM web service from a COM-visible control.
' SyncroAnag runs on demand, or every minute once StartTimer is called. It reads three groups of
' Anagrafica rows through OpenQuery and GetConnString, turns each table into a JSON array of
' string maps with GetTableSerialized, and posts them. GetContracts and GetCRM4Fatt send the same
' request shape the other way: credentials plus a JSON-encoded data string, serialized again and
' sent Base64-encoded. GetCRM4Fatt turns the reply rows into an in-memory ADODB Recordset, using
' ConvDblNum for the numbers. Request errors are shown in message boxes, and the functions then
' return Nothing.
Imports ADODB

''' <summary>
''' ComClass registers the class, its interface and its events under these three GUIDs, so COM
''' clients that already registered the control depend on them staying unchanged.
''' </summary>
<ComClass(ctrlCRM.ClassId, ctrlCRM.InterfaceId, ctrlCRM.EventsId)> _
Public Class ctrlCRM
    Public Const ClassId As String = "C9FD016D-7C7D-409E-85C0-74C6EA43376C"
    Public Const InterfaceId As String = "D5BD0812-E2DF-4B09-B7DC-39D1B110CC7C"
    Public Const EventsId As String = "93B94C0F-FCD8-4CE9-9501-A59E1424CC40"

    Private WithEvents timer As New Timer
    Public Sub New()
        MyBase.New()

        'InitializeComponent() viene richiesto dalla finestra di progettazione.
        InitializeComponent()
        ' The interval is 60000 ms, one minute, and the timer stays off until StartTimer, so
        ' creating the control never starts a sync on its own.
        timer.Interval = 60000
        timer.Enabled = False
        ' Aggiungere il codice di inizializzazione dopo la chiamata a InitializeComponent.
    End Sub
    Public Sub StartTimer()
        timer.Enabled = True
    End Sub
    Public Sub StopTimer()
        timer.Enabled = False
    End Sub
    ''' <summary>
    ''' Each tick runs a full sync; SyncroAnag itself stops the timer while it works.
    ''' </summary>
    Private Sub timer_Tick(sender As System.Object, e As System.EventArgs) Handles timer.Tick
        SyncroAnag()

    End Sub
    Public Sub SyncroAnag()
        ' The timer state is saved and switched off for the whole run because MsgBox pumps
        ' messages, so a tick could otherwise start a second sync while an error box is open.
        Dim oldTimer As Boolean
        oldTimer = timer.Enabled
        timer.Enabled = False

        Dim url As String = "https://crm.example/api2/posttest"
        Dim req As System.Net.HttpWebRequest = System.Net.WebRequest.Create(url)
        Dim DBPath As String = ""
        ' Under the debugger the database is read from drive D, otherwise from drive C; both paths
        ' go to GetConnString, which appends the file names.
        If Debugger.IsAttached Then
            DBPath = "D:\dbases\tellerio"
        Else
            DBPath = "C:\dbases\tellerio"
        End If
        req.Accept = "application/json"
        req.ContentType = "application/json"
        req.Method = "POST"
        Dim params As New Dictionary(Of String, String)
        Dim data As New Dictionary(Of String, String)

        Try
            Dim dtClienti As DataTable

            Dim SQL As String
            ' Codice is TAnag padded to 3 digits plus CAnag padded to 6, e.g. 1 and 42 give
            ' "001000042"; GetCRM4Fatt splits codiceLanbemex in the same way. ABS(CINT()) turns the Jet
            ' True of -1 into 1.
            SQL = "SELECT Format(TAnag,""000"") + Format(CAnag,""000000"") AS Codice, Anagrafica.RagSoc1, Anagrafica.RagSoc2, Anagrafica.Indirizzo, Anagrafica.CAP, Anagrafica.Loca, Anagrafica.Prov, Anagrafica.Stato, Anagrafica.Tel, Anagrafica.Cellulare, Anagrafica.Fax, Anagrafica.Email, Anagrafica.PartitaIVA, Anagrafica.CodFisc, Anagrafica.EmailMaga, Anagrafica.EmailAcquisti, Anagrafica.EmailCommerciale, Anagrafica.EmailNotifiche, ABS(CINT(Anagrafica.Eliminato)) AS Disattivato, Anagrafica.FECodSDI, Anagrafica.PEC "
            SQL &= "FROM Anagrafica "
            ' Clients are only TAnag 1 rows with a non-empty PartitaIVA and CRM 0; only this query
            ' also returns FECodSDI and PEC.
            SQL &= "WHERE (((Anagrafica.PartitaIVA) Is Not Null And (Anagrafica.PartitaIVA)<>"""") AND "
            SQL &= "((Anagrafica.TAnag)=1) AND "
            SQL &= "((Anagrafica.CRM)=0)); "
            dtClienti = OpenQuery(DBPath, SQL, "Clienti")
            params.Add("Clienti", GetJsonFromDataTable(dtClienti))

            Dim dtDestinatari As DataTable
            SQL = "SELECT Format(TAnag,""000"") + Format(CAnag,""000000"") AS Codice, Anagrafica.RagSoc1, Anagrafica.RagSoc2, Anagrafica.Indirizzo, Anagrafica.CAP, Anagrafica.Loca, Anagrafica.Prov, Anagrafica.Stato, Anagrafica.Tel, Anagrafica.Cellulare, Anagrafica.Fax, Anagrafica.Email, Anagrafica.PartitaIVA, Anagrafica.CodFisc, Anagrafica.EmailMaga, Anagrafica.EmailAcquisti, Anagrafica.EmailCommerciale, Anagrafica.EmailNotifiche, ABS(CINT(Anagrafica.Eliminato)) AS Disattivato "
            SQL &= "FROM Anagrafica "
            SQL &= "WHERE (((Anagrafica.TAnag)=19) AND "
            SQL &= "Anagrafica.TAnagDest=1 AND "
            SQL &= "((Anagrafica.CRM)=0)); "
            dtDestinatari = OpenQuery(DBPath, SQL, "Destinatari")
            params.Add("Destinatari", GetJsonFromDataTable(dtDestinatari))

            Dim dtContatti As DataTable
            SQL = "SELECT Format(TAnag,""000"") + Format(CAnag,""000000"") AS Codice, Anagrafica.RagSoc1, Anagrafica.RagSoc2, Anagrafica.Indirizzo, Anagrafica.CAP, Anagrafica.Loca, Anagrafica.Prov, Anagrafica.Stato, Anagrafica.Tel, Anagrafica.Cellulare, Anagrafica.Fax, Anagrafica.Email, Anagrafica.PartitaIVA, Anagrafica.CodFisc, Anagrafica.EmailMaga, Anagrafica.EmailAcquisti, Anagrafica.EmailCommerciale, Anagrafica.EmailNotifiche, ABS(CINT(Anagrafica.Eliminato)) AS Disattivato "
            SQL &= "FROM Anagrafica "
            SQL &= "WHERE Anagrafica.TAnag=18 AND "
            ' A contact is sent only if at least one of its five email fields is non-empty.
            SQL &= "(Anagrafica.Email<>'' OR Anagrafica.EmailMaga<>'' OR Anagrafica.EmailAcquisti<>'' OR Anagrafica.EmailCommerciale<>'' OR Anagrafica.EmailNotifiche<>'') AND "
            SQL &= "Anagrafica.TAnagDest=1 AND "
            SQL &= "Anagrafica.CRM=0; "
            dtContatti = OpenQuery(DBPath, SQL, "Destinatari")
            params.Add("Contatti", GetJsonFromDataTable(dtContatti))
            ' Each params value is already a JSON array string, so the data field holds JSON whose
            ' values are JSON strings, and it is escaped once more when data is serialized below.
            data.Add("username", "utente_crm")
            data.Add("password", "PASSWORD_PLACEHOLDER")
            Dim sData As String = Newtonsoft.Json.JsonConvert.SerializeObject(params)

            data.Add("data", sData)

            Dim postdata As String = Newtonsoft.Json.JsonConvert.SerializeObject(data)
            ' The body is the UTF-8 JSON turned into Base64 and then into bytes; Base64 is ASCII,
            ' so every 3 input bytes become 4 body bytes, e.g. 30 bytes of JSON give a 40-byte
            ' body. ContentLength must be set before GetRequestStream.
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(postdata)))
            req.ContentLength = byteArray.Length
            Dim oStream As System.IO.Stream = req.GetRequestStream()
            oStream.Write(byteArray, 0, byteArray.Length)
            oStream.Close()
            ' Only WebException (HTTP error status, timeouts, refused connections) is caught here.
            ' Any other error, including a reply that is not a flat JSON object of strings,
            ' reaches the outer catch.
            Try
                Dim oResponse As System.Net.WebResponse = req.GetResponse()
                oStream = oResponse.GetResponseStream()
                Dim oReader As New System.IO.StreamReader(oStream)

                Dim rawresp As String = oReader.ReadToEnd()
                oResponse.Close()
                Dim DictObj = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(rawresp)

            Catch wex As System.Net.WebException
                MsgBox(wex.Message)
            End Try
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' Restoring the saved state means a manual call made while the timer was off leaves it
        ' off. Every failure path reaches this line, because both catches only show a message.
        timer.Enabled = oldTimer

    End Sub
    ''' <summary>
    ''' Posts the given codanag and returns the value under "data" in the reply. On a network error,
    ''' a malformed reply or a missing "data" key, it shows the message and returns Nothing.
    ''' </summary>
    Public Function GetContracts(url As String, CodAnag As String) As String

        Dim req As System.Net.HttpWebRequest = System.Net.WebRequest.Create(url)
        req.Accept = "application/json"
        req.ContentType = "application/json"
        req.Method = "POST"
        Dim params As New Dictionary(Of String, String)
        Dim data As New Dictionary(Of String, String)
        params.Add("codanag", CodAnag)

        data.Add("username", "utente_crm")
        data.Add("password", "PASSWORD_PLACEHOLDER")
        Dim sData As String = Newtonsoft.Json.JsonConvert.SerializeObject(params)

        data.Add("data", sData)

        Dim postdata As String = Newtonsoft.Json.JsonConvert.SerializeObject(data)
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(postdata)))
        req.ContentLength = byteArray.Length
        Try
            Dim oStream As System.IO.Stream = req.GetRequestStream()
            oStream.Write(byteArray, 0, byteArray.Length)
            oStream.Close()
            Try
                Dim oResponse As System.Net.WebResponse = req.GetResponse()
                oStream = oResponse.GetResponseStream()
                Dim oReader As New System.IO.StreamReader(oStream)

                Dim rawresp As String = oReader.ReadToEnd()
                oResponse.Close()
                Dim DictObj = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(rawresp)
                Dim sObj As String = DictObj("data")
                Return sObj

            Catch wex As System.Net.WebException
                MsgBox(wex.Message)
                Return Nothing
            End Try
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try


    End Function
    Public Function GetCRM4Fatt(url As String) As Recordset
        Dim myJson As String = ""
        Dim rowcount As Integer = 0
        ' A colon as the second character is read as a drive path, e.g. "C:\crm.json" is read from
        ' disk; any other string is treated as a URL and posted with an empty params map, so data
        ' is "{}".
        If url.Substring(1, 1) = ":" Then
            myJson = System.IO.File.ReadAllText(url)
        Else
            Dim req As System.Net.HttpWebRequest = System.Net.WebRequest.Create(url)
            req.Accept = "application/json"
            req.ContentType = "application/json"
            req.Method = "POST"
            Dim params As New Dictionary(Of String, String)
            Dim data As New Dictionary(Of String, String)
            data.Add("username", "utente_crm")
            data.Add("password", "PASSWORD_PLACEHOLDER")
            Dim sData As String = Newtonsoft.Json.JsonConvert.SerializeObject(params)


            data.Add("data", sData)

            Dim postdata As String = Newtonsoft.Json.JsonConvert.SerializeObject(data)
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(postdata)))
            req.ContentLength = byteArray.Length

            Try
                Dim oStream As System.IO.Stream = req.GetRequestStream()
                oStream.Write(byteArray, 0, byteArray.Length)
                oStream.Close()
                Try
                    Dim oResponse As System.Net.WebResponse = req.GetResponse()
                    oStream = oResponse.GetResponseStream()
                    Dim oReader As New System.IO.StreamReader(oStream)

                    Dim rawresp As String = oReader.ReadToEnd()
                    oResponse.Close()
                    myJson = rawresp

                Catch wex As System.Net.WebException
                    MsgBox(wex.Message)
                    Return Nothing
                End Try
            Catch ex As Exception
                MsgBox(ex.Message)
                Return Nothing
            End Try

        End If

        Dim items As List(Of Dictionary(Of String, String))
        items = Nothing

        ' The reply must be a JSON array of objects with the keys codiceLanbemex, codArt,
        ' Description, qta, um and costoUnitario. A parse error or a missing key throws outside
        ' the try blocks, so it reaches the caller.
        items = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, String)))(myJson)
        GetCRM4Fatt = Nothing
        ' The recordset has no connection; its fields must all be appended before Open, and
        ' AddNew/Update then only change memory.
        Dim rs As New Recordset
        With rs
            .Fields.Append("Riga", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("TAnag", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("CAnag", ADODB.DataTypeEnum.adBigInt)
            .Fields.Append("CodArt", ADODB.DataTypeEnum.adVarChar, 32)
            .Fields.Append("DArt", ADODB.DataTypeEnum.adVarChar, 1000)
            .Fields.Append("Qta", ADODB.DataTypeEnum.adDouble)
            .Fields.Append("um", ADODB.DataTypeEnum.adVarChar, 10)
            .Fields.Append("Costo", ADODB.DataTypeEnum.adDouble)
            .Open()

        End With
        For Each dic As Dictionary(Of String, String) In items
            Dim codiceLanbemex As String
            codiceLanbemex = dic("codiceLanbemex")
            ' Riga numbers the rows from 1 in the order the reply lists them.
            rowcount += 1
            With rs
                .AddNew()
                .Fields("Riga").Value = rowcount
                .Fields("TAnag").Value = CInt(codiceLanbemex.Substring(0, 3))
                ' CAnag is six digits, so it always fits the adBigInt field.
                .Fields("CAnag").Value = CLng(codiceLanbemex.Substring(3, 6))
                .Fields("CodArt").Value = dic("codArt")
                .Fields("DArt").Value = dic("Description")
                .Fields("Qta").Value = ConvDblNum(dic("qta"))
                .Fields("um").Value = dic("um")
                .Fields("Costo").Value = ConvDblNum(dic("costoUnitario"))
                .Update()
            End With


        Next
        GetCRM4Fatt = rs

    End Function
    ''' <summary>
    ''' Reads numbers written with a dot decimal: for "1,234.5" the comma is dropped and the dot
    ''' becomes a comma, giving "1234,5". CDbl then parses it with the current culture, so the
    ''' result is 1234.5 where the comma is the decimal separator. Text that IsNumeric rejects gives
    ''' 0.
    ''' </summary>
    Private Function ConvDblNum(ByVal vTxt As String) As Double
        If IsNumeric(vTxt) Then
            Dim mVal As String
            mVal = Replace(vTxt, ",", "")
            mVal = Replace(mVal, ".", ",")
            Return CDbl(mVal)

        End If
        Return 0
    End Function
    ''' <summary>
    ''' Fills a DataTable named TableName from one SQL query; TableName is set only on the
    ''' DataTable, and GetJsonFromDataSet later uses it as a key.
    ''' </summary>
    Public Function OpenQuery(DBPath As String, SQL As String, TableName As String) As DataTable
        Dim ConnString As String
        ConnString = GetConnString(DBPath)
        Dim dbCon As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection(ConnString)
        dbCon.Open()
        Dim dataAdapter As System.Data.OleDb.OleDbDataAdapter = New System.Data.OleDb.OleDbDataAdapter(SQL, ConnString)
        Dim dt As New DataTable
        dt.TableName = TableName
        Try
            ' The Finally closes the connection opened above even when Fill throws; the exception
            ' still reaches the caller.
            dataAdapter.Fill(dt)
        Finally
            dbCon.Close()
        End Try

        Return dt
    End Function


    ''' <summary>
    ''' Jet 4.0 runs only in 32-bit processes. DBPath needs no trailing backslash and must contain
    ''' lanbemex.mdb and system.mdw.
    ''' </summary>
    Public Function GetConnString(DBPath As String) As String
        Dim mdw As String = DBPath & "\system.mdw"
        Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBPath & "\lanbemex.mdb;Jet OLEDB:System Database=" & mdw & ";User Id=Admin;Password=DB_PASSWORD_PLACEHOLDER;"

    End Function
    ''' <summary>
    ''' Returns one JSON object keyed by table name, each value an array of rows as built by
    ''' GetTableSerialized; SyncroAnag uses GetJsonFromDataTable instead.
    ''' </summary>
    Public Function GetJsonFromDataSet(ds As DataSet) As String

        Dim tables As New Dictionary(Of String, List(Of Dictionary(Of String, String)))

        For Each dt As DataTable In ds.Tables
            tables.Add(dt.TableName, GetTableSerialized(dt))
        Next
        Return Newtonsoft.Json.JsonConvert.SerializeObject(tables)
    End Function
    ''' <summary>
    ''' Every value becomes a string, so the receiver gets only JSON strings, one dictionary per row
    ''' keyed by column name.
    ''' </summary>
    Private Function GetTableSerialized(dt As DataTable) As List(Of Dictionary(Of String, String))
        Dim lista As New List(Of Dictionary(Of String, String))

        For Each row As DataRow In dt.Rows
            Dim dic As New Dictionary(Of String, String)

            For Each col As DataColumn In dt.Columns
                ' Double columns use the "R" format with en-US rules, so the decimal separator is
                ' always a dot and the value parses back exactly, e.g. 1234.5 gives "1234.5"
                ' whatever the machine culture.
                If col.DataType Is GetType(Double) Then
                    Dim nfi As New System.Globalization.CultureInfo("en-US")
                    Dim myNum As Double = 0.0
                    Try
                        ' A DBNull or other value that cannot become a Double throws here, and the
                        ' empty catch leaves it as 0, sent as "0".
                        myNum = row(col.ColumnName)
                    Catch ex As Exception
                    End Try
                    dic.Add(col.ColumnName, myNum.ToString("R", nfi))
                Else
                    ' Other types use ToString in the current culture, and DBNull gives an empty
                    ' string.
                    dic.Add(col.ColumnName, row(col.ColumnName).ToString())
                End If
            Next
            lista.Add(dic)
        Next
        Return lista
    End Function
    Public Function GetJsonFromDataTable(dt As DataTable) As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(GetTableSerialized(dt))
    End Function

    Private Sub ctrlCRM_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub
End Class
