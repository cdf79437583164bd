using System;
using System.Linq;
using CommandRemoterLib;
using SMRemoteCom.Strings;

namespace SMRemoteCom.Commands
{
    /// <summary>
    /// class for command and result get IO status for remote command protocol
    /// </summary>
    public class RemoteCommandGetIOStatus : RemoteCommand
    {
        /// <summary>
        /// flag used only in packet command result. result ok or error
        /// </summary>
        bool commandOk;
        /// <summary>
        /// constructor used to create command 
        ///  Get IO Status valid from version 1.09 of protocol
        /// </summary>
        /// <param name="packet">the byte buffer received</param>
        /// <param name="startIndex">start index of the byte buffer with the command to execute</param>
        /// <param name="length">length in byte of the command</param>
        /// <param name="executor">the command executor</param>
        /// <param name="logManager">reference to log manager (could be null)</param>
        public RemoteCommandGetIOStatus(byte[] packet, uint startIndex, uint length, IRemoteCommandExecutor executor, LogQueueManager logManager)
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
                    IOStatus ioStatus = executor.GetIOStatus();
                    // The reply has a fixed 160-byte buffer, so the lengths of the input, output,
                    // analog and thermometer arrays must fit in it. Any unused tail is left as
                    // zeros.
                    packetOut = new byte[160];
                    long index = 0;
                    result = RemoteCommandResultType.Ok;
                    try
                    {
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetIOStatus);
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
                        packetOut[index++] = (ioStatus.DataValid ? (byte)1 : (byte)0);
                        for (int i = 0; i < ioStatus.DigitalInputsFlags.Length; i++)
                        {
                            PacketOperations.WriteInPacket(packetOut, ref index, (int)(ioStatus.DigitalInputsFlags[i]));
                        }
                       for (int i = 0; i < ioStatus.DigitalOutputsFlags.Length; i++)
                        {
                            PacketOperations.WriteInPacket(packetOut, ref index, (int)(ioStatus.DigitalOutputsFlags[i]));
                        }
                        for (int i = 0; i < ioStatus.AnalogInputs.Length; i++)
                        {
                            // Analog values are sent as thousandths in an int. 2.5 becomes 2500,
                            // and a value is rounded to the nearest thousandth.
                            PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(ioStatus.AnalogInputs[i] * 1000));
                        }
                        for (int i = 0; i < ioStatus.AnalogOutputs.Length; i++)
                        {
                            PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(ioStatus.AnalogOutputs[i] * 1000));
                        }
                       for (int i = 0; i < ioStatus.Thermometers.Length; i++)
                        {
                            PacketOperations.WriteInPacket(packetOut, ref index, (int)Math.Round(ioStatus.Thermometers[i] * 1000));
                        }
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)(ioStatus.ElenBoxInputsFlags));
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)(ioStatus.ElenBoxOutputsFlags));
                        // Each of these three touch and fault flags takes one byte, not four.
                        packetOut[index++] = ioStatus.ElenBoxTipTouch ? (byte)1 : (byte)0;
                        packetOut[index++] = ioStatus.ElenBoxBodyTouch ? (byte)1 : (byte)0;
                        packetOut[index++] = ioStatus.ElenBoxSignalFault ? (byte)1 : (byte)0;
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)(ioStatus.ElenBoxCapacitiveValue));
                        PacketOperations.WriteInPacket(packetOut, ref index, (ioStatus.ElenBoxMode));
                    }
                    catch
                    {
                        // On failure only a bare 8-byte header carrying CommandFailed is sent.
                        result = RemoteCommandResultType.CommandFailed;
                        packetOut = new byte[8];
                        index = 0;
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetIOStatus);
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandResultType.CommandFailed);
                    }
                }
                else
                {
                    packetOut = new byte[8];
                    result = RemoteCommandResultType.CommandFailed;
                    long index = 0;
                    PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetIOStatus);
                    PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
                }
            }
            else
            {
                packetOut = new byte[8];
                result = RemoteCommandResultType.CommandFailed;
                long index = 0;
                PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetIOStatus);
                PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
            }
            if (logManager != null)
            {
                string logString = SMRemoteCom.Strings.RemoteCommand.CommandReceived + ": " + RemoteCommandType.GetIOStatus.ToString() + " " + result.ToString();
                LogItem item = new LogItem(DateTime.Now, logString);
                logManager.AddItem(item);
            }
            return packetOut;
        }
    }
}
