/*
 * Tracks long-poll client connections for an ASP.NET handler and answers their requests.
 * HandleClientRequest routes each request by its parameters. A request may be served as a
 * resource, sent to ProcessClientRequest (which creates a client id, runs the connect, first-joint
 * or joined handlers and registers the modules they return), or, for an existing client, sent to
 * QueueClientRequest or SendClientScript. Per-client state lives in registries split into buckets
 * by an index computed from the client id, and each bucket is locked on its own; the statics here
 * have their own locks. UnregisterClient tears that state down in a fixed order, and
 * ResolveClientResponse drains a client's output buffer into the waiting request. A domain-bound
 * key check in IsLicenseValid and GetTimeSlot yields an odd or even value, and
 * ProcessClientRequest uses it to accept or refuse remote connections.
 */
using System;
using System.Web;
using System.Collections.Generic;
using System.Text;
using System.Security.Cryptography;
using System.Web.UI;
using System.Web.UI.HtmlControls;

namespace ClientSessions
{
    internal static partial class ClientConnections
    {
        /// <summary>
        /// When true, ProcessClientRequest sends calls flagged isVisualJSCall to
        /// secondaryConnectedHandlers and chooses between connectedHandlers and the dispatcher by
        /// whether ClientId is empty. When false, it uses the dispatcher unless the dispatcher has
        /// no handlers and ClientId is empty.
        /// </summary>
        internal static bool LegacyHandlerMode;

        internal static long LastActivityTicks;

        /// <summary>
        /// Gates ConfigureResponseHeaders. It starts true and is switched off for the whole process
        /// the first time header setup throws, so every later request skips header changes.
        /// </summary>
        internal static bool AllowResponseHeaders;
        /// <summary>
        /// HeaderValuePrefix and HeaderValueSuffix are wrapped around agj(1416) to form the value
        /// of the second header that ConfigureResponseHeaders appends. The suffix starts empty.
        /// </summary>
        internal static string HeaderValuePrefix;
        internal static string HeaderValueSuffix;

        /// <summary>
        /// Rolling counter embedded in each generated client id. It starts at -1, so the first
        /// GenerateClientId call yields 0, and it wraps modulo EffectiveShardCount under
        /// CounterLock.
        /// </summary>
        internal static Int32 ClientIdCounter;

        internal static Int32 SeedStep;
        internal static Int32 SeedOffset;

        internal static bool AllowReconnect;

        /// <summary>
        /// Decides when remote connections run the key check. It is seeded with the current
        /// millisecond and rises by one per remote request until it reaches 10001. Whenever it
        /// reads positive and odd, GetTimeSlot runs and the counter is forced to -60 after an odd
        /// result or to 10001 after an even one. After -60 the next check comes 61 remote requests
        /// later; 10001 is odd and never incremented, so every following remote request checks
        /// again.
        /// </summary>
        internal static long RequestCounter;

        /// <summary>
        /// Reference domain for IsLicenseValid. Its number of dot-separated labels decides how many
        /// trailing labels of the request host are hashed, and while it is empty every check fails.
        /// </summary>
        internal static string ExpectedDomain;

        /// <summary>
        /// Colon-separated decimal character codes in the layout BuildEncodedToken produces. While
        /// null, GetTimeSlot skips validation and returns an odd value.
        /// </summary>
        internal static string LicenseKey;

        /// <summary>
        /// Compared with LicenseKey.Length in GetTimeSlot after a successful validation; a mismatch
        /// turns the result even.
        /// </summary>
        internal static Int32 LicenseKeyLength;
        /// <summary>
        /// Shared digest instance for ComputeMd5Hex. Every ComputeHash call is serialized by
        /// locking on it.
        /// </summary>
        internal static MD5CryptoServiceProvider Md5Hasher;

        /// <summary>
        /// Per-position key for the character XOR in BuildEncodedToken and IsLicenseValid. It is
        /// indexed in step with both the hash string and the formatted date, so it must be at least
        /// as long as each of them or the indexing throws.
        /// </summary>
        internal static string XorKey;
        /// <summary>
        /// Thirty-one prefix strings. GenerateClientId indexes this array with a value from 0 to 29
        /// and upper-cases the entry when the index is even.
        /// </summary>
        internal static string[] ClientIdPrefixes;

        /// <summary>
        /// Seeded with the current millisecond. NextRandom serializes access to it because
        /// System.Random is not thread-safe.
        /// </summary>
        internal static System.Random RandomSource;
        internal static Dictionary<string, string> StringCache;
        internal static Dictionary<string, byte[]> ChunkBuffers;

        internal static Dictionary<string, byte[]> ScriptBuffers;

        internal static Dictionary<string, byte[]> BinaryCache;

        internal static Dictionary<string, List<string>> ClientGroups;
        internal static System.Threading.Timer HeartbeatTimer;
        /// <summary>
        /// Guard against running UnregisterClient twice at once for the same target. A key is
        /// either the bare client id (whole-client teardown) or client id plus open id (one
        /// connection). A present key makes a concurrent or nested call for the same target return
        /// at once.
        /// </summary>
        internal static Dictionary<string, bool> ActiveConnectionKeys;

        /// <summary>
        /// Serializes the seed and counter updates in GenerateClientId so that two ids minted at
        /// the same moment never see the same tid and counter pair.
        /// </summary>
        internal static object CounterLock;
        internal static string LastMessage;

        /// <summary>
        /// Called once per posted file by ProcessUploadedFiles. If it is unset, each call throws,
        /// and the surrounding catch logs the stack trace and moves on to the next file.
        /// </summary>
        internal static IxriLin.Comet.OnFileUploadRequest FileUploadHandler;

        /// <summary>
        /// Cryptographic generator behind NextIdEntropy. GetBytes calls are serialized with a lock
        /// on the instance.
        /// </summary>
        private static readonly RNGCryptoServiceProvider IdRandom = new RNGCryptoServiceProvider();

        /// <summary>
        /// Draws eight random bytes and reads them as an unsigned 64-bit value, so the result spans
        /// the whole ulong range. GenerateClientId uses one draw to pick the prefix index and a
        /// second as the id's numeric tail.
        /// </summary>
        private static ulong NextIdEntropy()
        {
            byte[] b = new byte[8];
            lock (IdRandom)
            {
                IdRandom.GetBytes(b);
            }
            return BitConverter.ToUInt64(b, 0);
        }

        /// <summary>
        /// Calls aiq first and then sets every static to its starting value. The dictionaries and
        /// lock objects must exist before any method here locks on them, which the static
        /// constructor guarantees by running before the first member access.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static ClientConnections()
        {
            bi.Bootstrap.aiq();
            LegacyHandlerMode = false;
            LastActivityTicks = 0;
            AllowResponseHeaders = true;
            HeaderValuePrefix = bh.StringTable.agj(7732);
            HeaderValueSuffix = String.Empty;
            ClientIdCounter = -1;
            SeedStep = 1;
            SeedOffset = 0;
            AllowReconnect = true;
            // The seed is a millisecond from 0 to 999. Its parity decides whether the first or the
            // second remote request runs the key check: an odd seed checks at once, while an even
            // one is incremented to odd first.
            RequestCounter = DateTime.Now.Millisecond;
            ExpectedDomain = String.Empty;
            LicenseKey = null;
            LicenseKeyLength = 0;
            Md5Hasher = new MD5CryptoServiceProvider();
            XorKey = bh.StringTable.agj(7746);
            ClientIdPrefixes = new string[]
                { bh.StringTable.agj(7890), bh.StringTable.agj(7896), bh.StringTable.agj(7902), bh.StringTable.agj(7908), bh.StringTable.agj(7914),
                  bh.StringTable.agj(7920), bh.StringTable.agj(7926), bh.StringTable.agj(7932), bh.StringTable.agj(7938), bh.StringTable.agj(7944),
                  bh.StringTable.agj(7950), bh.StringTable.agj(7956), bh.StringTable.agj(7962), bh.StringTable.agj(7968), bh.StringTable.agj(7974),
                  bh.StringTable.agj(7980), bh.StringTable.agj(7986), bh.StringTable.agj(7992), bh.StringTable.agj(7998), bh.StringTable.agj(8004),
                  bh.StringTable.agj(8010), bh.StringTable.agj(8016), bh.StringTable.agj(8022), bh.StringTable.agj(8028), bh.StringTable.agj(8034),
                  bh.StringTable.agj(8040), bh.StringTable.agj(8046), bh.StringTable.agj(8052), bh.StringTable.agj(8058), bh.StringTable.agj(8064),
                  bh.StringTable.agj(8070) };
            // Seeding by millisecond means two processes started in the same millisecond produce
            // the same filler sequence in BuildEncodedToken.
            RandomSource = new Random(DateTime.Now.Millisecond);
            StringCache = new Dictionary<string, string>();
            ChunkBuffers = new Dictionary<string, byte[]>();
            ScriptBuffers = new Dictionary<string, byte[]>();
            BinaryCache = new Dictionary<string, byte[]>();
            ClientGroups = new Dictionary<string, List<string>>();
            ActiveConnectionKeys = new Dictionary<string, bool>();
            CounterLock = new object();
            LastMessage = null;
        }

        #region "Functions"

        /// <summary>
        /// Copies the keys of ConnectedClientIds into a new array while holding its lock. Callers
        /// can then iterate without the lock while clients connect and disconnect.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void GetConnectedClientIds(out string[] c)
        {
            lock (Registries.BufferRegistry.ConnectedClientIds)
            {
                c = new string[Registries.BufferRegistry.ConnectedClientIds.Keys.Count];
                Registries.BufferRegistry.ConnectedClientIds.Keys.CopyTo(c, 0);
            }
        }

