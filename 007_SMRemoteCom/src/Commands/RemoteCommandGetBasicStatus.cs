using System;
using System.Linq;
using CommandRemoterLib;
using SMRemoteCom.Strings;

namespace SMRemoteCom.Commands
{
    /// <summary>
    /// class for command and result get basic status for remote command protocol
    /// </summary>
    public class RemoteCommandGetBasicStatus : RemoteCommand
    {
        /// <summary>
        /// flag used only in packet command result. result ok or error
        /// </summary>
        bool commandOk;
        /// <summary>
        /// constructor used to create command 
        ///  Get Basic Status valid from version 1.09 of protocol
        /// </summary>
        /// <param name="packet">the byte buffer received</param>
        /// <param name="startIndex">start index of the byte buffer with the command to execute</param>
        /// <param name="length">length in byte of the command</param>
        /// <param name="executor">the command executor</param>
        /// <param name="logManager">reference to log manager (could be null)</param>
        public RemoteCommandGetBasicStatus(byte[] packet, uint startIndex, uint length, IRemoteCommandExecutor executor, LogQueueManager logManager)
            : base(executor, logManager)
        {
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
                    BasicStatus basicStatus = executor.GetBasicStatus();
                    // The size is 17 fixed bytes (type 4, result 4, valid 1, status 4, string
                    // length 4) plus 2 bytes per character. "AB" gives 21.
                    packetOut = new byte[17 + (basicStatus.CurrentProgram.Length * 2)];
                    long index = 0;
                    result = RemoteCommandResultType.Ok;
                    // An exception here leaves the buffer partly written but still returned with
                    // Ok already in its header.
                    try
                    {
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetBasicStatus);
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
                        packetOut[index++] = (basicStatus.DataValid ? (byte)1 : (byte)0);
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)basicStatus.MachineStatus);
                        PacketOperations.WriteString(packetOut, ref index, basicStatus.CurrentProgram);
                    }
                    catch
                    {
                    }
                }
                else
                {
                    packetOut = new byte[8];
                    result = RemoteCommandResultType.CommandFailed;
                    long index = 0;
                    PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetBasicStatus);
                    PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
                }
            }
            else
            {
                packetOut = new byte[8];
                // A malformed request reports CommandUnknow rather than CommandFailed.
                result = RemoteCommandResultType.CommandUnknow;
                long index = 0;
                PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetBasicStatus);
                PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
            }
            if (logManager != null)
            {
                string logString = SMRemoteCom.Strings.RemoteCommand.CommandReceived + ": " + RemoteCommandType.GetBasicStatus.ToString() + " " + result.ToString();
                LogItem item = new LogItem(DateTime.Now, logString);
                logManager.AddItem(item);
            }
            return packetOut;
        }
    }
}
