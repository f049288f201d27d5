/*
 * Holds the server's reply to an upgrade handshake and renders it as text. ToString adds an
 * optional Sec-WebSocket-Protocol line and the blank line that ends the headers. It then fills a
 * format string from StringTable with Origin, Location and those lines; Body and Headers are
 * carried but not written by ToString.
 */
namespace HandshakeReplies
{
    using bh;
    using bi;
    using System.Collections.Generic;
    using System.Runtime.CompilerServices;

    class HandshakeResponse2
    {
        internal string Location;
        internal string Origin;
        private byte[] body;
        private string protocol;
        private Dictionary<string, string> headers;
        private const string ResponseFormat = "HTTP/1.1 101 Web Socket Protocol Handshake\r\nUpgrade: WebSocket\r\nConnection: Upgrade\r\nSec-WebSocket-Origin: {0}\r\nSec-WebSocket-Location: {1}\r\n{2}                ";

        internal byte[] Body
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.body;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.body = value;
            }
        }

        internal string Protocol
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.protocol;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.protocol = value;
            }
        }

        /// <summary>
        /// Requested protocols from client.
        /// </summary>
        internal Dictionary<string, string> Headers
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.headers;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.headers = value;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override string ToString()
        {
            string str = string.Empty;
            // A null Protocol omits the line, while an empty one still writes the header with no
            // value.
            if (this.Protocol != null)
            {
                str = str + "Sec-WebSocket-Protocol: " + this.Protocol + "\r\n";
            }
            str = str + "\r\n";
            // Placeholders {0}, {1} and {2} receive Origin, Location and the extra lines, in that
            // order.
            return string.Format(StringTable.agj(15788), this.Origin, this.Location, str);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public HandshakeResponse2()
        {
            Bootstrap.aiq();
            this.Location = string.Empty;
            this.Origin = string.Empty;
        }
    }
}
