// STAND-IN for the vendor's alert source: pushes alerts to operators through IxriLin's CometWorker.
using System;
using System.Web;
using IxriLin;
using IxriLin.Comet;

namespace AlerterStub
{
    /// <summary>
    /// Push.ashx?operator=7&amp;arg=1|label|link|url calls NotificationUpdate (or the method named by
    /// call=) on that operator's client; to=all sends to every client, to=operators to the group of
    /// registered operators; clients=1 lists the connected client ids.
    /// </summary>
    public class Push : IHttpHandler
    {
        public bool IsReusable
        {
            get { return true; }
        }

        public void ProcessRequest(HttpContext context)
        {
            HttpRequest request = context.Request;
            context.Response.ContentType = "text/plain";
            if (request["clients"] != null)
            {
                context.Response.Write(string.Join("\n", CometWorker.GetClientIds()));
                return;
            }
            string call = request["call"] ?? "NotificationUpdate";
            string message = request["arg"] == null ? EXTML.Method(call, new object[0]) : EXTML.Method(call, request["arg"]);
            string to = request["to"];
            if (to == "all")
                CometWorker.SendToAll(message);
            else if (to == "operators")
                CometWorker.Groups.Send(AlerterServer.Group, message);
            else
            {
                AlerterServer.Options options;
                lock (AlerterServer.Operators)
                    AlerterServer.Operators.TryGetValue(Convert.ToInt32(request["operator"]), out options);
                if (options == null)
                {
                    context.Response.StatusCode = 404;
                    return;
                }
                CometWorker.SendToClient(options.ClientId, message);
            }
            context.Response.Write("sent");
        }
    }
}
