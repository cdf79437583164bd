/*
 * Handles the remote start-work command. After the command id, a sub-command byte either starts
 * work or asks whether work can start. The constructor stores the validated sub-command, and
 * ExecuteCommand calls the executor and returns an 8-byte id-plus-result reply, or a 9-byte reply
 * with a trailing ready flag for the readiness query. A malformed request is answered with
 * CommandUnknow, a missing or refusing executor with CommandFailed, and the result is logged when
 * a log manager is present.
 */
using System;
using CommandRemoterLib;
using SMRemoteCom.Strings;

namespace SMRemoteCom.Commands {

    public class RemoteCommandStartWork : RemoteCommand {
        /// <summary>
        /// Values match the sub-command byte. Invalid marks a short packet or an unrecognised byte.
        /// </summary>
        private enum CommandType {
            Invalid = 0,
            Start = 1,
            ReadyForStartWork = 2,
        }

        /// <summary>
        /// Neither sub-command carries a payload, so this single field is all the state the
        /// constructor produces.
        /// </summary>
        private readonly CommandType commandType;

        public RemoteCommandStartWork(byte [] packet, uint startIndex, uint length, IRemoteCommandExecutor executor, LogQueueManager logManager)
            :base(executor,logManager) {
            // Five bytes is the minimum: 4 for the command id and 1 for the sub-command.
            if(length < 5 || packet == null || packet.Length < startIndex + length) {
                commandType = CommandType.Invalid;
                return;
            }

            // Only bytes 1 and 2 are accepted and cast straight to the enum. Any other value,
            // including 0, becomes Invalid.
            switch(packet[(int)startIndex + 4]) {
                case (byte)CommandType.Start:
                case (byte)CommandType.ReadyForStartWork:
                    commandType = (CommandType)packet[(int)startIndex + 4];
                    break;
                default:
                    commandType = CommandType.Invalid;
                    break;
            }
        }

        public override byte[] ExecuteCommand() {
            byte [] result;
            RemoteCommandResultType resultType;
            switch (commandType) {
                case CommandType.Start:
                    if (executor != null) {
                        // StartWork's bool selects between an Ok reply and the shared
                        // CommandFailed reply. Both are 8 bytes.
                        resultType = executor.StartWork() ? RemoteCommandResultType.Ok
                                                                       : RemoteCommandResultType.CommandFailed;
                        if (resultType == RemoteCommandResultType.Ok) {
                            result = new byte [8];
                            long i = 0;
                            PacketOperations.WriteInPacket( result, ref i, ( int )RemoteCommandType.StartWork );
                            PacketOperations.WriteInPacket( result, ref i, ( int )resultType );
                        } else {
                            result = CommandFailedPacket();
                        }
                    } else {
                        resultType = RemoteCommandResultType.CommandFailed;
                        result = CommandFailedPacket();
                    }
                    break;
                case CommandType.ReadyForStartWork:
                    if (executor != null) {
                        bool ready = executor.ReadyForStartWork;
                        resultType = RemoteCommandResultType.Ok;
                        // Nine bytes: id and result, then one byte set to 1 when the executor
                        // reports it is ready to start and 0 otherwise.
                        result = new byte [9];
                        long i = 0;
                        PacketOperations.WriteInPacket( result, ref i, ( int )RemoteCommandType.StartWork );
                        PacketOperations.WriteInPacket( result, ref i, ( int )resultType );
                        result [ i++ ] = ( byte )( ready ? 1 : 0 );
                    } else {
                        resultType = RemoteCommandResultType.CommandFailed;
                        result = CommandFailedPacket();
                    }
                    break;
                default:
                    // Reached only for Invalid, so malformed requests get CommandUnknow rather
                    // than CommandFailed.
                    result = new byte [8];
                    resultType = RemoteCommandResultType.CommandUnknow;
                    long j = 0; //Command Id
                    PacketOperations.WriteInPacket( result, ref j, ( int )RemoteCommandType.StartWork );
                    PacketOperations.WriteInPacket( result, ref j, ( int )resultType );
                    break;
            }

            if (logManager != null) {
                // The sub-command is logged with the result, for example
                // StartWork.ReadyForStartWork Ok.
                string log = SMRemoteCom.Strings.RemoteCommand.CommandReceived + ": " + RemoteCommandType.StartWork + "." + commandType + " " + resultType;
                logManager.AddItem( new LogItem( DateTime.Now, log ) );
            }

            return result;
        }

        /// <summary>
        /// Shared 8-byte failure reply carrying the StartWork id and CommandFailed.
        /// </summary>
        private byte [] CommandFailedPacket() {
            byte [] result = new byte [8];
            long i = 0; //Command Id
            PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.StartWork);
            PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandResultType.CommandFailed);

            return result;
        }
    }
}
