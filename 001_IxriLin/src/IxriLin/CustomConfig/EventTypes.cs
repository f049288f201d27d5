/*
 * Names client connection events, numbered from zero in listed order.
 */
namespace IxriLin.CustomConfig
{
    public enum EventTypes
    {
        ClientConnected,
        ClientCreated,
        FirstJoint,
        ClientJoined
    }
}
