/*
 * Maps a string key to a bucket number below the shard count, either from character codes of the
 * key or from the three characters at index 3.
 */
using System;

namespace BucketIndexing
{
    internal static class CacheBuckets
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static int ComputeBucket(string item)
        {
            if (String.IsNullOrEmpty(item))
                return 0;

            int length = item.Length;
            
            int hash = item[0] + item[length-1];
            
            if(length > 2)
                hash += item[1];

            return hash % CacheManagement.CacheManager.EffectiveShardCount();
        }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static int GetBucketIndex(string key)
        {
            int q = 0;

            try
            {
                // Keys shorter than six characters, or with no number at index 3, give bucket 0. A
                // negative number such as "-07" gives a negative remainder, which callers skip.
                q = Convert.ToInt16(key.Substring(3, 3));
            }
            catch (Exception) { }
            return q % CacheManagement.CacheManager.EffectiveShardCount();
        }
    }
}
