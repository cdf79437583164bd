/*
 * xUnit tests that run a LaserMachine server on loopback and drive it through the SMRemoteCom
 * clients (CommandHandler, ClientConnectionManager, SheetPlanInfo, MainStatusInfo) and through raw
 * ConnectionEngine frames. xUnit builds a new instance of the class for each test, so the
 * constructor starts a fresh machine and connects the shared handler, and Dispose disconnects it
 * and stops the machine. The machine's log goes into a StringWriter that tests search for expected
 * lines. Work that finishes asynchronously is awaited with WaitFor, which polls a condition for up
 * to ten seconds.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using CommandRemoterLib;
using Hosts;
using SMRemoteCom;
using Xunit;

/// <summary>
/// Part 007's clients talking over loopback to its own server side, run by the laser machine
/// stand-in; each test has a machine of its own.
/// </summary>
public class RemoteComTests : IDisposable
{
    private readonly StringWriter log = new StringWriter();
    private readonly LaserMachine machine;
    private readonly CommandHandler handler = new CommandHandler();

    public RemoteComTests()
    {
        // Port 0 is passed, and the port actually used is read back from machine.Port. The
        // synchronized wrapper serializes the machine's writes while the tests read the same text
        // back through log.ToString().
        machine = LaserMachine.Start(0, TextWriter.Synchronized(log));
        Assert.True(handler.Connect("127.0.0.1", machine.Port, 2000));
    }

    public void Dispose()
    {
        handler.Disconnect();
        machine.Stop();
    }

    private static void WaitFor(Func<bool> condition)
    {
        var watch = Stopwatch.StartNew();
        while (!condition() && watch.ElapsedMilliseconds < 10000) Thread.Sleep(20);
        // The condition is asserted once more after the loop, so a condition that never became
        // true within the ten seconds fails the test instead of passing silently.
        Assert.True(condition());
    }

    private static string TempFile(string name)
    {
        // Each call creates its own folder named by a 32-digit hex Guid, so files written by
        // different tests cannot collide.
        string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        return Path.Combine(folder, name);
    }

    private void LoadProgram(string path)
    {
        File.WriteAllText(path, "G01 X10");
        handler.BeginLoadProgram(path);
        // Loading counts as finished only when both the status is Done and the handler reports it
        // is ready to start work.
        WaitFor(() => handler.LoadingStatus == LoadingStatusType.Done && handler.ReadyForStartWork);
    }

    [Fact]
    public void ConnectFollowsTheMachineStatus()
    {
        var newStatus = new ManualResetEvent(false);
        var watcher = new CommandHandler();
        // The handler is attached before Connect, so the first status pushed after connecting
        // cannot be missed.
        watcher.NewStatus += (s, e) => newStatus.Set();
        Assert.True(watcher.Connect("127.0.0.1", machine.Port, 2000));
        Assert.True(newStatus.WaitOne(10000));
        Assert.True(watcher.Status.DataValid);
        Assert.Equal(MachineStatusType.StandBy, watcher.Status.MachineStatus);
        watcher.Disconnect();
        Assert.False(watcher.Connected);

        var permanent = new System.Collections.Generic.List<SMRemoteCom.Commands.RequestCommand> { new SMRemoteCom.Commands.RequestCommandEcho() };
        var manager = new ClientConnectionManager();
        Assert.True(manager.Connect("127.0.0.1", machine.Port, 2000, permanent));
        // Connecting a second time must still succeed, and the permanent list must still hold its
        // single Echo command after Disconnect.
        Assert.True(manager.Connect("127.0.0.1", machine.Port, 2000));
        manager.Disconnect();
        Assert.Single(permanent);
        // Port 1 on loopback is expected to have no listener, so Connect returns false within the
        // 500 ms timeout.
        Assert.False(new CommandHandler().Connect("127.0.0.1", 1, 500));
    }

    [Fact]
    public void SheetsPlanComesThroughBothClients()
    {
        SheetsPlan plan = handler.GetSheetsPlan();
        // These expected values are the plan the machine reports by default.
        Assert.Equal(2, plan.UnloadingSheets.Count);
        Assert.Equal(new[] { "P1.nc", "P2.nc" }, plan.NextSheets.ConvertAll(s => s.ProgramName));
        SheetInfo current = plan.Current;
        Assert.Equal("P3.nc", current.ProgramName);
        Assert.Equal("S235", current.MaterialId);
        Assert.Equal(3000.0, current.DimX);
        Assert.Equal(1.5, current.Thickness);
        Assert.Equal(3, current.SerialNumber);
        Assert.Equal(90.0, current.Origins[0].Angle);
        Assert.Equal(Tuple.Create(1, 2), current.TracksUndoneLists[0][0]);

        var planInfo = new SheetPlanInfo();
        Assert.True(planInfo.Connect("127.0.0.1", machine.Port, 2000));
        Assert.Equal("P4.nc", planInfo.GetSheetsPlan().LastLoaded.ProgramName);
        planInfo.Disconnect();
        Assert.Throws<SheetPlanInfoDisconnectedException>(() => planInfo.GetSheetsPlan());
        // The machine writes its log line asynchronously, so the test polls for it instead of
        // checking once.
        WaitFor(() => log.ToString().Contains("Command Received: GetPlanEx Ok"));
    }

    [Fact]
    public void LoadProgramIsDoneOrFailed()
    {
        string path = TempFile("job1.nc");
        LoadProgram(path);
        // CurrentProgram holds only the file name, not the temporary folder path that was sent.
        WaitFor(() => handler.Status.CurrentProgram == "job1.nc");

        // This path is never created, so the load has to end in Failed.
        handler.BeginLoadProgram(path + ".missing");
        WaitFor(() => handler.LoadingStatus == LoadingStatusType.Failed);
    }

    [Fact]
    public void SaveTechnologyWritesTheFile()
    {
        string path = TempFile("technology.txt");
        handler.BeginSaveTechnologyFile(path);
        // The file is checked right after the call returns, before the Done status is awaited, so
        // it must already exist at that point.
        Assert.True(File.Exists(path));
        WaitFor(() => handler.SavingTechnologyStatus == SaveTechnologyStatusType.Done);
    }

    [Fact]
    public void LockNeedsTheMachinePassword()
    {
        handler.SetLock(LockStatusType.On, LaserMachine.Password);
        Assert.Throws<CommandFailedException>(() => handler.SetLock(LockStatusType.Off, "wrong"));
    }

    [Fact]
    public void StartWorkNeedsAProgramAndCncResetStopsIt()
    {
        // With no program loaded yet, StartWork has to fail.
        Assert.Throws<CommandFailedException>(() => handler.StartWork());
        LoadProgram(TempFile("job2.nc"));
        handler.StartWork();
        WaitFor(() => handler.Status.MachineStatus == MachineStatusType.Run && !handler.ReadyForPalletExchange);
        handler.CncReset();
        WaitFor(() => handler.Status.MachineStatus == MachineStatusType.StandBy);
    }

    [Fact]
    public void PalletExchangeReportsItsStatus()
    {
        // The calls go through the ICommandHandler interface, so the interface members are
        // exercised rather than the class members.
        ICommandHandler com = handler;
        WaitFor(() => com.ReadyForPalletExchange);
        com.BeginPalletExchange(1);
        WaitFor(() => com.PalletExchangeStatus == PalletExchangeStatusType.Done);
    }

    [Fact]
    public void MainStatusInfoReadsStatusAlarmsAndIO()
    {
        // The lock is set over the handler's connection, and the separate MainStatusInfo
        // connection must then report it as On, because the lock state is held by the machine.
        handler.SetLock(LockStatusType.On, LaserMachine.Password);
        var info = new MainStatusInfo();
        Assert.True(info.Connect("127.0.0.1", machine.Port, 2000));
        WaitFor(() => info.DataValid && info.AlarmCodes.DataValid && info.IOStatus.DataValid);
        Assert.Equal(MachineStatusType.StandBy, info.MachineStatus);
        Assert.Equal(1250.5, info.XAbsolute);
        Assert.Equal(12.5, info.GasPressure);
        Assert.Equal(4711u, info.SerialNumber);
        Assert.Equal("stand-in 1.0", info.SoftwareVersion);
        Assert.Equal(42, info.CurrentTechnologyCode);
        Assert.Equal(LockStatusType.On, info.LockStatus);
        Assert.Equal(new uint[] { 2001 }, info.AlarmCodes.Warnings);
        Assert.Equal(5u, info.IOStatus.DigitalInputsFlags[0]);
        Assert.Equal(2.5, info.IOStatus.AnalogInputs[1]);
        info.Disconnect();
    }

    /// <summary>A machine reporting values of the test's own: no emergencies list among them.</summary>
    private class ReportingMachine : LaserMachine, SMRemoteCom.Commands.IRemoteCommandExecutor
    {
        /// <summary>
        /// Public and mutable, and read on every GetIOStatus call, so the test can change it while
        /// a client is connected.
        /// </summary>
        public int ElenBoxMode = 3;

        /// <summary>
        /// The class lists IRemoteCommandExecutor again, so C# remaps that interface onto these
        /// public new methods, and calls made through the interface reach them instead of the
        /// hidden base methods.
        /// </summary>
        public new MainStatus GetMainStatus()
        {
            MainStatus status = base.GetMainStatus();
            status.xAbsolute = 4.06;
            return status;
        }

        public new IOStatus GetIOStatus()
        {
            IOStatus io = base.GetIOStatus();
            io.ElenBoxMode = ElenBoxMode;
            io.AnalogInputs[1] = 2.01;
            return io;
        }

        public new AlarmCodes GetRemoteAlarm()
        {
            AlarmCodes alarms = base.GetRemoteAlarm();
            // The emergencies list is set to null, and the test expects the client to receive it
            // as an empty list.
            alarms.Emergencies = null;
            alarms.Alarms.Add(1001);
            return alarms;
        }
    }

    [Fact]
    public void ReportedValuesComeThroughAsGiven()
    {
        var reporting = new ReportingMachine();
        // The first next sheet is replaced before the server starts, giving it a thickness of
        // 4.06.
        reporting.Plan.NextSheets[0] = new SheetInfo(new System.Collections.Generic.List<string> { "P5.nc" }, "S235", "S235 sheet", 3000, 1500, 4.06, false, 1, 5);
        // The return value is discarded: the port is read from reporting itself, and the log goes
        // to TextWriter.Null.
        LaserMachine.Start(0, TextWriter.Null, reporting);
        var plans = new CommandHandler();
        Assert.True(plans.Connect("127.0.0.1", reporting.Port, 2000));
        Assert.Equal(4.06, plans.GetSheetsPlan().NextSheets[0].Thickness);
        plans.Disconnect();

        var info = new MainStatusInfo();
        Assert.True(info.Connect("127.0.0.1", reporting.Port, 2000));
        WaitFor(() => info.IOStatus.ElenBoxMode == 3 && info.AlarmCodes.DataValid);
        Assert.Equal(4.06, info.XAbsolute);
        Assert.Equal(2.01, info.IOStatus.AnalogInputs[1]);
        Assert.Empty(info.AlarmCodes.Emergencies);
        Assert.Equal(new uint[] { 1001 }, info.AlarmCodes.Alarms);
        reporting.ElenBoxMode = 4;
        WaitFor(() => info.IOStatus.ElenBoxMode == 4);
        info.Disconnect();
        // Dispose only stops the class's own machine, so this second server is stopped here.
        reporting.Stop();
    }

    private byte[] Exchange(params byte[] packet)
    {
        ConnectionEngine connection = ConnectionEngine.GetNewConnection("127.0.0.1", machine.Port, 2000);
        connection.SendPacket(packet);
        // ReceivePacket blocks on the socket, so it runs on a task and the test fails after ten
        // seconds instead of hanging if no reply arrives.
        var reply = System.Threading.Tasks.Task.Run(() => connection.ReceivePacket());
        Assert.True(reply.Wait(10000));
        connection.Close();
        return reply.Result;
    }

    [Fact]
    public void UnknownOrMalformedCommandsAreAnswered()
    {
        // The first four bytes give the frame length, 12, which counts itself plus two 4-byte
        // words. The reply is 16 bytes long and carries 99 again in its third word.
        Assert.Equal(new byte[] { 16, 0, 0, 0, 8, 0, 0, 0, 99, 0, 0, 0, 100, 0, 0, 0 }, Exchange(12, 0, 0, 0, 4, 0, 0, 0, 99, 0, 0, 0));
        WaitFor(() => log.ToString().Contains("Command Received: Unknown"));
        // A command length that wraps the index round, one with no sub-command, one with no parameter.
        Assert.Equal(new byte[] { 16, 0, 0, 0, 8, 0, 0, 0, 99, 0, 0, 0, 100, 0, 0, 0 }, Exchange(12, 0, 0, 0, 0xFC, 0xFF, 0xFF, 0xFF, 99, 0, 0, 0));
        // The reply carries 8 in its third word, the code that was sent, followed by 1.
        Assert.Equal(new byte[] { 16, 0, 0, 0, 8, 0, 0, 0, 8, 0, 0, 0, 1, 0, 0, 0 }, Exchange(12, 0, 0, 0, 4, 0, 0, 0, 8, 0, 0, 0));
        // The frame length is 13, one byte more than in the other frames, and the reply carries 13
        // in its third word followed by 100.
        Assert.Equal(new byte[] { 16, 0, 0, 0, 8, 0, 0, 0, 13, 0, 0, 0, 100, 0, 0, 0 }, Exchange(13, 0, 0, 0, 5, 0, 0, 0, 13, 0, 0, 0, 1));
    }

    [Fact]
    public void CommandAfterDisconnectThrows()
    {
        handler.Disconnect();
        // The command fails at once with the handler's own exception type, instead of trying to
        // reach the server.
        Assert.Throws<CommandHandlerDisconnectedException>(() => handler.GetSheetsPlan());
    }

    [Fact]
    public void MachineClosingRaisesDisconnection()
    {
        var disconnected = new ManualResetEvent(false);
        handler.Disconnection += (s, e) => disconnected.Set();
        // The machine is stopped from the test side, so the handler's next receive fails and it
        // has to raise Disconnection and report that it is no longer connected.
        machine.Stop();
        Assert.True(disconnected.WaitOne(10000));
        Assert.False(handler.Connected);
    }
}
