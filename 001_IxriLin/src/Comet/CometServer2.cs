/*
 * Accepts TCP clients through SocketServerBase, spreads each one round-robin across a fixed set of
 * shard lists, and polls those lists from background worker threads started by the static
 * constructor. A worker takes a shard number from a shared queue, so only one worker walks a given
 * list at a time. For each connection with bytes waiting it starts an asynchronous receive, and it
 * closes connections that stopped running or stayed idle too long. Each started receive holds the
 * shard's semaphore until OnReceiveCompleted hands the bytes to the connection's decoder and
 * releases it. The shard lists, queue, semaphores and workers are static, so every instance shares
 * them.
 */
namespace Comet
{
    using bh;
    using bi;
    using CacheManagement;
    using ClientSessions;
    using ClientWriter;
    using Handlers;
    using Messages;
    using Policy;
    using Sessions;
    using Sockets;
    using System;
    using System.Collections.Generic;
    using System.Net;
    using System.Net.Sockets;
    using System.Runtime.CompilerServices;
    using System.Threading;

    internal class CometServer2 : SocketServerBase, IDisposable
    {
        internal PolicyServer Gateway;
        internal ConnectionEvent OpenHandler;
        internal ConnectionEvent DataHandler;
        internal ConnectionEvent CloseHandler;
        internal ConnectionEvent PingHandler;
        internal ConnectionEvent ErrorHandler;
        internal TimeSpan KeepAlive;
        private string channelName;
        private string subscriptionId;
        /// <summary>
        /// Number of shard lists, fixed when the type loads; AddContext takes its counter modulo
        /// this value to choose a list.
        /// </summary>
        private static readonly int shardCount;
        /// <summary>
        /// Shard numbers not currently held by a worker. A worker dequeues one, walks that list
        /// alone, then enqueues it again; all access locks the queue itself.
        /// </summary>
        private static Queue<int> freeShards;
        internal static List<Thread> Workers;
        /// <summary>
        /// One list of live connections per shard, each guarded by locking that list; AddContext
        /// appends to the end and only the worker holding the shard removes entries.
        /// </summary>
        internal static List<List<ClientConnection>> PendingByWorker;
        /// <summary>
        /// Round-robin counter for AddContext, reset to zero once it reaches 100000.
        /// </summary>
        internal static long ContextCounter;
        /// <summary>
        /// One single-permit semaphore per shard, taken in WorkerLoop before a receive starts and
        /// released when OnReceiveCompleted finishes with that receive.
        /// </summary>
        internal static Dictionary<int, Semaphore> WorkerSemaphores;
        /// <summary>
        /// These delegates are built on the first construction and reused by later instances, so
        /// every server hands the same handler objects to its contexts.
        /// </summary>
        private static ConnectionEvent sharedOpenHandler;
        private static ConnectionEvent sharedDataHandler;
        private static ConnectionEvent sharedCloseHandler;
        private static ConnectionEvent sharedPingHandler;
        private static ConnectionEvent sharedErrorHandler;

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal CometServer2(int port = 0, IPAddress address = null)
            : base(port, address)
        {
            Bootstrap.aiq();
            if (sharedOpenHandler == null)
            {
                sharedOpenHandler = new ConnectionEvent(OnOpen);
            }
            this.OpenHandler = sharedOpenHandler;
            if (sharedDataHandler == null)
            {
                sharedDataHandler = new ConnectionEvent(OnData);
            }
            this.DataHandler = sharedDataHandler;
            if (sharedCloseHandler == null)
            {
                sharedCloseHandler = new ConnectionEvent(OnClose);
            }
            this.CloseHandler = sharedCloseHandler;
            if (sharedPingHandler == null)
            {
                sharedPingHandler = new ConnectionEvent(OnPing);
            }
            this.PingHandler = sharedPingHandler;
            if (sharedErrorHandler == null)
            {
                sharedErrorHandler = new ConnectionEvent(OnError);
            }
            this.ErrorHandler = sharedErrorHandler;
            this.KeepAlive = TimeSpan.FromMinutes(1.0);
            this.channelName = string.Empty;
            this.subscriptionId = string.Empty;
        }

