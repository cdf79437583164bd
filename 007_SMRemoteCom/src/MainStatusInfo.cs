/*
 * Keeps a polled snapshot of a machine controller's status for COM and .NET callers. The
 * constructor builds four permanent request commands, and Connect hands them to a
 * ClientConnectionManager. Each time the manager raises ReplayPermanent, the handler reads every
 * command's result, updates the matching cached block and raises NewStatus once if anything
 * changed. When the manager raises Disconnection, the handler clears Connected and passes the
 * notice on. The status properties only read the cached blocks, so between replies they keep the
 * last received values, or the initial defaults. After Initialize is given a window handle, both
 * notices go out as registered window messages instead of .NET events.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SMRemoteCom.Commands;

namespace SMRemoteCom
{
    /// <summary>
    /// With ClassInterfaceType.None, COM clients get no generated class interface and reach the
    /// object only through IMainStatusInfo. The ProgId lets them create it by name.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.ProgId("SMRemoteCom.MainStatusInfo")]
    public class MainStatusInfo : IMainStatusInfo
    {
        #region Fields

        //the Connected value
        private bool _Connected;

        //the status informations
        private BasicStatus basicStatus;
        /// <summary>
        /// basicStatus and mainStatus are structs that are replaced by assignment when a reply
        /// differs, so the cache holds its own copy of the scalar fields. mainStatus starts as
        /// default(MainStatus), with DataValid false and SoftwareVersion null.
        /// </summary>
        private MainStatus mainStatus;
        private AlarmCodes alarmCodes;
        /// <summary>
        /// ioStatus keeps the arrays made by Initial for its whole life, and CopyFrom writes into
        /// them. That is why this field is updated in place instead of being reassigned.
        /// </summary>
        private IOStatus ioStatus;

        //the client connection manager
        private ClientConnectionManager connectionManager;

        //the permanent list of commands
        private List<RequestCommand> permanentCommands;

        //the last values of ipAddress and port
        private String _IpAddress;
        private int _Port;

        //windows message device (if enabled)
        IntPtr listenerWindow = IntPtr.Zero;
        /// <summary>
        /// Set by the first Initialize call, so the listener window and the message ids can be
        /// chosen only once.
        /// </summary>
        bool initDone = false;
        /// <summary>
        /// RegisterWindowMessage returns the same id for the same string in every process of the
        /// session, so the listening window can register this token too and recognise the message
        /// number.
        /// </summary>
        const String MSG_Disconnection_Token = "MSG_Disconnection_{D21DF57B-735C-4478-97B0-73708288E81D}";
        uint MSG_Disconnection_Id = 0;
        const String MSG_NewStatus_Token = "MSG_NewStatus_{4E1DCBE6-D78A-4E1D-8EB5-A3AC406586F5}";
        uint MSG_NewStatus_Id = 0;

        [System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint = "RegisterWindowMessage")]
        static extern uint RegisterWindowMessage(string messageToken);
        /// <summary>
        /// SendMessage blocks until the target window's procedure has handled the message, so the
        /// notifying thread waits for the listener.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint = "SendMessage")]
        static extern IntPtr SendMessage(IntPtr hwnd, uint msg, IntPtr wParam, IntPtr lParam);
        #endregion

        public MainStatusInfo()
        {
            this.Connected = false;
            this.IpAddress = "";
            this.Port = 0;

            //initialize the default data
            basicStatus = new BasicStatus(false, MachineStatusType.MACHINE_CLOSED, "");
            mainStatus = new MainStatus();
            alarmCodes = new AlarmCodes();
            this.alarmCodes.Initial();
            ioStatus = new IOStatus();
            // Initial creates the arrays that CopyFrom later copies into. Without it, the first
            // successful IO reply would throw on null target arrays.
            ioStatus.Initial();

            //initialize permanent commands
            this.permanentCommands = new List<RequestCommand>();
            // ConnectionManager_ReplayPermanent casts permanentCommands[0] to [3] to exactly these
            // types in this order. Reordering or inserting commands here makes those casts throw
            // InvalidCastException.
            this.permanentCommands.Add(new RequestCommandGetBasicStatus());
            this.permanentCommands.Add(new RequestCommandGetMainStatus());
            this.permanentCommands.Add(new RequestCommandGetAlarm());
            this.permanentCommands.Add(new RequestCommandGetIOStatus());

            ///create the connection manager
            this.connectionManager = new ClientConnectionManager();
            // Both handlers are attached once for the object's lifetime and are not removed by
            // Disconnect.
            this.connectionManager.Disconnection += new EventHandler(ConnectionManager_Disconnection);
            this.connectionManager.ReplayPermanent += new EventHandler(ConnectionManager_ReplayPermanent);
        }

        #region Public events
        public event System.EventHandler Disconnection;
        protected void OnDisconnection(System.EventArgs e)
        {
            // When a listener window is set, the .NET event is skipped, so a caller that uses both
            // gets only the window message.
            if (listenerWindow != IntPtr.Zero)
            {
                // Both message parameters are zero. The window learns only that the connection
                // dropped and must read Connected through the interface.
                SendMessage(listenerWindow, this.MSG_Disconnection_Id, IntPtr.Zero, IntPtr.Zero);
            }
            else if (Disconnection != null)
            {
                Disconnection(this, e);
            }
        }

        public event System.EventHandler NewStatus;
        protected void OnNewStatus(System.EventArgs e)
        {
            // Same routing as OnDisconnection. The receiver gets no data in the message and reads
            // the new values through the properties.
            if (listenerWindow != IntPtr.Zero)
            {
                SendMessage(listenerWindow, this.MSG_NewStatus_Id, IntPtr.Zero, IntPtr.Zero);
            }
            else if (NewStatus != null)
            {
                NewStatus(this, e);
            }
        }
        #endregion

        #region Interface Implementation

        public String IpAddress
        {
            get { return this._IpAddress; }
            private set { _IpAddress = value; }
        }

        public int Port
        {
            get { return this._Port; }
            private set { _Port = value; }
        }

        public bool Connected
        {
            get { return this._Connected; }
            private set { this._Connected = value; }
        }

        public bool DataValid
        {
            // Only the basic and main blocks count here. Alarm and IO validity have to be read
            // from AlarmCodes and IOStatus.
            get { return this.basicStatus.DataValid && this.mainStatus.DataValid; }
        }

        public MachineStatusType MachineStatus
        {
            get { return this.basicStatus.MachineStatus; }
        }

        public double XAbsolute
        {
            get { return this.mainStatus.xAbsolute; }
        }

        public double YAbsolute
        {
            get { return this.mainStatus.yAbsolute; }
        }

        public double ZAbsolute
        {
            get { return this.mainStatus.zAbsolute; }
        }

        public ProgramStatusType ProgramStatus
        {
            get { return this.mainStatus.ProgramStatus; }
        }

        public String CurrentProgram
        {
            get { return this.basicStatus.CurrentProgram; }
        }

        public double ProgramTimePreview
        {
            get { return this.mainStatus.ProgramTimePreview; }
        }

        public byte LaserComm
        {
            get { return this.mainStatus.LaserComm; }
        }

        public LaserStatusType LaserStatus
        {
            get { return this.mainStatus.LaserStatus; }
        }

        public int Feed
        {
            get { return this.mainStatus.Feed; }
        }

        public uint LaserPower
        {
            get { return this.mainStatus.LaserPower; }
        }

        public double GasPressure
        {
            get { return this.mainStatus.GasPressure; }
        }

        public int LifeTimer
        {
            get { return this.mainStatus.LifeTimer; }
        }

        public int WorkingTimer
        {
            get { return this.mainStatus.WorkingTimer; }
        }

        public int LaserOnTimer
        {
            get { return this.mainStatus.LaserOnTimer; }
        }

        public double Offset
        {
            get { return this.mainStatus.Offset; }
        }

        public uint SerialNumber
        {
            get { return this.mainStatus.MasterLinkSerialNumber; }
        }

        public double XRelative
        {
            get { return this.mainStatus.xRelative; }
        }

        public double YRelative
        {
            get { return this.mainStatus.yRelative; }
        }

        public double ZRelative
        {
            get { return this.mainStatus.zRelative; }
        }

        public String SoftwareVersion
        {
            get { return this.mainStatus.SoftwareVersion; }
        }

        public int CurrentTechnologyCode
        {
            get { return this.mainStatus.CodeMA; }
        }

        public double FocusingLensT
        {
            get { return this.mainStatus.FocusingLensT; }
        }

        public double ProtectiveWndT
        {
            get { return this.mainStatus.ProtectiveWndT; }
        }

        public double CollimatingLensT
        {
            get { return this.mainStatus.CollimatingLensT; }
        }

        public double HousingT
        {
            get { return this.mainStatus.HousingT; }
        }

        public AlarmCodes AlarmCodes
        {
            get { return this.alarmCodes; }
        }

        public IOStatus IOStatus
        {
            // Returns a copy of the struct whose arrays are the cached ones. A copy taken earlier
            // therefore shows later array values from CopyFrom, but not later changes to its
            // scalar fields.
            get { return this.ioStatus; }
        }

        public LockStatusType LockStatus
        {
            get { return this.mainStatus.LockStatus; }
        }

        public int TubePieceCounter
        {
            get { return this.mainStatus.TubePiecesCounter; }
        }

        public byte ExeProgramDoneCounter
        {
            get { return this.mainStatus.ExeProgramDoneCounter; }
        }
        #endregion

        #region Controller Connection
        /// <summary>
        /// Connect to Status Server
        /// </summary>
        /// <param name="ipAddress"></param>
        /// <param name="port"></param>
        /// <param name="timeout"></param>
        /// <returns></returns>
        public bool Connect(String ipAddress, int port, int timeout)
        {
            // Address and port are stored before the attempt, so they hold the last requested
            // target even when the connection fails.
            this.IpAddress = ipAddress;
            this.Port = port;

            //connect to the controller status server.
            this.Connected = this.connectionManager.Connect(ipAddress, port, timeout, this.permanentCommands);

            return this.Connected;
        }

        /// <summary>
        /// Disconnect from controller.
        /// </summary>
        public void Disconnect()
        {
            // Does nothing when not connected. The flag is cleared first, so Connected already
            // reads false even if the manager call throws.
            if (this.Connected)
            {
                this.Connected = false;
                this.connectionManager.Disconnect();
            }
        }

        /// <summary>
        /// The handler of the Disconnection connection manager event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ConnectionManager_Disconnection(object sender, EventArgs e)
        {
            //set the flag Disconnected
            this.Connected = false;

            //raises the Disconnection event
            this.OnDisconnection(e);
        }
        /// <summary>
        /// The handler of the ReplayPermanent connection manager event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ConnectionManager_ReplayPermanent(object sender, EventArgs e)
        {
            // Collects changes across all four blocks, so one reply round raises at most one
            // NewStatus, however many blocks changed.
            bool newStatusEvent = false;
            int n = 0;

            // n follows the order the constructor built, and each cast below depends on it.
            RequestCommandGetBasicStatus cmdGetBasicStatus = (RequestCommandGetBasicStatus)this.permanentCommands[n];
            if (cmdGetBasicStatus.Succeded)
            {
                //ok information are valid
                if (!this.basicStatus.IsEqual(cmdGetBasicStatus.Status))
                {
                    //machine status changed
                    this.basicStatus = cmdGetBasicStatus.Status;
                    newStatusEvent = true;
                }
            }
            else
            {
                //information are invalid!
                if (this.basicStatus.DataValid)
                {
                    //machine status changed
                    newStatusEvent = true;
                }
                // Only the flag is cleared, so the other fields keep their last values. NewStatus
                // fires only on the valid-to-invalid step: after a good round, three failed rounds
                // in a row raise it once, on the first failure.
                this.basicStatus.DataValid = false;
            }

            n++;
            RequestCommandGetMainStatus cmdGetMainStatus = (RequestCommandGetMainStatus)this.permanentCommands[n];
            if (cmdGetMainStatus.Succeded)
            {
                // IsEqual compares DataValid too. After a failed round the cached flag is false,
                // so a reply carrying DataValid true counts as different, is stored and restores
                // validity.
                if (!this.mainStatus.IsEqual(cmdGetMainStatus.Status))
                {
                    //main status changed
                    this.mainStatus = cmdGetMainStatus.Status;
                    newStatusEvent = true;
                }
            }
            else
            {
                if (this.mainStatus.DataValid)
                {
                    //main status changed
                    newStatusEvent = true;
                }
                this.mainStatus.DataValid = false;
            }

            n++;
            RequestCommandGetAlarm cmdGetAlarm = (RequestCommandGetAlarm)this.permanentCommands[n];
            if (cmdGetAlarm.Succeded)
            {
                // Unlike the basic and main blocks, the alarm block is updated through CopyFrom
                // instead of being replaced by assignment.
                if (!this.alarmCodes.IsEqual(cmdGetAlarm.getAlarm))
                {
                    //alarm codes changed
                    this.alarmCodes.CopyFrom(cmdGetAlarm.getAlarm);
                    newStatusEvent = true;
                }
            }
            else
            {
                if (this.alarmCodes.DataValid)
                {
                    //alarm codes changed
                    newStatusEvent = true;
                }
                this.alarmCodes.DataValid = false;
            }

            n++;
            RequestCommandGetIOStatus cmdGetIOStatus = (RequestCommandGetIOStatus)this.permanentCommands[n];
            if (cmdGetIOStatus.Succeded)
            {
                // CopyFrom copies element values into the cached arrays, so the command's arrays
                // are not shared with the cache.
                if (!this.ioStatus.IsEqual(cmdGetIOStatus.getIOStatus))
                {
                    //I/O status changed
                    this.ioStatus.CopyFrom(cmdGetIOStatus.getIOStatus);
                    newStatusEvent = true;
                }
            }
            else
            {
                if (this.ioStatus.DataValid)
                {
                    //I/O status changed
                    newStatusEvent = true;
                }
                this.ioStatus.DataValid = false;
            }


            //send NewStatus event
            if (newStatusEvent)
            {
                // Raised only after all four blocks are updated, so a handler that reads the
                // properties sees the whole round.
                this.OnNewStatus(e);
            }
        }


        #endregion

        #region Windows messages interface
        /// <summary>
        /// Only the first call has any effect, including a call with IntPtr.Zero, which leaves the
        /// object on .NET events for good. OnDisconnection and OnNewStatus read listenerWindow at
        /// each notice, so notices raised before this call go to the .NET events.
        /// </summary>
        public void Initialize(IntPtr windowHandle)
        {
            if (!initDone)
            {
                //register Window for notifications
                this.listenerWindow = windowHandle;
                if (windowHandle != IntPtr.Zero)
                {
                    //register notify messages
                    this.MSG_Disconnection_Id = RegisterWindowMessage(MSG_Disconnection_Token);
                    this.MSG_NewStatus_Id = RegisterWindowMessage(MSG_NewStatus_Token);
                }
                    

                //set initDone flag
                initDone = true;
            }
        }
        #endregion
    }
}
