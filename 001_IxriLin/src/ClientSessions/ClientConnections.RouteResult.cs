namespace ClientSessions
{
    internal static partial class ClientConnections
    {
        /// <summary>
        /// How a listener was answered; Unknown before any answer.
        /// </summary>
        internal enum RouteResult
        {
            Unknown,
            None,
            Undefined,
            Answered
        }
    }
}
