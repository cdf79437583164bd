/*
 * Base for client-side requests. A subclass builds the outgoing packet, parses the reply in
 * SetReplay, and records the outcome in Succeded.
 */
namespace SMRemoteCom.Commands {
    public abstract class RequestCommand
    {
        private bool _Succeded;
        public abstract byte[] GetRequestPacket();
        public abstract void SetReplay(byte[] packet,long startIndex, long length);

        public bool Succeded { get { return _Succeded; } protected set { _Succeded = value; } }
    }
}
