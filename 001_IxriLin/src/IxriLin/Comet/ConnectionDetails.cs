using System;
using System.Collections.Generic;
using System.Web;

namespace IxriLin.Comet
{
    /// <summary>
    /// What the server knows of a client's connect request, handed to the connection events.
    /// </summary>
    public class ConnectionDetails
    {
        public string clientId = string.Empty;
        public string sessionId = string.Empty;
        public Dictionary<string, string> RequestParams = new Dictionary<string, string>();
        public string requestPath;
        public Uri url;
        public Uri urlReferrer;
        public string userAgent;
        public string userHostAddress;
        public string userHostName;
        public string[] UserLanguages;
        public bool isSecureConnection;
        public bool isAuthenticated;
        public bool isVisualJSCall;
        public bool isDesktopClient;
        public bool reConnected;
        public HttpContext context;

        public Uri Url
        {
            get { return url; }
        }

        public bool IsDesktopClient
        {
            get { return isDesktopClient; }
        }
    }
}
