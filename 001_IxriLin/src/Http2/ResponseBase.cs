/*
 * Abstract base for responses that holds a 501 status-line constant and makes a bootstrap call on
 * every construction.
 */
using System.CodeDom;

namespace Http2
{
    internal abstract class ResponseBase
    {
        internal const string NotImplementedStatusLine = "HTTP/1.1 501 not implemented";
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected ResponseBase()
        {
            // Runs before the body of any derived constructor.
            bi.Bootstrap.aiq();
        }
    }
}
