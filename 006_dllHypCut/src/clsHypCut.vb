' Gives COM clients a small front end to the HCS data service and to job result files on disk.
' Each service method builds a BasicHttpBinding client for port 8171, makes one call, closes the
' client, and returns any exception as a message instead of throwing. The job methods scan a
' folder for jobres*.dat files. Each file holds Base64 text of a JSON object that maps table names
' to lists of rows, and these rows are copied into in-memory ADODB recordsets whose columns
' GetTblJob and GetTblJobDett declare. The remaining helpers read whole text files as UTF-8.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports System.ServiceModel
Imports ADODB

''' <summary>
''' ComClass registers the class, its interface and its event interface under these three fixed
''' GUIDs, so changing one breaks COM clients already bound to it.
''' </summary>
<ComClass(clsHypCut.ClassId, clsHypCut.InterfaceId, clsHypCut.EventsId)> _
Public Class clsHypCut

#Region "Dichiarazioni"
    Public Const ClassId As String = "584D24E5-FC30-4651-A1DE-E309452EF83D"
    Public Const InterfaceId As String = "80AD98FD-6E8A-4FF9-B8BE-FC7ECD9B3F14"
    Public Const EventsId As String = "EA680A0A-BE96-4544-AAB1-AF275CF221CF"

    Public Event LaserData(ip As String, path As String)
#End Region

