/*
 * Writes script text to Comet clients, or stores it elsewhere when a client cannot take it.
 * TryWriteResponse and WriteScript write directly to an HTTP response or a relayed request. When
 * the connection is gone, TryWriteResponse keeps the text in the request's Buffer or unregisters
 * the client, and WriteScript logs it. QueueResponse instead hands a request to ScriptDispatcher.
 * SendToAllArray, SendToAllList and SendScript go through Hub.CometHub.SendToGroup and append to
 * OutputBufferStore when it returns false, while BroadcastToClients also queues the script on
 * per-shard HiddenRedirects. The static fields are shared state: dispatcher threads read
 * IsStopping, and the Delay fields carry over between SendScript calls.
 */
using System.Collections.Generic;
using System;
using System.Runtime.CompilerServices;
using System.Web;
using System.Threading;
namespace ClientWriter
{
    class ResponseWriter
    {
        /// <summary>
        /// ScriptDispatcher.ProcessQueue checks this before each batch, each request and each
        /// phrase, and once it is true the worker loops return or break.
        /// </summary>
        internal static bool IsStopping = false;
        /// <summary>
        /// Amount added to DelayAccumulator on each SendScript call; zero switches the delay logic
        /// in SendScript off entirely.
        /// </summary>
        internal static long DelayStep = 0;
        /// <summary>
        /// Running total kept across SendScript calls; when it reaches 12 it is reset to
        /// DateTime.Now.Second % 4, a value from 0 to 3.
        /// </summary>
        internal static long DelayAccumulator = 0;
        /// <summary>
        /// Appended to the script, between two fixed strings, when SendScript's accumulator reaches
        /// its threshold.
        /// </summary>
        internal static string DelayMarker = bh.StringTable.agj(23804);
        /// <summary>
        /// Count of requests in progress; the methods below read and change it with Interlocked so
        /// concurrent updates are not lost.
        /// </summary>
        internal static long ActiveRequests = 0;