        internal string SubscriptionId
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.subscriptionId;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.subscriptionId = value;
                // The setter also passes the value to ProtocolHandler.SetRequiredHost, so it does
                // more than store the field.
                ProtocolHandler.SetRequiredHost(value);
            }
        }

        internal string ChannelName
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.channelName;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.channelName = value;
                // Like SubscriptionId, the setter forwards the value to ProtocolHandler, here
                // through SetRequiredApp.
                ProtocolHandler.SetRequiredApp(value);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal override void Stop()
        {
            base.Stop();
            // Clearing Gateway after stopping it makes a second Stop, such as the one Dispose
            // runs, skip it.
            if (this.Gateway != null)
            {
                this.Gateway.Stop();
                this.Gateway = null;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static CometServer2()
        {
            Bootstrap.aiq();
            Workers = new List<Thread>();
            PendingByWorker = new List<List<ClientConnection>>();
            ContextCounter = 0L;
            WorkerSemaphores = new Dictionary<int, Semaphore>();
            // Shard lists, free-queue entries and semaphores are created for EffectiveShardCount
            // shards, while the number of worker threads below comes from ShardCount.
            shardCount = CacheManager.EffectiveShardCount();
            freeShards = new Queue<int>();
            for (int i = 0; i < CacheManager.EffectiveShardCount(); i++)
            {
                freeShards.Enqueue(i);
                PendingByWorker.Add(new List<ClientConnection>());
                WorkerSemaphores.Add(i, new Semaphore(1, 1));
            }
            for (int j = 0; j < CacheManager.ShardCount(); j++)
            {
                // Workers are background threads, so they do not keep the process alive; the index
                // passed as state is not read by WorkerLoop.
                Workers.Add(new Thread(new ParameterizedThreadStart(WorkerLoop)));
                Workers[j].IsBackground = true;
                Workers[j].Start(j);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal override void AddContext(TcpClient client)
        {
            // Interlocked.Increment gives each call its own number, which is reset once it reaches
            // 100000. With four shards, counters 5, 6, 7 and 8 land in shards 1, 2, 3 and 0.
            long counter = Interlocked.Increment(ref ContextCounter);
            if (counter >= 0x186a0L)
            {
                counter = 0L;
                Interlocked.Exchange(ref ContextCounter, 0L);
            }
            int index = ((int)counter) % shardCount;
            ClientConnection item = new ClientConnection(this, client);
            // The context is wired up and its open event raised before the connection joins a
            // shard list, so no worker can poll it earlier.
            item.Context.RemoteEndPoint = item.Client.Client.RemoteEndPoint;
            item.Context.SetOpenHandler(this.OpenHandler);
            item.Context.SetDataHandler(this.DataHandler);
            item.Context.SetCloseHandler(this.CloseHandler);
            item.Context.SetIdleHandler(this.ErrorHandler);
            item.Context.SetErrorHandler(this.PingHandler);
            // Starts the idle clock that WorkerLoop compares against its timeout.
            item.LastActivity = DateTime.Now;
            item.Context.RaiseOpen();
            bool lockTaken = false;
            try
            {
                // The target list is locked because its worker may be copying it or removing from
                // it at the same time.
                Monitor.Enter(PendingByWorker[index], ref lockTaken);
                PendingByWorker[index].Add(item);
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(PendingByWorker[index]);
                }
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void WorkerLoop(object state)
        {
            // Idle limit in milliseconds taken from ListenerTimeout: 20 seconds below it, or 5
            // seconds below it when that would leave less than 20 seconds. A ListenerTimeout of
            // 60000 gives 40000; 30000 gives 25000.
            int idleTimeout = IxriLin.Comet.CometSettings.ListenerTimeout - 20000;
            if (idleTimeout < 20000)
            {
                idleTimeout = IxriLin.Comet.CometSettings.ListenerTimeout - 5000;
            }
            while (!ResponseWriter.IsStopping)
            {
                int shard = 0;
                bool queueLockTaken = false;
                try
                {
                    // Removing the shard number from the queue gives this thread sole ownership of
                    // that list's walk until it is enqueued again at the end of the pass.
                    Monitor.Enter(freeShards, ref queueLockTaken);
                    shard = freeShards.Dequeue();
                }
                finally
                {
                    if (queueLockTaken)
                    {
                        Monitor.Exit(freeShards);
                    }
                }
                ClientConnection[] connections = null;
                bool listLockTaken = false;
                try
                {
                    Monitor.Enter(PendingByWorker[shard], ref listLockTaken);
                    // Works on a snapshot, so AddContext can keep appending while socket calls run
                    // without the list lock held.
                    connections = PendingByWorker[shard].ToArray();
                }
                finally
                {
                    if (listLockTaken)
                    {
                        Monitor.Exit(PendingByWorker[shard]);
                    }
                }
                // Counts entries already removed this pass. New entries only go at the end and no
                // other worker removes from this list, so snapshot index i sits at list index i -
                // removed. Dropping snapshot items 0 and 2 of three removes list indices 0 and
                // then 1.
                int removed = 0;
                for (int i = 0; i < connections.Length; i++)
                {
                    if (ResponseWriter.IsStopping)
                    {
                        return;
                    }
                    ClientConnection context = connections[i];
                    bool drop = false;
                    if (context.IsRunning)
                    {
                        // Only connections with unread bytes get a receive started; the others are
                        // only checked for idleness.
                        if (context.Client.Available >= 1)
                        {
                            try
                            {
                                // Records the shard so OnReceiveCompleted releases the same
                                // semaphore.
                                context.Sequence = shard;
                                // Waits up to 5000 ms for the shard's permit. When the wait times
                                // out the code calls Release and carries on, so the receive is
                                // started either way.
                                if (!WorkerSemaphores[shard].WaitOne(0x1388))
                                {
                                    try
                                    {
                                        WorkerSemaphores[shard].Release();
                                    }
                                    catch
                                    {
                                    }
                                }
                                // The receive fills context.Buffer and completes in
                                // OnReceiveCompleted on the server that owns the connection.
                                context.Client.Client.BeginReceive(context.Buffer, 0, context.Buffer.Length, SocketFlags.None, new AsyncCallback(context.Server.OnReceiveCompleted), context);
                            }
                            catch (SocketException)
                            {
                                // No receive started, so no completion returns the permit.
                                try
                                {
                                    WorkerSemaphores[shard].Release();
                                }
                                catch
                                {
                                }
                                drop = true;
                            }
                        }
                    }
                    else
                    {
                        // A connection that is no longer running is removed without the idle
                        // check.
                        drop = true;
                    }
                    if (ResponseWriter.IsStopping)
                    {
                        break;
                    }
                    // Errors while sending or closing are ignored, leaving drop at whatever value
                    // it had reached.
                    try
                    {
                        if (!drop)
                        {
                            // Idle time is measured from LastActivity, which AddContext sets and
                            // which a kept connection gets again below.
                            TimeSpan idle = DateTime.Now - context.LastActivity;
                            if (idle.TotalMilliseconds > idleTimeout)
                            {
                                // An idle connection with a request gets a text message first, and
                                // is dropped only when IsUnauthorizedPath returns false for its
                                // path; one that never sent a request is dropped.
                                if (context.Request != null)
                                {
                                    context.Context.SendText(StringTable.agj(15186), false, false);
                                    drop = !IsUnauthorizedPath(context.Request.RequestPath);
                                }
                                else
                                    drop = true;
                                if (drop)
                                {
                                    if ((context.Client != null) && context.Client.Connected)
                                    {
                                        context.Client.Close();
                                    }
                                }
                                else
                                {
                                    context.LastActivity = DateTime.Now;
                                }
                            }
                        }
                    }
                    catch
                    {
                    }
                    if (drop)
                    {
                        // A dropped connection is disposed, then removed from the live list under
                        // its lock using the shifted index.
                        context.Dispose();
                        bool removeLockTaken = false;
                        try
                        {
                            Monitor.Enter(PendingByWorker[shard], ref removeLockTaken);
                            PendingByWorker[shard].RemoveAt(i - removed);
                        }
                        finally
                        {
                            if (removeLockTaken)
                            {
                                Monitor.Exit(PendingByWorker[shard]);
                            }
                        }
                        removed++;
                    }
                }
                if (ResponseWriter.IsStopping)
                {
                    // On shutdown the shard number is not returned to the queue.
                    return;
                }
                bool enqueueLockTaken = false;
                try
                {
                    Monitor.Enter(freeShards, ref enqueueLockTaken);
                    // Returning the shard lets any worker, this one included, walk it on a later
                    // pass; the 5 ms sleep keeps an idle loop from spinning.
                    freeShards.Enqueue(shard);
                }
                finally
                {
                    if (enqueueLockTaken)
                    {
                        Monitor.Exit(freeShards);
                    }
                }
                Thread.Sleep(5);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool IsUnauthorizedPath(string path)
        {
            // Splits on '/' and checks the second and third pieces. '/abc/def' gives '', 'abc' and
            // 'def', so the result is true when ClientConnections.IsClientStale("abc", "def") is
            // false. A null or empty path, one with fewer pieces, or one with an empty second
            // piece such as '//x' gives false.
            if (string.IsNullOrEmpty(path))
            {
                return false;
            }
            string[] parts = path.Split(new char[] { '/' });
            if (parts.Length < 3)
            {
                return false;
            }
            if (parts[1] == "")
            {
                return false;
            }
            if (!ClientConnections.IsClientStale(parts[1], parts[2]))
            {
                return true;
            }
            return false;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void OnReceiveCompleted(IAsyncResult ar)
        {
            ClientConnection connection = (ClientConnection)ar.AsyncState;
            connection.ReleaseSend();
            try
            {
                if (connection.Client != null)
                {
                    if (connection.Client.Client != null)
                    {
                        // PendingFrames takes the byte count from EndReceive; a missing client or
                        // socket, or any exception, sets it to 0.
                        connection.PendingFrames = connection.Client.Client.EndReceive(ar);
                    }
                    else
                    {
                        connection.PendingFrames = 0;
                    }
                }
                else
                {
                    connection.PendingFrames = 0;
                }
            }
            catch
            {
                connection.PendingFrames = 0;
            }
            try
            {
                // Zero bytes, which is what EndReceive returns when the peer closes, halts the
                // connection. Otherwise the decoder handles the data, and a throw from it also
                // halts the connection.
                if (connection.PendingFrames > 0)
                {
                    connection.Decoder.Handle(connection);
                }
                else
                {
                    connection.Halt();
                }
            }
            catch
            {
                connection.Halt();
            }
            try
            {
                // Returns the shard permit taken in WorkerLoop only after decoding, so the next
                // receive on that shard waits until this one has been handled; a release past the
                // limit throws and is ignored.
                WorkerSemaphores[connection.Sequence].Release();
            }
            catch
            {
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void OnOpen(RequestPipeline message)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void OnData(RequestPipeline message)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void OnClose(RequestPipeline message)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void OnPing(RequestPipeline message)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void OnError(RequestPipeline message)
        {
        }
    }
}
