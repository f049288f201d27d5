/*
 * Reads, writes and removes entries of the shared BufferRegistry.SessionValues dictionary, locking
 * the dictionary itself around each access so callers on different threads do not interleave.
 */
using System.Collections.Generic;
using Registries;

namespace Storage {

    /// <summary>
    /// Thread safe access to the shared session values
    /// </summary>
    internal class SessionStore {

        internal static string GetSessionValue(string aKey) {
            string l_sValue;
            lock (BufferRegistry.SessionValues) {
                BufferRegistry.SessionValues.TryGetValue(aKey, out l_sValue);
            }
            // A missing key, or a stored null, comes back as an empty string.
            if (l_sValue == null)
                return string.Empty;
            return l_sValue;
        }

        internal static void SetSessionValue(string aKey, string aValue) {
            lock (BufferRegistry.SessionValues) {
                // The indexer adds a new key or overwrites an existing one.
                BufferRegistry.SessionValues[aKey] = aValue;
            }
        }

        internal static void RemoveSessionValue(string aKey) {
            lock (BufferRegistry.SessionValues) {
                BufferRegistry.SessionValues.Remove(aKey);
            }
        }
    }
}
