/*
 * Serves long-polling HTTP requests asynchronously. Each BeginProcessRequest wraps the request in
 * a CometAsyncResult. It then either serves a client page and completes at once, or sets the
 * request kind and hands the worker to ClientConnections.HandleClientRequest, returning it to
 * ASP.NET as the pending async result. The session-aware handler also takes the topic from the
 * session id or from the internal key parameter; the second handler skips that step.
 * EndProcessRequest does nothing, and the synchronous ProcessRequest always throws.
 */
using System;
using System.Web;
using System.Web.SessionState;
using AsyncRequests;
using ClientSessions;

namespace IxriLin.Comet
{
    /// <summary>
    /// Async comet endpoint that reads the session; IxriLinHandlerNoSession below is the same
    /// without the session lookup.
    /// </summary>
    public class IxriLinHandler : IHttpHandler, IHttpAsyncHandler, IRequiresSessionState, IReadOnlySessionState
    {
        #region IHttpAsyncHandler Members
        /// <summary>
        /// BeginProcessRequest
        /// </summary>
        public IAsyncResult BeginProcessRequest(HttpContext context, AsyncCallback cb, Object extraData)
        {
            CometAsyncResult worker = new CometAsyncResult(context, cb, extraData)
            {
                Label = context.Request.Url.OriginalString,
                IsClosed = true
            };
            // get session id
            if (context.Session != null)       
            {
                // Any exception from reading SessionID is ignored, and Topic keeps its initial
                // value.
                try
                {
                    worker.Topic = context.Session.SessionID;
                }
                catch { }
            }
            // The internal key parameter, when present, overrides the session id as topic.
            if (context.Request.Params[IxriLinConstants.INTERNAL_KEY] != null)
            {
                worker.Topic = context.Request.Params[IxriLinConstants.INTERNAL_KEY];
                // A topic that starts with one marker constant and ends with another marks the
                // worker as binary.
                if (worker.Topic.StartsWith(IxriLinConstants.PYTHON_FIRST_CHAR) && worker.Topic.EndsWith(IxriLinConstants.INTERNAL_RECON_CHAR))
                {
                    worker.IsBinary = true;
                }
            }
            // A served page finishes synchronously: Complete is called before the worker is
            // returned, and no routing takes place.
            if (ClientConnections.TryServeClientPage(worker))
            {
                worker.Complete();
                return worker;
            }
            // handle connect request
            String action = worker.GetParam(IxriLinConstants.PARAM_REQUEST);
            // A missing action or the listen action takes its kind from the shared counter. The
            // counter is incremented, read, and reset to 0 when the read exceeds 99. For example,
            // at 99 the increment and read give 100, the counter drops to 0, the kind is "100",
            // and the next request reads 1.
            if (action == null || action == IxriLinConstants.ACTION_LISTEN_COMET)
            {
                System.Threading.Interlocked.Increment(ref ClientConnections.LastActivityTicks);
                Int64 CurrentReconnectDepth = System.Threading.Interlocked.Read(ref ClientConnections.LastActivityTicks);
                if (CurrentReconnectDepth > 99)
                {
                    System.Threading.Interlocked.Exchange(ref ClientConnections.LastActivityTicks, 0);
                }
                worker.Kind = CurrentReconnectDepth.ToString();                
            }
            else
            {
                worker.Kind = action;
            }            
            // HandleClientRequest receives the worker by ref, and the reference returned to
            // ASP.NET is the one held after that call.
            ClientConnections.HandleClientRequest(ref worker);
            return worker;
        }
        /// <summary>
        /// EndProcessRequest
        /// </summary>
        public void EndProcessRequest(IAsyncResult result) { }
        #endregion
        #region IHttpHandler Members
        /// <summary>
        /// IsReusable
        /// </summary>
        public bool IsReusable
        {
            // One instance may serve many concurrent requests; the handler keeps no per-request
            // state in fields.
            get { return true; }
        }
        /// <summary>
        /// ProcessRequest
        /// </summary>
        public void ProcessRequest(HttpContext context) 
        {
            // Only the async pipeline is supported.
            throw new InvalidOperationException(IxriLinConstants.INVALID_OPERATION);
        }
        #endregion
    }
    
    /// <summary>
    /// Implements a http handler asynchronously
    /// </summary>
    public class IxriLinHandlerNoSession : IHttpAsyncHandler, IHttpHandler
    {
        #region IHttpAsyncHandler Members
        /// <summary>
        /// BeginProcessRequest
        /// </summary>
        public IAsyncResult BeginProcessRequest(HttpContext context, AsyncCallback cb, Object extraData)
        {
            // Same flow as IxriLinHandler, but without session or internal key handling, so Topic
            // and IsBinary keep whatever CometAsyncResult gives them.
            CometAsyncResult worker = new CometAsyncResult(context, cb, extraData)
            {
                Label = context.Request.Url.OriginalString,
                IsClosed = true
            };
            if (ClientConnections.TryServeClientPage(worker))
            {
                worker.Complete();
                return worker;
            }
            // handle connect request
            String action = worker.GetParam(IxriLinConstants.PARAM_REQUEST);
            if (action == null || action == IxriLinConstants.ACTION_LISTEN_COMET)
            {
                // Uses the same counter as the session-aware handler, so kinds from both handlers
                // come from one sequence.
                System.Threading.Interlocked.Increment(ref ClientConnections.LastActivityTicks);
                Int64 CurrentReconnectDepth = System.Threading.Interlocked.Read(ref ClientConnections.LastActivityTicks);
                if (CurrentReconnectDepth > 99)
                {
                    System.Threading.Interlocked.Exchange(ref ClientConnections.LastActivityTicks, 0);
                }
                worker.Kind = CurrentReconnectDepth.ToString();
            }
            else
            {
                worker.Kind = action;
            }
            ClientConnections.HandleClientRequest(ref worker);
            return worker;
        }
        /// <summary>
        /// EndProcessRequest
        /// </summary>
        public void EndProcessRequest(IAsyncResult result) { }
        #endregion
        #region IHttpHandler Members
        /// <summary>
        /// IsReusable
        /// </summary>
        public bool IsReusable
        {
            get { return true; }
        }
        /// <summary>
        /// ProcessRequest
        /// </summary>
        public void ProcessRequest(HttpContext context)
        {
            throw new InvalidOperationException(IxriLinConstants.INVALID_OPERATION);
        }
        #endregion
    }
}
