/*
 * Converts objects to and from bytes with BinaryFormatter, and converts XMLTransfer objects to and
 * from a text form used for transfers. SerializeTransfer writes "[", then the "|"-separated
 * assembly-qualified names of the distinct parameter types, then "]", the XML body and a closing
 * "|". DeserializeTransfer splits that form back into the type list and the XML. Both sides keep
 * XmlSerializer instances in static dictionaries keyed by the type list. The reader also keeps
 * parsed results in a PCache with a ten-second sliding expiration. The two methods share one
 * counter that periodically forces a full garbage collection.
 */
using System;
using System.Runtime.Serialization.Formatters.Binary;
using System.IO;
using System.Runtime.Serialization;
using System.Threading;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Text;
using IxriLin;
using IxriLin.Comet;
using IxriLin.Caching;

namespace BinarySerialization {
     /// <summary>
     /// Thin wrapper over BinaryFormatter; PCache uses it to back up and restore its entries.
     /// </summary>
     internal static class BinarySerializer {
          /// <summary>
          /// Serializes data into a fresh MemoryStream and hands back its contents as a new array
          /// through src; any exception from the formatter reaches the caller.
          /// </summary>
          internal static void SerializeToBytes(out byte[] src, ISerializable data) {
               BinaryFormatter formatter = new BinaryFormatter();
               using (MemoryStream memory = new MemoryStream()) {
                    formatter.Serialize(memory, data);
                    src = memory.ToArray();
               }
          }

          /// <summary>
          /// Reads one object graph from the start of data and casts the root to ISerializable, so
          /// a root that does not implement it ends in an InvalidCastException; data itself is not
          /// reassigned despite ref.
          /// </summary>
          internal static ISerializable DeserializeFromBytes(ref byte[] data) {
               using (MemoryStream memory = new MemoryStream(data)) {
                    BinaryFormatter formatter = new BinaryFormatter();
                    ISerializable ret = (ISerializable)formatter.Deserialize(memory);
                    return ret;
               }
          }
     }

}

namespace Parsing {
     internal static class XmlTransferCodec {

          /// <summary>
          /// Writer-side cache, keyed by the exact type header SerializeTransfer builds, leading
          /// "[" included, for example "[|System.String, mscorlib, ...".
          /// </summary>
          internal static Dictionary<string, XmlSerializer> serializerCacheByTypes;
          /// <summary>
          /// Reader-side cache, keyed by the type list with "[" trimmed, or by "non".
          /// </summary>
          internal static Dictionary<string, XmlSerializer> serializerCacheByName;
          /// <summary>
          /// Parsed XMLTransfer objects keyed by the incoming text, so identical input within the
          /// sliding window returns the same instance.
          /// </summary>
          internal static PCache transferCache;

          static XmlTransferCodec() {
               serializerCacheByTypes = new Dictionary<string, XmlSerializer>();
               serializerCacheByName = new Dictionary<string, XmlSerializer>();
               gcCounter = 0;
               transferCache = new PCache();
          }
          /// <summary>
          /// Shared by SerializeTransfer and DeserializeTransfer; see the collection checks at the
          /// end of each.
          /// </summary>
          internal static long gcCounter;
          internal static void SerializeTransfer(out StringBuilder json, ref XMLTransfer o) {
              
               json = new StringBuilder();
               json.Append("[");
               byte[] p;

               using (MemoryStream memory = new MemoryStream()) {
                    List<Type> types = new List<Type>();
                    // Each distinct runtime type is recorded once, in order of first appearance.
                    // Because json already holds "[", the length test is always true and every
                    // name gets a leading "|". Example: parameters ("a", 1, "b") give
                    // "[|System.String, ...|System.Int32, ...". An empty array gives just "[".
                    for (int n = 0; n < o.parameters.Length; n++) {
                         Type t = o.parameters[n].GetType();
                         if (!types.Contains(t)) {
                              if (json.Length > 0)
                                   json.Append("|");
                              types.Add(t);
                              json.Append(t.AssemblyQualifiedName);
                         }
                    }
                    string typeKey = json.ToString();
                    XmlSerializer xml;
                    lock (serializerCacheByTypes)
                         serializerCacheByTypes.TryGetValue(typeKey, out xml);
                    // Two threads can both miss and build a serializer; the indexer assignment
                    // below lets the later one overwrite instead of throwing on the duplicate key.
                    if (xml == null) {

                         // The parameter types are passed as extra types so the serializer accepts
                         // these runtime types inside parameters.
                         xml = new XmlSerializer(typeof(XMLTransfer), types.ToArray());
                         lock (serializerCacheByTypes)
                              serializerCacheByTypes[typeKey] = xml;

                    }
                    types.Clear();

                    xml.Serialize(memory, o);

                    p = memory.ToArray();

               }
               json.Append("]");
               {
                    // The bytes are decoded with the same encoding the reader uses. The XML
                    // declaration and that namespace attribute are stripped, so the text after "]"
                    // starts at the root element.
                    string t = CometSettings.SerializationEncoding.GetString(p).Replace("<?xml version=\"1.0\"?>", "");
                    t = t.Replace("xmlns=\"http://schemas.datacontract.org/2004/07/System.\"", "").Trim();
                    json.Append(t);
                    if (CometSettings.base64EncryptedTransfers) json = json.Replace("\"", "#q#");
                    json.Append("|");
                    try {
                         // The counter starts at 0, so the first call collects and resets it to 2.
                         // The next collection comes when it reaches 101, 99 calls later.
                         // DeserializeTransfer bumps the same counter, so calls on both sides move
                         // it. Exceptions from the collection are swallowed.
                         if (Interlocked.Increment(ref gcCounter) % 100 == 1) {
                              GC.Collect();
                              GC.WaitForPendingFinalizers();
                              Interlocked.Exchange(ref gcCounter, 2);
                         }
                    }
                    catch (Exception) {
                    }
               }
          }

