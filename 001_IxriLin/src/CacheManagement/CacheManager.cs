using System;
using System.Collections.Generic;
using System.Reflection;
using System.Configuration;
using System.IO;
using System.Diagnostics;
using System.Threading;
using IxriLin.Caching;
using IxriLin.Comet;

namespace CacheManagement
{
    /// <summary>
    /// Static store of per-key items spread over shards. Each shard has a PCache and a matching
    /// KeyIndex dictionary at the same position, and that dictionary maps a key to the item names
    /// stored for it.
    /// </summary>
    internal static class CacheManager
    {
        internal static int ShardCount()
        {
            // Double-checked lazy initialisation. The static constructor normally sets shardCount
            // already, so this branch runs only when Initialize left it at -1.
            if (CacheManager.shardCount <= 0)
            {
                lock (CacheManager.syncRoot)
                {
                    if (CacheManager.shardCount < 0)
                    {
                        CacheManager.Initialize();
                        // Each logical shard is multiplied by ShardFactor. For example, 4
                        // processors with no license key gives 12 shards and 36 caches.
                        CacheManager.effectiveShardCount = 3 * CacheManager.shardCount;
                    }
                }
            }
            return CacheManager.shardCount;
        }

        internal static int EffectiveShardCount()
        {
            // A value of -1 means no count has been computed yet.
            if (CacheManager.effectiveShardCount >= 0)
            {
                return CacheManager.effectiveShardCount;
            }
            return CacheManager.ShardCount() * 3;
        }

        static CacheManager()
        {
            bi.Bootstrap.aiq();
            CacheManager.shardCount = -1;
            CacheManager.syncRoot = new object();
            CacheManager.effectiveShardCount = -1;
            CacheManager.PendingKeys = new List<string>();
            CacheManager.KeyIndex = new List<Dictionary<string, List<string>>>();
            CacheManager.CacheRoot = string.Empty;
            lock (CacheManager.syncRoot)
            {
                CacheManager.Initialize();
            }
            CometSettings.ResetSessionState();
        }

        /// <summary>
        /// Returns early when already initialised. Otherwise it also subscribes the AppDomain
        /// handlers, so running the full path twice would register them twice.
        /// </summary>
        private static void Initialize()
        {
            if (CacheManager.shardCount > 0)
            {
                return;
            }
            try
            {
                int num = CacheManager.GetProcessorCount();
                // Shard count depends on processor count. One processor gives 2. With no license
                // key, 2–3 processors give 10 and 4 or more give three times the count, capped at
                // 30 (for example, 8 processors give 24). With a license key it is 10. If anything
                // throws, shardCount stays -1.
                if (num <= 1)
                {
                    CacheManager.shardCount = 2;
                }
                else
                {
                    CometSettings.LoadAppSettings();
                    if (string.IsNullOrEmpty(ClientSessions.ClientConnections.LicenseKey))
                    {
                        if (num >= 4)
                        {
                            CacheManager.shardCount = num * 3;
                            if (CacheManager.shardCount > 30)
                            {
                                CacheManager.shardCount = 30;
                            }
                        }
                        else
                        {
                            CacheManager.shardCount = 10;
                        }
                    }
                    else if (num >= 2)
                    {
                        CacheManager.shardCount = 10;
                    }
                }
            }
            catch (Exception)
            {
            }
            // The cache and log root comes from one of two app settings, with the second used only
            // when the first is absent. If neither is set, CacheRoot stays empty and WriteLog
            // writes nothing.
            string text = ConfigurationSettings.AppSettings[bh.StringTable.agj(6)];
            if (text == null)
            {
                text = ConfigurationSettings.AppSettings[bh.StringTable.agj(42)];
            }
            if (text == bh.StringTable.agj(58))
            {
                text = bh.StringTable.agj(70);
            }
            if (text != null)
            {
                try
                {
                    // An existing directory is used as it is. Anything else is treated as a path
                    // relative to the application and appended to the application path after its
                    // leading and trailing characters are normalised.
                    if (Directory.Exists(text))
                    {
                        CacheManager.CacheRoot = text;
                        if (!CacheManager.CacheRoot.EndsWith(bh.StringTable.agj(96)))
                        {
                            CacheManager.CacheRoot += bh.StringTable.agj(102);
                        }
                    }
                    else
                    {
                        if (text.StartsWith(bh.StringTable.agj(108)))
                        {
                            text = text.Substring(1, text.Length - 1);
                        }
                        if (!text.EndsWith(bh.StringTable.agj(114)) && !text.EndsWith(bh.StringTable.agj(120)))
                        {
                            text += bh.StringTable.agj(126);
                        }
                        if (text.StartsWith(bh.StringTable.agj(132)) || text.StartsWith(bh.StringTable.agj(138)))
                        {
                            text = text.Substring(1, text.Length - 1);
                        }
                        CacheManager.CacheRoot = CometWorker.GetApplicationPath() + text;
                    }
                }
                catch (Exception)
                {
                    CacheManager.CacheRoot = text;
                    if (!CacheManager.CacheRoot.EndsWith(bh.StringTable.agj(144)))
                    {
                        CacheManager.CacheRoot += bh.StringTable.agj(150);
                    }
                }
            }
            else
            {
                CacheManager.CacheRoot = string.Empty;
            }
            CacheManager.Caches = new List<PCache>();
            // Builds one PCache and one KeyIndex dictionary per effective shard in the same order,
            // so a bucket index selects both. GetBucketIndex must return values below
            // EffectiveShardCount.
            for (int i = 0; i < CacheManager.EffectiveShardCount(); i++)
            {
                List<PCache> caches = CacheManager.Caches;
                PCache cache = new PCache();
                cache.OnItemRemoved = new CachedItemRemovedCallback(CacheManager.OnItemRemoved);
                caches.Add(cache);
                CacheManager.KeyIndex.Add(new Dictionary<string, List<string>>());
            }
            AppDomain.CurrentDomain.DomainUnload += new EventHandler(CacheManager.OnDomainUnload);
            AppDomain.CurrentDomain.UnhandledException += new UnhandledExceptionEventHandler(CacheManager.OnUnhandledException);
        }

