/*
 * Answers a request whose command id is not recognised. It echoes the four raw id bytes back,
 * followed by a fixed result code, so the sender can tell which request was rejected. No executor
 * is involved; the base is given null, and only logging uses the log manager.
 */
using System;
using System.Security.AccessControl;
using CommandRemoterLib;
using SMRemoteCom.Strings;

namespace SMRemoteCom.Commands {
    public class RemoteCommandUnknown : RemoteCommand {
        private readonly byte[] unknownId;

        public RemoteCommandUnknown(byte [] packet, uint startIndex, uint length, LogQueueManager logManager ) : base( null, logManager ) {
            // If the packet is too short, null, or overruns the array, the echoed id stays all
            // zero bytes.
            if (length < 4 || packet == null || packet.Length < startIndex + length) {
                unknownId = new byte [4];
                return;
            }

            unknownId = new byte [4];
            for (int i = 0; i < unknownId.Length; i++) {
                unknownId [i] = packet [startIndex + i];
            }
        }



        public override byte [] ExecuteCommand() {
            var result = new byte [8];
            long i = 0; //Command Id
            // The reply is built by hand, so the first four bytes are the received id unchanged
            // rather than a RemoteCommandType value.
            int resultType = 100;
            result [i++] = unknownId [0];
            result [i++] = unknownId [1];
            result [i++] = unknownId [2];
            result [i++] = unknownId [3];
            PacketOperations.WriteInPacket(result, ref i, resultType);

            if (logManager != null) {
                string log = SMRemoteCom.Strings.RemoteCommand.CommandReceived + ": " + RemoteCommandType.Unknown;
                logManager.AddItem( new LogItem( DateTime.Now, log ) );
            }

            return result;
        }
    }
}
