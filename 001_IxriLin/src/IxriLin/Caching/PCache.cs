/*
 * Keeps keyed values with optional absolute or sliding expiration, one dictionary of PBox entries
 * per PCache instance. Each instance registers itself in one of a fixed set of static shard
 * dictionaries, chosen round-robin. A single one-shot timer runs ScavengeExpiredEntries, which
 * walks every registered instance, removes expired entries and re-arms itself. A sliding window is
 * stored as an absolute deadline that reads, the indexer setter and ResetSlidingExpiration push
 * forward. Remove and expiry notify OnItemRemoved asynchronously, and BackupCache and RestoreCache
 * turn entries into one byte array and back.
 */
using System;
using System.Web.Caching;
using System.Collections.Generic;
using System.Threading;
using System.Runtime.Serialization.Formatters.Binary;
using IxriLin.Comet;
using IxriLin;
using BinarySerialization;
using CacheManagement;
using ClientSessions;
using ClientWriter;

namespace IxriLin.Caching {
     /// <summary>
     /// Entries are guarded by locking the entries dictionary for membership and each PBox for its
     /// expiration fields.
     /// </summary>
     public class PCache : IDisposable {
          /// <summary>
          /// Copied from System.Web.Caching.Cache in the static constructor; entries compare
          /// against these values to tell whether an expiration is set.
          /// </summary>
          public static readonly TimeSpan NoSlidingExpiration;
          public static readonly DateTime NoAbsoluteExpiration;
          /// <summary>
          /// Registration key in the shard: a Guid, then "#", then the shard index. Dispose does
          /// nothing while it is null.
          /// </summary>
          internal string entryKey;
          internal int segmentIndex;
          /// <summary>
          /// One dictionary per shard, created on first construction; the scavenger iterates these
          /// to reach every registered instance.
          /// </summary>
          internal static List<Dictionary<string, PCache>> segments;
          internal static bool scavengerRunning;
          /// <summary>
          /// Delay in milliseconds before each scavenger run, 7000 by default.
          /// </summary>
          internal static int timerInterval;
          internal Dictionary<string, PBox> entries;
          /// <summary>
          /// Incremented on each construction to spread instances across shards.
          /// </summary>
          internal static long segmentCounter;
          public CachedItemRemovedCallback OnItemRemoved;

          /// <summary>
          /// Unregisters the instance so the scavenger stops visiting it; the entries themselves
          /// stay in place.
          /// </summary>
          public void Dispose() {
               if (entryKey == null) return;
               lock (segments[segmentIndex]) {
                    segments[segmentIndex].Remove(entryKey);
                    if (segments.Count == 0) {
                         ClientConnections.HeartbeatTimer.Dispose();
                         scavengerRunning = false;
                    }
               }
          }

          /// <summary>
          /// Values below 6000 are ignored, so setting 5000 leaves 7000. A new value takes effect
          /// when the scavenger re-arms after its current run.
          /// </summary>
          public static int TimerInterval {
               get {
                    return timerInterval;
               }
               set {
                    if (value < 6000)
                         return;
                    timerInterval = value;
               }
          }

          public PCache() {
               entries = new Dictionary<string, PBox>();
               // Round-robin shard choice: with four shards, the fifth instance gets counter 5 and
               // shard 1.
               segmentIndex = (int)(Interlocked.Add(ref segmentCounter, 1) % CacheManager.EffectiveShardCount());
               lock (segments) {
                    // The first instance fills the shard list under the list lock; later instances
                    // find it already populated.
                    if (segments.Count == 0) {
                         for (int c = 0; c < CacheManager.EffectiveShardCount(); c++)
                              segments.Add(new Dictionary<string, PCache>());
                    }
               }
               lock (segments[segmentIndex]) {
                    // The Guid makes the registration key unique, so this Add does not collide.
                    entryKey = string.Concat(Guid.NewGuid(), "#", segmentIndex.ToString());
                    segments[segmentIndex].Add(entryKey, this);
               }
          }

