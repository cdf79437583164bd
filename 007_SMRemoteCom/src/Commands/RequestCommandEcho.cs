/*
 * Echo request: it sends the command id followed by a byte payload. The reply succeeds only if it
 * has exactly the expected length, the Echo id, an Ok result and the same payload bytes.
 */
namespace SMRemoteCom.Commands {
    public class RequestCommandEcho : RequestCommand {
        private byte[] dataEcho;

        /// <summary>
        /// The default payload is four zero bytes.
        /// </summary>
        public RequestCommandEcho() : this(new byte[4]) { }
        public RequestCommandEcho(byte[] dataEcho) {
            this.dataEcho = dataEcho;
        }



        public override byte[] GetRequestPacket() {
            // The request is the 4-byte Echo id followed by the payload. For example, a 4-byte
            // payload gives an 8-byte request.
            byte [] result = new byte [dataEcho.Length + 4];
            long i = 0; //Command Id
            PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.Echo);
            for (var j = 0; j < dataEcho.Length; j++) {
                result[i++] = dataEcho[j];
            }

            return result;
        }

        public override void SetReplay(byte[] packet, long startIndex, long length) {
            long i = startIndex;
            // The reply must be exactly id, result and payload. For a 4-byte payload that is 4 + 4
            // + 4 = 12 bytes, and any other length fails.
            if (length != (dataEcho.Length + 8) || packet == null || packet.Length < startIndex + length) {
                Succeded = false;
                return;
            }

            if(!PacketOperations.CheckCommandId(packet, ref i, RemoteCommandType.Echo)) {
                Succeded = false;
                return;
            }

            int result;
            PacketOperations.ReadFromPacket(packet, ref i, out result);
            if(result != (int)RemoteCommandResultType.Ok) {
                Succeded = false;
                return;
            }

            // Bytes are compared in order, and the first mismatch makes the echo fail.
            bool equal = true;
            for (var j = 0; j < dataEcho.Length; j++) {
                if (dataEcho[j] != packet[i++]) {
                    equal = false;
                    break;
                }
            }
            Succeded = equal;
        }
    }
}
