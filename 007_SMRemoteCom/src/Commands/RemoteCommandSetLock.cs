/*
 * Handles a remote lock request. The packet carries a lock status byte and a password string after
 * the command id. The constructor decodes both into readonly fields, and ExecuteCommand passes
 * them to the executor's SetLock. The 8-byte reply holds the Lock command id and a result code,
 * and the outcome is logged when a log manager is present.
 */
using System;
using System.Security.AccessControl;
using CommandRemoterLib;
using SMRemoteCom.Strings;

namespace SMRemoteCom.Commands {
    public class RemoteCommandSetLock : RemoteCommand {
        private readonly bool commandOk;
        /// <summary>
        /// Taken by casting the raw byte, so a value with no named LockStatusType member is still
        /// passed on to SetLock.
        /// </summary>
        private readonly LockStatusType lockStatusToBeSet;
        private readonly string password;

        public RemoteCommandSetLock( byte [] packet, uint startIndex, uint length, IRemoteCommandExecutor executor, LogQueueManager logManager ) : base( executor, logManager ) {
            // Five bytes covers the command id and the lock status byte. The password string after
            // them is not part of this length check.
            if (length < 5 || packet == null || packet.Length < startIndex + length) {
                commandOk = false;
                return;
            }

            {
                commandOk = true;
                // Offset 4 skips the command id. After the status byte, i points at offset 5,
                // where the password string begins.
                long i = startIndex + 4;
                lockStatusToBeSet = (LockStatusType)packet[i];
                i++;
                password = PacketOperations.ReadString(packet, ref i);

            }
        }



        public override byte [] ExecuteCommand() {
            byte [] result;
            RemoteCommandResultType resultType;

            if (commandOk) {
                // A missing executor and a refused SetLock both give CommandFailed. SetLock is
                // only called when an executor exists.
                if (executor != null && executor.SetLock( lockStatusToBeSet, password ))
                    resultType = RemoteCommandResultType.Ok;
                else
                    resultType = RemoteCommandResultType.CommandFailed;
                result = new byte [8];
                long i = 0; //Command Id
                PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.Lock);
                PacketOperations.WriteInPacket(result, ref i, (int)resultType);
            }else {
                // A malformed packet is answered with CommandUnknow, tagged with the Lock id.
                result = new byte [8];
                resultType = RemoteCommandResultType.CommandUnknow;
                long i = 0; //Command Id
                PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.Lock);
                PacketOperations.WriteInPacket(result, ref i, (int)resultType);
            }

            if (logManager != null) {
                string log = SMRemoteCom.Strings.RemoteCommand.CommandReceived + ": " + RemoteCommandType.Lock + " " + resultType;
                logManager.AddItem( new LogItem( DateTime.Now, log ) );
            }

            return result;
        }
    }
}