          static PCache() {
               NoSlidingExpiration = System.Web.Caching.Cache.NoSlidingExpiration;
               NoAbsoluteExpiration = System.Web.Caching.Cache.NoAbsoluteExpiration;
               segments = new List<Dictionary<string, PCache>>();
               scavengerRunning = false;
               timerInterval = 7000;
               segmentCounter = 0;
               AppDomain.CurrentDomain.DomainUnload += new EventHandler(CurrentDomain_DomainUnload);
               if (!scavengerRunning) {
                    scavengerRunning = true;
                    // Due time timerInterval with period Infinite makes a one-shot timer.
                    // ScavengeExpiredEntries re-arms it at the end of each pass, so passes never
                    // overlap.
                    ClientConnections.HeartbeatTimer = new System.Threading.Timer(ScavengeExpiredEntries, null, timerInterval, Timeout.Infinite);
               }
          }
          static void CurrentDomain_DomainUnload(object sender, EventArgs e) {
               try {
                    // Setting IsStopping makes a pass already in progress stop at its next key
                    // check without re-arming.
                    ResponseWriter.IsStopping = true;
                    lock (segments) {
                         scavengerRunning = false;
                         try { ClientConnections.HeartbeatTimer.Dispose(); }
                         catch { }
                    }
               }
               catch
               {
               }
          }


          /// <summary>
          /// The keys of each shard and of each instance are copied under lock and then walked
          /// without it, so inserts and removals during a pass do not break enumeration. Entries
          /// added after the copy wait for the next pass.
          /// </summary>
          internal static void ScavengeExpiredEntries(object sync) {
               Thread.Sleep(1);
               for (int j = 0; j < CacheManager.EffectiveShardCount(); j++) {
                    string[] hitK;
                    lock (segments[j]) {
                         hitK = new string[segments[j].Keys.Count];
                         segments[j].Keys.CopyTo(hitK, 0);
                    }
                    for (int l = 0; l < hitK.Length; l++) {
                         if (ResponseWriter.IsStopping) {
                              try { ClientConnections.HeartbeatTimer.Dispose(); }
                              catch { }
                              return;
                         }
                         PCache hitV;
                         lock (segments[j])
                              segments[j].TryGetValue(hitK[l], out hitV);
                         // Null when the instance was disposed after the snapshot was taken.
                         if (hitV != null) {
                              string[] keys = hitV.GetKeys();
                              foreach (string k in keys) {
                                   if (ResponseWriter.IsStopping) {
                                        try { ClientConnections.HeartbeatTimer.Dispose(); }
                                        catch { }
                                        return;
                                   }
                                   PBox val;
                                   lock (hitV.entries)
                                        hitV.entries.TryGetValue(k, out val);
                                   if (val != null) {
                                        // Checks with refresh false, so scanning never extends a
                                        // sliding entry.
                                        if (hitV.RemoveIfExpired(k, ref val, false))
                                             Thread.Sleep(1);
                                   }
                              }
                         }
                    }
               }
               // Re-arms for one more run; reached only when the pass completes without IsStopping
               // being set.
               ClientConnections.HeartbeatTimer.Change(timerInterval, Timeout.Infinite);
          }

          /// <summary>
          /// An entry counts as expired when an absolute deadline is set and has passed. With
          /// refresh true, a sliding deadline is also moved to now plus the window. Example:
          /// inserted at t with a 10 s window, the deadline is t+10; Get at t+4 moves it to t+14,
          /// while a scavenger check at t+4 leaves it alone. Returns true only when the entry was
          /// removed, after which OnItemRemoved is invoked asynchronously with reason Expired.
          /// </summary>
          internal bool RemoveIfExpired(string key, ref PBox box, bool refresh) {
               bool removed = false;
               object removedObject = null;
               lock (box) {
                    if (box.AbsoluteExpiration != NoAbsoluteExpiration && box.AbsoluteExpiration <= DateTime.Now) {
                         removedObject = box.StoredObject;
                         removed = true;
                    }
                    if (refresh && box.SlidingExpiration != NoSlidingExpiration)
                         box.AbsoluteExpiration = DateTime.Now.Add(box.SlidingExpiration);
               }
               if (!removed)
                    return false;
               lock (entries)
                    entries.Remove(key);
               if (OnItemRemoved != null)
                    OnItemRemoved.BeginInvoke(key, removedObject, CachedItemRemovedReason.Expired, null, null);
               return true;
          }

          /// <summary>
          /// Returns the removed value and raises OnItemRemoved with reason Removed. A missing key,
          /// or a key whose stored value is null, returns null and raises no event.
          /// </summary>
          public object Remove(string key) {
               PBox p;
               object value = null;
               lock (entries) {
                    entries.TryGetValue(key, out p);
                    if (p != null) {
                         value = p.StoredObject;
                         entries.Remove(key);
                    }
               }
               if (value == null) return null;
               if (OnItemRemoved != null)
                    OnItemRemoved.BeginInvoke(key, p.StoredObject, CachedItemRemovedReason.Removed, null, null);
               return value;
          }

