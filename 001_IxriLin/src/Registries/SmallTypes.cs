using System;

namespace ClientSessions
{
    internal static partial class ClientConnections
    {
        /// <summary>
        /// How a listener was answered: hL answered, hN keep waiting (as Undefined), hO nothing
        /// to deliver (as None); Unknown before any answer.
        /// </summary>
        internal enum RouteResult
        {
            Unknown,
            None,
            Undefined,
            hL,
            hN = Undefined,
            hO = None
        }
    }
}

namespace t
{
    internal delegate void ConnectionEvent(Messages.RequestPipeline pipeline);
}

namespace ax
{
    internal enum ConnectionStatus
    {
        Unknown,
        None = Unknown,
        Legacy,
        Polling = Legacy,
        Modern,
        WebSocket = Modern
    }
}

namespace aa
{
    internal delegate void ChangeCallback();
}

namespace af
{
    /// <summary>
    /// The next handler of a connection in the handler chain.
    /// </summary>
    internal interface ResponseWriter
    {
        void Handle(Sessions.ClientConnection connection);
    }
}

namespace IxriLin.Collections
{
}

namespace Client
{
    internal partial class SocketClient
    {
        internal enum ConnectionState
        {
            Disconnected,
            Connecting,
            Connected
        }
    }
}

namespace WebSocketFraming
{
    partial class FrameCodec
    {
        /// <summary>
        /// RFC 6455 frame opcodes.
        /// </summary>
        internal enum FrameOpcode : byte
        {
            Continuation = 0x0,
            Text = 0x1,
            Binary = 0x2,
            Close = 0x8,
            Ping = 0x9,
            Pong = 0xA
        }
    }
}