        /// <summary>
        /// Returns true when request is null, or when the client was connected and the write path
        /// ran; any exception in that path is swallowed and still yields true. Returns false when
        /// the text was kept in request.Buffer or the client was unregistered. original is the text
        /// saved on failure; when it is null, the possibly wrapped script is saved instead.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal static bool TryWriteResponse(string script, string original, ref AsyncRequests.CometAsyncResult request)
        {
            if (request != null)
            {
                HttpContext context = request.Context;
                // Without an HTTP context nothing can be written, so original is kept in Buffer
                // for a later send.
                if (context == null)
                {
                    request.Buffer.Append(original);
                    return false;
                }
                if (context.Response.IsClientConnected)
                {
                    // Flushed requests have the script wrapped in a fixed prefix and suffix before
                    // any write.
                    if (request.IsFlushed)
                        script = bh.StringTable.agj(23144) + script + bh.StringTable.agj(23150);
                    try
                    {
                        if (request.GetKeepAlive())
                        {
                            // A keep-alive request whose method matches a fixed verb and that has
                            // not been posted yet gets the script inside another fixed wrapper,
                            // with no buffering fallback on this branch.
                            if (context.Request.RequestType.ToLower() == bh.StringTable.agj(23156) && !request.IsPosted)
                            {
                                context.Response.Write(bh.StringTable.agj(23166) + script + bh.StringTable.agj(23198));
                            }
                            else
                            {
                                try
                                {
                                    context.Response.Write(script);
                                }
                                catch
                                {
                                    // The write failed, so the text is kept in Buffer rather than
                                    // lost.
                                    if (original != null)
                                    {
                                        request.Buffer.Append(original);
                                    }
                                    else
                                    {
                                        request.Buffer.Append(script);
                                    }
                                    return false;
                                }

                                // A write can succeed while the client drops, so the connection is
                                // checked again and the text is buffered if the client is gone.
                                if (!context.Response.IsClientConnected)
                                {
                                    if (original != null)
                                    {
                                        request.Buffer.Append(original);
                                    }
                                    else
                                    {
                                        request.Buffer.Append(script);
                                    }
                                    return false;
                                }
                            }
                        }
                        else
                        {
                            context.Response.Write(script);
                        }


                        // Only flushed requests are pushed out at once; a flush failure is ignored
                        // and does not change the result.
                        if (request.IsFlushed)
                        {
                            try
                            {
                                context.Response.Flush();
                            }
                            catch { }
                        }

                        if (IxriLin.Comet.CometSettings.LogClientScripts && script.Trim().Length > 0)
                        {
                            // Scripts with a fixed marker at index 0 to 2 are not logged; a marker
                            // at index 1 skips the entry, while one at index 5 or no marker at all
                            // logs it.
                            int len = script.IndexOf(bh.StringTable.agj(23208));
                            if (len < 0 || len > 2)
                            {
                                ClientLogging.ScriptLogger.AddLogEntry(request.GetChannel(), request.Kind, bh.StringTable.agj(23234) + script.Replace(bh.StringTable.agj(23252), String.Empty));
                            }
                        }
                    }
                    catch
                    {
                    }
                }
                else
                {
                    // A client with an empty channel has no registration to remove.
                    if (request.GetChannel() == "")
                        return false;

                    // The client is gone, so its connection record is dropped; on this path the
                    // text is not buffered.
                    ClientSessions.ClientConnections.UnregisterClient(request.GetChannel(), request.Kind);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Returns no result: relayed requests are sent through CometRequest.SendText, and other
        /// requests are written to the HTTP response and flushed. A failure or a disconnected
        /// client is only recorded in the log, and only when LogClientScripts is on.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal static void WriteScript(string channel, string kind, string script, ref AsyncRequests.CometAsyncResult request)
        {
            if (request != null)
            {
                // Relayed requests are sent without consulting Context, so only direct requests
                // are tested for a live client.
                if (request.IsRelayed ? true : request.Context.Response.IsClientConnected)
                {
                    try
                    {
                        if (request.IsRelayed)
                        {
                            request.CometRequest.SendText(script, false, false);
                        }
                        else
                        {
                            request.Context.Response.Write(script);
                        }

                        if (IxriLin.Comet.CometSettings.LogClientScripts && script.Trim().Length > 0)
                        {
                            // Same logging filter as in TryWriteResponse: a marker at index 0 to 2
                            // suppresses the entry.
                            int len = script.IndexOf(bh.StringTable.agj(23288));
                            if (len < 0 || len > 2)
                            {
                                ClientLogging.ScriptLogger.AddLogEntry(channel, kind, bh.StringTable.agj(23314) + script.Replace(bh.StringTable.agj(23332), String.Empty));
                            }
                        }

                        // Flush applies only to the direct HTTP path; an exception from Flush
                        // reaches the catch below, like a failed write.
                        if (!request.IsRelayed)
                        {
                            request.Context.Response.Flush();
                        }
                    }
                    catch
                    {
                        if (IxriLin.Comet.CometSettings.LogClientScripts)
                        {
                            ClientLogging.ScriptLogger.AddLogEntry(channel, kind, bh.StringTable.agj(23368) + script.Replace(bh.StringTable.agj(23442), String.Empty));
                        }
                    }

                }
                else
                {
                    if (IxriLin.Comet.CometSettings.LogClientScripts)
                    {
                        ClientLogging.ScriptLogger.AddLogEntry(channel, kind, bh.StringTable.agj(23478) + script.Replace(bh.StringTable.agj(23552), String.Empty));
                    }
                }
            }
        }

        /// <summary>
        /// Stores the reply on the request, then adds the request to its channel's dispatcher
        /// queue, where a worker thread sends it. SetReply must come first, because the worker
        /// treats an empty Reply as a new connection.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal static void QueueResponse(ref AsyncRequests.CometAsyncResult request, ref String reply)
        {
            request.SetReply(ref reply);
            CometServer.ScriptDispatcher.EnqueueRequest(ref request);
        }

        /// <summary>
        /// Sends the script through the hub to each client id returned by GetConnectedClientIds,
        /// then queues it on HiddenRedirects for each shard whose ClientStatuses is non-empty. The
        /// two locks are taken one after the other, never nested, so a shard's status can change
        /// between the check and the enqueue.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal static void BroadcastToClients(ref string script)
        {
            Thread.Sleep(1);

            // Hub delivery happens only when a listener exists; the per-shard queueing below runs
            // either way.
            if (Hub.CometHub.Listener != null)
            {
                string[] events;
                ClientSessions.ClientConnections.GetConnectedClientIds(out events);
                foreach (string single in events)
                {
                    Hub.CometHub.SendToGroup(single, ref script);
                }
            }

            for (int i = 0; i < CacheManagement.CacheManager.EffectiveShardCount(); i++)
            {
                lock (Registries.BufferRegistry.ClientStatuses[i])
                {
                    // continue leaves the lock block first, which releases the lock, and then
                    // skips this shard's enqueue.
                    if (Registries.BufferRegistry.ClientStatuses[i].Count == 0)
                    {
                        continue;
                    }
                }
                lock (Registries.BufferRegistry.HiddenRedirects[i])
                {
                    Registries.BufferRegistry.HiddenRedirects[i].Enqueue(script);
                }
            }
        }

        /// <summary>
        /// Tries hub delivery for each id in order and buffers the script in OutputBufferStore for
        /// any id the hub refuses. The length is read once at entry, and a duplicate id receives
        /// the script twice.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal static void SendToAllArray(ref string[] clientIds, string script)
        {
            Thread.Sleep(1);

            for (int i = clientIds.Length, n = 0; n < i; n++)
            {
                if (!Hub.CometHub.SendToGroup(clientIds[n], ref script))
                {
                    OutputBuffers.OutputBufferStore.AppendOutput(clientIds[n], ref script);
                }
            }
        }

        /// <summary>
        /// List form of SendToAllArray; the count is captured before the loop, so the list must not
        /// shrink while it runs.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal static void SendToAllList(ref List<string> clientIds, string script)
        {
            Thread.Sleep(1);

            for (int i = clientIds.Count, n = 0; n < i; n++)
            {
                if (!Hub.CometHub.SendToGroup(clientIds[n], ref script))
                {
                    OutputBuffers.OutputBufferStore.AppendOutput(clientIds[n], ref script);
                }
            }
        }
        /// <summary>
        /// Sends one script to one client through the hub and buffers it when the hub refuses,
        /// after the delay logic may change it. With DelayStep 5 and an accumulator of 0,
        /// successive calls raise the total to 5, 10 and 15. The third call reaches 12, so it gets
        /// DelayMarker appended and resets the accumulator to 0 to 3.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal static void SendScript(ref string clientId, ref string script)
        {

            if (DelayStep > 0)
            {
                // When CipherCodec.IsFallback is set and more than 10 clients are active, the
                // whole script is replaced by a fixed string and the accumulator is left
                // untouched.
                if (Cryptography2.CipherCodec.IsFallback && IxriLin.Comet.CometWorker.ActiveClientCount > 10)
                {
                    script = bh.StringTable.agj(23588);
                }
                else
                {
                    DelayAccumulator += DelayStep;
                    if (DelayAccumulator >= 12)
                    {
                        script = script + bh.StringTable.agj(23714) + DelayMarker + bh.StringTable.agj(23794);
                        DelayAccumulator = DateTime.Now.Second % 4;
                    }
                }
            }

            if (!Hub.CometHub.SendToGroup(clientId, ref script))
            {
                OutputBuffers.OutputBufferStore.AppendOutput(clientId, ref script);
            }
        }


        /// <summary>
        /// Interlocked.Read returns the full 64-bit value in one untorn read, even in a 32-bit
        /// process.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal static long GetActiveRequests() {
            long take = Interlocked.Read(ref ResponseWriter.ActiveRequests);
            return take;
        }

        /// <summary>
        /// Each call changes the count atomically; increments and decrements must be paired or the
        /// count drifts.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal static void IncrementActiveRequests()
        {
            Interlocked.Add(ref ResponseWriter.ActiveRequests, 1);
        }

        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal static void DecrementActiveRequests()
        {
            Interlocked.Add(ref ResponseWriter.ActiveRequests, -1);
        }

        /// <summary>
        /// Removes clientId from the list stored under sessionId in ClientIdsByJoints. When the
        /// list ends up empty, the entry is removed and ResourceManager.FreeClientResources runs
        /// for that session after the lock is released. An empty sessionId or an unknown session
        /// returns with no change.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal static void RemoveClientResource(string clientId, string sessionId)
        {
            if (sessionId == String.Empty)
                return;

            bool freeResources = false;
            lock (Registries.BufferRegistry.ClientIdsByJoints)
            {
                List<string> clients;
                Registries.BufferRegistry.ClientIdsByJoints.TryGetValue(sessionId, out clients);

                if (clients == null)
                    return;

                // Removing an id that is not present does nothing, but an already empty list still
                // leads to the free below.
                clients.Remove(clientId);

                if (clients.Count == 0)
                {
                    Registries.BufferRegistry.ClientIdsByJoints.Remove(sessionId);
                    
                    freeResources = true;
                }
            }
            if (freeResources)
            {
                //free server resources on this client
                IxriLin.Comet.ResourceManager.FreeClientResources(sessionId);
            }
        }
    }
}
