/*
 * Names kinds of work; members number from zero in listed order, so SendToAll is 0.
 */
using System.Web;
using IxriLin.Comet;
using IxriLin.Cube;
using IxriLin.CustomConfig;

namespace IxriLin.Cube {
    public enum Tasks {
        SendToAll
        ,SendMessage
        ,SendToGroup
        ,Tick
        ,Listener
        ,SendMessageOrigin
        ,SendToClient
    }
}
