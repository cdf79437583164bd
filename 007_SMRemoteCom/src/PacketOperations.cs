/*
 * Reads and writes the little-endian binary layout of command packets. Integers are four bytes,
 * low byte first. Strings are a 32-bit character count followed by two bytes per UTF-16 code unit.
 * A packet is a 4-byte total length followed by command blocks, each with its own length prefix.
 * Every helper advances an index passed by ref, so callers chain calls to walk a packet field by
 * field. GetCommandHeaders splits a received packet into CommandHeader entries that point at each
 * command's data.
 */
using System;
using System.Collections.Generic;
using SMRemoteCom.Commands;

namespace SMRemoteCom
{
    internal static class PacketOperations
    {
        //method to read strings saved with: 4 len bytes logical len + 2 bytes per logic char
        public static string ReadString(byte[] packet, ref long index)
        {
            char[] cp;
            string str;
            try
            {
                int len;
                // Example: the bytes 03 00 00 00 give len 3, and six character bytes follow.
                len = (packet[index++] & 0xFF) | ((packet[index++] << 8) & 0xFF00) | ((packet[index++] << 16) & 0xFF0000) | ((packet[index++] << 24) & unchecked((int)0xFF000000));
                // Zero, negative and oversized counts give "". In those cases index has already
                // moved past the four count bytes but no character bytes are taken, so the next
                // read starts right after the count.
                if (len > 0 && len <= (packet.Length - index) / 2)
                {
                    cp = new char[len];
                    for (int i = 0; i < len; i++)
                    {
                        cp[i] = (char)((packet[index + 0] & 0xFF) | ((packet[index + 1] << 8) & 0xFF00));
                        index += 2;
                    }
                    str = new String(cp);
                }
                else
                    str = "";
            }
            catch
            {
                // Reached when the four count bytes run past the array. The index++ in the failing
                // access has already run, so index is left past the end.
                str = "";
            }
            return str;
        }

        //method to write strings saved with: 4 len bytes logical len + 2 bytes per logic char
        public static void WriteString(byte[] packet, ref long index, String str)
        {
            // If the buffer is too short, the exception is swallowed, leaving the bytes written so
            // far and index advanced partway.
            try
            {
                // Null and empty are both written as a count of 0, which ReadString reads back as
                // "", so null comes back as an empty string.
                if (!String.IsNullOrEmpty(str))
                {
                    WriteInPacket(packet, ref index, str.Length);
                    for (int i = 0; i < str.Length; i++)
                    {
                        // Each char is one UTF-16 code unit, so a character outside the basic
                        // plane takes two counted units and four bytes.
                        packet[index++] = (byte)(str[i] & 0xFF);
                        packet[index++] = (byte)((str[i] >> 8) & 0xFF);
                    }
                }
                else
                    WriteInPacket(packet, ref index, 0);

            }
            catch
            {
            }
        }

        public static void WriteInPacket(byte[] packet, ref long index, int data)
        {
            packet[index++] = (byte)(data & 0xFF);
            packet[index++] = (byte)((data >> 8) & 0xFF);
            packet[index++] = (byte)((data >> 16) & 0xFF);
            packet[index++] = (byte)((data >> 24) & 0xFF);
        }

        public static void ReadFromPacket(byte[] packet, ref long index, out int data)
        {
            data = (packet[index++] & 0xFF) | ((packet[index++] << 8) & 0xFF00) | ((packet[index++] << 16) & 0xFF0000) | ((packet[index++] << 24) & unchecked((int)0xFF000000));
        }

        public static bool CheckCommandId(byte[] packet, ref long index, RemoteCommandType commandId)
        {
            int id;
            ReadFromPacket(packet, ref index, out id);
            return id == (int)commandId;
        }

        public static List<CommandHeader> GetCommandHeaders(byte[] packet)
        {
            List<CommandHeader> commandHeaders = new List<CommandHeader>();
            // Command data starts after the 4-byte total, and that total is not checked against
            // packet.Length.
            long index = 4; //skip packet total length

            // Stops when fewer than 4 bytes remain for a length field; a declared length beyond
            // the packet end still produces a header, and the index, being long, never wraps round.
            while (packet.Length >= index + 4)
            {
                // The top byte is cast to uint before shifting, so lengths of 2^31 or more stay
                // positive instead of turning negative.
                uint commandLength = (uint)((packet[index++] & 0xFF) | ((packet[index++] << 8) & 0xFF00) | ((packet[index++] << 16) & 0xFF0000) | (((uint)packet[index++] << 24) & 0xFF000000));

                // StartIndex points at the command's first data byte, just past its own length
                // field. Example: a packet holding one 6-byte command has its total at 0-3 and the
                // length at 4-7, giving header (8, 6), and index then moves to 14.
                commandHeaders.Add(new CommandHeader((uint)index, commandLength));
                index += commandLength; //skip command data
            }

            return commandHeaders;
        }
    }

    /// <summary>
    /// Marks where one command's data lies inside a packet. GetCommandHeaders produces these, and
    /// RemoteCommandServerManager passes them to RemoteCommand.GetCommand.
    /// </summary>
    internal struct CommandHeader
    {
        public uint StartIndex;
        public uint Length;

        public CommandHeader(uint startIndex, uint length)
        {
            this.StartIndex = startIndex;
            this.Length = length;
        }
    }
}