        private static void OnUnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            CacheManager.WriteLog(bh.StringTable.agj(156) + ((Exception)e.ExceptionObject).StackTrace);
        }

        /// <summary>
        /// Shuts workers down when the AppDomain unloads. It flags the writer as stopping, stops
        /// the listener, then aborts each worker thread, and any failure is ignored so unloading
        /// goes ahead.
        /// </summary>
        private static void OnDomainUnload(object sender, EventArgs e)
        {
            try
            {
                ClientWriter.ResponseWriter.IsStopping = true;
                if (Hub.CometHub.Listener != null)
                {
                    try
                    {
                        Hub.CometHub.Listener.Stop();
                    }
                    catch
                    {
                    }
                }
                foreach (Thread poolThread in Workers.WorkerPool.Threads)
                {
                    try
                    {
                        poolThread.Abort();
                    }
                    catch
                    {
                    }
                }
                foreach (Thread workerThread in Comet.CometServer2.Workers)
                {
                    try
                    {
                        workerThread.Abort();
                    }
                    catch
                    {
                    }
                }
                foreach (Thread dispatcherThread in CometServer.ScriptDispatcher.WorkerThreads)
                {
                    try
                    {
                        dispatcherThread.Abort();
                    }
                    catch
                    {
                    }
                }
                long num = ClientWriter.ResponseWriter.GetActiveRequests();
                // Logs only when more than one request is still active.
                if (num > 1L)
                {
                    CacheManager.WriteLog(bh.StringTable.agj(206) + num.ToString());
                }
            }
            catch
            {
            }
        }

