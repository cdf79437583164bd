/*
 * Sends a CNC reset request and checks that the machine's reply acknowledges it.
 */
namespace SMRemoteCom.Commands
{
    public class RequestCommandCncReset : RequestCommand
    {

        public override void SetReplay(byte[] packet, long startIndex, long length)
        {
            long index = startIndex;
            // An acceptable reply is exactly 8 bytes: the echoed command id, then a result code
            // that must be zero. Any other length fails.
            if ((length != 8) || (packet == null) || (packet.Length < startIndex + length))
            {
                Succeded = false;
                return;
            }
            if (!PacketOperations.CheckCommandId(packet, ref index, RemoteCommandType.CncReset))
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
            Succeded = true;
        }

        public override byte[] GetRequestPacket()
        {
            // The request carries only the four-byte command id, with no sub-command byte and no
            // arguments.
            var result = new byte[4];
            long index = 0;
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.CncReset);
            return result;
        }
    }
}
