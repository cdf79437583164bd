/*
 * Groups the program-loading commands, which are sent under the LoadProgram id and told apart by a
 * sub-command byte. Sub-command 1 loads a program from a path, 2 announces a new program, 3 reads
 * the loading status, and 4 reads readiness for loading. The abstract base checks the shared reply
 * header. Each subclass's DataReadHandler then decodes what follows and sets Succeded.
 */
using System;

namespace SMRemoteCom.Commands
{
    public abstract class RequestCommandProgramHandling : RequestCommand
    {
        public override void SetReplay(byte[] packet, long startIndex, long length)
        {
            long index = startIndex;
            if ((length < 8) || (packet == null) || (packet.Length < startIndex + length))
            {
                Succeded = false;
                return;
            }
            if (!PacketOperations.CheckCommandId(packet, ref index, RemoteCommandType.LoadProgram))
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

            // Handlers receive the cursor positioned after the header, together with the byte
            // count still left in the slice.
            DataReadHandler(packet, index, length - (index - startIndex));
        }

        protected abstract void DataReadHandler(byte[] packet, long startIndex, long length);
    }


    public class RequestCommandLoadProgram : RequestCommandProgramHandling
    {
        private string programPath;

        public RequestCommandLoadProgram(string programPath)
        {
            this.programPath = programPath;
        }

        public override byte[] GetRequestPacket()
        {
            // The size is 4 bytes for the id, 1 for the sub-command, 4 for the string length and 2
            // per character, so a 10-character path gives 29 bytes.
            var result = new byte[programPath.Length * 2 + 9];
            long index = 0;
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.LoadProgram);
            // Sub-command 1 loads the program named by programPath.
            result[index++] = 1;
            PacketOperations.WriteString(result, ref index, programPath);
            return result;
        }

        protected override void DataReadHandler(byte[] packet, long startIndex, long length)
        {
            // No payload is expected, so a valid header is taken as success.
            Succeded = true;
        }
    }

    public class RequestCommandNewProgramAvailable : RequestCommandProgramHandling
    {
        public override byte[] GetRequestPacket()
        {
            var result = new byte[5];
            long index = 0;
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.LoadProgram);
            // Sub-command 2 carries no arguments.
            result[index++] = 2;
            return result;
        }

        protected override void DataReadHandler(byte[] packet, long startIndex, long length)
        {
            Succeded = true;
        }
    }

    public class RequestCommandGetLoadingStatus : RequestCommandProgramHandling
    {
        public override byte[] GetRequestPacket()
        {
            var result = new byte[5];
            long index = 0;
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.LoadProgram);
            // Sub-command 3 polls the loading status.
            result[index++] = 3;
            return result;
        }

        public LoadingStatusType LoadingStatus { get; private set; }

        protected override void DataReadHandler(byte[] packet, long startIndex, long length)
        {
            long index = startIndex;
            // An empty payload fails. The single status integer is cast to LoadingStatusType
            // without a range check, and any read exception becomes a failure.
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
                LoadingStatus = (LoadingStatusType)n;
            }
            catch
            {
                Succeded = false;
                return;
            }
            Succeded = true;
        }
    }

    public class RequestCommandGetReadyForLoading : RequestCommandProgramHandling
    {
        public override byte[] GetRequestPacket()
        {
            var result = new byte[5];
            long index = 0;
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.LoadProgram);
            // Sub-command 4 asks whether the machine is ready for loading.
            result[index++] = 4;
            return result;
        }

        public bool ReadyForLoading { get; private set; }

        protected override void DataReadHandler(byte[] packet, long startIndex, long length)
        {
            long index = startIndex;
            if (length <= 0)
            {
                Succeded = false;
                return;
            }
            try
            {
                if (index > startIndex + length)
                    throw new Exception();
                // Readiness is one byte, and a non-zero value means ready.
                ReadyForLoading = packet[index++] > 0;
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
