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
