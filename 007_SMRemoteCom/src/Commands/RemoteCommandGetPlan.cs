/*
 * Answers the remote Get Plan and Get PlanEx requests with the sheet plan from the executor.
 * RemoteCommand.GetCommand passes version 0 for GetPlan and 1 for GetPlanEx, and that version
 * picks both the reply layout and the command type echoed in the header. ExecuteCommand makes two
 * passes over the same SheetsPlan. The first adds up GetBufferLength for each sheet to size the
 * reply exactly. The second writes the header and calls WriteSheetInfo for the same sheets in the
 * same order. The two helpers must agree byte for byte, since the buffer is allocated once and
 * never grown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CommandRemoterLib;
using SMRemoteCom.Strings;

namespace SMRemoteCom.Commands
{
    /// <summary>
    /// class for command and result get plan for remote command protocol
    /// </summary>
    public class RemoteCommandGetPlan : RemoteCommand
    {
        /// <summary>
        /// flag used only in packet command result. result ok or error
        /// </summary>
        bool commandOk;
        /// <summary>
        /// version of protocol
        /// 0 or 1 according sent/received packet protocol
        /// </summary>
        int version;

        /// <summary>
        /// constructor used to create command 
        /// Get Plan valid from version 1.09 of protocol
        /// Get Plan valid from version 1.17 of protocol with version of command (get Plan or get PlanEx)
        /// and new size of packets and new parameters (pallet status and serial number)
        /// </summary>
        /// <param name="packet">the byte buffer received</param>
        /// <param name="startIndex">start index of the byte buffer with the command to execute</param>
        /// <param name="length">length in byte of the command</param>
        /// <param name="executor">the command executor</param>
        /// <param name="logManager">reference to log manager (could be null)</param>
        /// <param name="version">version of protocol</param>
        public RemoteCommandGetPlan(byte[] packet, uint startIndex, uint length, IRemoteCommandExecutor executor, LogQueueManager logManager, int version)
            : base(executor, logManager)
        {
            // Only the 4-byte command type is required, and the whole command must lie inside the
            // packet; the request body is not parsed further.
            if ((length < 4) || (packet == null) || (packet.Length < (startIndex + length)))
            {
                commandOk = false; // packet error
            }
            else
            {
                commandOk = true;
            }
            // version is stored in both the valid and the malformed case, because every reply,
            // even an error header, uses it to choose which command type to write back.
            this.version = version;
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
                    // GetPlan is called once, so the sizing pass and the writing pass below both
                    // work from this same plan.
                    SheetsPlan plan = executor.GetPlan();
                    // The 8 bytes cover the header: the command type int and the result int.
                    int bufLength = 8;
                    long index;
                    if (version == 0)
                    {
                        // Version 0 sends Current and LastLoaded first; a null sheet costs 1 byte.
                        bufLength += GetBufferLength(plan.Current);
                        bufLength += GetBufferLength(plan.LastLoaded);
                        // Version 0 marks the next-sheet list with a one-byte flag, counted here
                        // whether or not the list exists.
                        if (plan.NextSheets != null)
                        {
                            bufLength += 1;
                            foreach (SheetInfo sheet in plan.NextSheets)
                            {
                                bufLength += GetBufferLength(sheet);
                            }
                        }
                        else
                        {
                            // A null list still costs the flag byte, which is written as 0.
                            bufLength += 1;
                        }
                    }
                    else if (version == 1 )
                    {
                        // Version 1 has no Current or LastLoaded sheets; it sends UnloadingSheets
                        // and then NextSheets, each preceded by a 4-byte count that is present
                        // even for a null list.
                        if (plan.UnloadingSheets != null)
                        {
                            bufLength += 4;
                            foreach (SheetInfo sheet in plan.UnloadingSheets)
                            {
                                bufLength += GetBufferLength(sheet);
                            }
                        }
                        else
                        {
                            bufLength += 4;
                        }
                        if (plan.NextSheets != null)
                        {
                            bufLength += 4;
                            foreach (SheetInfo sheet in plan.NextSheets)
                            {
                                bufLength += GetBufferLength(sheet);
                            }
                        }
                        else
                        {
                            bufLength += 4;
                        }
                    }

                    // The buffer is sized from the totals above; in version 1, for example, one
                    // 82-byte unloading sheet and a null NextSheets give 8 + 4 + 82 + 4 = 98
                    // bytes.
                    packetOut = new byte[bufLength];
                    index = 0;
                    result = RemoteCommandResultType.Ok;
                    try
                    {

                        // The header repeats the command type that matches the version, so a
                        // GetPlanEx request is answered as GetPlanEx.
                        if (version == 0)
                        {
                            PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetPlan);
                        }
                        else if (version == 1)
                        {
                            PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetPlanEx);
                        }
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
                        if (version == 0)
                        {
                            WriteSheetInfo(packetOut, ref index, plan.Current);
                            WriteSheetInfo(packetOut, ref index, plan.LastLoaded);
                            // An empty list is treated like a null one and sent as flag 0 with no
                            // sheets, matching the single byte counted for it. With flag 1 the
                            // sheets follow with no count before them, so they run to the end of
                            // the reply.
                            if ((plan.NextSheets != null) && (plan.NextSheets.Count > 0))
                            {
                                packetOut[index++] = (byte)1;
                                foreach (SheetInfo sheet in plan.NextSheets)
                                {
                                    WriteSheetInfo(packetOut, ref index, sheet);
                                }
                            }
                            else
                            {
                                packetOut[index++] = (byte)0;
                            }
                        }
                        else if(version == 1)
                        {
                            // The written count equals the number of sheets that follow; null and
                            // empty lists both become a count of 0, matching the 4 bytes reserved
                            // for them.
                            if ((plan.UnloadingSheets != null) && (plan.UnloadingSheets.Count > 0))
                            {
                                PacketOperations.WriteInPacket(packetOut, ref index, plan.UnloadingSheets.Count);
                                foreach (SheetInfo sheet in plan.UnloadingSheets)
                                {
                                    WriteSheetInfo(packetOut, ref index, sheet);
                                }
                            }
                            else
                            {
                                PacketOperations.WriteInPacket(packetOut, ref index, 0);
                            }
                            if ((plan.NextSheets != null) && (plan.NextSheets.Count > 0))
                            {
                                PacketOperations.WriteInPacket(packetOut, ref index, plan.NextSheets.Count);
                                foreach (SheetInfo sheet in plan.NextSheets)
                                {
                                    WriteSheetInfo(packetOut, ref index, sheet);
                                }
                            }
                            else
                            {
                                PacketOperations.WriteInPacket(packetOut, ref index, 0);
                            }


                        }
                    }
                    catch
                    {
                    }
                }
                else
                {
                    // Without an executor only the 8-byte header with CommandFailed is sent, still
                    // tagged with the version's command type.
                    packetOut = new byte[8];
                    result = RemoteCommandResultType.CommandFailed;
                    long index = 0;
                    if (version == 0)
                    {
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetPlan);
                    }
                    else if (version == 1)
                    {
                        PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetPlanEx);
                    }
                    PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
                }
            }
            else
            {
                // A malformed request gets CommandUnknow in the same 8-byte form.
                packetOut = new byte[8];
                result = RemoteCommandResultType.CommandUnknow;
                long index = 0;
                if (version == 0)
                {
                    PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetPlan);
                }
                else if (version == 1)
                {
                    PacketOperations.WriteInPacket(packetOut, ref index, (int)RemoteCommandType.GetPlanEx);
                }
                PacketOperations.WriteInPacket(packetOut, ref index, (int)result);
            }
            if (logManager != null)
            {
                RemoteCommandType getType;
                // Any version other than 0 is logged as GetPlanEx.
                if (version == 0)
                {
                    getType = RemoteCommandType.GetPlan;
                }
                else
                {
                    getType = RemoteCommandType.GetPlanEx;
                }
                string logString = SMRemoteCom.Strings.RemoteCommand.CommandReceived + ": " + getType.ToString() + " " + result.ToString();
                LogItem item = new LogItem(DateTime.Now, logString);
                logManager.AddItem(item);
            }
            return packetOut;
        }
        /// <summary>
        /// return the length of required data to write sheet in response buffer
        /// version 0 and version 1 have different size
        /// </summary>
        /// <param name="sheet">the sheet</param>
        /// <returns>data length in byte</returns>
        private int GetBufferLength(SheetInfo sheet)
        {
            // The result must equal the number of bytes WriteSheetInfo writes for this sheet under
            // the current version.
            int length = 0;
            if (sheet != null)
            {
                if (version == 0)
                {
                    length += 1; // not null flag
                    // Each string is counted as a 4-byte prefix plus 2 bytes per character, and a
                    // null string as the 4 bytes alone; "Steel", for example, costs 4 + 10 = 14
                    // bytes.
                    length += (sheet.ProgramName != null ? sheet.ProgramName.Length : 0) * 2 + 4; // string with null flag
                    length += (sheet.MaterialId != null ? sheet.MaterialId.Length : 0) * 2 + 4; // string with null flag
                    length += (sheet.MaterialDescription != null ? sheet.MaterialDescription.Length : 0) * 2 + 4; // string with null flag
                    // A version 0 sheet with a 2-character ProgramName, a null MaterialId and a
                    // 5-character MaterialDescription totals 1 + 8 + 4 + 14 + 17 = 44 bytes.
                    length += (4 + 4 + 4 + 1 + 4); // other data: DimX, DimY, Thickness, Sorting, Repetitions
                }
                else
                {
                    length += 1; // not null flag
                    length += 4; // number of string in ProgramsName
                    if (sheet.ProgramsName != null)
                    {
                        foreach (string name in sheet.ProgramsName)
                        {
                            // Each program name is sized like the other strings, and a null entry
                            // still takes its 4 bytes, because WriteSheetInfo writes every entry
                            // of the list.
                            length += ((name != null ? name.Length : 0) * 2 + 4);
                        }
                    }
                    length += (sheet.MaterialId != null ? sheet.MaterialId.Length : 0) * 2 + 4; // string with null flag
                    length += (sheet.MaterialDescription != null ? sheet.MaterialDescription.Length : 0) * 2 + 4; // string with null flag
                    length += (4 + 4 + 4 + 1 + 4); // other data: DimX, DimY, Thickness, Sorting, Repetitions
                    length += 4; // SerialNumber
                    length += 4; // Origins count
                    // A null Origins list adds nothing beyond its 4-byte count, which
                    // WriteSheetInfo sends as 0.
                    if (sheet.Origins != null)
                    {
                        length += (sheet.Origins.Count * 12); // X, Y, Angle
                    }
                    // Take a version 1 sheet with one 2-character name (8), null MaterialId and
                    // MaterialDescription (4 + 4), one origin (4 + 12) and one track list of 2
                    // tracks (4 + 4 + 16): it totals 1 + 4 + 8 + 8 + 17 + 4 + 16 + 4 + 20 = 82
                    // bytes.
                    length += 4; // TracksUndoneLists count
                    if (sheet.TracksUndoneLists != null)
                    {
                        foreach (List<Tuple<int, int>> list in sheet.TracksUndoneLists)
                        {
                            length += 4; // tracks count in list
                            if (list != null)
                            {
                                // Each track is two ints, 8 bytes; a null track still counts,
                                // because WriteSheetInfo writes it as two zeros.
                                length += (list.Count * 8);
                            }
                        }
                    }
                    
                }


            }
            else
            {
                // A null sheet costs only the 1-byte flag, which WriteSheetInfo writes as 0.
                length = 1; //  null flag
            }
            return length;
        }
        /// <summary>
        /// write the data of a sheet
        /// version 0 and version 1 write different data
        /// </summary>
        /// <param name="packet">byte buffer</param>
        /// <param name="index">write index in byte buffer</param>
        /// <param name="sheet">thesheet</param>
        private void WriteSheetInfo(byte[] packet, ref long index, SheetInfo sheet)
        {
            // Each sheet starts with a presence byte: 1 followed by its fields, or 0 alone for
            // null. The field order here must stay the same as the sums in GetBufferLength.
            if (sheet != null)
            {
                if (version == 0)
                {
                    packet[index++] = 1;
                    PacketOperations.WriteString(packet, ref index, sheet.ProgramName);
                    PacketOperations.WriteString(packet, ref index, sheet.MaterialId);
                    PacketOperations.WriteString(packet, ref index, sheet.MaterialDescription);
                    // Dimensions and thickness are sent as rounded int thousandths, so 2500.0
                    // becomes 2500000 and 1.5 becomes 1500.
                    PacketOperations.WriteInPacket(packet, ref index, (int)Math.Round(sheet.DimX * 1000));
                    PacketOperations.WriteInPacket(packet, ref index, (int)Math.Round(sheet.DimY * 1000));
                    PacketOperations.WriteInPacket(packet, ref index, (int)Math.Round(sheet.Thickness * 1000));
                    // Sorting takes a single byte, 1 for true and 0 for false.
                    packet[index++] = (sheet.Sorting ? (byte)1 : (byte)0);
                    PacketOperations.WriteInPacket(packet, ref index, sheet.Repetitions);
                }
                else
                {
                    packet[index++] = 1;
                    // A null or empty ProgramsName list is sent as count 0 with no strings after
                    // it.
                    if ((sheet.ProgramsName != null) && (sheet.ProgramsName.Count > 0))
                    {
                        PacketOperations.WriteInPacket(packet, ref index, sheet.ProgramsName.Count);
                        foreach (string name in sheet.ProgramsName)
                        {
                            PacketOperations.WriteString(packet, ref index, name);
                        }
                    }
                    else
                    {
                        PacketOperations.WriteInPacket(packet, ref index, 0);
                    }
                    PacketOperations.WriteString(packet, ref index, sheet.MaterialId);
                    PacketOperations.WriteString(packet, ref index, sheet.MaterialDescription);
                    PacketOperations.WriteInPacket(packet, ref index, (int)Math.Round(sheet.DimX * 1000));
                    PacketOperations.WriteInPacket(packet, ref index, (int)Math.Round(sheet.DimY * 1000));
                    PacketOperations.WriteInPacket(packet, ref index, (int)Math.Round(sheet.Thickness * 1000));
                    packet[index++] = (sheet.Sorting ? (byte)1 : (byte)0);
                    PacketOperations.WriteInPacket(packet, ref index, sheet.Repetitions);
                    // SerialNumber appears only in the version 1 layout, right after Repetitions.
                    PacketOperations.WriteInPacket(packet, ref index, sheet.SerialNumber);
                    if ((sheet.Origins != null) && (sheet.Origins.Count > 0))
                    {
                        PacketOperations.WriteInPacket(packet, ref index, sheet.Origins.Count);
                        foreach (SheetInfo.OriginInfo info in sheet.Origins)
                        {
                            // Origin X, Y and Angle are each scaled by 1000 and rounded, so an
                            // angle of 90.0 goes out as 90000.
                            PacketOperations.WriteInPacket(packet, ref index, (int)Math.Round(info.X * 1000));
                            PacketOperations.WriteInPacket(packet, ref index, (int)Math.Round(info.Y * 1000));
                            PacketOperations.WriteInPacket(packet, ref index, (int)Math.Round(info.Angle * 1000));
                        }
                    }
                    else
                    {
                        PacketOperations.WriteInPacket(packet, ref index, 0);
                    }
                    // Track lists use a nested layout: the number of lists, then for each list its
                    // own count and that many pairs of ints.
                    if ((sheet.TracksUndoneLists != null) && (sheet.TracksUndoneLists.Count > 0))
                    {
                        PacketOperations.WriteInPacket(packet, ref index, sheet.TracksUndoneLists.Count);
                        foreach (List<Tuple<int, int>> list in sheet.TracksUndoneLists)
                        {
                            // A null or empty inner list is sent as count 0, so the outer count
                            // still matches the number of inner counts written.
                            if ((list != null) && (list.Count > 0))
                            {
                                PacketOperations.WriteInPacket(packet, ref index, list.Count);

                                foreach (Tuple<int, int> track in list)
                                {
                                    if (track != null)
                                    {
                                        PacketOperations.WriteInPacket(packet, ref index, track.Item1);
                                        PacketOperations.WriteInPacket(packet, ref index, track.Item2);
                                    }
                                    else
                                    {
                                        // A null track is written as two zeros, so the pair count
                                        // announced for the list stays true.
                                        PacketOperations.WriteInPacket(packet, ref index, 0);
                                        PacketOperations.WriteInPacket(packet, ref index, 0);
                                    }
                                }

                            }
                            else
                            {
                                PacketOperations.WriteInPacket(packet, ref index, 0);
                            }
                        }
                    }
                    else
                    {
                        PacketOperations.WriteInPacket(packet, ref index, 0);
                    }
                }
            }
            else
            {
                // For a null sheet only the 0 byte is written, matching the 1 byte GetBufferLength
                // counts.
                packet[index++] = (byte)0;
            }
        }



    }
}
