/*
 * Holds the state of one client socket: the TCP client, a 4096-byte receive buffer, the parsed
 * request once it is set, and a RequestPipeline built in the constructor that refers back to this
 * object. Two single-slot semaphores let one sender and one receiver in at a time. Dispose stops
 * the connection and raises the pipeline's close event, while Halt only clears the running flag.
 */
using System;
using System.Net.Sockets;
using System.Threading;
using Comet;
using Framing2;
using Http;
using Messages;
using Messaging;

namespace Sessions {

    /// <summary>
    /// State of a single socket connection of a client
    /// </summary>
    internal class ClientConnection : IDisposable {

        internal readonly RequestPipeline Context;
        internal byte[]         Buffer;
        internal bool           IsRunning      = true;
        internal DateTime       LastActivity   = DateTime.MinValue;
        internal TcpClient      Client;
        internal MessageHandler Decoder        = MessageHandler.GetInstance();
        internal HttpRequest2   Request;
        internal bool           IsBusy;
        /// <summary>
        /// Limit in bytes, 5120000.
        /// </summary>
        internal ulong          MaxMessageSize = 5120000;
        internal Semaphore      SendLock       = new Semaphore(1, 1);
        internal int            PendingFrames;
        internal Semaphore      ReceiveLock    = new Semaphore(1, 1);
        internal CometServer2   Server;
        internal int            Sequence;

        internal ClientConnection(CometServer2 aServer, TcpClient aClient) {
            Server = aServer;
            Client = aClient;
            // The socket's receive buffer is set to the same 4096 bytes as Buffer.
            aClient.Client.ReceiveBufferSize = 4096;
            Buffer = new byte[4096];
            RequestPipeline l_oPipeline = new RequestPipeline(this);
            l_oPipeline.RemoteEndPoint = aClient.Client.RemoteEndPoint;
            Context = l_oPipeline;
        }

        public void Dispose() {
            IsRunning = false;
            // Raising close here runs whatever close handler the pipeline holds.
            Context.RaiseClose();
        }

        internal void Halt() {
            IsRunning = false;
        }

        internal void ReleaseSend() {
            // Only a complete packet is reset, so a partly received message survives; the pending
            // frame count is cleared either way.
            if (Context.Packet != null && Context.Packet.Kind == DataFrame.FrameKind.Complete)
                Context.Packet.Reset();
            PendingFrames = 0;
        }
    }
}
