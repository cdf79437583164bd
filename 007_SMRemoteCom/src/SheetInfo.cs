/*
 * Describes sheets of a machine's sheet plan and provides a client that polls a controller's basic
 * status. SheetInfo holds one sheet's programs, material and size, settable progress data and a
 * Clone that copies its lists. SheetPlanInfo connects through a ClientConnectionManager with a
 * single permanent basic-status command. It refreshes Status on each ReplayPermanent round and
 * raises NewStatus on a change. GetSheetsPlan runs a one-off plan request over the same connection
 * and either returns the plan or throws one of the two exception types declared at the end.
 */
using System;
using System.Collections.Generic;
using SMRemoteCom.Commands;

namespace SMRemoteCom
{
    public class SheetInfo : ICloneable
    {
        #region Public struct OriginInfo
        /// <summary>
        /// Holds only value fields, so copying an element copies all its data. Clone relies on
        /// this.
        /// </summary>
        public struct OriginInfo
        {
            public double X;
            public double Y;
            public double Angle;
        }
        #endregion

        #region Constructors
        /// <summary>
        /// The list is kept as given, not copied, so later changes by the caller show through
        /// ProgramsName and ProgramName.
        /// </summary>
        public SheetInfo(
            List<string> programsName,
            string materialId,
            string materialDescription,
            double dimX,
            double dimY,
            double thickness,
            bool sorting,
            int repetitions,
            int serialNumber)
        {
            this.ProgramsName = programsName;
            this.MaterialId = materialId;
            this.MaterialDescription = materialDescription;
            this.DimX = dimX;
            this.DimY = dimY;
            this.Thickness = thickness;
            this.Sorting = sorting;
            this.Repetitions = repetitions;
            this.SerialNumber = serialNumber;
        }

        /// <summary>
        /// Wraps the single name in a new one-element list and sets SerialNumber to 0. Origins and
        /// TracksUndoneLists stay null.
        /// </summary>
        public SheetInfo(
            string programName,
            string materialId,
            string materialDescription,
            double dimX,
            double dimY,
            double thickness,
            bool sorting,
            int repetitions)
            :
            this(
                new List<string>() { programName },
                materialId,
                materialDescription,
                dimX,
                dimY,
                thickness,
                sorting,
                repetitions,
                0)
        {
        }
        #endregion

        #region Properties
        public string ProgramName 
        {
            get
            {
                // Returns null for a null or empty list. A null name passed to the single-name
                // constructor also gives null, because the list then holds one null entry.
                if (this.ProgramsName == null || this.ProgramsName.Count <= 0)
                    return null;
                return this.ProgramsName[0];
            }
        }
        public List<string>   ProgramsName  { get; private set; }
        public string   MaterialId          { get; private set; }
        public string   MaterialDescription { get; private set; }
        public double   DimX                { get; private set; }
        public double   DimY                { get; private set; }
        public double Thickness             { get; private set; }
        public bool     Sorting             { get; private set; }

        /// <summary>
        /// Unlike the properties above, these can change after construction. Origins and
        /// TracksUndoneLists start null.
        /// </summary>
        public Int32      Repetitions         { get; set; }
        public List<OriginInfo> Origins { get; set; }
        public List<List<Tuple<int, int>>> TracksUndoneLists { get; set; }
        public Int32    SerialNumber        { get; set; }
        #endregion

        #region ICloneable Members

        public object Clone()
        {
            List<String> programsName = this.ProgramsName != null ? new List<String>() : null;
            // A null ProgramsName, which the first constructor allows, stays null in the copy.
            if (programsName != null)
                foreach (String str in this.ProgramsName)
                    programsName.Add(str);

            // Strings are immutable, so sharing them with the source is enough. Repetitions and
            // SerialNumber pass through the constructor.
            SheetInfo si = new SheetInfo(programsName, this.MaterialId, this.MaterialDescription,
                this.DimX, this.DimY, this.Thickness, this.Sorting, this.Repetitions, this.SerialNumber);

            if (this.Origins != null)
            {
                //do the copy only if the main structure is valorized: watch out that doing the code in this way
                //lead to a shallow copy that will rely on the structure implementation to have "value behaviour"
                //--------------------------------------
                List<OriginInfo> origins = new List<OriginInfo>();
                foreach (OriginInfo o in this.Origins)
                    origins.Add(o);
                si.Origins = origins;
            }

            if (this.TracksUndoneLists != null)
            {
                //do the copy only if the main structure is valorized: watch out that doing the code in this way 
                //lead to a deep n-levels-copy of all structures, watch out that to still work the last level must
                //always lead back to value types
                //--------------------------------------
                List<List<Tuple<int, int>>> tracksUndoneLists = new List<List<Tuple<int, int>>>();
                foreach (List<Tuple<int, int>> tul in this.TracksUndoneLists)
                {
                    if (tul != null)
                    {
                        List<Tuple<int, int>> coppiedTul = new List<Tuple<int, int>>();
                        foreach (Tuple<int, int> t in tul)
                        {
                            // Null inner lists and null tuples are kept as null at the same
                            // positions, so the copy has the same shape as the source.
                            if (t != null)
                                coppiedTul.Add(new Tuple<int, int>(t.Item1, t.Item2));
                            else
                                coppiedTul.Add(null);
                        }
                        tracksUndoneLists.Add(coppiedTul);
                    }
                    else
                        tracksUndoneLists.Add(null);
                }

                si.TracksUndoneLists = tracksUndoneLists;
            }
            return si;
        }

