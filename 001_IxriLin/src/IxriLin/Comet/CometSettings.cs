/*
 * Holds process-wide Comet server configuration in static fields. The static constructor fills
 * these fields with defaults and then overrides them from the application's appSettings via
 * LoadAppSettings. Most public properties are thin accessors, but several setters silently ignore
 * values outside a range. The socket setters start Hub.CometHub once both a usable port and a
 * server IP are stored. Sleep mode and a socket server IP exclude each other through their
 * setters, and a non-empty domain code, passed on to ClientSessions.ClientConnections, turns
 * CrossDomain off. Internal and private fields can also be written directly, as LoadAppSettings
 * does for several of them, which skips the setters' checks.
 */
using System;
using System.Configuration;
using System.Reflection;
using System.Net;
using System.Text;

namespace IxriLin.Comet
{
    /// <summary>
    /// Settings of the Comet server
    /// </summary>
    public static class CometSettings
    {
        #region Fields

        /// <summary>
        /// Backing fields get their defaults in the static constructor rather than from
        /// initializers. Being internal, they can be changed by other code without going through
        /// the property setters' checks.
        /// </summary>
        internal static bool debugEnabled;
        internal static string handlerTarget;
        internal static bool chunkedMode;
        internal static bool crossDomain;
        internal static string clientSocketUrl;
        internal static int socketPort;
        internal static IPAddress socketServerIp;
        internal static int senderQueue;
        internal static string socketOrigin;
        internal static bool acceptDesktopClients;
        internal static bool base64EncryptedTransfers;
        internal static System.Text.Encoding serializationEncoding;
        internal static bool sleepMode;
        internal static int queueLength;

        #endregion

        #region Properties

