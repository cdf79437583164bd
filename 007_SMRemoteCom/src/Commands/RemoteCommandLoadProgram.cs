/*
 * Handles the remote program-loading command. The byte after the command id picks one of four
 * actions: load a program from a path, notify the executor that a new program is available, report
 * the loading status, or report whether loading is possible. The constructor turns the packet into
 * a readonly sub-command and path, and ExecuteCommand dispatches on them to the executor. Reply
 * length depends on the action: 8 bytes for id and result, 12 with a status int, or 9 with a ready
 * flag byte. Every outcome is logged with the sub-command name when a log manager is present.
 */
using CommandRemoterLib;
using SMRemoteCom.Strings;
using System;

namespace SMRemoteCom.Commands {
    public class RemoteCommandLoadProgram : RemoteCommand {
        /// <summary>
        /// Values equal the sub-command byte in the packet. Invalid stands for a short packet or an
        /// unrecognised byte.
        /// </summary>
        private enum CommandType {
            Invalid = 0,
            Load = 1,
            NewAvailable = 2,
            LoadingStatus = 3,
            ReadyForLoading = 4,
        }

        /// <summary>
        /// Invalid doubles as the marker for a malformed packet, so this class keeps no separate ok
        /// flag.
        /// </summary>
        private readonly CommandType commandType;
        private readonly string programPath;


        public RemoteCommandLoadProgram(byte [] packet, uint startIndex, uint length, IRemoteCommandExecutor executor, LogQueueManager logManager ) : base( executor,logManager ) {
            // The minimum of five bytes covers the command id and the sub-command byte. The Load
            // path is read after this check.
            if (length < 5 || packet == null || packet.Length < startIndex + length) {
                commandType = CommandType.Invalid;
                return;
            }


            // Offset 4 is the first byte after the 4-byte command id.
            byte subCommandType = packet [ ( int ) startIndex + 4 ];

            switch (subCommandType) {
                case (byte)CommandType.Load:
                    // The program path string starts right after the sub-command byte, at offset
                    // 5.
                    long i = startIndex+5;
                    programPath = PacketOperations.ReadString(packet,ref i);
                    commandType = CommandType.Load;
                    break;
                case (byte)CommandType.NewAvailable:
                case (byte)CommandType.LoadingStatus:
                case (byte)CommandType.ReadyForLoading:
                    // These three sub-commands carry no payload. The byte is cast straight to the
                    // enum because its value matches the member, for example 3 becomes
                    // LoadingStatus.
                    commandType = (CommandType)packet[(int)startIndex + 4];
                    break;
                default:
                    commandType = CommandType.Invalid;
                    break;
            }
        }

        public override byte [] ExecuteCommand() {
            byte [] result;
            RemoteCommandResultType resultType;
            switch (commandType) {
                case CommandType.Load:
                    if (executor != null) {
                        // LoadProgram's bool is mapped to a result code. Both outcomes yield an
                        // 8-byte id-plus-result reply, the failure one through
                        // CommandFailedPacket.
                        resultType = executor.LoadProgram(programPath) ? RemoteCommandResultType.Ok
                                                                       : RemoteCommandResultType.CommandFailed;
                        if (resultType == RemoteCommandResultType.Ok) {
                            result = new byte[8];
                            long i = 0;
                            PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.LoadProgram);
                            PacketOperations.WriteInPacket(result, ref i, (int)resultType);
                        } else {
                            result = CommandFailedPacket();
                        }
                    } else {
                        resultType = RemoteCommandResultType.CommandFailed;
                        result = CommandFailedPacket();
                    }
                    break;
                case CommandType.NewAvailable:
                    if (executor != null) {
                        executor.NewProgramAvailable();
                        resultType = RemoteCommandResultType.Ok;
                        result = new byte [8];
                        long i = 0;
                        PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.LoadProgram);
                        PacketOperations.WriteInPacket(result, ref i, (int)resultType);
                    } else {
                        resultType = RemoteCommandResultType.CommandFailed;
                        result = CommandFailedPacket();
                    }
                    break;
                case CommandType.LoadingStatus:
                    if (executor != null) {
                        var loadingStatus = executor.LoadingStatus;
                        resultType = RemoteCommandResultType.Ok;
                        // Twelve bytes: the LoadProgram id, Ok, then the executor's loading status
                        // as an int.
                        result = new byte [12];
                        long i = 0;
                        PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.LoadProgram);
                        PacketOperations.WriteInPacket(result, ref i, (int)resultType);
                        PacketOperations.WriteInPacket(result, ref i, (int)loadingStatus);
                    } else {
                        resultType = RemoteCommandResultType.CommandFailed;
                        result = CommandFailedPacket();
                    }
                    break;
                case CommandType.ReadyForLoading:
                    if (executor != null) {
                        bool ready = executor.ReadyForLoading;
                        resultType = RemoteCommandResultType.Ok;
                        // Nine bytes: id and result take eight, and one trailing byte carries the
                        // ready flag as 1 or 0.
                        result = new byte[9];
                        long i = 0;
                        PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.LoadProgram);
                        PacketOperations.WriteInPacket(result, ref i, (int)resultType);
                        result[i++] = (byte)(ready ? 1 : 0);
                    } else {
                        resultType = RemoteCommandResultType.CommandFailed;
                        result = CommandFailedPacket();
                    }
                    break;
                default:
                    // A malformed packet or unknown sub-command is answered with CommandUnknow,
                    // not CommandFailed.
                    result = new byte [8];
                    resultType = RemoteCommandResultType.CommandUnknow;
                    long j = 0; //Command Id
                    PacketOperations.WriteInPacket(result, ref j, (int)RemoteCommandType.LoadProgram);
                    PacketOperations.WriteInPacket(result, ref j, (int)resultType);
                    break;
            }

            if (logManager != null) {
                // The log includes the decoded sub-command, for example LoadProgram.Load, so an
                // Invalid request is still identifiable.
                string log = SMRemoteCom.Strings.RemoteCommand.CommandReceived + ": " + RemoteCommandType.LoadProgram + "." + commandType + " " + resultType;
                logManager.AddItem( new LogItem( DateTime.Now, log ) );
            }

            return result;
        }

        /// <summary>
        /// Builds the 8-byte failure reply used wherever the executor is missing or refuses a load.
        /// </summary>
        private byte [] CommandFailedPacket() {
            byte [] result = new byte [8];
            long i = 0; //Command Id
            PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.LoadProgram);
            PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandResultType.CommandFailed);

            return result;
        }
    }
}
