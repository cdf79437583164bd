/*
 * Requests the machine's basic status. After the command id and an Ok result, the reply is parsed
 * into a data-valid byte, the machine status int and the current program string. Succeded is true
 * only when every field was read within the declared reply length.
 */
using System;

namespace SMRemoteCom.Commands {
    public class RequestCommandGetBasicStatus : RequestCommand
    {
        private BasicStatus _Status;

        public BasicStatus Status { get { return _Status; } }
        public override byte[] GetRequestPacket()
        {
            byte [] result = new byte [4]; //Command Id
            long i = 0;
            PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.GetBasicStatus);

            return result;
        }

        public override void SetReplay(byte[] packet,long startIndex, long length)
        {
            long i = startIndex;
            if (length < 8 || packet == null || packet.Length < startIndex + length) {
                Succeded = false;
                return;
            }

            if (!PacketOperations.CheckCommandId(packet, ref i,RemoteCommandType.GetBasicStatus )) {
                Succeded = false;
                return;
            }

            int result;
            PacketOperations.ReadFromPacket(packet, ref i, out result);
            if (result != (int)RemoteCommandResultType.Ok) {
                Succeded = false;
                return;
            }

            try {
                // The bounds checks run before each field and again at the end. A field that
                // overruns the reply, or throws while being read, makes the request fail.
                if(i > startIndex + length)
                    throw new Exception();
                _Status.DataValid = packet[i++] != 0;

                if(i > startIndex + length)
                    throw new Exception();
                PacketOperations.ReadFromPacket(packet, ref i, out result);
                _Status.MachineStatus = (MachineStatusType)result;

                if(i > startIndex + length)
                    throw new Exception();
                // How many bytes the string takes is decided by ReadString. The check after it
                // ensures the string did not run past the reply.
                _Status.CurrentProgram = PacketOperations.ReadString(packet, ref i);

                if(i > startIndex + length)
                    throw new Exception();
            } catch {
                Succeded = false;
                return;
            }

            Succeded = true;
        }
    }
}
