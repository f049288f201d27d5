/*
 * Exposes the comet server's public surface as one static facade: single-handler event
 * registration, per-thread session reads, client and session lookups, resource serving, message
 * dispatch and the nested group registry. An incoming request enters through Handle, which wraps
 * HttpContext.Current in a CometAsyncResult and passes it to ClientConnections, while outgoing
 * messages go to ResponseWriter. Lookups read shared sharded tables in BufferRegistry and
 * CacheManager. Each lookup locks one shard with Monitor, copies what it needs and releases the
 * lock before sending, refreshing or casting. Event subscriptions land in static delegate fields
 * that ClientConnections and other classes read.
 */
namespace IxriLin.Comet
{
    using System;
    using System.Collections.Generic;
	using System.Net;
	using System.Net.Sockets;
	using System.Net.Security;
	using System.Web;
	using IxriLin.Caching;
	using System.Security.Cryptography;
	using System.Threading;
    using System.Runtime.CompilerServices;
    using System.Web.SessionState;
    using System.Drawing.Imaging;
    using System.Web.Configuration;
    using System.Xml.Serialization;
    using AsyncRequests;
    using BucketIndexing;
    using CacheManagement;
    using ClientLogging;
    using ClientSessions;
    using ClientWriter;
    using Storage;
    using Registries;

#region API

	/// <summary>
	/// Every method and accessor in this class and its nested classes carries
	/// MethodImplOptions.NoInlining, so the JIT never inlines them and each call keeps its own
	/// stack frame.
	/// </summary>
	public static class CometWorker
	{
		#region Events
        //EventHandler
        internal static DefineClassObjects connectedHandlers;
        /// <summary>
        /// Holds OnClientConnected handlers whose method name starts with
        /// Variables.InvokePrivateUIMethodName, kept apart from connectedHandlers so that each kind
        /// keeps its own single slot.
        /// </summary>
        internal static DefineClassObjects secondaryConnectedHandlers;
        internal static ClientJoinDelegate joinedHandlers;
        internal static FirstJointObjects firstJointHandlers;
        internal static ClientDisconnectedDelegate disconnectedHandlers;
        internal static ClientCreatedDelegate createdHandlers;
        internal static DecisionDelegate reconnectionDecisionHandlers;

        /// <summary>
        /// An empty string means the address has not been resolved yet. The IPAddress getter fills
        /// it on first use, and every later read returns the stored value without touching DNS
        /// again.
        /// </summary>
        internal static string cachedIpAddress = String.Empty;

