/*
 * Handles the first message on a raw socket connection and sends data frames back. Handle halts a
 * busy connection and otherwise parses the buffered bytes. A policy-file request gets the policy
 * file and is closed. An HTTP request selects a decoder and frame type by its version and is
 * passed to that decoder, and anything else gets an error text. SendAsync waits on the
 * connection's ReceiveLock before BeginSend, and OnSendComplete releases it once the send ends;
 * OnSendFailed also halts the connection afterwards.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Net.Sockets;
using IxriLin.Comet;
using Sessions;
using Http;
using Framing2;
using FramingVariants;
using WebSocketFraming;
using Singletons;
using DefaultPolling;

namespace Messaging
{
    internal class MessageHandler
    {
        private static MessageHandler _MessageHandler;
        /// <summary>
        /// Also used by DefaultPollingHandler for creating its own singleton.
        /// </summary>
        internal static Object SyncLock = new Object();
        /// <summary>
        /// Left unset here; subclasses assign the handler that receives the connections they do not
        /// process themselves.
        /// </summary>
        internal Handlers.IConnectionHandler NextHandler;

        /// <summary>
        /// Get the singleton instance
        /// </summary>
        internal static MessageHandler GetInstance()
        {
            // The null check is repeated inside the lock, so only one instance is built.
            if (_MessageHandler == null)
            {
                lock(SyncLock)
                {
                    if (_MessageHandler == null)
                        _MessageHandler = new MessageHandler();
                }
            }
            return _MessageHandler;
        }

        /// <summary>
        /// Protected so that only GetInstance and subclasses create instances.
        /// </summary>
        protected MessageHandler()
        {
        }

        /// <summary>
        /// Handle: stop a busy connection, otherwise parse the first message
        /// </summary>
        internal virtual void Handle(ClientConnection Detail)
        {
            if (Detail.IsBusy)
            {
                Detail.Halt();
            }
            else
            {
                ParseRequest(Detail);
            }
        }

        /// <summary>
        /// process the first message on a socket
        /// </summary>
        internal void ParseRequest(ClientConnection Detail)
        {
            // Only the first PendingFrames bytes of Buffer form the message.
            String InitialMessage = Encoding.UTF8.GetString(Detail.Buffer, 0, Detail.PendingFrames);
            // The comparison is exact, including the trailing NUL, so any extra byte sends the
            // message to HTTP parsing instead.
            if (InitialMessage == MessageAggregator.Client_POLICY_FILE)
            {
                Detail.Server.Gateway.SendPolicyFile(Detail.Client);
                Detail.Halt();
                return;
            }
            Detail.Request = new HttpRequest2(InitialMessage);
            // Legacy uses the default polling handler with delimited frames, and Modern uses the
            // singleton service with FrameCodec frames; any other version is forced to None.
            switch (Detail.Request.Version)
            {
                case ConnectionStatus.Legacy:
                    Detail.Decoder = DefaultPollingHandler.GetDefaultInstance();
                    Detail.Context.Packet = new DelimitedFrame();
                    break;
                case ConnectionStatus.Modern:
                    Detail.Decoder = SingletonService.GetInstance2();
                    Detail.Context.Packet = new FrameCodec();
                    break;
                default:
                    Detail.Request.Version = ConnectionStatus.None;
                    break;
            }
            if (Detail.Request.Version != ConnectionStatus.None)
            {
                Detail.Decoder.Handle(Detail);
            }
            else
            {
                // No decoder is assigned on this path; the text goes out through the connection
                // context with both flags set.
                Detail.Context.SendText("Invalid Connection", true, true);
            }
        }

        /// <summary>
        /// Write to remote Client's Tcp Port
        /// </summary>
        internal void SendAsync(DataFrame DataToSend, ClientConnection DetailToSend, Boolean Unframed = false, Boolean ForceClose = false)
        {
            // Nothing is sent for a connection that is not running, and the lock is not touched.
            if (DetailToSend.IsRunning)
            {
                AsyncCallback callback = new AsyncCallback(OnSendComplete);
                if (ForceClose)
                {
                    callback = new AsyncCallback(OnSendFailed);
                }
                // Waits up to 25 seconds for the connection's lock; the matching release is in
                // OnSendComplete, and a timeout halts the connection instead of sending.
                if (DetailToSend.ReceiveLock.WaitOne(25000))
                {
                    try
                    {
                        List<ArraySegment<byte>> byteDataSegments = Unframed ? DataToSend.Unframe() : DataToSend.Frame();
                        DetailToSend.Client.Client.BeginSend(byteDataSegments, SocketFlags.None, callback, DetailToSend);
                    }
                    catch
                    {
                        DetailToSend.Halt();
                    }
                }
                else
                {
                    DetailToSend.Halt();
                }
            }
        }

        /// <summary>
        /// Finish sending and release the connection
        /// </summary>
        internal void OnSendComplete(IAsyncResult Result)
        {
            ClientConnection Detail = (ClientConnection)Result.AsyncState;
            try
            {
                // A failed EndSend halts the connection, but the lock is still released below.
                Detail.Client.Client.EndSend(Result);
            }
            catch
            {
                Detail.Halt();
            }
            try
            {
                // Any exception from Release is ignored, so RaiseError is still reached.
                Detail.ReceiveLock.Release();
            }
            catch
            {
            }
            Detail.Context.RaiseError();
        }

        /// <summary>
        /// Finish sending and close the connection
        /// </summary>
        internal void OnSendFailed(IAsyncResult Result)
        {
            ClientConnection Detail = (ClientConnection)Result.AsyncState;
            // Runs the normal completion first, so the lock is released before the connection is
            // halted.
            OnSendComplete(Result);
            Detail.Halt();
        }
    }
}

namespace Messaging
{
    /// <summary>
    /// Messages a socket client can open with.
    /// </summary>
    internal static class MessageAggregator
    {
        // the cross-domain policy request of a plug-in client, answered by PolicyServer
        internal const string Client_POLICY_FILE = "<policy-file-request/>\0";
    }
}
