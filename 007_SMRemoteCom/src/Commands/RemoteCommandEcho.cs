using System;
using System.Linq;
using CommandRemoterLib;
using SMRemoteCom.Strings;

namespace SMRemoteCom.Commands
{
    /// <summary>
    /// class for command and result Echo for remote command protocol
    /// </summary>
    public class RemoteCommandEcho : RemoteCommand
    {
        /// <summary>
        /// flag used only in packet command result. result ok or error
        /// </summary>
        bool commandOk;
        /// <summary>
        /// buffer echoed back with result
        /// </summary>
        byte[] dataEcho;
       /// <summary>
        /// constructor used to create command 
        ///  Echo valid from version 1.09 of protocol
        /// </summary>
        /// <param name="packet">the byte buffer received</param>
        /// <param name="startIndex">start index of the byte buffer with the command to execute</param>
        /// <param name="length">length in byte of the command</param>
        /// <param name="logManager">reference to log manager (could be null)</param>
        public RemoteCommandEcho(byte[] packet, uint startIndex, uint length, LogQueueManager logManager)
            : base(null, logManager)
        {
            // The first 4 bytes are the command type, so the echoed payload is length - 4 bytes. A
            // 12-byte command echoes 8 bytes.
            if ((length >= 4) && (packet != null) && (packet.Length >= (startIndex + length)))
            {
                commandOk = true;
                dataEcho = new byte[length - 4];
                for (int i = 0; i < dataEcho.Length; i++)
                {
                    dataEcho[i] = packet[startIndex+4 + i];
                }
            }
            else
            {
                // packet error
                commandOk = false;
                // On a bad packet the reply still carries 4 zero bytes after the header, so it is
                // 12 bytes long.
                dataEcho = new byte[4];
            }
        }
        /// <summary>
        /// execute the command and return the result buffer
        /// </summary>
        /// <returns>result buffer to send</returns>
        public override byte[] ExecuteCommand()
        {
            // The reply is 8 header bytes (type, result) followed by the payload.
            byte[] packetOut = new byte[dataEcho.Length + 8];
            long index = 0;
            int ret = (int)RemoteCommandType.Echo;
            int resultCode;
            if (commandOk) resultCode = (int)RemoteCommandResultType.Ok;
            else resultCode = (int)RemoteCommandResultType.CommandFailed;
            PacketOperations.WriteInPacket(packetOut, ref index, ret);
            PacketOperations.WriteInPacket(packetOut, ref index, resultCode);
            for (int i = 0; i < dataEcho.Length; i++)
            {
                packetOut[index++] = dataEcho[i];
            }

            if (logManager != null)
            {
                string logString = SMRemoteCom.Strings.RemoteCommand.CommandReceived + ": " + RemoteCommandType.Echo.ToString();
                LogItem item = new LogItem(DateTime.Now, logString);
                logManager.AddItem(item);
            }
            return packetOut;

        }
    }
}
