/*
 * Value types for status snapshots from the controller. BasicStatus, MainStatus and IOStatus each
 * carry a DataValid flag, their readings and an IsEqual that compares field by field. The status
 * classes use IsEqual to decide whether a new reply changed anything. SheetsPlan groups the sheet
 * lists of a plan request. Because these are structs, assignment copies their scalar fields while
 * arrays and lists stay shared references, which is why IOStatus has CopyFrom to copy array
 * contents.
 */
using System;
using System.Collections.Generic;

namespace SMRemoteCom
{
    #region BasicStatus structure
    /// <summary>
    /// Simplified machine status. 
    /// This data is retrieved in the GetBasicStatus command.
    /// This data is retrieved periodically in the permanent command list.
    /// </summary>
    public struct BasicStatus
    {
        /// <summary>
        /// If false no valid data is available to indicate machine status.
        /// 
        /// </summary>
        public bool DataValid;

        /// <summary>
        /// It is the machine status.
        /// </summary>
        public MachineStatusType MachineStatus;
        /// <summary>
        /// It is the current program name ("" if no program is loaded).
        /// </summary>
        public String CurrentProgram;

        /// <summary>
        /// To create the basic status info.
        /// </summary>
        /// <param name="dataValid">Flag to indicate valid data</param>
        /// <param name="machineStatus">Machine status</param>
        /// <param name="currentProgram">Current executed file name</param>
        public BasicStatus(bool dataValid, MachineStatusType machineStatus, String currentProgram)
        {
            this.DataValid = dataValid;
            this.MachineStatus = machineStatus;
            // A null program name is stored as "", so CurrentProgram is never null when built
            // through this constructor. default(BasicStatus) still holds null.
            this.CurrentProgram = currentProgram != null ? currentProgram : "";
        }

        /// <summary>
        /// To check if an exemplain of type BasicStatus is equal to this.
        /// </summary>
        /// <param name="other">the BasicStatus to be checked</param>
        /// <returns>true if data are the same, false otherwise</returns>
        public bool IsEqual(BasicStatus other)
        {
            if (this.DataValid != other.DataValid)
                return false;
            if (this.MachineStatus != other.MachineStatus)
                return false;
            // The comparison ignores case, so a name that changes only in letter case counts as
            // equal. String.Compare orders null before any string, so null and "" differ.
            if (String.Compare(this.CurrentProgram, other.CurrentProgram, true) != 0)
                return false;

            return true;
        }
    }
    #endregion

    /// <summary>
    /// Either list may be null. Current and LastLoaded then return null instead of throwing.
    /// </summary>
    public struct SheetsPlan
    {
        public List<SheetInfo> NextSheets;
        public List<SheetInfo> UnloadingSheets;
        public SheetInfo Current
        {
            get
            {
                // Current is the first unloading sheet and LastLoaded the last. With a single
                // sheet, both return the same object.
                if (this.UnloadingSheets != null && this.UnloadingSheets.Count > 0)
                    return this.UnloadingSheets[0];
                return null;
            }
        }
        public SheetInfo LastLoaded
        {
            get
            {
                if (this.UnloadingSheets != null && this.UnloadingSheets.Count > 0)
                    return this.UnloadingSheets[this.UnloadingSheets.Count - 1];
                return null;
            }
        }

        public SheetsPlan(List<SheetInfo> nextSheets, List<SheetInfo> unloadingSheets)
        {
            this.NextSheets = nextSheets;
            this.UnloadingSheets = unloadingSheets;
        }
    }

    #region MainStatus stucture
    /// <summary>
    /// There is no constructor or Initial method here. default(MainStatus) has DataValid false and
    /// SoftwareVersion null.
    /// </summary>
    public struct MainStatus
    {
        public bool DataValid;

        public double xAbsolute;

        public double yAbsolute;

        public double zAbsolute;

        public ProgramStatusType ProgramStatus;

        public double ProgramTimePreview;

        public byte LaserComm;

        public LaserStatusType LaserStatus;

        public int Feed;

        public UInt32 LaserPower;

        public double GasPressure;

        public int LifeTimer;

        public int WorkingTimer;

        public int LaserOnTimer;

        public double Offset;

        public UInt32 MasterLinkSerialNumber;

        public double xRelative;

        public double yRelative;

        public double zRelative;

        public String SoftwareVersion;

        public LockStatusType LockStatus;

        public int CodeMA;

        public double FocusingLensT;

        public double ProtectiveWndT;

        public double CollimatingLensT;

        public double HousingT;

        public int TubePiecesCounter;

        public byte ExeProgramDoneCounter;

        /// <summary>
        /// Returns false at the first difference. Doubles are compared with exact !=, so values
        /// that differ only in the last bit count as changed.
        /// </summary>
        public bool IsEqual(MainStatus other)
        {
            if (this.DataValid != other.DataValid)
                return false;
            if (this.xAbsolute != other.xAbsolute)
                return false;
            if (this.yAbsolute != other.yAbsolute)
                return false;
            if (this.zAbsolute != other.zAbsolute)
                return false;
            if (this.ProgramStatus != other.ProgramStatus)
                return false;
            if (this.ProgramTimePreview != other.ProgramTimePreview)
                return false;
            if (this.LaserComm != other.LaserComm)
                return false;
            if (this.LaserStatus != other.LaserStatus)
                return false;
            if (this.Feed != other.Feed)
                return false;
            if (this.LaserPower != other.LaserPower)
                return false;
            if (this.GasPressure != other.GasPressure)
                return false;
            if (this.Offset != other.Offset)
                return false;
            if (this.MasterLinkSerialNumber != other.MasterLinkSerialNumber)
                return false;
            if (this.xRelative != other.xRelative)
                return false;
            if (this.yRelative != other.yRelative)
                return false;
            if (this.zRelative != other.zRelative)
                return false;
            // Unlike the program-name check in BasicStatus, this comparison is case-sensitive. It
            // is also culture-aware.
            if (String.Compare(this.SoftwareVersion, other.SoftwareVersion) != 0)
                return false;
            if (this.LockStatus != other.LockStatus)
                return false;
            if (this.CodeMA != other.CodeMA)
                return false;
            if (this.FocusingLensT != other.FocusingLensT)
                return false;
            if (this.ProtectiveWndT != other.ProtectiveWndT)
                return false;
            if (this.CollimatingLensT != other.CollimatingLensT)
                return false;
            if (this.HousingT != other.HousingT)
                return false;
            if (this.TubePiecesCounter != other.TubePiecesCounter)
                return false;
            if (this.ExeProgramDoneCounter != other.ExeProgramDoneCounter)
                return false;

            return true;
        }
    }
    #endregion

