/*
 * Keeps one request/reply connection to a remote command server and carries two kinds of traffic
 * over it: a fixed set of permanent commands that a 150 ms timer polls, and single commands that
 * callers queue and send on demand. Both paths frame commands with MakeCommandBuffer and exchange
 * them through SendCommands under one connection lock. DispatchReplay then gives each command its
 * slice of the reply by position. The pendingTimerEvents flag allows one outstanding poll, from
 * its send until tickerDispatcher_Event dispatches the reply. A failed exchange closes the
 * connection, stops the timer and raises Disconnection.
 */
namespace SMRemoteCom
{
    using CommandRemoterLib;
    using SMRemoteCom.Commands;
    using System;
    using System.Collections.Generic;
    using System.Net.Sockets;
    using System.Threading;
    using System.Timers;

    public class ClientConnectionManager
    {
        /// <summary>
        /// Held for the whole send-and-receive exchange, so a timer poll and a caller's command
        /// never interleave and each request gets its own reply.
        /// </summary>
        private object syncConnection = new object();
        private CommandRemoterLib.ConnectionEngine connection;
        private CrossThreadEvent<EventArgs> disconnectionDispatcher = new CrossThreadEvent<EventArgs>();
        private List<RequestCommand> singleCommands = new List<RequestCommand>();
        private List<RequestCommand> permanentCommands = new List<RequestCommand>();
        /// <summary>
        /// True when Connect installed the echo placeholder; poll replies then never raise
        /// ReplayPermanent.
        /// </summary>
        private bool permanentEmpty = true;
        private CrossThreadEvent<RequestCommandEventArgs> tickerDispatcher = new CrossThreadEvent<RequestCommandEventArgs>();
        private object syncLastSentTime = new object();
        /// <summary>
        /// Built once in Connect, so changing the permanent list afterwards does not change the
        /// bytes that are polled.
        /// </summary>
        private byte[] permanentCommandsBuffer;
        private System.Timers.Timer ticker;
        /// <summary>
        /// 0 when no poll is outstanding, 1 from the tick that claims a poll until
        /// tickerDispatcher_Event or a failure resets it.
        /// </summary>
        private int pendingTimerEvents;
        private DateTime lastSentTime;
        /// <summary>
        /// Set by ExecuteAll while a poll is outstanding, so that poll's reply is not dispatched on
        /// top of the replies ExecuteAll just applied.
        /// </summary>
        private bool skipDispatchPermanent;

        public event EventHandler Disconnection;
        protected void OnDisconnection(EventArgs e)
        {
            if (Disconnection != null)
            {
                Disconnection(this, e);
            }
        }

        public event EventHandler ReplayPermanent;
        protected void OnReplayPermanent(EventArgs e)
        {
            if (ReplayPermanent != null)
            {
                ReplayPermanent(this, e);
            }
        }

        public ClientConnectionManager()
        {
            // System.Timers.Timer repeats by default and raises Elapsed on pool threads, so ticks
            // can overlap; ticker_Elapsed guards against this with pendingTimerEvents. The timer
            // stays off until Connect succeeds.
            ticker = new System.Timers.Timer();
            ticker.Elapsed += new System.Timers.ElapsedEventHandler(ticker_Elapsed);
            ticker.Interval = 150;
            tickerDispatcher.Event += new CrossThreadEvent<RequestCommandEventArgs>.EventHandler(tickerDispatcher_Event);
            disconnectionDispatcher.Event += new CrossThreadEvent<EventArgs>.EventHandler(disconnectionDispatcher_Event);
        }

