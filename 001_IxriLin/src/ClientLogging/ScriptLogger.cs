/*
 * Keeps lists of timestamped client script lines in the shared BufferRegistry.LogBuckets
 * dictionaries, sharded by GetBucketIndex, and writes, clears or returns them. Each access locks
 * the one bucket dictionary its key maps to, and WriteLogFile also locks the whole bucket array
 * while it walks every shard. Entries are stored under "key - m" group names. They are read back
 * either by an exact group name or, for a bare key, by gathering every group whose name starts
 * with "key - ". OnItemRemoved reacts to expired cache items by unregistering the client named
 * before the first dot of the cache key.
 */
using System;
using System.Collections.Generic;
using System.Web;
using IxriLin.Comet;
using System.IO;
using IxriLin.Caching;

namespace ClientLogging
{
    class ScriptLogger
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void AddLogEntry(string key, string m, string t)
        {
            int loc = BucketIndexing.CacheBuckets.GetBucketIndex(key);
            // A key whose characters at index 3 parse as a negative number, e.g. "-07" with eight
            // shards, maps to bucket -7. Such keys are not logged.
            if (loc < 0)
                return;
            lock (Registries.BufferRegistry.LogBuckets[loc])
            {
                // The group is created on first use, so repeated calls with the same key and m
                // append to one list in call order.
                if (!Registries.BufferRegistry.LogBuckets[loc].ContainsKey(key + " - " + m))
                    Registries.BufferRegistry.LogBuckets[loc].Add(key + " - " + m, new List<string>());
                // Each line is prefixed with the local time in the current culture's long time
                // format, followed by " - ".
                Registries.BufferRegistry.LogBuckets[loc][key + " - " + m].Add(DateTime.Now.ToLongTimeString() + " - " + t);
            }
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void WriteLogFile(string path, bool clear)
        {
            try
            {
                // The file is opened with append set to false, so each call replaces its previous
                // contents. A failure here or below reaches the caller as a plain Exception whose
                // message starts with "StreamWriter Error: ".
                StreamWriter logStream = new StreamWriter(path,false,IxriLin.Comet.CometSettings.SerializationEncoding);
                // Logging is switched off while the file is written and restored afterwards, and
                // the stream closed, also when writing throws.
                bool logclientscripts = IxriLin.Comet.CometSettings.LogClientScripts;
                IxriLin.Comet.CometSettings.LogClientScripts = false;
                // Each bucket is also locked while it is read or cleared, as AddLogEntry locks it.
                try
                {
                    // Two WriteLogFile calls lock the same array object, so they cannot
                    // interleave. AddLogEntry, ClearLog and GetLog lock only a single bucket, so
                    // they can still run between the buckets visited here.
                    lock (Registries.BufferRegistry.LogBuckets)
                    {
                        for (int j = 0; j < CacheManagement.CacheManager.EffectiveShardCount(); j++)
                            lock (Registries.BufferRegistry.LogBuckets[j])
                            foreach (String tkey in Registries.BufferRegistry.LogBuckets[j].Keys)
                            {
                                String key = tkey;
                                // The text before the first dot becomes the instance ID, and the
                                // piece after it is passed to the transform. For example,
                                // "abc042.page - init" gives "abc042" and "page - init". A group
                                // name with no dot makes key2[1] throw, which ends the write with
                                // the wrapped exception.
                                String[] key2 = key.Split(new char[] { '.' });
                                logStream.WriteLine("----");
                                logStream.WriteLine("[Instance ID: " + key2[0]);
                                logStream.WriteLine("----");
                                foreach (String value in Registries.BufferRegistry.LogBuckets[j][tkey])
                                {
                                    String st = value;
                                    if (value.Contains("[Handler") || value.Contains("[Context"))
                                        st = Codec.CometScriptBuilder.TransformScriptString(key2[1], st,true);
                                    logStream.WriteLine(st);
                                }
                            }
                        // Clearing only starts after every bucket has been written, so a write
                        // that throws leaves all entries in place.
                        if (clear)
                            for (int j = 0; j < CacheManagement.CacheManager.EffectiveShardCount(); j++)
                                lock (Registries.BufferRegistry.LogBuckets[j])
                                    Registries.BufferRegistry.LogBuckets[j].Clear();
                    }
                }
                finally
                {
                    IxriLin.Comet.CometSettings.LogClientScripts = logclientscripts;
                    logStream.Close();
                }
            }
            catch (Exception caught)
            {
                throw new Exception("StreamWriter Error: " + caught.Message);
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void ClearLog(string tag, bool clear)
        {
            int loc = BucketIndexing.CacheBuckets.GetBucketIndex(tag);
            if (loc < 0)
                return;
            lock (Registries.BufferRegistry.LogBuckets[loc])
            {
                // With no exact match, every "tag - m" group made by AddLogEntry is handled.
                if (!Registries.BufferRegistry.LogBuckets[loc].ContainsKey(tag))
                {

                    // The keys are copied into a list first, because removing from the dictionary
                    // while enumerating its Keys collection would throw.
                    foreach (String stag in new List<String>(Registries.BufferRegistry.LogBuckets[loc].Keys))
                    {
                        if (stag.StartsWith(tag + " - "))
                        {
                            // With clear false, the group is emptied but its key stays, so later
                            // AddLogEntry calls append to the same list. With clear true, the key
                            // is removed and is recreated by the next entry.
                            Registries.BufferRegistry.LogBuckets[loc][stag].Clear();
                            if (clear)
                                Registries.BufferRegistry.LogBuckets[loc].Remove(stag);
                        }
                    }
                }
                else
                {
                    Registries.BufferRegistry.LogBuckets[loc][tag].Clear();
                    if (clear)
                        Registries.BufferRegistry.LogBuckets[loc].Remove(tag);
                }

            }
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void GetLog(string tag, out string[] items)
        {
            int loc = BucketIndexing.CacheBuckets.GetBucketIndex(tag);
            // A negative bucket index yields an empty array without any lookup.
            if (loc >= 0)
            {

                lock (Registries.BufferRegistry.LogBuckets[loc])
                {
                    if (!Registries.BufferRegistry.LogBuckets[loc].ContainsKey(tag))
                    {
                        // The "tag - m" groups are gathered in key enumeration order and returned with
                        // [Handler/[Context lines transformed. An exact match is returned as
                        // stored, untransformed.
                        List<String> tempItems = new List<String>();
                        foreach (String stag in Registries.BufferRegistry.LogBuckets[loc].Keys)
                        {
                            if (stag.StartsWith(tag + " - "))
                            {
                                // ToArray copies the lines, so transforming the copy leaves the
                                // stored log unchanged.
                                String[] ritems = Registries.BufferRegistry.LogBuckets[loc][stag].ToArray();
                                // As in WriteLogFile, the part after the first dot is passed to
                                // the transform. A group name with no dot throws here, out of
                                // GetLog.
                                String[] shorttag = stag.Split(new char[] { '.' });
                                for (int l = 0; l < ritems.Length; l++)
                                {
                                    String item = ritems[l];
                                    if (item.Contains("[Handler") || item.Contains("[Context"))
                                        item = Codec.CometScriptBuilder.TransformScriptString(shorttag[1], item,true);
                                    ritems[l] = item;
                                }
                                tempItems.AddRange(ritems);
                            }
                        }
                        items = tempItems.ToArray();
                    }
                    else
                        items = Registries.BufferRegistry.LogBuckets[loc][tag].ToArray();
                }
            }
            else
                items = new string[0];
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void OnItemRemoved(string key, object value, CachedItemRemovedReason reason)
        {
            // Only expiry is handled; any other removal reason returns without action.
            if (reason == CachedItemRemovedReason.Expired)
            {
                if (value == null)
                    value = "[Stale Reference]";


                // Only the part before the first dot names the client. For example, key "abc042.x"
                // expiring with value "" calls UnregisterClient("abc042", "[Expired]").
                String[] shortkey = key.Split(new char[] { '.' });
                key = shortkey[0];
                if (value.ToString() == "" || value.ToString().Trim() == "")
                    value = "[Expired]";

                ClientSessions.ClientConnections.UnregisterClient(key, value.ToString());
            }
        }



        /// <summary>
        /// Every other member is static, so an instance holds no state.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ScriptLogger() { }
    }
}
