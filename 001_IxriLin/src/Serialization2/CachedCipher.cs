using System;
using IxriLin.Comet;

namespace Serialization2
{
    /// <summary>
    /// The Base64EncryptedTransfers encoding: text travels as Base64 of its bytes in
    /// CometSettings.SerializationEncoding. Its callers ask for no caching.
    /// </summary>
    internal static class CachedCipher
    {
        internal static void EncryptCached(ref string text, out string converted, bool cached)
        {
            converted = Convert.ToBase64String(CometSettings.SerializationEncoding.GetBytes(text));
        }

        internal static void DecryptCached(ref string text, out string converted, bool cached)
        {
            converted = CometSettings.SerializationEncoding.GetString(Convert.FromBase64String(text));
        }
    }
}
