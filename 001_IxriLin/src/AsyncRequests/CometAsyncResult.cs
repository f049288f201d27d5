/*
 * Tracks one pending long-poll request as an IAsyncResult, carrying either the HTTP context or a
 * relayed RequestPipeline, plus the client and channel identifiers, reply text and timing.
 * Completion is signalled only by Complete, which sets IsCompleted and runs the stored callback
 * once. Callers poll IsCompleted, because no wait handle is offered. Parameters are read through
 * GetParam, which falls back to a form-encoded body when the request carries jsonBody.
 */
using System;
using System.Threading;
using System.Web;
using System.Collections.Specialized;
using System.Text;
using System.Web.SessionState;
using IxriLin.Comet;
using BucketIndexing;
using ClientSessions;
using Messages;

namespace AsyncRequests
{
    internal class CometAsyncResult : IAsyncResult
    {
        /// <summary>
        /// Filled only when the request carries a jsonBody parameter; otherwise it stays null and
        /// GetParam uses the request parameters alone.
        /// </summary>
        internal NameValueCollection QueryParams;

        public HttpSessionState Session
        {
            get { return SessionState; }
        }

        /// <summary>
        /// Constructor for a live HTTP request; the other two constructors leave Context null, so
        /// GetParam can then answer only PathInfo.
        /// </summary>
        public CometAsyncResult(HttpContext context, AsyncCallback cb, object extraData)
        {
            callback = cb;
            state = extraData;
            Context = context;
            ClientId = string.Empty;
            SessionKey = string.Empty;
            Reply = string.Empty;
            channel = string.Empty;
            ChannelId = -1;
            // FileTime ticks (100 ns units since 1601), so instances can be ordered by creation.
            CreatedAt = DateTime.Now.ToFileTime();
            Mode = ClientConnections.RouteResult.Unknown;
            Buffer = new StringBuilder();
            Kind = "X-Forwarded-For";

            // When jsonBody is present, the whole input stream is read and parsed as key=value
            // pairs joined by '&'.
            if (context.Request.Params["jsonBody"] != null)
            {
                // The buffer is sized to the full stream length, so the body is read in a single
                // call.
                var buffer = new byte[context.Request.InputStream.Length];
                context.Request.InputStream.Read(buffer, 0, (int)context.Request.InputStream.Length);
                string str = CometSettings.serializationEncoding.GetString(buffer);
                var pairs = str.Split('&');
                QueryParams = new NameValueCollection(pairs.Length);
                foreach (var item in pairs)
                {
                    // Splits at the first '=' only, so 'x=a=b' yields key x with value 'a=b'; a
                    // piece with no '=', such as 'b' in 'a=1&b', is stored with an empty value.
                    var pair = item.Split(new[] { '=' }, 2);
                    if (pair.Length > 1)
                    {
                        QueryParams.Add(HttpUtility.UrlDecode(pair[0]), HttpUtility.UrlDecode(pair[1]));
                    }
                    else
                    {
                        QueryParams.Add(HttpUtility.UrlDecode(pair[0]), "");
                    }
                }
            }
        }

        /// <summary>
        /// Looks in the request's Params first and falls back to the parsed body; for example, key
        /// a missing from the URL but sent as 'a=1' in the body returns '1'.
        /// </summary>
        internal string GetParam(string key)
        {
            if (Context != null)
            {
                var val = Context.Request.Params[key];

                if (val == null && QueryParams != null)
                    return QueryParams[key];

                return val;
            }

            // Without a Context, PathInfo is answered from Identity and every other key yields
            // null.
            if (key == "PathInfo")
                return Identity;

            return null;
        }

        /// <summary>
        /// Context-free constructor: no callback or state is stored, so Complete only sets
        /// IsCompleted.
        /// </summary>
        public CometAsyncResult()
        {
            ClientId = string.Empty;
            SessionKey = string.Empty;
            Reply = string.Empty;
            channel = string.Empty;
            ChannelId = -1;
            CreatedAt = DateTime.Now.ToFileTime();
            Mode = ClientConnections.RouteResult.Unknown;
            Buffer = new StringBuilder();
            Kind = "RemoteEndPoint";
        }