        public bool Connect(String ipAddress, int port, int timeout, List<RequestCommand> permanentCommands = null)
        {
            // Closes any earlier connection without raising Disconnection and drops queued single
            // commands, so a new session starts with nothing pending.
            Disconnect();
            singleCommands.Clear();

            lock (syncConnection)
            {
                try
                {
                    connection = CommandRemoterLib.ConnectionEngine.GetNewConnection(ipAddress, port, timeout);
                }
                catch
                {
                    return false;
                }
            }

            if (connection.Connected)
            {
                if (permanentCommands == null || permanentCommands.Count == 0)
                {
                    // Placeholder so every poll sends at least one command, in a list of its own so
                    // that neither a caller's earlier list nor earlier echoes are polled with it.
                    this.permanentCommands = new List<RequestCommand>() { new RequestCommandEcho() };
                    permanentEmpty = true;
                }
                else
                {
                    // The caller's list object is kept, and DispatchReplay writes each poll reply
                    // into its commands in place.
                    this.permanentCommands = permanentCommands;
                    permanentEmpty = false;
                }

                // Exchanged atomically because the timer thread reads this field, and set before
                // the timer is enabled.
                Interlocked.Exchange(ref permanentCommandsBuffer, MakeCommandBuffer(this.permanentCommands));
                ticker.Enabled = true;
                return true;
            }

            return false;
        }

        public void Disconnect()
        {
            ticker.Enabled = false;
            Disconnect(false);
        }

        /// <summary>
        /// Only the call that actually closes a live connection can raise the event, so concurrent
        /// failures on the timer thread and a caller thread report one Disconnection.
        /// </summary>
        private void Disconnect(bool sendEvent)
        {
            bool raiseEvent = false;
            lock (syncConnection)
            {
                if (connection != null)
                {
                    connection.Close();
                    connection = null;
                    raiseEvent = sendEvent;
                }
            }
            if (raiseEvent) disconnectionDispatcher.RaiseEvent(this, new EventArgs());
        }

        /// <summary>
        /// Queued commands are removed only by Clear or Connect, not by Execute or ExecuteAll.
        /// </summary>
        public void Add(List<RequestCommand> commands)
        {
            if (commands != null) singleCommands.AddRange(commands);
        }

        public void Add(RequestCommand command)
        {
            if (command != null) singleCommands.Add(command);
        }

        public void Clear()
        {
            singleCommands.Clear();
        }

        /// <summary>
        /// Sends only the queued single commands. An empty queue returns true with no I/O. A failed
        /// exchange, or a reply whose command count differs from the queue, returns false.
        /// </summary>
        public bool Execute()
        {
            bool ret = true;

            if (singleCommands.Count > 0)
            {
                byte[] sendBuffer = MakeCommandBuffer(singleCommands);
                byte[] replayPacket;
                try { replayPacket = SendCommands(new List<byte[]>() { sendBuffer }); }
                catch { return false; }

                ret = DispatchReplay(replayPacket, CommandsSentType.Single);
            }
            return ret;
        }

        /// <summary>
        /// Permanent commands go first in the frame, and DispatchReplay relies on that order to
        /// split the reply.
        /// </summary>
        public bool ExecuteAll()
        {
            List<byte[]> sendBuffers = new List<byte[]>();
            sendBuffers.Add(permanentCommandsBuffer);
            if (singleCommands.Count > 0)
            {
                sendBuffers.Add(MakeCommandBuffer(singleCommands));
            }

            byte[] replayPacket;
            try { replayPacket = SendCommands(sendBuffers); }
            catch { return false; }
            
            if (!DispatchReplay(replayPacket, CommandsSentType.All)) return false;

            // A poll claimed by the timer before or during this call has its reply skipped once.
            if(pendingTimerEvents == 1) skipDispatchPermanent = true;

            return true;
        }

