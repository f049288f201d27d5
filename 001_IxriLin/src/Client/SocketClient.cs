using System;
using System.Text;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Threading;

namespace Client
{
    internal partial class SocketClient
    {
        internal bool IsConnected()
        {
            return this.tcpClient != null && this.tcpClient.Connected;
        }

        internal SocketClient(string host, int port, string authToken)
        {
            // Every event handler starts as an empty delegate, so raising one before a caller
            // assigns it never throws on null.
            bi.Bootstrap.aiq();
            this.ConnectTimeout = new TimeSpan(0, 0, 0, 10);
            this.State = SocketClient.ConnectionState.Disconnected;
            this.OnStartup = delegate { };
            this.OnAck = delegate { };
            this.OnRefresh = delegate { };
            this.OnShutdown = delegate { };
            this.OnFault = delegate { };
            this.StatusText = "";
            this.host = host;
            this.port = port;
            this.AuthToken = authToken;
        }

        /// <summary>
        /// Blocks the caller for at most ConnectTimeout, polling every 100 ms; with the default 10
        /// seconds that is up to 100 sleeps. Does nothing if a TcpClient already exists, so call
        /// Disconnect first to reconnect.
        /// </summary>
        internal void Connect()
        {
            if (this.tcpClient == null)
            {
                try
                {
                    this.State = SocketClient.ConnectionState.Connecting;
                    this.tcpClient = new TcpClient();
                    this.connecting = true;
                    this.tcpClient.BeginConnect(this.host, this.port, new AsyncCallback(this.OnConnectCompleted), null);
                    TimeSpan t;
                    // The loop ends early once connecting is cleared, which happens in
                    // CompleteHandshake on success or in Disconnect on failure. If the timeout
                    // passes first, the attempt keeps running in the background and no error is
                    // raised.
                    for (t = default(TimeSpan); this.connecting && t < this.ConnectTimeout; t = t.Add(new TimeSpan(0, 0, 0, 0, 100)))
                    {
                        Thread.Sleep(new TimeSpan(0, 0, 0, 0, 100).Milliseconds);
                    }
                }
                catch (Exception)
                {
                    this.Disconnect();
                }
            }
        }

        /// <summary>
        /// Runs on the connect callback thread. It stays in the receive loop for the whole life of
        /// the connection, so the thread is held until the socket drops.
        /// </summary>
        protected void OnConnectCompleted(IAsyncResult result)
        {
            try
            {
                this.tcpClient.EndConnect(result);
            }
            catch (Exception)
            {
                this.Disconnect();
            }
            // Disconnect in the catch above sets tcpClient to null, so a failed connect skips the
            // session setup.
            if (this.tcpClient != null)
            {
                this.connection = new Sessions.ClientConnection(null, this.tcpClient);
                using (this.connection)
                {
                    this.connection.Context.Packet = new WebSocketFraming.FrameCodec();
                    this.connection.Context.SetOpenHandler(this.OnStartup);
                    this.connection.Context.SetDataHandler(this.OnAck);
                    // Handlers are passed in a crossed order. OnRefresh becomes the close handler,
                    // OnFault the idle handler and OnShutdown the error handler, and
                    // ProcessReceived raises idle for each complete frame, so OnFault receives
                    // incoming messages.
                    this.connection.Context.SetCloseHandler(this.OnRefresh);
                    this.connection.Context.SetIdleHandler(this.OnFault);
                    this.connection.Context.SetErrorHandler(this.OnShutdown);
                    this.connection.Context.RaiseOpen();
                    while (this.connection.Client.Connected)
                    {
                        // SendLock lets only one BeginReceive run at a time. OnReceive releases it
                        // when its read is handled, and that lets this loop start the next read.
                        this.connection.SendLock.WaitOne();
                        try
                        {
                            if (this.connection.Client.Client != null)
                            {
                                this.connection.Client.Client.BeginReceive(this.connection.Buffer, 0, this.connection.Buffer.Length, SocketFlags.None, new AsyncCallback(this.OnReceive), this.connection);
                            }
                            else
                            {
                                break;
                            }
                        }
                        catch (Exception)
                        {
                            break;
                        }
                        // Until the accept key is checked, the handshake request is sent again on
                        // every pass of the loop, with a fresh random key each time.
                        if (!this.IsAuthenticated)
                        {
                            this.SendHandshake();
                        }
                    }
                }
                // Only a connection that reached Connected is torn down here. If the handshake
                // never completed, tcpClient is left in place, and a later Connect does nothing
                // until Disconnect is called.
                if (this.State == SocketClient.ConnectionState.Connected)
                {
                    this.Disconnect();
                }
            }
        }