          /// <summary>
          /// On a miss, the caller's json is rewritten through ref and ends up holding only the
          /// type header "[|T1|T2"; on a cache hit it is unchanged. Returns null when the text has
          /// no "]".
          /// </summary>
          internal static XMLTransfer DeserializeTransfer(ref string json) {
               // The placeholder-replaced text serves only as the cache key; parsing below works
               // on json itself.
               string param = json.Replace("_SERIALIZATIONDATA_", "< ?xml version=\"1.0\"?>");
               XMLTransfer xr;
               // Lookup, parse and insert all run under this lock, so one thread parses at a time
               // and serializerCacheByName.Add is never reached by two threads at once.
               lock (transferCache) {
                    if (!transferCache.ContainsKey(param)) {
                         string types = string.Empty;
                         // The first "]" ends the header; everything after it, trailing "|"
                         // included, goes into types.
                         int m = json.IndexOf("]");
                         if (m < 0) return null;
                         types = json.Substring(m + 1, json.Length - (m + 1));
                         json = json.Replace("]" + types, string.Empty);
                         // json now holds the type list "[|T1|T2" and types the XML with its
                         // closing "|".
                         string typeList = json.TrimStart('[');
                         // typeList begins with "|", so the split yields an empty first element,
                         // which is skipped below. The cache key here is the trimmed list, unlike
                         // the writer's key, which keeps "[".
                         string[] typs = typeList.Split(new char[] { '|' });
                         byte[] data = CometSettings.SerializationEncoding.GetBytes(types.TrimEnd('|'));
                         using (MemoryStream m2 = new MemoryStream(data)) {

                              XmlSerializer xml;
                              lock (serializerCacheByName)
                                   if (typs.Length > 0) {
                                        serializerCacheByName.TryGetValue(typeList, out xml);
                                   }
                                   else {
                                        serializerCacheByName.TryGetValue("non", out xml);
                                   }
                              if (xml == null) {

                                   if (typs.Length > 0) {
                                        List<Type> tys = new List<Type>();
                                        foreach (string s in typs) {
                                             if (!string.IsNullOrEmpty(s)) {
                                                  // Type.GetType is given the assembly-qualified names
                                                  // the writer emits. A name that cannot be resolved
                                                  // aborts with an exception that names it, and no
                                                  // serializer is cached.
                                                  Type ty = Type.GetType(s);
                                                  if (ty != null)
                                                       tys.Add(ty);
                                                  else
                                                       throw (new Exception("IxriLin type does not exist : " + s));
                                             }
                                        }
                                        xml = new XmlSerializer(typeof(XMLTransfer), tys.ToArray());
                                        lock (serializerCacheByName)
                                             serializerCacheByName.Add(typeList, xml);
                                   }
                                   else {
                                        xml = new XmlSerializer(typeof(XMLTransfer));
                                        lock (serializerCacheByName)
                                             serializerCacheByName.Add("non", xml);
                                   }
                              }

                              xr = (XMLTransfer)xml.Deserialize(m2);
                              {
                                   // Stored with a ten-second sliding window, so each hit read
                                   // through Get pushes expiry another ten seconds out.
                                   transferCache.Insert(param, xr, new TimeSpan(0, 0, 10));
                              }
                         }
                    }
                    else {
                         // Get extends the sliding window. If the entry has expired but has not
                         // yet been scavenged, Get removes it and returns null.
                         xr = (XMLTransfer)transferCache.Get(param);
                    }
               }
               try {
                    // Same scheme as in SerializeTransfer but with modulus 12: after a reset to 2,
                    // the next collection comes at 13, that is 11 calls later.
                    if (Interlocked.Increment(ref gcCounter) % 12 == 1) {
                         GC.Collect();
                         GC.WaitForPendingFinalizers();
                         Interlocked.Exchange(ref gcCounter, 2);
                    }
               }
               catch (Exception) {
               }
               return xr;
          }
     }
}
