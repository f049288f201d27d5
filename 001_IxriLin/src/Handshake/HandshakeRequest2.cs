/*
 * Holds the fields of a client's upgrade handshake and can render them back as request text. The
 * second constructor fills them from an HttpRequest2's path, headers and cookies, plus the
 * challenge bytes passed in. ToString builds the extra header lines and places them, with the
 * path, origin, host and both keys, into a format string from StringTable.
 */
namespace Handshake
{
    using bh;
    using bi;
    using Http;
    using System;
    using System.Collections.Generic;
    using System.Runtime.CompilerServices;
    using System.Web;

    class HandshakeRequest2
    {
        internal string Host;
        internal string Key1;
        internal string Key2;
        internal string Origin;
        internal string Path;
        private ArraySegment<Byte> challengeBytes;
        private HttpCookieCollection cookies;
        private string queryString;
        private Dictionary<string, string> parameters;
        private const string RequestFormat = "GET {0} HTTP/1.1\r\nUpgrade: WebSocket\r\nConnection: Upgrade\r\nOrigin: {1}\r\nHost: {2}\r\nSec-Websocket-Key1: {3}\r\nSec-Websocket-Key2: {4}\r\n{5}";

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal HandshakeRequest2()
        {
            Bootstrap.aiq();
            this.Host = string.Empty;
            this.Key1 = string.Empty;
            this.Key2 = string.Empty;
            this.Origin = string.Empty;
            this.Path = string.Empty;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal HandshakeRequest2(ArraySegment<Byte> challengeBytes, HttpRequest2 request)
        {
            Bootstrap.aiq();
            this.Host = string.Empty;
            this.Key1 = string.Empty;
            this.Key2 = string.Empty;
            this.Origin = string.Empty;
            this.Path = string.Empty;
            this.ChallengeBytes = challengeBytes;
            this.Path = request.RequestPath;
            // Header names come from StringTable; whatever the indexer returns, including null, is
            // stored as it is.
            this.Key1 = request[StringTable.agj(15192)];
            this.Key2 = request[StringTable.agj(15232)];
            // The value read here is kept in QueryString and is later written out as the
            // Sec-WebSocket-Protocol header.
            this.QueryString = request[StringTable.agj(15272)];
            this.Origin = request[StringTable.agj(15320)];
            this.Host = request[StringTable.agj(15336)];
            this.Cookies = request.Cookies;
        }

        internal ArraySegment<Byte> ChallengeBytes
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.challengeBytes;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.challengeBytes = value;
            }
        }

        internal HttpCookieCollection Cookies
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.cookies;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.cookies = value;
            }
        }

        internal string QueryString
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.queryString;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.queryString = value;
            }
        }

        /// <summary>
        /// Requested protocols from client.
        /// </summary>
        internal Dictionary<string, string> Parameters
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.parameters;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.parameters = value;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool IsComplete()
        {
            // Checks only for null, so empty values count as present. The fields default to empty
            // strings, so only a null from a header read in the second constructor makes this
            // false.
            return (((((this.Host != null) && (this.Key1 != null)) && (this.Key2 != null)) && (this.Origin != null)) && (this.Path != null));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override string ToString()
        {
            string str = string.Empty;
            if (this.Cookies != null)
            {
                // Each cookie becomes name=value, and all of them are joined with '; ' on one
                // Cookie line.
                str = str + "Cookie: " + string.Join("; ", Array.ConvertAll(this.Cookies.AllKeys, name => name + "=" + this.Cookies[name].Value)) + "\r\n";
            }
            if (this.QueryString != null)
            {
                str = str + "Sec-WebSocket-Protocol: " + this.QueryString + "\r\n";
            }
            // The trailing blank line ends the header block and follows whatever optional lines
            // came before it.
            str = str + "\r\n";
            // The arguments fill placeholders {0} to {5} in this order: path, origin, host, key 1,
            // key 2, extra header lines.
            return string.Format(StringTable.agj(15444), new object[] { this.Path, this.Origin, this.Host, this.Key1, this.Key2, str });
        }
    }
}