        #endregion
    }

    /// <summary>
    /// Follows the same connect-and-poll pattern as MainStatusInfo, but with only the basic status
    /// command and no window-message path.
    /// </summary>
    public class SheetPlanInfo
    {
        private bool _Connected;
        private BasicStatus _Status;

        private ClientConnectionManager connectionManager;
        private List<RequestCommand> permanentCommands;

        private String _IpAddress;
        private int _Port;

        public SheetPlanInfo()
        {
            this.Connected = false;
            this.IpAddress = "";
            this.Port = 0;
            // Starts with DataValid false, so the first successful reply that carries a valid
            // status differs and raises NewStatus.
            this.Status = new BasicStatus(false, MachineStatusType.MACHINE_CLOSED, "");

            //set permanent command list
            this.permanentCommands = new List<RequestCommand>();
            this.permanentCommands.Add(new RequestCommandGetBasicStatus());

            //set connection manager
            this.connectionManager = new ClientConnectionManager();
            this.connectionManager.Disconnection += new EventHandler(ConnectionManager_Disconnection);
            this.connectionManager.ReplayPermanent += new EventHandler(ConnectionManager_ReplayPermanent);
        }

        #region Public events
        public event System.EventHandler Disconnection;
        protected void OnDisconnection(System.EventArgs e)
        {
            if (Disconnection != null)
            {
                Disconnection(this, e);
            }
        }

        public event System.EventHandler NewStatus;
        protected void OnNewStatus(System.EventArgs e)
        {
            if (NewStatus != null)
            {
                NewStatus(this, e);
            }
        }
        #endregion

        #region Properties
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

        public BasicStatus Status
        {
            get { return this._Status; }
            private set { this._Status = value; }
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
            this.IpAddress = ipAddress;
            this.Port = port;

            //connect to the controller status server.
            this.Connected = this.connectionManager.Connect(ipAddress, port, timeout, this.permanentCommands);

            return this.Connected;
        }

        /// <summary>
        /// Disconnect to controller.
        /// </summary>
        public void Disconnect()
        {
            if (this.Connected)
            {
                this.Connected = false;
                this.connectionManager.Disconnect();
            }
        }

        /// <summary>
        /// Clear empties the manager's queued commands, so ExecuteAll runs just the plan request. A
        /// missing connection raises SheetPlanInfoDisconnectedException. A failed run or failed
        /// command raises SheetPlanInfoCommandFailedException, so a plan is returned only when the
        /// command succeeded.
        /// </summary>
        public SheetsPlan GetSheetsPlan()
        {
            if (!this.Connected)
                throw new SheetPlanInfoDisconnectedException();

            //clear all commands
            this.connectionManager.Clear();
            //create an GetPlan request
            RequestCommandGetPlan cmd = new RequestCommandGetPlan();
            //and insert into connection manager
            this.connectionManager.Add(cmd);

            //execute all commands
            if (this.connectionManager.ExecuteAll() == false || !cmd.Succeded)
                throw new SheetPlanInfoCommandFailedException();

            return cmd.Plan;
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
            bool newStatusEvent = false;
            foreach (RequestCommand c in this.permanentCommands)
            {
                // The flag is reset for each matching command, so each basic-status command in the
                // list raises at most one NewStatus.
                if (c is RequestCommandGetBasicStatus)
                {
                    //'Basic' status information
                    newStatusEvent = false;
                    // The Status getter returns a copy, so IsEqual compares that copy, and a
                    // changed value is stored back through the private setter.
                    if (c.Succeded)
                    {
                        //ok information are valid
                        if (!this.Status.IsEqual(((RequestCommandGetBasicStatus)c).Status))
                        {
                            //machine status changed
                            this.Status = ((RequestCommandGetBasicStatus)c).Status;
                            newStatusEvent = true;
                        }
                    }
                    else
                    {
                        //information are invalid!
                        BasicStatus o = this.Status;
                        // The property returns a copy, so the flag is changed on a local and
                        // assigned back, since setting this.Status.DataValid directly would not
                        // compile. The event fires only when going from valid to invalid.
                        newStatusEvent = o.DataValid;
                        o.DataValid = false;
                        this.Status = o;
                    }

                    //send NewStatus event
                    if (newStatusEvent)
                    {
                        this.OnNewStatus(e);
                    }
                }
            }
        }
        #endregion
    }

    /// <summary>
    /// Thrown by GetSheetsPlan when Connected is false.
    /// </summary>
    public class SheetPlanInfoDisconnectedException : Exception
    {
        public SheetPlanInfoDisconnectedException() { }
    }
    /// <summary>
    /// Thrown by GetSheetsPlan when ExecuteAll returns false or the plan request did not succeed.
    /// </summary>
    public class SheetPlanInfoCommandFailedException : Exception
    {
        public SheetPlanInfoCommandFailedException() { }
    }
}