#Region "Costruttori"
    ''' <summary>
    ''' COM activation needs this public parameterless constructor; the class keeps no state, so
    ''' each call stands alone.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' Decodes the file as UTF-8 unless it starts with a byte-order mark of another encoding; a
    ''' missing or unreadable file throws to the caller.
    ''' </summary>
    Public Function ReadNRP2File(vFileName As String) As String

        Dim UTF8 As New System.Text.UTF8Encoding()

        Return File.ReadAllText(vFileName, UTF8)
    End Function

    ''' <summary>
    ''' IPGIDA chooses the service host, while IPService is only forwarded as the laser address
    ''' argument; vText goes out unchanged as the data argument. Returns True only when the reply
    ''' does not start with "Error"; otherwise vError holds the reply or the exception text.
    ''' </summary>
    Public Function SendNestingFile(vText As String, vFileName As String, vRemotePath As String, IPService As String, IPGIDA As String, ByRef vError As String) As Boolean
        Dim vRet As Boolean = False
        Dim vRetService As String = ""
        vError = ""

        Try
            Dim vIP As String = "http://localhost:8171/HCService/DataService/"
            If IPGIDA.Trim <> "" Then
                vIP = "http://" & IPGIDA.Trim & ":8171/HCService/DataService/"
            End If
            Dim address As New EndpointAddress(vIP)
            Dim binding As New BasicHttpBinding()
            ' Integer.MaxValue lifts BasicHttpBinding's 65536-byte default so that large nesting
            ' files and replies fit.
            binding.MaxReceivedMessageSize = Integer.MaxValue
            ' Thirty-second limits here, against one minute in the other service calls, bound how
            ' long a COM caller stays blocked on an unreachable host.
            binding.ReceiveTimeout = New System.TimeSpan(0, 0, 30)
            binding.SendTimeout = New System.TimeSpan(0, 0, 30)
            Dim cli As New dllHypCut.HCS_Service.DataServiceClient(binding, address)

            ' The remote folder and name are joined with a backslash, so "D:\Jobs" and "a.nrp"
            ' give "D:\Jobs\a.nrp"; a folder already ending in a backslash yields a doubled
            ' separator.
            Dim vFileReturn As String = vRemotePath + "\" + vFileName
            vRetService = cli.SendDataToLaser(vText, vFileReturn, IPService)

            If vRetService.StartsWith("Error") Then
                vError = vRetService
            Else
                vRet = True
            End If

            cli.Close()
        Catch ex As Exception
            ' The Visual Basic Err object reflects the caught exception, so its number goes in
            ' front of the message text.
            vError = "DLLHypcut Error (" & Err.Number & "): " & ex.Message
        End Try

        Return vRet
    End Function

    ''' <summary>
    ''' Returns whatever string the service sends back. On any exception it returns the message
    ''' prefixed with "SaveLaserData(in clsHypCut): ", so callers must tell success from failure by
    ''' the text.
    ''' </summary>
    Public Function SaveLaserData(IDMachine As Short, LaserName As String, IPLaser As String, _
                              FilePath As String, IPService As String, CallerName As String, CallerPath As String, FreeData As String) As String

        Dim vRet As String = ""

        Try
            Dim vIP As String = "http://localhost:8171/HCService/DataService/"
            If IPService.Trim <> "" Then
                vIP = "http://" & IPService.Trim & ":8171/HCService/DataService/"
            End If
            Dim address As New EndpointAddress(vIP)
            Dim binding As New BasicHttpBinding()
            binding.MaxReceivedMessageSize = Integer.MaxValue
            binding.ReceiveTimeout = New System.TimeSpan(0, 1, 0)
            binding.SendTimeout = New System.TimeSpan(0, 1, 0)
            Dim cli As New dllHypCut.HCS_Service.DataServiceClient(binding, address)
            vRet = cli.SaveLaser(IDMachine, LaserName, IPLaser, FilePath, CallerName, CallerPath, FreeData)
            cli.Close()
        Catch ex As Exception
            vRet = "SaveLaserData(in clsHypCut): " & ex.Message
        End Try

        Return vRet
    End Function

    Public Function GetRestPath(IDMachine As Short) As String
        Dim vRet As String = ""

        Try
            Dim vIP As String = "http://127.0.0.1:8171/HCService/DataService/"
            Dim address As New EndpointAddress(vIP)
            Dim binding As New BasicHttpBinding()
            binding.MaxReceivedMessageSize = Integer.MaxValue
            binding.ReceiveTimeout = New System.TimeSpan(0, 1, 0)
            binding.SendTimeout = New System.TimeSpan(0, 1, 0)
            Dim cli As New dllHypCut.HCS_Service.DataServiceClient(binding, address)
            vRet = cli.GetRestPath(IDMachine)
            cli.Close()
        Catch ex As Exception
            vRet = ex.Message
        End Try

        Return vRet
    End Function

    ''' <summary>
    ''' The reply is Base64 of UTF-8 text and is decoded before returning; a reply that is not valid
    ''' Base64 raises FormatException, and its message is returned like any other failure.
    ''' </summary>
    Public Function GetDataLaser(IDMachine As Short, IPService As String) As String
        Dim vRet As String = ""

        Try
            Dim vIP As String = "http://localhost:8171/HCService/DataService/"
            If IPService.Trim <> "" Then
                vIP = "http://" & IPService.Trim & ":8171/HCService/DataService/"
            End If
            Dim address As New EndpointAddress(vIP)
            Dim binding As New BasicHttpBinding()
            binding.MaxReceivedMessageSize = Integer.MaxValue
            binding.ReceiveTimeout = New System.TimeSpan(0, 1, 0)
            binding.SendTimeout = New System.TimeSpan(0, 1, 0)
            Dim cli As New dllHypCut.HCS_Service.DataServiceClient(binding, address)
            Dim local_data As String = cli.GetLaserdata(IDMachine)
            vRet = modBase64.Base64ToString(local_data)
            cli.Close()
        Catch ex As Exception
            vRet = ex.Message
        End Try

        Return vRet
    End Function

    ''' <summary>
    ''' vMsg receives a JSON report of the scan, for example
    ''' {"PathName":"C:\\R","PathNameExist":"TRUE","FILENAME001":"C:\\R\\jobres1.dat","RECORDS001":"4"}.
    ''' The first failing file stops the loop: rows already added stay in the recordset, and the
    ''' report gains an "ERROR" entry.
    ''' </summary>
    Public Function GetJobDataDett(vPathName As String, ByRef vMsg As String) As Recordset

        Dim vRecordset As Recordset = GetTblJobDett()

        Dim vDic As New Dictionary(Of String, String)

        vDic.Add("PathName", vPathName)

        Try

            If Directory.Exists(vPathName) Then
                Dim vCount As Int16 = 0

                vDic.Add("PathNameExist", "TRUE")

                Dim arrFile() As String = Directory.GetFiles(vPathName, "jobres*.dat")

                For Each vFileName As String In arrFile

                    vCount += 1

                    ' Format pads the counter to three digits, so the third file is keyed
                    ' FILENAME003, and the same number ties it to its RECORDS entry.
                    vDic.Add("FILENAME" & Format(vCount, "000"), vFileName)

                    Dim contentFile As String = File.ReadAllText(vFileName)
                    Dim Base64ContentFile As String = modBase64.Base64ToString(contentFile)

                    Dim dicToken As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))
                    ' Each file must decode to an object whose values are arrays of row objects; a
                    ' file without a "JobDett" array raises KeyNotFoundException on the next line.
                    dicToken = JsonConvert.DeserializeObject(Of Dictionary(Of String, List(Of Dictionary(Of String, Object))))(Base64ContentFile)

                    Dim vListJobDett As List(Of Dictionary(Of String, Object)) = dicToken("JobDett")

                    vDic.Add("RECORDS" & Format(vCount, "000"), vListJobDett.Count)

                    ' Every listed key must be present in each row, or the lookup throws and ends
                    ' the scan; the values are assigned as read and must fit the column types set
                    ' in GetTblJobDett.
                    For Each D As Dictionary(Of String, Object) In vListJobDett
                        vRecordset.AddNew()

                        vRecordset.Fields("IDDett").Value = D("IDDett")
                        vRecordset.Fields("JobName").Value = D("JobName")
                        vRecordset.Fields("JobID").Value = D("JobID")
                        vRecordset.Fields("DateAndTime").Value = D("DateAndTime")
                        vRecordset.Fields("Type").Value = D("Type")
                        vRecordset.Fields("Key").Value = D("Key")
                        vRecordset.Fields("Value").Value = D("Value")
                        vRecordset.Fields("ExtraData").Value = D("ExtraData")

                        vRecordset.Update()
                    Next
                Next
            Else
                vDic.Add("PathNameExist", "FALSE")
            End If

        Catch ex As Exception
            vDic.Add("ERROR", ex.Message)
        End Try

        vMsg = JsonConvert.SerializeObject(vDic)

        Return vRecordset
    End Function

    ''' <summary>
    ''' Reads the same file format as GetJobDataDett but takes the "Job" array. There is no Try
    ''' here, so a bad file, a missing key or a failed field assignment throws to the caller.
    ''' </summary>
    Public Function GetJobData(vPathName As String, ByRef vError As String) As Recordset
        Dim vRecordset As Recordset = GetTblJob()

        If Directory.Exists(vPathName) Then
            Dim arrFile() As String = Directory.GetFiles(vPathName, "jobres*.dat")

            For Each vFileName As String In arrFile
                ' Files can vanish between listing and reading, and any that do are skipped rather
                ' than read.
                If File.Exists(vFileName) Then
                    Dim contentFile As String = File.ReadAllText(vFileName)
                    Dim Base64ContentFile As String = modBase64.Base64ToString(contentFile)

                    Dim dicToken As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))
                    dicToken = JsonConvert.DeserializeObject(Of Dictionary(Of String, List(Of Dictionary(Of String, Object))))(Base64ContentFile)

                    Dim vListJob As List(Of Dictionary(Of String, Object)) = dicToken("Job")

                    For Each D As Dictionary(Of String, Object) In vListJob
                        vRecordset.AddNew()

                        vRecordset.Fields("JobName").Value = D("JobName")
                        vRecordset.Fields("FileName").Value = D("FileName")
                        vRecordset.Fields("Count").Value = D("Count")
                        vRecordset.Fields("IDMachine").Value = D("IDMachine")
                        vRecordset.Fields("IDStatus").Value = D("IDStatus")
                        vRecordset.Fields("Status").Value = D("Status")
                        vRecordset.Fields("RunningTime").Value = D("RunningTime")

                        vRecordset.Update()
                    Next
                End If
            Next
        End If

        Return vRecordset
    End Function

    ''' <summary>
    ''' Builds an empty disconnected recordset: the fields must be appended before Open, which takes
    ''' no source, after which rows can only be added in memory.
    ''' </summary>
    Private Function GetTblJob() As Recordset
        Dim rstMem As New ADODB.Recordset

        With rstMem
            .Fields.Append("JobName", DataTypeEnum.adVarChar, 255)
            .Fields.Append("FileName", DataTypeEnum.adVarChar, 255)
            .Fields.Append("Count", DataTypeEnum.adInteger)
            .Fields.Append("IDMachine", DataTypeEnum.adInteger)
            .Fields.Append("IDStatus", DataTypeEnum.adInteger)
            .Fields.Append("Status", DataTypeEnum.adVarChar, 32)
            ' adDBTime holds only a time of day.
            .Fields.Append("RunningTime", DataTypeEnum.adDBTime)

            .Open()
        End With

        Return rstMem
    End Function

    ''' <summary>
    ''' Detail rows are keyed by a 64-bit IDDett, and the declared widths limit the text that
    ''' GetJobDataDett can assign.
    ''' </summary>
    Private Function GetTblJobDett() As Recordset
        Dim rstMem As New ADODB.Recordset

        With rstMem
            .Fields.Append("IDDett", DataTypeEnum.adBigInt)
            .Fields.Append("JobName", DataTypeEnum.adVarChar, 255)
            .Fields.Append("JobID", DataTypeEnum.adInteger)
            .Fields.Append("DateAndTime", DataTypeEnum.adDate)
            .Fields.Append("Type", DataTypeEnum.adVarChar, 32)
            .Fields.Append("Key", DataTypeEnum.adVarChar, 32)
            .Fields.Append("Value", DataTypeEnum.adVarChar, 1024)
            .Fields.Append("ExtraData", DataTypeEnum.adVarChar, 4096)

            .Open()
        End With

        Return rstMem
    End Function


    ''' <summary>
    ''' Reads the same way as ReadNRP2File: the whole file comes back as UTF-8 text, and exceptions
    ''' are left to the caller.
    ''' </summary>
    Public Function GetFileConfigContent(ByVal vFileName As String) As String
        Dim Contents As String
        Dim UTF8 As New System.Text.UTF8Encoding

        Contents = File.ReadAllText(vFileName, UTF8)

        Return Contents
    End Function
#End Region

End Class