        /// <summary>
        /// Only the tick that moves pendingTimerEvents from 0 to 1 polls, and it leaves the flag at
        /// 1 until the dispatched reply resets it. A tick that finds a poll still pending resends
        /// it only if more than 10 seconds have passed since the last send, and discards that
        /// reply.
        /// </summary>
        private void ticker_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            try
            {
                if (connection != null)
                {
                    
                    if (Interlocked.CompareExchange(ref pendingTimerEvents, 1, 0) == 0)
                    {
                        {
                            lock (syncLastSentTime)
                            {
                                lastSentTime = System.DateTime.Now;
                            }
                            byte[] replayPacket;
                            try { replayPacket = SendCommands(new List<byte[]>() { permanentCommandsBuffer }); }
                            catch { Interlocked.Exchange(ref pendingTimerEvents, 0); return; }

                            tickerDispatcher.RaiseEvent(this, new RequestCommandEventArgs(replayPacket));
                        }
                    }
                    else
                    {
                        bool refreshCommands = false;
                        lock (syncLastSentTime)
                        {
                            // Example: if a poll sent 10.2 s ago is still undispatched, this tick
                            // resends it and restamps lastSentTime, so the next resend comes no
                            // sooner than 10 s later.
                            if ((System.DateTime.Now - lastSentTime).TotalMilliseconds > 10000)
                            {
                                refreshCommands = true;
                                lastSentTime = System.DateTime.Now;
                            }
                        }

                        if (refreshCommands)
                        {
                            try { SendCommands(new List<byte[]>() { permanentCommandsBuffer }); }
                            catch { }
                        }
                    }
                }
            }
            catch
            {
                // Releasing the flag on any other exception keeps polling from stopping for good.
                Interlocked.Exchange(ref pendingTimerEvents, 0);
            }
        }

        /// <summary>
        /// Drops the reply once if ExecuteAll asked for it, and otherwise dispatches it. Only then
        /// does it release the flag, so the next tick may poll.
        /// </summary>
        private void tickerDispatcher_Event(object sender, RequestCommandEventArgs e)
        {
            if (!skipDispatchPermanent) DispatchReplay(e.ReplayPacket, CommandsSentType.Permanent);
            skipDispatchPermanent = false;
            Interlocked.Exchange(ref pendingTimerEvents, 0);
        }

        private class RequestCommandEventArgs : EventArgs
        {
            private byte[] _ReplayPacket;

            public RequestCommandEventArgs(byte[] replayPacket)
            {
                ReplayPacket = replayPacket;
            }

            public byte[] ReplayPacket
            {
                get
                {
                    return _ReplayPacket;
                }
                private set
                {
                    _ReplayPacket = value;
                }
            }
        }

        private void disconnectionDispatcher_Event(object sender, EventArgs e)
        {
            ticker.Enabled = false;
            OnDisconnection(new EventArgs());
        }

        private enum CommandsSentType
        { All, Single, Permanent }

        /// <summary>
        /// A frame is a 4-byte little-endian total length that counts the header itself, then each
        /// non-null buffer in order. Example: buffers of 10 and 6 bytes give length 20 and header
        /// bytes 0x14 0x00 0x00 0x00.
        /// </summary>
        private byte[] SendCommands(List<byte[]> cmdBuffers)
        {
            byte[] packet = null;
            // With no connection this throws without raising Disconnection.
            if (connection == null) throw new Exception();

            long lenght = 4;
            foreach (var item in cmdBuffers)
            {
                if (item != null) lenght += item.Length;
            }

            byte[] txData = new byte[lenght];
            long pos = 0;
            txData[pos++] = (byte)(lenght & 0x000000FF);
            txData[pos++] = (byte)((lenght >> 8) & 0x000000FF);
            txData[pos++] = (byte)((lenght >> 16) & 0x000000FF);
            txData[pos++] = (byte)((lenght >> 24) & 0x000000FF);

            foreach (var item in cmdBuffers)
            {
                if (item != null)
                {
                    item.CopyTo(txData, pos);
                    pos += item.Length;
                }
            }

            bool throwExc = false;
            lock (syncConnection)
            {
                try
                {
                    if (connection.Connected)
                    {
                        connection.SendPacket(txData);

                        packet = connection.ReceivePacket();
                        if (packet == null) throwExc = true;
                    }
                    else throwExc = true;
                }
                catch { throwExc = true; }
            }
            
            // A send error, a closed connection or a null reply closes the connection and raises
            // Disconnection before throwing.
            if (throwExc) 
            {
                Disconnect(true);
                throw new Exception();
            }
            return packet;
        }

