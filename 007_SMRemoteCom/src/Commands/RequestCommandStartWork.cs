/*
 * Groups the start-work commands, which are sent under the StartWork id with a sub-command byte.
 * Sub-command 1 starts work, and 2 asks whether the machine is ready to start. The abstract base
 * checks the reply header and passes the remaining bytes to each subclass's DataReadHandler.
 */
using System;

namespace SMRemoteCom.Commands
{
    public abstract class RequestCommandStartWorkHandling : RequestCommand
    {
        public override void SetReplay(byte[] packet, long startIndex, long length)
        {
            long index = startIndex;
            if ((length < 8) || (packet == null) || (packet.Length < startIndex + length))
            {
                Succeded = false;
                return;
            }
            if (!PacketOperations.CheckCommandId(packet, ref index, RemoteCommandType.StartWork))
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

            // The payload length is what remains of the slice after the id and the result code.
            DataReadHandler(packet, index, length - (index - startIndex));
        }

        protected abstract void DataReadHandler(byte[] packet, long startIndex, long length);
    }


    public class RequestCommandStartWork : RequestCommandStartWorkHandling
    {
        public override byte[] GetRequestPacket()
        {
            var result = new byte[5];
            long index = 0;
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.StartWork);
            // Sub-command 1 starts work, and the request has no other arguments.
            result[index++] = 1;
            return result;
        }

        protected override void DataReadHandler(byte[] packet, long startIndex, long length)
        {
            // A valid header is the only acknowledgement, so success is set without reading
            // further.
            Succeded = true;
        }
    }    

    public class RequestCommandGetReadyForStartWork : RequestCommandStartWorkHandling
    {
        public override byte[] GetRequestPacket()
        {
            var result = new byte[5];
            long index = 0;
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.StartWork);
            // Sub-command 2 asks whether the machine is ready to start work.
            result[index++] = 2;
            return result;
        }

        public bool ReadyForStartWork { get; private set; }

        protected override void DataReadHandler(byte[] packet, long startIndex, long length)
        {
            long index = startIndex;
            // An empty payload fails. Otherwise one byte is read, with non-zero meaning ready, and
            // any read exception is caught as failure.
            if (length <= 0)
            {
                Succeded = false;
                return;
            }
            try
            {
                if (index > startIndex + length)
                    throw new Exception();
                ReadyForStartWork = packet[index++] > 0;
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
