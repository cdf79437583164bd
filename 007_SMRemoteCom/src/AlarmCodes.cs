using System;
using System.Collections.Generic;
using System.Linq;

namespace SMRemoteCom
{
    /// <summary>
    /// Structure that contains the alarms read from cnc
    /// </summary>
    public struct AlarmCodes
    {
        /// <summary>
        /// true if emergencies, alarms and warnings list are valid (to false if an error or cnc is rebooting)
        /// </summary>
        public bool DataValid;
        /// <summary>
        /// active emergencies list
        /// </summary>
        public List<UInt32> Emergencies;
        /// <summary>
        /// active alarms list
        /// </summary>
        public List<UInt32> Alarms;
        /// <summary>
        /// active warnings list
        /// </summary>
        public List<UInt32> Warnings;
        /// <summary>
        /// alarm block number
        /// </summary>
        public UInt32 AlarmCN;
        /// <summary>
        /// initialize this structure
        /// </summary>
        public void Initial()
        {
            // A fresh instance has null lists until this runs, and CopyFrom and IsEqual
            // dereference them, so call it before either.
            this.DataValid = false;
            this.Emergencies = new List<uint>();
            this.Alarms = new List<uint>();
            this.Warnings = new List<uint>();
            this.AlarmCN = 0;
        }
        /// <summary>
        /// verify if this structure is equeal to other passed as parameter
        /// </summary>
        /// <param name="other">the structure verified</param>
        /// <returns>true if all fields are equal</returns>
        public bool IsEqual(AlarmCodes other)
        {
            // Lists are compared by position, so the same codes in a different order count as
            // different.
            int i;
            if (this.DataValid != other.DataValid)
                return false;
            if (this.Emergencies.Count != other.Emergencies.Count)
                return false;
            for (i = 0; i < this.Emergencies.Count; i++)
            {
                if (this.Emergencies[i] != other.Emergencies[i])
                    return false;
            }
            if (this.Alarms.Count != other.Alarms.Count)
                return false;
            for (i = 0; i < this.Alarms.Count; i++)
            {
                if (this.Alarms[i] != other.Alarms[i])
                    return false;
            }
            if (this.Warnings.Count != other.Warnings.Count)
                return false;
            for (i = 0; i < this.Warnings.Count; i++)
            {
                if (this.Warnings[i] != other.Warnings[i])
                    return false;
            }
            if (this.AlarmCN != other.AlarmCN)
                return false;
           return true;
        }
        /// <summary>
        /// copy from source to this structure
        /// </summary>
        /// <param name="source">source structure</param>
        public void CopyFrom(AlarmCodes source)
        {
            this.DataValid = source.DataValid;
            this.AlarmCN = source.AlarmCN;
            // The contents are copied into this instance's own lists, so later changes to the
            // source lists do not show up here.
            this.Emergencies.Clear();
            foreach (uint value in source.Emergencies)
            {
                this.Emergencies.Add(value);
            }
            this.Alarms.Clear();
            foreach (uint value in source.Alarms)
            {
                this.Alarms.Add(value);
            }
            this.Warnings.Clear();
            foreach (uint value in source.Warnings)
            {
                this.Warnings.Add(value);
            }
        }
    }
}
