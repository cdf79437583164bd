/*
 * Requests the sheets plan and decodes the reply into two lists: sheets being unloaded and the
 * next sheets. SetReplay validates the header, then for each list reads a count and calls
 * ReadSheet that many times. ReadSheet moves the shared cursor through one sheet record and builds
 * a SheetInfo. Lengths and coordinates arrive in thousandths and are divided by 1000.
 */
using System;
using System.Collections.Generic;

namespace SMRemoteCom.Commands
{
    public class RequestCommandGetPlan : RequestCommand
    {
        private SheetsPlan plan;

        /// <summary>
        /// Plan is meaningful only after a successful SetReplay. A failure partway through can
        /// leave the lists partly filled.
        /// </summary>
        public SheetsPlan Plan { get { return plan; } }

        public override byte[] GetRequestPacket()
        {
            var result = new byte[4];
            long index = 0;
            // The request uses the GetPlanEx id rather than GetPlan, and SetReplay expects that
            // same id echoed back.
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.GetPlanEx);
            return result;
        }

        public override void SetReplay(byte[] packet, long startIndex, long length)
        {
            long index = startIndex;
            // The header checks match the other commands: at least 8 bytes, the echoed GetPlanEx
            // id and a zero result code.
            if ((length < 8) || (packet == null) || (packet.Length < startIndex + length))
            {
                Succeded = false;
                return;
            }
            if (!PacketOperations.CheckCommandId(packet, ref index, RemoteCommandType.GetPlanEx))
            {
                Succeded = false;
                return;
            }
            int n;
            PacketOperations.ReadFromPacket(packet, ref index, out n);
            if (n != 0)
            {
                Succeded = false;
                return;
            }

            try
            {
                // Each list is rebuilt from scratch, so a second SetReplay replaces the first
                // result instead of appending to it.
                plan.UnloadingSheets = new List<SheetInfo>(); 
                // A count precedes each list, and a zero or negative count leaves that list empty.
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                for (int i = 0; i < n; i++)
                {
                    // ReadSheet returns null for a slot whose presence byte is zero, and that null
                    // is still added, so a list can hold null entries.
                    plan.UnloadingSheets.Add(ReadSheet(packet, ref index));
                    // The bound is checked only after each whole sheet. An overrun inside a sheet
                    // is caught when the sheet finishes decoding or when an array read fails.
                    if (index > startIndex + length) throw new Exception();
                }
                plan.NextSheets = new List<SheetInfo>(); 
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                for (int i = 0; i < n; i++)
                {
                    plan.NextSheets.Add(ReadSheet(packet, ref index));
                    if (index > startIndex + length) throw new Exception();
                }
            }
            catch
            {
                Succeded = false;
                return;
            }
            Succeded = true;
        }

        /// <summary>
        /// Decodes one sheet record at the cursor and leaves the cursor just after it. The layout
        /// is a presence byte, material names, two program strings, length, width, thickness, a cut
        /// flag, track row and column counts, origins, and lists of undone track pairs.
        /// </summary>
        private SheetInfo ReadSheet(byte[] packet, ref long index)
        {
            // A zero presence byte means no sheet follows, and only that one byte is consumed.
            byte cWillDo = packet[index++];
            SheetInfo result;
            if (cWillDo > 0)
            {
                int n;
                var lstMats = new System.Collections.Generic.List<string>();
                // The material names come as a count followed by that many strings.
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                for (int i = 0; i < n; i++) lstMats.Add(PacketOperations.ReadString(packet, ref index));
                string sProgRaw = PacketOperations.ReadString(packet, ref index);
                string sProgFin = PacketOperations.ReadString(packet, ref index);
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                // Sizes are in thousandths, so n = 3000 gives a length of 3.0.
                double dLength = ((double)n)/1000.0;
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                double dWidth = ((double)n)/1000.0;
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                double dThickness = ((double)n)/1000.0;
                bool bWillBeCut = packet[index++] > 0;
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                int nTracksRow = n;
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                int nTracksCol = n;
                // Each origin is three integers, X, Y and angle, each divided by 1000.
                var lstOrigins = new List<SheetInfo.OriginInfo>();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                int nOrigins = n;
                for (int i = 0; i < nOrigins; i++)
                {
                    var o = new SheetInfo.OriginInfo();
                    PacketOperations.ReadFromPacket(packet, ref index, out n);
                    o.X = ((double) n)/1000.0;
                    PacketOperations.ReadFromPacket(packet, ref index, out n);
                    o.Y = ((double)n) / 1000.0;
                    PacketOperations.ReadFromPacket(packet, ref index, out n);
                    o.Angle = ((double)n) / 1000.0;
                    lstOrigins.Add(o);
                }
                // Undone tracks are nested: a count of lists, then for each list a count of pairs,
                // with each pair made of two integers stored as a Tuple.
                var lstTrackUndoneLists = new List<System.Collections.Generic.List<System.Tuple<int, int>>>();
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                int nTrackLists = n;
                for (int i = 0; i < nTrackLists; i++)
                {
                    var l = new System.Collections.Generic.List<System.Tuple<int, int>>();
                    PacketOperations.ReadFromPacket(packet, ref index, out n);
                    for (int j = 0; j < n; j++)
                    {
                        int jj;
                        PacketOperations.ReadFromPacket(packet, ref index, out jj);
                        int jjj;
                        PacketOperations.ReadFromPacket(packet, ref index, out jjj);
                        l.Add(new Tuple<int, int>(jj, jjj));
                    }
                    lstTrackUndoneLists.Add(l);
                }

                // Origins and undone tracks are not constructor arguments, so they are assigned
                // after construction.
                result = new SheetInfo(lstMats, sProgRaw, sProgFin, dLength, dWidth, dThickness, bWillBeCut,
                    nTracksRow, nTracksCol);
                result.Origins = lstOrigins;
                result.TracksUndoneLists = lstTrackUndoneLists;
            }
            else { result = null; }
            return result;
        }
    }
}
