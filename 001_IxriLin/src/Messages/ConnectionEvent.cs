namespace Messages
{
    internal delegate void ConnectionEvent(RequestPipeline pipeline);
}
