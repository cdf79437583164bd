/*
 * Answers the remote Get Main Status request by packing a snapshot of the machine state into a
 * byte reply. RemoteCommand.GetCommand builds the object from the received packet, and the
 * constructor only checks that the packet is long enough. ExecuteCommand then asks the executor
 * for a MainStatus and writes its fields one after another, with each PacketOperations call
 * advancing the shared index. Every reply starts with the command type and a result code as two
 * ints, and error replies stop there at 8 bytes.
 */
using System;
using System.Linq;
using CommandRemoterLib;
using SMRemoteCom.Strings;

namespace SMRemoteCom.Commands
{
    /// <summary>
    /// class for command and result get main status for remote command protocol
    /// </summary>
    public class RemoteCommandGetMainStatus : RemoteCommand
    {
        /// <summary>
        /// flag used only in packet command result. result ok or error
        /// </summary>
        bool commandOk;
        /// <summary>
        /// constructor used to create command 
        ///  Get Main Status valid from version 1.09 of protocol
        /// </summary>
        /// <param name="packet">the byte buffer received</param>
        /// <param name="startIndex">start index of the byte buffer with the command to execute</param>
        /// <param name="length">length in byte of the command</param>
        /// <param name="executor">the command executor</param>
        /// <param name="logManager">reference to log manager (could be null)</param>
        public RemoteCommandGetMainStatus(byte[] packet, uint startIndex, uint length, IRemoteCommandExecutor executor, LogQueueManager logManager)
            : base(executor, logManager)
        {
            // A request needs at least the 4-byte command type and must lie inside the received
            // buffer; the command carries no further parameters, so nothing else is read.
            if ((length < 4) || (packet == null) || (packet.Length < (startIndex + length)))
            {
                commandOk = false; // packet error
            }
            else
            {
                commandOk = true;
            }
        }
        /// <summary>
        /// execute the command and return the result buffer
        /// </summary>
        /// <returns>result buffer to send</returns>
        public override byte[] ExecuteCommand()
        {
            byte[] packetOut;
            RemoteCommandResultType result;
            if (commandOk)
            {// request is valid
                if (executor != null)
                {
                    // SoftwareVersion is read here, before the try, to size the buffer, so the
                    // executor must return it non-null.
                    MainStatus mainStatus = executor.GetMainStatus();
                    // The fixed 104 bytes (84+20) must cover every field written below except the
                    // version string, which is counted as 4 bytes plus 2 per character; a
                    // 6-character version gives 104 + 4 + 12 = 120 bytes. A new field needs its
                    // size added here.
                    packetOut = new byte[84+20+(4+(mainStatus.SoftwareVersion.Length*2))];
                    long index = 0;
                    result = RemoteCommandResultType.Ok;
                    try
                    {
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetMainStatus);
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
                        // Flags such as DataValid take one byte, 1 for true and 0 for false.
                        packetOut[index++] = (mainStatus.DataValid ? (byte)1 : (byte)0);
                        // Coordinates and other real values go out as int thousandths rounded by
                        // Math.Round, so 12.3456 becomes 12346; values beyond about ±2.1 million
                        // do not fit the int.
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(mainStatus.xAbsolute * 1000));
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(mainStatus.yAbsolute * 1000));
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(mainStatus.zAbsolute * 1000));
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)(mainStatus.ProgramStatus));
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(mainStatus.ProgramTimePreview * 1000));
                        // LaserComm is written as its raw single byte, with no scaling.
                        packetOut[index++] = mainStatus.LaserComm;
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)(mainStatus.LaserStatus));
                        // Feed and the three timers are passed without a cast, so their width on
                        // the wire follows the WriteInPacket overload picked for their declared
                        // type in MainStatus.
                        PacketOperations.WriteInPacket(packetOut, ref index, (mainStatus.Feed));
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)mainStatus.LaserPower);
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(mainStatus.GasPressure * 1000));
                        PacketOperations.WriteInPacket(packetOut, ref index, (mainStatus.LifeTimer));
                        PacketOperations.WriteInPacket(packetOut, ref index, (mainStatus.WorkingTimer));
                        PacketOperations.WriteInPacket(packetOut, ref index, (mainStatus.LaserOnTimer));
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(mainStatus.Offset * 1000));
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)mainStatus.MasterLinkSerialNumber);
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(mainStatus.xRelative * 1000));
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(mainStatus.yRelative * 1000));
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(mainStatus.zRelative * 1000));
                        // The string sits in the middle of the record, so every field after it
                        // shifts with the version's length; a reader must decode the string before
                        // it can find LockStatus.
                        PacketOperations.WriteString(packetOut, ref index, mainStatus.SoftwareVersion);
                        // The cast cuts LockStatus down to one byte.
                        packetOut[index++] = (byte)mainStatus.LockStatus;
                        PacketOperations.WriteInPacket(packetOut, ref index, mainStatus.CodeMA);
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(mainStatus.FocusingLensT * 1000));
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(mainStatus.ProtectiveWndT * 1000));
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(mainStatus.CollimatingLensT * 1000));
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(mainStatus.HousingT * 1000));
                        PacketOperations.WriteInPacket(packetOut, ref index, (mainStatus.TubePiecesCounter));
                        // ExeProgramDoneCounter is stored directly as one byte and closes the
                        // record.
                        packetOut[index++] = mainStatus.ExeProgramDoneCounter;
                    }
                    catch
                    {
                    }
                }
                else
                {
                    // With no executor the reply is the 8-byte header carrying CommandFailed.
                    packetOut = new byte[8];
                    result = RemoteCommandResultType.CommandFailed;
                    long index = 0;
                    PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetMainStatus);
                    PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
                }
            }
            else
            {
                packetOut = new byte[8];
                // A malformed request is answered with CommandUnknow, unlike the CommandFailed
                // sent when the executor is missing.
                result = RemoteCommandResultType.CommandUnknow;
                long index = 0;
                PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetMainStatus);
                PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
            }
            // The log line names the command and the result; with a null logManager nothing is
            // logged.
            if (logManager != null)
            {
                string logString = SMRemoteCom.Strings.RemoteCommand.CommandReceived + ": " + RemoteCommandType.GetMainStatus.ToString() + " " + result.ToString();
                LogItem item = new LogItem(DateTime.Now, logString);
                logManager.AddItem(item);
            }
            return packetOut;
        }
    }
}