        /// <summary>
        /// Constructor for requests relayed through a RequestPipeline; it sets IsRelayed and keeps
        /// the pipeline in CometRequest instead of an HttpContext.
        /// </summary>
        public CometAsyncResult( RequestPipeline asyncTransfer, AsyncCallback cb, object extraData )
        {
            IsRelayed = true;
            callback = cb;
            state = extraData;
            CometRequest = asyncTransfer;
            ClientId = string.Empty;
            SessionKey = string.Empty;
            Reply = string.Empty;
            channel = string.Empty;
            ChannelId = -1;
            CreatedAt = DateTime.Now.ToFileTime();
            Mode = ClientConnections.RouteResult.Unknown;
            Buffer = new StringBuilder();
            Kind = "RemoteEndPoint";
        }

        internal string ClientId;
        internal bool IsPosted;
        internal string SessionKey;
        internal string Reply;
        internal string Label;
        internal HttpContext Context;
        internal HttpSessionState SessionState;
        internal RequestPipeline CometRequest;
        internal bool IsRelayed;
        private AsyncCallback callback;
        private object state;
        private bool isCompleted;
        internal bool IsEnabled;
        private string channel;
        /// <summary>
        /// Left at DateTime.MinValue until SetKeepAlive(true) runs, so IsExpired returns true
        /// before that.
        /// </summary>
        internal DateTime Expiry;
        internal int Priority;
        /// <summary>
        /// Bucket index of the channel, set by SetChannel; it is -1 until a channel is assigned.
        /// </summary>
        internal int ChannelId;
        internal bool IsClosed;
        internal bool IsFlushed;
        internal long CreatedAt;
        internal ClientConnections.RouteResult Mode;
        internal string Topic;
        internal bool IsBinary;
        internal string Format;
        internal string Separator;
        internal StringBuilder Buffer;
        internal string Kind;
        internal string Identity;
        internal bool IsAlive;

        bool keepAlive;
        public bool GetKeepAlive()
        {
            return keepAlive;
        }
        /// <summary>
        /// Turning keep-alive on sets Expiry 2000 ms short of ListenerTimeout; for example, 30000
        /// gives an expiry 28 seconds from now. Turning it off leaves Expiry unchanged.
        /// </summary>
        public void SetKeepAlive(bool value)
        {
            keepAlive = value;
            if (keepAlive)
                Expiry = DateTime.Now.AddMilliseconds(CometSettings.ListenerTimeout - 2000);
        }
        public bool IsExpired()
        {
            if (Expiry < DateTime.Now)
                return true;

            return false;
        }
        public string GetChannel()
        {
            return channel;
        }
        /// <summary>
        /// Keeps ChannelId in step with the channel name by recomputing its bucket index on every
        /// set.
        /// </summary>
        public void SetChannel(string value)
        {
            channel = value;
            this.ChannelId = CacheBuckets.GetBucketIndex(channel);
        }

        public void SetReply(ref string str)
        {
            Reply = str;
        }

        #region IAsyncResult Members
        public object AsyncState { get { return state; } }

        /// <summary>
        /// Always throws, so waiters must poll IsCompleted or use WaitForCompletion.
        /// </summary>
        public System.Threading.WaitHandle AsyncWaitHandle
        {
            get { throw new InvalidOperationException("The serverResult does not support visiting through the WaitHandle. The IsCompleted should be checked instead."); }
        }

        /// <summary>
        /// Reported as false for every instance, since completion comes only through Complete.
        /// </summary>
        public bool CompletedSynchronously { get { return false; } }

        public bool IsCompleted { get { return isCompleted; } }

        /// <summary>
        /// Blocks the caller, checking every 25 ms, until Complete has run; it returns at once if
        /// the request is already complete.
        /// </summary>
        internal void WaitForCompletion() { while (!isCompleted) { Thread.Sleep(25); } }
        #endregion

        /// <summary>
        /// Later calls return without invoking the callback again. Any exception the callback
        /// throws is discarded, so IsCompleted stays true either way.
        /// </summary>
        internal void Complete()
        {
            if (isCompleted) return;
            isCompleted = true;
            try
            {
                if (callback != null) callback(this);
            }
            catch
            {

            }
        }
    }
}
