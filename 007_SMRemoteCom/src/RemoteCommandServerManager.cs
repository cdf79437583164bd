/*
 * Serves one accepted socket. Start loops: it receives a packet, splits it into commands with
 * PacketOperations, runs them in order and sends back one response packet in the same
 * length-prefixed layout. Any exception inside the loop closes the connection and makes Start
 * return. Stop closes the connection from outside. The executor and optional log manager from the
 * factory are handed to every command created.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using SMRemoteCom.Commands;
using CommandRemoterLib;

namespace SMRemoteCom
{
    public class RemoteCommandServerManager : IActionServer
    {
        private ConnectionEngine connection;
        private IPAddress remoteHostIP;
        private IRemoteCommandExecutor executor;
        private LogQueueManager logManager = null;

        /// <summary>
        /// Creates a new instance with the specified parameters.
        /// </summary>
        /// <param name="socket"></param>
        /// <param name="executor"></param>
        public RemoteCommandServerManager(Socket socket, IRemoteCommandExecutor executor)
            : this(socket, executor, null)
        {
        }

        /// <summary>
        /// Creates a new instance with the specified parameters.
        /// </summary>
        /// <param name="socket"></param>
        /// <param name="executor"></param>
        /// <param name="logManager"></param>
        public RemoteCommandServerManager(Socket socket, IRemoteCommandExecutor executor, LogQueueManager logManager)
        {
            this.connection = new ConnectionEngine(socket);
            // RemoteEndPoint is null on a socket that is not connected, and reading .Address would
            // then throw, so the constructor needs a connected socket.
            this.remoteHostIP = ((System.Net.IPEndPoint)(socket.RemoteEndPoint)).Address;
            this.executor = executor;
            this.logManager = logManager;
        }

        /// <summary>
        /// Execute the management large loop
        /// </summary>
        public void Start()
        {
            //set loop control flag
            bool continueLoop = true;
            //run the management loop
            while (continueLoop)
            {
                // A failure in receiving, parsing, running or sending closes the connection and
                // ends the loop. No response goes out for the packet that failed.
                try
                {
                    //receive a command packet
                    byte[] packet = connection.ReceivePacket();
                    // A null packet sends nothing, and the loop goes straight back to receiving.
                    if (packet != null)
                    {
                        // All commands are created before any of them runs. Responses keep the
                        // order of the commands in the request.
                        List<CommandHeader> headers = PacketOperations.GetCommandHeaders(packet);
                        List<RemoteCommand> commands = new List<RemoteCommand>();
                        for (int i = 0; i < headers.Count; i++)
                        {
                            //create the command instance
                            commands.Add(RemoteCommand.GetCommand(packet, headers[i].StartIndex, headers[i].Length, this.executor, this.logManager));
                        }

                        List<byte[]> responses = new List<byte[]>();
                        // Starts at 4 for the total-length field, and each response adds its size
                        // plus its own 4-byte prefix. Example: responses of 10 and 3 bytes give 4
                        // + (10+4) + (3+4) = 25.
                        Int32 responsesPacketLength = 4;
                        foreach (RemoteCommand command in commands)
                        {
                            //execute the command
                            byte[] response = command.ExecuteCommand();
                            responses.Add(response);
                            responsesPacketLength += response.Length + 4;
                        }

                        byte[] responsePacket = new byte[responsesPacketLength];
                        UInt32 responseIndex = 0;

                        // The total written here counts its own four bytes, the same field that
                        // GetCommandHeaders skips when reading a packet.
                        responsePacket[responseIndex++] = (byte)((responsesPacketLength >> 0) & 0xFF);
                        responsePacket[responseIndex++] = (byte)((responsesPacketLength >> 8) & 0xFF);
                        responsePacket[responseIndex++] = (byte)((responsesPacketLength >> 16) & 0xFF);
                        responsePacket[responseIndex++] = (byte)((responsesPacketLength >> 24) & 0xFF);

                        foreach (byte[] response in responses)
                        {
                            responsePacket[responseIndex++] = (byte)((response.Length >> 0) & 0xFF);
                            responsePacket[responseIndex++] = (byte)((response.Length >> 8) & 0xFF);
                            responsePacket[responseIndex++] = (byte)((response.Length >> 16) & 0xFF);
                            responsePacket[responseIndex++] = (byte)((response.Length >> 24) & 0xFF);

                            response.CopyTo(responsePacket, responseIndex);
                            responseIndex += (UInt32)response.Length;
                        }

                        //send back the response packet
                        connection.SendPacket(responsePacket);
                    }
                }
                catch
                {
                    //close the connection
                    if (this.connection != null)
                        this.connection.Close();
                    //reset  control flags
                    continueLoop = false;
                }
            }
        }

        /// <summary>
        /// Stop the management large loop
        /// </summary>
        public void Stop()
        {
            //close the connection and stop all activities
            if (this.connection != null)
                this.connection.Close();
        }
    }
}
