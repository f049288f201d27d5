namespace Handlers
{
    /// <summary>
    /// The next handler of a connection in the handler chain.
    /// </summary>
    internal interface IConnectionHandler
    {
        void Handle(Sessions.ClientConnection connection);
    }
}
