/*
 * Runs server methods named in executable_xml messages. ExecuteCalls finds every such element in a
 * message and looks up the target object in the room's cache bucket. It finds the method binding
 * registered under signature_method, converts the argument text with ParseArguments and invokes
 * the method by reflection. The first failing call ends processing and its error text is returned;
 * when every call succeeds the result is an empty string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Xml.Serialization;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using IxriLin.Comet;
using Binding;
using Caching2;
using CacheManagement;
using BucketIndexing;
using Registries;

namespace Dispatch
{
    class CallDispatcher
    {
        /// <summary>
        /// Every read and add happens under a lock on the dictionary itself, so each argument type
        /// is given one XmlSerializer that later calls reuse.
        /// </summary>
        internal static Dictionary<Type, XmlSerializer> SerializerCache = new Dictionary<Type, XmlSerializer>();
        /// <summary>
        /// Captures room_name, id and signature as quoted attribute values, the method name up to
        /// '(' or '&lt;', and an optional parenthesised argument list.
        /// </summary>
        internal static Regex ArgumentPattern = new Regex(@"\s*<executable_xml\s+room_name=(?<room>(?>"".*?""))\s+id=(?<ID>(?>"".*?""))\s+signature=(?<signature>(?>"".*?""))\s*>(?<method>[^(<]+?)(\((?<params>.*?)\))?</executable_xml>\s*");

        /// <summary>
        /// Converts comma-separated argument text into objects typed by the method's registered
        /// ArgumentTypes, indexed by how many arguments have been produced so far. For (string,
        /// int) with '"a,b", 3', the pieces '"a' and 'b"' are rejoined to 'a,b', then '3' becomes
        /// the int 3. Conversion errors are gathered and thrown together after all pieces are read.
        /// </summary>
        internal static object[] ParseArguments( string XMLobject, string serializedParams)
        {
            var pars = new List<object>();
            string ex = string.Empty;

            if (serializedParams.Length > 0)
            {
                var splitted = serializedParams.Split(',');

                MethodBinding rMethod;
                ComponentRegistry.MethodDescriptors.TryGetValue(XMLobject, out rMethod);
                for (int i = 0; i < splitted.Length; i++)
                {
                    var str = splitted[i].Trim();
                    // Done after the split, so an encoded comma stays inside its argument.
                    str = str.Replace("{COMET_COMMA}", ",");
                    var type = rMethod.ArgumentTypes[pars.Count];
                    // Types outside this list are treated as XML-serialised objects.
                    if (type != typeof(double) && type != typeof(int) && type != typeof(DateTime) &&
                        type != typeof(float) && type != typeof(bool) && type != typeof(decimal) &&
                        type != typeof(short) && type != typeof(string) && type != typeof(long))
                    {
                        // Escaped quotes are unescaped before the text is encoded and
                        // deserialised.
                        str = str.Replace("\\\"", "\"");
                        byte[] barr = CometSettings.SerializationEncoding.GetBytes(str);
                        XmlSerializer serializer = null;
                        lock (SerializerCache)
                        {
                            SerializerCache.TryGetValue(type, out serializer);

                            if (serializer == null)
                            {
                                serializer = new XmlSerializer(type);
                                SerializerCache.Add(type, serializer);
                            }
                        }

                        MemoryStream stream = new MemoryStream(barr);
                        var tmp = serializer.Deserialize(stream);
                        pars.Add(Convert.ChangeType(tmp, type));

                    }
                    else
                    {
                        if (str.StartsWith("\""))
                        {
                            // A quoted string cut by the split is rebuilt by appending pieces
                            // until one ends with a quote, advancing i past them.
                            if (!str.EndsWith("\""))
                            {
                                str = splitted[i];
                                while (i + 1 < splitted.Length && !(str.EndsWith("\"")))
                                {
                                    str = str + "," + splitted[++i];
                                }
                                str = str.Trim();
                            }

                            // Strips the surrounding quotes; '""' or a lone quote gives an empty
                            // string.
                            if (str.Length > 2)
                            {
                                pars.Add(str.Substring(1, str.Length - 2));
                            }
                            else
                                pars.Add(string.Empty);
                        }
                        else if (str == "{COMET_COMMA}")
                        {
                            i = i + 1;
                            pars.Add(',');
                        }
                        else if (str.StartsWith("{") && str.EndsWith("}"))
                        {
                            // '{x}' yields the char x, and '{}' yields an empty string.
                            if (str.Length > 2)
                            {
                                pars.Add(str.ToCharArray()[1]);
                            }
                            else
                                pars.Add(string.Empty);
                        }
                        else
                        {
                            if (rMethod.ArgumentTypes.Count > pars.Count)
                            {
                                try
                                {
                                    // A failed conversion appends its message to ex and adds
                                    // nothing, so the next piece is typed for the same slot; the
                                    // collected messages are thrown after the loop.
                                    pars.Add(Convert.ChangeType(str, type));
                                }
                                catch (Exception ex2)
                                {
                                    ex = ex + ex2.Message + " ";
                                }

                            }
                            else
                                pars.Add(str);
                        }
                    }
                }
            }

            if (ex.Length > 0)
            {
                throw new Exception(ex);
            }

            return pars.ToArray();
        }

        /// <summary>
        /// Returns the text the caller relays: empty when every call ran, the literal
        /// '"override_memberprofile"' when the instance is missing and the room is not in
        /// loopBackTest, and otherwise an error message.
        /// </summary>
        internal static string ExecuteCalls(string msg)
        {
            MatchCollection mResults;
            try
            {
                mResults = ArgumentPattern.Matches(msg);
            }
            catch (Exception e)
            {
                CometWorker.AddLog("Regular expression problem in 'executable_xml', XML:\r\n" + e.Message);
                return string.Empty;
            }

            for (int i = 0; i < mResults.Count; i++)
            {
                bool isMatched = mResults[i].Success;

                if (isMatched)
                {
                    // The object and method are keyed by the signature attribute, trimmed of its
                    // quotes.
                    string roomName = mResults[i].Groups["room"].Value.Trim('"');
                    string instanceid = mResults[i].Groups["signature"].Value.Trim('"');
                    string method = mResults[i].Groups["method"].Value.Trim();
                    string sParams = mResults[i].Groups["params"].Value.Trim();

                    object instance = null;
                    bool thrownByDispatcher = false;

                    try
                    {

                        object[] parameters;

                        try
                        {
                            // Argument errors are wrapped with the method name and flagged as the
                            // dispatcher's own.
                            parameters = ParseArguments(instanceid + "_" + method, sParams);
                        }
                        catch (Exception e)
                        {
                            thrownByDispatcher = true;
                            throw new Exception(method + ": " + e.Message);
                        }

                        // The room name picks the cache bucket, and the object key is the room
                        // name, ClientObjectSeparator and signature joined together.
                        int room = CacheBuckets.GetBucketIndex(roomName);

                        instance = CacheManager.Caches[room].Get(roomName + Variables.ClientObjectSeparator + instanceid);

                        if (instance == null)
                        {
                            // Checked under a lock on loopBackTest; a missing instance for a room
                            // not listed there returns the override reply instead of an error.
                            lock(BufferRegistry.loopBackTest)
                            {
                                if(!BufferRegistry.loopBackTest.ContainsKey(roomName))
                                    return "\"override_memberprofile\"";
                            }
                        }

                        if (instance == null)
                        {
                            thrownByDispatcher = true;
                            throw new Exception("Client side has no a valid object instance. Callee: " + method);
                        }

                        MethodBinding rMethod;
                        ComponentRegistry.MethodDescriptors.TryGetValue(instanceid + "_" + method, out rMethod);

                        if (rMethod == null)
                        {
                            thrownByDispatcher = true;
                            throw new Exception("Remote action does not exists in this instance: " + method);
                        }

                        // Stores the room name in this thread's 'machineName' data slot before the
                        // call, so code running inside the invoked method on this thread can read
                        // it.
                        var slot = Thread.GetNamedDataSlot("machineName");
                        Thread.SetData(slot, roomName);
                        rMethod.TargetMethod.Invoke(instance, parameters);
                    }
                    catch ( Exception e)
                    {
                        // Dispatcher errors return their own message. Exceptions from the invoked
                        // method arrive wrapped by reflection, so the inner exception, or its own
                        // inner one when present, is logged with its stack trace and its message
                        // is returned.
                        Exception baseEx;
                        if(!thrownByDispatcher)
                        {
                            baseEx = e.InnerException;
                            if(baseEx != null )
                            {
                                if (baseEx.InnerException != null)
                                {
                                    CacheManager.WriteLog(baseEx.InnerException.Message + "\r\n" + System.Environment.NewLine + baseEx.InnerException.StackTrace);
                                    return baseEx.InnerException.Message;
                                }
                                else
                                {
                                    CacheManager.WriteLog(baseEx.Message + "\r\n" + System.Environment.NewLine + baseEx.StackTrace);
                                    return baseEx.Message;
                                }
                            }
                        }
                       return e.Message;
                    }
                }
            }
            return string.Empty;
        }

    }
}
