using System.Net.Sockets;
using CommandRemoterLib;
using SMRemoteCom.Commands;

namespace SMRemoteCom
{
    /// <summary>
    /// Creates one RemoteCommandServerManager per accepted socket; all of them share the same
    /// executor and log manager.
    /// </summary>
    public class RemoteCommandServerFactory : IActionServerFactory
    {
        IRemoteCommandExecutor executor;

        LogQueueManager logManager = null;

        /// <summary>
        /// Creates a new instance with the specified parameters.
        /// </summary>
        /// <param name="executor"></param>
        public RemoteCommandServerFactory(IRemoteCommandExecutor executor)
            : this(executor, null)
        {
        }

        /// <summary>
        /// Creates a new instance with the specified parameters.
        /// </summary>
        /// <param name="executor"></param>
        /// <param name="logManager"></param>
        public RemoteCommandServerFactory(IRemoteCommandExecutor executor, LogQueueManager logManager)
        {
            this.logManager = logManager;
            this.executor = executor;
        }

        #region serverConnectionManager Factory Implementation
        /// <summary>
        /// Crete a serverConnectionManager instance
        /// </summary>
        /// <param name="socket"></param>
        /// <returns></returns>
        public IActionServer GetServer(Socket socket)
        {
            // The log manager may be null when the one-argument constructor was used.
            return new RemoteCommandServerManager(socket, this.executor, this.logManager);
        }
        #endregion
    }
}
