/*
 * Keeps live WebSocket pipelines in a fixed list of shard dictionaries that map client id to sub
 * id to pipeline, and each shard dictionary serves as the lock for everything beneath it. Start
 * creates the listener once, wires HandleRegister and HandleSubscribe as its data and ping
 * handlers, and starts it on a pool thread. HandleRegister parses the path "/clientId/subId",
 * files the pipeline and flushes waiting output; HandleDisconnect, installed as the close handler,
 * goes through RemoveClient. TrySend and SendToGroup push transformed text to stored pipelines,
 * and Unregister and RemoveClient drop entries and may refresh the client.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading;
using AsyncRequests;
using BucketIndexing;
using CacheManagement;
using ClientSessions;
using Codec;
using Comet;
using Messages;
using OutputBuffers;
using Registries;
using bh;

namespace Hub {

    /// <summary>
    /// Keeps the WebSocket connections of the clients, grouped by client id and bucket
    /// </summary>
    internal static class CometHub {

        internal static CometServer2                  Listener;
        internal static object                        SyncRoot;
        internal static bool                          IsStarted;
        /// <summary>
        /// One close-handler delegate per shard, each pointing at HandleDisconnect; HandleRegister
        /// picks one by the client's channel id.
        /// </summary>
        internal static List<ConnectionEvent>         Handlers;
        /// <summary>
        /// Outer index is the shard; a shard dictionary is locked before reading or changing it or
        /// its inner per-client dictionaries.
        /// </summary>
        internal static List<Dictionary<string, Dictionary<string, RequestPipeline>>> Buckets;

        static CometHub()
        {
            Listener  = null;
            SyncRoot  = "dummy";
            IsStarted = false;
            Buckets   = new List<Dictionary<string, Dictionary<string, RequestPipeline>>>();
            Handlers  = new List<ConnectionEvent>();
            // Both lists get exactly EffectiveShardCount entries here and are not resized in this
            // class, so every shard index used later must be below that count.
            for (int l_iIndex = 0; l_iIndex < CacheManager.EffectiveShardCount(); l_iIndex++)
            {
                Handlers.Add(new ConnectionEvent(HandleDisconnect));
                Buckets.Add(new Dictionary<string, Dictionary<string, RequestPipeline>>());
            }
        }

        /// <summary>
        /// Runs on the pool thread queued by Start, so Start returns before the listener starts;
        /// the one-second wait happens on that thread.
        /// </summary>
        private static void StartListener(object aState)
        {
            Thread.Sleep(1000);
            Listener.Start();
        }

        /// <summary>
        /// Starts the server for the WebSockets
        /// </summary>
        internal static void Start() 
        {
            lock (SyncRoot)
            {
                // Only the first caller gets past this lock; the flag stays true even if a later
                // step returns early or throws, so Start does not try again.
                if (IsStarted) return;
                IsStarted = true;
            }

            // A configured address of IPAddress.None leaves the listener uncreated, and every
            // method that checks Listener then returns early.
            if (IxriLin.Comet.CometSettings.socketServerIp.Equals(IPAddress.None)) return;
            if (Listener != null) return;

            try
            {
                Listener             = new CometServer2(IxriLin.Comet.CometSettings.socketPort, IxriLin.Comet.CometSettings.socketServerIp);
                Listener.SubscriptionId = IxriLin.Comet.CometSettings.socketOrigin;
                Listener.DataHandler = new ConnectionEvent(HandleRegister);
                Listener.PingHandler = new ConnectionEvent(HandleSubscribe);
                ThreadPool.QueueUserWorkItem(new WaitCallback(StartListener));
            }
            catch
            {
                // A partly built listener is stopped, with any error from Stop ignored, and
                // cleared so the rest of the class sees no listener before the exception is
                // thrown.
                if (Listener != null)
                {
                    try
                    {
                        Listener.Stop();
                    }
                    catch
                    {}
                    Listener = null;
                }

                throw new Exception("Creation of WebSocket listener faild - IP: " + IxriLin.Comet.CometSettings.socketServerIp.ToString() + ":" + IxriLin.Comet.CometSettings.socketPort.ToString());
            }
        }

        /// <summary>
        /// Passes a message received from a client on to the client script handling
        /// </summary>
        internal static void HandleSubscribe(RequestPipeline aPipeline)
        {
            if (aPipeline.Packet == null)
                return;

            if (aPipeline.GetTransport().RequestPath == "")
            {
                aPipeline.Close();
                return;
            }

            string   l_sPath   = aPipeline.GetTransport().RequestPath;
            // A leading slash makes the first part empty, so "/abc12/chat" splits into "",
            // "abc12", "chat": part 1 is the client id and part 2 the kind, and fewer than three
            // parts closes the pipeline.
            string[] l_sParts  = l_sPath.Split(new char[] { '/' });
            if (l_sParts.Length < 3)
            {
                aPipeline.Close();
                return;
            }

            string l_sClientId = l_sParts[1];
            string l_sKind     = l_sParts[2];
            // An empty client id returns without closing, unlike the path checks above.
            if (string.IsNullOrEmpty(l_sClientId))
                return;

            string l_sMessage  = aPipeline.Packet.ToString();
            // Messages not starting with the string-table entry 22426 are dropped; Substring(1)
            // then removes exactly one leading character.
            if (!l_sMessage.StartsWith(StringTable.Get(22426)))
                return;
            l_sMessage = l_sMessage.Substring(1);

            // The result has no callback or state and is marked flushed and closed before being
            // passed by reference to SendClientScript along with the stripped message.
            CometAsyncResult l_oResult = new CometAsyncResult(aPipeline, (AsyncCallback)null, (object)null);
            l_oResult.IsFlushed = true;
            l_oResult.SetChannel(l_sClientId);
            l_oResult.Reply     = l_sMessage;
            l_oResult.IsPosted  = false;
            l_oResult.Kind      = l_sKind;
            l_oResult.Label     = aPipeline.ProtocolName;
            l_oResult.IsClosed  = true;
            ClientConnections.SendClientScript(ref l_oResult, true, ref l_sMessage);
        }

        /// <summary>
        /// Removes the connection of a client when its socket is closed
        /// </summary>
        internal static void HandleDisconnect(RequestPipeline aPipeline)
        {
            // Unparsable paths return silently here; nothing was filed for them by HandleRegister.
            if (aPipeline.GetTransport().RequestPath == "")
                return;

            string   l_sPath  = aPipeline.GetTransport().RequestPath;
            string[] l_sParts = l_sPath.Split(new char[] { '/' });
            if (l_sParts.Length < 3)
                return;

            // Passes false so RemoveClient does not call Close on this pipeline.
            RemoveClient(l_sParts[1], l_sParts[2], false);
        }

        /// <summary>
        /// Sends a message to a single connection of a client
        /// </summary>
        internal static bool TrySend(string aClientId, string aSubId, ref string aMessage)
        {
            if (Listener == null)
                return false;

            int l_iBucket = CacheBuckets.GetBucketIndex(aClientId);
            lock (Buckets[l_iBucket])
            {
                Dictionary<string, RequestPipeline> l_oConnections = null;
                Buckets[l_iBucket].TryGetValue(aClientId, out l_oConnections);
                // False means no listener or no entry for the client.
                if (l_oConnections == null)
                    return false;

                // True is still returned when the client exists but this sub id does not, so the
                // result reports only that the client is known.
                if (l_oConnections.ContainsKey(aSubId))
                {
                    RequestPipeline l_oPipeline = l_oConnections[aSubId];
                    string l_sText = aMessage;
                    // Text is transformed per sub id, and the send happens while the shard lock is
                    // held.
                    l_sText = CometScriptBuilder.TransformScriptString(aSubId, l_sText, false);
                    l_oPipeline.SendText(l_sText, false, false);
                }
            }
            return true;
        }

        /// <summary>
        /// Sends a message to all connections of a client
        /// </summary>
        internal static bool SendToGroup(string aClientId, ref string aMessage)
        {
            if (Listener == null)
                return false;

            int l_iBucket = CacheBuckets.GetBucketIndex(aClientId);
            lock (Buckets[l_iBucket])
            {
                Dictionary<string, RequestPipeline> l_oConnections = null;
                Buckets[l_iBucket].TryGetValue(aClientId, out l_oConnections);
                if (l_oConnections == null)
                    return false;

                // Each connection gets its own transformed copy; all sends run inside the shard
                // lock, so a slow send delays every other operation on that shard.
                foreach (string l_sSubId in l_oConnections.Keys)
                {
                    RequestPipeline l_oPipeline = l_oConnections[l_sSubId];
                    string l_sText = aMessage;
                    l_sText = CometScriptBuilder.TransformScriptString(l_sSubId, l_sText, false);
                    l_oPipeline.SendText(l_sText, false, false);
                }
            }
            return true;
        }

        /// <summary>
        /// Registers a new connection of a client and sends the output waiting for it
        /// </summary>
        internal static void HandleRegister(RequestPipeline aPipeline)
        {
            if (aPipeline.GetTransport().RequestPath == "")
            {
                aPipeline.Close();
                return;
            }

            string   l_sPath   = aPipeline.GetTransport().RequestPath;
            string[] l_sParts  = l_sPath.Split(new char[] { '/' });
            if (l_sParts.Length < 3)
            {
                aPipeline.Close();
                return;
            }

            string l_sClientId = l_sParts[1];
            string l_sSubId    = l_sParts[2];
            // The client id needs at least five characters with digits at positions 3 and 4, so
            // "abc12" passes and "abcd1" closes the pipeline.
            if (l_sClientId.Length < 5 || !char.IsDigit(l_sClientId, 3) || !char.IsDigit(l_sClientId, 4))
            {
                aPipeline.Close();
                return;
            }

            CometAsyncResult l_oResult = new CometAsyncResult();
            l_oResult.SetChannel(l_sClientId);
            aPipeline.Description = l_sClientId;
            // SetChannel fills ChannelId, which picks both the close handler and the shard below;
            // the other methods find shards with CacheBuckets.GetBucketIndex, so both must yield
            // the same index for this client to be found.
            aPipeline.SetCloseHandler(Handlers[l_oResult.ChannelId]);

            lock (Buckets[l_oResult.ChannelId])
            {
                Dictionary<string, Dictionary<string, RequestPipeline>> l_oBucket = Buckets[l_oResult.ChannelId];
                if (l_oBucket.ContainsKey(l_sClientId))
                {
                    // Registering an existing sub id again replaces the stored pipeline without
                    // closing the old one.
                    if (l_oBucket[l_sClientId].ContainsKey(l_sSubId))
                        l_oBucket[l_sClientId][l_sSubId] = aPipeline;
                    else
                        l_oBucket[l_sClientId].Add(l_sSubId, aPipeline);
                }
                else
                {
                    l_oBucket.Add(l_sClientId, new Dictionary<string, RequestPipeline>());
                    l_oBucket[l_sClientId].Add(l_sSubId, aPipeline);
                }
            }

            string l_sOutput    = null;
            bool   l_bConsumed  = false;
            // Runs after the pipeline is filed, so SendToGroup reaches the new connection along
            // with any others of the client; output is sent only when the read succeeds and
            // returns text.
            if (OutputBufferStore.ReadAndConsume(ref l_oResult, out l_sOutput, true, ref l_bConsumed) && l_sOutput != null)
                SendToGroup(l_sClientId, ref l_sOutput);
        }

        /// <summary>
        /// Checks whether a client (or one of its connections) is registered
        /// </summary>
        internal static bool IsRegistered(string aClientId, string aSubId)
        {
            int l_iBucket = CacheBuckets.GetBucketIndex(aClientId);
            lock (Buckets[l_iBucket])
            {
                if (Buckets[l_iBucket].ContainsKey(aClientId))
                {
                    // The sub id equal to string-table entry 22432 matches any registered client
                    // whatever its connections.
                    if (aSubId == StringTable.Get(22432))
                        return true;
                    return Buckets[l_iBucket][aClientId].ContainsKey(aSubId);
                }
            }
            return false;
        }

        /// <summary>
        /// Closes and removes a single connection of a client
        /// </summary>
        internal static void Unregister(string aClientId, string aSubId)
        {
            // The sub id equal to string-table entry 22438 is ignored.
            if (aSubId == StringTable.Get(22438))
                return;
            if (Listener == null)
                return;

            int l_iBucket = CacheBuckets.GetBucketIndex(aClientId);
            lock (Buckets[l_iBucket])
            {
                if (Buckets[l_iBucket].ContainsKey(aClientId))
                {
                    RequestPipeline l_oPipeline = null;
                    Buckets[l_iBucket][aClientId].TryGetValue(aSubId, out l_oPipeline);
                    if (l_oPipeline != null)
                    {
                        // The pipeline is closed before removal, and a client left with no
                        // connections is removed so ContainsKey reflects only clients with live
                        // entries.
                        l_oPipeline.Close();
                        Buckets[l_iBucket][aClientId].Remove(aSubId);
                        if (Buckets[l_iBucket][aClientId].Count == 0)
                            Buckets[l_iBucket].Remove(aClientId);
                    }
                }
            }
        }

        /// <summary>
        /// Removes a connection, or all connections, of a client and refreshes the client state
        /// </summary>
        internal static void RemoveClient(string aClientId, string aSubId, bool abClose)
        {
            if (Listener == null)
                return;

            int  l_iBucket  = CacheBuckets.GetBucketIndex(aClientId);
            bool l_bRemoved = false;
            Dictionary<string, RequestPipeline> l_oConnections = null;

            lock (Buckets[l_iBucket])
            {
                if (Buckets[l_iBucket].ContainsKey(aClientId))
                {
                    // Any sub id other than string-table entry 22444 removes one connection; that
                    // entry removes all connections of the client.
                    if (aSubId != StringTable.Get(22444))
                    {
                        RequestPipeline l_oPipeline = null;
                        Buckets[l_iBucket][aClientId].TryGetValue(aSubId, out l_oPipeline);
                        l_bRemoved = l_oPipeline != null;
                        // The entry is removed whenever it exists, but Close is called only when
                        // abClose is true.
                        if (abClose && l_oPipeline != null)
                            l_oPipeline.Close();
                        if (l_bRemoved)
                        {
                            Buckets[l_iBucket][aClientId].Remove(aSubId);
                            if (Buckets[l_iBucket][aClientId].Count == 0)
                                Buckets[l_iBucket].Remove(aClientId);
                        }
                    }
                    else
                    {
                        Buckets[l_iBucket].TryGetValue(aClientId, out l_oConnections);
                        if (l_oConnections != null)
                        {
                            foreach (RequestPipeline l_oPipeline in l_oConnections.Values)
                            {
                                try
                                {
                                    // Each pipeline is sent string-table entry 22450 first; a
                                    // failed send is ignored so Close still runs.
                                    l_oPipeline.SendText(StringTable.Get(22450), false, false);
                                }
                                catch
                                {}
                                l_oPipeline.Close();
                            }
                        }
                        Buckets[l_iBucket].Remove(aClientId);
                    }
                }
            }

            // Only the remove-all branch sets l_oConnections, so after the lock is released each
            // former sub id is refreshed and the method returns.
            if (l_oConnections != null)
            {
                foreach (string l_sSubId in l_oConnections.Keys)
                    ClientConnections.TryRefreshClient(aClientId, l_sSubId);
                return;
            }

            if (l_bRemoved)
            {
                bool l_bRefresh = true;
                int  l_iIndex   = CacheBuckets.GetBucketIndex(aClientId);
                // For a single removal with a sub id other than string-table entry 22486, the
                // client status decides whether to refresh.
                if (l_iIndex >= 0 && aSubId != StringTable.Get(22486))
                {
                    // Statuses are sharded with the same bucket index, and that shard is locked
                    // while its entry is read and changed.
                    lock (BufferRegistry.ClientStatuses[l_iIndex])
                    {
                        try
                        {
                            // A missing client or sub id throws KeyNotFoundException, which is
                            // caught, leaving l_bRefresh true.
                            DateTime l_dtLastOperation = BufferRegistry.ClientStatuses[l_iIndex][aClientId].uniqueIds[aSubId].lastOperation;
                            // A last operation within ConnectionLostTimeout milliseconds of now
                            // suppresses the refresh.
                            if ((DateTime.Now - l_dtLastOperation).TotalMilliseconds < IxriLin.Comet.CometSettings.ConnectionLostTimeout)
                            {
                                l_bRefresh = false;
                            }
                            else
                            {
                                // Otherwise the time is moved to ListenerTimeout milliseconds
                                // before now, e.g. 30000 gives 30 s ago, and no refresh is made
                                // here either.
                                BufferRegistry.ClientStatuses[l_iIndex][aClientId].uniqueIds[aSubId].lastOperation =
                                        DateTime.Now.AddMilliseconds((double)(-1 * IxriLin.Comet.CometSettings.ListenerTimeout));
                                l_bRefresh = false;
                            }
                        }
                        catch
                        {}
                    }
                }
                else if (aSubId == StringTable.Get(22492))
                {
                    l_bRefresh = false;
                }

                // Reached with true only when the status lookup threw or the index was negative.
                if (l_bRefresh)
                    ClientConnections.TryRefreshClient(aClientId, aSubId);
            }
        }
    }
}
