using System.Collections.Generic;
using AsyncRequests;
using CacheManagement;
using IxriLin.Caching;
using IxriLin.Comet;
using Recording;

namespace Registries
{
    /// <summary>
    /// The shared state of the comet server. Lists indexed by shard hold one entry for each of
    /// CacheManager.EffectiveShardCount() shards.
    /// </summary>
    internal static class BufferRegistry
    {
        // client id -> status of its connections, per shard
        internal static readonly List<Dictionary<string, ClientCodeStatus>> ClientStatuses = NewShards<Dictionary<string, ClientCodeStatus>>();
        // session id -> client ids, per shard
        internal static readonly List<Dictionary<string, Dictionary<string, bool>>> SessionClientIdPrimaryKeys = NewShards<Dictionary<string, Dictionary<string, bool>>>();
        // joint id -> client ids
        internal static readonly Dictionary<string, List<string>> ClientIdsByJoints = new Dictionary<string, List<string>>();
        // new listeners, per shard, waiting to be taken by a worker
        internal static readonly List<Dictionary<string, List<CometAsyncResult>>> NewListeners = NewShards<Dictionary<string, List<CometAsyncResult>>>();
        // active listeners, keyed by shard number
        internal static readonly Dictionary<int, Dictionary<string, List<CometAsyncResult>>> ActiveListeners = NewShardMap();
        // scripts sent to every listener (broadcasts), per shard
        internal static readonly List<Queue<string>> HiddenRedirects = NewShards<Queue<string>>();
        // connected client ids
        internal static readonly Dictionary<string, bool> ConnectedClientIds = new Dictionary<string, bool>();
        // requests waiting for the script dispatcher, per shard
        internal static readonly List<List<CometAsyncResult>> DispatcherQueues = NewShards<List<CometAsyncResult>>();
        // client id -> the connection it may reconnect to
        internal static readonly PCache ReconnectCache = new PCache();
        internal static readonly List<string> JoinedModules = new List<string>();
        internal static long ClientIdSeed;
        internal static readonly List<object> ShardLocks = NewShards<object>();
        internal static readonly List<Dictionary<string, Dictionary<string, bool>>> AllGroupMembers = NewShards<Dictionary<string, Dictionary<string, bool>>>();
        internal static readonly List<Dictionary<string, List<string>>> LogBuckets = NewShards<Dictionary<string, List<string>>>();
        internal static readonly List<Dictionary<string, BufferEntry>> OutputBuckets = NewShards<Dictionary<string, BufferEntry>>();
        internal static readonly Dictionary<string, string> SessionValues = new Dictionary<string, string>();
        internal static readonly Dictionary<string, bool> loopBackTest = new Dictionary<string, bool>();

        private static List<T> NewShards<T>() where T : new()
        {
            List<T> shards = new List<T>();
            for (int i = 0; i < CacheManager.EffectiveShardCount(); i++)
                shards.Add(new T());
            return shards;
        }

        private static Dictionary<int, Dictionary<string, List<CometAsyncResult>>> NewShardMap()
        {
            Dictionary<int, Dictionary<string, List<CometAsyncResult>>> map = new Dictionary<int, Dictionary<string, List<CometAsyncResult>>>();
            for (int i = 0; i < CacheManager.EffectiveShardCount(); i++)
                map.Add(i, new Dictionary<string, List<CometAsyncResult>>());
            return map;
        }
    }
}