        private void SendHandshake()
        {
            HandshakeRequest.WebSocketRequest request = new HandshakeRequest.WebSocketRequest();
            request.SetVersion(bh.StringTable.agj(0));
            request.Origin = this.host;
            request.Host = this.host;
            request.Key = SocketClient.CreateKey();
            // The auth token is sent as the request path of the handshake.
            request.Path = this.AuthToken;
            this.handshakeRequest = request;
            this.tcpClient.Client.Send(Encoding.UTF8.GetBytes(this.handshakeRequest.ToString()));
        }

        /// <summary>
        /// The server's accept value must match the value derived from the key this client sent
        /// last. If it does not match, the method returns silently and the client stays
        /// unauthenticated.
        /// </summary>
        private void CompleteHandshake(Sessions.ClientConnection connection)
        {
            string text = connection.Context.Packet.ToString();
            Http.HttpRequest2 httpRequest = new Http.HttpRequest2(text);
            HandshakeResponse.WebSocketResponse response = new HandshakeResponse.WebSocketResponse(httpRequest);
            if (ConnectionHandlers.AuthorizingHandler.ComputeAcceptKey(this.handshakeRequest.Key) != response.GetAccept())
            {
                return;
            }
            this.State = SocketClient.ConnectionState.Connected;
            this.IsAuthenticated = true;
            this.connecting = false;
            connection.Context.RaiseData();
        }

        private void ProcessReceived(Sessions.ClientConnection connection)
        {
            if (this.IsAuthenticated)
            {
                // After the handshake the whole buffer is passed to the frame decoder, not just
                // the PendingFrames bytes that were read.
                connection.Context.Packet.AppendData(connection.Buffer, true);
                if (connection.Context.Packet.Kind == Framing2.DataFrame.FrameKind.Complete)
                {
                    connection.Context.RaiseIdle();
                    connection.Context.Packet.Reset();
                    return;
                }
            }
            else
            {
                // Before the handshake only the bytes actually received are copied, so text left
                // in the buffer from an earlier read is not parsed into the HTTP response.
                byte[] array = new byte[connection.PendingFrames];
                Array.Copy(connection.Buffer, 0, array, 0, connection.PendingFrames);
                connection.Context.Packet.AppendData(array, false);
                this.CompleteHandshake(connection);
                connection.Context.Packet.Reset();
            }
        }

        private void OnReceive(IAsyncResult result)
        {
            Sessions.ClientConnection connection = (Sessions.ClientConnection)result.AsyncState;
            // Called twice per read, once here and again below; the second Release can throw when
            // the count is already at its limit, which the empty catch absorbs.
            connection.ReleaseSend();
            try
            {
                connection.PendingFrames = connection.Client.Client.EndReceive(result);
            }
            catch (Exception)
            {
                connection.PendingFrames = 0;
            }
            // Zero bytes means the peer closed or EndReceive failed, and either case halts the
            // connection.
            if (connection.PendingFrames > 0)
            {
                try
                {
                    this.ProcessReceived(connection);
                }
                catch
                {
                }
            }
            else
            {
                connection.Halt();
            }
            try
            {
                connection.SendLock.Release();
            }
            catch
            {
            }
        }

        /// <summary>
        /// The key is 16 random bytes from a cryptographic generator, encoded as Base64 into 24
        /// characters.
        /// </summary>
        private static string CreateKey()
        {
            byte[] array = new byte[16];
            using (RandomNumberGenerator random = RandomNumberGenerator.Create())
            {
                random.GetBytes(array);
            }
            return Convert.ToBase64String(array);
        }

        internal void Disconnect()
        {
            this.WasClosed = true;
            this.connecting = false;
            if (this.tcpClient != null)
            {
                this.tcpClient.Close();
                this.tcpClient = null;
                this.State = SocketClient.ConnectionState.Disconnected;
            }
        }

        internal void SendText(string text)
        {
            this.connection.Context.SendText(text, false, false);
        }

        internal TimeSpan ConnectTimeout;

        internal bool IsAuthenticated;

        internal SocketClient.ConnectionState State;

        internal Messages.ConnectionEvent OnStartup;

        internal Messages.ConnectionEvent OnAck;

        internal Messages.ConnectionEvent OnRefresh;

        internal Messages.ConnectionEvent OnShutdown;

        internal Messages.ConnectionEvent OnFault;

        private TcpClient tcpClient;

        private bool connecting;

        private Sessions.ClientConnection connection;

        private HandshakeRequest.WebSocketRequest handshakeRequest;

        internal string AuthToken;

        private readonly int port;

        private readonly string host;

        internal string StatusText;

        internal bool WasClosed;
    }
}
