using System.Collections.Generic;
using AsyncRequests;
using CacheManagement;
using IxriLin.Caching;
using IxriLin.Comet;
using Recording;

namespace bf
{
    /// <summary>
    /// The shared state of the comet server. Lists indexed by shard hold one entry for each of
    /// CacheManager.EffectiveShardCount() shards; several names stand for the same object.
    /// </summary>
    internal static class BufferRegistry
    {
        // client id -> status of its connections, per shard
        internal static readonly List<Dictionary<string, ClientCodeStatus>> afa = NewShards<Dictionary<string, ClientCodeStatus>>();
        internal static readonly List<Dictionary<string, ClientCodeStatus>> ClientRelationship = afa;
        internal static readonly List<Dictionary<string, ClientCodeStatus>> ConnectionClientCodeStatusPrimaryKeys = afa;
        internal static readonly List<Dictionary<string, ClientCodeStatus>> ClientStatuses = afa;
        // session id -> client ids, per shard
        internal static readonly List<Dictionary<string, Dictionary<string, bool>>> afb = NewShards<Dictionary<string, Dictionary<string, bool>>>();
        internal static readonly List<Dictionary<string, Dictionary<string, bool>>> SessionClientIdPrimaryKeys = afb;
        // joint id -> client ids
        internal static readonly Dictionary<string, List<string>> afd = new Dictionary<string, List<string>>();
        internal static readonly Dictionary<string, List<string>> ClientIdsByJoints = afd;
        // new listeners, per shard, waiting to be taken by a worker
        internal static readonly List<Dictionary<string, List<CometAsyncResult>>> aet = NewShards<Dictionary<string, List<CometAsyncResult>>>();
        internal static readonly List<Dictionary<string, List<CometAsyncResult>>> ListenerThresholds = aet;
        // active listeners, keyed by shard number
        internal static readonly Dictionary<int, Dictionary<string, List<CometAsyncResult>>> aes = NewShardMap();
        internal static readonly Dictionary<int, Dictionary<string, List<CometAsyncResult>>> EntryRelationship = aes;
        // broadcast messages, per shard
        internal static readonly List<Queue<string>> afg = NewShards<Queue<string>>();
        internal static readonly List<Queue<string>> HiddenRedirects = afg;
        // connected client ids
        internal static readonly Dictionary<string, bool> aex = new Dictionary<string, bool>();
        // requests waiting for the script dispatcher, per shard
        internal static readonly List<List<CometAsyncResult>> aer = NewShards<List<CometAsyncResult>>();
        internal static readonly PCache afh = new PCache();
        internal static readonly List<string> aff = new List<string>();
        internal static long afi;
        internal static readonly List<object> aev = NewShards<object>();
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
