using System;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;
using System.IO;

using IxriLin.Internal;
using IxriLin.Comet;

using AsyncRequests;
using bh;
using ClientSessions;
using Caching2;
using Serialization2;



namespace Codec
{
    static class CometScriptBuilder
    {
        const string ReservedCharacters = ",@?;&\"'#+%/<";

        static string numberedTemplate = string.Empty;

        static string baseTemplate = string.Empty;


        internal static int ScriptIndex = 0;

        [MethodImpl(MethodImplOptions.NoInlining)]
        static CometScriptBuilder()
        {
            bi.Bootstrap.aiq();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static string GetBaseTemplate()
        {
            // The lock is taken on the string the field holds when it is read. Once the field is
            // reassigned, later callers lock a different object than a caller already inside.
            lock (baseTemplate)
            {
                if (baseTemplate == string.Empty)
                {
                    Assembly assembly = Assembly.GetExecutingAssembly();
                    System.IO.Stream stream = assembly.GetManifestResourceStream(bh.StringTable.agj(9100));
                    if (stream != null)
                    {
                        // The buffer is sized from the stream length and filled by one Read call,
                        // so the whole resource is assumed to arrive in that single read.
                        Byte[] bytes = new Byte[stream.Length];
                        stream.Read(bytes, 0, (int)stream.Length);
                        baseTemplate = CometSettings.SerializationEncoding.GetString(bytes, 0, (int)stream.Length);

                        baseTemplate = baseTemplate.Replace(Environment.NewLine, "");
                        baseTemplate = baseTemplate.Replace(bh.StringTable.agj(9148), "");
                        baseTemplate = baseTemplate.Replace(bh.StringTable.agj(9154), bh.StringTable.agj(9164));

                        baseTemplate = baseTemplate.Replace(bh.StringTable.agj(9170), "");
                    }

                }
            }
            return baseTemplate;
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static string GetNumberedTemplate()
        {
            lock (numberedTemplate)
            {
                // The template is loaded once, on the first call. Other callers reuse the cached
                // string after that. If the resource stream is missing, the template stays empty
                // and a later call tries again.
                if (numberedTemplate == string.Empty && numberedTemplate.Length == 0)
                {
                    Assembly assembly = Assembly.GetExecutingAssembly();
                    System.IO.Stream stream = assembly.GetManifestResourceStream(bh.StringTable.agj(9178));
                    if (stream != null)
                    {

                        Byte[] bytes = new Byte[stream.Length];
                        stream.Read(bytes, 0, (int)stream.Length);
                        numberedTemplate = CometSettings.SerializationEncoding.GetString(bytes, 0, (int)stream.Length);
                        stream.Close();
                        numberedTemplate = numberedTemplate.Replace(bh.StringTable.agj(9226), bh.StringTable.agj(9258));

                        numberedTemplate = numberedTemplate.Replace(bh.StringTable.agj(9298), ClientConnections.HeaderValuePrefix);
                        numberedTemplate = numberedTemplate.Replace(Environment.NewLine, "");

                        numberedTemplate = numberedTemplate.Replace(bh.StringTable.agj(9330), "");

                        numberedTemplate = numberedTemplate.Replace(bh.StringTable.agj(9336), bh.StringTable.agj(9346));
                        numberedTemplate = numberedTemplate.Replace(bh.StringTable.agj(9352), "");
                        numberedTemplate = numberedTemplate.Replace(bh.StringTable.agj(9364), "");
                        numberedTemplate = numberedTemplate.Replace(bh.StringTable.agj(9374), "");
                        numberedTemplate = numberedTemplate.Replace(bh.StringTable.agj(9382), bh.StringTable.agj(9392));
                        numberedTemplate = numberedTemplate.Replace(bh.StringTable.agj(9400), bh.StringTable.agj(9410));

                        String[] tokens = {bh.StringTable.agj(9418), bh.StringTable.agj(9450), bh.StringTable.agj(9464),
                        bh.StringTable.agj(9486), bh.StringTable.agj(9510), bh.StringTable.agj(9524), bh.StringTable.agj(9546),
                        bh.StringTable.agj(9564), bh.StringTable.agj(9586), bh.StringTable.agj(9606), bh.StringTable.agj(9632),
                        bh.StringTable.agj(9662), bh.StringTable.agj(9688), bh.StringTable.agj(9716), bh.StringTable.agj(9734),
                        bh.StringTable.agj(9766), bh.StringTable.agj(9792), bh.StringTable.agj(9814), bh.StringTable.agj(9832),
                        bh.StringTable.agj(9850), bh.StringTable.agj(9868), bh.StringTable.agj(9880), bh.StringTable.agj(9896),
                        bh.StringTable.agj(9916), bh.StringTable.agj(9928)
                        };

                        int index = 0;

                        // Each token becomes a short name made of a fixed prefix and its position,
                        // so the first token gets index 0. Reordering the array changes every
                        // generated name.
                        foreach (String token in tokens)
                        {
                            // The tokens are replaced in array order. If one token is a substring
                            // of a later one, the earlier replacement changes what the later one
                            // can match.
                            numberedTemplate = numberedTemplate.Replace(token, bh.StringTable.agj(9960) + index++);
                        }

                        numberedTemplate = numberedTemplate.Replace(bh.StringTable.agj(9966), "");


                    }
                }
            }
            return numberedTemplate;
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void ApplyCometSettings(string clientId, string handlerUrl, string listenerUrl, out string script)
        {


            // Each call starts from the cached numbered template and returns a new string with
            // this client's settings filled in. The cached copy is left unchanged.
            script = GetNumberedTemplate();
            script = script.Replace(bh.StringTable.agj(9976), CometSettings.SerializationEncoding.WebName);
            script = script.Replace(bh.StringTable.agj(10004), clientId);
            script = script.Replace(bh.StringTable.agj(10036), handlerUrl);
            // Booleans are lower-cased so the script receives true or false literals rather than
            // True or False.
            script = script.Replace(bh.StringTable.agj(10064), CometSettings.CrossDomain.ToString().ToLower());
            script = script.Replace(bh.StringTable.agj(10088), listenerUrl);

            script = script.Replace(bh.StringTable.agj(10112), CometSettings.sleepMode.ToString().ToLower());

            script = script.Replace(bh.StringTable.agj(10146), CometSettings.ListenerTimeout.ToString());
            script = script.Replace(bh.StringTable.agj(10192), CometSettings.ChunkedMode.ToString().ToLower());
            script = script.Replace(bh.StringTable.agj(10218), CometSettings.base64EncryptedTransfers.ToString().ToLower());
            // The socket transport is written into the script only when a socket server address is
            // configured and debugging is off. Otherwise the socket placeholders are filled with
            // the fallback values.
            if (!CometSettings.socketServerIp.Equals(System.Net.IPAddress.None) && !CometSettings.debugEnabled)
            {

                script = script.Replace(bh.StringTable.agj(10248), "");
                // Without a client socket URL, the address is built from the server IP and port.
                // With one, that URL is used as given.
                if (string.IsNullOrEmpty(CometSettings.clientSocketUrl))
                {
                    script = script.Replace(bh.StringTable.agj(10288), 
                    bh.StringTable.agj(10318) +
                     CometSettings.socketServerIp +
                     bh.StringTable.agj(10334) +
                     CometSettings.socketPort +
                     bh.StringTable.agj(10340));

                }
                else
                {
                    script = script.Replace(bh.StringTable.agj(10346), bh.StringTable.agj(10376) +
                     CometSettings.clientSocketUrl +
                     bh.StringTable.agj(10392));
                }

            }
            else
            {

                script = script.Replace(bh.StringTable.agj(10398), bh.StringTable.agj(10428));
                script = script.Replace(bh.StringTable.agj(10440), "");
            }

            // Uploads go to the configured target, or to the handler URL when no target is set.
            if (CometSettings.UploadTarget != string.Empty)
                script = script.Replace(bh.StringTable.agj(10480), CometSettings.UploadTarget);
            else
                script = script.Replace(bh.StringTable.agj(10508), handlerUrl);

            script = script.Replace(bh.StringTable.agj(10536), CometSettings.AutoReconnectOnPageBacks.ToString().ToLower());

        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static String BuildModuleScript(string clientId, string handlerUrl, string listenerUrl, ref ModuleDefiner module, string moduleArgument, ref CometAsyncResult asyncResult)
        {

            string outMarkup;

            CometScriptBuilder.ApplyCometSettings(clientId, handlerUrl, listenerUrl, out outMarkup);


            outMarkup = outMarkup.Replace(bh.StringTable.agj(10594), asyncResult.Kind);

            // Building any page or module script turns reconnection back on for client
            // connections.
            ClientConnections.AllowReconnect = true;

            // The builder starts at a large capacity because the assembled module script includes
            // the whole template.
            var builder = new StringBuilder(100000);
            builder.Append(outMarkup);

            // The script cache is locked while it is read, so a lookup and its fetch see the same
            // entry. A module with no cached script gets a generated fallback string instead.
            lock (ComponentRegistry.ScriptCache())
            {

                if (ComponentRegistry.ScriptCache().ContainsKey(module.ModuleName))
                    builder.Append(ComponentRegistry.ScriptCache()[module.ModuleName]);
                else
                    builder.Append(bh.StringTable.agj(10622) + module.ModuleName + bh.StringTable.agj(10758));

            }
            module.Code = module.Code.Replace(bh.StringTable.agj(10862), bh.StringTable.agj(10870));

            builder.Append(
               bh.StringTable.agj(10882) +
                module.Code +
                bh.StringTable.agj(10930) + moduleArgument +
                bh.StringTable.agj(10938));

            builder = builder.Replace(bh.StringTable.agj(11696), string.Empty);
            string result = builder.ToString();

            return result;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static String BuildInlineScript(string clientId, string handlerUrl, string listenerUrl, bool isPartial, string script, bool syncMode, string waitToken)
        {


            string outMarkup;

            ApplyCometSettings(clientId, handlerUrl, listenerUrl, out outMarkup);

            outMarkup = outMarkup.Replace(bh.StringTable.agj(11706), waitToken);

            var scriptText = script;

            ClientConnections.AllowReconnect = true;
            string result = string.Empty;

            // A full page wraps the settings, the current component script and the caller's
            // script. A partial, non-sync response leaves out that wrapper.
            if (!isPartial)
                result = bh.StringTable.agj(11734) + outMarkup + bh.StringTable.agj(11800) +
                    ComponentRegistry.CurrentScript().Replace(bh.StringTable.agj(11806), bh.StringTable.agj(11814)) + scriptText +
                    bh.StringTable.agj(11826);
            else
                if (!syncMode)
                    result = outMarkup + bh.StringTable.agj(11848) + ComponentRegistry.CurrentScript().Replace(bh.StringTable.agj(11854), bh.StringTable.agj(11862)) + scriptText;
                else
                {
                    // In sync mode the template is cut at a marker and the rest is dropped; without
                    // the marker the whole template is kept.
                    int markerIndex = outMarkup.IndexOf(bh.StringTable.agj(11874));
                    result = outMarkup.Substring(0, markerIndex < 0 ? outMarkup.Length : markerIndex) + bh.StringTable.agj(11894);
                }

            result = result.Replace(bh.StringTable.agj(11908), string.Empty);

            return result;


        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static String TransformScriptString(string prefix, string text, bool decode)
        {



            String converted;
            // With encrypted transfers the prefix is ignored and the text goes through the cached
            // cipher instead of the numbered escapes. Decoding decrypts first and then restores
            // the substituted sequences, while encoding substitutes before encrypting.
            if (CometSettings.base64EncryptedTransfers == true)
            {

                if (decode)
                {
                    CachedCipher.DecryptCached(ref text, out converted, false);
                    converted = converted.Replace(bh.StringTable.agj(11918), bh.StringTable.agj(11924)).Replace(bh.StringTable.agj(11932), bh.StringTable.agj(11938));

                }

                else
                {
                    text = text.Replace(bh.StringTable.agj(11946), bh.StringTable.agj(11952)).Replace(bh.StringTable.agj(11960), bh.StringTable.agj(11966));
                    CachedCipher.EncryptCached(ref text, out converted, false);
                }


                return converted;
            }


            var marker = prefix;
            int count, index;

            if (decode)
            {
                count = bh.StringTable.agj(11974).Length;

                // Each position in the lookup string maps to one numbered escape made from the
                // marker plus that index, so the marker passed in must match the one used when
                // encoding.
                for (index = 0; index < count; index++)
                {
                    text = text.Replace(bh.StringTable.agj(12002) + marker + index.ToString() + bh.StringTable.agj(12012),
                        bh.StringTable.agj(12018)[index].ToString());
                }
                text = text.Replace(bh.StringTable.agj(12046), bh.StringTable.agj(12062));

                text = text.Replace(bh.StringTable.agj(12068), bh.StringTable.agj(12082));
                text = text.Replace(bh.StringTable.agj(12088), bh.StringTable.agj(12094)).Replace(bh.StringTable.agj(12102), bh.StringTable.agj(12108));
            }
            else
            {

                text = text.Replace(bh.StringTable.agj(12116), bh.StringTable.agj(12122)).Replace(bh.StringTable.agj(12130), bh.StringTable.agj(12136));
                text = text.Replace(bh.StringTable.agj(12144), bh.StringTable.agj(12150));
                count = bh.StringTable.agj(12164).Length;
                // Reserved characters are swapped for numbered escapes only after the earlier
                // replacements. Decoding runs the same steps in reverse order, so the two orders
                // have to stay mirrored.
                for (index = 0; index < count; index++)
                {
                    text = text.Replace(bh.StringTable.agj(12192)[index].ToString(), bh.StringTable.agj(12220) + marker + index.ToString() + bh.StringTable.agj(12230));
                }

            }


            return text;
        }
    }
}
