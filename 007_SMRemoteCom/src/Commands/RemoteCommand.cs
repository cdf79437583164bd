using System.Linq;
using CommandRemoterLib;

namespace SMRemoteCom.Commands
{
    /// <summary>
    /// abstract base class for commands and their result for remote command protocol.
    /// </summary>
    public abstract class RemoteCommand
    {
        /// <summary>
        /// reference to log manager (could be null)
        /// </summary>
        protected LogQueueManager logManager;
        /// <summary>
        /// the command executor
        /// </summary>
        protected IRemoteCommandExecutor executor;
        /// <summary>
        /// execute the command and return the result buffer
        /// </summary>
        /// <returns>result buffer to send</returns>
        public abstract byte[] ExecuteCommand();
        /// <summary>
        /// RemoteCommand constructor
        /// </summary>
        /// <param name="executor">the command executor</param>
        /// <param name="logManager">reference to log manager (could be null)</param>
        public RemoteCommand(IRemoteCommandExecutor executor, LogQueueManager logManager)
        {
            this.logManager = logManager;
            this.executor = executor;
        }
        /// <summary>
        ///  static method that create the correct command object from a byte buffer for remote command protocol
        /// </summary>
        /// <param name="packet">the byte buffer received</param>
        /// <param name="startIndex">start index of the byte buffer with the command to execute</param>
        /// <param name="length">length in byte of the command</param>
        /// <param name="executor">the command executor</param>
        /// <param name="logManager">reference to log manager (could be null)</param>
        static public RemoteCommand GetCommand(byte[] packet, uint startIndex, uint length, IRemoteCommandExecutor executor, LogQueueManager logManager)
        {
            int command_type;
            RemoteCommand ret;
            // Packets shorter than 4 bytes, or a null packet, read as type 0, which falls to the
            // default case unless 0 is a defined command.
            if ((length >= 4) && (packet != null) && (packet.Length >= (startIndex + 4)))
            {
                long index = startIndex;
                PacketOperations.ReadFromPacket(packet, ref index, out command_type);
            }
            else command_type = 0;
            // Any unmapped integer still casts to the enum and lands in the default branch, so
            // every input yields a command object.
            RemoteCommandType crt = (RemoteCommandType)command_type;
            switch (crt)
            {
                case RemoteCommandType.Echo:
                    ret = new RemoteCommandEcho(packet, startIndex, length, logManager);
                    break;
                case RemoteCommandType.GetPlan:
                    // GetPlan and GetPlanEx share one class, and the last argument picks the reply
                    // layout: 0 for GetPlan, 1 for GetPlanEx.
                    ret = new RemoteCommandGetPlan(packet, startIndex, length, executor, logManager, 0);
                    break;
                case RemoteCommandType.GetBasicStatus:
                    ret = new RemoteCommandGetBasicStatus(packet, startIndex, length, executor, logManager);
                    break;
                case RemoteCommandType.GetMainStatus:
                    ret = new RemoteCommandGetMainStatus(packet, startIndex, length, executor, logManager);
                    break;
                case RemoteCommandType.LoadProgram:
                    ret = new RemoteCommandLoadProgram(packet, startIndex, length, executor, logManager);
                    break;
                case RemoteCommandType.GetIOStatus:
                    ret = new RemoteCommandGetIOStatus(packet, startIndex, length, executor, logManager);
                    break;
                case RemoteCommandType.GetAlarm:
                    ret = new RemoteCommandGetAlarm(packet, startIndex, length, executor, logManager);
                    break;
                case RemoteCommandType.GetTechnology:
                    ret = new RemoteCommandGetTechnology(packet, startIndex, length, executor, logManager);
                    break;
                case RemoteCommandType.Lock:
                    ret = new RemoteCommandSetLock(packet, startIndex, length, executor, logManager);
                    break;
                case RemoteCommandType.GetPlanEx:
                    ret = new RemoteCommandGetPlan(packet, startIndex, length, executor, logManager, 1);
                    break;
                case RemoteCommandType.StartWork:
                    ret = new RemoteCommandStartWork(packet, startIndex, length, executor, logManager);
                    break;
                case RemoteCommandType.CncReset:
                    ret = new RemoteCommandCncReset(packet, startIndex, length, executor, logManager);
                    break;
                case RemoteCommandType.PalletExchange:
                    ret = new RemoteCommandPalletExchange(packet, startIndex, length, executor, logManager);
                    break;
                default:
                    // Unknown types still receive a reply object, so the caller always has
                    // something to send back.
                    ret = new RemoteCommandUnknown(packet, startIndex, length, logManager);
                    break;
            }
            return ret;
        }
    }
}