        /// <summary>
        /// Handles the page request only when parameter agj(1116) equals agj(1136); otherwise it
        /// returns false so the caller continues. A GetParam exception also counts as not handled.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static bool TryServeClientPage(AsyncRequests.CometAsyncResult c)
        {
            string val = "";

            try
            {
                val = c.GetParam(bh.StringTable.agj(1116));
            }
            catch
            {
                return false;
            }

            if (!string.IsNullOrEmpty(val) && val == bh.StringTable.agj(1136))
            {

                // Three placeholders in the base template are replaced in turn: the request path,
                // HandlerTarget, and the rebuilt query string.
                string msg = Codec.CometScriptBuilder.GetBaseTemplate();
                msg = msg.Replace(bh.StringTable.agj(1142), c.Context.Request.Url.AbsolutePath);
                msg = msg.Replace(bh.StringTable.agj(1170), IxriLin.Comet.CometSettings.HandlerTarget);
                string p = "";
                // Every query parameter except agj(1200) is re-emitted with key and value
                // URL-encoded. Each pair is written as agj(1220), key, agj(1226), value. With two
                // kept parameters the result is prefix k1 separator v1 prefix k2 separator v2.
                for (int k = 0; k < c.Context.Request.QueryString.Count; k++)
                {
                    if (c.Context.Request.QueryString.AllKeys.GetValue(k).ToString() != bh.StringTable.agj(1200))
                    {
                        p += bh.StringTable.agj(1220) + HttpUtility.UrlEncode(c.Context.Request.QueryString.AllKeys.GetValue(k).ToString()) + bh.StringTable.agj(1226)
                             + HttpUtility.UrlEncode(c.Context.Request.QueryString[k]);
                    }
                }
                msg = msg.Replace(bh.StringTable.agj(1232), p);
                c.Context.Response.Write(msg);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Hashes the ASCII bytes of the input and appends each of the 16 digest bytes formatted
        /// with agj(1260). IsLicenseValid and BuildEncodedToken rely on both sides producing the
        /// same string for the same domain.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static string ComputeMd5Hex(string val)
        {
            // ASCII encoding turns every non-ASCII character into '?', so two domains that differ
            // only in such characters hash alike.
            Byte[] Buffer = System.Text.Encoding.ASCII.GetBytes(val);
            Byte[] HashBytes = null;
            // The lock matters because one MD5 instance is shared by every request thread and its
            // ComputeHash keeps internal state between blocks.
            lock (Md5Hasher)
            {
                HashBytes = Md5Hasher.ComputeHash(Buffer);
            }
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < HashBytes.Length; i++)
                sb.Append(HashBytes[i].ToString(bh.StringTable.agj(1260)));
            return sb.ToString();
        }

        /// <summary>
        /// Builds the key string that IsLicenseValid decodes. It writes a two-character header, the
        /// XOR-shifted hash of domainName, and the XOR-shifted long date of expDate. Each
        /// meaningful character is followed by random filler, and the result is emitted as decimal
        /// character codes each followed by agj(1292). An empty or null domain yields an empty
        /// string.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static string BuildEncodedToken(string domainName, DateTime expDate)
        {
            if (String.IsNullOrEmpty(domainName))
                return string.Empty;
            string req = string.Empty;
            // w is 1 or 2 because the upper bound is exclusive. It is the filler count per
            // character, so each encoded character takes w+1 positions, a spacing the decoder
            // reads back from header position 1.
            int w = NextRandom(1, 3);

            // The first header character is code 85 to 99 and carries no information; the decoder
            // skips it.
            req += ((char)(20 + NextRandom(65, 80))).ToString();
            // The second header character stores w as w+50, so it is code 51 or 52. IsLicenseValid
            // recovers w as gen[1]-50.
            req += ((char)(w + 50)).ToString();

            // The domain is hashed exactly as given. IsLicenseValid hashes the lower-cased
            // trailing labels of the host, so the name passed here must already be in that form
            // for the hashes to match.
            string name = ComputeMd5Hex(domainName);

            int c;
            // Each hash character c becomes (c XOR XorKey[i]) + 50; the +50 keeps the codes clear
            // of control characters.
            for (int i = 0; i < name.Length; i++)
            {
                req += ((char)((name[i] ^ XorKey[i]) + 50)).ToString();
                // Only after the first character, the section length is written as length+50. That
                // places it at index 3 of the whole string, where IsLicenseValid reads h.
                if (i == 0)
                {
                    req += ((char)(name.Length + 50)).ToString();
                    c = 1;
                }
                else
                {
                    c = 0;
                }
                // The first character already used one slot for the length, so it gets w-1 fillers
                // and the others get w. Every character therefore spans w+1 positions. With w=2:
                // c0, len, f, c1, f, f, c2, f, f, and so on.
                for (int j = 0; j < w - (c); j++)
                {
                    req += ((char)NextRandom(51, 110)).ToString();
                }
            }

            // The expiry is written as its long-date text with two substitutions, which
            // IsLicenseValid reverses before parsing. Both sides use the current culture, so the
            // generating and checking processes must format and parse dates compatibly.
            name = expDate.ToLongDateString().Replace(bh.StringTable.agj(1268), bh.StringTable.agj(1274)).Replace(bh.StringTable.agj(1280), bh.StringTable.agj(1286));

            // The date section uses the same layout as the hash section: character, its length+50
            // after the first character, then fillers. Its fillers are drawn from 41 to 109 rather
            // than 51 to 109.
            for (int i = 0; i < name.Length; i++)
            {
                req += ((char)((name[i] ^ XorKey[i]) + 50)).ToString();
                if (i == 0)
                {
                    req += ((char)(name.Length + 50)).ToString();
                    c = 1;
                }
                else
                {
                    c = 0;
                }

                for (int j = 0; j < w - (c); j++)
                {
                    req += ((char)NextRandom(41, 110)).ToString();
                }
            }

            string newReq = String.Empty;

            // Flattens to decimal codes plus separator. IsLicenseValid splits the stored key on
            // ':' and skips empty items, so the separator has to be a colon for the round trip to
            // work.
            foreach (char c1 in req)
            {
                newReq += ((int)c1).ToString() + bh.StringTable.agj(1292);
            }

            return newReq;

        }

        /// <summary>
        /// Decodes LicenseKey and accepts the host only if three things hold: the length at index 3
        /// matches the host's hash length, the hash characters match the expected XOR-shifted hash,
        /// and the embedded date is not yet past. Any parse, index or conversion failure returns
        /// false instead of throwing.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static bool IsLicenseValid(string url)
        {
            if (url == null)
                return false;
            if (String.IsNullOrEmpty(ExpectedDomain))
            {
                return false;
            }

            // The host is split into labels, and the number of labels in ExpectedDomain decides
            // how many trailing ones count. With ExpectedDomain of two labels and host a.b.c, the
            // labels b and c are kept.
            string[] m = url.Split(new char[] { '.' });

            int d = ExpectedDomain.Split(new char[] { '.' }).Length;
            // A single-label host such as a machine name is rejected outright.
            if (m.Length < 2)
                return false;
            string s = string.Empty;

            bool f = true;
            try
            {
                // If the host has fewer labels than ExpectedDomain, the start index is negative,
                // the access throws, and the catch returns false.
                for (int i = m.Length - d; i < m.Length; i++)
                {
                    // Empty labels and agj(1298) labels are dropped, and the rest are joined with
                    // agj(1304).
                    if (!(m[i] == string.Empty || m[i] == bh.StringTable.agj(1298)))
                    {
                        if (!f)
                        {
                            s += bh.StringTable.agj(1304);
                        }
                        else f = false;
                        s += m[i];
                    }
                }
            }
            catch
            {
                return false;
            }

            // Lower-casing makes the comparison case-insensitive with respect to the host.
            string name = ComputeMd5Hex(s.ToLower());

            // Each colon-separated item is parsed as Int16 and cast to a char, rebuilding the
            // string BuildEncodedToken produced. A non-numeric or out-of-range item rejects the
            // key.
            string[] arr = LicenseKey.Split(new char[] { ':' });
            string gen = string.Empty;
            foreach (string item in arr)
            {
                if (!string.IsNullOrEmpty(item))
                {
                    try
                    {
                        gen += (char)(Convert.ToInt16(item));
                    }
                    catch
                    {
                        return false;
                    }
                }
            }
            int h;

            try
            {
                // Index 3 holds the hash length stored as length+50. A key shorter than four
                // characters throws here and is rejected.
                h = (gen[3] - 50);
            }
            catch
            {
                return false;
            }
            if (h != name.Length)
                return false;

            // n is the expected encoded hash for this host, built with the same XOR and +50 shift
            // the generator used.
            string n = string.Empty;
            for (int i = 0; i < name.Length; i++)
            {
                n += ((char)((name[i] ^ XorKey[i]) + 50)).ToString();
            }
            try
            {
                // m1 is w from the header. The hash characters sit at 2, 2+(m1+1), 2+2(m1+1), and
                // so on. With m1=1 and h=4 the loop reads indexes 2, 4, 6 and 8, because the bound
                // h*(m1+1) is 8.
                int m1 = (gen[1] - 50);
                s = string.Empty;
                // The for header advances i twice, by m1 and then by one, so the stride is m1+1.
                for (int i = 2; i <= (h * (m1 + 1)); i += m1, i++)
                {
                    s += gen[i];
                }
                if (s != n)
                    return false;

                // x is where the date section starts, just past h characters of m1+1 positions
                // each plus the two header characters. With m1=1 and h=4, x is 10.
                int x = (m1 + 1) * h + 2;

                // The date length sits right after the first date character, mirroring how the
                // hash length follows the first hash character.
                int p = gen[x + 1] - 50;
                s = string.Empty;
                int b = 0;
                // Undoes the +50 shift and the XOR for p characters at the same stride. The XOR
                // key index restarts at zero for the date, matching the generator.
                for (int i = x; i < x + (p * (m1 + 1)); i += m1, i++)
                {
                    s += (char)((gen[i] - 50) ^ XorKey[b++]);
                }

                // Reverses the two substitutions made in BuildEncodedToken so that
                // Convert.ToDateTime sees the original long-date text.
                s = s.Replace(bh.StringTable.agj(1310), bh.StringTable.agj(1316)).Replace(bh.StringTable.agj(1322), bh.StringTable.agj(1328));
                // The key stays valid through the whole expiry date and any time that compares at
                // or after now; an unparsable date throws and is rejected.
                if (Convert.ToDateTime(s) >= DateTime.Now)
                    return true;
            }
            catch
            {
                return false;
            }
            return false;
        }

        /// <summary>
        /// Returns DateTime.Now.Second*2 (even, 0 to 118) or Second*2+1 (odd, 1 to 119).
        /// ProcessClientRequest only looks at the parity: odd lets a remote connection proceed and
        /// even refuses it. The Url argument is the request host.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static Int32 GetTimeSlot(string Url)
        {
            try
            {
                // With no key loaded, validation is skipped and the final return gives an odd
                // value.
                if (LicenseKey != null)
                {
                    if (IsLicenseValid(Url))
                    {
                        // A valid key still yields an even value when its length differs from
                        // LicenseKeyLength.
                        if (LicenseKey.Length != LicenseKeyLength)
                        {
                            return DateTime.Now.Second * 2;
                        }
                        else
                            return DateTime.Now.Second * 2 + 1;

                    }
                    else
                        return DateTime.Now.Second * 2;
                }
            }
            catch (CryptographicException)
            {
                // A CryptographicException from hashing is treated like success. Any other
                // exception propagates to ProcessClientRequest.
                return DateTime.Now.Second * 2 + 1;
            }

            return DateTime.Now.Second * 2 + 1;
        }

        /// <summary>
        /// Returns a value in [i1, i2) from the shared generator. The upper bound is exclusive, so
        /// NextRandom(1, 3) yields 1 or 2 and NextRandom(65, 80) yields 65 to 79.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static int NextRandom(Int32 i1, Int32 i2)
        {
            int i;
            lock (RandomSource)
            {
                i = RandomSource.Next(i1, i2);
            }
            return i;
        }

        /// <summary>
        /// Appends v to whatever byte array is cached under k. For example, an existing {1,2} plus
        /// {3} becomes the new array {1,2,3}. No lock is taken, so callers sharing a dictionary
        /// must synchronize around this call.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void AppendBytes(ref Dictionary<string, byte[]> cache, ref string k, ref byte[] v)
        {
            byte[] cv;
            cache.TryGetValue(k, out cv);
            // A missing key and a key mapped to null both store v itself, not a copy, so later
            // changes to the caller's array show through the cache.
            if (cv == null)
            {
                cache[k] = v;
            }
            else
            {
                // The concatenation copies into a fresh array, so the old cached array is left
                // untouched for anyone still holding it.
                List<Byte> l = new List<Byte>();
                l.AddRange(cv);
                l.AddRange(v);
                cache[k] = l.ToArray();
                l.Clear();
            }
        }

        /// <summary>
        /// Resets the response for streaming. It clears headers and already-written content,
        /// disables kernel caching, sets type and encoding, adds two headers and turns buffering
        /// off so each write reaches the client at once. HandleClientRequest calls it before
        /// writing anything because ClearContent would discard earlier output.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void ConfigureResponseHeaders(ref HttpContext context)
        {
            if (AllowResponseHeaders)
                try
                {
                    // ClearHeaders and AppendHeader throw once headers have been sent, for example
                    // under integrated pipeline restrictions, which is what drops the process into
                    // the no-header path.
                    context.Response.ClearHeaders();
                    context.Response.ClearContent();
                    context.Response.DisableKernelCache();
                    context.Response.ContentType = bh.StringTable.agj(1334);
                    context.Response.ContentEncoding = IxriLin.Comet.CometSettings.SerializationEncoding;
                    context.Response.AppendHeader(bh.StringTable.agj(1368), bh.StringTable.agj(1384));
                    context.Response.AppendHeader(bh.StringTable.agj(1400), HeaderValuePrefix + bh.StringTable.agj(1416) + HeaderValueSuffix);
                    // Buffer and BufferOutput are both set to false so long-poll and chunked
                    // writes are not held back until the request ends.
                    context.Response.Buffer = false;
                    context.Response.BufferOutput = false;
                }
                catch (Exception)
                {
                    // This flag is static, so one failure stops header setup for every later
                    // request in the process, not just this one.
                    AllowResponseHeaders = false;
                }
        }
        /// <summary>
        /// Decides what to do with a connection whose status was not found or whose response could
        /// not be delivered. It returns false only when the client is not in ConnectedClientIds.
        /// Otherwise it either removes a hub registration, keeps the client for a reconnect within
        /// ReConnectToSameInstanceTimeout, or unregisters the connection.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static bool TryRefreshClient(string uniqueId, string openId)
        {
            // The bucket index is computed first because the ShardLocks entry for this client is
            // needed further down.
            Int32 i = BucketIndexing.CacheBuckets.GetBucketIndex(uniqueId);
            // The ConnectedClientIds lock is released before the shard lock is taken, so the two
            // are never held together here.
            lock (Registries.BufferRegistry.ConnectedClientIds)
            {
                if (!Registries.BufferRegistry.ConnectedClientIds.ContainsKey(uniqueId))
                    return false;
            }

            // For the agj(1422) open id on a client registered with the hub, the hub removes the
            // client and nothing else is changed.
            if (openId == bh.StringTable.agj(1422) && Hub.CometHub.IsRegistered(uniqueId, openId))
            {
                Hub.CometHub.RemoveClient(uniqueId, bh.StringTable.agj(1428), true);
                return true;
            }

            if (IxriLin.Comet.CometSettings.LogClientScripts)
            {
                ClientLogging.ScriptLogger.AddLogEntry(uniqueId, openId, bh.StringTable.agj(1434));
            }

            // UnregisterClient runs while ShardLocks[i] is held, so its own locks nest inside this
            // one.
            lock (Registries.BufferRegistry.ShardLocks[i])
            {
                // Reconnect handling needs both a positive timeout and a registered reconnection
                // decision handler; otherwise the connection is unregistered directly.
                if (IxriLin.Comet.CometSettings.ReConnectToSameInstanceTimeout > 0 && IxriLin.Comet.CometWorker.reconnectionDecisionHandlers != null)
                {
                    if (!Registries.BufferRegistry.ReconnectCache.ContainsKey(uniqueId + bh.StringTable.agj(1476)))
                    {
                        // The cache entry under uniqueId plus agj(1490) holds the open id last
                        // accepted for this client.
                        object o = Registries.BufferRegistry.ReconnectCache[uniqueId + bh.StringTable.agj(1490)];
                        if (o != null)
                        {
                            // The same open id coming back means the remembered connection is
                            // reconnecting, so it is kept and nothing is torn down.
                            if (o.ToString() == openId)
                            {
                                return true;
                            }
                            else
                            {
                                // A different open id replaces the remembered one: the old
                                // connection is unregistered first.
                                UnregisterClient(uniqueId, o.ToString());
                                // If unregistering the old connection also cleared the agj(1512)
                                // entry, nothing is left to remember and the method stops.
                                if (!Registries.BufferRegistry.ReconnectCache.ContainsKey(uniqueId + bh.StringTable.agj(1512)))
                                    return true;
                            }
                        }
                        // Removing before inserting replaces any existing entry. The new one
                        // expires after ReConnectToSameInstanceTimeout milliseconds (TimeSpan
                        // days, hours, minutes, seconds, milliseconds). For example, 5000 gives a
                        // five-second window.
                        Registries.BufferRegistry.ReconnectCache.Remove(uniqueId + bh.StringTable.agj(1534));
                        Registries.BufferRegistry.ReconnectCache.Insert(uniqueId + bh.StringTable.agj(1556), openId, new TimeSpan(0, 0, 0, 0, IxriLin.Comet.CometSettings.ReConnectToSameInstanceTimeout));
                    }
                    else
                    {
                        UnregisterClient(uniqueId, openId);
                    }
                }
                else
                {
                    UnregisterClient(uniqueId, openId);
                }
            }
            // Reached on every path past the first check, including after an unregister, so a true
            // result does not mean the client survived.
            return true;

        }

        /// <summary>
        /// Tears down one connection (openId) or, for the whole-client marker, the entire client.
        /// Listeners are detached first. When other connections of the same client remain, it stops
        /// before touching client-wide state. Otherwise it removes the client from the reconnect
        /// cache, ConnectedClientIds, the output buffers, the session index and the caches, and
        /// finally raises disconnectedHandlers.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void UnregisterClient(string uniqueId, string openId)
        {
            lock (ActiveConnectionKeys)
            {
                // A whole-client teardown in progress blocks every per-connection teardown of that
                // client. A per-connection one in progress only blocks the same connection.
                if (ActiveConnectionKeys.ContainsKey(uniqueId))
                    return;

                if (ActiveConnectionKeys.ContainsKey(uniqueId + openId))
                    return;
                // The key form chosen here must match the removal at the end, which picks its form
                // by the same kind of comparison.
                if (openId == bh.StringTable.agj(1578))
                {
                    ActiveConnectionKeys.Add(uniqueId, true);
                }
                else
                    ActiveConnectionKeys.Add(uniqueId + openId, true);
            }

            Int32 i = BucketIndexing.CacheBuckets.GetBucketIndex(uniqueId);

            IxriLin.Comet.ClientCodeStatus ccs = null;
            bool hasOpenIds = false;
            // The hub is told first so no new messages are routed to this connection while the
            // registries are being cleared.
            Hub.CometHub.Unregister(uniqueId, openId);


            lock (Registries.BufferRegistry.ClientStatuses[i]) // disable client
            {
                Registries.BufferRegistry.ClientStatuses[i].TryGetValue(uniqueId, out ccs);
                if (ccs != null)
                {
                    // For a single connection, only its entry in uniqueIds is dropped, and
                    // hasOpenIds records whether siblings survive. The client-wide status is
                    // removed once none remain or when the whole client is targeted.
                    if (openId != bh.StringTable.agj(1584))
                    {
                        ccs.uniqueIds.Remove(openId);
                        if (ccs.uniqueIds.Count > 0)
                        {
                            hasOpenIds = true;
                        }
                        else
                            Registries.BufferRegistry.ClientStatuses[i].Remove(uniqueId);
                    }
                    else
                        Registries.BufferRegistry.ClientStatuses[i].Remove(uniqueId);
                }
            }

            // Pending listeners for the client are either dropped as a group when the list is
            // empty or, for one connection, marked RouteResult.None so the worker skips them. An
            // empty list also clears hasOpenIds, so the client-wide teardown continues.
            lock (Registries.BufferRegistry.NewListeners[i])
            {
                if (Registries.BufferRegistry.NewListeners[i].ContainsKey(uniqueId))
                {
                    // Only an empty list is removed here; a non-empty list is marked but stays in
                    // place.
                    if (Registries.BufferRegistry.NewListeners[i][uniqueId].Count == 0)
                    {
                        Registries.BufferRegistry.NewListeners[i].Remove(uniqueId);
                        hasOpenIds = false;
                    }
                    else if (openId != bh.StringTable.agj(1590))
                    {
                        foreach (var item in Registries.BufferRegistry.NewListeners[i][uniqueId])
                        {
                            if (item.Kind == openId)
                            {
                                item.Mode = ClientConnections.RouteResult.None;
                            }
                        }
                    }
                }
            }
            // Active listeners get the same treatment as pending ones, but their state does not
            // affect hasOpenIds.
            lock (Registries.BufferRegistry.ActiveListeners[i])
            {
                if (Registries.BufferRegistry.ActiveListeners[i].ContainsKey(uniqueId))
                {
                    if (Registries.BufferRegistry.ActiveListeners[i][uniqueId].Count == 0)
                    {
                        Registries.BufferRegistry.ActiveListeners[i].Remove(uniqueId);
                    }
                    else if (openId != bh.StringTable.agj(1596))
                    {
                        foreach (var item in Registries.BufferRegistry.ActiveListeners[i][uniqueId])
                        {
                            if (item.Kind == openId)
                            {
                                item.Mode = ClientConnections.RouteResult.None;
                            }
                        }
                    }
                }

            }

            // The guard key is released before the client-wide part, so a new teardown for the
            // same target may start during the remaining steps.
            lock (ActiveConnectionKeys)
            {
                if (openId == bh.StringTable.agj(1602))
                    ActiveConnectionKeys.Remove(uniqueId);
                else
                    ActiveConnectionKeys.Remove(uniqueId + openId);
            }

            // Other connections of this client still exist, so its buffer, session links and cache
            // entries must stay.
            if (hasOpenIds)
            {
                return;
            }

            // Both reconnect-cache entries for the client are removed so a later request cannot
            // resume a client that is gone.
            Registries.BufferRegistry.ReconnectCache.Remove(uniqueId + bh.StringTable.agj(1608));
            Registries.BufferRegistry.ReconnectCache.Remove(uniqueId + bh.StringTable.agj(1630));

            lock (Registries.BufferRegistry.ConnectedClientIds)
            {
                // The active-request count is decremented only when this call actually removed the
                // id, pairing with the single increment in ProcessClientRequest. An id that was
                // absent and had no status means another teardown already finished, so the method
                // stops.
                if (Registries.BufferRegistry.ConnectedClientIds.Remove(uniqueId))
                    ClientWriter.ResponseWriter.DecrementActiveRequests();
                else if (ccs == null)
                    return;
            }
            IxriLin.Comet.CometWorker.Groups.UnpinClient(uniqueId);
            OutputBuffers.OutputBufferStore.RemoveBuffer(uniqueId);

            if (IxriLin.Comet.CometSettings.LogClientScripts)
            {
                ClientLogging.ScriptLogger.AddLogEntry(uniqueId, openId, bh.StringTable.agj(1644));
            }
            if (ccs != null)
            {
                // A non-empty session value is what ProcessClientRequest stored for a joined
                // client, and it is used to free the matching resource.
                string newName = Storage.SessionStore.GetSessionValue(uniqueId);
                if (newName != string.Empty)
                {
                    Storage.SessionStore.RemoveSessionValue(uniqueId);
                    ClientWriter.ResponseWriter.RemoveClientResource(uniqueId, newName);
                }
                // The session-to-clients index is bucketed by session id, not client id. The
                // session's set is dropped once its last client leaves, so empty sets do not pile
                // up.
                if (!String.IsNullOrEmpty(ccs.SessionId))
                {
                    Int32 o = BucketIndexing.CacheBuckets.ComputeBucket(ccs.SessionId);
                    lock (Registries.BufferRegistry.SessionClientIdPrimaryKeys[o])
                    {
                        if (Registries.BufferRegistry.SessionClientIdPrimaryKeys[o].ContainsKey(ccs.SessionId))
                        {
                            Registries.BufferRegistry.SessionClientIdPrimaryKeys[o][ccs.SessionId].Remove(uniqueId);
                            if (Registries.BufferRegistry.SessionClientIdPrimaryKeys[o][ccs.SessionId].Count == 0)
                            {
                                Registries.BufferRegistry.SessionClientIdPrimaryKeys[o].Remove(ccs.SessionId);
                            }
                        }
                    }
                }
            }
            IxriLin.Comet.ResourceManager.FreeClientResources(uniqueId);

            string[] clientsToDisConnect = null;
            // The pending ExcludedNames are taken as a snapshot and cleared under the lock, then
            // purged from the cache outside it so cache work does not block other writers.
            lock (Caching2.ComponentRegistry.ExcludedNames)
            {
                if (Caching2.ComponentRegistry.ExcludedNames.Count > 0)
                {
                    clientsToDisConnect = Caching2.ComponentRegistry.ExcludedNames.ToArray();
                    Caching2.ComponentRegistry.ExcludedNames.Clear();
                }
            }
            if (clientsToDisConnect != null)
            {
                foreach (string item in clientsToDisConnect)
                {
                    CacheManagement.CacheManager.RemoveAllForKey(item);
                }
            }
            // The client's own cache entries are purged last, after everything that might still
            // read them.
            CacheManagement.CacheManager.RemoveAllForKey(uniqueId);
            try
            {
                // A full collection runs whenever the shared counter lands on a value that is 1
                // modulo 12, and the counter is then reset to 2. From 2 the next hit is 13, so a
                // collection follows every eleventh call after a reset.
                if (System.Threading.Interlocked.Increment(ref Parsing.XmlTransferCodec.gcCounter) % 12 == 1)
                {
                    GC.Collect();
                    GC.WaitForPendingFinalizers();
                    System.Threading.Interlocked.Exchange(ref Parsing.XmlTransferCodec.gcCounter, 2);
                }
            }
            catch (Exception)
            {
            }
            try
            {
                // Handler exceptions are swallowed so a faulty subscriber cannot stop the teardown
                // from completing.
                if (IxriLin.Comet.CometWorker.disconnectedHandlers != null)
                {
                    IxriLin.Comet.CometWorker.disconnectedHandlers(uniqueId);
                }
            }
            catch (Exception)
            {
            }
        }


        /// <summary>
        /// Creates or resumes a client for a connect request and writes its bootstrap script. A
        /// non-empty automaticDomId puts it in joint mode: the first client for that id runs the
        /// first-joint handler, and later ones copy that client's cached modules. Refusals write a
        /// message and return a table string; success returns an empty string.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static string ProcessClientRequest(string automaticDomId, ref AsyncRequests.CometAsyncResult asyncRequest)
        {
            string requestedAutoDomId;
            IxriLin.Comet.ConnectionDetails cd;
            string requestpath;
            string uniqueId;
            string rootPath;
            Dictionary<string, object> modules;
            bool isFirstJoint;

            // The loop repeats only when a later joint client cannot find all of the first
            // client's modules in the cache. It then undoes its registration, sleeps a second and
            // tries again, reusing the same id because the channel was already set.
            while (true)
            {
                // requestedAutoDomId wraps the joint id in agj(1672) and agj(1712) for the client
                // script; it stays empty outside joint mode.
                bool canUseAutoDom = automaticDomId != string.Empty;

                requestedAutoDomId = string.Empty;
                if (canUseAutoDom)
                {
                    requestedAutoDomId = bh.StringTable.agj(1672) + automaticDomId + bh.StringTable.agj(1712);
                }

                cd = new IxriLin.Comet.ConnectionDetails();

                requestpath = "";

                // SessionID can throw when session state is unavailable; the id then stays empty
                // and the reconnect path below is skipped.
                string sessionId = String.Empty;

                if (asyncRequest.Context.Session != null)
                {
                    try
                    {
                        sessionId += asyncRequest.Context.Session.SessionID;
                    }
                    catch (Exception)
                    {
                    }
                }

                uniqueId = string.Empty;
                cd.url = asyncRequest.Context.Request.Url;
                // Request parameters are copied into cd so handlers get a detached snapshot of the
                // request.
                foreach (string key in asyncRequest.Context.Request.Params.Keys)
                {
                    cd.RequestParams.Add(key, asyncRequest.Context.Request.Params[key]);
                }
                cd.requestPath = asyncRequest.Context.Request.Path;
                cd.url = asyncRequest.Context.Request.Url;
                cd.urlReferrer = asyncRequest.Context.Request.UrlReferrer;
                cd.userAgent = asyncRequest.Context.Request.UserAgent;
                cd.userHostAddress = asyncRequest.Context.Request.UserHostAddress;
                // When UserHostAddress is empty, two server variables are tried in turn, and each
                // lookup's exception is ignored.
                if (String.IsNullOrEmpty(cd.userHostAddress))
                {
                    try
                    {
                        cd.userHostAddress = HttpContext.Current.Request.ServerVariables[bh.StringTable.agj(1722)];
                    }
                    catch
                    {
                    }
                    if (String.IsNullOrEmpty(cd.userHostAddress))
                    {
                        try
                        {
                            cd.userHostAddress = HttpContext.Current.Request.ServerVariables[bh.StringTable.agj(1766)];
                        }
                        catch
                        {
                        }
                    }
                }
                cd.userHostName = asyncRequest.Context.Request.UserHostName;
                if (asyncRequest.Context.Request.UserLanguages != null)
                {
                    cd.UserLanguages = (string[])asyncRequest.Context.Request.UserLanguages.Clone();
                }
                cd.isSecureConnection = asyncRequest.Context.Request.IsSecureConnection;
                cd.isAuthenticated = asyncRequest.Context.Request.IsAuthenticated;
                cd.sessionId = sessionId;
                cd.context = asyncRequest.Context;


                requestpath = cd.Url.AbsolutePath;
                // A configured HandlerTarget replaces the request path as the endpoint written
                // into the client script.
                if (!string.IsNullOrEmpty(IxriLin.Comet.CometSettings.HandlerTarget))
                {
                    requestpath = IxriLin.Comet.CometSettings.HandlerTarget;
                }

                // The value under agj(1812) becomes the ClientId that selects the dispatcher route
                // for handler calls below. The presence check uses agj(1792).
                if (cd.RequestParams.ContainsKey(bh.StringTable.agj(1792)))
                {
                    asyncRequest.ClientId = cd.RequestParams[bh.StringTable.agj(1812)];
                }

                // This runs at most once per process, because DelayStep is set to 2 and the
                // condition requires it to be below 1.
                if (!asyncRequest.Context.Request.IsLocal && Cryptography2.CipherCodec.IsFallback && ClientWriter.ResponseWriter.DelayStep < 1)
                {
                    ClientWriter.ResponseWriter.DelayMarker = bh.StringTable.agj(1832);
                    ClientWriter.ResponseWriter.DelayStep = 2;
                }

                if (cd.RequestParams.ContainsKey(bh.StringTable.agj(1860)) && cd.RequestParams[bh.StringTable.agj(1872)].Trim() == bh.StringTable.agj(1884))
                {
                    cd.isVisualJSCall = true;
                }

                // A request can resume an existing client only when all of these hold: a
                // reconnection decision handler exists, the call is not flagged isVisualJSCall,
                // the request is closed, the reconnect timeout is positive and there is a session
                // id.
                if (IxriLin.Comet.CometWorker.reconnectionDecisionHandlers != null && !cd.isVisualJSCall && asyncRequest.IsClosed && IxriLin.Comet.CometSettings.ReConnectToSameInstanceTimeout > 0 && !String.IsNullOrEmpty(sessionId))
                {
                    // This looks up the client ids that TryLoadClientStatus recorded for this
                    // session on their first connection.
                    Int32 i = BucketIndexing.CacheBuckets.ComputeBucket(sessionId);

                    Dictionary<string, bool> uIds;
                    lock (Registries.BufferRegistry.SessionClientIdPrimaryKeys[i])
                    {
                        Registries.BufferRegistry.SessionClientIdPrimaryKeys[i].TryGetValue(sessionId, out uIds);
                    }

                    if (uIds != null)
                    {
                        lock (uIds)
                        {
                            bool resume = false;
                            // Each candidate id is offered to the decision handler in turn, and
                            // the first one for which it sets resume wins.
                            foreach (string k in uIds.Keys)
                            {
                                uniqueId = k;
                                cd.clientId = k;
                                IxriLin.Comet.CometWorker.reconnectionDecisionHandlers(cd, ref resume);

                                if (resume)
                                    break;
                            }
                            if (resume)
                            {
                                cd.clientId = uniqueId;
                                CacheManagement.CacheManager.RemoveKeyGroup(uniqueId);
                                cd.reConnected = true;
                                // The resumed client gets a fresh inline script and keeps its old
                                // id, and the reply is written straight away.
                                string msg = Codec.CometScriptBuilder.BuildInlineScript(uniqueId, requestpath, requestpath, true, requestedAutoDomId, asyncRequest.IsPosted, asyncRequest.Kind);
                                asyncRequest.SetChannel(uniqueId);
                                msg += bh.StringTable.agj(1890);
                                ClientWriter.ResponseWriter.TryWriteResponse(msg, null, ref asyncRequest);

                                // The status entry is recreated if the old one was removed. The
                                // connection kind is added or, if present, its lastOperation is
                                // refreshed so IsClientStale accepts the next poll.
                                Int32 statusIndex = BucketIndexing.CacheBuckets.GetBucketIndex(uniqueId);
                                lock (Registries.BufferRegistry.ClientStatuses[statusIndex])
                                {
                                    if (!Registries.BufferRegistry.ClientStatuses[statusIndex].ContainsKey(uniqueId))
                                    {
                                        Registries.BufferRegistry.ClientStatuses[statusIndex].Add(uniqueId, new IxriLin.Comet.ClientCodeStatus());
                                    }
                                    if (!Registries.BufferRegistry.ClientStatuses[statusIndex][uniqueId].uniqueIds.ContainsKey(asyncRequest.Kind))
                                    {
                                        Registries.BufferRegistry.ClientStatuses[statusIndex][uniqueId].uniqueIds[asyncRequest.Kind] = new IxriLin.Comet.ClientStatus();
                                    }
                                    else
                                    {
                                        Registries.BufferRegistry.ClientStatuses[statusIndex][uniqueId].uniqueIds[asyncRequest.Kind].lastOperation = DateTime.Now;
                                    }
                                }
                                return string.Empty;
                            }
                            else
                            {
                                // No candidate was accepted, so the id fields are cleared and a
                                // new client is created below.
                                cd.clientId = "";
                                uniqueId = string.Empty;
                            }
                        }
                    }
                }


                // On the first pass the channel is empty and a new id is generated. A retry pass
                // finds the id set at the SetChannel below and reuses it.
                if (string.IsNullOrEmpty(asyncRequest.GetChannel()))
                {
                    uniqueId = GenerateClientId(asyncRequest.Kind);
                    cd.clientId = uniqueId;
                }
                else
                {
                    uniqueId = asyncRequest.GetChannel();
                    cd.clientId = asyncRequest.GetChannel();
                }


                // IsPosted was set by HandleClientRequest from a request parameter and marks
                // desktop clients for the script builder.
                if (asyncRequest.IsPosted)
                {
                    cd.isDesktopClient = true;
                }

                // Local requests never run the key check, so mod stays 1 and they always pass the
                // parity test.
                bool isRemote = !asyncRequest.Context.Request.IsLocal;

                asyncRequest.SetChannel(uniqueId);

                Int32 mod = 1;

                if (isRemote)
                {
                    // With the counter at 59, for example, the increment below makes it 60 and the
                    // next remote request moves it to 61, which is odd and triggers a check.
                    long op = System.Threading.Interlocked.Read(ref RequestCounter);
                    if (op > 0 && op % 2 == 1)
                    {
                        mod = GetTimeSlot(cd.url.Host);
                        // An odd slot means the host passed, and the counter is parked at -60 so
                        // the next check is 61 remote requests away. An even slot parks it at
                        // 10001, which is odd and never incremented, so every following remote
                        // request checks again.
                        if (mod % 2 == 1)
                        {
                            System.Threading.Interlocked.Exchange(ref RequestCounter, -60);
                        }
                        else
                        {
                            System.Threading.Interlocked.Exchange(ref RequestCounter, 10001);
                        }
                    }
                    if (System.Threading.Interlocked.Read(ref RequestCounter) < 10001)
                    {
                        System.Threading.Interlocked.Add(ref RequestCounter, 1);
                    }
                }

                // With no connect handler of either kind and no usable dispatcher route, the
                // connection is refused before any state is created.
                if (!canUseAutoDom)
                {
                    if (IxriLin.Comet.CometWorker.connectedHandlers == null && IxriLin.Comet.CometWorker.secondaryConnectedHandlers == null && (!Dispatch2.EventDispatcher.HasHandlers || asyncRequest.ClientId == ""))
                    {
                        ClientWriter.ResponseWriter.TryWriteResponse(bh.StringTable.agj(1922), null, ref asyncRequest);
                        return bh.StringTable.agj(2046);
                    }
                }
                else if (IxriLin.Comet.CometWorker.firstJointHandlers == null)
                {
                    // In joint mode without a first-joint handler, only a dispatcher route with a
                    // non-empty ClientId lets the request continue.
                    if (!Dispatch2.EventDispatcher.HasHandlers || asyncRequest.ClientId == "")
                    {
                        ClientWriter.ResponseWriter.TryWriteResponse(bh.StringTable.agj(2170), null, ref asyncRequest);
                        return bh.StringTable.agj(2284);
                    }
                }

                rootPath = requestpath;
                Int32 i1 = BucketIndexing.CacheBuckets.GetBucketIndex(uniqueId);
                // An even slot from GetTimeSlot refuses the connection. This runs after the
                // handler checks but before any registry is touched.
                if (mod % 2 == 0)
                {
                    ClientWriter.ResponseWriter.TryWriteResponse(bh.StringTable.agj(2398), null, ref asyncRequest);
                    return bh.StringTable.agj(2600);
                }

                // The status entry for the client is created if missing, and this connection kind
                // gets a fresh ClientStatus. Later polls are accepted by IsClientStale only
                // because of this entry.
                lock (Registries.BufferRegistry.ClientStatuses[i1])
                {
                    if (!Registries.BufferRegistry.ClientStatuses[i1].ContainsKey(uniqueId))
                    {
                        Registries.BufferRegistry.ClientStatuses[i1][uniqueId] = new IxriLin.Comet.ClientCodeStatus(uniqueId);
                    }
                    Registries.BufferRegistry.ClientStatuses[i1][uniqueId].uniqueIds[asyncRequest.Kind] = new IxriLin.Comet.ClientStatus();
                }

                // Membership in ConnectedClientIds is what ProcessUploadedFiles and
                // TryRefreshClient test to see whether a client exists.
                lock (Registries.BufferRegistry.ConnectedClientIds)
                {
                    Registries.BufferRegistry.ConnectedClientIds[uniqueId] = true;
                }

                OutputBuffers.OutputBufferStore.CreateBuffer(uniqueId);
                modules = new Dictionary<string, object>();
                isFirstJoint = false;
                string firstClientId = string.Empty;
                // The first client for a joint id creates its list and becomes the first joint,
                // which stops canUseAutoDom. Later clients only read the first client's id.
                if (canUseAutoDom)
                {
                    lock (Registries.BufferRegistry.ClientIdsByJoints)
                    {
                        if (!Registries.BufferRegistry.ClientIdsByJoints.ContainsKey(automaticDomId))
                        {
                            Registries.BufferRegistry.ClientIdsByJoints.Add(automaticDomId, new List<string>());
                            Registries.BufferRegistry.ClientIdsByJoints[automaticDomId].Add(uniqueId);
                            canUseAutoDom = false;
                            isFirstJoint = true;
                        }
                        else
                        {
                            firstClientId = Registries.BufferRegistry.ClientIdsByJoints[automaticDomId][0];
                        }
                    }
                }

                if (!canUseAutoDom)
                {
                    if (!isFirstJoint)
                    {
                        // In the default mode, handlers go through the dispatcher unless it has no
                        // handlers and ClientId is empty. A false result from the dispatcher
                        // refuses the connection.
                        if (!LegacyHandlerMode)
                        {
                            if (!Dispatch2.EventDispatcher.HasHandlers && asyncRequest.ClientId == "")
                            {
                                // This direct call has no null check of its own; the refusal check
                                // earlier in the loop is what keeps it from running when
                                // connectedHandlers is null.
                                IxriLin.Comet.CometWorker.connectedHandlers(cd, ref modules);
                            }
                            else if (!Dispatch2.EventDispatcher.DispatchClientConnected(ref cd, ref modules, ref asyncRequest.ClientId))
                            {
                                ClientWriter.ResponseWriter.TryWriteResponse(bh.StringTable.agj(2802), null, ref asyncRequest);
                                return bh.StringTable.agj(2926);
                            }
                        }
                        else
                        {
                            // In legacy mode, calls flagged isVisualJSCall always go to
                            // secondaryConnectedHandlers.
                            if (cd.isVisualJSCall)
                            {
                                IxriLin.Comet.CometWorker.secondaryConnectedHandlers(cd, ref modules);
                            }
                            else
                            {
                                if (string.IsNullOrEmpty(asyncRequest.ClientId))
                                {
                                    IxriLin.Comet.CometWorker.connectedHandlers(cd, ref modules);
                                }
                                else
                                {
                                    if (!Dispatch2.EventDispatcher.DispatchClientConnected(ref cd, ref modules, ref asyncRequest.ClientId))
                                    {
                                        ClientWriter.ResponseWriter.TryWriteResponse(bh.StringTable.agj(3050), null, ref asyncRequest);
                                        return bh.StringTable.agj(3174);
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // The first joint runs the first-joint handler, directly or through the
                        // dispatcher. Its joint id is then stored as the client's session value so
                        // UnregisterClient can release the joint resource later.
                        if (!Dispatch2.EventDispatcher.HasHandlers && asyncRequest.ClientId == "")
                        {
                            IxriLin.Comet.CometWorker.firstJointHandlers(cd, automaticDomId, ref modules);
                        }
                        else if (!Dispatch2.EventDispatcher.DispatchFirstJoint(ref cd, ref automaticDomId, ref modules, ref asyncRequest.ClientId))
                        {
                            ClientWriter.ResponseWriter.TryWriteResponse(bh.StringTable.agj(3298), null, ref asyncRequest);
                            return bh.StringTable.agj(3412);
                        }
                        Storage.SessionStore.SetSessionValue(uniqueId, automaticDomId);
                    }
                    // Non-joint and first-joint clients leave the loop after one pass.
                    break;
                }


                // The cache bucket is computed from the first client's id because its modules are
                // stored under that client's keys.
                int rd = BucketIndexing.CacheBuckets.GetBucketIndex(firstClientId);
                string[] moduleNames = null;
                lock (CacheManagement.CacheManager.KeyIndex[rd])
                {
                    List<string> ms;
                    CacheManagement.CacheManager.KeyIndex[rd].TryGetValue(firstClientId, out ms);
                    if (ms != null)
                    {
                        moduleNames = ms.ToArray();
                    }
                }
                // Copying is all or nothing: one missing cached module clears everything already
                // copied, so a joining client never starts with part of the set.
                if (moduleNames != null)
                {
                    foreach (string item in moduleNames)
                    {
                        object mData = CacheManagement.CacheManager.Caches[rd].GetNoRefresh(firstClientId + bh.StringTable.agj(3526) + item);
                        if (mData != null)
                        {
                            modules.Add(item, mData);
                        }
                        else
                        {
                            modules.Clear();
                            break;
                        }
                    }
                }
                // A complete copy binds the joiner to the joint through its session value and ends
                // the loop.
                if (modules.Count != 0)
                {
                    Storage.SessionStore.SetSessionValue(uniqueId, automaticDomId);
                    break;
                }

                // The partial registration is undone before sleeping so the retry starts from a
                // clean state for this id.
                lock (Registries.BufferRegistry.ClientStatuses[i1])
                {
                    Registries.BufferRegistry.ClientStatuses[i1].Remove(uniqueId);
                }
                OutputBuffers.OutputBufferStore.RemoveBuffer(uniqueId);
                lock (Registries.BufferRegistry.ConnectedClientIds)
                {
                    Registries.BufferRegistry.ConnectedClientIds.Remove(uniqueId);
                }
                System.Threading.Thread.Sleep(1000);
            }

            bool registered = false;

            // The id is registered as a session key before any component is registered under it.
            Caching2.ComponentRegistry.RegisterSessionKey(uniqueId);

            // In joint mode, the joined handler adds modules specific to this joiner. Every name
            // it ever produced is recorded in JoinedModules, and copies of those names are removed
            // from modules so the joiner's own values replace the shared ones.
            if (automaticDomId != string.Empty && IxriLin.Comet.CometWorker.joinedHandlers != null)
            {
                Dictionary<string, object> joinedModules = new Dictionary<string, object>();
                if (!Dispatch2.EventDispatcher.HasHandlers && asyncRequest.ClientId == "")
                {
                    IxriLin.Comet.CometWorker.joinedHandlers(cd, automaticDomId, ref joinedModules);
                }
                else if (!Dispatch2.EventDispatcher.DispatchClientJoined(ref cd, ref automaticDomId, ref joinedModules, ref asyncRequest.ClientId))
                {
                    ClientWriter.ResponseWriter.TryWriteResponse(bh.StringTable.agj(3532), null, ref asyncRequest);
                    return bh.StringTable.agj(3640);
                }

                lock (Registries.BufferRegistry.JoinedModules)
                {
                    foreach (string op in joinedModules.Keys)
                    {
                        if (!Registries.BufferRegistry.JoinedModules.Contains(op))
                            Registries.BufferRegistry.JoinedModules.Add(op);
                    }
                    // Because every key of joinedModules is in JoinedModules by now, the Add calls
                    // below cannot hit a duplicate key.
                    foreach (string op in Registries.BufferRegistry.JoinedModules)
                    {
                        if (modules.ContainsKey(op))
                        {
                            modules.Remove(op);
                        }
                    }
                }

                foreach (string op in joinedModules.Keys)
                {
                    modules.Add(op, joinedModules[op]);
                }
                joinedModules.Clear();
            }

            IxriLin.Internal.ModuleDefiner moduleDefiner = null;

            // Keys starting with agj(3748) are control entries. Only the one ending in agj(3782)
            // is registered, under the ModuleName of the definer stored at agj(3804), and it also
            // turns the reply into a module script. Every other key is registered under its own
            // name.
            foreach (KeyValuePair<string, object> item in modules)
            {
                if (item.Key.StartsWith(bh.StringTable.agj(3748)))
                {
                    if (item.Key.EndsWith(bh.StringTable.agj(3782)))
                    {
                        moduleDefiner = (IxriLin.Internal.ModuleDefiner)modules[bh.StringTable.agj(3804)];
                        object mData = item.Value;
                        Caching2.ComponentRegistry.RegisterComponent(moduleDefiner.ModuleName, ref mData, uniqueId, true);
                        registered = true;
                    }
                }
                else
                {
                    object mData = item.Value;
                    Caching2.ComponentRegistry.RegisterComponent(item.Key, ref mData, uniqueId, true);
                    registered = true;
                }
            }


            // With nothing registered, no script is sent and the method returns empty after
            // logging.
            if (registered == false)
            {
                CacheManagement.CacheManager.WriteLog(bh.StringTable.agj(3852));
                return string.Empty;
            }

            // Later joint clients add themselves to the joint's list here. The first joint was
            // added when the list was created.
            if (automaticDomId != string.Empty && !isFirstJoint)
            {
                lock (Registries.BufferRegistry.ClientIdsByJoints)
                {
                    if (!Registries.BufferRegistry.ClientIdsByJoints.ContainsKey(automaticDomId))
                    {
                        Registries.BufferRegistry.ClientIdsByJoints.Add(automaticDomId, new List<string>());
                    }
                    Registries.BufferRegistry.ClientIdsByJoints[automaticDomId].Add(uniqueId);
                }
            }

            // Paired with the single decrement in UnregisterClient when the id leaves
            // ConnectedClientIds.
            ClientWriter.ResponseWriter.IncrementActiveRequests();

            if (moduleDefiner != null)
            {
                // A module client gets a reconnect-cache entry so TryRefreshClient can apply the
                // reconnect window to it. An existing entry is left unchanged.
                if (IxriLin.Comet.CometSettings.ReConnectToSameInstanceTimeout > 0 && !Registries.BufferRegistry.ReconnectCache.ContainsKey(uniqueId + bh.StringTable.agj(4046)))
                {
                    Registries.BufferRegistry.ReconnectCache.Insert(uniqueId + bh.StringTable.agj(4060), bh.StringTable.agj(4074));
                }

                var msg = Codec.CometScriptBuilder.BuildModuleScript(uniqueId, requestpath, rootPath, ref moduleDefiner, requestedAutoDomId, ref asyncRequest);
                ClientWriter.ResponseWriter.TryWriteResponse(msg, null, ref asyncRequest);

                return string.Empty;
            }

            else
            {
                var msg = Codec.CometScriptBuilder.BuildInlineScript(uniqueId, requestpath, rootPath, true, requestedAutoDomId, cd.IsDesktopClient, asyncRequest.Kind);
                ClientWriter.ResponseWriter.TryWriteResponse(msg, null, ref asyncRequest);
                return string.Empty;
            }

        }
        /// <summary>
        /// Answers a posted status request for an existing client without going through the polling
        /// path. It relays a status to the client's hub group, writes a short reply and completes
        /// the request if it is closed.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static bool TryServeStaticResponse(ref string _accessToken, ref AsyncRequests.CometAsyncResult asyncRequest)
        {

            if (asyncRequest.IsPosted && _accessToken != null && asyncRequest.GetParam(bh.StringTable.agj(4094)) == bh.StringTable.agj(4112))
            {
                string status = bh.StringTable.agj(4118);

                Hub.CometHub.SendToGroup(_accessToken, ref status);

                asyncRequest.Context.Response.Write(bh.StringTable.agj(4138));

                if (asyncRequest.IsClosed)
                    asyncRequest.Complete();
                return true;
            }
            return false;
        }
        /// <summary>
        /// Entry point for each request. In order, it: reads the routing parameters; rejects
        /// desktop posts when they are disabled; serves static and resource requests; creates
        /// clients for connect requests that carry no token; rejects stale tokens; then either
        /// queues a poll or handles a module call.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void HandleClientRequest(ref AsyncRequests.CometAsyncResult asyncRequest)
        {
            HttpContext context = asyncRequest.Context;

            string method = "";
            string module = "";
            string _accessToken = "";

            bool fileUploadCall = false;

            // If GetParam throws, the values keep their initial empty strings, not null. A request
            // that fails here is therefore treated as carrying an empty token and skips the
            // connect path.
            try
            {
                method = asyncRequest.GetParam(bh.StringTable.agj(4150));
                module = asyncRequest.GetParam(bh.StringTable.agj(4162));
                _accessToken = asyncRequest.GetParam(bh.StringTable.agj(4170));
                // Any value at all for agj(4176) marks an upload call, which skips header reset
                // and the stale check.
                fileUploadCall = asyncRequest.GetParam(bh.StringTable.agj(4176)) != null;

                asyncRequest.IsPosted = asyncRequest.GetParam(bh.StringTable.agj(4182)) == bh.StringTable.agj(4190);

            }
            catch
            {
            }

            // Desktop posts are refused with a message when acceptDesktopClients is off.
            if (asyncRequest.IsPosted && !IxriLin.Comet.CometSettings.acceptDesktopClients)
            {
                try
                {
                    asyncRequest.Context.Response.Write(bh.StringTable.agj(4196));
                }
                catch
                {
                }

                if (asyncRequest.IsClosed)
                    asyncRequest.Complete();
                return;
            }

            if (TryServeStaticResponse(ref _accessToken, ref asyncRequest))
                return;


            // Uploads keep their response untouched because ProcessUploadedFiles writes the upload
            // form into the page.
            if (!fileUploadCall)
            {
                ConfigureResponseHeaders(ref context);
            }
            // A method without a module is a resource request, served and completed directly.
            if (method != null && module == null && !fileUploadCall)
            {
                IxriLin.Comet.CometWorker.ServeResource(ref context);
                asyncRequest.Complete();
                return;
            }

            // Without a token, only a connect request (module agj(4218), matched
            // case-insensitively and trimmed) is handled, and anything else gets agj(4242). The
            // request parameter becomes the joint id for ProcessClientRequest.
            if (_accessToken == null)
            {
                if (module != null)
                {
                    if (module.ToLower().Trim() == bh.StringTable.agj(4218))
                    {
                        string requestParam = asyncRequest.GetParam(bh.StringTable.agj(4236));
                        if (requestParam == null)
                            requestParam = string.Empty;

                        // Closed requests are handed to ScriptDispatcher with the session key,
                        // state and id captured now, while HttpContext.Current is still available.
                        if (asyncRequest.IsClosed)
                        {
                            asyncRequest.SessionKey = requestParam;
                            if (HttpContext.Current != null)
                            {
                                asyncRequest.SessionState = HttpContext.Current.Session;
                                if (asyncRequest.SessionState != null)
                                {
                                    asyncRequest.Topic = HttpContext.Current.Session.SessionID;
                                }
                            }
                            CometServer.ScriptDispatcher.EnqueueRequest(ref asyncRequest);
                        }
                        else
                        {
                            asyncRequest.Label = context.Request.Url.OriginalString;
                            // The return value is not inspected; refusals have already written
                            // their own reply.
                            ProcessClientRequest(requestParam, ref asyncRequest);
                            string ds = asyncRequest.GetChannel();
                            // The created event goes through the dispatcher when a ClientId is
                            // present, otherwise to createdHandlers asynchronously so the connect
                            // reply is not delayed.
                            if (Dispatch2.EventDispatcher.HasHandlers && asyncRequest.ClientId != "")
                            {
                                Dispatch2.EventDispatcher.DispatchClientCreated(ref ds, ref asyncRequest.ClientId);
                            }
                            else if (IxriLin.Comet.CometWorker.createdHandlers != null)
                            {
                                IxriLin.Comet.CometWorker.createdHandlers.BeginInvoke(ds, null, null);
                            }
                        }
                    }
                }
                else
                {
                    try
                    {
                        asyncRequest.Context.Response.Write(bh.StringTable.agj(4242));
                    }
                    catch
                    {
                    }
                    asyncRequest.Complete();
                }
                return;
            }

            asyncRequest.SetChannel(_accessToken);

            // IsClientStale also refreshes lastOperation, so a live poll keeps its connection from
            // being considered idle.
            if (!fileUploadCall && IsClientStale(_accessToken, asyncRequest.Kind))
            {
                ClientWriter.ResponseWriter.TryWriteResponse(bh.StringTable.agj(4248) + _accessToken + bh.StringTable.agj(4332) + asyncRequest.Kind + bh.StringTable.agj(4338), null, ref asyncRequest);
                if (asyncRequest.IsClosed)
                    asyncRequest.Complete();
                return;
            }

            // A poll without a module is queued as a long-poll listener. When QueueClientRequest
            // returns true, the request stays open and is marked enabled for the worker.
            if (module == null && !fileUploadCall)
            {
                asyncRequest.SetKeepAlive(true);
                if (QueueClientRequest(ref asyncRequest, asyncRequest.IsClosed))
                {
                    asyncRequest.IsEnabled = true;
                    return;
                }
            }
            else
            {
                SendClientScript(ref asyncRequest, true, ref module);
                try
                {
                    // After a module call, a lone ';' is written so the client always receives a
                    // syntactically complete script response.
                    if (!fileUploadCall)
                        asyncRequest.Context.Response.Write(';');
                }
                catch
                {
                }
                if (asyncRequest.IsClosed)
                    asyncRequest.Complete();

            }

        }
        /// <summary>
        /// Returns true when the client or this connection kind has no status entry. Otherwise it
        /// stamps lastOperation with the current time and returns false, so the check itself counts
        /// as activity.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static bool IsClientStale(string uid, string oid)
        {
            Int32 c = BucketIndexing.CacheBuckets.GetBucketIndex(uid);
            lock (Registries.BufferRegistry.ClientStatuses[c])
            {
                if (Registries.BufferRegistry.ClientStatuses[c].ContainsKey(uid))
                {
                    if (Registries.BufferRegistry.ClientStatuses[c][uid].uniqueIds.ContainsKey(oid))
                    {
                        Registries.BufferRegistry.ClientStatuses[c][uid].uniqueIds[oid].lastOperation = System.DateTime.Now;
                        return false;
                    }
                }
            }
            return true;
        }
        /// <summary>
        /// Handles a module call from a known client. It applies origin checks to direct requests,
        /// loads the client's status, queues the module for the response writer and, in sleep mode,
        /// waits for the client before collecting its reply. Relayed requests take their module
        /// from Reply and skip the checks and status load.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void SendClientScript(ref AsyncRequests.CometAsyncResult asyncRequest, bool js, ref string module)
        {
            // Modules starting with agj(4346) are ignored entirely.
            if (module != null && module.StartsWith(bh.StringTable.agj(4346)))
                return;

            string id = asyncRequest.GetChannel();

            if (!asyncRequest.IsRelayed)
            {
                HttpContext context = asyncRequest.Context;

                // An upload request is handed to ProcessUploadedFiles and handled nowhere else.
                if (asyncRequest.GetParam(bh.StringTable.agj(4364)) != null)
                {
                    ProcessUploadedFiles(id, ref context);
                    return;
                }
                if (!js)
                {
                    return;
                }
                if (module == null)
                {
                    return;
                }
                if (module.Trim().Length == 0)
                {
                    return;
                }
                string domain = asyncRequest.GetParam(bh.StringTable.agj(4370));

                // The origin check is skipped for module agj(4378), when CrossDomain is enabled,
                // or when agj(4396) is present. Otherwise the request must carry a domain equal to
                // server variable agj(4442), and mismatches are dropped without any reply.
                if (module != bh.StringTable.agj(4378)
                    && !IxriLin.Comet.CometSettings.CrossDomain && asyncRequest.GetParam(bh.StringTable.agj(4396)) == null)
                {
                    if (domain == null || context.Request.ServerVariables[bh.StringTable.agj(4406)] == null)
                    {
                        return;
                    }
                    if (context.Request.ServerVariables[bh.StringTable.agj(4442)] != domain)
                    {
                        return;
                    }
                }
            }
            else
            {
                module = asyncRequest.Reply;
            }


            if (IxriLin.Comet.CometSettings.LogClientScripts)
            {
                ClientLogging.ScriptLogger.AddLogEntry(asyncRequest.GetChannel(), asyncRequest.Kind, bh.StringTable.agj(4478) + module);
            }

            bool nn;
            bool mcc;

            if (!asyncRequest.IsRelayed)
            {
                nn = false;
                mcc = false;

                // Passing nn as false keeps TryLoadClientStatus from evaluating new-connection
                // state here; it only tests that the status exists.
                if (!TryLoadClientStatus(ref asyncRequest, ref nn, ref mcc))
                {
                    if (IxriLin.Comet.CometSettings.LogClientScripts)
                    {
                        ClientLogging.ScriptLogger.AddLogEntry(asyncRequest.GetChannel(), asyncRequest.Kind, bh.StringTable.agj(4500));
                    }
                    // With no status, the client is refreshed or torn down and told so through the
                    // agj(4614) script instead of receiving the module.
                    TryRefreshClient(asyncRequest.GetChannel(), asyncRequest.Kind);
                    ClientWriter.ResponseWriter.WriteScript(asyncRequest.GetChannel(), asyncRequest.Kind, bh.StringTable.agj(4614), ref asyncRequest);
                    return;
                }
            }

            // ShouldUseChunkedMode also fills Topic from the session, so it has to run before the
            // response is queued.
            asyncRequest.IsFlushed = ShouldUseChunkedMode(ref asyncRequest);

            ClientWriter.ResponseWriter.QueueResponse(ref asyncRequest, ref module);


            // A module that refers to the client's own id plus agj(4692) gets the agj(4962) script
            // right after queueing.
            if (module.IndexOf(asyncRequest.GetChannel() + bh.StringTable.agj(4692)) >= 0)
            {
                if (IxriLin.Comet.CometSettings.LogClientScripts)
                {
                    ClientLogging.ScriptLogger.AddLogEntry(asyncRequest.GetChannel(), asyncRequest.Kind, bh.StringTable.agj(4710));
                }
                ClientWriter.ResponseWriter.WriteScript(asyncRequest.GetChannel(), asyncRequest.Kind, bh.StringTable.agj(4962), ref asyncRequest);
                return;
            }

            // In sleep mode, one waiter per client and connection kind is allowed, tracked by a
            // cache entry. The request is polled every 100 ms until IsAlive or until
            // ConnectionLostTimeout milliseconds pass. After another 100 ms the buffered output is
            // collected and the entry is set back to false.
            if (IxriLin.Comet.CometSettings.sleepMode && !asyncRequest.IsRelayed)
            {
                bool unplugged = false;
                object unplug = CacheManagement.CacheManager.Caches[asyncRequest.ChannelId][asyncRequest.GetChannel() + bh.StringTable.agj(5048) + asyncRequest.Kind + bh.StringTable.agj(5054)];
                if (unplug != null && Convert.ToBoolean(unplug))
                {
                    unplugged = true;
                }
                if (!unplugged)
                {
                    CacheManagement.CacheManager.Caches[asyncRequest.ChannelId][asyncRequest.GetChannel() + bh.StringTable.agj(5096) + asyncRequest.Kind + bh.StringTable.agj(5102)] = true;

                    DateTime pauseStart = System.DateTime.Now;
                    DateTime isTimedOut = pauseStart.AddMilliseconds(IxriLin.Comet.CometSettings.ConnectionLostTimeout);
                    while (System.DateTime.Now < isTimedOut)
                    {
                        if (asyncRequest.IsAlive)
                            break;
                        System.Threading.Thread.Sleep(100);
                    }

                    System.Threading.Thread.Sleep(100);
                    ClientConnections.RouteResult routeResult = ClientConnections.RouteResult.None;
                    string isSent = string.Empty;
                    // waitLogic true with retry 0 means an expired request is reported as
                    // Undefined rather than Answered, and the buffer entry is removed when read.
                    ClientConnections.ResolveClientResponse(ref asyncRequest, out routeResult, true, 0, ref isSent);
                    CacheManagement.CacheManager.Caches[asyncRequest.ChannelId][asyncRequest.GetChannel() + bh.StringTable.agj(5144) + asyncRequest.Kind + bh.StringTable.agj(5150)] = false;
                }
            }
        }
        /// <summary>
        /// Builds an id from four parts: a randomly chosen prefix, its 1-based index, the rolling
        /// counter, a sequential seed and 64 random bits. The uid argument is only used for
        /// logging.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static string GenerateClientId(string uid)
        {
            // i is 0 to 29. It picks the prefix, decides its case and sets the seed step.
            Int32 i = (Int32)(NextIdEntropy() % 30);
            long tid = 0;

            lock (CounterLock)
            {
                // The seed is re-derived from the clock when unset or past 999. (ms*sec)%1000
                // below 100 is raised by 101, so a fresh seed lies from 100 to 999. For example,
                // 37 becomes 138.
                if (Registries.BufferRegistry.ClientIdSeed == 0 || Registries.BufferRegistry.ClientIdSeed > 999)
                {
                    Registries.BufferRegistry.ClientIdSeed = (System.DateTime.Now.Millisecond * System.DateTime.Now.Second) % 1000;
                    if (Registries.BufferRegistry.ClientIdSeed < 100)
                        Registries.BufferRegistry.ClientIdSeed += 101;
                }
                // The seed grows by 1 to 3 per id. With i=4, i%3 is 1, so the step is 2.
                Registries.BufferRegistry.ClientIdSeed += (1 + i % 3);
                tid = Registries.BufferRegistry.ClientIdSeed;

                // The counter advances and wraps inside the lock, so each id gets the value
                // current at the moment it was minted.
                ClientIdCounter++;
                ClientIdCounter %= CacheManagement.CacheManager.EffectiveShardCount();
            }


            string str = ClientIdPrefixes[i];
            if (i % 2 == 0)
            {
                str = str.ToUpper();
            }
            // For i=4 the id starts with upper-cased ClientIdPrefixes[4] followed by 5 formatted
            // with agj(5192).
            string mKey = str + (i + 1).ToString(bh.StringTable.agj(5192));
            mKey += ClientIdCounter.ToString(bh.StringTable.agj(5200));
            mKey += tid.ToString();
            // Up to twenty further digits from a second random draw keep ids unpredictable even
            // when the prefix, counter and seed repeat.
            mKey += NextIdEntropy().ToString();

            if (IxriLin.Comet.CometSettings.LogClientScripts)
            {
                ClientLogging.ScriptLogger.AddLogEntry(mKey, uid, bh.StringTable.agj(5208));
            }

            return mKey;
        }

        /// <summary>
        /// Looks up the status of the request's client in the bucket given by ChannelId and returns
        /// whether it exists. When the caller passes isNewConnection as true, it is replaced by
        /// whether this connection kind is new. For a new connection with a Topic, the client is
        /// recorded under its session so ProcessClientRequest can offer it for reconnection.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static bool TryLoadClientStatus(ref AsyncRequests.CometAsyncResult asyncRequest, ref bool isNewConnection, ref bool connectionRePinned)
        {
            // Always cleared; no path here sets connectionRePinned.
            connectionRePinned = false;
            bool nc = false;

            IxriLin.Comet.ClientCodeStatus ccs;

            lock (Registries.BufferRegistry.ClientStatuses[asyncRequest.ChannelId])
            {
                Registries.BufferRegistry.ClientStatuses[asyncRequest.ChannelId].TryGetValue(asyncRequest.GetChannel(), out ccs);
            }

            if (ccs != null)
            {
                // A false input leaves isNewConnection false without looking at the status, which
                // is what SendClientScript relies on.
                if (isNewConnection)
                {
                    // A connection counts as new when the client-wide NewConnection flag is set or
                    // when this kind is not yet in uniqueIds.
                    isNewConnection = ccs.NewConnection;
                    if (!isNewConnection)
                    {
                        isNewConnection = !ccs.uniqueIds.ContainsKey(asyncRequest.Kind);
                    }
                    if (isNewConnection)
                    {
                        if (!string.IsNullOrEmpty(asyncRequest.Topic))
                        {
                            nc = true;
                        }
                        // NewConnection is cleared on the first detection so only one connection
                        // of the client is treated as the first.
                        ccs.NewConnection = false;
                    }
                }

                // Topic holds the session id filled in by ShouldUseChunkedMode and is copied to
                // the status so UnregisterClient can clean the session index.
                if (!string.IsNullOrEmpty(asyncRequest.Topic))
                {
                    ccs.SessionId = asyncRequest.Topic;
                }
            }

            // The session index is bucketed by session id. Inner sets are created on demand and
            // duplicates are skipped, so repeated first connections do not throw.
            if (nc && asyncRequest.Topic != null)
            {
                Int32 i = BucketIndexing.CacheBuckets.ComputeBucket(asyncRequest.Topic);

                lock (Registries.BufferRegistry.SessionClientIdPrimaryKeys[i])
                {
                    if (!Registries.BufferRegistry.SessionClientIdPrimaryKeys[i].ContainsKey(asyncRequest.Topic))
                    {
                        Registries.BufferRegistry.SessionClientIdPrimaryKeys[i].Add(asyncRequest.Topic, new Dictionary<string, bool>());
                    }
                    if (!Registries.BufferRegistry.SessionClientIdPrimaryKeys[i][asyncRequest.Topic].ContainsKey(asyncRequest.GetChannel()))
                    {
                        Registries.BufferRegistry.SessionClientIdPrimaryKeys[i][asyncRequest.Topic].Add(asyncRequest.GetChannel(), true);
                    }
                }
            }
            return (ccs != null);
        }

        /// <summary>
        /// Decides whether the request is answered in chunked mode. A CometRequest always is.
        /// Otherwise it needs ChunkedMode on, a non-POST request that is not a desktop post, sleep
        /// mode off, and a user agent matching none of the three agj markers. As a side effect it
        /// fills Topic from the session.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static bool ShouldUseChunkedMode(ref AsyncRequests.CometAsyncResult asyncRequest)
        {
            if (asyncRequest.CometRequest != null)
                return true;

            bool isPost = false;

            bool urlManipulationSupport = true;
            try
            {
                // Errors while reading the request type or user agent are ignored, which leaves
                // isPost false and urlManipulationSupport true, so the result is false.
                isPost = asyncRequest.Context.Request.RequestType.ToLower() == bh.StringTable.agj(5248);
                string userAgent = asyncRequest.Context.Request.UserAgent;
                if (String.IsNullOrEmpty(userAgent))
                {
                    userAgent = "";
                }
                else
                {
                    userAgent = userAgent.ToUpper();
                }
                // While chunkedMode is off, urlManipulationSupport stays true and the result is
                // always false.
                if (IxriLin.Comet.CometSettings.chunkedMode)
                {
                    urlManipulationSupport = userAgent.Contains(bh.StringTable.agj(5258)) || userAgent.Contains(bh.StringTable.agj(5270)) || userAgent.Contains(bh.StringTable.agj(5284));
                }
            }
            catch
            {
            }

            bool retVal = false;

            if (!urlManipulationSupport && !isPost && !asyncRequest.IsPosted && !IxriLin.Comet.CometSettings.sleepMode)
            {
                retVal = IxriLin.Comet.CometSettings.ChunkedMode;
            }

            // Topic is filled only once. A request without a session gets an empty string, so
            // TryLoadClientStatus skips the session bookkeeping for it.
            if (asyncRequest.Topic == null)
            {
                asyncRequest.Topic = "";
                if (asyncRequest.Context != null && asyncRequest.Context.Session != null)
                {
                    try
                    {
                        asyncRequest.Topic = asyncRequest.Context.Session.SessionID;
                    }
                    catch (Exception)
                    {
                    }
                }
            }

            return retVal;
        }
        /// <summary>
        /// Registers a poll as a pending listener for its client. It returns false when the request
        /// was completed because the client is unknown or it asked to disconnect. With manualPush,
        /// the chunked-mode decision, parameter reads and replies are skipped. With bufferBackup,
        /// the caller does not block waiting for completion.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static bool QueueClientRequest(ref AsyncRequests.CometAsyncResult asyncRequest, bool bufferBackup, bool manualPush = false)
        {

            string clientId = asyncRequest.GetChannel();

            bool retVal = false;

            bool specialCase = true;

            bool connectionRePinned = false;

            bool isFileUpload = false;

            // ShouldUseChunkedMode must run before TryLoadClientStatus because it fills the Topic
            // that the status load records.
            if (!manualPush)
            {
                asyncRequest.IsFlushed = ShouldUseChunkedMode(ref asyncRequest);
            }

            // specialCase starts true so the status load reports whether this connection kind is
            // new.
            if (!TryLoadClientStatus(ref asyncRequest, ref specialCase, ref connectionRePinned))
            {
                if (IxriLin.Comet.CometSettings.LogClientScripts)
                {
                    ClientLogging.ScriptLogger.AddLogEntry(asyncRequest.GetChannel(), asyncRequest.Kind, bh.StringTable.agj(5302));
                }
                // An unknown client gets agj(5498) and the request is completed below; the result
                // is false.
                if (!manualPush)
                {
                    ClientWriter.ResponseWriter.TryWriteResponse(bh.StringTable.agj(5498), null, ref asyncRequest);
                }
                retVal = true;
            }
            else
            {
                string kma = asyncRequest.GetParam(bh.StringTable.agj(5634));
                // A new connection kind, or any request carrying agj(5634), gets an immediate
                // acknowledgement containing its Kind instead of being parked. The result is true.
                if (specialCase || kma != null)
                {
                    string msg = bh.StringTable.agj(5644) + asyncRequest.Kind + bh.StringTable.agj(5720);
                    if (!manualPush)
                    {
                        string plain = msg;
                        // With base64EncryptedTransfers on, the acknowledgement is transformed,
                        // and the plain text is passed alongside to TryWriteResponse.
                        if (IxriLin.Comet.CometSettings.base64EncryptedTransfers)
                        {
                            msg = Codec.CometScriptBuilder.TransformScriptString("", plain, false);
                        }
                        ClientWriter.ResponseWriter.TryWriteResponse(msg, plain, ref asyncRequest);
                    }
                    isFileUpload = true;
                    retVal = true;
                }
            }

            if (retVal)
            {
                asyncRequest.Complete();
                return isFileUpload;
            }

            string eventMethod = null;
            if (!manualPush)
            {
                eventMethod = asyncRequest.GetParam(bh.StringTable.agj(5760));
            }

            // A disconnect event removes only this connection kind, replies and completes.
            if (!string.IsNullOrEmpty(eventMethod) && eventMethod == bh.StringTable.agj(5768))
            {
                UnregisterClient(clientId, asyncRequest.Kind);
                ClientWriter.ResponseWriter.TryWriteResponse(bh.StringTable.agj(5774), null, ref asyncRequest);
                asyncRequest.Complete();
                return false;
            }

            // The worker pool is started before the listener is added so someone is there to serve
            // the queue.
            Workers.WorkerPool.Start();
            lock (Registries.BufferRegistry.NewListeners[asyncRequest.ChannelId])
            {
                if (!Registries.BufferRegistry.NewListeners[asyncRequest.ChannelId].ContainsKey(clientId))
                {
                    Registries.BufferRegistry.NewListeners[asyncRequest.ChannelId].Add(clientId, new List<AsyncRequests.CometAsyncResult>());
                }
                Registries.BufferRegistry.NewListeners[asyncRequest.ChannelId][clientId].Add(asyncRequest);
            }

            // Open requests in the normal path block here until a worker completes them; closed
            // requests return at once and are completed later.
            if (!manualPush && !bufferBackup)
            {
                asyncRequest.WaitForCompletion();
            }

            return true;
        }
        /// <summary>
        /// Collects the client's buffered output for this request and reports the outcome through
        /// responseCollectionStatus. Answered means a final reply was written, Undefined means the
        /// request keeps waiting, and None means the client is gone or has no buffer. pending is
        /// appended after the buffered text, joined by agj(6008).
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void ResolveClientResponse(ref AsyncRequests.CometAsyncResult asyncRequest, out ClientConnections.RouteResult responseCollectionStatus, bool waitLogic, Int32 retryCount, ref string pending)
        {
            // A request with no Separator is written to directly, so a disconnected client is
            // detected first and nothing is read from its buffer.
            if (asyncRequest.Separator == null && !asyncRequest.Context.Response.IsClientConnected)
            {
                responseCollectionStatus = ClientConnections.RouteResult.None;
                Workers.WorkerPool.LogMessage(bh.StringTable.agj(5910) + asyncRequest.GetChannel() + bh.StringTable.agj(5928));
                return;
            }

            string response;

            bool overflow = false;

            // The buffer entry is consumed on the first attempt or for posted requests; later
            // retries read without removing it.
            bool remove = retryCount == 0;
            if (asyncRequest.IsPosted)
            {
                remove = true;
            }

            if (OutputBuffers.OutputBufferStore.ReadAndConsume(ref asyncRequest, out response, remove, ref overflow))
            {
                // Output is sent when the buffer held text or something is pending; an empty read
                // with nothing pending falls through to the expiry checks.
                if (response.Length > 0 || pending != string.Empty)
                {
                    response = response + bh.StringTable.agj(6008) + pending;

                    bool suffixAdded = false;

                    // Outside sleep mode, a non-chunked request or an overflowing buffer ends its
                    // response with agj(6014) and counts as answered.
                    if (!IxriLin.Comet.CometSettings.sleepMode)
                    {
                        if (!asyncRequest.IsFlushed || overflow)
                        {
                            response += bh.StringTable.agj(6014);
                            suffixAdded = true;
                        }
                    }

                    if (!asyncRequest.IsFlushed || overflow)
                    {
                        responseCollectionStatus = ClientConnections.RouteResult.Answered;
                        Workers.WorkerPool.LogMessage(bh.StringTable.agj(6052) + asyncRequest.GetChannel() + bh.StringTable.agj(6070));
                    }
                    else
                    {
                        responseCollectionStatus = ClientConnections.RouteResult.Undefined;
                    }

                    // Without that suffix, an expired request or one already marked answered gets
                    // agj(6140) and is reported as answered. This covers sleep mode.
                    if (!suffixAdded)
                    {
                        if (asyncRequest.IsExpired() || responseCollectionStatus == ClientConnections.RouteResult.Answered)
                        {
                            responseCollectionStatus = ClientConnections.RouteResult.Answered;
                            response += bh.StringTable.agj(6140);
                        }
                    }

                    // The Separator check decides whether anything is written here at all. A
                    // request with a Separator only has its status reported.
                    if (asyncRequest.Separator == null)
                    {
                        string msg = Codec.CometScriptBuilder.TransformScriptString(asyncRequest.Kind, response, false);
                        ClientWriter.ResponseWriter.TryWriteResponse(msg, response, ref asyncRequest);
                    }
                    return;
                }
            }
            bool clientConnected = true;

            if (asyncRequest.Context != null)
            {
                clientConnected = asyncRequest.Context.Response.IsClientConnected;
            }


            // No buffer or a lost client reports None. A connected client without a buffer is
            // refreshed through TryRefreshClient, and the agj(6178) reply is written only if that
            // call returns true.
            if (response == null || !clientConnected)
            {
                responseCollectionStatus = ClientConnections.RouteResult.None;
                if (clientConnected && asyncRequest.Separator == null && TryRefreshClient(asyncRequest.GetChannel(), asyncRequest.Kind))
                {
                    ClientWriter.ResponseWriter.TryWriteResponse(bh.StringTable.agj(6178), null, ref asyncRequest);
                }
                Workers.WorkerPool.LogMessage(bh.StringTable.agj(6258) + asyncRequest.GetChannel() + bh.StringTable.agj(6276));
                return;
            }


            // Expiry, sleep mode or overflow end the wait. The result is Answered unless waitLogic
            // holds without overflow. The agj(6438) reply is written outside sleep mode, or on
            // overflow, to requests without a Separator.
            if (asyncRequest.IsExpired() || IxriLin.Comet.CometSettings.sleepMode || overflow)
            {
                if (!waitLogic || overflow)
                {
                    responseCollectionStatus = ClientConnections.RouteResult.Answered;
                    Workers.WorkerPool.LogMessage(bh.StringTable.agj(6344) + asyncRequest.GetChannel() + bh.StringTable.agj(6362));
                }
                else
                {
                    responseCollectionStatus = ClientConnections.RouteResult.Undefined;
                }

                if (!IxriLin.Comet.CometSettings.sleepMode || overflow)
                {
                    if (asyncRequest.Separator == null)
                    {
                        ClientWriter.ResponseWriter.TryWriteResponse(bh.StringTable.agj(6438), null, ref asyncRequest);
                        Workers.WorkerPool.LogMessage(bh.StringTable.agj(6474) + asyncRequest.GetChannel() + bh.StringTable.agj(6492));
                    }
                }
            }
            else
            {
                // Otherwise the request has time left and keeps waiting.
                responseCollectionStatus = ClientConnections.RouteResult.Undefined;
            }
        }

        /// <summary>
        /// Appends an upload form to the page currently handling the request. The layout is a
        /// styled wrapper holding a multipart form with a file input and a hidden data field,
        /// followed by hidden message elements. When the handler is not a Page, agj(6560) is
        /// written instead.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void AddFileUploadForm(ref HttpContext context)
        {
            HttpRequest request = context.Request;
            Page page;
            try
            {
                page = (Page)context.Handler;
            }
            catch
            {
                context.Response.Write(bh.StringTable.agj(6560));
                return;
            }

            // The defaults are 225 by 25 with background agj(6694). An unparsable width from the
            // request falls back to 200 rather than 225.
            int w = 225;
            int h = 25;
            string bCol = bh.StringTable.agj(6694);
            string data = string.Empty;

            // When agj(6712) is present, data comes from agj(6718) and size and colour come from
            // agj(6724), in the form width.height|colour. For example, "300.40|#fff" gives 300, 40
            // and #fff.
            if (request.Params[bh.StringTable.agj(6712)] != null)
            {
                data = request.Params[bh.StringTable.agj(6718)];
                string arg = context.Request.Params[bh.StringTable.agj(6724)];

                string[] arr = arg.Split(new char[] { '|' });
                if (arr.Length > 1) bCol = arr[1]; //bg col
                arr = arr[0].Split(new char[] { '.' });//width.height
                if (!Int32.TryParse(arr[0], out w))
                    w = 200;

                // A missing height part leaves h at its default of 25.
                if (arr.Length > 1 && !Int32.TryParse(arr[1], out h))
                    h = 25;
            }

            HtmlGenericControl htmlGenericControl = new HtmlGenericControl(bh.StringTable.agj(6730));
            htmlGenericControl.Style[HtmlTextWriterStyle.BackgroundColor] = bCol;
            htmlGenericControl.Style[HtmlTextWriterStyle.Margin] = bh.StringTable.agj(6742);
            htmlGenericControl.Style[HtmlTextWriterStyle.MarginLeft] = bh.StringTable.agj(6752);
            htmlGenericControl.Style[HtmlTextWriterStyle.Padding] = bh.StringTable.agj(6762);

            // Hidden Msgs
            HtmlGenericControl hiddenMessages = new HtmlGenericControl(bh.StringTable.agj(6772));
            hiddenMessages.InnerHtml = bh.StringTable.agj(6788);
            hiddenMessages.InnerHtml += bh.StringTable.agj(6856);
            hiddenMessages.InnerHtml += bh.StringTable.agj(6960);


            // form
            HtmlForm form = new HtmlForm();
            form.Name = bh.StringTable.agj(7076);
            form.ID = bh.StringTable.agj(7100);
            form.Method = bh.StringTable.agj(7124);
            form.Enctype = bh.StringTable.agj(7136);
            HtmlInputHidden hiddenInput = new HtmlInputHidden();
            hiddenInput.Name = bh.StringTable.agj(7178);
            hiddenInput.ID = bh.StringTable.agj(7184);
            hiddenInput.Value = data;
            HtmlInputFile hfile = new HtmlInputFile();
            hfile.Name = bh.StringTable.agj(7190);
            hfile.ID = bh.StringTable.agj(7214);
            // The file input is 2 pixels smaller each way than the requested box, so 300.40 yields
            // 298 by 38.
            hfile.Style[HtmlTextWriterStyle.Width] = (w - 2).ToString() + bh.StringTable.agj(7238);
            hfile.Style[HtmlTextWriterStyle.Height] = (h - 2).ToString() + bh.StringTable.agj(7246);
            // A failure while building the control tree is rethrown as a new exception with
            // message agj(7254), which replaces the original.
            try
            {
                form.Controls.Add(hfile);
                form.Controls.Add(hiddenInput);
                htmlGenericControl.Controls.Add(form);
                htmlGenericControl.Controls.Add(hiddenMessages);
                page.Controls.Add(htmlGenericControl);

            }
            catch (Exception)
            {
                throw new Exception(bh.StringTable.agj(7254));
            }
        }

        /// <summary>
        /// Hands every file posted by a connected client to FileUploadHandler and then renders a
        /// fresh upload form. The client must appear in ConnectedClientIds within about four
        /// seconds, or the request is dropped without writing anything.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static void ProcessUploadedFiles(string uid, ref HttpContext context)
        {

            HttpRequest request = context.Request;

            // The date tag passed to each HttpFile defaults to agj(7658) and is overridden by
            // agj(7670) when agj(7664) is present.
            string dt = bh.StringTable.agj(7658);
            if (request.Params[bh.StringTable.agj(7664)] != null)
            {
                dt = request.Params[bh.StringTable.agj(7670)];
            }

            bool lmn;
            Int32 ii = 0;
            // The loop makes up to eight membership checks, sleeping 500 ms after each miss, about
            // four seconds in all. This gives a client whose connect request is still in flight
            // time to register.
            do
            {
                lock (Registries.BufferRegistry.ConnectedClientIds)
                {
                    lmn = Registries.BufferRegistry.ConnectedClientIds.ContainsKey(uid);
                }
                if (lmn)
                    break;
                System.Threading.Thread.Sleep(500);
            } while (++ii < 8);

            if (!lmn)
                return;

            if (request.Files.Count != 0)
            {
                // MapPath of the empty string resolves to the directory of the current request,
                // which each HttpFile receives as its base path.
                string path = context.Server.MapPath(string.Empty);
                foreach (string key in request.Files)
                {
                    IxriLin.Comet.HttpFile httpFile = null;
                    try
                    {
                        HttpPostedFile postedFile = request.Files[key];
                        httpFile = new IxriLin.Comet.HttpFile(ref postedFile, path, uid, dt);
                        // A failure with one file is logged with its stack trace and the loop
                        // moves on to the next file.
                        FileUploadHandler(ref httpFile);
                    }
                    catch (Exception exception)
                    {
                        CacheManagement.CacheManager.WriteLog(bh.StringTable.agj(7676) + exception.StackTrace);
                    }
                    finally
                    {
                        // The finally block disposes each wrapped file whether or not the handler
                        // succeeded.
                        if (httpFile != null)
                            httpFile.Dispose();
                    }
                }
            }

            // The form is re-rendered after processing so the page is ready for the next upload.
            AddFileUploadForm(ref context);
        }
        #endregion
    }
}
