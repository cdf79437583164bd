/*
 * Handles the technology commands that share the GetTechnology id. One asks the machine to save
 * technology to a path, and the other polls the save status. The abstract base checks the common
 * reply header and passes the remaining bytes to each subclass's DataReadHandler.
 */
using System;

namespace SMRemoteCom.Commands
{
    public abstract class RequestCommandGetTechnology : RequestCommand
    {
        public override void SetReplay(byte[] packet, long startIndex, long length)
        {
            long index = startIndex;
            if ((length < 8) || (packet == null) || (packet.Length < startIndex + length))
            {
                Succeded = false;
                return;
            }
            if (!PacketOperations.CheckCommandId(packet, ref index, RemoteCommandType.GetTechnology))
            {
                Succeded = false;
                return;
            }
            int n;
            PacketOperations.ReadFromPacket(packet, ref index, out n);
            if (n != 0)
            {
                Succeded = false;
                return;
            }

            // Only the bytes after the command id and result code are passed on. For example, a
            // 12-byte reply at offset 0 arrives as startIndex 8 with length 4.
            DataReadHandler(packet, index, length - (index - startIndex));
        }

        protected abstract void DataReadHandler(byte[] packet, long startIndex, long length);
    }

    
    public class RequestCommandSavingTechnology : RequestCommandGetTechnology
    {
        private string programPath;

        public RequestCommandSavingTechnology(string sPath)
        {
            programPath = sPath;
        }

        public override byte[] GetRequestPacket()
        {
            // The size is 4 bytes for the id, 1 for the sub-command, 4 for the string length and 2
            // per character, so a 4-character path needs 17 bytes.
            var result = new byte[programPath.Length * 2 + 9];
            long index = 0;
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.GetTechnology);
            // Sub-command 1 requests the save, and the status query below uses 2.
            result[index++] = 1;
            PacketOperations.WriteString(result, ref index, programPath);
            return result;
        }

        protected override void DataReadHandler(byte[] packet, long startIndex, long length)
        {
            // The reply carries nothing beyond the header, so reaching here means success.
            Succeded = true;
        }
    }

    
    public class RequestCommandSavingStatus : RequestCommandGetTechnology
    {
        public override byte[] GetRequestPacket()
        {
            var result = new byte[5];
            long index = 0;
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.GetTechnology);
            result[index++] = 2;
            return result;
        }

        public SaveTechnologyStatusType SavingStatus { get; private set; }

        protected override void DataReadHandler(byte[] packet, long startIndex, long length)
        {
            long index = startIndex;
            // At least one byte must follow the header. Any exception while reading the status
            // integer is caught and reported as failure.
            if (length <= 0)
            {
                Succeded = false;
                return;
            }
            try
            {
                if (index > startIndex + length)
                    throw new Exception();
                int n;
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                // The status code is cast without a range check, so unknown codes pass through as
                // unnamed values.
                SavingStatus = (SaveTechnologyStatusType)n;
            }
            catch
            {
                Succeded = false;
                return;
            }
            Succeded = true;
        }
    }
}
