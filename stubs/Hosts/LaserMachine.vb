' Stand-in for the laser machine's own software, the caller of part 007's server side: an
' IRemoteCommandExecutor that keeps the machine's state and changes it as commands arrive, and a
' TCP listener on loopback that hands every accepted socket to RemoteCommandServerFactory and
' runs that server on a thread of its own.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports CommandRemoterLib
Imports SMRemoteCom
Imports SMRemoteCom.Commands

Public Class LaserMachine
    Implements IRemoteCommandExecutor

    Public Const DefaultPort As Integer = 9950
    ''' <summary>The password that SetLock must be sent with.</summary>
    Public Const Password As String = "laser"

    Private listener As TcpListener
    Private ReadOnly servers As New List(Of IActionServer)
    Private program As String = ""
    Private status As MachineStatusType = MachineStatusType.StandBy
    Private programStatus As ProgramStatusType = ProgramStatusType.None
    Private lockStatus As LockStatusType = LockStatusType.Off
    Private doneCounter As Byte
    Private vLoading As LoadingStatusType = LoadingStatusType.None
    Private vSaving As SaveTechnologyStatusType = SaveTechnologyStatusType.None
    Private vPallet As PalletExchangeStatusType = PalletExchangeStatusType.None

    ''' <summary>Two sheets to come and two on the unloading table.</summary>
    Public ReadOnly Plan As New SheetsPlan(
        New List(Of SheetInfo) From {Sheet("P1.nc", "S235", 3, 1), Sheet("P2.nc", "S235", 3, 2)},
        New List(Of SheetInfo) From {Sheet("P3.nc", "S235", 1.5, 3), Sheet("P4.nc", "AISI304", 2, 4)})

    Private Shared Function Sheet(programName As String, material As String, thickness As Double, serial As Integer) As SheetInfo
        Return New SheetInfo(New List(Of String) From {programName}, material, material & " sheet", 3000, 1500, thickness, False, 1, serial) With {
            .Origins = New List(Of SheetInfo.OriginInfo) From {New SheetInfo.OriginInfo With {.X = 10.5, .Y = 20, .Angle = 90}},
            .TracksUndoneLists = New List(Of List(Of Tuple(Of Integer, Integer))) From {New List(Of Tuple(Of Integer, Integer)) From {Tuple.Create(1, 2)}}}
    End Function

    ''' <summary>
    ''' Listens on 127.0.0.1 at the port, as a new machine or the one given; what the server side does
    ''' is logged to log.
    ''' </summary>
    Public Shared Function Start(port As Integer, log As TextWriter, Optional machine As LaserMachine = Nothing) As LaserMachine
        If machine Is Nothing Then machine = New LaserMachine()
        Dim factory As New RemoteCommandServerFactory(machine, New LogQueueManager(log))
        machine.listener = New TcpListener(IPAddress.Loopback, port)
        machine.listener.Start()
        Dim accept As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim server As IActionServer = factory.GetServer(machine.listener.AcceptSocket())
                        SyncLock machine.servers
                            machine.servers.Add(server)
                        End SyncLock
                        Dim serve As New Threading.Thread(AddressOf server.Start) With {.IsBackground = True}
                        serve.Start()
                    Loop
                Catch ex As SocketException
                End Try
            End Sub) With {.IsBackground = True}
        accept.Start()
        Return machine
    End Function

    ''' <summary>The port it listens on (start it at port 0 to take a free one).</summary>
    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Stops listening and closes every connection.</summary>
    Public Sub [Stop]()
        listener.Stop()
        SyncLock servers
            For Each server As IActionServer In servers
                server.Stop()
            Next
        End SyncLock
    End Sub

    Public Function GetPlan() As SheetsPlan Implements IRemoteCommandExecutor.GetPlan
        Return Plan
    End Function

    Public Function GetBasicStatus() As BasicStatus Implements IRemoteCommandExecutor.GetBasicStatus
        Return New BasicStatus(True, status, program)
    End Function

    Public Function GetMainStatus() As MainStatus Implements IRemoteCommandExecutor.GetMainStatus
        Return New MainStatus With {.DataValid = True, .xAbsolute = 1250.5, .yAbsolute = 730.25, .zAbsolute = 12,
            .ProgramStatus = programStatus, .LaserStatus = LaserStatusType.Ready, .Feed = 8000, .LaserPower = 4000,
            .GasPressure = 12.5, .MasterLinkSerialNumber = 4711, .SoftwareVersion = "stand-in 1.0",
            .LockStatus = lockStatus, .CodeMA = 42, .FocusingLensT = 31.5, .ExeProgramDoneCounter = doneCounter}
    End Function

    Public Function GetIOStatus() As IOStatus Implements IRemoteCommandExecutor.GetIOStatus
        Dim io As New IOStatus()
        io.Initial()
        io.DataValid = True
        io.DigitalInputsFlags(0) = &H5UI
        io.AnalogInputs(1) = 2.5
        io.Thermometers(0) = 24
        Return io
    End Function

    Public Function GetRemoteAlarm() As AlarmCodes Implements IRemoteCommandExecutor.GetRemoteAlarm
        Dim alarms As New AlarmCodes()
        alarms.Initial()
        alarms.DataValid = True
        If vLoading = LoadingStatusType.Failed Then alarms.Alarms.Add(1001UI)
        If lockStatus = LockStatusType.On Then alarms.Warnings.Add(2001UI)
        Return alarms
    End Function

    Public Function LoadProgram(programPath As String) As Boolean Implements IRemoteCommandExecutor.LoadProgram
        If File.Exists(programPath) Then
            program = Path.GetFileName(programPath)
            programStatus = ProgramStatusType.NotDone
            vLoading = LoadingStatusType.Done
        Else
            vLoading = LoadingStatusType.Failed
        End If
        Return True
    End Function

    Public Function SaveTechnology(sFilePath As String) As Boolean Implements IRemoteCommandExecutor.SaveTechnology
        Try
            File.WriteAllText(sFilePath, "technology of " & If(program = "", "no program", program) & vbLf)
            vSaving = SaveTechnologyStatusType.Done
        Catch ex As Exception
            vSaving = SaveTechnologyStatusType.Failed
        End Try
        Return vSaving = SaveTechnologyStatusType.Done
    End Function

    Public Sub NewProgramAvailable() Implements IRemoteCommandExecutor.NewProgramAvailable
        vLoading = LoadingStatusType.None
    End Sub

    Public ReadOnly Property LoadingStatus As LoadingStatusType Implements IRemoteCommandExecutor.LoadingStatus
        Get
            Return vLoading
        End Get
    End Property

    Public ReadOnly Property SavingTechnologyStatus As SaveTechnologyStatusType Implements IRemoteCommandExecutor.SavingTechnologyStatus
        Get
            Return vSaving
        End Get
    End Property

    Public ReadOnly Property ReadyForLoading As Boolean Implements IRemoteCommandExecutor.ReadyForLoading
        Get
            Return status <> MachineStatusType.Run
        End Get
    End Property

    Public Function SetLock(lockStatus As LockStatusType, password As String) As Boolean Implements IRemoteCommandExecutor.SetLock
        If password <> LaserMachine.Password Then Return False
        Me.lockStatus = lockStatus
        Return True
    End Function

    Public Function StartWork() As Boolean Implements IRemoteCommandExecutor.StartWork
        If Not ReadyForStartWork Then Return False
        status = MachineStatusType.Run
        programStatus = ProgramStatusType.Running
        Return True
    End Function

    Public ReadOnly Property ReadyForStartWork As Boolean Implements IRemoteCommandExecutor.ReadyForStartWork
        Get
            Return program <> "" AndAlso status <> MachineStatusType.Run
        End Get
    End Property

    ''' <summary>Ends any run: the program counts as done and the machine is back in stand-by.</summary>
    Public Sub CncReset() Implements IRemoteCommandExecutor.CncReset
        If status = MachineStatusType.Run Then
            programStatus = ProgramStatusType.Done
            doneCounter = CByte((doneCounter + 1) Mod 256)
        End If
        status = MachineStatusType.StandBy
    End Sub

    Public ReadOnly Property PalletExchangeStatus As PalletExchangeStatusType Implements IRemoteCommandExecutor.PalletExchangeStatus
        Get
            Return vPallet
        End Get
    End Property

    Public ReadOnly Property ReadyForPalletExchange As Boolean Implements IRemoteCommandExecutor.ReadyForPalletExchange
        Get
            Return status <> MachineStatusType.Run
        End Get
    End Property

    Public Function PalletExchange(palletExchangeCommand As Integer) As Boolean Implements IRemoteCommandExecutor.PalletExchange
        If Not ReadyForPalletExchange Then
            vPallet = PalletExchangeStatusType.Failed
            Return False
        End If
        vPallet = PalletExchangeStatusType.Done
        Return True
    End Function

End Class