          /// <summary>
          /// Same removal as Remove but never raises OnItemRemoved; value is null when the key is
          /// absent.
          /// </summary>
          public void RemoveNoEvent(string key, out object value) {
               PBox p;
               lock (entries) {
                    entries.TryGetValue(key, out p);
                    if (p != null) {
                         value = p.StoredObject;
                         entries.Remove(key);
                    }
                    else {
                         value = null;
                    }
               }
          }

          public void Insert(string key, object value) {
               Insert(key, value, NoAbsoluteExpiration, NoSlidingExpiration);
          }

          public void Insert(string key, object value, TimeSpan slidingExpiration) {
               Insert(key, value, NoAbsoluteExpiration, slidingExpiration);
          }

          public void Insert(string key, object value, DateTime absoluteExpiration) {
               Insert(key, value, absoluteExpiration, NoSlidingExpiration);
          }

          /// <summary>
          /// '+' is reserved because BackupCache joins key and type name with it and RestoreCache
          /// splits at the first '+'. A duplicate key throws rather than replacing; the indexer
          /// setter overwrites instead.
          /// </summary>
          public void Insert(string key, object value, DateTime absoluteExpiration, TimeSpan slidingExpiration) {
               if (key.Contains("+"))
                    throw new Exception("pCache-IN can not contains + at key !!!");
               PBox pd;
               lock (entries) {
                    if (entries.ContainsKey(key))
                         throw new Exception("pCache-IN - this key:" + key + " already added");
                    pd = new PBox() { SlidingExpiration = slidingExpiration, AbsoluteExpiration = absoluteExpiration };
                    PBox p = pd;

                    // A sliding window overrides any absolute date passed in: the deadline becomes
                    // now plus the window, and RemoveIfExpired checks only AbsoluteExpiration.
                    if (slidingExpiration != NoSlidingExpiration)
                         p.AbsoluteExpiration = DateTime.Now.Add(slidingExpiration);
                    p.StoredObject = value;
                    entries.Add(key, p);
               }
          }


          /// <summary>
          /// Each value is read through Get, which drops expired entries and refreshes sliding
          /// ones. It is then copied together with its stored PBox into a new PBox and serialized
          /// under key + "+" + assembly-qualified type name. PBox.PType is set to each value's
          /// runtime type before its box is built.
          /// </summary>
          public void BackupCache(out byte[] backupData, bool encrypted) {
               Backup backup = new Backup();
               byte[] st;
               object pCacheO;
               PBox box;
               foreach (string key in GetKeys()) {
                    pCacheO = Get(key);
                    if (pCacheO == null)
                         continue;
                    PBox.PType = pCacheO.GetType();
                    PBox stored;
                    lock (entries)
                         entries.TryGetValue(key, out stored);
                    if (stored == null)
                         continue;
                    box = new PBox(pCacheO, stored);
                    BinarySerializer.SerializeToBytes(out st, box);
                    backup.Caches.Add(key + "+" + PBox.PType.AssemblyQualifiedName, st);
               }
               // spike real cache size
               long n = DateTime.Now.ToFileTimeUtc();
               // The key has no '+', so RestoreCache skips this entry; its length runs from 2 to
               // 41 bytes, taken from the clock value mod 40.
               backup.Caches.Add(n.ToString(), new byte[n % 40 + 2]);

               PBox<Backup> pBackup = new PBox<Backup>(backup);
               BinarySerializer.SerializeToBytes(out st, pBackup);
               // Bytes from index 12 on are XORed with (i % 10) + bm, where + binds before ^ and
               // bm is the length mod 5. Example: length 103 gives bm 3, so byte 12 is XORed with
               // 5 and byte 19 with 12. RestoreCache applies the same XOR, which undoes it because
               // the length is unchanged.
               if (encrypted) {
                    int bm = st.Length % 5;
                    for (int i = 12; i < st.Length; i++) {
                         st[i] = (byte)(st[i] ^ (i % 10) + bm);
                    }
               }
               backupData = st;
          }

