/*
 * Connects a ClientConnection to its event handlers and outgoing frames. Each event starts as an
 * empty delegate and is replaced, not combined, by its setter, so one handler runs per event. All
 * sends go through the connection's Decoder.SendAsync. Text and byte sends need Packet to be set,
 * since it supplies the frame type.
 */
using System.Net;
using Sessions;
using Framing2;
using Http;

namespace Messages
{
    internal class RequestPipeline
    {
        internal string Description = "";
        private readonly ClientConnection connection;
        internal EndPoint RemoteEndPoint;
        internal DataFrame Packet;
        /// <summary>
        /// The empty defaults let the Raise methods call the handlers without a null check, unless
        /// a setter stores null.
        /// </summary>
        protected ConnectionEvent OnOpen = delegate { };
        protected ConnectionEvent OnData = delegate { };
        protected ConnectionEvent OnClose = delegate { };
        protected ConnectionEvent OnError = delegate { };
        protected ConnectionEvent OnIdle = delegate { };
        internal ConnectionStatus Status = ConnectionStatus.None;
        internal string ProtocolName = "<protocol-name>";

        internal RequestPipeline(ClientConnection connection)
        {
            this.connection = connection;
        }

        internal HttpRequest2 GetTransport()
        {
            return connection.Request;
        }

        /// <summary>
        /// Maps to the connection's MaxMessageSize.
        /// </summary>
        internal ulong GetSequence()
        {
            return connection.MaxMessageSize;
        }

        internal void SetSequence(ulong value)
        {
            connection.MaxMessageSize = value;
        }

        internal void RaiseOpen()
        {
            OnOpen(this);
        }

        internal void RaiseData()
        {
            OnData(this);
        }

        /// <summary>
        /// IsRunning is cleared before the close handler runs, so the handler sees the connection
        /// as stopped.
        /// </summary>
        internal void RaiseClose()
        {
            connection.IsRunning = false;
            OnClose(this);
        }

        internal void RaiseError()
        {
            OnIdle(this);
        }

        internal void RaiseIdle()
        {
            OnError(this);
        }

        /// <summary>
        /// Each setter replaces the previous handler.
        /// </summary>
        internal void SetOpenHandler(ConnectionEvent handler)
        {
            OnOpen = handler;
        }

        internal void SetDataHandler(ConnectionEvent handler)
        {
            OnData = handler;
        }

        internal void SetCloseHandler(ConnectionEvent handler)
        {
            OnClose = handler;
        }

        internal void SetIdleHandler(ConnectionEvent handler)
        {
            OnIdle = handler;
        }

        internal void SetErrorHandler(ConnectionEvent handler)
        {
            OnError = handler;
        }

        /// <summary>
        /// immediate and isLast are passed to SendAsync unchanged.
        /// </summary>
        internal void SendFrame(DataFrame frame, bool immediate = false, bool isLast = false)
        {
            connection.Decoder.SendAsync(frame, connection, immediate, isLast);
        }

        internal void SendText(string text, bool immediate = false, bool isLast = false)
        {
            // Packet acts as a template: CreateInstance gives a fresh frame of its type. With no
            // Packet, the text is dropped without notice.
            if (Packet != null)
            {
                DataFrame frame = Packet.CreateInstance();
                frame.AppendText(text);
                connection.Decoder.SendAsync(frame, connection, immediate, isLast);
            }
        }

        internal void SendBytes(byte[] data, bool immediate = false, bool isLast = false)
        {
            if (Packet != null)
            {
                DataFrame frame = Packet.CreateInstance();
                frame.AppendData(data, false);
                connection.Decoder.SendAsync(frame, connection, immediate, isLast);
            }
        }

        /// <summary>
        /// Halts the underlying connection directly; RaiseClose is not called here.
        /// </summary>
        internal void Close()
        {
            connection.Halt();
        }
    }
}