        /// <summary>
        /// Target HttpHandler that handles all server side operations.
        /// </summary>
        public static string HandlerTarget 
        { 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return handlerTarget; }
             [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { handlerTarget = value; }
        }
        /// <summary>
        /// Indicates whether outputs are delivered in chunked mode.
        /// </summary>
        public static bool ChunkedMode 
        { 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return chunkedMode; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { chunkedMode = value; }
        }
        /// <summary>
        /// Determines whether cross-domain connections are used. Always false while a domain code is set.
        /// </summary>
        public static bool CrossDomain
        {
            // A non-empty LicenseKey makes this return false whatever crossDomain holds. Once the
            // key is null or empty again, the stored flag is returned.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return (String.IsNullOrEmpty(ClientSessions.ClientConnections.LicenseKey) && crossDomain); }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { crossDomain = value; }
        }
        /// <summary>
        /// Writable property, determines the URL of the client socket.
        /// </summary>
        public static string ClientSocketURL 
        { 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return clientSocketUrl; } 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { clientSocketUrl = value; }
        }
        /// <summary>
        /// The socket server is started once a valid port and a server IP are set.
        /// </summary>
        public static int SocketPort 
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return socketPort; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                socketPort = value;
                // Start runs only for ports 1 to 65534 together with an IP other than
                // IPAddress.None. For example, setting 8080 with no IP just stores it, and the
                // later IP set starts the hub. Each qualifying assignment calls Start again.
                if (socketServerIp != IPAddress.None && value > 0 && value < 65535)
                {
                    Hub.CometHub.Start();
                }
            }
        }
        /// <summary>
        /// Writable property, determines where the socket server will listen. Defaults to IPAddress.None.
        /// </summary>
        public static IPAddress SocketServerIP
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return socketServerIp; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
            {
                // Any IP assignment, IPAddress.None included, switches sleep mode off first.
                if (CometSettings.SleepMode)
                    sleepMode = false;

                socketServerIp = value;
                // The check uses the port already stored, so whichever of port and IP is set last
                // triggers Start.
                if (value != IPAddress.None && socketPort > 0 && socketPort < 65535)
                {
                    Hub.CometHub.Start();
                }
            }

        }
        /// <summary>
        /// Instances to hold in the queue. Defaults to 20. Valid range 20-50.
        /// </summary>
        public static int SenderQueue 
        { 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return senderQueue; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { 
                // Values outside the range are dropped without error. For example, 10 keeps the
                // previous value, which is 20 by default.
                if (value < 20 || value > 50) 
                    return; 
                
                senderQueue = value; }

        }
        /// <summary>
        /// Writable property, determines the allowed socket origin. Defaults to an empty string.
        /// </summary>
        public static string SocketOrigin 
        { 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return socketOrigin; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set 
            { 
                // When a listener already exists, the new origin is also pushed to its
                // SubscriptionId immediately, before being stored here.
                if(Hub.CometHub.Listener != null) 
                    Hub.CometHub.Listener.SubscriptionId = value;

                socketOrigin = value;
            }
        }
        /// <summary>
        /// Writable property, determines whether desktop clients are accepted. Defaults to true.
        /// </summary>
        public static bool AcceptDesktopClients 
        { 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return acceptDesktopClients; } 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { acceptDesktopClients = value; }
        }
        /// <summary>
        /// Writable property, determines whether server deliveries are base64 encoded. (default = false)
        /// </summary>
        public static bool Base64EncyrptedTransfers 
        { 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return base64EncryptedTransfers; } 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { base64EncryptedTransfers = value; }
        }
        /// <summary>
        /// Writable property, determines the serialization encoding between Server and Client. Default is Encoding.UTF8.
        /// </summary>
        public static System.Text.Encoding SerializationEncoding 
        { 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return serializationEncoding; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { if (value == null) return; 
                serializationEncoding = value; } 
        }
        /// <summary>
        /// optimization feature. Cannot be enabled while a socket server IP is set.
        /// </summary>
        public static bool SleepMode 
        { 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return sleepMode; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set {
                // Only switching sleep mode on is refused while an IP is set. Switching it off is
                // always accepted.
                if (CometSettings.socketServerIp != IPAddress.None && value)
                    return;
                sleepMode = value;
            }
        }
        /// <summary>
        /// Maximum number of outputs kept in a client's buffer; the oldest are dropped. 0 means no limit.
        /// </summary>
        public static int QueueLength
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return queueLength; }
            // There is no range check. Negative values are stored as given and, like 0, impose no
            // limit in OutputBufferStore, which trims only when the value is above 0.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { queueLength = value; }
        }

         /// <summary>
         /// Write-only. A null value is ignored; any other string, empty included, becomes the
         /// LicenseKey that CrossDomain checks.
         /// </summary>
         public static String IxriLin_DomainCode {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
             set {
                 SetDomainCode(value);
             }
         }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void SetDomainName(string value)
        {
            ClientSessions.ClientConnections.LicenseKey = value;
            // value must not be null, because its Length is read; SetDomainCode checks for null
            // before calling this.
            ClientSessions.ClientConnections.LicenseKeyLength = value.Length;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void SetDomainCode(string value)
        {
            if (value != null)
            {
                SetDomainName(value);
            }
        }

         /// <summary>
         /// Write-only. The value, null included, is stored as ExpectedDomain.
         /// </summary>
         public static String IxriLin_DomainRoot {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
             set {
                 SetDomainRoot(value);
             }
         }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void SetDomainRoot(string value)
        {
            ClientSessions.ClientConnections.ExpectedDomain = value;
        }

         /// <summary>
         /// Initializes all parameters from config settings
         /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static CometSettings()
        {
            
            // Defaults are assigned before LoadAppSettings, so any setting missing from
            // configuration keeps them. An exception thrown by LoadAppSettings escapes the static
            // constructor, and the type then fails to initialize for the rest of the application
            // domain.
            debugEnabled = false;
            handlerTarget = String.Empty;
            chunkedMode = false;
            crossDomain = false;
            clientSocketUrl = "";
            // A port of -1 and IPAddress.None keep the hub from starting until configuration or
            // the setters supply both values.
            socketPort = -1;
            socketServerIp = IPAddress.None;
            senderQueue = 20;
            socketOrigin = "";
            acceptDesktopClients = true;
            base64EncryptedTransfers = false;
            serializationEncoding = System.Text.Encoding.UTF8;
            sleepMode = false;
            queueLength = 0;
            // settingsLoaded starts false so that the LoadAppSettings call below does its work.
            settingsLoaded = false;
            resourceOutputCharset = "UTF-8";

            listenerTimeout = 90000;
            reconntimeout = 6000;
            clienttimeout = 0;
            connectionlosttimeout = 10000;
            target = string.Empty;
            resourcetarget = "ResourceHandler.ashx";
            reconnectOnPagebacks = true;
            LoadAppSettings();
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void ResetSessionState()
        {
            try
            {
                // Any exception from Initialize is discarded, so callers cannot tell whether the
                // reset succeeded.
                Dispatch2.EventDispatcher.Initialize();
            }
            catch { }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void LoadAppSettings()
        {
            // This guard makes loading happen once; the flag is set part way through the method.
            if (settingsLoaded)
                return;

            // LicenseKey is replaced even when the setting is absent, which leaves it null. Its
            // length and the expected domain are only taken from configuration when a code is
            // present.
            ClientSessions.ClientConnections.LicenseKey = ConfigurationManager.AppSettings["IxriLinDomainCode"];
            if (ClientSessions.ClientConnections.LicenseKey != null)
            {
                ClientSessions.ClientConnections.LicenseKeyLength = ClientSessions.ClientConnections.LicenseKey.Length;
                ClientSessions.ClientConnections.ExpectedDomain = ConfigurationManager.AppSettings["IxriLinDomainRoot"];
            }

            string socketport = ConfigurationManager.AppSettings["SocketPort"];
            string socketserverip = ConfigurationManager.AppSettings["SocketServerIP"];
            string socketorigin = ConfigurationManager.AppSettings["SocketOrigin"];
            string clientsocketurl = ConfigurationManager.AppSettings["ClientSocketURL"];
            string chunkedmode = ConfigurationManager.AppSettings["ChunkedMode"];
            string crossdomain = ConfigurationManager.AppSettings["CrossDomain"];
            string b64encrypted = ConfigurationManager.AppSettings["Base64EncryptedTransfers"];
            string sendqueue = ConfigurationManager.AppSettings["QueueLength"];
            string sleepmode = ConfigurationManager.AppSettings["SleepMode"];
            string handler = ConfigurationManager.AppSettings["HandlerTarget"];
            string uploadtarget = ConfigurationManager.AppSettings["UploadTarget"];
            string resourcehandlertarget = ConfigurationManager.AppSettings["ResourceHandlerTarget"];
            string resourcecharset = ConfigurationManager.AppSettings["ResourceOutputCharset"];
            string listentimeout = ConfigurationManager.AppSettings["ListenerTimeout"];
            string reconntimeout = ConfigurationManager.AppSettings["ReConnectToSameInstanceTimeout"];
            string clienttimeout = ConfigurationManager.AppSettings["ClientTimeout"];
            string connectionlosttimeout = ConfigurationManager.AppSettings["ConnectionLostTimeout"];
            string logclientscripts = ConfigurationManager.AppSettings["LogClientScripts"];

            // Only non-empty values replace the defaults for the URL, port, IP and origin, and a
            // port or IP that fails to parse is ignored.
            if (!String.IsNullOrEmpty(clientsocketurl))
                CometSettings.clientSocketUrl = clientsocketurl;
            int tempPort;
            if (!String.IsNullOrEmpty(socketport) && Int32.TryParse(socketport, out tempPort))
            {
                // The port goes straight into the field, so there is no range check and no Start
                // here. The SocketServerIP property set below sees this port and starts the hub
                // when both values are usable.
                CometSettings.socketPort = tempPort;
            }

            System.Net.IPAddress tempIP;
            if (!String.IsNullOrEmpty(socketserverip) && System.Net.IPAddress.TryParse(socketserverip, out tempIP))
            {
                CometSettings.SocketServerIP = tempIP;
            }

            // This goes through the setter, which also updates Hub.CometHub.Listener if one exists
            // by this point.
            if (!String.IsNullOrEmpty(socketorigin))
                CometSettings.SocketOrigin = socketorigin;
            
            // The flag is set before the remaining values are read. If the timeout check below
            // throws, a later call returns at once and the rest of the settings keep their
            // defaults.
            settingsLoaded = true;

            if (reconntimeout != null)
            {
                // TryParse writes straight into the field, and text that fails to parse sets it to
                // 0, which passes the check. Negative values, and values of Int32.MaxValue - 10000
                // or more, throw.
                Int32.TryParse(reconntimeout, out CometSettings.reconntimeout);
                if (CometSettings.reconntimeout < 0 || CometSettings.reconntimeout >= Int32.MaxValue - 10000)
                    throw new Exception("Listener timeout is not between 0 and Int32.MaxValue - 1000");
            }

            if (chunkedmode != null)
            {
                chunkedmode = chunkedmode.ToLower().Trim();
                // Only "true" or "1", in any letter case and with surrounding spaces trimmed, turn
                // a flag on. Any other value leaves the default false; the CrossDomain and Base64
                // settings below follow the same rule.
                if (chunkedmode == "true" || chunkedmode == "1")
                    CometSettings.chunkedMode = true;
            }

            if (crossdomain != null)
            {
                crossdomain = crossdomain.ToLower().Trim();
                if (crossdomain == "true" || crossdomain == "1")
                    CometSettings.crossDomain = true;
            }

            if (b64encrypted != null)
            {
                b64encrypted = b64encrypted.ToLower().Trim();
                if (b64encrypted == "true" || b64encrypted == "1")
                    CometSettings.base64EncryptedTransfers = true;
            }
            if (sendqueue != null)
            {
                try
                {
                    // Convert.ToInt16 accepts only -32768 to 32767. Larger numbers or non-numeric
                    // text throw and are swallowed, leaving 0, which means no limit.
                    CometSettings.queueLength = System.Convert.ToInt16(sendqueue);
                }
                catch (System.Exception) { }
            }

            if (sleepmode != null)
            {
                try
                {
                    // Goes through the setter, so sleep mode stays off while a server IP is set.
                    // Only "true" or "false" parse; anything else is ignored.
                    CometSettings.SleepMode = System.Convert.ToBoolean(sleepmode.ToLower());
                }
                catch (System.Exception) { }
            }
            // The handler, upload and resource targets and the charset are taken as given, an
            // empty string included. UploadTarget is written to its field, so the property's
            // set-once rule does not apply here.
            if (handler != null)
            {
                CometSettings.HandlerTarget = handler;
            }
            if (uploadtarget != null)
            {
                CometSettings.target = uploadtarget;
            }
            if (resourcehandlertarget != null)
            {
                CometSettings.resourcetarget = resourcehandlertarget;
            }
            if (resourcecharset != null)
            {
                CometSettings.resourceOutputCharset = resourcecharset;
            }
            // These timeouts are parsed straight into their fields, so the property ranges do not
            // apply. For example, 5000 becomes the connection-lost timeout, and text that fails to
            // parse sets 0 instead of keeping the default.
            if (clienttimeout != null)
            {
                Int32.TryParse(clienttimeout, out CometSettings.clienttimeout);
            }
            if (connectionlosttimeout != null)
            {
                Int32.TryParse(connectionlosttimeout, out CometSettings.connectionlosttimeout);
            }
            if (listentimeout != null)
            {
                Int32.TryParse(listentimeout, out CometSettings.listenerTimeout);
            }
            // bool.TryParse accepts "true" or "false" in any letter case. Any other text sets the
            // field to false.
            if (logclientscripts != null)
            {
                bool.TryParse(logclientscripts, out CometSettings.logclientscripts);
            }
            
            // If the named type resolves, an instance is created and its ThrowIfParseErrors
            // method, when found, is invoked with no arguments. Nothing runs when Type.GetType
            // returns null.
            System.Type config = Type.GetType("System.Web.Configuration.BaseConfigurationRecord");
            if (config != null)
            {
                object obj = Activator.CreateInstance(config);
                if (obj != null)
                {
                    MethodInfo method = config.GetMethod("ThrowIfParseErrors");
                    if (method != null)
                        method.Invoke(obj, null);
                }
            }
        }
        /// <summary>
        /// Determines the charset resources are outputted as. Defaults to UTF-8.
        /// </summary>
        public static string ResourceOutputCharset
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return resourceOutputCharset; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { resourceOutputCharset = value; }
        }
        /// <summary>
        /// In milliseconds, 90,000 default. Values outside 20,000 - 600,000 are ignored.
        /// </summary>
        public static int ListenerTimeout 
        { 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return listenerTimeout; }
            // Both bounds are inclusive, so 20000 and 600000 are accepted while 15000 keeps the
            // previous value.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { if (value <= 600000 && value >= 20000) listenerTimeout = value; }
        }
        /// <summary>
        /// In milliseconds (default 6000), how long the server will wait before a broken Comet listener can reconnect again. 
        /// Negative values will be ignored. Optional.
        /// </summary>
        public static int ReConnectToSameInstanceTimeout
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return reconntimeout; }
            // 0 is accepted. This setter has no upper limit and never throws, unlike the
            // configuration check in LoadAppSettings.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { if (value < 0) return; reconntimeout = value; }
        }
        /// <summary>
        /// The client timeout. Default 0. Optional
        /// </summary>
        public static int ClientTimeout 
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return clienttimeout; }
            // Any value, negative included, is stored.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { clienttimeout = value; }
        }
        /// <summary>
        /// Determines when a connection is considered lost. Default 10000 as in 10,000ms or 10 seconds, valid range 8000-60000. Optional. 
        /// </summary>
        public static int ConnectionLostTimeout 
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return connectionlosttimeout; }
            // Both bounds are inclusive. For example, 7999 is ignored and 8000 is stored.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { if (value <= 60000 && value >= 8000) connectionlosttimeout = value; }
        }
        /// <summary>
        /// Writable property, enables logging of inbound and outbound client scripts. Optional
        /// </summary>
        public static bool LogClientScripts 
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return logclientscripts; }
            // WriteLogFile switches this off while it writes the log file and restores the
            // previous value afterwards.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { logclientscripts = value; }
        }
        /// <summary>
        /// Determines the upload target. Can only be set while it is empty.
        /// </summary>
        public static string UploadTarget 
        { 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return target; }
            // This is set-once. Assigning "" leaves the target open, but the first other value,
            // null included, makes later assignments be ignored, since it no longer equals
            // string.Empty.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { if (target == string.Empty) target = value; }
        }
        /// <summary>
        /// Writable property, determines the resource requests path. Defaults to ResourceHandler.ashx.
        /// </summary>
        public static string ResourceTarget 
        { 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return resourcetarget; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { resourcetarget = value; }
        }
        /// <summary>
        /// Writable property, Enables or disables automatic reconnecting on PageBacks. Defaults to true
        /// </summary>
        public static bool AutoReconnectOnPageBacks 
        { 
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get { return reconnectOnPagebacks; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set { reconnectOnPagebacks = value; }
        }

        /// <summary>
        /// These fields also get their values only in the static constructor, so declaring them
        /// after it has no effect on their defaults.
        /// </summary>
        internal static bool settingsLoaded;
        internal static string resourceOutputCharset;

        /// <summary>
        /// Private, so only the properties above and LoadAppSettings change them; LoadAppSettings
        /// fills most of them directly through TryParse.
        /// </summary>
        private static int listenerTimeout;
        private static int reconntimeout;
        private static int clienttimeout;
        private static int connectionlosttimeout;
        private static bool logclientscripts;
        private static string target;
        private static string resourcetarget;
        private static bool reconnectOnPagebacks;
        #endregion Properties
    }
}
