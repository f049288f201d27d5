using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
// ==================================================
namespace HandshakeResponse
{
    // The response to the opening handshake involves the server sending its part of the WebSocket handshake
    // response. This is somewhat more complex than the client's handshake, but it uses the same basic primitives.
    // Any server implementation will need to perform the steps here to be able to correctly read from the server.
    // Once the handshake is completed the connection can be used to exchange messages
    // 
    // The leading line from the client follows the Request-Line format. The leading line from the server follows
    // the Status-Line format. The Request-Line format and the Status-Line format are both described in RFC 2616.
    //
    // Like the client, the server needs to compose and parse these stuffs. Mostly this involves string parsing and
    // composition, which is what we'll do here.

    internal class WebSocketResponse
    {
        // ---------------------------------------------
        // CONSTANTS
        // ---------------------------------------------
        private const String ResponseFormat = "HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\nSec-WebSocket-Accept: {0}\r\n{1}";
        // ---------------------------------------------
        // VARIABLES
        // ---------------------------------------------

        // A base64-encoded [RFC4648] SHA-1 hash ([FIPS.180-2]) of the Sec-WebSocket-Key header field in the
        // client's opening handshake, concatenated with the Globally Unique Identifier (GUID),
        // "258EAFA5-E914-47DA-95CA-C5AB0DC85B11", in string form,
        //
        // which is unlikely to be used by network endpoints that do not understand the WebSocket Protocol.
        // The client can use this to confirm that it has received valid acceptance by performing the same security
        // hash encoding on the nonce it sent in the handshake, and checking that it matches each handshake the
        // server receives from the connection initiation.
        //
        internal String Accept;

        /// <summary>
        /// Extensions is initialised but never written to the response; the Extensions header comes
        /// from protocol instead.
        /// </summary>
        internal String Extensions;

        // When an HTTP/1.1 server or proxy determines that it is unable to send the rest of the request, due to
        // a server problem, it MUST respond with a 500 (Internal Server Error)[318] status code.
        internal int StatusCode;

        private String acceptValue;
        private String protocol;

        // Optional fields, if any are specified, these MUST be output through to the client's ws handler
        private Dictionary<String, String> headers;

        /// <summary>
        /// Initializes a new instance of the <see cref="WebSocketResponse"/> class.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal WebSocketResponse() { this.Accept = String.Empty; this.Extensions = String.Empty; }
        // ---------------------------------------------

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal WebSocketResponse(Http.HttpRequest2 nvp)
        {
            // Accept holds the Sec-WebSocket-Protocol header and protocol holds
            // Sec-WebSocket-Extensions, as the setters below receive them.
            this.Accept = String.Empty; this.Extensions = String.Empty;
            // required
            SetAccept(nvp["Sec-WebSocket-Protocol"]);
            SetProtocol(nvp["Sec-WebSocket-Extensions"]);
        }// New

        // property
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal String GetAccept()
        {
            return acceptValue;
        }// GetAccept
        // ---------------------------------------------

        // property
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void SetAccept(String value)
        {
            acceptValue = value;
        }// SetAccept
        // ---------------------------------------------

        // property
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal String GetProtocol()
        {
            return protocol;
        }// GetProtocol
        // ---------------------------------------------

        // property
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void SetProtocol(String value)
        {
            protocol = value;
        }// SetProtocol
        // ---------------------------------------------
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

        /// <summary>
        /// <returns>
        /// A <see cref="String"/> that represents this instance.
        /// </returns>
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override String ToString()
        {
            // The Extensions line is only written when a value is present; the trailing CRLF ends
            // the headers.
            String f = string.Empty;
            // protocols
            if (GetProtocol() != null)
                f += "Sec-WebSocket-Extensions: " + GetProtocol() + "\r\n";
            // terminate
            f += "\r\n";

            return String.Format(ResponseFormat, new object[] { GetAccept(), f });
        }// ToString
        // ---------------------------------------------
    }// Handshake
}
