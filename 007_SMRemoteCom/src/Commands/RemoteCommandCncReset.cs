/*
 * Handles a remote CNC reset request. The constructor only checks that the packet can hold the
 * command id. ExecuteCommand then calls the executor's reset and builds an 8-byte reply of command
 * id plus result code, and logs the outcome when a log manager is present.
 */
using System;
using System.Security.AccessControl;
using CommandRemoterLib;
using SMRemoteCom.Strings;

namespace SMRemoteCom.Commands {
    internal class RemoteCommandCncReset : RemoteCommand {
        private readonly bool commandOk;

        public RemoteCommandCncReset( byte [] packet, uint startIndex, uint length, IRemoteCommandExecutor executor, LogQueueManager logManager ) : base( executor,logManager ) {
            // The packet is marked bad if it is shorter than the 4-byte command id, null, or ends
            // past the array. Nothing after the id is read.
            if (length < 4 || packet == null || packet.Length < startIndex + length) {
                commandOk = false;
                return;
            }

            commandOk = true;
        }



        public override byte [] ExecuteCommand() {
            byte [] result;
            RemoteCommandResultType resultType;

            if (commandOk) {
                if (executor != null) {
                    executor.CncReset();
                    // CncReset returns nothing, so Ok here only records that an executor was
                    // present and the call returned.
                    resultType = RemoteCommandResultType.Ok;
                } else {
                    resultType = RemoteCommandResultType.CommandFailed;
                }
                result = new byte [8];
                long i = 0; //Command Id
                PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.CncReset);
                PacketOperations.WriteInPacket(result, ref i, (int)resultType);
            }else {
                result = new byte [8];
                // A malformed packet gets CommandUnknow rather than CommandFailed. The reply still
                // carries the CncReset id, so the caller can match it to its request.
                resultType = RemoteCommandResultType.CommandUnknow;
                long i = 0; //Command Id
                PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.CncReset);
                PacketOperations.WriteInPacket(result, ref i, (int)resultType);
            }

            if (logManager != null) {
                string log = SMRemoteCom.Strings.RemoteCommand.CommandReceived + ": " + RemoteCommandType.CncReset + " " + resultType;
                logManager.AddItem( new LogItem( DateTime.Now, log ) );
            }

            return result;
        }
    }
}
