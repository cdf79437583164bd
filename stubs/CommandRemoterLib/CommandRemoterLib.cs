// Stand-in for CommandRemoterLib, the socket layer under part 007 (SMRemoteCom), which is not to be
// had here: framed packets over TCP, the server interfaces, a queued log and a cross-thread event,
// with only what SMRemoteCom calls.
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net.Sockets;
using System.Threading;

namespace CommandRemoterLib
{
    /// <summary>
    /// One TCP connection carrying frames: a 4-byte little-endian total length that counts itself,
    /// then the rest of the frame.
    /// </summary>
    public class ConnectionEngine
    {
        private readonly Socket socket;

        public ConnectionEngine(Socket socket)
        {
            this.socket = socket;
        }

        /// <summary>Connects within timeout milliseconds, or throws.</summary>
        public static ConnectionEngine GetNewConnection(string ip, int port, int timeout)
        {
            Socket socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            IAsyncResult pending = socket.BeginConnect(ip, port, null, null);
            if (!pending.AsyncWaitHandle.WaitOne(timeout))
            {
                socket.Close();
                throw new TimeoutException("No connection to " + ip + ":" + port);
            }
            socket.EndConnect(pending);
            return new ConnectionEngine(socket);
        }

        public bool Connected { get { return socket.Connected; } }

        public void SendPacket(byte[] packet)
        {
            socket.Send(packet);
        }

        /// <summary>Reads one whole frame, its length bytes included; throws once the peer has closed.</summary>
        public byte[] ReceivePacket()
        {
            byte[] head = new byte[4];
            ReadExactly(head, 0, 4);
            int length = head[0] | (head[1] << 8) | (head[2] << 16) | (head[3] << 24);
            if (length < 4) throw new IOException("Bad frame length " + length);
            byte[] packet = new byte[length];
            head.CopyTo(packet, 0);
            ReadExactly(packet, 4, length - 4);
            return packet;
        }

        private void ReadExactly(byte[] buffer, int offset, int count)
        {
            while (count > 0)
            {
                int read = socket.Receive(buffer, offset, count, SocketFlags.None);
                if (read == 0) throw new IOException("Connection closed by the peer");
                offset += read;
                count -= read;
            }
        }

        public void Close()
        {
            try { socket.Shutdown(SocketShutdown.Both); } catch (SocketException) { } catch (ObjectDisposedException) { }
            socket.Close();
        }
    }

    /// <summary>Serves one accepted connection until it closes.</summary>
    public interface IActionServer
    {
        void Start();
        void Stop();
    }

    public interface IActionServerFactory
    {
        IActionServer GetServer(Socket socket);
    }

    public class LogItem
    {
        public LogItem(DateTime time, string text)
        {
            Time = time;
            Text = text;
        }

        public DateTime Time { get; private set; }
        public string Text { get; private set; }
    }

    /// <summary>Queues log items and writes them out, a line each, on a thread of its own.</summary>
    public class LogQueueManager
    {
        private readonly BlockingCollection<LogItem> queue = new BlockingCollection<LogItem>();

        public LogQueueManager(TextWriter writer)
        {
            Thread thread = new Thread(() =>
            {
                foreach (LogItem item in queue.GetConsumingEnumerable())
                {
                    writer.WriteLine(item.Time.ToString("yyyy-MM-dd HH:mm:ss.fff") + " " + item.Text);
                    writer.Flush();
                }
            });
            thread.IsBackground = true;
            thread.Start();
        }

        public void AddItem(LogItem item)
        {
            queue.Add(item);
        }
    }

    /// <summary>
    /// An event raised on one dispatcher thread: RaiseEvent returns at once, and the handlers get
    /// the calls in the order they were raised.
    /// </summary>
    public class CrossThreadEvent<T>
    {
        public delegate void EventHandler(object sender, T e);

        public event EventHandler Event;

        private readonly BlockingCollection<Action> calls = new BlockingCollection<Action>();

        public CrossThreadEvent()
        {
            Thread thread = new Thread(() =>
            {
                foreach (Action call in calls.GetConsumingEnumerable()) call();
            });
            thread.IsBackground = true;
            thread.Start();
        }

        public void RaiseEvent(object sender, T e)
        {
            calls.Add(() =>
            {
                EventHandler handler = Event;
                if (handler != null) handler(sender, e);
            });
        }
    }
}
