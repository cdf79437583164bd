/*
 * Builds the query for the machine's main status and decodes the reply into a MainStatus snapshot,
 * which read-only properties expose. SetReplay first checks the reply's bounds, its echoed command
 * id and a zero result code. It then reads the fields in a fixed order, moving one cursor through
 * the packet. Most integers are fixed-point values in thousandths. Any failure sets Succeded false
 * and stops decoding.
 */
using System;

namespace SMRemoteCom.Commands
{
    public class RequestCommandGetMainStatus : RequestCommand
    {
        private MainStatus status;

        /// <summary>
        /// These properties read the last decoded snapshot. After a failed SetReplay, the snapshot
        /// may still hold the fields that were read before the failure.
        /// </summary>
        public bool DataValid { get { return status.DataValid; } }

        public double XAbsolute { get { return status.xAbsolute; } }
        public double YAbsolute { get { return status.yAbsolute; } }
        public double ZAbsolute { get { return status.zAbsolute; } }

        public ProgramStatusType ProgramStatus { get { return status.ProgramStatus; } }
        public double ProgramTimePreview { get { return status.ProgramTimePreview; } }

        public LockStatusType LockStatus { get { return status.LockStatus; } }

        public MainStatus Status { get { return status; } }

        public override byte[] GetRequestPacket()
        {
            // The query is only the four-byte command id, with no arguments after it.
            var result = new byte[4];
            long index = 0;
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.GetMainStatus);
            return result;
        }

        public override void SetReplay(byte[] packet, long startIndex, long length)
        {
            long index = startIndex;
            // At least 8 bytes are needed for the command id and the result code, and the slice
            // from startIndex to startIndex+length must lie inside the array.
            if ((length < 8) || (packet == null) || (packet.Length < startIndex + length))
            {
                Succeded = false;
                return;
            }
            if (!PacketOperations.CheckCommandId(packet, ref index, RemoteCommandType.GetMainStatus)) {
                Succeded = false;
                return;
            }
            int n;
            // A non-zero result code stops decoding here, before any status field is read.
            PacketOperations.ReadFromPacket(packet, ref index, out n);
            if (n != 0) {
                Succeded = false;
                return;
            }
            
            try
            {
                // Each check throws once the cursor has moved past the end of the reply slice; a
                // cursor exactly at the end passes. Reading a byte past the array's end raises
                // IndexOutOfRangeException. The catch turns both cases into a failed result.
                if (index > startIndex + length) throw new Exception();
                // A single byte holds this flag, and any non-zero value counts as valid.
                status.DataValid = packet[index++] > 0;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                // Coordinates travel as integers in thousandths. For example, n = 12345 gives
                // 12.345, and n = -500 gives -0.5.
                status.xAbsolute = (double)n / 1000.0;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.yAbsolute = (double)n / 1000.0;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.zAbsolute = (double)n / 1000.0;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.ProgramStatus = (ProgramStatusType)n;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.ProgramTimePreview = (double)n / 1000.0;
                if (index > startIndex + length) throw new Exception();
                // LaserComm is one raw byte, not a four-byte integer, so the cursor advances by
                // one here.
                status.LaserComm = packet[index++];
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                // The cast does not check the enum, so an unknown code becomes an unnamed
                // LaserStatusType value.
                status.LaserStatus = (LaserStatusType)n;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.Feed = n;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                // The integer is reinterpreted as unsigned. In the default unchecked context, n =
                // -1 yields 4294967295.
                status.LaserPower = (uint)n;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.GasPressure = (double)n / 1000.0;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.LifeTimer = n;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.WorkingTimer = n;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.LaserOnTimer = n;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.Offset = (double)n / 1000.0;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.MasterLinkSerialNumber = (uint)n;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.xRelative = (double)n / 1000.0;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.yRelative = (double)n / 1000.0;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.zRelative = (double)n / 1000.0;
                if (index > startIndex + length) throw new Exception();
                // The software version is a length-prefixed string, so the cursor advances by an
                // amount that depends on the reply.
                status.SoftwareVersion = PacketOperations.ReadString(packet, ref index);
                if (index > startIndex + length) throw new Exception();
                // LockStatus is a single byte cast to the enum.
                status.LockStatus = (LockStatusType)packet[index++];
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.CodeMA = n;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.FocusingLensT = (double)n / 1000.0;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.ProtectiveWndT = (double)n / 1000.0;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.CollimatingLensT = (double)n / 1000.0;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.HousingT = (double)n / 1000.0;
                if (index > startIndex + length) throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                status.TubePiecesCounter = n;
                if (index > startIndex + length) throw new Exception();
                // The done counter is the last field and is one byte wide. Fields are read
                // strictly in this order, so adding or moving a field on the sending side shifts
                // every later read.
                status.ExeProgramDoneCounter = packet[index++];
                if (index > startIndex + length) throw new Exception();

            }
            catch
            {
                // Any exception during decoding ends up here and marks the command failed. Fields
                // that were already read keep their new values.
                Succeded = false;
                return;
            }
            Succeded = true;
        }
    }
}
