/*
 * Exposes a remote machine through a COM-registered class: callers connect, send one-shot commands
 * and read status properties that are refreshed in the background. Seven status queries are built
 * in a fixed order and handed to ClientConnectionManager as its permanent commands. Each
 * dispatched poll reply triggers ConnectionManager_ReplayPermanent, which reads the queries back
 * by the same index and raises NewStatus if any property changed. Command methods queue one
 * request, send it with Execute or ExecuteAll and throw if the exchange or the command fails.
 * Notifications go out as registered window messages when Initialize was given a window handle,
 * and as .NET events otherwise.
 */
namespace SMRemoteCom
{
    using System;
    using System.Runtime.InteropServices;
    using SMRemoteCom.Commands;
    using System.Collections.Generic;

    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("SMRemoteCom.CommandHandler")]
    public class CommandHandler : ICommandHandler
    {
        private ClientConnectionManager connectionManager;

        /// <summary>
        /// ConnectionManager_ReplayPermanent casts these entries by index, so inserting or
        /// reordering one here needs the same change there.
        /// </summary>
        private List<RequestCommand> permanentCommands;

        public event EventHandler Disconnection;
        /// <summary>
        /// With a listener window, only the window message is sent and the event is not raised.
        /// SendMessage blocks until the window procedure has handled the message. Both parameters
        /// are zero, so the listener must read Connected itself.
        /// </summary>
        protected void OnDisconnection(EventArgs e)
        {
            if (listenerWindow != IntPtr.Zero)
            {
                SendMessage(listenerWindow, MSG_Disconnection_Id, (IntPtr)0, (IntPtr)0);
            }
            else
            {
                if (Disconnection != null)
                {
                    Disconnection(this, e);
                }
            }
        }

        public event EventHandler NewStatus;
        /// <summary>
        /// Routed like OnDisconnection. The message carries no data, so the listener reads the
        /// status properties after it arrives.
        /// </summary>
        protected void OnNewStatus(EventArgs e)
        {
            if (listenerWindow != IntPtr.Zero)
            {
                SendMessage(listenerWindow, MSG_NewStatus_Id, (IntPtr)0, (IntPtr)0);
            }
            else
            {
                if (NewStatus != null)
                {
                    NewStatus(this, e);
                }
            }
        }

        /// <summary>
        /// Stored by Connect even when the connection attempt fails.
        /// </summary>
        public string IpAddress { get; private set; }
        public int Port { get; private set; }

        /// <summary>
        /// Cleared by Disconnect and when the manager reports a lost connection. Every command
        /// method checks it before any I/O.
        /// </summary>
        public bool Connected { get; private set; }

        public BasicStatus Status { get; private set; }

        public LoadingStatusType LoadingStatus { get; private set; }

        public bool ReadyForLoading { get; private set; }

        public SaveTechnologyStatusType SavingTechnologyStatus { get; private set; }

        public bool ReadyForStartWork { get; private set; }

        public PalletExchangeStatusType PalletExchangeStatus { get; private set; }

        public bool ReadyForPalletExchange { get; private set; }

        public CommandHandler()
        {
            Connected = false;
            IpAddress = "";
            Port = 0;

            // These values are reported until the first successful poll reply.
            Status = new BasicStatus(false, MachineStatusType.MACHINE_CLOSED, "");
            LoadingStatus = LoadingStatusType.None;
            ReadyForLoading = false;
            ReadyForStartWork = false;
            ReadyForPalletExchange = false;
            SavingTechnologyStatus = SaveTechnologyStatusType.None;
            
            permanentCommands = new List<RequestCommand>();
            permanentCommands.Add(new RequestCommandGetBasicStatus());
            permanentCommands.Add(new RequestCommandGetLoadingStatus());
            permanentCommands.Add(new RequestCommandGetReadyForLoading());
            permanentCommands.Add(new RequestCommandSavingStatus());
            permanentCommands.Add(new RequestCommandGetReadyForStartWork());
            permanentCommands.Add(new RequestCommandGetPalletExchangeStatus());
            permanentCommands.Add(new RequestCommandGetReadyForPalletExchange());

            // The manager is reused across Connect calls, so these subscriptions last as long as
            // this object.
            connectionManager = new ClientConnectionManager();
            connectionManager.Disconnection += ConnectionManager_Disconnection;
            connectionManager.ReplayPermanent += ConnectionManager_ReplayPermanent;
        }

        public bool Connect(string ipAddress, int port, int timeout)
        {
            IpAddress = ipAddress;
            Port = port;
            // The manager writes poll replies into these same command objects, which
            // ConnectionManager_ReplayPermanent then reads.
            Connected = connectionManager.Connect(ipAddress, port, timeout, permanentCommands);
            
            return Connected;
        }

        public void Disconnect()
        { 
            // After a lost connection Connected is already false, so this does nothing; the
            // manager has already closed the connection.
            if (Connected) 
            { 
                Connected = false; 
                connectionManager.Disconnect(); 
            } 
        }

        /// <summary>
        /// ExecuteAll sends the status polls in the same frame, so a successful call also refreshes
        /// the status properties and may raise NewStatus before it returns.
        /// </summary>
        public SheetsPlan GetSheetsPlan()
        {
            if (!Connected) throw new CommandHandlerDisconnectedException();
            // Commands queued by an earlier call stay in the manager's queue, so they are removed
            // before queuing this one.
            connectionManager.Clear();
            
            RequestCommandGetPlan cmdGetPlan = new RequestCommandGetPlan();
            connectionManager.Add(cmdGetPlan);

            // A failed exchange and a command that reports no success both surface as
            // CommandFailedException and cannot be told apart.
            if (!connectionManager.ExecuteAll() || !cmdGetPlan.Succeded) throw new CommandFailedException();

            return cmdGetPlan.Plan;
        }

        public void BeginLoadProgram(string programPath)
        {
            if (!Connected) throw new CommandHandlerDisconnectedException();
            connectionManager.Clear();
            RequestCommandLoadProgram cmdLoadProgram = new RequestCommandLoadProgram(programPath);
            connectionManager.Add(cmdLoadProgram);
            if (!connectionManager.ExecuteAll() || !cmdLoadProgram.Succeded) throw new CommandFailedException();
        }

        public void NewProgramAvailable()
        {
            if (!Connected) throw new CommandHandlerDisconnectedException();
            connectionManager.Clear();
            RequestCommandNewProgramAvailable cmdNewProgramAvailable = new RequestCommandNewProgramAvailable();
            connectionManager.Add(cmdNewProgramAvailable);
            if (!connectionManager.ExecuteAll() || !cmdNewProgramAvailable.Succeded) throw new CommandFailedException();
        }

        public void BeginSaveTechnologyFile(string filePath)
        {
            if (!Connected) throw new CommandHandlerDisconnectedException();
            connectionManager.Clear();
            RequestCommandSavingTechnology cmdSaveTechnology = new RequestCommandSavingTechnology(filePath);
            connectionManager.Add(cmdSaveTechnology);
            if (!connectionManager.ExecuteAll() || !cmdSaveTechnology.Succeded) throw new CommandFailedException();
        }

        public void SetLock(LockStatusType lockStatus, string password)
        {
            if (!Connected) throw new CommandHandlerDisconnectedException();
            connectionManager.Clear();
            RequestCommandSetLock cmdSetLock = new RequestCommandSetLock(lockStatus, password);
            connectionManager.Add(cmdSetLock);
            // Execute sends only this command, without the status polls, so no status refresh
            // comes with this call.
            if (!connectionManager.Execute() || !cmdSetLock.Succeded) throw new CommandFailedException();
        }

        public void StartWork()
        {
            if (!Connected) throw new CommandHandlerDisconnectedException();
            connectionManager.Clear();
            RequestCommandStartWork cmd = new RequestCommandStartWork();
            connectionManager.Add(cmd);
            if (!connectionManager.ExecuteAll() || !cmd.Succeded) throw new CommandFailedException();
        }

        public void CncReset()
        {
            if (!Connected) throw new CommandHandlerDisconnectedException();
            connectionManager.Clear();
            RequestCommandCncReset cmd = new RequestCommandCncReset();
            connectionManager.Add(cmd);
            // Sent without the status polls, like SetLock.
            if (!connectionManager.Execute() || !cmd.Succeded) throw new CommandFailedException();
        }

        public void BeginPalletExchange(int palletExchangeCommand)
        {
            if (!Connected) throw new CommandHandlerDisconnectedException();
            connectionManager.Clear();
            RequestCommandPalletExchange cmd = new RequestCommandPalletExchange(palletExchangeCommand);
            connectionManager.Add(cmd);
            if (!connectionManager.ExecuteAll() || !cmd.Succeded) throw new CommandFailedException();
        }

        /// <summary>
        /// Runs after the manager has closed the connection and stopped polling. From here on,
        /// command methods throw CommandHandlerDisconnectedException.
        /// </summary>
        private void ConnectionManager_Disconnection(object sender, EventArgs e)
        {
            Connected = false;
            OnDisconnection(e);
        }

        /// <summary>
        /// Reads each poll result in constructor order. A successful query sets its property to the
        /// new value, and a failed one falls back to a neutral value. NewStatus is raised once, and
        /// only if at least one property changed. Example: if LoadingStatus was not None and its
        /// query failed, it becomes None, changed is set and NewStatus follows.
        /// </summary>
        private void ConnectionManager_ReplayPermanent(object sender, EventArgs e)
        {
            bool changed = false;
            int curIndex = 0;

            RequestCommandGetBasicStatus basicStatus = (RequestCommandGetBasicStatus)permanentCommands[curIndex];
            if (basicStatus.Succeded) 
            {
                // IsEqual decides the comparison, so a reply equal to the current status raises
                // nothing.
                if (!Status.IsEqual(basicStatus.Status))
                {
                    Status = basicStatus.Status;
                    changed = true;
                }                
            }
            else
            {
                // A failed basic status query keeps the last known status but clears its DataValid
                // flag. changed is true only if the data was valid before, so repeated failures
                // report once.
                BasicStatus invalidStatus = Status;
                changed = invalidStatus.DataValid;
                invalidStatus.DataValid = false;
                Status = invalidStatus;
            }
            ++curIndex;

            RequestCommandGetLoadingStatus loadingStatus = (RequestCommandGetLoadingStatus)permanentCommands[curIndex];
            if (loadingStatus.Succeded)
            {
                if (LoadingStatus != loadingStatus.LoadingStatus)
                {
                    LoadingStatus = loadingStatus.LoadingStatus;
                    changed = true;
                }
            }
            else
            {
                // A failed query resets to None, or to false for the flags below, and counts as a
                // change only when the value differs.
                if (LoadingStatus != LoadingStatusType.None)
                {
                    LoadingStatus = LoadingStatusType.None;
                    changed = true;
                }
            }
            ++curIndex;

            RequestCommandGetReadyForLoading readyForLoading = (RequestCommandGetReadyForLoading)permanentCommands[curIndex];
            if (readyForLoading.Succeded)
            {
                if (ReadyForLoading != readyForLoading.ReadyForLoading)
                {
                    ReadyForLoading = readyForLoading.ReadyForLoading;
                    changed = true;
                }
            }
            else
            {
                if (ReadyForLoading != false)
                {
                    ReadyForLoading = false;
                    changed = true;
                }
            }
            ++curIndex;

            RequestCommandSavingStatus savingStatus = (RequestCommandSavingStatus)permanentCommands[curIndex];
            if (savingStatus.Succeded)
            {
                if (SavingTechnologyStatus != savingStatus.SavingStatus)
                {
                    SavingTechnologyStatus = savingStatus.SavingStatus;
                    changed = true;
                }
            }
            else
            {
                if (SavingTechnologyStatus != SaveTechnologyStatusType.None)
                {
                    SavingTechnologyStatus = SaveTechnologyStatusType.None;
                    changed = true;
                }
            }
            ++curIndex;

            RequestCommandGetReadyForStartWork readyForStartWork = (RequestCommandGetReadyForStartWork)permanentCommands[curIndex];
            if (readyForStartWork.Succeded)
            {
                if (ReadyForStartWork != readyForStartWork.ReadyForStartWork)
                {
                    ReadyForStartWork = readyForStartWork.ReadyForStartWork;
                    changed = true;
                }
            }
            else
            {
                if (ReadyForStartWork != false)
                {
                    ReadyForStartWork = false;
                    changed = true;
                }
            }
            ++curIndex;

            RequestCommandGetPalletExchangeStatus palletExchangeStatus = (RequestCommandGetPalletExchangeStatus)permanentCommands[curIndex];
            if (palletExchangeStatus.Succeded)
            {
                if (PalletExchangeStatus != palletExchangeStatus.PalletExchangeStatus)
                {
                    PalletExchangeStatus = palletExchangeStatus.PalletExchangeStatus;
                    changed = true;
                }
            }
            else
            {
                if (PalletExchangeStatus != PalletExchangeStatusType.None)
                {
                    PalletExchangeStatus = PalletExchangeStatusType.None;
                    changed = true;
                }
            }
            ++curIndex;

            RequestCommandGetReadyForPalletExchange readyForPalletExchange = (RequestCommandGetReadyForPalletExchange)permanentCommands[curIndex];
            if (readyForPalletExchange.Succeded)
            {
                if (ReadyForPalletExchange != readyForPalletExchange.ReadyForPalletExchange)
                {
                    ReadyForPalletExchange = readyForPalletExchange.ReadyForPalletExchange;
                    changed = true;
                }
            }
            else
            {
                if (ReadyForPalletExchange != false)
                {
                    ReadyForPalletExchange = false;
                    changed = true;
                }
            }

            if (changed) OnNewStatus(e);
        }

        #region ICommandHandler COM stuff
        /// <summary>
        /// RegisterWindowMessage returns the same system-wide id for the same token string, so a
        /// listener that registers these tokens receives matching ids.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "RegisterWindowMessage")]
        private static extern UInt32 RegisterWindowMessage(
             String messageToken);
        
        [DllImport("user32.dll", EntryPoint = "SendMessage")]
        private static extern IntPtr SendMessage(IntPtr hwnd,
                      uint msg,
                      IntPtr wParam,
                      IntPtr lParam);

        /// <summary>
        /// Zero means events are raised instead of window messages.
        /// </summary>
        private IntPtr listenerWindow = IntPtr.Zero;
        
        private const string MSG_Disconnection_Token = "MSG_Disconnection_{3E868D4A-14B2-482F-A788-948F986E201C}";
        private UInt32 MSG_Disconnection_Id;

        private const string MSG_NewStatus_Token = "MSG_NewStatus_{484FEFA7-E71B-416E-A4D0-38949685DC99}";
        private UInt32 MSG_NewStatus_Id;

        /// <summary>
        /// Only the first Initialize call has effect; later calls are ignored, even with a
        /// different handle.
        /// </summary>
        private bool initDone = false;

        public void Initialize(IntPtr windowHandle)
        {
            if (!initDone)
            {
                listenerWindow = windowHandle;
                
                // Message ids are registered only when there is a window to send them to.
                if (windowHandle != IntPtr.Zero)
                {
                    MSG_Disconnection_Id = RegisterWindowMessage(MSG_Disconnection_Token);
                    MSG_NewStatus_Id = RegisterWindowMessage(MSG_NewStatus_Token);
                }

                initDone = true;
            }
        }
        #endregion
    }

    /// <summary>
    /// Thrown by command methods when Connected is false.
    /// </summary>
    public class CommandHandlerDisconnectedException : Exception
    {
        public CommandHandlerDisconnectedException() : base()
        {
        }
    }

    /// <summary>
    /// Thrown when the exchange fails or the sent command reports no success.
    /// </summary>
    public class CommandFailedException : Exception
    {
        public CommandFailedException() : base()
        {
        }
    }
}