          /// <summary>
          /// isEncrypted must match the flag given to BackupCache, since only then is the XOR
          /// undone before deserialization.
          /// </summary>
          public void RestoreCache(byte[] backupData, bool isEncrypted) {
               byte[] x;
               if (isEncrypted) { // encrypted
                    x = new byte[backupData.Length];
                    int bm = x.Length % 5;
                    for (int i = 0; i < backupData.Length; i++) {
                         if (i >= 12)
                              x[i] = (byte)(backupData[i] ^ (i % 10) + bm);
                         else
                              x[i] = backupData[i];
                    }
               }
               else { // not encrypted
                    x = backupData;
               }
               PBox<Backup> pBackup = (PBox<Backup>)BinarySerializer.DeserializeFromBytes(ref x);
               Backup backup = (Backup)pBackup.StoredObject;
               string[] keys;
               PBox box, pCacheO;
               foreach (string key in backup.Caches.Keys) {
                    string ns = key;
                    // Splits at the first '+' only, so the type name keeps any '+' it contains, as
                    // nested type names do. Keys without '+', such as the padding entry, are
                    // skipped.
                    keys = ns.Split(new char[] { '+' }, 2);
                    if (keys.Length > 1) {
                         PBox.PType = Type.GetType(keys[1]);
                         x = backup.Caches[key];
                         box = (PBox)BinarySerializer.DeserializeFromBytes(ref x);
                         lock (entries)
                              entries.TryGetValue(keys[0], out pCacheO);
                         // A missing key is inserted with its saved expiration fields, so a
                         // sliding entry restarts its window from now. An existing key only has
                         // its value replaced and keeps its current deadline.
                         if (pCacheO == null)
                              Insert(keys[0], box.StoredObject, box.AbsoluteExpiration, box.SlidingExpiration);
                         else lock (pCacheO)
                                   pCacheO.StoredObject = box.StoredObject;
                    }
               }
          }

          /// <summary>
          /// Maps key plus type name to serialized entries, plus one padding entry; BinaryFormatter
          /// requires the [Serializable] attribute.
          /// </summary>
          [Serializable]
          public class Backup {

               public Dictionary<string, byte[]> Caches;

               public Backup() {
                    Caches = new Dictionary<string, byte[]>();
               }
          }

          /// <summary>
          /// Reading refreshes a sliding deadline. An expired entry is removed, with the Expired
          /// callback, and reported as null, which callers cannot tell apart from a stored null.
          /// </summary>
          public object Get(string key) {

               PBox box;
               lock (entries) {
                    entries.TryGetValue(key, out box);
               }
               if (box == null) {
                    return null;
               }
               if (RemoveIfExpired(key, ref box, true)) {
                    return null;
               }
               return box.StoredObject;
          }

          /// <summary>
          /// Extends a sliding entry without reading it. Does nothing for absent keys or entries
          /// without a sliding window, and never removes an expired entry.
          /// </summary>
          internal void ResetSlidingExpiration(string key) {
               PBox pc;
               lock (entries)
                    entries.TryGetValue(key, out pc);
               if (pc == null)
                    return;
               lock (pc)
                    if (pc.SlidingExpiration != NoSlidingExpiration)
                         pc.AbsoluteExpiration = DateTime.Now.Add(pc.SlidingExpiration);
          }

          /// <summary>
          /// Checks presence only: an expired entry that the scavenger has not yet removed still
          /// counts.
          /// </summary>
          public bool ContainsKey(string key) {
               lock (entries)
                    return entries.ContainsKey(key);
          }

          /// <summary>
          /// Like Get, but leaves the sliding deadline unchanged; it still removes an expired
          /// entry.
          /// </summary>
          public object GetNoRefresh(string key) {
               PBox box;
               lock (entries) {
                    entries.TryGetValue(key, out box);
               }
               if (box == null)
                    return null;
               if (RemoveIfExpired(key, ref box, false))
                    return null;
               return box.StoredObject;
          }

          public object this[string key] {
               get {
                    return Get(key);
               }
               // A missing key goes through Insert with no expiration, while the entries lock is
               // held, which the re-entrant Monitor allows. An existing key keeps its expiration
               // settings, gets the new value and has a sliding deadline refreshed, so an expired
               // entry found here is revived rather than removed.
               set {
                    PBox pc;
                    lock (entries) {
                         entries.TryGetValue(key, out pc);
                         if (pc == null) {
                              Insert(key, value);
                              return;
                         }
                    }
                    lock (pc) {
                         pc.StoredObject = value;
                         if (pc.SlidingExpiration != NoSlidingExpiration)
                              pc.AbsoluteExpiration = DateTime.Now.Add(pc.SlidingExpiration);
                    }
               }
          }

          /// <summary>
          /// Includes expired entries that have not yet been scavenged.
          /// </summary>
          public int Count {
               get {
                    int i;
                    lock (entries)
                         i = entries.Count;
                    return i;
               }
          }

          /// <summary>
          /// Returns a copy, so BackupCache and the scavenger can iterate over it while entries
          /// change.
          /// </summary>
          public string[] GetKeys() {
               string[] keys;
               lock (entries) {
                    keys = new string[entries.Keys.Count];
                    entries.Keys.CopyTo(keys, 0);
               }
               return keys;
          }
     }
}
