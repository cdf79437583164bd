using System;
using System.Linq;
using CommandRemoterLib;
using SMRemoteCom.Strings;

namespace SMRemoteCom.Commands
{
    /// <summary>
    /// class for command and result get Alarm for remote command protocol
    /// </summary>
    public class RemoteCommandGetAlarm : RemoteCommand
    {
        /// <summary>
        /// flag used only in packet command result. result ok or error
        /// </summary>
        bool commandOk;
         /// <summary>
        /// constructor used to create command 
        ///  Get Alarm valid from version 1.18 of protocol
        /// </summary>
        /// <param name="packet">the byte buffer received</param>
        /// <param name="startIndex">start index of the byte buffer with the command to execute</param>
        /// <param name="length">length in byte of the command</param>
        /// <param name="executor">the command executor</param>
        /// <param name="logManager">reference to log manager (could be null)</param>
        public RemoteCommandGetAlarm(byte[] packet, uint startIndex, uint length, IRemoteCommandExecutor executor, LogQueueManager logManager)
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
            byte[] packetOut = null;
            RemoteCommandResultType result = RemoteCommandResultType.CommandFailed;
            if (commandOk)
            {// request is valid
                if (executor != null)
                {
                    long index = 0;
                    try
                    {
                        AlarmCodes alarms = executor.GetRemoteAlarm();
                        // The fixed part is 25 bytes: type 4, result 4, valid flag 1, AlarmCN 4,
                        // and a 4-byte count for each of the three lists. With 2 alarms and
                        // nothing else, the size is 25 + 8 = 33.
                        int bufSize = 25;
                        if(alarms.Emergencies != null) bufSize += alarms.Emergencies.Count*4;
                        if(alarms.Alarms != null) bufSize +=  alarms.Alarms.Count*4;
                        if(alarms.Warnings != null)  bufSize +=  alarms.Warnings.Count*4;
                        packetOut = new byte[bufSize];
                        result = RemoteCommandResultType.Ok;
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetAlarm);
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
                        packetOut[index++] = (alarms.DataValid ? (byte)1 : (byte)0);
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)alarms.AlarmCN);
                        // A null list is sent as a count of 0, so the reader keeps its positions.
                        PacketOperations.WriteInPacket(packetOut, ref index, alarms.Emergencies != null ? alarms.Emergencies.Count : 0);
                        if(alarms.Emergencies != null)
                        {
                            for (int i = 0; i < alarms.Emergencies.Count; i++)
                            {
                                // Codes are cast from uint to int, so a value above int.MaxValue
                                // goes out as a negative number with the same bits.
                                PacketOperations.WriteInPacket(packetOut, ref index, (int)alarms.Emergencies[i]);
                            }
                        }
                        PacketOperations.WriteInPacket(packetOut, ref index, alarms.Alarms != null ? alarms.Alarms.Count : 0);
                        if(alarms.Alarms != null)
                        {
                            for (int i = 0; i < alarms.Alarms.Count; i++)
                            {
                                PacketOperations.WriteInPacket(packetOut, ref index, (int)alarms.Alarms[i]);
                            }
                        }
                        PacketOperations.WriteInPacket(packetOut, ref index, alarms.Warnings != null ? alarms.Warnings.Count : 0);
                        if (alarms.Warnings != null)
                        {
                            for (int i = 0; i < alarms.Warnings.Count; i++)
                            {
                                PacketOperations.WriteInPacket(packetOut, ref index, (int)alarms.Warnings[i]);
                            }
                        }

                    }
                    catch
                    {
                        // Any failure while reading or writing is replaced by a bare 8-byte header
                        // carrying CommandFailed.
                        packetOut = new byte[8];
                        result = RemoteCommandResultType.CommandFailed;
                        index = 0;
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetAlarm);
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
                    }
                }
                else
                {
                    packetOut = new byte[8];
                    result = RemoteCommandResultType.CommandFailed;
                    long index = 0;
                    PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetAlarm);
                    PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
                }
            }
            else
            {
                // A malformed request answers CommandFailed here, while BasicStatus, MainStatus
                // and Plan answer CommandUnknow for the same case.
                packetOut = new byte[8];
                result = RemoteCommandResultType.CommandFailed;
                long index = 0;
                PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetAlarm);
                PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
            }
            if (logManager != null)
            {
                string logString = SMRemoteCom.Strings.RemoteCommand.CommandReceived + ": " + RemoteCommandType.GetAlarm.ToString() + " " + result.ToString();
                LogItem item = new LogItem(DateTime.Now, logString);
                logManager.AddItem(item);
            }
            return packetOut;
        }
    }
}
