/*
 * Validates a WebSocket upgrade request on a ClientConnection and, when it passes, writes the
 * handshake reply back over the connection. Validate is the hook that ProtocolHandler.Handle
 * calls. The path and host checks read the shared settings held by ProtocolHandler, and an empty
 * setting skips its check. The reply carries an accept key derived from the client's key, as the
 * WebSocket handshake requires.
 */
using System;

using System.Text;
using System.Web;
using System.Security.Cryptography;
using IxriLin.Comet;
using Handlers;
using Sessions;
using HandshakeRequest;
using HandshakeResponse;

namespace ConnectionHandlers
{
    class AuthorizingHandler : ProtocolHandler
    {
        /// <summary>
        /// Returns true only after the handshake reply has been sent. More than 8 pending frames
        /// and a valid handshake are required before any further check runs, and every failure
        /// returns false so the base class halts the connection.
        /// </summary>
        protected override bool Validate(ClientConnection result)
        {
            if (result.PendingFrames > 8)
            {
                WebSocketRequest ws = new WebSocketRequest(result.Request);
                if (ws.IsHandshakeValid())
                {
                    if (!string.IsNullOrEmpty(ProtocolHandler.GetRequiredHost()))
                    {
                        // With the default-channel setting, the path must start with '/websocket'
                        // or equal the default path; any other setting requires the path to be
                        // exactly '/' plus that setting.
                        if (ProtocolHandler.GetRequiredHost() == "<default-channel>")
                        {
                            if (!ws.Path.StartsWith("/websocket") && ws.Path != "<default-path>")
                            {
                                CometWorker.AddLog("WebSocket: Bad path. Url should be '/websocket' or '/'");
                                return false;
                            }
                        }
                        else
                            if (ws.Path != "/" + ProtocolHandler.GetRequiredHost())
                                return false;
                    }

                    if( !string.IsNullOrEmpty( ProtocolHandler.GetRequiredApp() ) )
                    {
                        // The Host header must equal the required app, followed by the delimiter
                        // constant and the server's port.
                        if (ws.Host != ProtocolHandler.GetRequiredApp() + "<host-delimiter>" + result.Server.Port.ToString())
                            return false;
                    }

                    WebSocketResponse hsMessage = ProcessWebSocketRequest( ws );
                    hsMessage.SetProtocol(ws.GetProtocol());
                    HandleWebSocketRequest( hsMessage, result );

                    return true;
                }

            }

            return false;
        }

        /// <summary>
        /// Fills the reply's accept key from the client's key, and its Accept and Extensions from
        /// the request's host, path and Origin.
        /// </summary>
        static WebSocketResponse ProcessWebSocketRequest( WebSocketRequest ws )
        {
            WebSocketResponse wbReturn;
            WebSocketResponse rq = new WebSocketResponse();
            rq.SetAccept(ComputeAcceptKey(ws.Key));
            rq.Accept = "<accept-prefix>" + ws.Host + ws.Path;
            rq.Extensions = ws.Origin;
            wbReturn = rq;
            return wbReturn;
        }

        /// <summary>
        /// Sends the reply as UTF-8 bytes through the connection's pipeline;
        /// RequestPipeline.SendBytes drops the data if its Packet is null.
        /// </summary>
        static void HandleWebSocketRequest( WebSocketResponse hsMessage, ClientConnection result )
        {
            string returnLine = hsMessage.ToString();
            byte[] outByteData = System.Text.Encoding.UTF8.GetBytes( returnLine );
            result.Context.SendBytes( outByteData, true, false );
        }

        /// <summary>
        /// Appends the fixed WebSocket GUID to the client key, hashes the result with SHA-1 and
        /// Base64-encodes the 20-byte digest; a null or empty key yields an empty string.
        /// </summary>
        internal static string ComputeAcceptKey( string key )
        {
            if ( !string.IsNullOrEmpty( key ) )
            {
                string clearText = key + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11";
                SHA1 sha = SHA1.Create();
                byte[] hash = sha.ComputeHash(Encoding.UTF8.GetBytes(clearText));
                return Convert.ToBase64String(hash);
            }
            else
            {
                return String.Empty;
            }
        }
    }
}
