''' <summary>
''' Exposes to COM a set of calls that work with the SvcInd40 service and the local disk. Most
''' public methods build a fresh client through GetServiceReference and call one service operation.
''' Their JSON replies carry a success flag that picks the branch and a data member that is itself
''' JSON text, parsed a second time; a few operations return a DataSet or Boolean directly. Results
''' go back as disconnected ADODB recordsets built column by column, or as prefixed strings,
''' Booleans or job ids. No state is shared between calls; some methods agree only on formats, such
''' as the padded order code that AddCommesseREM builds and GetDataFromCommesseREM splits.
''' </summary>
<Microsoft.VisualBasic.ComClass("EC89A148-ACCE-4905-89B4-89DD99E317C0", "705CFC87-1B87-4EBD-BAF0-0E4CB76C276E", "4E52C1B4-6250-4DED-8554-1B1B8B3818E5")>
Public Class ctrlInd40

    ''' <summary>
    ''' These three values match the ComClass attribute's arguments in order (class, interface,
    ''' events), so changing one side without the other gives COM two different identities.
    ''' </summary>
    Public Const ClassId As String = "EC89A148-ACCE-4905-89B4-89DD99E317C0"
    Public Const InterfaceId As String = "705CFC87-1B87-4EBD-BAF0-0E4CB76C276E"
    Public Const EventsId As String = "4E52C1B4-6250-4DED-8554-1B1B8B3818E5"

    ''' <summary>
    ''' No connection is opened here; every method builds its own client when it is called.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Builds a new client over BasicHttpBinding to one fixed endpoint on every call, so no
    ''' connection or client is shared between the public methods. The size limits and timeout are
    ''' set on the same binding object that was handed to the client's constructor.
    ''' </summary>
    Private Function GetServiceReference() As ServiceReference1.SvcInd40Client

        Dim binding As New System.ServiceModel.BasicHttpBinding
        Dim endpointAddress As New System.ServiceModel.EndpointAddress("http://localhost:9940/SvcInd40/")
        Dim gidaclient As New ServiceReference1.SvcInd40Client(binding, endpointAddress)


        ' Replies can carry whole job files as Base64. The default limits of 65,536 bytes a
        ' message and 8,192 characters a string would reject them, so both are raised to about
        ' 1.9 GB, still below Integer.MaxValue.
        binding.MaxReceivedMessageSize = 2048220000
        binding.ReaderQuotas.MaxStringContentLength = 2048220000

        ' The choice is made once, when the client is built, so attaching a debugger later does
        ' not change a client that already exists.
        If System.Diagnostics.Debugger.IsAttached Then
            binding.ReceiveTimeout = TimeSpan.FromMinutes(10)
        Else
            binding.ReceiveTimeout = TimeSpan.FromSeconds(30)
        End If

        Return gidaclient
    End Function

    ''' <summary>
    ''' Forwards to the service's AddRobotSald through AddMachine, so it returns the same OK#, KO#
    ''' or ERROR# strings as AddLaser. Data is sent as an empty string when the caller leaves it
    ''' out.
    ''' </summary>
    Function AddRobotSald(IDMachine As Short, LaserName As String, IPLaser As String, FilePath As String, Optional Data As String = "") As String

        Return AddMachine(Function(gidaclient) gidaclient.AddRobotSald(IDMachine, LaserName, IPLaser, FilePath, Data))
    End Function
    ''' <summary>
    ''' Registers a laser through AddLaserPenta. Returns "OK#" followed by the whole raw JSON reply
    ''' when success is true, "KO#" followed by error_message when it is false, and "ERROR#"
    ''' followed by the exception message if the call or the parsing throws. A caller splits on the
    ''' first '#'.
    ''' </summary>
    Function AddLaser(IDMachine As Short, LaserName As String, IPLaser As String, FilePath As String, Port As Short, TimeOut As Short) As String

        Return AddMachine(Function(gidaclient) gidaclient.AddLaserPenta(IDMachine, LaserName, IPLaser, FilePath, Port, TimeOut))

    End Function

    ''' <summary>Sends one machine to the service through add and reads its reply as AddLaser describes.</summary>
    Private Function AddMachine(add As Func(Of ServiceReference1.SvcInd40Client, String)) As String

        ' The client is built outside the Try, so a failure while constructing it leaves this
        ' method as an exception instead of an ERROR# string.
        Dim gidaclient As ServiceReference1.SvcInd40Client = GetServiceReference()
        Try
            Dim risp As String = add(gidaclient)
            ' success is converted from Object at run time, so a JSON true or false becomes a
            ' Boolean. A reply without success throws KeyNotFoundException, which ends in the
            ' ERROR# branch.
            Dim dr_result As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(risp)
            If dr_result("success") Then
                ' The prefix is joined to the unparsed reply, so after "OK#" the caller gets the
                ' full JSON, data included.
                Return "OK#" + risp
            Else
                ' If error_message is missing, this lookup throws and the Catch returns ERROR#
                ' instead.
                Return "KO#" & dr_result("error_message")
            End If
        Catch ex As Exception
            Return "ERROR#" + ex.Message
        End Try

    End Function

    Function GetPressBreakConf() As ADODB.Recordset

        ' Columns must be appended before Open: a recordset built this way has no connection, and
        ' columns cannot be added once it is open. Every recordset in this class is built in this
        ' order. This one is returned with its three columns and no rows, and no service is
        ' called.
        Dim rcsR As ADODB.Recordset = New ADODB.Recordset
        With rcsR
            .Fields.Append("ServerName", ADODB.DataTypeEnum.adVarChar, 128)
            .Fields.Append("User", ADODB.DataTypeEnum.adVarChar, 32)
            .Fields.Append("Password", ADODB.DataTypeEnum.adInteger)
            'end conf
            .Open()
        End With
        Return rcsR
    End Function

    ''' <summary>
    ''' Lists the machines from GetPentaLasers as one row each. The reply's data member is JSON
    ''' text, so it is parsed a second time into a list with one dictionary per machine. Any
    ''' exception is swallowed and the recordset is returned with the rows already added, possibly
    ''' none. An empty result therefore looks the same whether the call failed or the list was
    ''' empty.
    ''' </summary>
    Function GetLasers() As ADODB.Recordset

        Dim gidaclient As ServiceReference1.SvcInd40Client = GetServiceReference()

        Dim rcsR As ADODB.Recordset = New ADODB.Recordset
        With rcsR
            .Fields.Append("IDMachine", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("Name", ADODB.DataTypeEnum.adVarChar, 128)
            .Fields.Append("IPAddress", ADODB.DataTypeEnum.adVarChar, 32)
            .Fields.Append("Port", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("TimeOut", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("FilePath", ADODB.DataTypeEnum.adVarChar, 1000)
            .Open()
        End With
        'get dati
        Try
            Dim vLasers = gidaclient.GetPentaLasers()
            Dim dr_result As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(vLasers)
            ' A false success leaves the recordset empty, and the reason is not passed on.
            If dr_result("success") Then

                Dim data As List(Of Dictionary(Of String, Object)) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(dr_result("data"))
                For Each st As Dictionary(Of String, Object) In data
                    rcsR.AddNew()
                    ' Json.NET hands whole JSON numbers back as Int64. CInt narrows them and
                    ' throws past the Integer range, which ends the loop through the Catch.
                    rcsR.Fields("IDMachine").Value = CInt(st("idmachine"))
                    rcsR.Fields("Name").Value = st("name")
                    rcsR.Fields("IPAddress").Value = st("ipaddress")
                    rcsR.Fields("Port").Value = CInt(st("port"))
                    rcsR.Fields("Timeout").Value = CInt(st("timeout"))
                    rcsR.Fields("FilePath").Value = st("filepath")
                    rcsR.Update()
                Next

            End If

        Catch ex As Exception

        End Try

        Return rcsR
    End Function
    ''' <summary>
    ''' There is no Try here, so a failed call or an unparsable reply reaches the caller as an
    ''' exception. Only a parsed reply gives True or False, and error_message is not returned.
    ''' </summary>
    Function RemoveLaser(IDMachine As Short) As Boolean
        Dim gidaclient As ServiceReference1.SvcInd40Client = GetServiceReference()
        Dim vLasers = gidaclient.RemoveLaserPenta(IDMachine)
        Dim dr_result As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(vLasers)
        If dr_result("success") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Fetches one job's file and status from the service and reports them as a single-row
    ''' recordset. GetLaserStat is asked first about the file already at vOutputPath\vFileName. When
    ''' it returns Nothing, the service is never called and a row with OK=0 and both dates set to
    ''' now is returned. Otherwise the row carries OK=1 and the start and end dates from
    ''' GetLaserStat, but only when the service reports success; a failure reply gives no row. Any
    ''' exception returns the recordset as it stands.
    ''' </summary>
    Function GetFileData(vIDMachine As Short, vIDJob As Short, vFileName As String, vOutputPath As String) As ADODB.Recordset
        Dim rcsR As ADODB.Recordset = New ADODB.Recordset

        With rcsR
            .Fields.Append("IDJob", ADODB.DataTypeEnum.adBigInt)
            .Fields.Append("IDMachine", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("FileName", ADODB.DataTypeEnum.adVarChar, 128)
            .Fields.Append("OutputPath", ADODB.DataTypeEnum.adVarChar, 255)
            .Fields.Append("IniDate", ADODB.DataTypeEnum.adDate)
            .Fields.Append("EndDate", ADODB.DataTypeEnum.adDate)
            .Fields.Append("OK", ADODB.DataTypeEnum.adBoolean)
            .Open()
        End With
        Try
            Dim gidaclient As ServiceReference1.SvcInd40Client = GetServiceReference()
            ' The stats are read before the file at this same path is overwritten below, so they
            ' describe the file as it stood when the call began.
            Dim dictStat = GetLaserStat(vOutputPath + "\" + vFileName)
            If Not IsNothing(dictStat) Then
                Dim vJobData = gidaclient.GetFileJobsData(vIDMachine, vFileName)
                Dim dr_result As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(vJobData)
                If dr_result("success") Then
                    ' data is JSON text that is parsed again. Its job64 member is Base64 content,
                    ' which is turned back into text for the job file.
                    Dim dict = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(dr_result("data"))
                    Dim job64 As String = Base64ToString(dict("job64"))
                    Dim destPath = vOutputPath + "\" + vFileName
                    ' Write failures here and for the .job file are ignored, so OK=1 does not mean
                    ' that either file reached disk.
                    Try
                        System.IO.File.WriteAllText(destPath, job64)
                    Catch ex As Exception

                    End Try
                    'job status
                    ' "A.NC" gives "A.job", beside the job file.
                    Dim destPathjob = vOutputPath + "\" + IO.Path.ChangeExtension(vFileName, ".job")
                    Dim jobstatus As String = dict("jobstatus")
                    Try
                        System.IO.File.WriteAllText(destPathjob, jobstatus)
                    Catch ex As Exception

                    End Try

                    rcsR.AddNew()
                    rcsR.Fields("IDJob").Value = vIDJob
                    rcsR.Fields("IDMachine").Value = vIDMachine
                    rcsR.Fields("FileName").Value = vFileName
                    rcsR.Fields("OutputPath").Value = vOutputPath
                    rcsR.Fields("IniDate").Value = dictStat("dataini")
                    rcsR.Fields("EndDate").Value = dictStat("dataend")
                    ' OK receives 1 here and 0 in the other branch. ADO converts these numbers
                    ' into the boolean column as True and False.
                    rcsR.Fields("OK").Value = 1
                    rcsR.Update()
                End If
            Else
                rcsR.AddNew()
                rcsR.Fields("IDJob").Value = vIDJob
                rcsR.Fields("IDMachine").Value = vIDMachine
                rcsR.Fields("FileName").Value = vFileName
                rcsR.Fields("OutputPath").Value = vOutputPath
                rcsR.Fields("IniDate").Value = Now
                rcsR.Fields("EndDate").Value = Now
                rcsR.Fields("OK").Value = 0
                rcsR.Update()
            End If
        Catch ex As Exception

        End Try
        Return rcsR
    End Function

    ''' <summary>
    ''' Asks RemoveFileJobsDone to drop the finished jobs of one file. Only the client creation is
    ''' guarded; the service call and the parsing can throw to the caller.
    ''' </summary>
    Function RemoveFileJobs(vIDMachine As Short, vFileName As String) As Boolean
        Dim gidaclient As ServiceReference1.SvcInd40Client
        Try
            gidaclient = GetServiceReference()
        Catch ex As Exception
            Return False
        End Try
        ' The service takes a list, so the single entry is wrapped in one. For example, vIDMachine
        ' 3 and "a.nc" give [{"filename":"a.nc","idmachine":"3"}]; the id is sent as text because
        ' the dictionary holds strings.
        Dim lstFiles = New List(Of Dictionary(Of String, String))
        Dim file As New Dictionary(Of String, String)
        file.Add("filename", vFileName)
        file.Add("idmachine", vIDMachine)
        lstFiles.Add(file)
        Dim dataFiles = Newtonsoft.Json.JsonConvert.SerializeObject(lstFiles)
        Dim vRisp As String = gidaclient.RemoveFileJobsDone(dataFiles)
        Dim dr_result As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(vRisp)
        If dr_result("success") Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Asks the service for the current status of the jobs whose IDJob values are in rcsF, and
    ''' returns one row for each job the service reports. FileStat and ProjectName are derived from
    ''' each file name. An exception after the call has started ends the loop, and the rows added so
    ''' far are returned.
    ''' </summary>
    Function GetFileJobsStatus(vIDMachine As Short, rcsF As ADODB.Recordset) As ADODB.Recordset

        Dim rcsR As ADODB.Recordset = New ADODB.Recordset
        With rcsR
            .Fields.Append("IDJob", ADODB.DataTypeEnum.adBigInt)
            .Fields.Append("IDMachine", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("FileName", ADODB.DataTypeEnum.adVarChar, 128)
            .Fields.Append("OutputPath", ADODB.DataTypeEnum.adVarChar, 255)
            .Fields.Append("ProjectName", ADODB.DataTypeEnum.adVarChar, 128)
            .Fields.Append("FileStat", ADODB.DataTypeEnum.adVarChar, 128)
            .Fields.Append("UserName", ADODB.DataTypeEnum.adVarChar, 64)
            .Fields.Append("SourceIP", ADODB.DataTypeEnum.adVarChar, 32)
            .Fields.Append("SourceFilePath", ADODB.DataTypeEnum.adVarChar, 512)
            .Fields.Append("Status", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("CreationDate", ADODB.DataTypeEnum.adDate)
            .Fields.Append("GIDAIDCommessa", ADODB.DataTypeEnum.adBigInt)
            .Fields.Append("SendedDate", ADODB.DataTypeEnum.adDate)
            .Fields.Append("EndDate", ADODB.DataTypeEnum.adDate)
            .Fields("SendedDate").Attributes = ADODB.FieldAttributeEnum.adFldMayBeNull
            .Fields("EndDate").Attributes = ADODB.FieldAttributeEnum.adFldMayBeNull
            .Open()
        End With

        Dim lstFiles = New List(Of Integer)
        ' Reading starts at rcsF's current position, not at its first record, and leaves rcsF at
        ' EOF. A caller that wants every job sent must move rcsF to its start first, and must
        ' reposition it afterwards. Each IDJob value is converted to Integer as it is added.
        While Not rcsF.EOF
            lstFiles.Add(rcsF.Fields("IDJob").Value)
            rcsF.MoveNext()
        End While

        Dim gidaclient As ServiceReference1.SvcInd40Client
        Try
            gidaclient = GetServiceReference()
        Catch ex As Exception
            Return rcsR
        End Try

        Try
            ' The ids are sent as a JSON array such as [12,15]; an empty rcsF sends [].
            Dim leftFiles = Newtonsoft.Json.JsonConvert.SerializeObject(lstFiles)
            Dim vRisp As String = gidaclient.GetFileJobsStatus(vIDMachine, leftFiles)
            Dim dr_result As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(vRisp)
            If dr_result("success") Then
                Dim data As List(Of Dictionary(Of String, Object)) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(dr_result("data"))
                For Each st In data
                    Dim filename As String = st("filename")
                    ' Lower-cases the name and swaps ".nc" for ".txt" anywhere in it, so
                    ' "Part01.NC" becomes "part01.txt".
                    Dim filestat As String = filename.ToLower.Replace(".nc", ".txt")
                    rcsR.AddNew()
                    rcsR.Fields("IDJob").Value = CInt(st("idjob"))
                    rcsR.Fields("IDMachine").Value = CInt(st("idmachine"))
                    rcsR.Fields("FileName").Value = st("filename")
                    rcsR.Fields("OutputPath").Value = st("outputpath")
                    rcsR.Fields("FileStat").Value = filestat
                    ' Takes the text before the first dot: "Part.A.nc" gives "Part", and a name
                    ' with no dot is kept whole.
                    rcsR.Fields("ProjectName").Value = st("filename").ToString.Split(".").First
                    rcsR.Fields("UserName").Value = st("username")
                    rcsR.Fields("SourceIP").Value = st("sourceip")
                    rcsR.Fields("SourceFilePath").Value = st("sourcefilepath")
                    rcsR.Fields("Status").Value = st("status")
                    ' Dates must match dd/MM/yyyy HH:mm:ss exactly. No provider is passed, so the
                    ' current culture supplies the separators. Any other layout throws and ends
                    ' the loop through the Catch.
                    rcsR.Fields("CreationDate").Value = Date.ParseExact(st("creationdate"), "dd/MM/yyyy HH:mm:ss", Nothing)
                    rcsR.Fields("GIDAIDCommessa").Value = st("gidaidcommessa")
                    'sendeddate optional
                    If st.ContainsKey("sendeddate") Then
                        If Not IsNothing(st("sendeddate")) Then
                            rcsR.Fields("SendedDate").Value = Date.ParseExact(st("sendeddate"), "dd/MM/yyyy HH:mm:ss", Nothing)
                        Else
                            rcsR.Fields("SendedDate").Value = DBNull.Value
                        End If
                    End If

                    'end optional
                    'enddate optional
                    If st.ContainsKey("completeddate") Then
                        If Not IsNothing(st("completeddate")) Then
                            rcsR.Fields("EndDate").Value = Date.ParseExact(st("completeddate"), "dd/MM/yyyy HH:mm:ss", Nothing)
                        Else
                            rcsR.Fields("EndDate").Value = DBNull.Value
                        End If

                    End If
                    'end optional
                    rcsR.Update()
                Next
            End If
        Catch ex As Exception

        End Try
        Return rcsR
    End Function
    ''' <summary>
    ''' Uses the same row layout and parsing as GetFileJobsStatus, but the list comes from
    ''' GetFileJobsDone for the whole machine, and no ids are sent.
    ''' </summary>
    Function GetFileJobsClosed(vIDMachine As Short) As ADODB.Recordset
        Dim rcsR As ADODB.Recordset = New ADODB.Recordset
        With rcsR
            .Fields.Append("IDJob", ADODB.DataTypeEnum.adBigInt)
            .Fields.Append("IDMachine", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("FileName", ADODB.DataTypeEnum.adVarChar, 128)
            .Fields.Append("OutputPath", ADODB.DataTypeEnum.adVarChar, 255)
            .Fields.Append("ProjectName", ADODB.DataTypeEnum.adVarChar, 128)
            .Fields.Append("FileStat", ADODB.DataTypeEnum.adVarChar, 128)
            .Fields.Append("UserName", ADODB.DataTypeEnum.adVarChar, 64)
            .Fields.Append("SourceIP", ADODB.DataTypeEnum.adVarChar, 32)
            .Fields.Append("SourceFilePath", ADODB.DataTypeEnum.adVarChar, 512)
            .Fields.Append("Status", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("CreationDate", ADODB.DataTypeEnum.adDate)
            .Fields.Append("GIDAIDCommessa", ADODB.DataTypeEnum.adBigInt)
            .Fields.Append("SendedDate", ADODB.DataTypeEnum.adDate)
            .Fields.Append("EndDate", ADODB.DataTypeEnum.adDate)
            .Fields("SendedDate").Attributes = ADODB.FieldAttributeEnum.adFldMayBeNull
            .Fields("EndDate").Attributes = ADODB.FieldAttributeEnum.adFldMayBeNull
            .Open()
        End With
        Dim gidaclient As ServiceReference1.SvcInd40Client
        Try
            gidaclient = GetServiceReference()
        Catch ex As Exception
            Return rcsR
        End Try

        Try
            Dim vRisp As String = gidaclient.GetFileJobsDone(vIDMachine)
            Dim dr_result As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(vRisp)
            If dr_result("success") Then
                Dim data As List(Of Dictionary(Of String, Object)) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(dr_result("data"))
                For Each st In data
                    Dim filename As String = st("filename")
                    Dim filestat As String = filename.ToLower.Replace(".nc", ".txt")
                    rcsR.AddNew()
                    rcsR.Fields("IDJob").Value = CInt(st("idjob"))
                    rcsR.Fields("IDMachine").Value = CInt(st("idmachine"))
                    rcsR.Fields("FileName").Value = st("filename")
                    rcsR.Fields("OutputPath").Value = st("outputpath")
                    rcsR.Fields("FileStat").Value = filestat
                    rcsR.Fields("ProjectName").Value = st("filename").ToString.Split(".").First
                    rcsR.Fields("UserName").Value = st("username")
                    rcsR.Fields("SourceIP").Value = st("sourceip")
                    rcsR.Fields("SourceFilePath").Value = st("sourcefilepath")
                    rcsR.Fields("Status").Value = st("status")
                    rcsR.Fields("CreationDate").Value = Date.ParseExact(st("creationdate"), "dd/MM/yyyy HH:mm:ss", Nothing)
                    rcsR.Fields("GIDAIDCommessa").Value = st("gidaidcommessa")
                    'sendeddate optional
                    If Not IsNothing(st("sendeddate")) Then
                        rcsR.Fields("SendedDate").Value = Date.ParseExact(st("sendeddate"), "dd/MM/yyyy HH:mm:ss", Nothing)
                    Else
                        rcsR.Fields("SendedDate").Value = DBNull.Value
                    End If
                    'end optional
                    'enddate optional
                    If st.ContainsKey("completeddate") Then
                        If Not IsNothing(st("completeddate")) Then
                            rcsR.Fields("EndDate").Value = Date.ParseExact(st("completeddate"), "dd/MM/yyyy HH:mm:ss", Nothing)
                        Else
                            rcsR.Fields("EndDate").Value = DBNull.Value
                        End If

                    End If
                    'end optional
                    rcsR.Update()
                Next
            End If
        Catch ex As Exception

        End Try
        Return rcsR
    End Function

    ''' <summary>
    ''' Looks up vIDMachine in the GetPentaLasers list. For each matching entry, it runs
    ''' dllCRM.ResultSimulator.SimulateResults with the machine name (passed twice), that machine's
    ''' file path, a fixed output folder, the burst weights and vDate. Returns True once at least
    ''' one simulation call has returned. Exceptions are swallowed, so a failure after a successful
    ''' simulation still returns True, and a failure before any simulation returns False.
    ''' </summary>
    Function ResultSimulator(vIDMachine As Short, vDate As Date?) As Boolean
        'cerco codice e path
        Dim gidaclient As ServiceReference1.SvcInd40Client = GetServiceReference()
        Dim machinename As String = ""
        Dim pathfiles As String = ""
        Dim pathjobs As String = "D:\results"
        Dim retVal As Boolean = False
        Try
            Dim vLasers = gidaclient.GetPentaLasers()
            Dim dr_result As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(vLasers)
            If dr_result("success") Then
                Dim data As List(Of Dictionary(Of String, Object)) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(dr_result("data"))
                For Each st In data
                    If vIDMachine = CInt(st("idmachine")) Then
                        machinename = st("name")
                        pathfiles = st("filepath")

                        ' GetResultSimul and GetAndWriteResult pass this same array of weights to
                        ' SimulateSingleResult.
                        Dim snumber() As Integer = {30, 12, 7, 3, 2}
                        dllCRM.ResultSimulator.SimulateResults(machinename, machinename, pathfiles, pathjobs, burstWeights:=snumber, sDate:=vDate)
                        retVal = True
                    End If
                Next
            End If

        Catch ex As Exception

        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Lists the jobs queued for a machine. If the service call throws, result stays Nothing,
    ''' parsing it throws inside the second Try, and an empty recordset is returned; the failure
    ''' text is kept only in sr.txt.
    ''' </summary>
    Function GetFileJobs(vIDMachine As Short) As ADODB.Recordset
        Dim gidaclient As ServiceReference1.SvcInd40Client = GetServiceReference()
        Dim result As String

        Try
            result = gidaclient.GetFileJobs(vIDMachine)
            ' Each call overwrites c:\pcinst\sr.txt with the raw reply, or with the error text
            ' when the call fails. If c:\pcinst is missing, nothing is written.
            System.IO.File.WriteAllText("c:\pcinst\sr.txt", result)
        Catch ex As Exception
            Try
                System.IO.File.WriteAllText("c:\pcinst\sr.txt", ex.Message)
            Catch ex2 As Exception

            End Try
        End Try

        Dim rcsR As ADODB.Recordset = New ADODB.Recordset
        With rcsR
            .Fields.Append("IDJob", ADODB.DataTypeEnum.adBigInt)
            .Fields.Append("IDMachine", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("FileName", ADODB.DataTypeEnum.adVarChar, 128)
            .Fields.Append("ProjectName", ADODB.DataTypeEnum.adVarChar, 128)
            .Fields.Append("UserName", ADODB.DataTypeEnum.adVarChar, 64)
            .Fields.Append("SourceIP", ADODB.DataTypeEnum.adVarChar, 32)
            .Fields.Append("SourceFilePath", ADODB.DataTypeEnum.adVarChar, 512)
            .Fields.Append("Status", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("CreationDate", ADODB.DataTypeEnum.adDate)
            .Fields.Append("GIDAIDCommessa", ADODB.DataTypeEnum.adBigInt)
            .Fields.Append("SendedDate", ADODB.DataTypeEnum.adDate)
            .Fields("SendedDate").Attributes = ADODB.FieldAttributeEnum.adFldMayBeNull
            .Open()
        End With

        Try

            Dim dr_result As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(result)
            If dr_result("success") Then
                Dim data As List(Of Dictionary(Of String, Object)) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(dr_result("data"))
                For Each st In data
                    rcsR.AddNew()
                    rcsR.Fields("IDJob").Value = CInt(st("idjob"))
                    rcsR.Fields("IDMachine").Value = CInt(st("idmachine"))
                    rcsR.Fields("FileName").Value = st("filename")
                    rcsR.Fields("ProjectName").Value = st("filename").ToString.Split(".").First
                    rcsR.Fields("UserName").Value = st("username")
                    rcsR.Fields("SourceIP").Value = st("sourceip")
                    rcsR.Fields("SourceFilePath").Value = st("sourcefilepath")
                    rcsR.Fields("Status").Value = st("status")
                    rcsR.Fields("CreationDate").Value = Date.ParseExact(st("creationdate"), "dd/MM/yyyy HH:mm:ss", Nothing)
                    rcsR.Fields("GIDAIDCommessa").Value = st("gidaidcommessa")

                    ' Each item must carry sendeddate, even as null, because it is not checked
                    ' with ContainsKey here.
                    If Not IsNothing(st("sendeddate")) Then
                        rcsR.Fields("SendedDate").Value = Date.ParseExact(st("sendeddate"), "dd/MM/yyyy HH:mm:ss", Nothing)
                    Else
                        rcsR.Fields("SendedDate").Value = DBNull.Value
                    End If

                    rcsR.Update()
                Next
            End If
        Catch ex As Exception

        End Try


        Return rcsR
    End Function

    ''' <summary>
    ''' Takes GetLocalIP's first IPv4 address for the host, or its first address when it has none.
    ''' </summary>
    Private Function retrieve_ip() As String

        Dim strHostName As String = System.Net.Dns.GetHostName()
        Dim strIPAddress As String = GetLocalIP()
        ' This fallback works only while GetLocalIP returns exactly this text when no IPv4 address
        ' exists, so changing that text there disables it. AddressList(0) may then be an IPv6
        ' address, and an empty list throws.
        If strIPAddress = "IP non trovato" Then strIPAddress = System.Net.Dns.GetHostEntry(strHostName).AddressList(0).ToString()

        Return strIPAddress

    End Function

    ''' <summary>
    ''' Lists the files directly in vPath that match vExt, which is a search pattern such as "*.nc"
    ''' rather than a bare extension; subfolders are not searched. A missing folder throws to the
    ''' caller. FileName holds the full path, FileShortName the name alone, and FileDate the
    ''' last-write time with its time of day cut to midnight.
    ''' </summary>
    Function GetFileInFolder(vPath As String, Optional vExt As String = "*.*") As ADODB.Recordset
        Dim records As List(Of String) = System.IO.Directory.GetFiles(vPath, vExt).ToList
        Dim rcsR As ADODB.Recordset = New ADODB.Recordset
        With rcsR
            .Fields.Append("FileName", ADODB.DataTypeEnum.adVarChar, 1024)
            .Fields.Append("FileShortName", ADODB.DataTypeEnum.adVarChar, 128)
            .Fields.Append("FileDate", ADODB.DataTypeEnum.adDate)
            .Fields.Append("LastWriteTime", ADODB.DataTypeEnum.adDate)
            .Fields.Append("CreationTime", ADODB.DataTypeEnum.adDate)
            .Fields.Append("LastAccessTime", ADODB.DataTypeEnum.adDate)
            .Open()
        End With

        For Each f In records
            rcsR.AddNew()
            rcsR.Fields("FileName").Value = f
            rcsR.Fields("FileShortName").Value = System.IO.Path.GetFileName(f)
            rcsR.Fields("FileDate").Value = System.IO.File.GetLastWriteTime(f).Date
            rcsR.Fields("LastWriteTime").Value = System.IO.File.GetLastWriteTime(f)
            rcsR.Fields("CreationTime").Value = System.IO.File.GetCreationTime(f)
            rcsR.Fields("LastAccessTime").Value = System.IO.File.GetLastAccessTime(f)
            rcsR.Update()
        Next

        Return rcsR
    End Function


    ''' <summary>
    ''' Packs the source file into a JSON record at vDestPath, then registers the file name with the
    ''' service through LinkFileToMachine. The raw reply is kept in a .log file beside the record,
    ''' and the idjob from that reply is returned. There is no Try, so file and service errors reach
    ''' the caller, and success is not checked before data is read.
    ''' </summary>
    Function WriteFileResultDat(vSourcePath As String, vDestPath As String, vIDMachine As Short, vSourceIP As String, vUserName As String, vIDCommessa As Integer) As Integer
        Dim gidaclient As ServiceReference1.SvcInd40Client = GetServiceReference()


        Dim FileName As String = System.IO.Path.GetFileName(vSourcePath)
        Dim Extension As String = System.IO.Path.GetExtension(vSourcePath)
        Dim CreationTime As DateTime = System.IO.File.GetCreationTime(vSourcePath)
        Dim LastAccessTime As DateTime = System.IO.File.GetLastAccessTime(vSourcePath)
        Dim LastWriteTime As DateTime = System.IO.File.GetLastWriteTime(vSourcePath)
        Dim FileContent As String = StringToBase64(System.IO.File.ReadAllText(vSourcePath))
        Dim dictFile As Dictionary(Of String, String) = New Dictionary(Of String, String)
        dictFile.Add("FileName", FileName)
        dictFile.Add("Extension", Extension)
        ' The dictionary holds strings, so the three DateTime values are turned into text in the
        ' current culture's default format before they reach the JSON.
        dictFile.Add("CreationTime", CreationTime)
        dictFile.Add("LastAccessTime", LastAccessTime)
        dictFile.Add("LastWriteTime", LastWriteTime)
        dictFile.Add("FileContent", FileContent)
        Dim strData As String = Newtonsoft.Json.JsonConvert.SerializeObject(dictFile)

        ' The destination folder is created when it is missing. vDestPath must include a folder
        ' part, because a bare file name gives an empty parent and CreateDirectory then throws.
        Dim parentDirectory As String = System.IO.Path.GetDirectoryName(vDestPath)
        If Not System.IO.Directory.Exists(parentDirectory) Then
            System.IO.Directory.CreateDirectory(parentDirectory)
        End If
        System.IO.File.WriteAllText(vDestPath, strData)

        Dim risp As String = gidaclient.LinkFileToMachine(FileName, vIDMachine, vSourceIP, vUserName, vIDCommessa)
        ' The log path is the lower-cased destination with every ".dat" replaced by ".log":
        ' "Out\Job.DAT" becomes "out\job.log". A destination without ".dat" gives the same path,
        ' and the reply then overwrites the JSON just written.
        Dim destLogPath As String = vDestPath.ToLower.Replace(".dat", ".log")
        System.IO.File.WriteAllText(destLogPath, risp)

        Dim result As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(risp)
        Dim dictdata As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(result.Item("data"))
        ' idjob is converted from the parsed number to Integer. A reply without data or idjob
        ' throws to the caller.
        Dim vIDJob As Integer = dictdata.Item("idjob")

        Return vIDJob

    End Function


    ''' <summary>
    ''' Makes the same service call and idjob extraction as WriteFileResultDat but writes no file.
    ''' The reply's success flag is not consulted, so a reply that lacks data or idjob throws to the
    ''' caller.
    ''' </summary>
    Function LinkFileToMachine(vFileName As String, vIDMachine As Short, vSourceIP As String, vUserName As String, vIDCommessa As Integer) As Integer
        Dim gidaclient As ServiceReference1.SvcInd40Client = GetServiceReference()
        Dim risp As String = gidaclient.LinkFileToMachine(vFileName, vIDMachine, vSourceIP, vUserName, vIDCommessa)
        Dim result As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(risp)
        Dim dictdata As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(result.Item("data"))
        Dim vIDJob As Integer = dictdata.Item("idjob")
        Return vIDJob
    End Function


    ''' <summary>
    ''' Returns the first IPv4 address, in the order the resolver lists the host's addresses. When
    ''' there is none, it returns the fixed text "IP non trovato", which retrieve_ip compares
    ''' against. Resolver errors from Dns are not caught.
    ''' </summary>
    Function GetLocalIP() As String
        Dim hostName As String = System.Net.Dns.GetHostName()
        Dim ipEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(hostName)

        For Each ip In ipEntry.AddressList
            If ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                Return ip.ToString()
            End If
        Next

        Return "IP non trovato"
    End Function


    ''' <summary>
    ''' Returns "success#&lt;idjob&gt;", "askifoverwrite#&lt;message&gt;" or
    ''' "error#&lt;message&gt;". With no vSourceIP, the first IPv4 host address is sent.
    ''' </summary>
    Function SendFileJob(vSourcePath As String, vIDMachineDest As Short, vUserName As String, vIDCommessa As Integer, Overwrite As Boolean, Optional vSourceIP As String = "") As String
        Dim gidaclient As ServiceReference1.SvcInd40Client = GetServiceReference()
        Dim sourceIP = ""
        ' An empty vSourceIP, the default, falls back to retrieve_ip, so the address sent is this
        ' host's address as the resolver reports it.
        If vSourceIP = "" Then
            sourceIP = retrieve_ip()
        Else
            sourceIP = vSourceIP
        End If
        ' This method reads nothing from vSourcePath itself; the path text goes to the service as
        ' it is. No Try surrounds the call or the parsing, so any exception reaches the caller
        ' instead of an "error#" string.
        Dim result As String = gidaclient.SendFileToMachine(vSourcePath, vIDMachineDest, sourceIP, vUserName, vIDCommessa, Overwrite)
        Dim risp As String = ""
        Dim dict As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(result)
        ' data is parsed before success is checked. Both success and failure replies must
        ' therefore carry data as JSON text, and on failure it must hold askifoverwrite.
        Dim data As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(dict("data"))
        If dict("success") Then
            risp = "success#" + CInt(data("idjob")).ToString
        Else
            'verifico se era per sovrascrivere
            Dim askifOverwrite As Boolean = data("askifoverwrite")
            ' The flag only chooses the prefix; in both failure cases the text after '#' is
            ' error_message.
            If askifOverwrite Then
                risp = "askifoverwrite#" + dict("error_message").ToString
            Else
                risp = "error#" + dict("error_message").ToString
            End If
        End If
        Return risp
    End Function

    ''' <summary>
    ''' Registers a station with the service and returns one row for each machine in the reply, each
    ''' tagged with IDStation. data is JSON text whose machines member is JSON text again, so the
    ''' reply is parsed three times. A failure reply gives an empty recordset, while errors in the
    ''' call or the parsing reach the caller.
    ''' </summary>
    Function AddStationREM(IDStation As Short, ServerName As String, UserName As String, Password As String) As ADODB.Recordset
        Dim rcsR As ADODB.Recordset = New ADODB.Recordset
        With rcsR
            .Fields.Append("IDStation", ADODB.DataTypeEnum.adBigInt)
            .Fields.Append("ID", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("IDMachine", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("DMachine", ADODB.DataTypeEnum.adVarChar, 255)
            .Fields.Append("IPMachine", ADODB.DataTypeEnum.adVarChar, 32)
            .Fields.Append("IDLanbemex", ADODB.DataTypeEnum.adInteger)
            .Open()
        End With

        Dim lanbemexClient As ServiceReference1.SvcInd40Client = GetServiceReference()
        Dim risp = lanbemexClient.AddStationREM(IDStation, ServerName, UserName, Password)

        Dim dict = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(risp)
        If dict("success") Then

            Dim dictdata = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(dict("data"))
            Dim lstdata = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(dictdata("machines"))
            For Each machine In lstdata
                'scrivo nella tabella
                rcsR.AddNew()
                rcsR.Fields("IDStation").Value = IDStation
                rcsR.Fields("ID").Value = machine("id")
                rcsR.Fields("IDMachine").Value = machine("idmachine")
                rcsR.Fields("DMachine").Value = machine("dmachine")
                ' IDLanbemex takes the reply's idgida value.
                rcsR.Fields("IDLanbemex").Value = machine("idgida")
                rcsR.Update()
            Next

        End If

        Return rcsR
    End Function
    ''' <summary>
    ''' Returns the service's own Boolean unchanged. This call has no JSON envelope and no Try.
    ''' </summary>
    Function LinkMachineRemToLANBEMEX(IDStation As Short, ID As Short, IDGIDA As Short) As Boolean
        Dim lanbemexClient As ServiceReference1.SvcInd40Client = GetServiceReference()
        Return lanbemexClient.LinkMachinesREM(IDStation, ID, IDGIDA)
    End Function

    ''' <summary>
    ''' Sends the caller's list as a JSON array as it stands, so each dictionary must already use
    ''' the keys the service reads. The other overload builds them as commessa, codtesto and
    ''' quantita.
    ''' </summary>
    Function AddCommesseREM(IDStation As Short, data As List(Of Dictionary(Of String, Object))) As Boolean
        Dim lanbemexClient As ServiceReference1.SvcInd40Client = GetServiceReference()
        Dim datajson As String = Newtonsoft.Json.JsonConvert.SerializeObject(data)
        Return lanbemexClient.AddCommesseREM(IDStation, datajson)
    End Function
    ''' <summary>
    ''' Builds a one-item list for the service. The commessa code joins vIDCommessa padded to 10
    ''' digits and vIDCommessaDett padded to 4 digits with a hyphen: 123 and 5 give
    ''' "0000000123-0005". That is 15 characters, the length GetDataFromCommesseREM checks before
    ''' splitting on the hyphen.
    ''' </summary>
    Function AddCommesseREM(IDStation As Short, vIDCommessa As Integer, vIDCommessaDett As Short, vProgramma As String, vQta As Short) As Boolean

        Dim data = New List(Of Dictionary(Of String, Object))
        Dim dict = New Dictionary(Of String, Object)
        Dim commessa As String = Format(vIDCommessa, "0000000000") + "-" + Format(vIDCommessaDett, "0000")
        Dim testo As String = vProgramma
        dict.Add("commessa", commessa)
        dict.Add("codtesto", testo)
        dict.Add("quantita", vQta)
        data.Add(dict)

        Dim lanbemexClient As ServiceReference1.SvcInd40Client = GetServiceReference()
        Dim datajson As String = Newtonsoft.Json.JsonConvert.SerializeObject(data)
        Return lanbemexClient.AddCommesseREM(IDStation, datajson)
    End Function

    ''' <summary>
    ''' Reads the program table for IDLanbemex and asks the service to fetch each row's file into
    ''' vDestPath, passing vOverwrite through. Each row records the Boolean the service returned for
    ''' its file, with a 1-based counter as ID. Only the first table of the DataSet is read, and
    ''' service errors reach the caller.
    ''' </summary>
    Function GetTableAndFilesProgrammiREM(IDLanbemex As Short, vDestPath As String, Optional vOverwrite As Boolean = False) As ADODB.Recordset
        Dim lanbemexClient As ServiceReference1.SvcInd40Client = GetServiceReference()
        Dim k As Integer = 0

        Dim rcsR As New ADODB.Recordset
        Dim ds As DataSet

        ds = lanbemexClient.GetTableProgrammiREM(IDLanbemex)

        With rcsR
            .Fields.Append("ID", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("Programma", ADODB.DataTypeEnum.adVarChar, 255)
            .Fields.Append("FileName", ADODB.DataTypeEnum.adVarChar, 255)
            .Fields.Append("Download", ADODB.DataTypeEnum.adBoolean)
            .Open()
        End With
        Dim download As Boolean
        For Each dr As DataRow In ds.Tables(0).Rows
            ' The file is fetched before its row is added, one service call per row, so the time
            ' taken grows with the size of the table.
            download = lanbemexClient.GetFileProgrammaREM(IDLanbemex, dr.Item("filename"), vDestPath, vOverwrite)
            k = k + 1
            rcsR.AddNew()
            rcsR.Fields("ID").Value = k
            rcsR.Fields("Programma").Value = dr.Item("programma")
            rcsR.Fields("FileName").Value = dr.Item("FileName")
            rcsR.Fields("Download").Value = download
            rcsR.Update()
            ' DoEvents lets the calling window process pending messages between downloads. This
            ' keeps it responsive, but it also lets other UI events run in the middle of the loop.
            Application.DoEvents()
        Next
        'filtro 
        rcsR.Filter = "download=0"
        rcsR.Filter = ""

        Return rcsR
    End Function

    ''' <summary>
    ''' Lists the file paths the service reports for this machine under GetFileJobsUnLinked; data is
    ''' JSON text holding an array of path strings. FileDate comes from this computer's file system,
    ''' so a path that is not present here gives the API's fixed default time instead of an error.
    ''' Exceptions return the rows added so far, with a message box shown only when a debugger is
    ''' attached.
    ''' </summary>
    Function GetFileJobUnlinked(vIDMachine As Short) As ADODB.Recordset
        Dim gidaclient As ServiceReference1.SvcInd40Client = GetServiceReference()

        Dim rcsR As ADODB.Recordset = New ADODB.Recordset
        With rcsR
            .Fields.Append("FileName", ADODB.DataTypeEnum.adVarChar, 255)
            .Fields.Append("FileDate", ADODB.DataTypeEnum.adDate)
            .Fields.Append("ProjectName", ADODB.DataTypeEnum.adVarChar, 128)
            .Open()
        End With

        Try
            Dim vRisp As String = gidaclient.GetFileJobsUnLinked(vIDMachine)
            Dim dr_result As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(vRisp)
            If dr_result("success") Then
                Dim data As List(Of String) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of String))(dr_result("data"))
                For Each filename In data
                    rcsR.AddNew()
                    rcsR.Fields("FileName").Value = filename
                    rcsR.Fields("FileDate").Value = System.IO.File.GetLastWriteTime(filename).Date
                    rcsR.Fields("ProjectName").Value = System.IO.Path.GetFileNameWithoutExtension(filename)
                    rcsR.Update()
                Next
            End If
        Catch ex As Exception
            If System.Diagnostics.Debugger.IsAttached Then
                MsgBox(ex.Message)
            End If
        End Try

        Return rcsR
    End Function

    ''' <summary>
    ''' Returns True whatever the reply says; a failure reaches the caller only as an exception from
    ''' the call.
    ''' </summary>
    Function UpdateIDLanbemexCommessa(vIDJob As Integer, vLanbemexIDCommessa As Integer) As Boolean
        Dim gidaclient As ServiceReference1.SvcInd40Client = GetServiceReference()
        Dim risp As String = gidaclient.UpdateIDLanbemexCommessa(vIDJob, vLanbemexIDCommessa)
        gidaclient = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Works like GetFileJobUnlinked, but each item is an object carrying idjob and filename, and
    ''' each row includes IDJob. It has the same default date for paths not present here and the
    ''' same error handling.
    ''' </summary>
    Function GetFileJobUnCommissioned(vIDMachine As Short) As ADODB.Recordset
        Dim gidaclient As ServiceReference1.SvcInd40Client = GetServiceReference()

        Dim rcsR As ADODB.Recordset = New ADODB.Recordset
        With rcsR
            .Fields.Append("IDJob", ADODB.DataTypeEnum.adBigInt)
            .Fields.Append("FileName", ADODB.DataTypeEnum.adVarChar, 255)
            .Fields.Append("FileDate", ADODB.DataTypeEnum.adDate)
            .Fields.Append("ProjectName", ADODB.DataTypeEnum.adVarChar, 128)
            .Open()
        End With

        Try
            Dim vRisp As String = gidaclient.GetFileJobsUnCommissioned(vIDMachine)
            Dim dr_result As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(vRisp)
            If dr_result("success") Then
                Dim data As List(Of Dictionary(Of String, Object)) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Dictionary(Of String, Object)))(dr_result("data"))
                For Each st In data
                    rcsR.AddNew()
                    rcsR.Fields("IDJob").Value = st("idjob")
                    rcsR.Fields("FileName").Value = st("filename")
                    rcsR.Fields("FileDate").Value = System.IO.File.GetLastWriteTime(st("filename")).Date
                    rcsR.Fields("ProjectName").Value = System.IO.Path.GetFileNameWithoutExtension(st("filename"))
                    rcsR.Update()
                Next
            End If
        Catch ex As Exception
            If System.Diagnostics.Debugger.IsAttached Then
                MsgBox(ex.Message)
            End If
        End Try

        Return rcsR
    End Function
    ''' <summary>
    ''' Reads the same table as GetTableAndFilesProgrammiREM without fetching any file: each row
    ''' gets a 1-based ID and Download set to False. There is no Try, so service errors reach the
    ''' caller.
    ''' </summary>
    Function GetTableProgrammiREM(IDLanbemex As Short) As ADODB.Recordset
        Dim lanbemexClient As ServiceReference1.SvcInd40Client = GetServiceReference()
        Dim k As Integer = 0

        Dim rcsR As New ADODB.Recordset
        Dim ds As DataSet

        ds = lanbemexClient.GetTableProgrammiREM(IDLanbemex)

        With rcsR
            .Fields.Append("ID", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("Programma", ADODB.DataTypeEnum.adVarChar, 255)
            .Fields.Append("FileName", ADODB.DataTypeEnum.adVarChar, 255)
            .Fields.Append("Download", ADODB.DataTypeEnum.adBoolean)
            .Open()
        End With

        For Each dr As DataRow In ds.Tables(0).Rows

            k = k + 1
            rcsR.AddNew()
            rcsR.Fields("ID").Value = k
            rcsR.Fields("Programma").Value = dr.Item("programma")
            rcsR.Fields("FileName").Value = dr.Item("FileName")
            rcsR.Fields("Download").Value = False
            rcsR.Update()
        Next

        Return rcsR
    End Function

    ''' <summary>
    ''' Turns the service's production data for one order into a recordset sorted by the Data
    ''' column, ascending. Each recordset field is filled from the DataRow column of the same name,
    ''' with three exceptions. IDCommessa and IDCommessaDett come from splitting the row's Commessa
    ''' code, and a null NomeUtente becomes "na". There is no Try here.
    ''' </summary>
    Function GetDataFromCommesseREM(IDLanbemex As Short, vCommessa As String, TestMode As Boolean) As ADODB.Recordset
        Dim lanbemexClient As ServiceReference1.SvcInd40Client = GetServiceReference()
        Dim ds As DataSet = lanbemexClient.GetDataCommesseREM(IDLanbemex, vCommessa, TestMode)
        Dim rcsR As New ADODB.Recordset

        'Pezzi funzionante

        With rcsR
            .Fields.Append("IDCommessa", ADODB.DataTypeEnum.adBigInt)
            .Fields.Append("IDCommessaDett", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("Data", ADODB.DataTypeEnum.adDate)
            .Fields.Append("NomeUtente", ADODB.DataTypeEnum.adVarChar, 255)
            .Fields.Append("Fase", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("Programma", ADODB.DataTypeEnum.adVarChar, 255)
            .Fields.Append("PezziProdotti", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("NPieghe", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("TempoLavoro", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("TempoAttrezzaggio", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("TempoProgrammazione", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("TempoAllarme", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("TempoFerma", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("TempoMovimentoPestone", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("TempoPrimoPezzo", ADODB.DataTypeEnum.adInteger)
            .Open()
        End With

        For Each dr As DataRow In ds.Tables(0).Select("", "Data")
            Dim str As String = Ctrl_Null(dr("Commessa"), False)
            Dim arrStr() As String
            ' A 15-character code such as "0000000123-0005" splits into "0000000123" and "0005".
            ' Any other code, including an empty or null Commessa, falls back to vCommessa padded
            ' to 10 digits, with "0001" in test mode or "0000" otherwise: vCommessa "42" with
            ' TestMode gives 42 and 1. In that case vCommessa must be numeric, or CLng throws.
            If str.Length = 15 Then arrStr = str.Split("-") Else arrStr = New String() {Format(CLng(vCommessa), "0000000000"), IIf(TestMode, "0001", "0000")}

            rcsR.AddNew()
            ' Fields are matched by name. Every field not handled specially needs a DataTable
            ' column of the same name, or the lookup throws.
            For i As Int16 = 0 To rcsR.Fields.Count - 1
                Dim vcampo As String = rcsR.Fields(i).Name
                If vcampo = "NomeUtente" Then
                    If IsDBNull(dr(vcampo)) Then
                        rcsR.Fields(vcampo).Value = "na"
                    ElseIf IsNothing(dr(vcampo)) Then
                        rcsR.Fields(vcampo).Value = "na"
                    Else
                        rcsR.Fields(vcampo).Value = dr(vcampo)
                    End If
                ElseIf vcampo = "IDCommessa" Then
                    rcsR.Fields(vcampo).Value = CLng(arrStr(0))
                ElseIf vcampo = "IDCommessaDett" Then
                    rcsR.Fields(vcampo).Value = CInt(arrStr(1))
                Else
                    rcsR.Fields(vcampo).Value = dr(vcampo)
                End If
            Next
            rcsR.Update()
        Next

        Return rcsR
    End Function

    ''' <summary>
    ''' Converts Nothing or DBNull to "", trims when vTrim is set, and cuts the text to maxlenght
    ''' characters when maxlenght is not 0, trimming again after the cut. For example, "  abcdef  "
    ''' with trimming and 3 gives "abc", and " abcdef" without trimming and 3 gives " ab". A
    ''' negative maxlenght makes Substring throw. Values that are not strings go through VB's
    ''' default conversion to text.
    ''' </summary>
    Function Ctrl_Null(vTxt As Object, Optional vTrim As Boolean = False, Optional maxlenght As Integer = 0) As String
        Dim str As String = ""
        If Not (IsNothing(vTxt) OrElse IsDBNull(vTxt)) Then
            str = vTxt
        End If
        'vuoto 
        If vTrim Then
            str = Trim(str)
        End If
        If maxlenght <> 0 Then
            If str.Length > maxlenght Then
                str = str.Substring(0, maxlenght)
                If vTrim Then
                    str = str.Trim()
                End If

            End If
        End If

        Return str
    End Function

    ''' <summary>
    ''' Builds a simulated result for an NC file under vPathDest\vIDCommessa. It copies the NC file
    ''' there, writes simulated .ldo text beside it, and reads stats from the copy with
    ''' GetLaserStatSimul. It then writes result.dat, a JSON object whose stat, text, job and data
    ''' members are Base64 text, and returns the simulated .ldo text. Errors while building
    ''' result.dat are swallowed, so the .ldo can exist without a result.dat; earlier errors reach
    ''' the caller.
    ''' </summary>
    Function GetResultSimul(vIDCommessa As Integer, vIDJob As Integer, vCMacchina As Short, vPathDest As String, machineType As String, machineName As String, ncFullFileName As String,
                            iniTime As DateTime, endTime As DateTime) As String
        Dim snumber() As Integer = {30, 12, 7, 3, 2}
        Dim ncFileName As String = IO.Path.GetFileName(ncFullFileName)
        Dim LDOText As String = dllCRM.ResultSimulator.SimulateSingleResult(machineType, machineName, ncFileName, iniTime, endTime, 2, snumber)

        Dim dictStat As New Dictionary(Of String, Object)

        Dim ApplicationDataPath As String = System.Windows.Forms.Application.LocalUserAppDataPath
        'scrivo il file
        Dim pathDest = vPathDest + "\" + vIDCommessa.ToString
        ' The .ldo name is the lower-cased NC name with ".nc" replaced, so "Part.NC" gives
        ' "part.ldo".
        Dim ldoFullFileName = pathDest + "\" + ncFileName.ToLower.Replace(".nc", ".ldo")
        Dim ncCopyFullFileName = vPathDest + "\" + vIDCommessa.ToString + "\" + ncFileName
        If Not IO.Directory.Exists(pathDest) Then
            IO.Directory.CreateDirectory(pathDest)
        End If
        ' The copy replaces any earlier file of the same name in that order folder.
        IO.File.Copy(ncFullFileName, ncCopyFullFileName, True)
        Dim parentDirectory As String = System.IO.Path.GetDirectoryName(ldoFullFileName)
        If Not System.IO.Directory.Exists(parentDirectory) Then
            System.IO.Directory.CreateDirectory(parentDirectory)
        End If
        If System.IO.File.Exists(ldoFullFileName) Then
            System.IO.File.Delete(ldoFullFileName)
        End If

        System.IO.File.WriteAllText(ldoFullFileName, LDOText)

        dictStat = GetLaserStatSimul(ncCopyFullFileName)

        'dati da scrivere nel dat
        Dim dictJob As New Dictionary(Of String, Object)
        dictJob.Add("IDJob", vIDJob)
        dictJob.Add("IDMachine", vCMacchina)
        dictJob.Add("FileName", ncFileName)
        dictJob.Add("SourceIP", "0.0.0.0")
        dictJob.Add("UserName", "on board")
        dictJob.Add("SourceFilePath", Nothing)
        ' The job record uses fixed values: Status 3, a fixed source IP and user name, no source
        ' path, and iniTime as both the creation and the sending time.
        dictJob.Add("Status", 3)
        dictJob.Add("CreationDate", iniTime)
        dictJob.Add("SendedDate", iniTime)
        dictJob.Add("CompletedDate", endTime)
        dictJob.Add("LanbemexIDCommessa", vIDCommessa)
        Dim strDictjob As String = Newtonsoft.Json.JsonConvert.SerializeObject(dictJob)

        Dim dictResultLanbemex As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Try
            ' dictStat must contain stat, text and data. A missing key, or a Nothing dictStat,
            ' throws here, and result.dat is not written.
            dictResultLanbemex.Add("stat", StringToBase64(dictStat("stat")))
            dictResultLanbemex.Add("text", StringToBase64(dictStat("text")))
            dictResultLanbemex.Add("job", StringToBase64(strDictjob))
            dictResultLanbemex.Add("data", StringToBase64(dictStat("data")))
            ' result.dat's creation time is iniTime shifted by the negated random minute value
            ' plus one, and then by the negated random second value. Its last access and last
            ' write times are set to endTime.
            Dim rndMinuti As Integer = -GetNumeroCasuale(10, 1) + 1
            Dim rndSecondi As Integer = -GetNumeroCasuale(59, 1)
            Dim newTime = DateAdd("n", rndMinuti, iniTime)
            newTime = DateAdd("s", rndSecondi, newTime)
            Dim pathDestDat = vPathDest + "\" + vIDCommessa.ToString + "\result.dat"
            Dim strDataLANBEMEX As String = Newtonsoft.Json.JsonConvert.SerializeObject(dictResultLanbemex)
            System.IO.File.WriteAllText(pathDestDat, strDataLANBEMEX)
            IO.File.SetCreationTime(pathDestDat, newTime)
            IO.File.SetLastAccessTime(pathDestDat, endTime)
            IO.File.SetLastWriteTime(pathDestDat, endTime)

        Catch ex As Exception

        End Try

        Return LDOText
    End Function

    ''' <summary>
    ''' Reads a job table stored as XML at a fixed path and returns the FileName of the first row
    ''' whose IDJob equals vIDJob. The read is outside the Try, so a missing or unreadable file
    ''' throws to the caller. Only the file's first table is searched.
    ''' </summary>
    Function GetNCFileName4Simulator(vIDJob As Integer) As String
        Dim dsFlatDatabase As New DataSet
        dsFlatDatabase.ReadXml("C:\ProgramData\mimeza\LanbemexInd40\1.0.0.0\penta.job")
        Dim dtjobs As DataTable = dsFlatDatabase.Tables(0)
        Try
            ' The filter is "IDJob=" followed by the number, for example "IDJob=17". First throws
            ' when no row matches, and the Catch turns that into "".
            Dim dr As DataRow = dtjobs.Select("IDJob=" + vIDJob.ToString).First
            Dim ncFileName As String = dr("FileName")
            Return ncFileName
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Produces result.dat for a finished job and closes the job on the service. If an .ldo named
    ''' after the NC file exists in vPathLdo, the start and end times are taken from it, and when
    ''' both are found its text is used as it is. Otherwise SimulateSingleResult supplies the text.
    ''' Working copies go to the user's local application data folder and are deleted once
    ''' result.dat is written. Returns JSON with DataIni and DataEnd, the times actually used.
    ''' </summary>
    Function GetAndWriteResult(vIDCommessa As Integer, vIDJob As Integer, vCMacchina As Short, vPathDest As String, vPathLdo As String, machineType As String,
                               machineName As String, ncFullFileName As String,
                            iniTime As DateTime, endTime As DateTime) As String
        Dim snumber() As Integer = {30, 12, 7, 3, 2}
        Dim ncFileName As String = IO.Path.GetFileName(ncFullFileName)
        Dim LDOText As String = ""
        Dim pathlDO As String = vPathLdo + "\" + ncFileName.ToLower.Replace(".nc", ".ldo")
        If IO.File.Exists(pathlDO) Then
            Dim init_searched As Boolean = False
            Dim end_searched As Boolean = False
            Dim dtTimeInit, dtTimeEnd As DateTime
            dtTimeInit = iniTime
            dtTimeEnd = DateTime.MinValue
            Dim dictTime As Dictionary(Of String, Object) = Nothing
            Dim linesFile As String() = IO.File.ReadAllLines(pathlDO)
            ' Each line must parse to a JSON object, or this method throws. The first line holding
            ' MachineStatus gives the start from its DateTime, and every later line with DateTime
            ' moves the end, so the end comes from the last such line. Take lines A (DateTime
            ' only), B (MachineStatus with t1), C (DateTime t2) and D (neither): A is skipped, the
            ' start is t1 and the end is t2. A lone start line sets no end.
            For Each line As String In linesFile
                dictTime = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(line)
                If Not init_searched Then
                    If dictTime.ContainsKey("MachineStatus") Then
                        dtTimeInit = DateTime.ParseExact(dictTime("DateTime"), "dd/MM/yyyy HH:mm:ss", Nothing)
                        dtTimeEnd = dtTimeInit
                        init_searched = True
                    End If
                Else
                    If dictTime.ContainsKey("DateTime") Then
                        dtTimeEnd = DateTime.ParseExact(dictTime("DateTime"), "dd/MM/yyyy HH:mm:ss", Nothing)
                        end_searched = True
                    End If
                End If
            Next
            ' The real .ldo text is used only when both times were found. If no line has
            ' "MachineStatus", the start stays the caller's iniTime.
            If init_searched And end_searched Then
                iniTime = dtTimeInit
                endTime = dtTimeEnd
                LDOText = IO.File.ReadAllText(pathlDO)
            Else
                ' Without both times, the end is the start plus random seconds and minutes from
                ' GetNumeroCasuale, and text is simulated for that span.
                iniTime = dtTimeInit
                endTime = DateAdd("n", GetNumeroCasuale(30, 5), DateAdd("s", GetNumeroCasuale(59, 0), dtTimeInit))
                LDOText = dllCRM.ResultSimulator.SimulateSingleResult(machineType, machineName, ncFileName, iniTime, endTime, 2, snumber)
            End If
        Else
            ' With no .ldo file, the caller's iniTime and endTime are used unchanged.
            LDOText = dllCRM.ResultSimulator.SimulateSingleResult(machineType, machineName, ncFileName, iniTime, endTime, 2, snumber)
        End If
        Dim dictStat As New Dictionary(Of String, Object)

        Dim ApplicationDataPath As String = System.Windows.Forms.Application.LocalUserAppDataPath
        'scrivo il file

        Dim ldoFullFileName = ApplicationDataPath + "\" + ncFileName.ToLower.Replace(".nc", ".ldo")
        ' Working files are named only after the NC file, so a later call for the same name
        ' replaces the files of an earlier one.
        Dim ncCopyFullFileName = ApplicationDataPath + "\" + ncFileName

        IO.File.Copy(ncFullFileName, ncCopyFullFileName, True)

        If System.IO.File.Exists(ldoFullFileName) Then
            System.IO.File.Delete(ldoFullFileName)
        End If

        System.IO.File.WriteAllText(ldoFullFileName, LDOText)

        dictStat = GetLaserStatSimul(ncCopyFullFileName)

        'dati da scrivere nel dat
        Dim dictJob As New Dictionary(Of String, Object)
        dictJob.Add("IDJob", vIDJob)
        dictJob.Add("IDMachine", vCMacchina)
        dictJob.Add("FileName", ncFileName)
        dictJob.Add("SourceIP", "0.0.0.0")
        dictJob.Add("UserName", "on board")
        dictJob.Add("SourceFilePath", Nothing)
        dictJob.Add("Status", 3)
        dictJob.Add("CreationDate", iniTime)
        dictJob.Add("SendedDate", iniTime)
        dictJob.Add("CompletedDate", endTime)
        dictJob.Add("LanbemexIDCommessa", vIDCommessa)
        Dim strDictjob As String = Newtonsoft.Json.JsonConvert.SerializeObject(dictJob)

        Dim dictResultLanbemex As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Try
            dictResultLanbemex.Add("stat", StringToBase64(dictStat("stat")))
            dictResultLanbemex.Add("text", StringToBase64(dictStat("text")))
            dictResultLanbemex.Add("job", StringToBase64(strDictjob))
            dictResultLanbemex.Add("data", StringToBase64(dictStat("data")))
            Dim rndMinuti As Integer = -GetNumeroCasuale(10, 1) + 1
            Dim rndSecondi As Integer = -GetNumeroCasuale(59, 1)
            Dim newTime = DateAdd("n", rndMinuti, iniTime)
            newTime = DateAdd("s", rndSecondi, newTime)

            Dim pathDest = vPathDest + "\" + vIDCommessa.ToString
            If Not IO.Directory.Exists(pathDest) Then
                IO.Directory.CreateDirectory(pathDest)
            End If
            Dim pathDestDat = pathDest + "\result.dat"
            Dim strDataLANBEMEX As String = Newtonsoft.Json.JsonConvert.SerializeObject(dictResultLanbemex)
            System.IO.File.WriteAllText(pathDestDat, strDataLANBEMEX)
            ' The working files are deleted only after result.dat is written. If anything in this
            ' Try throws, they stay in the application data folder.
            System.IO.File.Delete(ldoFullFileName)
            System.IO.File.Delete(ncCopyFullFileName)

        Catch ex As Exception

        End Try

        Dim lanbemexClient As ServiceReference1.SvcInd40Client = GetServiceReference()
        ' CloseJob runs even when result.dat could not be written, and it is given the endTime
        ' chosen above. Its reply is not checked, and a failing call throws to the caller.
        lanbemexClient.CloseJob(vIDJob, endTime)
        lanbemexClient = Nothing
        Dim dictResult As New Dictionary(Of String, Object)
        dictResult.Add("DataIni", iniTime)
        dictResult.Add("DataEnd", endTime)
        ' Json.NET writes the two DateTime values in its default ISO 8601 form, not the dd/MM/yyyy
        ' layout used when reading.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(dictResult)

    End Function

End Class
