/*
 * Sends a request to switch the machine lock, together with a password, and checks the
 * acknowledgement.
 */
namespace SMRemoteCom.Commands
{
    public class RequestCommandSetLock : RequestCommand
    {
        private LockStatusType setValue;
        private string password;

        public RequestCommandSetLock(LockStatusType setValue, string password)
        {
            this.setValue = setValue;
            this.password = password;
        }

        public override byte[] GetRequestPacket()
        {
            // 4 bytes per la comanda, 1 bytes per il valore da impostare, 4 per la dimensione della password, n*2 per la password
            var result = new byte[password.Length*2 + 9];
            long index = 0;
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.Lock);
            // The lock value is sent as one byte, so LockStatusType values must fit in 0 to 255.
            // The values 0 to 2 declared for it do.
            result[index++] = (byte)setValue;
            PacketOperations.WriteString(result, ref index, password);
            return result;
        }

        public override void SetReplay(byte[] packet, long startIndex, long length)
        {
            long index = startIndex;
            // The reply must be exactly 8 bytes: the echoed Lock id and a result code. A zero code
            // is the only success.
            if ((length != 8) || (packet == null) || (packet.Length < startIndex + length))
            {
                Succeded = false;
                return;
            }
            if (!PacketOperations.CheckCommandId(packet, ref index, RemoteCommandType.Lock))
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
    }
}