    #region IOStatus structure
    /// <summary>
    /// In default(IOStatus) all arrays are null. IsEqual needs both operands initialised, and
    /// CopyFrom needs both the source and the target initialised.
    /// </summary>
    public struct IOStatus
    {
        public bool DataValid;

        public UInt32[] DigitalInputsFlags;
        public UInt32[] DigitalOutputsFlags;
        public double[] AnalogInputs;
        public double[] AnalogOutputs;
        public double[] Thermometers;
        public UInt32 ElenBoxInputsFlags;
        public UInt32 ElenBoxOutputsFlags;

        public bool ElenBoxTipTouch;
        public bool ElenBoxBodyTouch;
        public bool ElenBoxSignalFault;
        public UInt32 ElenBoxCapacitiveValue;

        public int ElenBoxMode;

        /// <summary>
        /// Sets the sizes IsEqual loops over: 4 input words, 5 output words, 12 analog inputs, 8
        /// analog outputs and 4 thermometers.
        /// </summary>
        public void Initial()
        {
            this.DataValid = false;
            this.DigitalInputsFlags = new UInt32[4];
            this.DigitalOutputsFlags = new UInt32[5];
            this.AnalogInputs = new double[12];
            this.AnalogOutputs = new double[8];
            this.Thermometers = new double[4];
            this.ElenBoxInputsFlags = 0;
            this.ElenBoxOutputsFlags = 0;
            this.ElenBoxTipTouch = false;
            this.ElenBoxBodyTouch = false;
            this.ElenBoxSignalFault = false;
            this.ElenBoxCapacitiveValue = 0;
        }

        public bool IsEqual(IOStatus other)
        {
            if (this.DataValid != other.DataValid)
                return false;

            // Thermometers share this loop because they also have four entries. Extra elements in
            // longer arrays are ignored, and shorter arrays throw IndexOutOfRangeException.
            for (int i = 0; i < 4; i++)
            {
                if (this.DigitalInputsFlags[i] != other.DigitalInputsFlags[i])
                    return false;
                if (this.Thermometers[i] != other.Thermometers[i])
                    return false;
            }

            for (int i = 0; i < 5; i++)
                if (this.DigitalOutputsFlags[i] != other.DigitalOutputsFlags[i])
                    return false;

            for (int i = 0; i < 12; i++)
                if (this.AnalogInputs[i] != other.AnalogInputs[i])
                    return false;

            for (int i = 0; i < 8; i++)
                if (this.AnalogOutputs[i] != other.AnalogOutputs[i])
                    return false;

            if (this.ElenBoxMode != other.ElenBoxMode)
                return false;
            if (this.ElenBoxInputsFlags != other.ElenBoxInputsFlags)
                return false;
            if (this.ElenBoxOutputsFlags != other.ElenBoxOutputsFlags)
                return false;
            if (this.ElenBoxTipTouch != other.ElenBoxTipTouch)
                return false;
            if (this.ElenBoxBodyTouch != other.ElenBoxBodyTouch)
                return false;
            if (this.ElenBoxSignalFault != other.ElenBoxSignalFault)
                return false;
            if (this.ElenBoxCapacitiveValue != other.ElenBoxCapacitiveValue)
                return false;

            return true;
        }

        /// <summary>
        /// Works on the storage it is called on, such as the cached field in MainStatusInfo.
        /// Because it writes into the existing arrays, any copy of this struct taken earlier sees
        /// the new array values too.
        /// </summary>
        public void CopyFrom(IOStatus source)
        {
            this.DataValid = source.DataValid;

            // Copies into the existing arrays; the source arrays must be at least as long as those
            // made by Initial, else CopyTo throws.
            source.DigitalInputsFlags.CopyTo(this.DigitalInputsFlags, 0);
            source.DigitalOutputsFlags.CopyTo(this.DigitalOutputsFlags, 0);
            source.AnalogInputs.CopyTo(this.AnalogInputs, 0);
            source.AnalogOutputs.CopyTo(this.AnalogOutputs, 0);
            source.Thermometers.CopyTo(this.Thermometers, 0);
            this.ElenBoxMode = source.ElenBoxMode;
            this.ElenBoxInputsFlags = source.ElenBoxInputsFlags;
            this.ElenBoxOutputsFlags = source.ElenBoxOutputsFlags;
            this.ElenBoxTipTouch = source.ElenBoxTipTouch;
            this.ElenBoxBodyTouch = source.ElenBoxBodyTouch;
            this.ElenBoxSignalFault = source.ElenBoxSignalFault;
            this.ElenBoxCapacitiveValue = source.ElenBoxCapacitiveValue;
        }
    }
    #endregion
}
