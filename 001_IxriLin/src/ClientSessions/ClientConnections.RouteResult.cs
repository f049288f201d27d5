namespace ClientSessions
{
    internal static partial class ClientConnections
    {
        /// <summary>
        /// How a listener was answered: Answered, Undefined (keep waiting) or None (nothing to
        /// deliver); Unknown before any answer.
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
