/*
 * Keeps one pending-output entry per client key in the shared BufferRegistry.OutputBuckets
 * dictionaries, sharded by GetBucketIndex and locked per bucket. CreateBuffer must run for a key
 * before AppendOutput stores anything for it, since appends to unknown keys are dropped.
 * ReadAndConsume hands back and empties all pending text, and RemoveBuffer discards the entry.
 * When CometSettings.QueueLength is positive, only the newest that many appended chunks are kept.
 */
using System;
using System.Collections.Generic;
using System.Web;
using AsyncRequests;
using Recording;
using IxriLin.Comet;

namespace OutputBuffers
{
    internal static class OutputBufferStore
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void AppendOutput(string key, ref String data)
        {
            int queueNumber = BucketIndexing.CacheBuckets.GetBucketIndex(key);
            // Any failure, a negative bucket index included, is swallowed, so the data is silently
            // dropped.
            try
            {
                lock (Registries.BufferRegistry.OutputBuckets[queueNumber])
                {
                    if (Registries.BufferRegistry.OutputBuckets[queueNumber].ContainsKey(key))
                    {
                        BufferEntry instance = Registries.BufferRegistry.OutputBuckets[queueNumber][key];
                        instance.Output.Append(data);
                        if (CometSettings.QueueLength > 0)
                        {
                            instance.QueuedCount++;
                            instance.QueuedLengths.Add((long)data.Length);
                            // Each append records its length so the oldest chunk can be cut from
                            // the front. For example, with QueueLength 2, appending "ab", "cde"
                            // and "f" removes 2 characters on the third call, leaving "cdef" with
                            // lengths [3, 1].
                            if (instance.QueuedCount > CometSettings.QueueLength)
                            {
                                long oldestLength = instance.QueuedLengths[0];
                                instance.QueuedLengths.RemoveAt(0);
                                instance.Output.Remove(0, (int)oldestLength);
                                instance.QueuedCount--;
                            }
                        }
                    }
                }
            }
            catch { }           
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void CreateBuffer(string key)
        {
            int queueNumber = BucketIndexing.CacheBuckets.GetBucketIndex(key);
            lock (Registries.BufferRegistry.OutputBuckets[queueNumber])
            {
                // A duplicate create keeps the existing entry and its pending text.
                if (!Registries.BufferRegistry.OutputBuckets[queueNumber].ContainsKey(key))
                    Registries.BufferRegistry.OutputBuckets[queueNumber].Add(key, new BufferEntry());
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void RemoveBuffer(string key)
        {
            int queueNumber = BucketIndexing.CacheBuckets.GetBucketIndex(key);

            lock (Registries.BufferRegistry.OutputBuckets[queueNumber])
            {
                Registries.BufferRegistry.OutputBuckets[queueNumber].Remove(key);
            }
            
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static bool ReadAndConsume(ref CometAsyncResult info, out String data, bool remove,ref bool overflow)
        {
            data = null; overflow = false;
            int datalength = 0;
            // The bucket comes from info.ChannelId rather than from GetBucketIndex, so it must
            // equal the bucket used when the buffer for info.GetChannel() was created.
            lock (Registries.BufferRegistry.OutputBuckets[info.ChannelId])
            {

                if (Registries.BufferRegistry.OutputBuckets[info.ChannelId].ContainsKey(info.GetChannel()))
                {
                    BufferEntry instance = Registries.BufferRegistry.OutputBuckets[info.ChannelId][info.GetChannel()];
                    data = instance.Output.ToString();
                    if (CometSettings.QueueLength > 0)
                    {
                        instance.QueuedCount = 0;
                        instance.QueuedLengths.Clear();
                    }
                    datalength = data.Length;

                    if (datalength > 0)
                    {
                        if (CometSettings.chunkedMode)
                        {
                            // In chunked mode, the running total of delivered characters is
                            // compared with 200000. For example, reads of 150000 and then 60000
                            // reach 210000, which sets overflow and restarts the count at 0.
                            instance.DeliveredLength += datalength;
                            if (instance.DeliveredLength > 200000)
                            {
                                overflow = true;
                                instance.DeliveredLength = 0;
                            }
                        }
                        instance.Output.Remove(0, datalength);
                    }
                }
            }
            // True means a buffer exists, even when data is empty. False means there is no buffer,
            // and data stays null.
            if (data != null)
            return true;
            return false;
        }
    }
}
