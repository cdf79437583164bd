/*
 * Handles the remote pallet-exchange command. A sub-command byte after the command id selects
 * starting an exchange with an int argument, reading the exchange status, or asking whether an
 * exchange is possible. The constructor decodes the sub-command and argument into readonly fields;
 * ExecuteCommand calls the executor and builds a reply whose size depends on the sub-command. Bad
 * packets are answered with CommandUnknow, while a missing or refusing executor gets
 * CommandFailed, and each result is logged when a log manager is present.
 */
using System;
using System.Security.AccessControl;
using CommandRemoterLib;
using SMRemoteCom.Strings;

namespace SMRemoteCom.Commands {
    public class RemoteCommandPalletExchange : RemoteCommand {
        /// <summary>
        /// Values equal the sub-command byte on the wire. Invalid marks a malformed packet or an
        /// unrecognised byte.
        /// </summary>
        private enum CommandType {
            Invalid = 0,
            Start = 1,
            PalletExchangeStatus = 2,
            ReadyForPalletExchange = 3
        }

        private readonly CommandType commandType;
        /// <summary>
        /// Argument passed to PalletExchange. It is only set for the Start sub-command and stays 0
        /// otherwise.
        /// </summary>
        private readonly int palletExchangeCommand;



        public RemoteCommandPalletExchange( byte [] packet, uint startIndex, uint length, IRemoteCommandExecutor executor, LogQueueManager logManager ) : base( executor,logManager ) {
            // Five bytes covers the 4-byte command id and the sub-command byte. Start needs more
            // and checks that separately.
            if (length < 5 || packet == null || packet.Length < startIndex + length) {
                commandType = CommandType.Invalid;
                return;
            }


            byte subCommandType = packet [ ( int ) startIndex + 4 ];

            switch (subCommandType) {
                case (byte)CommandType.Start:
                    // Start needs nine bytes: 4 for the id, 1 for the sub-command and 4 for its
                    // int argument. A 5 to 8 byte Start packet becomes Invalid.
                    if (length < 9) {
                        commandType = CommandType.Invalid;
                        break;
                    }
                    // The int argument begins right after the sub-command byte, at offset 5.
                    long i = startIndex+5;
                    int tmp;
                    PacketOperations.ReadFromPacket(packet,ref i, out tmp);
                    palletExchangeCommand =  tmp;
                    commandType = CommandType.Start;
                    break;
                case (byte)CommandType.PalletExchangeStatus:
                case (byte)CommandType.ReadyForPalletExchange:
                    // Payload-free sub-commands map straight across, for example byte 2 becomes
                    // PalletExchangeStatus.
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
                case CommandType.Start:
                    if (executor != null) {
                        // PalletExchange's bool decides between an Ok reply and the shared 8-byte
                        // failure reply.
                        resultType = executor.PalletExchange(palletExchangeCommand) ? RemoteCommandResultType.Ok
                                                                                    : RemoteCommandResultType.CommandFailed;
                        if (resultType == RemoteCommandResultType.Ok) {
                            result = new byte[8];
                            long i = 0;
                            PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.PalletExchange);
                            PacketOperations.WriteInPacket(result, ref i, (int)resultType);
                        } else {
                            result = CommandFailedPacket();
                        }
                    } else {
                        resultType = RemoteCommandResultType.CommandFailed;
                        result = CommandFailedPacket();
                    }
                    break;
                case CommandType.PalletExchangeStatus:
                    if (executor != null) {
                        var palletExchangeStatus = executor.PalletExchangeStatus;
                        resultType = RemoteCommandResultType.Ok;
                        // Twelve bytes: the PalletExchange id, Ok, then the executor's status as
                        // an int.
                        result = new byte [12];
                        long i = 0;
                        PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.PalletExchange);
                        PacketOperations.WriteInPacket(result, ref i, (int)resultType);
                        PacketOperations.WriteInPacket(result, ref i, (int)palletExchangeStatus);
                    } else {
                        resultType = RemoteCommandResultType.CommandFailed;
                        result = CommandFailedPacket();
                    }
                    break;
                case CommandType.ReadyForPalletExchange:
                    if (executor != null) {
                        bool ready = executor.ReadyForPalletExchange;
                        resultType = RemoteCommandResultType.Ok;
                        // Nine bytes: id and result, then one byte that is 1 when an exchange is
                        // possible and 0 otherwise.
                        result = new byte[9];
                        long i = 0;
                        PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.PalletExchange);
                        PacketOperations.WriteInPacket(result, ref i, (int)resultType);
                        result[i++] = (byte)(ready ? 1 : 0);
                    } else {
                        resultType = RemoteCommandResultType.CommandFailed;
                        result = CommandFailedPacket();
                    }
                    break;
                default:
                    // Reached only for Invalid, so malformed or unknown requests get CommandUnknow
                    // rather than CommandFailed.
                    result = new byte [8];
                    resultType = RemoteCommandResultType.CommandUnknow;
                    long j = 0; //Command Id
                    PacketOperations.WriteInPacket(result, ref j, (int)RemoteCommandType.PalletExchange);
                    PacketOperations.WriteInPacket(result, ref j, (int)resultType);
                    break;
            }

            if (logManager != null) {
                // The decoded sub-command is logged alongside the result, for example
                // PalletExchange.Start CommandFailed.
                string log = SMRemoteCom.Strings.RemoteCommand.CommandReceived + ": " + RemoteCommandType.PalletExchange + "." + commandType + " " + resultType;
                logManager.AddItem( new LogItem( DateTime.Now, log ) );
            }

            return result;
        }

        /// <summary>
        /// Shared 8-byte failure reply, tagged with the PalletExchange id.
        /// </summary>
        private byte [] CommandFailedPacket() {
            byte [] result = new byte [8];
            long i = 0; //Command Id
            PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.PalletExchange);
            PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandResultType.CommandFailed);

            return result;
        }
    }
}
