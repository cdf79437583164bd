/*
 * Handles the remote technology command, which carries a one-byte sub-command after the command
 * id. Save, followed by a file path, asks the executor to save the technology. SavingStatus
 * reports the executor's saving status. The constructor decodes the packet into readonly fields
 * and ExecuteCommand acts on them, so each instance answers one request. A malformed packet, an
 * unknown sub-command or a missing executor all get the same 8-byte CommandFailed reply from
 * CommandFailedPacket, and the result is logged when a log manager is present.
 */
using System;
using CommandRemoterLib;
using SMRemoteCom.Strings;

namespace SMRemoteCom.Commands {
    public class RemoteCommandGetTechnology : RemoteCommand {
        /// <summary>
        /// Values match the sub-command byte on the wire. Invalid is never sent; it marks a byte
        /// other than 1 or 2.
        /// </summary>
        private enum CommandType {
            Invalid = 0,
            Save = 1,
            SavingStatus = 2
        }

        private readonly bool commandOk;
        private readonly CommandType subCommand;
        private readonly string filePath;

        public RemoteCommandGetTechnology( byte [] packet, uint startIndex, uint length, IRemoteCommandExecutor executor, LogQueueManager logManager ) : base( executor,logManager ) {
            // Five bytes is the minimum: four for the command id and one for the sub-command. The
            // Save file path comes after these and is not part of this check.
            if (length < 5 || packet == null || packet.Length < startIndex + length) {
                commandOk = false;
                return;
            }
            commandOk = true;
            // Offset 4 skips the command id. The post-increment in the switch leaves i at offset
            // 5, where a Save path string begins.
            long i = startIndex+4;

            switch ((CommandType)packet[i++]) {
                case CommandType.Save:
                    subCommand = CommandType.Save;
                    break;
                case CommandType.SavingStatus:
                    subCommand = CommandType.SavingStatus;
                    break;
                default:
                    subCommand = CommandType.Invalid;
                    break;
            }

            if (subCommand == CommandType.Save) {
                filePath = PacketOperations.ReadString(packet, ref i);
            }
        }

        public override byte [] ExecuteCommand() {
            byte [] result = null;

            // Starts as CommandFailed, so only a successful save or a status read turns it into
            // Ok.
            RemoteCommandResultType resultType = RemoteCommandResultType.CommandFailed;

            if (commandOk) {
                switch (subCommand) {
                    case CommandType.Save:
                        if (executor != null) {
                            result = new byte [8];
                            long i = 0; //Command Id
                            // A false return from SaveTechnology still produces an 8-byte reply
                            // built here. Its layout is the same as CommandFailedPacket's, with
                            // CommandFailed as the result.
                            if (executor.SaveTechnology(filePath))
                                resultType = RemoteCommandResultType.Ok;
                            else
                                resultType = RemoteCommandResultType.CommandFailed;

                            PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.GetTechnology);
                            PacketOperations.WriteInPacket(result, ref i, (int)resultType);
                        }else {
                            resultType = RemoteCommandResultType.CommandFailed;
                            result = CommandFailedPacket();
                        }
                        break;
                    case CommandType.SavingStatus:
                        if (executor != null) {
                            // Twelve bytes hold the command id, the Ok result and the executor's
                            // saving status cast to int.
                            result = new byte[12];
                            long i = 0; //Command Id
                            resultType = RemoteCommandResultType.Ok;

                            PacketOperations.WriteInPacket( result, ref i, (int)RemoteCommandType.GetTechnology );
                            PacketOperations.WriteInPacket( result, ref i, (int)resultType );
                            PacketOperations.WriteInPacket( result, ref i, ( int )executor.SavingTechnologyStatus );
                        } else {
                            resultType = RemoteCommandResultType.CommandFailed;
                            result = CommandFailedPacket();
                        }
                        break;
                    default:
                        resultType = RemoteCommandResultType.CommandFailed;
                        result = CommandFailedPacket();
                        break;
                }
            } else {
                resultType = RemoteCommandResultType.CommandFailed;
                result = CommandFailedPacket();
            }

            if (logManager != null) {
                string log = SMRemoteCom.Strings.RemoteCommand.CommandReceived + ": " + RemoteCommandType.GetTechnology + " " + resultType;
                logManager.AddItem( new LogItem( DateTime.Now, log ) );
            }

            return result;
        }

        /// <summary>
        /// Shared reply for every failure path: the GetTechnology id followed by CommandFailed,
        /// with no status field.
        /// </summary>
        private byte [] CommandFailedPacket() {
            byte [] result = new byte [8];
            long i = 0; //Command Id
            PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.GetTechnology);
            PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandResultType.CommandFailed);

            return result;
        }
    }
}
