/*
 * Declares callback signatures for client lifecycle events, plus a resource type enum; the ref
 * parameters let a handler fill or replace the class dictionary or set the acceptance flag, and
 * the caller then sees the change.
 */
using System.Collections.Generic;

namespace IxriLin.Comet
{
    public delegate void ClientCreatedDelegate(string clientId);
    public delegate void ClientJoinDelegate(ConnectionDetails details, string jointId, ref Dictionary<string, object> classList);
    public delegate void FirstJointObjects(ConnectionDetails details, string jointId, ref Dictionary<string, object> classList);
    public delegate void DefineClassObjects(ConnectionDetails details, ref Dictionary<string, object> classList);
    /// <summary>
    /// All handlers in a multicast chain share the same accepted variable, so the last one to write
    /// it decides.
    /// </summary>
    public delegate void DecisionDelegate(ConnectionDetails details, ref bool accepted);
    public delegate void ClientDisconnectedDelegate(string clientId);
    public delegate void OnConnection(DesktopClient c);
    public delegate void OnError(DesktopClient c, string errorMessage);

    public enum ResourceType
    {
        Image, Video, Text
    }
    public delegate void OnFileUploadRequest(ref HttpFile file);
}