        /// <summary>
        /// Resolves the machine's host name through DNS and keeps an IPv4 address, falling back to
        /// the bare host name when the host has none. The result is cached in cachedIpAddress, so
        /// address changes after the first call are not seen.
        /// </summary>
        public static String IPAddress
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                if (cachedIpAddress == String.Empty)
                {
                    string myHost = System.Net.Dns.GetHostName();
                    IPHostEntry myIPs = System.Net.Dns.GetHostEntry(myHost);
                    // The loop never breaks, so when several IPv4 entries exist the last one in
                    // AddressList wins. With an IPv6 entry followed by two IPv4 entries, the
                    // second IPv4 entry is stored.
                    for (int i = 0; i < myIPs.AddressList.Length; i++)
                    {
                        if (myIPs.AddressList[i].AddressFamily == AddressFamily.InterNetwork)
                        {
                            cachedIpAddress = myIPs.AddressList[i].ToString();
                        }
                    }
                    // With no IPv4 entry the host name itself is cached. The field is then no
                    // longer empty, and later calls skip the DNS lookup.
                    if (cachedIpAddress == "")
                        cachedIpAddress = myHost;
                }
                return cachedIpAddress;
            }
        }
		#endregion

		#region Event Handlers
        
        public static event FirstJointObjects OnFirstJoint 
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
			add 
			{
                // Drops the current first handler so that the incoming one replaces it. If the
                // field is null, or its list is empty, value is simply added.
                if (firstJointHandlers != null && firstJointHandlers.GetInvocationList().Length > 0)
                    firstJointHandlers -= (FirstJointObjects)firstJointHandlers.GetInvocationList()[0];
				firstJointHandlers += value;
			}
			
			[MethodImpl(MethodImplOptions.NoInlining)]
			remove 
			{
                if (firstJointHandlers != null)
					firstJointHandlers -= value;
			}
        }

        public static event DecisionDelegate OnReConnectionDecision
        {
			[MethodImpl(MethodImplOptions.NoInlining)]
            add
            {
                if (reconnectionDecisionHandlers != null && reconnectionDecisionHandlers.GetInvocationList().Length > 0)
                    reconnectionDecisionHandlers -= (DecisionDelegate)reconnectionDecisionHandlers.GetInvocationList()[0];
                reconnectionDecisionHandlers += value;
            }

			[MethodImpl(MethodImplOptions.NoInlining)]
			remove
			{
                // The null check avoids touching an empty event. Removing a delegate that is not
                // in the list leaves the field unchanged.
                if (reconnectionDecisionHandlers != null)
                    reconnectionDecisionHandlers -= value;
			}
		}

        /// <summary>
        /// Routes each subscriber by the method name of its first delegate. Names starting with
        /// Variables.InvokePrivateUIMethodName go to secondaryConnectedHandlers and switch
        /// ClientConnections.LegacyHandlerMode on. Every other subscriber goes to
        /// connectedHandlers. Each of the two slots keeps one handler, as the other events do.
        /// </summary>
        public static event DefineClassObjects OnClientConnected 
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
			add 
			{
                bool IsPrivateSender = false;
                // If value is null, GetInvocationList throws inside this try. The exception is
                // swallowed, and the delegate takes the ordinary connectedHandlers branch.
                try
                {
                    string name = value.GetInvocationList()[0].Method.Name;
                    if (name.StartsWith(Variables.InvokePrivateUIMethodName))
                    {
                        // LegacyHandlerMode is only ever set to true in this class, never back to
                        // false.
                        ClientConnections.LegacyHandlerMode = true;
                        IsPrivateSender = true;
                    }
                }
                catch { }

                if (!IsPrivateSender)
                {
                    if (connectedHandlers != null && connectedHandlers.GetInvocationList().Length > 0)
                        connectedHandlers -= (DefineClassObjects)connectedHandlers.GetInvocationList()[0];
                    connectedHandlers += value;
                }
                else
                {
                    if (secondaryConnectedHandlers != null && secondaryConnectedHandlers.GetInvocationList().Length > 0)
                        secondaryConnectedHandlers -= (DefineClassObjects)secondaryConnectedHandlers.GetInvocationList()[0];
                    secondaryConnectedHandlers += value;
                }
			}
			
			[MethodImpl(MethodImplOptions.NoInlining)]
			remove 
			{
                // The remove side tests the same name prefix as add to decide which list the
                // delegate is taken from.
                bool IsPrivateSender = false;
                try
                {
                    string name = value.GetInvocationList()[0].Method.Name;
                    if (name.StartsWith(Variables.InvokePrivateUIMethodName))
                    {
                        // Removing a prefixed handler also sets LegacyHandlerMode to true, exactly
                        // as adding one does.
                        ClientConnections.LegacyHandlerMode = true;
                        IsPrivateSender = true;
                    }
                }
                catch { }

                if (!IsPrivateSender)
                {
                    if (connectedHandlers != null)
                        connectedHandlers -= value;
                }
                else
                {
                    if (secondaryConnectedHandlers != null)
                        secondaryConnectedHandlers -= value;
                }
			}
        }

        /// <summary>
        /// Reads the named thread data slot Variables.CurrentSession. Thread.GetNamedDataSlot
        /// allocates the slot if it does not exist, and slot data belongs to the current thread, so
        /// this returns null on any thread that never stored a value.
        /// </summary>
        public static string ActiveSessionId
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                LocalDataStoreSlot slot;
                slot = Thread.GetNamedDataSlot(Variables.CurrentSession);
                object value = Thread.GetData(slot);
                if (value != null)
                    return value.ToString();
                else
                    return null;
            }
        }

        /// <summary>
        /// Reads the same per-thread slot but casts it to HttpSessionState before indexing by name.
        /// An empty slot gives null, and an object of any other type makes the cast throw
        /// InvalidCastException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static object ReadSessionObject(string name)
        {
            LocalDataStoreSlot slot;
            slot = Thread.GetNamedDataSlot(Variables.CurrentSession);
            object value = Thread.GetData(slot);
            if (value != null)
            {
                HttpSessionState session = (HttpSessionState)value;
                return session[name];
            }
            else
                return null;
        }

        /// <summary>
        /// Positional variant of ReadSessionObject. The index goes straight to HttpSessionState's
        /// indexer, which throws when it is out of range.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static object ReadSessionObject(int index)
        {
            LocalDataStoreSlot slot;
            slot = Thread.GetNamedDataSlot(Variables.CurrentSession);
            object value = Thread.GetData(slot);
            if (value != null)
            {
                HttpSessionState session = (HttpSessionState)value;
                return session[index];
            }
            else
                return null;
        }

        /// <summary>
        /// Same replace-on-add rule as the other events: a second subscription displaces the first.
        /// </summary>
        public static event ClientDisconnectedDelegate OnClientDisconnected 
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
			add 
			{
                if (disconnectedHandlers != null && disconnectedHandlers.GetInvocationList().Length > 0)
                    disconnectedHandlers -= (ClientDisconnectedDelegate)disconnectedHandlers.GetInvocationList()[0];
				disconnectedHandlers += value;
			}
			
			[MethodImpl(MethodImplOptions.NoInlining)]
			remove 
			{
                if (disconnectedHandlers != null)
					disconnectedHandlers -= value;
			}
        }

        public static event ClientCreatedDelegate OnClientCreated 
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
			add 
			{
                if (createdHandlers != null && createdHandlers.GetInvocationList().Length > 0)
                    createdHandlers -= (ClientCreatedDelegate)createdHandlers.GetInvocationList()[0];
				createdHandlers += value;
			}
			
			[MethodImpl(MethodImplOptions.NoInlining)]
			remove 
			{
                if (createdHandlers != null)
					createdHandlers -= value;
			}
        }
        
        public static event ClientJoinDelegate OnClientJoined 
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
			add 
			{
                if (joinedHandlers != null && joinedHandlers.GetInvocationList().Length > 0)
                    joinedHandlers -= (ClientJoinDelegate)joinedHandlers.GetInvocationList()[0];
				joinedHandlers += value;
			}
			
			[MethodImpl(MethodImplOptions.NoInlining)]
			remove 
			{
                if (joinedHandlers != null)
					joinedHandlers -= value;
			}
        }            

        /// <summary>
        /// Reports ResponseWriter.IsStopping unchanged.
        /// </summary>
        public static bool IsApplicationRecycling
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return ResponseWriter.IsStopping; 
            }
        }

        /// <summary>
        /// Finds the client's shard with CacheBuckets.GetBucketIndex, looks the client up in that
        /// shard of ClientStatuses under its lock, and reads SessionId after the lock is released.
        /// An unknown or closed client throws an Exception carrying
        /// Variables.Connection_ClosedOrNotFound instead of returning null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetSessionId(string clientId)
        {
            int mod = CacheBuckets.GetBucketIndex(clientId);
            ClientCodeStatus ccs;
            bool Lock = false;
            try
            {
                // Monitor.Enter with a ref flag sets Lock only when the lock is really taken, so
                // the finally block exits the monitor only if it was entered. The same pattern is
                // used throughout this class.
                Monitor.Enter(BufferRegistry.ClientStatuses[mod], ref Lock);
                BufferRegistry.ClientStatuses[mod].TryGetValue(clientId, out ccs);
            }
            finally
            {
                if (Lock) Monitor.Exit(BufferRegistry.ClientStatuses[mod]);
            }
            if (ccs != null)
            {
                return ccs.SessionId;
            }
            else
                throw new Exception(Variables.Connection_ClosedOrNotFound);
        }

        /// <summary>
        /// Refreshes every client of the session with Variables.ForceExitSessionClose except
        /// exceptClientId. Every exception is swallowed, including the one GetClientIdsBySessionId
        /// throws for an unknown session, so an unknown session is a silent no-op.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void ForceExitBySessionId(string sessionId, string exceptClientId)
        {
            try
            {
                List<string> lstClientIds = GetClientIdsBySessionId(sessionId);

                // GetClientIdsBySessionId returns null only for a null sessionId. Every other
                // failure arrives as an exception and is caught below.
                if (lstClientIds == null)
                    return;

                foreach (string id in lstClientIds)
                {
                    if (id != exceptClientId)
                        ClientConnections.TryRefreshClient(id, Variables.ForceExitSessionClose);
                }
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Returns a copy of the client ids registered under a session. It returns null for a null
        /// sessionId and throws Variables.Connection_NotFoundForSession when the session has no
        /// entry, so callers see an empty result only if the stored set itself is empty.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<string> GetClientIdsBySessionId(string sessionId)
        {
            if (sessionId == null)
                return null;

            // Session-keyed lookups into SessionClientIdPrimaryKeys pick their shard with
            // CacheBuckets.ComputeBucket, while the client-keyed tables in this class use
            // GetBucketIndex.
            int mod = CacheBuckets.ComputeBucket(sessionId);
            Dictionary<string, bool> dic;
            bool Lock = false;
            try
            {
                Monitor.Enter(BufferRegistry.SessionClientIdPrimaryKeys[mod], ref Lock);
                BufferRegistry.SessionClientIdPrimaryKeys[mod].TryGetValue(sessionId, out dic);
                if (dic != null)
                {
                    var result = new List<string>();
                    result.AddRange(dic.Keys);
                    // Returning from inside the try still runs the finally block, which releases
                    // the shard lock. The caller gets a fresh list that it can iterate and change
                    // without holding any lock.
                    return result;
                }
            }
            finally
            {
                if (Lock) Monitor.Exit(BufferRegistry.SessionClientIdPrimaryKeys[mod]);
            }
            throw new Exception(Variables.Connection_NotFoundForSession);
        }                        

		/// <summary>
		/// Reads one named object stored for a client from its CacheManager.Caches shard. A missing
		/// key, and any exception including a failed cast to T, yields default(T), so callers
		/// cannot tell an absent object from one of the wrong type. For example, clientId "c1" and
		/// name "cart" look up "c1" + ClientObjectSeparator + "cart".
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void GetClientObject<T>(string clientId, string objectClientName, out T clientObject)
		{
			try
			{
				int mod = CacheBuckets.GetBucketIndex(clientId);
				object storedObject = null;
                
				bool Lock = false;
				try
				{
					Monitor.Enter(CacheManager.Caches[mod], ref Lock);
					// Objects are stored under the key clientId, separator, name. A PBox is unwrapped after
					// the lock is released, and any other value is cast directly.
					if (CacheManager.Caches[mod].ContainsKey(clientId + Variables.ClientObjectSeparator + objectClientName))
					{
						storedObject = CacheManager.Caches[mod][clientId + Variables.ClientObjectSeparator + objectClientName];
						// A PBox is kept as the wrapper here and unwrapped to StoredObject after
						// the lock is released. Any other value is cast to T while the lock is
						// still held.
						if (storedObject is PBox)
						{
							storedObject = (PBox)CacheManager.Caches[mod][clientId + Variables.ClientObjectSeparator + objectClientName];
						}
						else
						{
							// This return inside the try still runs the finally block, so the
							// shard lock is released before leaving.
							clientObject = (T)storedObject;
							return;
						}
					}
				}
				finally
				{
					if (Lock) Monitor.Exit(CacheManager.Caches[mod]);
				}
				
				if (storedObject == null)
				{
					clientObject = default(T);
				}
				else
				{
					clientObject = (T)((PBox)storedObject).StoredObject;
				}
                
			}
			catch (Exception)
			{
				// This also covers an InvalidCastException from either cast to T.
				clientObject = default(T);
			}
			
		}
		
		/// <summary>
		/// Copies the client's object names from the CacheManager.KeyIndex shard under that shard's
		/// lock, then reads each value from the Caches shard with the same index. A client with no
		/// entry returns an empty list, because clientObjects is created before the lookup.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void GetClientObjects(string clientId, out List<object> clientObjects)
		{
            clientObjects = new List<object>();
            
			string[] strObjList;
            
			int mod = CacheBuckets.GetBucketIndex(clientId);
			bool Lock = false;
            List<string> clientObjectList;
			try
			{
				Monitor.Enter(CacheManager.KeyIndex[mod], ref Lock);
                CacheManager.KeyIndex[mod].TryGetValue(clientId, out clientObjectList);
				if (clientObjectList != null)
				{
					// Taking a copy of the names lets the shard lock be released before the loop
					// reads the cache values.
					strObjList = clientObjectList.ToArray();
				}
				else
					return;
			}
			finally
			{
				if (Lock) Monitor.Exit(CacheManager.KeyIndex[mod]);
			}
			
			object synLock = null;
            object obj;
			foreach (string dataKey in strObjList)
			{
                // Values are added as stored: unlike GetClientObject, this loop does not unwrap
                // PBox wrappers. The Caches shard itself is not locked during these reads.
                obj = CacheManager.Caches[mod][clientId + Variables.ClientObjectSeparator + dataKey];
                if (obj != null)
                {
                    bool lockTaken = false;
                    try
                    {
                        // Locks each value object itself for the moment it is added, instead of
                        // locking the shard.
                        Monitor.Enter(synLock = obj, ref lockTaken);
                        clientObjects.Add(obj);
                    }
                    finally
                    {
                        if (lockTaken) Monitor.Exit(synLock);
                    }
                }
			}
		}

		/// <summary>
		/// Parameterless entry point that serves the resource named in the current request's
		/// parameters.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Resource()
		{
            HttpContext context = HttpContext.Current;
            ServeResource(ref context);
		}

        /// <summary>
        /// Serves an image, asm or style resource chosen by the request's type and name parameters.
        /// The type is compared after ToLower, so its case does not matter. No parameters, a
        /// missing name or type, or an unrecognised type returns without writing anything.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void ServeResource(ref HttpContext _context)
        {

            if (!_context.Request.Params.HasKeys()) return;

			string _resourceType = _context.Request.Params[Variables.RequestResourceType];
            string _resourceName = _context.Request.Params[Variables.RequestResourceName];

			if (_resourceName == null || _resourceType == null) 
				return;

			byte[] fileByteValue;
			string contentType; 
            
			if (_resourceType.ToLower() == Variables.ResourceTypeImage)
			{
                ResourceManager.ConsumeImageResource(_resourceName, out fileByteValue, out contentType);
                // The response content type is Variables.ResImage followed by the resource's own
                // content type. The tag is used only for the trace header that WriteResponse adds
                // on secure connections.
                WriteResponse(ref fileByteValue, Variables.ResImage + contentType, _resourceName + Variables.TraceRes_Image + contentType, ref _context);
			}
            else if (_resourceType.ToLower() == Variables.ResourceTypeAsm)
            {
                // The asm resource type is loaded through ResourceManager.ConsumeVideoResource.
                ResourceManager.ConsumeVideoResource(_resourceName, out fileByteValue, out contentType);
                WriteResponse(ref fileByteValue, Variables.ResAsm + contentType, _resourceName + Variables.TraceRes_Asm + contentType, ref _context);
            }
            else if (_resourceType.ToLower() == Variables.ResourceTypeStyle)
            {
				
                var encodings = _context.Request.Headers[Variables.HeaderAcceptEncoding];
                var gzipEncoding = false;
                var deflateEncoding = false;
                // Contains is a plain substring test, so any Accept-Encoding value that contains
                // the gzip or deflate token text counts as support.
                if (!String.IsNullOrEmpty(encodings))
                {
                    gzipEncoding = encodings.Contains(Variables.HeaderGzip);
                    deflateEncoding = encodings.Contains(Variables.HeaderDeflate);
                }

				ResourceManager.Compress encodingType = ResourceManager.Compress.None;

                // Compression is chosen only on non-secure connections, and gzip wins when both
                // encodings are offered. For "gzip, deflate" over plain HTTP the result is Gzip
                // with Content-Encoding and Vary headers added. Over HTTPS encodingType stays
                // None, and WriteResponse clears all headers there before writing.
                if (gzipEncoding || deflateEncoding)
                {
                    if (!_context.Request.IsSecureConnection)
                    {
                        if (gzipEncoding)
                        {
							encodingType = ResourceManager.Compress.Gzip;
                            _context.Response.AppendHeader(Variables.HeaderContent, Variables.HeaderContentEncGzip);
                        }
                        else
                        {
							encodingType = ResourceManager.Compress.Deflate;
                            _context.Response.AppendHeader(Variables.HeaderContent, Variables.HeaderContentEncOzip);
                        }

                        _context.Response.AppendHeader(Variables.HeaderVaryContent, Variables.HeaderVaryContentEncoding);
                    }
                }

                
                // Compress.None asks for the uncompressed bytes. A null array means nothing was
                // found for that name and encoding.
                ResourceManager.TryGetCompressedResource(_resourceName, out fileByteValue, out contentType, encodingType);
				

                if (fileByteValue != null)
                    WriteResponse(ref fileByteValue, Variables.ResourceCss + contentType, _resourceName + Variables.TraceRes_Css + contentType, ref _context);
                else
                    _context.Response.Write(Variables.ResourceCompressedError);
                
			}
		}
        /// <summary>
        /// Writes resource bytes with the given content type. On secure connections it first clears
        /// any buffered content and headers and adds a trace header built from tagName. Null bytes
        /// produce a header and the Variables.ResourceFileError text instead of content, and
        /// exceptions from the write or flush are swallowed.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void WriteResponse(ref byte[] resourceBinary, string contentType, string tagName, ref HttpContext _context)
        {
			// Clearing the headers here removes everything set earlier in the request, including
			// any encoding headers added by ServeResource.
			if (_context.Request.IsSecureConnection) 
			{
				_context.Response.ClearContent();
				_context.Response.ClearHeaders();
			}
            _context.Response.ContentType = contentType;
            
            if (resourceBinary == null)
            {
				_context.Response.AddHeader(Variables.HeaderTan, Variables.HeaderTanValue);
                _context.Response.Write(Variables.ResourceFileError);
                return;
            }

			if (_context.Request.IsSecureConnection) 
				_context.Response.AddHeader(Variables.HeaderTanTraceRes, Variables.HeaderTanTagPrefix + tagName);
            
			try
			{
				//output charset is important for .net output buffer!
				_context.Response.Charset = CometSettings.ResourceOutputCharset;
				_context.Response.BinaryWrite(resourceBinary);
				_context.Response.Flush();
			}
			catch 
            {
				//server closed singal
			}

        }
		#endregion

		#region Client Methods

        /// <summary>
        /// Unlike the other events, subscriptions pass straight to
        /// ClientConnections.FileUploadHandler with plain += and -=, so several upload handlers can
        /// accumulate.
        /// </summary>
        public static event OnFileUploadRequest FileUploadRequested
        {
            #region add Event
            [MethodImpl(MethodImplOptions.NoInlining)]
			add 
			{
                ClientConnections.FileUploadHandler += value;
			}
			#endregion

            #region remove Event
            [MethodImpl(MethodImplOptions.NoInlining)]
			remove 
			{
                ClientConnections.FileUploadHandler -= value;
            }
            #endregion
        }

        /// <summary>
        /// Entry point for a comet request. It sets ClientConnections.AllowReconnect to true on
        /// every call, wraps the current context in a CometAsyncResult that has no callback, and
        /// stops early if TryServeClientPage answers the request. Otherwise it sets Kind and passes
        /// the request on to ClientConnections.HandleClientRequest.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void Handle()
        {
            HttpContext _context = HttpContext.Current;
            ClientConnections.AllowReconnect = true;
            CometAsyncResult p = new CometAsyncResult(_context, (AsyncCallback)null, (object)null);

            if (ClientConnections.TryServeClientPage(p)) return;
            
			String clientId = p.GetParam(IxriLinConstants.PARAM_REQUEST);                    
            // A client retrying with its own id keeps that id as Kind. The ACTION_LISTEN_COMET
            // marker is treated the same as having no id.
            if (clientId != IxriLinConstants.ACTION_LISTEN_COMET && clientId != null)
                p.Kind = clientId;
            else
            {
                // For a request without its own id, Kind comes from the shared counter
                // ClientConnections.LastActivityTicks: increment, read, and reset to 0 once the
                // read value is above 99. Traced on one thread: at 99 it increments to 100, Kind
                // becomes "100" and the counter resets, so the next request gets "1". The
                // increment, read and reset are three separate atomic calls.
                Interlocked.Increment(ref ClientConnections.LastActivityTicks);
                long Lock = Interlocked.Read(ref ClientConnections.LastActivityTicks);
                if (Lock > 99L)
                    Interlocked.Exchange(ref ClientConnections.LastActivityTicks, 0);
                p.Kind = Lock.ToString();
            }
            
			ClientConnections.HandleClientRequest(ref p);
        }

        /// <summary>
        /// The arguments are copied into locals before being passed by ref, so changes
        /// ResponseWriter makes to them never reach the caller.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void SendToClient(string clientId, string message)
        {
            ResponseWriter.SendScript(ref clientId, ref message);
        }

		/// <summary>
		/// Sends to every client registered under the joint and returns how many ids were targeted,
		/// or 0 for an unknown joint. The count is the length of the copied id array, not a figure
		/// reported back by SendToAllArray.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static Int32 SendToJoint(string jointId, string message)
		{
			var clientIds = GetClientIdsByJoint(jointId);
			
            if (clientIds == null) 
			{
				return 0;
			}
			else
			{
                ResponseWriter.SendToAllArray(ref clientIds, message);
				return clientIds.Length;
			}
		}
		
        [MethodImpl(MethodImplOptions.NoInlining)]
		public static void SendToClients(string[] clientIds, string message)
		{
			ResponseWriter.SendToAllArray(ref clientIds, message);
		}
		
        [MethodImpl(MethodImplOptions.NoInlining)]
		public static void SendToAll(string message)
		{
            ResponseWriter.BroadcastToClients(ref message);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string[] GetClientIds()
        {
            string[] clients;
            ClientConnections.GetConnectedClientIds(out clients);
            return clients;
        }

        /// <summary>
        /// A client's joint is read from SessionStore.GetSessionValue, keyed by the client id.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetJointByClientId(string clientId)
        {
            return SessionStore.GetSessionValue(clientId);
        }

		/// <summary>
		/// Unlike the sharded tables, ClientIdsByJoints is locked as a single object. The method
		/// returns a copy of the joint's client ids, or null when the joint has no entry.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string[] GetClientIdsByJoint(string jointId)
		{
			string[] clientIds = null;
            bool Lock = false;
            try
            {
                Monitor.Enter(BufferRegistry.ClientIdsByJoints, ref Lock);
                if (BufferRegistry.ClientIdsByJoints.ContainsKey(jointId))
                {
                    List<string> clients = BufferRegistry.ClientIdsByJoints[jointId];
                    clientIds = clients.ToArray();
                }
            }
			finally
			{
				if (Lock) Monitor.Exit(BufferRegistry.ClientIdsByJoints);
			}
			return clientIds;
		}

        /// <summary>
        /// The value from ResponseWriter.GetActiveRequests, cast to int.
        /// </summary>
        public static int ActiveClientCount
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return (int)ResponseWriter.GetActiveRequests();
            }
        }

        /// <summary>
        /// In chunked mode the client gets Variables.CometRemoveClientMessage as a script, and the
        /// method returns true without knowing the outcome. Otherwise it returns the result of
        /// TryRefreshClient with the forced-exit reason.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool RemoveClient(string clientId)
        {
                if (CometSettings.chunkedMode)
                {
                    SendToClient(clientId, Variables.CometRemoveClientMessage);
                }
                else
                {
                    return ClientConnections.TryRefreshClient(clientId, Variables.ForceExitSessionClose);
                }
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetApplicationPath()
        {
            return HttpRuntime.AppDomainAppPath;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void AddLog(string log)
        {
            CacheManager.WriteLog(log);
        }

        /// <summary>
        /// Static pass-throughs to ScriptLogger for reading, clearing and exporting per-client
        /// script logs.
        /// </summary>
        public class ClientLog
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            public static string[] GetClientLogs(string clientId)
            {
                string[] strLogs;
                ScriptLogger.GetLog(clientId, out strLogs);
                return strLogs;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public static void ClearClientScriptLog(string clientId)
            {
                ScriptLogger.ClearLog(clientId, false);
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public static void Export(string fileLocation, bool eraseAfterExport)
            {
                ScriptLogger.WriteLogFile(fileLocation, eraseAfterExport);
            }
        }

        /// <summary>
        /// Group membership lives in BufferRegistry.AllGroupMembers, an array of shards indexed by
        /// GetGroupBucket. Each shard maps a group name to a Dictionary&lt;string, bool&gt; used as
        /// a set of client ids, whose values are always true. Groups found empty are deleted.
        /// Methods that scan every shard lock one shard at a time, so their result is not one
        /// snapshot across all shards.
        /// </summary>
        public static class Groups
        {
            /// <summary>
            /// Sums the UTF-16 code units of the name and takes the remainder by
            /// EffectiveShardCount, which therefore must be above zero. For example, "ab" sums to
            /// 97 + 98 = 195, which is shard 3 with 16 shards. Names with the same characters in
            /// any order share a shard, and an empty name maps to 0.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal static int GetGroupBucket(ref string _data)
            {
                int Flag = 0;
                int length = _data.Length;
                for (int i = 0; i < length; i++)
                {
                    Flag += _data[i];
                }
                return Flag % CacheManager.EffectiveShardCount();
            }


            [MethodImpl(MethodImplOptions.NoInlining)]
            public static bool GroupHasMembers(string groupName)
            {
                int mod = GetGroupBucket(ref groupName);
                bool Lock = false;
                try
                {
                    Monitor.Enter(BufferRegistry.AllGroupMembers[mod], ref Lock);

                    if (!BufferRegistry.AllGroupMembers[mod].ContainsKey(groupName))
                        return false;

                    // Checking membership also deletes a group entry that has become empty, so
                    // this query can modify the registry.
                    if (BufferRegistry.AllGroupMembers[mod][groupName].Count > 0)
                        return true;
                    else
                    {
                        //Group is empty.
                        BufferRegistry.AllGroupMembers[mod].Remove(groupName);
                        return false;
                    }

                }
                finally
                {
                    if (Lock) Monitor.Exit(BufferRegistry.AllGroupMembers[mod]);
                }

            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public static void PinClientID(string clientId, string groupName)
            {
                int mod = GetGroupBucket(ref groupName);
                bool Lock = false;
                try
                {
                    Monitor.Enter(BufferRegistry.AllGroupMembers[mod], ref Lock);

                    // Creates the group on first use. Assigning true through the indexer makes
                    // pinning the same client twice harmless.
                    if (!BufferRegistry.AllGroupMembers[mod].ContainsKey(groupName))
                        BufferRegistry.AllGroupMembers[mod].Add(groupName, new Dictionary<string, bool>());

                    BufferRegistry.AllGroupMembers[mod][groupName][clientId] = true;

                }
                finally
                {
                    if (Lock) Monitor.Exit(BufferRegistry.AllGroupMembers[mod]);
                }

            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public static void UnpinClient(string clientId, string groupName)
            {
                int mod = GetGroupBucket(ref groupName);
                bool Lock = false;
                try
                {
                    Monitor.Enter(BufferRegistry.AllGroupMembers[mod], ref Lock);

                    if (!BufferRegistry.AllGroupMembers[mod].ContainsKey(groupName))
                        return;

                    // Removing an id that is not in the group does nothing. The group entry is
                    // dropped as soon as it has no members left.
                    BufferRegistry.AllGroupMembers[mod][groupName].Remove(clientId);
                    if (BufferRegistry.AllGroupMembers[mod][groupName].Count == 0)
                        BufferRegistry.AllGroupMembers[mod].Remove(groupName);

                }
                finally
                {
                    if (Lock) Monitor.Exit(BufferRegistry.AllGroupMembers[mod]);
                }
            }

            /// <summary>
            /// Removes the client from every group in every shard. Deleting a key from the Keys
            /// collection while a foreach runs over it would invalidate the enumerator, so after
            /// removing an emptied group the scan breaks out and starts over. Repeated Remove calls
            /// on the inner sets during a restart are harmless.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            public static void UnpinClient(string clientId)
            {
                for (int mod = 0; mod < CacheManager.EffectiveShardCount(); mod++)
                {
                    bool Lock = false;
                    try
                    {
                        Monitor.Enter(BufferRegistry.AllGroupMembers[mod], ref Lock);
                        bool restart = true;
                        while (restart)
                        {
                            restart = false;
                            foreach (string groupName in BufferRegistry.AllGroupMembers[mod].Keys)
                            {
                                BufferRegistry.AllGroupMembers[mod][groupName].Remove(clientId);
                                if (BufferRegistry.AllGroupMembers[mod][groupName].Count == 0)
                                {
                                    BufferRegistry.AllGroupMembers[mod].Remove(groupName);
                                    restart = true;
                                    break;
                                }
                            }
                        }
                    }
                    finally
                    {
                        if (Lock) Monitor.Exit(BufferRegistry.AllGroupMembers[mod]);
                    }
                }
            }

            /// <summary>
            /// The session's client ids are fetched before the shard lock is taken. An unknown
            /// session makes GetClientIdsBySessionId throw, and nothing is pinned.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            public static void PinSessionMembers(string sessionId, string groupName)
            {
                int mod = GetGroupBucket(ref groupName);
                List<string> idList = CometWorker.GetClientIdsBySessionId(sessionId);
                bool Lock = false;
                try
                {
                    Monitor.Enter(BufferRegistry.AllGroupMembers[mod], ref Lock);

                    if (!BufferRegistry.AllGroupMembers[mod].ContainsKey(groupName))
                        BufferRegistry.AllGroupMembers[mod].Add(groupName, new Dictionary<string, bool>());

                    foreach (string id in idList)
                        BufferRegistry.AllGroupMembers[mod][groupName][id] = true;
                }
                finally
                {
                    if (Lock) Monitor.Exit(BufferRegistry.AllGroupMembers[mod]);
                }
                // The list is the fresh copy returned by GetClientIdsBySessionId and is not
                // shared, so clearing it affects nothing else.
                idList.Clear();
            }

            /// <summary>
            /// Removes each of the session's clients from one group, then deletes the group if that
            /// left it empty. An unknown group returns early, and the finally block still releases
            /// the lock.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            public static void UnpinSessionMembers(string sessionId, string groupName)
            {
                int mod = GetGroupBucket(ref groupName);
                List<string> idList = CometWorker.GetClientIdsBySessionId(sessionId);
                bool Lock = false;
                try
                {
                    Monitor.Enter(BufferRegistry.AllGroupMembers[mod], ref Lock);
                    if (!BufferRegistry.AllGroupMembers[mod].ContainsKey(groupName))
                        return;

                    foreach (string id in idList)
                        BufferRegistry.AllGroupMembers[mod][groupName].Remove(id);

                    if (BufferRegistry.AllGroupMembers[mod][groupName].Count == 0)
                        BufferRegistry.AllGroupMembers[mod].Remove(groupName);
                    
                }
                finally
                {
                    if (Lock) Monitor.Exit(BufferRegistry.AllGroupMembers[mod]);
                }

                idList.Clear();
            }

            /// <summary>
            /// Removes every client of the session from every group, using the same
            /// break-and-restart scan as UnpinClient(clientId). For each id the restart loop runs
            /// until a full pass over the keys completes without deleting a group.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            public static void UnpinSessionMembers(string sessionId)
            {
                List<string> idList = CometWorker.GetClientIdsBySessionId(sessionId);

                for (int mod = 0; mod < CacheManager.EffectiveShardCount(); mod++)
                {
                    bool Lock = false;
                    try
                    {
                        Monitor.Enter(BufferRegistry.AllGroupMembers[mod], ref Lock);

                        foreach (string id in idList)
                        {
                            bool restart = true;
                            while (restart)
                            {
                                restart = false;
                                foreach (string groupName in BufferRegistry.AllGroupMembers[mod].Keys)
                                {
                                    BufferRegistry.AllGroupMembers[mod][groupName].Remove(id);
                                    if (BufferRegistry.AllGroupMembers[mod][groupName].Count == 0)
                                    {
                                        BufferRegistry.AllGroupMembers[mod].Remove(groupName);
                                        restart = true;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                    finally
                    {
                        if (Lock) Monitor.Exit(BufferRegistry.AllGroupMembers[mod]);
                    }
                }

                idList.Clear();
            }

            /// <summary>
            /// Returns a copy of the group's member ids, or an empty list when the group does not
            /// exist.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            public static List<string> GetClientIDs(string groupName)
            {
                int mod = GetGroupBucket(ref groupName);

                List<string> client_ids = new List<string>();
                Dictionary<string, bool> dic;

                bool Lock = false;
                try
                {
                    Monitor.Enter(BufferRegistry.AllGroupMembers[mod], ref Lock);
                    BufferRegistry.AllGroupMembers[mod].TryGetValue(groupName, out dic);
                    if (dic != null)
                        client_ids.AddRange(dic.Keys);
                }
                finally
                {
                    if (Lock) Monitor.Exit(BufferRegistry.AllGroupMembers[mod]);
                }

                return client_ids;
            }

            /// <summary>
            /// Scans every shard, because a client's groups can sit in any of them.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            public static List<string> GetClientGroups(string clientId)
            {
                List<string> groups = new List<string>();
                int mod;
                for (mod = 0; mod < CacheManager.EffectiveShardCount(); mod++)
                {
                    bool Lock = false;
                    try
                    {
                        Monitor.Enter(BufferRegistry.AllGroupMembers[mod], ref Lock);
                        foreach (string gname in BufferRegistry.AllGroupMembers[mod].Keys)
                        {
                            if (BufferRegistry.AllGroupMembers[mod][gname].ContainsKey(clientId))
                                groups.Add(gname);
                        }
                    }
                    finally
                    {
                        if (Lock) Monitor.Exit(BufferRegistry.AllGroupMembers[mod]);
                    }
                }

                return groups;
            }

            /// <summary>
            /// Returns only the groups that contain every client of the session. It counts, per
            /// group, how many of the session's ids are members and keeps the groups whose count
            /// equals the number of ids. With ids a and b, a group holding both counts 2 and is
            /// kept, while a group holding only a counts 1 and is dropped.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            public static List<string> GetSessionGroups(string sessionId)
            {
                Dictionary<string, int> groups = new Dictionary<string, int>();
                List<string> idList = CometWorker.GetClientIdsBySessionId(sessionId);
                int mod;
                for (mod = 0; mod < CacheManager.EffectiveShardCount(); mod++)
                {
                    bool Lock = false;
                    try
                    {
                        Monitor.Enter(BufferRegistry.AllGroupMembers[mod], ref Lock);
                        foreach (string clientId in idList)
                        {
                            foreach (string gname in BufferRegistry.AllGroupMembers[mod].Keys)
                            {
                                if (BufferRegistry.AllGroupMembers[mod][gname].ContainsKey(clientId))
                                {
                                    if (groups.ContainsKey(gname))
                                        groups[gname]++;
                                    else
                                        groups.Add(gname, 1);
                                }
                            }
                        }
                    }
                    finally
                    {
                        if (Lock) Monitor.Exit(BufferRegistry.AllGroupMembers[mod]);
                    }
                }
                int totalIdCount = idList.Count;
                // The idList copy is reused as the result list once its count has been saved.
                idList.Clear();
                foreach (string gname in groups.Keys)
                {
                    if (groups[gname] == totalIdCount)
                        idList.Add(gname);
                }
                return idList;
            }

            /// <summary>
            /// Drops the group entry and its member set in one step. Members receive no message.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            public static void Clear(string groupName)
            {
                int mod = GetGroupBucket(ref groupName);

                bool Lock = false;
                try
                {
                    Monitor.Enter(BufferRegistry.AllGroupMembers[mod], ref Lock);
                    BufferRegistry.AllGroupMembers[mod].Remove(groupName);
                }
                finally
                {
                    if (Lock) Monitor.Exit(BufferRegistry.AllGroupMembers[mod]);
                }


            }

            /// <summary>
            /// Copies the member ids under the shard lock and sends after releasing it, so the send
            /// never holds the shard. An unknown group returns inside the try, and the finally
            /// block still unlocks.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            public static void Send(string groupName, string message)
            {
                int mod = GetGroupBucket(ref groupName);
                List<string> cIds = new List<string>();

                bool Lock = false;
                try
                {
                    Monitor.Enter(BufferRegistry.AllGroupMembers[mod], ref Lock);
                    if (BufferRegistry.AllGroupMembers[mod].ContainsKey(groupName))
                        cIds.AddRange(BufferRegistry.AllGroupMembers[mod][groupName].Keys);
                    else
                        return;
                }
                finally
                {
                    if (Lock) Monitor.Exit(BufferRegistry.AllGroupMembers[mod]);
                }
                if (cIds.Count > 0)
                    ResponseWriter.SendToAllList(ref cIds, message);

            }

            /// <summary>
            /// Sends Variables.Group_KickMessage to every member and then refreshes each one with
            /// the forced-exit reason. The group's own membership entry is left as it is.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            public static void Kick(string groupName)
            {
                List<string> cIds = new List<string>();
                int mod = GetGroupBucket(ref groupName);

                bool Lock = false;
                try
                {
                    Monitor.Enter(BufferRegistry.AllGroupMembers[mod], ref Lock);
                    if (BufferRegistry.AllGroupMembers[mod].ContainsKey(groupName))
                        cIds.AddRange(BufferRegistry.AllGroupMembers[mod][groupName].Keys);
                }
                finally
                {
                    if (Lock) Monitor.Exit(BufferRegistry.AllGroupMembers[mod]);
                }

                if (cIds.Count > 0)
                {
                    ResponseWriter.SendToAllList(ref cIds, Variables.Group_KickMessage);

                    foreach (string s in cIds)
                        ClientConnections.TryRefreshClient(s, Variables.ForceExitSessionClose);
                }
            }
        }
		#endregion
	}

#endregion
}
