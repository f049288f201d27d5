/*
 * Processes frames on connections whose handshake is done and passes other connections to the next
 * handler. For a busy connection, each incoming buffer is appended to the current packet, and a
 * packet over the size limit halts the connection. Otherwise the packet's kind decides the action:
 * text calls RaiseIdle, close halts, ping is answered with a pong carrying the same payload, and
 * pong only resets the kind. DefaultPollingHandler is a singleton whose next handler performs the
 * handshake.
 */
using System;
using System.Collections.Generic;
using Messaging;
using Sessions;
using Framing2;
using WebSocketHandshake;

namespace Polling
{
    internal class PollingHandler : MessageHandler
    {
        /// <summary>
        /// Handle incoming frames of an established connection
        /// </summary>
        internal override void Handle(ClientConnection Detail)
        {
            if (Detail.IsBusy)
            {
                Detail.Context.Packet.AppendData(Detail.Buffer, true);
                // Length is checked after appending, so the buffer that crosses MaxMessageSize is
                // already in the packet when the connection is halted below.
                if (Detail.Context.Packet.Length <= Detail.MaxMessageSize)
                {
                    switch (Detail.Context.Packet.Kind)
                    {
                        case DataFrame.FrameKind.Text:
                            Detail.Context.RaiseIdle();
                            return;
                        case DataFrame.FrameKind.Close:
                            try
                            {
                                Detail.Halt();
                            }
                            catch
                            {
                                Detail.Halt();
                            }
                            return;
                        case DataFrame.FrameKind.Ping:
                            // The packet kind goes back to Text before its payload is read; each
                            // payload segment is copied into its own array and appended to the new
                            // pong frame.
                            Detail.Context.Packet.Kind = DataFrame.FrameKind.Text;
                            DataFrame pong = Detail.Context.Packet.CreateInstance();
                            pong.Kind = DataFrame.FrameKind.Pong;
                            List<ArraySegment<byte>> payload = Detail.Context.Packet.Unframe();
                            foreach (ArraySegment<byte> segment in payload)
                            {
                                byte[] part = new byte[segment.Count];
                                Array.Copy(segment.Array, segment.Offset, part, 0, segment.Count);
                                pong.AppendData(part, false);
                            }
                            Detail.Context.SendFrame(pong, false, false);
                            return;
                        // Nothing is sent for a pong.
                        case DataFrame.FrameKind.Pong:
                            Detail.Context.Packet.Kind = DataFrame.FrameKind.Text;
                            return;
                        default:
                            return;
                    }
                }
                Detail.Halt();
                return;
            }
            // Connections that are not busy go to NextHandler, which for DefaultPollingHandler is
            // the handshake handler.
            NextHandler.Handle(Detail);
        }
    }
}

namespace DefaultPolling
{
    internal sealed class DefaultPollingHandler : Polling.PollingHandler
    {
        private static DefaultPollingHandler _DefaultPollingHandler;

        private DefaultPollingHandler()
        {
            NextHandler = new HandshakeHandler();
        }

        /// <summary>
        /// Get the singleton instance
        /// </summary>
        internal static DefaultPollingHandler GetDefaultInstance()
        {
            if (_DefaultPollingHandler == null)
            {
                // Uses the base class SyncLock, so this singleton and MessageHandler's are created
                // under one lock.
                lock (MessageHandler.SyncLock)
                {
                    if (_DefaultPollingHandler == null)
                        _DefaultPollingHandler = new DefaultPollingHandler();
                }
            }
            return _DefaultPollingHandler;
        }
    }
}
