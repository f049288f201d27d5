/*
 * Holds the fields of a client's opening WebSocket handshake and renders them as the HTTP upgrade
 * request text. The fields are either set directly after the parameterless constructor or copied
 * from a parsed Http.HttpRequest2 by the second constructor. IsHandshakeValid checks the copied
 * values, and ToString fills them into HandshakeFormat, adding a Cookie header when cookies are
 * present. The getter and setter pairs only read and write the private fields; they do no
 * checking.
 */
using System;
using System.IO;
using System.Web;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
// ==================================================
namespace HandshakeRequest
{
    // internal
    internal class WebSocketRequest
    {
        // ---------------------------------------------
        // CONSTANTS
        // ---------------------------------------------
        private const String HandshakeFormat = "GET {0} HTTP/1.1\r\nHost: {2}\r\nOrigin: {1}\r\nUpgrade: websocket\r\nConnection: Upgrade\r\nSec-WebSocket-Key: {4}\r\nSec-WebSocket-Protocol: {3}\r\nSec-WebSocket-Version: 8\r\n{5}";
        // ---------------------------------------------
        // variables
        // ---------------------------------------------
        internal String Host;
        internal String Key;
        internal String Origin;
        internal String Path;

        /// <summary>
        /// These stay null after the parameterless constructor until their setters run; the second
        /// constructor fills cookies, protocol and version, and headers is set only through
        /// SetHeaders.
        /// </summary>
        private HttpCookieCollection cookies;
        private String protocol;
        private String version;

        private Dictionary<String, String> headers;
        // ---------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal WebSocketRequest() { this.Host = String.Empty; this.Key = String.Empty; this.Origin = String.Empty; this.Path = String.Empty; }
        // ---------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal WebSocketRequest(Http.HttpRequest2 nvp)
        {
            // Empty defaults are set first and then replaced below by the values read from the
            // request.
            this.Host = String.Empty; this.Key = String.Empty; this.Origin = String.Empty; this.Path = String.Empty;
            // required
            this.Path = nvp.RequestPath;
            // The client nonce is kept as sent; this class does not check its format.
            Key = nvp["Sec-WebSocket-Key"];
            SetProtocol(nvp["Sec-WebSocket-Protocol"]);
            // Origin takes the Host header and falls back to the Origin header when Host is null
            // or empty.
            Origin = nvp["Host"];
            if (String.IsNullOrEmpty(Origin)) Origin = nvp["Origin"];
            // Host takes the Origin header value.
            Host = nvp["Origin"];
            // The version stays text here and is parsed only in IsHandshakeValid.
            SetVersion(nvp["Sec-WebSocket-Version"]);
            // cookies
            SetCookies(nvp.Cookies);
        }// New
        // ---------------------------------------------
        // property
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal HttpCookieCollection GetCookies()
        {
            return cookies;
        }// Cookies
        // ---------------------------------------------
        // property
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void SetCookies(HttpCookieCollection value)
        {
            cookies = value;
        }// Cookies
        // ---------------------------------------------
        // property
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal String GetProtocol()
        {
            return protocol;
        }// SecWebSocketProtocols
        // ---------------------------------------------
        // property
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void SetProtocol(String value)
        {
            protocol = value;
        }// SecWebSocketProtocols
        // ---------------------------------------------
        // property
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal String GetVersion()
        {
            return version;
        }// SecWebSocketVersion
        // ---------------------------------------------
        // property
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void SetVersion(String value)
        {
            version = value;
        }// SecWebSocketVersion
        // ---------------------------------------------
        // property
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal Dictionary<String, String> GetHeaders()
        {
            return headers;
        }// Headers
        // ---------------------------------------------
        // property
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void SetHeaders(Dictionary<String, String> value)
        {
            headers = value;
        }// Headers
        // ---------------------------------------------
        // chrome support detection
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal Boolean IsHandshakeValid()
        {
            int versionNumber;
            // Host and Key are only checked for null, so empty strings pass; the version must
            // parse as an integer of at least 8, for example "13" passes, while "7", "abc" or null
            // fail. After the parameterless constructor the version is null, so the check fails
            // until SetVersion is called.
            return Host != null && Key != null && Int32.TryParse(GetVersion(), out versionNumber) && versionNumber >= 8;
        }// Supports
        // ---------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override String ToString()
        {
            // f holds the extra header lines: each cookie becomes name=value, joined by "; ", so
            // cookies a=1 and b=2 give "Cookie: a=1; b=2\r\n". A final blank "\r\n" then ends the
            // request head. The headers dictionary is not written.
            String f = string.Empty;
            // cookies
            if (GetCookies() != null)
                f += "Cookie: " + String.Join("; ", Array.ConvertAll(cookies.AllKeys, name => name + "=" + cookies[name].Value)) + "\r\n";
            // terminate
            f += "\r\n";

            // 
            return String.Format(HandshakeFormat, new object[] { Path, Origin, Host, GetProtocol(), Key, f });
        }// ToString
        // ---------------------------------------------
    }// Handshake
}