        /// <summary>
        /// Hands the i-th reply header's slice to the i-th command sent. If the header count
        /// differs from the number of commands expected, no command gets a reply and false is
        /// returned. Example: for All with 7 permanent commands and 1 single command, 8 headers are
        /// needed, and header 7 goes to the single command.
        /// </summary>
        private bool DispatchReplay(byte[] packet, CommandsSentType commandsSent)
        {
            if (packet == null) return false;
            List<CommandHeader> replayCommands = PacketOperations.GetCommandHeaders(packet);

            bool ret = true;
            switch (commandsSent)
            {
                case CommandsSentType.Permanent:
                    if (replayCommands.Count == permanentCommands.Count)
                    {
                        for (int i = 0; i < permanentCommands.Count; i++)
                        {
                            permanentCommands[i].SetReplay(packet, replayCommands[i].StartIndex, replayCommands[i].Length);
                        }
                    }
                    else
                    {
                        ret = false;
                    }
                    break;

                case CommandsSentType.Single:
                    if (replayCommands.Count == singleCommands.Count)
                    {
                        for (int i = 0; i < singleCommands.Count; i++)
                        {
                            singleCommands[i].SetReplay(packet, replayCommands[i].StartIndex, replayCommands[i].Length);
                        }
                    }
                    else
                    {
                        ret = false;
                    }
                    break;

                case CommandsSentType.All:
                    if (replayCommands.Count == permanentCommands.Count + singleCommands.Count)
                    {
                        for (int i = 0; i < permanentCommands.Count; i++)
                        {
                            permanentCommands[i].SetReplay(packet, replayCommands[i].StartIndex, replayCommands[i].Length);
                        }
                        for (int i = 0; i < singleCommands.Count; i++)
                        {
                            singleCommands[i].SetReplay(packet, replayCommands[permanentCommands.Count + i].StartIndex, replayCommands[permanentCommands.Count + i].Length);
                        }
                    }
                    else
                    {
                        ret = false;
                    }
                    break;

                default:
                    ret = false;
                    break;
            }

            if (ret)
            {
                if (commandsSent == CommandsSentType.All || commandsSent == CommandsSentType.Permanent)
                {
                    if (!permanentEmpty) OnReplayPermanent(new EventArgs());
                }
            }

            return ret;
        }


        /// <summary>
        /// Each request packet is prefixed with its own 4-byte little-endian length, which excludes
        /// the prefix. Example: packets of 3 and 5 bytes give a 16-byte buffer. A null or empty
        /// list gives an empty array, which SendCommands frames as a bare 4-byte header.
        /// </summary>
        private byte[] MakeCommandBuffer(List<RequestCommand> commands)
        {
            byte[] ret;
            if ((commands != null) && (commands.Count > 0))
            {
                List<byte[]> requestPackets = new List<byte[]>();
                long requestPacketsLength = 0;
                foreach (var cmd in commands)
                {
                    byte[] packet = cmd.GetRequestPacket();
                    requestPackets.Add(packet);
                    requestPacketsLength += packet.Length + 4;
                }

                ret = new byte[requestPacketsLength];
                long pos = 0;
                foreach (var item in requestPackets)
                {
                    ret[pos++] = (byte)(item.Length & 0x000000FF);
                    ret[pos++] = (byte)((item.Length >> 8) & 0x000000FF);
                    ret[pos++] = (byte)((item.Length >> 16) & 0x000000FF);
                    ret[pos++] = (byte)((item.Length >> 24) & 0x000000FF);
                    item.CopyTo(ret, pos);
                    pos += item.Length;
                }
            }
            else
            {
                ret = new byte[0];
            }
            return ret;
        }
    }
}