        internal static void WriteLog(string message)
        {
            if (CacheManager.CacheRoot != string.Empty)
            {
                message = string.Concat(new string[]
				{
					DateTime.Now.ToLongDateString(),
					bh.StringTable.agj(304),
					DateTime.Now.ToLongTimeString(),
					bh.StringTable.agj(314),
					Environment.NewLine,
					message,
					Environment.NewLine
				});
                List<string> list;
                // PendingKeys is used only as a lock, so concurrent log writes append to the file
                // one at a time. FileShare.None would otherwise make a second writer fail.
                Monitor.Enter(list = CacheManager.PendingKeys);
                try
                {
                    FileStream fileStream = new FileStream(CacheManager.CacheRoot + bh.StringTable.agj(324), FileMode.Append, FileAccess.Write, FileShare.None, 8, FileOptions.None);
                    try
                    {
                        byte[] bytes = CometSettings.SerializationEncoding.GetBytes(message);
                        fileStream.Write(bytes, 0, bytes.Length);
                        fileStream.Close();
                    }
                    finally
                    {
                        if (fileStream != null)
                        {
                            ((IDisposable)fileStream).Dispose();
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failed write is reported only when a debugger is attached; otherwise the
                    // message is lost.
                    if (Debugger.IsAttached)
                    {
                        Debugger.Log(1, string.Empty, bh.StringTable.agj(348) + ex.Message + bh.StringTable.agj(412));
                    }
                }
                finally
                {
                    Monitor.Exit(list);
                }
            }
        }

        public static void SetBasePath(string path)
        {
            string text = path.Trim();
            if (!text.EndsWith(bh.StringTable.agj(420)))
            {
                text += bh.StringTable.agj(426);
            }
            CacheManager.CacheRoot = text;
        }

        public static string GetBasePath()
        {
            return CacheManager.CacheRoot;
        }

        public static void AddWithSlidingExpiry(string key, string itemName, object value, TimeSpan slidingExpiration)
        {
            // The index entry is recorded before the cache insert, so an item can briefly be
            // listed in KeyIndex before it exists in the cache. Adding the same item name twice
            // lists it twice.
            int num = BucketIndexing.CacheBuckets.GetBucketIndex(key);
            Dictionary<string, List<string>> dictionary2;
            Monitor.Enter(dictionary2 = CacheManager.KeyIndex[num]);
            try
            {
                if (!CacheManager.KeyIndex[num].ContainsKey(key))
                {
                    CacheManager.KeyIndex[num].Add(key, new List<string>());
                }
                CacheManager.KeyIndex[num][key].Add(itemName);
            }
            finally
            {
                Monitor.Exit(dictionary2);
            }
            try
            {
                CacheManager.Caches[num].Insert(key + bh.StringTable.agj(432) + itemName, value, slidingExpiration);
            }
            catch
            {
                // If the expiring insert throws, the value is stored through the indexer instead,
                // which sets no expiration.
                CacheManager.Caches[num][key + bh.StringTable.agj(438) + itemName] = value;
            }
        }

        public static void AddWithAbsoluteExpiry(string key, string itemName, object value, DateTime absoluteExpiration)
        {
            int num = BucketIndexing.CacheBuckets.GetBucketIndex(key);
            Dictionary<string, List<string>> dictionary2;
            Monitor.Enter(dictionary2 = CacheManager.KeyIndex[num]);
            try
            {
                if (!CacheManager.KeyIndex[num].ContainsKey(key))
                {
                    CacheManager.KeyIndex[num].Add(key, new List<string>());
                }
                CacheManager.KeyIndex[num][key].Add(itemName);
            }
            finally
            {
                Monitor.Exit(dictionary2);
            }
            try
            {
                CacheManager.Caches[num].Insert(key + bh.StringTable.agj(444) + itemName, value, absoluteExpiration);
            }
            catch
            {
                CacheManager.Caches[num][key + bh.StringTable.agj(450) + itemName] = value;
            }
        }

        /// <summary>
        /// Returns false when the key or item name is not indexed, and the cache is not touched in
        /// that case. The removal raises no removed event, so OnItemRemoved will not refresh the
        /// client.
        /// </summary>
        public static bool RemoveItem(string key, string itemName)
        {
            int num = BucketIndexing.CacheBuckets.GetBucketIndex(key);
            Dictionary<string, List<string>> dictionary;
            Monitor.Enter(dictionary = CacheManager.KeyIndex[num]);
            MethodInfo methodInfo;
            try
            {
                if (!CacheManager.KeyIndex[num].TryGetValue(key, out var list))
                {
                    return false;
                }
                if (!list.Remove(itemName))
                {
                    return false;
                }
            }
            finally
            {
                Monitor.Exit(dictionary);
            }
            CacheManager.Caches[num].RemoveNoEvent(key + bh.StringTable.agj(456) + itemName, out var value);
            try
            {
                // If the removed value has a public method with the given name taking no
                // parameters, it is invoked through reflection. When that fails, the key is added
                // to ExcludedNames.
                if (value != null)
                {
                    methodInfo = value.GetType().GetMethod(bh.StringTable.agj(462));
                    if (methodInfo != null)
                    {
                        methodInfo.Invoke(value, null);
                    }
                }
            }
            catch (Exception)
            {
                lock (Caching2.ComponentRegistry.ExcludedNames)
                {
                    Caching2.ComponentRegistry.ExcludedNames.Add(key);
                }
            }
            return true;
        }

        /// <summary>
        /// Despite the name, nothing is removed. Each indexed item for the key has its sliding
        /// expiration reset, which keeps the whole group alive.
        /// </summary>
        public static void RemoveKeyGroup(string key)
        {
            int num = BucketIndexing.CacheBuckets.GetBucketIndex(key);
            bool flag = false;
            Dictionary<string, List<string>> dictionary2;
            Monitor.Enter(dictionary2 = CacheManager.KeyIndex[num], ref flag);
            try
            {
                List<string> list = null;
                CacheManager.KeyIndex[num].TryGetValue(key, out list);
                if (list != null)
                {
                    foreach (string current in list)
                    {
                        CacheManager.Caches[num].ResetSlidingExpiration(key + bh.StringTable.agj(480) + current);
                    }
                }
            }
            finally
            {
                if (flag)
                {
                    Monitor.Exit(dictionary2);
                }
            }
        }

        /// <summary>
        /// The item names are copied and the index entry removed while the lock is held, and the
        /// cache removals happen after it is released, so callbacks on removed values never run
        /// under the shard lock.
        /// </summary>
        public static void RemoveAllForKey(string key)
        {
            string[] array = null;
            int num = BucketIndexing.CacheBuckets.GetBucketIndex(key);
            Dictionary<string, List<string>> dictionary2;
            Monitor.Enter(dictionary2 = CacheManager.KeyIndex[num]);
            try
            {
                if (CacheManager.KeyIndex[num].TryGetValue(key, out var list))
                {
                    array = list.ToArray();
                }
                CacheManager.KeyIndex[num].Remove(key);
            }
            finally
            {
                Monitor.Exit(dictionary2);
            }
            if (array == null)
            {
                return;
            }
            string[] array2 = array;
            for (int i = 0; i < array2.Length; i++)
            {
                string itemName = array2[i];
                try
                {
                    CacheManager.Caches[num].RemoveNoEvent(key + bh.StringTable.agj(486) + itemName, out var value);
                    if (value != null)
                    {
                        MethodInfo methodInfo = value.GetType().GetMethod(bh.StringTable.agj(492));
                        if (methodInfo != null)
                        {
                            methodInfo.Invoke(value, null);
                        }
                    }
                }
                catch (Exception)
                {
                    bool flag = false;
                    List<string> list2;
                    Monitor.Enter(list2 = Caching2.ComponentRegistry.ExcludedNames, ref flag);
                    try
                    {
                        Caching2.ComponentRegistry.ExcludedNames.Add(key);
                    }
                    finally
                    {
                        if (flag)
                        {
                            Monitor.Exit(list2);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Acts only on expiry, not on explicit removal. The key is the text before the first '.',
        /// so a key that contains '.' resolves to the wrong bucket and entry. The client is
        /// refreshed only if the key is still indexed.
        /// </summary>
        public static void OnItemRemoved(string cacheKey, object value, CachedItemRemovedReason reason)
        {
            if (reason == CachedItemRemovedReason.Expired)
            {
                string[] array = cacheKey.Split(new char[]
				{
					'.'
				});
                string key = array[0];
                int num = BucketIndexing.CacheBuckets.GetBucketIndex(key);
                bool flag = false;
                Dictionary<string, List<string>> dictionary2;
                Monitor.Enter(dictionary2 = CacheManager.KeyIndex[num]);
                try
                {
                    if (CacheManager.KeyIndex[num].ContainsKey(key))
                    {
                        flag = true;
                    }
                }
                finally
                {
                    Monitor.Exit(dictionary2);
                }
                if (flag)
                {
                    if (CometSettings.LogClientScripts)
                    {
                        ClientLogging.ScriptLogger.AddLogEntry(key, bh.StringTable.agj(510), bh.StringTable.agj(516));
                    }
                    ClientSessions.ClientConnections.TryRefreshClient(key, bh.StringTable.agj(704));
                }
            }
        }

        internal static int GetProcessorCount()
        {
            return Environment.ProcessorCount;
        }

        internal const int ShardFactor = 3;

        private static int shardCount;

        private static object syncRoot;

        private static int effectiveShardCount;

        internal static List<string> PendingKeys;

        public static List<PCache> Caches;

        internal static List<Dictionary<string, List<string>>> KeyIndex;

        internal static string CacheRoot;
    }
}
