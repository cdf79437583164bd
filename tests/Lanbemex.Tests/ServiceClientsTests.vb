Imports dllMZ4Lanbemex.ServiceReference1
Imports dllLanbemexLic.net.mimeza.server

''' <summary>Parts 001 and 002 against their stand-ins, started in-process on ports of their own.</summary>
Public Class ServiceClientsTests
    Implements IClassFixture(Of ServiceClientsTests.Servers)

    ''' <summary>
    ''' These fixed local addresses are shared by the fixture hosts and the clients below, and
    ''' LicenceAddress also sets the Url of each Service1 client.
    ''' </summary>
    Public Const ShipmentAddress As String = "http://localhost:18091/Lanbemex2Sator/"
    Public Const LicenceAddress As String = "http://localhost:18090/Service1.asmx"

    ''' <summary>
    ''' As a class fixture, one instance is made before the first test of the class and disposed
    ''' after the last, so both hosts start once and close together.
    ''' </summary>
    Public Class Servers
        Implements IDisposable
        Private ReadOnly hosts As ServiceHost() = {ShipmentService.Start(ShipmentAddress), LicenceServer.Start(LicenceAddress)}
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each h As ServiceHost In hosts
                h.Close()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Each call makes a new channel to the shipment host over a plain HTTP binding.
    ''' </summary>
    Private Shared Function Channel() As ILanbemex2Sator
        Return New ChannelFactory(Of ILanbemex2Sator)(New BasicHttpBinding(), New EndpointAddress(ShipmentAddress)).CreateChannel()
    End Function

    <Fact>
    Public Sub ShipmentPackMovedThenAdvanced()
        Dim sator As ILanbemex2Sator = Channel()
        ' These steps share state on the host and must run in this order. After P1 moves into S1
        ' the sync count is 1, two advances bring it to 0, and then S1 accepts no more packs.
        Assert.True(sator.LanbemexMovePack("db1", "P1", "S1"))
        Assert.Equal(1S, sator.SyncroMaga("db1"))
        Assert.True(sator.LanbemexAvanzaSped("db1", "S1"))
        Assert.True(sator.LanbemexAvanzaSped("db1", "S1"))
        Assert.Equal(0S, sator.SyncroMaga("db1"))
        Assert.False(sator.LanbemexMovePack("db1", "P2", "S1"))
        ' The invoice, resume and delete calls then succeed against the shipment built above.
        Assert.True(sator.LanbemexDeleteFatt("db1", 1))
        Assert.True(sator.LanbemexResumeSped("db1", "S1"))
        Assert.True(sator.LanbemexDeleteSped("db1", "S1"))
    End Sub

    <Fact>
    Public Sub UnknownShipmentAnswersFalse()
        Dim sator As ILanbemex2Sator = Channel()
        ' A shipment or invoice the host does not know gives False from each call rather than a
        ' fault.
        Assert.False(sator.LanbemexAvanzaSped("db2", "404"))
        Assert.False(sator.LanbemexResumeSped("db2", "404"))
        Assert.False(sator.LanbemexDeleteSped("db2", "404"))
        Assert.False(sator.LanbemexDeleteFatt("db2", 404))
    End Sub

    <Fact>
    Public Sub LicenceServerRefusesBlockingCalls()
        Dim svc As New Service1() With {.Url = LicenceAddress}
        ' The licence host refuses every call, giving False, an empty licence string and a DataSet
        ' with no tables.
        Assert.False(svc.TestPassword("PID", "pwd"))
        Assert.Equal("", svc.GetLanbemexLic("pi", "ll"))
        Assert.False(svc.SendData("PID", "pwd", "data"))
        Assert.Equal(0, svc.GetDBase().Tables.Count)
    End Sub

    <Fact>
    Public Sub LicenceRefusalDeliveredByCompletedEvent()
        Dim svc As New Service1() With {.Url = LicenceAddress}
        ' The handler stores the event arguments and signals, so the test can wait up to 20
        ' seconds for the asynchronous call to finish.
        Dim done As New Threading.ManualResetEvent(False)
        Dim result As TestPasswordCompletedEventArgs = Nothing
        AddHandler svc.TestPasswordCompleted, Sub(sender, e)
                                                  result = e
                                                  done.Set()
                                              End Sub
        svc.TestPasswordAsync("PID", "pwd", "state")
        Assert.True(done.WaitOne(20000))
        ' A refusal arrives as a normal result, not an error, and the user state passed to
        ' TestPasswordAsync comes back unchanged.
        Assert.Null(result.Error)
        Assert.Equal("state", result.UserState)
        Assert.False(result.Result)
    End Sub

    <Fact>
    Public Sub LicenceCallWithNothingListeningThrows()
        ' No host listens on this port, so the synchronous call raises a WebException or a
        ' subclass of it.
        Dim svc As New Service1() With {.Url = "http://localhost:18099/Service1.asmx"}
        Assert.ThrowsAny(Of Net.WebException)(Function() svc.TestPassword("PID", "pwd"))
    End Sub

End Class
