/*
 * Base for connection handlers: Handle asks the subclass's Validate whether to accept a
 * connection, then either starts it or halts it. An accepted connection has its request version
 * and path copied into the pipeline, is marked busy and raises the data event. The required host
 * and app settings are static, so one value is shared by every handler.
 */
using System;
using Sessions;

namespace Handlers
{
    internal abstract class ProtocolHandler : IConnectionHandler
    {
        /// <summary>
        /// Empty by default; AuthorizingHandler skips the matching check while a value is empty.
        /// </summary>
        private static string requiredHost = string.Empty;
        private static string requiredApp = string.Empty;

        protected abstract bool Validate(ClientConnection connection);

        internal static string GetRequiredHost()
        {
            return requiredHost;
        }

        internal static void SetRequiredHost(string value)
        {
            requiredHost = value;
        }

        internal static string GetRequiredApp()
        {
            return requiredApp;
        }

        internal static void SetRequiredApp(string value)
        {
            requiredApp = value;
        }

        public void Handle(ClientConnection connection)
        {
            if (Validate(connection))
            {
                // Pipeline state is set before RaiseData, so the data handler sees the request's
                // version and path.
                connection.Context.Status = connection.Request.Version;
                connection.Context.ProtocolName = connection.Request.RequestPath;
                connection.IsBusy = true;
                connection.Context.RaiseData();
                return;
            }

            connection.Halt();
        }
    }
}
