namespace Http
{
    internal enum ConnectionStatus
    {
        None,
        Legacy,
        Modern
    }
}
