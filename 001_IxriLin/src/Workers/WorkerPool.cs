/*
 * Runs background worker threads that serve long-poll listeners shard by shard. On each pass a
 * thread takes the next shard index from a shared queue and, at intervals, unregisters connections
 * idle too long. It drains that shard's hidden redirects into one string and walks the shard's
 * active listeners to answer, drop or buffer each one. It then merges listeners registered since
 * the last pass into the active set. The shard goes back to the end of the queue, so threads visit
 * shards in turn and a shard out of the queue is handled by one thread only. Loops end when
 * ResponseWriter.IsStopping is set.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using IxriLin.Comet;
using AsyncRequests;
using Registries;
using CacheManagement;
using ClientSessions;
using ClientWriter;
using Hub;

namespace Workers
{
    /// <summary>
    /// WorkerPool
    /// </summary>    
    class WorkerPool
    {
        /// <summary>
        /// Started worker threads; also the lock that lets Start add only the missing ones.
        /// </summary>
        internal static List<Thread> Threads = new List<Thread>();
        /// <summary>
        /// Time of each shard's last idle cleanup; entries start at DateTime.MinValue, so the first
        /// visit to a shard always cleans.
        /// </summary>
        private static DateTime[] CycleStart;
        /// <summary>
        /// Shard indexes waiting to be processed; a thread removes one, works on it and enqueues it
        /// again, so each index is in the queue at most once at any time.
        /// </summary>
        private static Queue<Int32> Distribution = new Queue<Int32>();

        /// <summary>
        /// Fills the queue with 0 to EffectiveShardCount() - 1, e.g. 0, 1, 2, 3 for a count of 4,
        /// and sizes CycleStart to match.
        /// </summary>
        static WorkerPool()
        {
            int index;
            lock (Distribution)
            {
                for (index = 0; index < CacheManager.EffectiveShardCount(); index++)
                {
                    Distribution.Enqueue(index);
                }
            }
            CycleStart = new DateTime[CacheManager.EffectiveShardCount()];
        }
        
        /// <summary>
        /// Starts one worker loop for each shard count unit, once.
        /// </summary>
        internal static void Start()
        {
            // Counting from Threads.Count means a repeated call starts only threads still missing
            // up to ShardCount(); with 4 running and a count of 4, nothing starts.
            lock (Threads)
            {
                for (int i = Threads.Count; i < CacheManager.ShardCount(); i++)
                {
                    Thread thread = new Thread(RunWorkerLoop);
                    thread.IsBackground = true;
                    Threads.Add(thread);
                    thread.Start(i);
                }
            }
        }

        internal static void LogMessage(string mess)
        {
        }
        
        internal static void RunWorkerLoop(Object index)
        {
            Int32 shard;
            Dictionary<String, List<CometAsyncResult>> WorkerRegistry;
            Dictionary<String, String> Redirect;
            Dictionary<String, ClientCodeStatus> WorkerStatuses;
            ClientCodeStatus sampleStatus;
            String associatedCode;
            String Output;
            while(true)
            {
                if (ResponseWriter.IsStopping)
                {
                    break;
                }
                // Distribution is locked only for the dequeue; the shard itself is processed
                // without holding it.
                lock (Distribution) { shard = Distribution.Dequeue(); }
                // WorkerRegistry stays null when the shard has no entry in ActiveListeners, and
                // then the listener walk and the merge below are skipped.
                lock (BufferRegistry.ActiveListeners) { BufferRegistry.ActiveListeners.TryGetValue(shard, out WorkerRegistry); }
                // Idle cleanup runs at most once per 7500 ms per shard, measured from CycleStart.
                if ((DateTime.Now - CycleStart[shard]).TotalMilliseconds > 7500)
                {
                    Redirect = new Dictionary<string, string>();
                    DateTime EachLoopStart;
                    DateTime LastSeenDate;
                    
                    EachLoopStart = DateTime.Now;
                    #region **Initial cleanning**
                    // A connection counts as lost when its last operation is older than both
                    // timeouts added together; with 10000 and 20000 ms, that is any connection
                    // idle for more than 30 s.
                    LastSeenDate = EachLoopStart.AddMilliseconds((-1*(CometSettings.ConnectionLostTimeout + CometSettings.ListenerTimeout)));
                    // Lost connections are only collected while the status lock is held;
                    // UnregisterClient runs afterwards, outside that lock and outside the loop
                    // over the statuses.
                    lock (BufferRegistry.ClientStatuses[shard])
                    {
                        WorkerStatuses = BufferRegistry.ClientStatuses[shard];
                        foreach (String clientId in WorkerStatuses.Keys)
                        {
                            sampleStatus = WorkerStatuses[clientId];
                            foreach (String connectionId in sampleStatus.uniqueIds.Keys)
                            {
                                if (sampleStatus.uniqueIds[connectionId].lastOperation < LastSeenDate)
                                {
                                    // Keyed by connection id, so each lost connection is
                                    // unregistered once, with the client id that owns it.
                                    Redirect[connectionId] = clientId;
                                }
                            }
                        }
                    }
                    foreach (String connectionId in Redirect.Keys)
                    {
                        associatedCode = Redirect[connectionId];
                        WorkerPool.LogMessage("Logout from " + associatedCode + " for ID");
                        ClientConnections.UnregisterClient(associatedCode, connectionId);
                    }
                    // Set after unregistering, so the next cleanup of this shard waits another
                    // 7500 ms.
                    CycleStart[shard] = DateTime.Now;
                    #endregion
                }
                #region *First we collect Redirctions*
                Output = string.Empty;
                // With listeners present, every queued hidden redirect is dequeued and
                // concatenated in order into Output; without them, the queue is cleared and its
                // redirects are dropped.
                lock (BufferRegistry.HiddenRedirects[shard])
                {
                    if (WorkerRegistry != null)
                    {
                        StringBuilder HR = new StringBuilder();
                        /* While has Hidden Redirect(s) not sent */
                        while (BufferRegistry.HiddenRedirects[shard].Count > 0)
                        {
                            HR.Append(BufferRegistry.HiddenRedirects[shard].Dequeue());
                        }
                        if (HR.Length > 0)
                        {
                            Output = HR.ToString();
                        }
                    }
                    else BufferRegistry.HiddenRedirects[shard].Clear();
                }
                #endregion
                #region **trying to answer listeners**
                if (WorkerRegistry != null)
                {
                    #region Cleanning
                    // The registry lock is held for the whole walk; new listeners are not added
                    // here but collected in NewListeners and merged after it.
                    lock (WorkerRegistry)
                    {
                        /* Check each clientId ...*/
                        foreach (String clientId in WorkerRegistry.Keys)
                        {
                            if (ResponseWriter.IsStopping)
                                break;
                            var ListenersCount = WorkerRegistry[clientId].Count;
                            // Counts listeners that still hold a context and are not marked None;
                            // the count is decremented per answered listener and passed as its
                            // index.
                            var ListenersContainErrorCount = 0;
                            for (var i = ListenersCount - 1; i >= 0; i--)
                            {
                                var listener = WorkerRegistry[clientId][i];
                                if (listener.Context != null && listener.Mode != ClientConnections.RouteResult.None)
                                    ListenersContainErrorCount += 1;
                            }
                            /* Go through all cached values and collect in Output */
                            for (var j = ListenersCount - 1; j >= 0; j--)
                            {
                                // Entries are visited from the end, so RemoveAt(j) does not shift
                                // entries still to be visited.
                                var listener = WorkerRegistry[clientId][j];
                                // When stopping mid-walk the thread returns at once, without
                                // enqueueing its shard again.
                                if (ResponseWriter.IsStopping)
                                    return;
                                #region Remove listeners that no behaviors
                                // Listeners marked None are removed and completed without sending
                                // anything.
                                if (listener.Mode == ClientConnections.RouteResult.None)
                                {
                                    WorkerRegistry[clientId].RemoveAt(j);
                                    listener.Complete();
                                    WorkerPool.LogMessage("Remove listener for " + clientId + " by NONE");
                                }
                                #endregion
                                else if (listener.Context != null || listener.Separator != null)
                                {
                                    /* When this client was answered */
                                    ClientConnections.RouteResult correspondingType = ClientConnections.RouteResult.Undefined;
                                    #region HiddenRedirect
                                    // Listeners with a context or a separator are answered here,
                                    // but only when they have no Format. Their pending buffer goes
                                    // in front of Output and is then cleared. With a Format set,
                                    // correspondingType stays Undefined and the listener is left
                                    // in place.
                                    if (listener.Format == null)
                                    {
                                        var sentCache = Output;
                                        if (listener.Buffer.Length > 0)
                                        {
                                            sentCache = listener.Buffer + sentCache;
                                            listener.Buffer.Remove(0, listener.Buffer.Length);
                                        }
                                        if (listener.Separator != null)
                                        {
                                            // Separator listeners always get index 0. Others get
                                            // the pre-decremented count: with three counted
                                            // listeners, the first one reached gets 2, then 1,
                                            // then 0.
                                            ClientConnections.ResolveClientResponse(ref listener, out correspondingType, false, 0, ref sentCache);
                                        }
                                        else
                                        {
                                            /* Count back the number correpsonds to this iteration*/
                                            ClientConnections.ResolveClientResponse(ref listener, out correspondingType, false, --ListenersContainErrorCount, ref sentCache);
                                        }
                                    }
                                    // The resolved type replaces the listener's previous Mode.
                                    listener.Mode = correspondingType;
                                    #endregion
                                    if (correspondingType != ClientConnections.RouteResult.Undefined)
                                    {
                                        #region Cleanup IDs hat do not receive any thing
                                        // Backdating lastOperation by ListenerTimeout means the
                                        // first cleanup run after ConnectionLostTimeout more
                                        // milliseconds with no new operation unregisters this
                                        // connection, since the cutoff there is now minus both
                                        // timeouts.
                                        if (listener.Mode == ClientConnections.RouteResult.None)
                                        {
                                            lock (BufferRegistry.ClientStatuses[shard])
                                            {
                                                if (BufferRegistry.ClientStatuses[shard].ContainsKey(clientId) && BufferRegistry.ClientStatuses[shard][clientId].uniqueIds.ContainsKey(listener.Kind))
                                                {
                                                    ClientStatus status = BufferRegistry.ClientStatuses[shard][clientId].uniqueIds[listener.Kind];
                                                    status.lastOperation = DateTime.Now.AddMilliseconds(-1 * CometSettings.ListenerTimeout);
                                                }
                                            }
                                            listener.IsEnabled = false;
                                        }
                                        #endregion 
                                        else if (listener.Context != null)
                                        {
                                            listener.IsEnabled = true;
                                            // When it is the only listener for the client it is
                                            // completed but kept in the list with a null Context,
                                            // so a new listener can take over its buffer.
                                            if (WorkerRegistry[clientId].Count ==1)
                                            {
                                                WorkerPool.LogMessage("Odd case. Hidden Message for " + clientId);
                                                listener.Complete();
                                                listener.Context = null;
                                                continue;
                                            }
                                        }
                                        // Every other resolved listener is removed and completed,
                                        // including those just marked None.
                                        WorkerPool.LogMessage("Kill this iteration" + clientId);
                                        WorkerRegistry[clientId].RemoveAt(j);
                                        listener.Complete();
                                    }
                                }
                                else if (listener.Format == null)
                                {
                                    // Reached by listeners with no context, no separator and no
                                    // Format, which wait for messages.
                                    if (Output.Length <= 0 && listener.Buffer.Length <=0)
                                        continue; // no need to trigger IPs with not hidden redirect and no messages
                                    /* Check whether subcribers of the client with existing HiddenRedirectType*/
                                    var handledByHub = false;
                                    // With a buffer, buffer plus Output is offered to
                                    // CometHub.TrySend, and the buffer is cleared on success.
                                    // Without a buffer, the listener counts as handled when its
                                    // channel's hub bucket has an entry for the client and kind;
                                    // Output is not passed on in that branch.
                                    if (CometHub.Listener != null)
                                    {
                                        if (listener.Buffer.Length > 0)
                                        {
                                            var pendingMessages = listener.Buffer.ToString();
                                            if (Output.Length > 0)
                                            {
                                                pendingMessages += Output;
                                            }
                                            if (CometHub.TrySend(clientId, listener.Kind, ref pendingMessages))
                                            {
                                                listener.Buffer.Remove(0, listener.Buffer.Length);
                                                handledByHub = true;
                                            }
                                        }
                                        else
                                        {
                                            #region Lookup in executors (dynamical events)
                                            lock (CometHub.Buckets[listener.ChannelId])
                                            {
                                                if (CometHub.Buckets[listener.ChannelId].ContainsKey(clientId) &&
                                                        CometHub.Buckets[listener.ChannelId][clientId].ContainsKey(listener.Kind))
                                                {
                                                   handledByHub = true;
                                                }
                                            }
                                            #endregion
                                        }
                                    }
                                    // Output that was not handled accumulates in the listener's
                                    // buffer; the merge below moves such a buffer to a new
                                    // listener of the same Kind.
                                    if (handledByHub == false)
                                    {// keep listen, save the buffer
                                        if (Output.Length > 0)
                                        {
                                            /* save the unsent messages */
                                            WorkerRegistry[clientId][j].Buffer.Append(Output);
                                        }
                                    }
                                    else
                                    { // kill listen, sent all buffer
                                        WorkerPool.LogMessage("Kill/Sent old Listener for Role: " + clientId + " because HiddenRedirect");
                                        WorkerRegistry[clientId].RemoveAt(j);
                                        listener.Complete();
                                    }
                                }
                            }
                        }
                    }
                    #endregion
                    if (ResponseWriter.IsStopping)
                        break;
                    #region *Registering new client, listener pair*

                    // Listeners queued since the last pass join the active registry from here on.
                    Dictionary<String, List<CometAsyncResult>> LastMomentListenersEntry = new Dictionary<string,List<CometAsyncResult>>();

                    // New listeners are copied out under their lock, and the list is
                    // cleared, before they are merged.
                    lock (BufferRegistry.NewListeners[shard])
                    {
                        // Lists under the same client id are combined into one list, in arrival
                        // order.
                        foreach (String clientId in BufferRegistry.NewListeners[shard].Keys)
                        {
                            if (!LastMomentListenersEntry.ContainsKey(clientId))
                            {
                                LastMomentListenersEntry.Add(clientId, new List<CometAsyncResult>());
                            }
                            LastMomentListenersEntry[clientId].AddRange(BufferRegistry.NewListeners[shard][clientId]);
                        }
                        BufferRegistry.NewListeners[shard].Clear();
                    }

                    /* Register new listeners */
                    if (LastMomentListenersEntry.Count > 0)
                    {
                        // The same dictionary that was read into WorkerRegistry at the start of
                        // the pass; its lock is taken again after the walk released it.
                        lock (BufferRegistry.ActiveListeners[shard])
                        {
                            foreach (String clientId in LastMomentListenersEntry.Keys)
                            {
                                // A client seen for the first time gets an empty list.
                                if (!BufferRegistry.ActiveListeners[shard].ContainsKey(clientId))
                                    BufferRegistry.ActiveListeners[shard].Add(clientId, new List<CometAsyncResult>());
                                var ClientEntries = LastMomentListenersEntry[clientId];
                                var OldEntries = BufferRegistry.ActiveListeners[shard][clientId];
                                // Each new listener takes over at most one old entry with a null
                                // Context and the same Kind, searching from the newest. For
                                // example, old A (Kind "3", buffer "x") plus new B (Kind "3")
                                // leaves B with buffer "x" and A removed, so A cannot be matched
                                // twice.
                                foreach (var NewEntryIter in ClientEntries)
                                {
                                    var oldEntriesCount = OldEntries.Count;
                                    for (var j = oldEntriesCount - 1; j >= 0; j--)
                                    {
                                        if (OldEntries[j].Context == null && NewEntryIter.Kind == OldEntries[j].Kind)
                                        {
                                            if (OldEntries[j].Buffer.Length > 0)
                                            {
                                                NewEntryIter.Buffer.Append(OldEntries[j].Buffer);
                                            }
                                            OldEntries.RemoveAt(j);
                                            break;
                                        }
                                    }
                                }
                                // New listeners are appended after the surviving old entries.
                                OldEntries.AddRange(ClientEntries);
                            }
                        }
                        LastMomentListenersEntry.Clear();
                    }
                    #endregion
                }
                #endregion
                if (ResponseWriter.IsStopping)
                    break;
                
                // The shard goes to the back of the queue, so with more than one shard the next
                // dequeue takes a different one.
                lock (Distribution)
                {
                    Distribution.Enqueue(shard);
                }
                
                // Sleeps 1 ms per pass, so an idle loop does not spin continuously.
                Thread.Sleep(1);
            }
            // Throws on the worker thread if the loop was left while IsStopping reads false at
            // this point.
            if(ResponseWriter.IsStopping == false)
                throw new Exception("WorkerLocator: Int breaking");
        }
    }
}
