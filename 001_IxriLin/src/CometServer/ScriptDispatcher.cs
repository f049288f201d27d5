/*
 * Starts ShardCount() worker threads that drain per-shard dispatcher queues of pending Comet
 * requests. EnqueueRequest adds a request to the queue for its channel. Each worker takes a shard
 * index from the shared shardQueue, then snapshots and clears that shard's queue. For each request
 * it either completes the new connection or splits its Reply into phrases and runs them through
 * DispatchScript. DispatchScript executes a phrase for a registered client and sends any non-empty
 * result back through ResponseWriter.SendScript.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Threading;
namespace CometServer
{
	class ScriptDispatcher
	{
		/// <summary>
		/// Holds the shard indexes that are not being processed. A worker dequeues one, handles
		/// that shard and enqueues the index at the back, so no two workers handle the same shard
		/// at once.
		/// </summary>
		static Queue<int> shardQueue;
		/// <summary>
		/// Foreground threads (IsBackground is false), so they keep the process alive until
		/// IsStopping makes them return.
		/// </summary>
		internal static List<Thread> WorkerThreads;

		/// <summary>
		/// Runs once, on first use of the class; shardQueue is filled before any thread starts, so
		/// the first workers find indexes waiting.
		/// </summary>
		[MethodImplAttribute(MethodImplOptions.NoInlining)]
		static ScriptDispatcher()
		{
			shardQueue = new Queue<int>();
			WorkerThreads = new List<Thread>();

			lock (shardQueue)
			{
				for (int i = 0; i < CacheManagement.CacheManager.EffectiveShardCount(); i++)
				{
					shardQueue.Enqueue(i);
				}
			}

			for (int i = 0; i < CacheManagement.CacheManager.ShardCount(); i++)
			{

				Thread thread = new Thread(ProcessQueue);
				thread.IsBackground = false;

				WorkerThreads.Add(thread);

				thread.Start(i);
			}
		}

		/// <summary>
		/// Only clients present in ConnectedClientIds get their script executed, and the lock
		/// covers just the lookup. An empty result sends nothing. A result equal to a fixed string
		/// also refreshes the client before the result is wrapped by IxriLin.JSON.Method and sent.
		/// </summary>
		[MethodImplAttribute(MethodImplOptions.NoInlining)]
		internal static void DispatchScript(ref string clientId, ref string script, string kind)
		{
			bool isRegistered;
			lock (Registries.BufferRegistry.ConnectedClientIds)
			{
				isRegistered = Registries.BufferRegistry.ConnectedClientIds.ContainsKey(clientId);
			}
			if (isRegistered)
			{
				string result = Dispatch.CallDispatcher.ExecuteCalls(script);
				if (result != String.Empty)
				{
					if (IxriLin.Comet.CometSettings.LogClientScripts)
					{
						ClientLogging.ScriptLogger.AddLogEntry(clientId, kind, bh.StringTable.agj(22938) + result);
					}
					if (result == bh.StringTable.agj(22966))
					{
						ClientSessions.ClientConnections.TryRefreshClient(clientId, kind);
					}

					string jsonResult = IxriLin.JSON.Method(bh.StringTable.agj(23002), result);

					ClientWriter.ResponseWriter.SendScript(ref clientId, ref jsonResult);
				}
			}
		}

		[MethodImplAttribute(MethodImplOptions.NoInlining)]
		internal static void ProcessQueue(object state)
		{
			while (true)
			{
				if (ClientWriter.ResponseWriter.IsStopping)
				{
					return;
				}

				int index = 0;
				lock (shardQueue)
				{
					index = shardQueue.Dequeue();
				}

				AsyncRequests.CometAsyncResult[] clientsm = null;
				try
				{
					// Copying and clearing under one lock hands each queued request to this worker
					// exactly once; later additions wait for this shard's next turn. If this
					// throws, clientsm stays null and the shard goes back to the queue.
					lock (Registries.BufferRegistry.DispatcherQueues[index])
					{
						clientsm = Registries.BufferRegistry.DispatcherQueues[index].ToArray();

						Registries.BufferRegistry.DispatcherQueues[index].Clear();
					}
				}
				catch
				{
				}

				if (clientsm != null)
				{
					for (int i = 0; i < clientsm.Length; i++)
					{
						if (ClientWriter.ResponseWriter.IsStopping)
						{
							break;
						}

						AsyncRequests.CometAsyncResult request = clientsm[i];
						// An empty Reply marks a new connection. The thread data slots receive the
						// request's Session and Topic before ProcessClientRequest runs. The
						// created event is then raised through EventDispatcher when it has
						// handlers and ClientId is set, and otherwise through
						// CometWorker.createdHandlers.
						if (request.Reply == String.Empty)
						{
							if (request.Context != null || request.CometRequest != null)
							{
								LocalDataStoreSlot session = Thread.GetNamedDataSlot(bh.StringTable.agj(23046));
								Thread.SetData(session, request.Session);

								LocalDataStoreSlot topicSlot = Thread.GetNamedDataSlot(bh.StringTable.agj(23064));
								Thread.SetData(topicSlot, request.Topic);

								ClientSessions.ClientConnections.ProcessClientRequest(request.SessionKey, ref request);
								string strongName = request.GetChannel();
								if (Dispatch2.EventDispatcher.HasHandlers && request.ClientId != "")
								{
									Dispatch2.EventDispatcher.DispatchClientCreated(ref strongName, ref request.ClientId);
								}
								else if (IxriLin.Comet.CometWorker.createdHandlers != null)
								{
									IxriLin.Comet.CometWorker.createdHandlers(request.GetChannel());
								}
							}
							request.Complete();
						}
						else
						{
							// Reply is split on double quotes and only the last senderQueue
							// phrases are kept; for example, 7 phrases with senderQueue 5 start at
							// index 2.
							string[] phrases = request.Reply.Split('"');
							int phrasesStart = 0;
							if (phrases.Length > IxriLin.Comet.CometSettings.senderQueue)
							{
								phrasesStart = phrases.Length - IxriLin.Comet.CometSettings.senderQueue;
							}

							for (int j = phrasesStart; j < phrases.Length; j++)
							{
								string phrase = phrases[j];

								if (ClientWriter.ResponseWriter.IsStopping)
								{
									return;
								}

								// A phrase that contains the channel followed by a fixed suffix
								// only refreshes the client and is not dispatched.
								if (phrase.IndexOf(request.GetChannel() + bh.StringTable.agj(23086)) >= 0)
								{
									ClientSessions.ClientConnections.TryRefreshClient(request.GetChannel(), request.Kind);
								}
								else
								{

									string not = Codec.CometScriptBuilder.TransformScriptString(request.Kind, phrase, true);
									LocalDataStoreSlot session = Thread.GetNamedDataSlot(bh.StringTable.agj(23104));
									Thread.SetData(session, request.Session);

									LocalDataStoreSlot topicSlot = Thread.GetNamedDataSlot(bh.StringTable.agj(23122));
									Thread.SetData(topicSlot, request.Topic);
									string sn = request.GetChannel();
									DispatchScript(ref sn, ref not, request.Kind);
								}
							}
							request.IsAlive = true;
						}
					}
				}

				// The shard index goes back to the end of shardQueue so that another worker can
				// take it.
				lock (shardQueue)
				{
					shardQueue.Enqueue(index);
				}
				Thread.Sleep(1);

			}
		}

		/// <summary>
		/// A ChannelId of -1 means the request has no channel assigned yet. An empty channel is
		/// filled with a newly generated client id, and ChannelId is then read again to pick the
		/// queue.
		/// </summary>
		[MethodImplAttribute(MethodImplOptions.NoInlining)]
		internal static void EnqueueRequest(ref AsyncRequests.CometAsyncResult cki)
		{
			int index = cki.ChannelId;
			if(index == -1)
			{
				if(String.IsNullOrEmpty(cki.GetChannel()))
				{
					cki.SetChannel(ClientSessions.ClientConnections.GenerateClientId(cki.Kind));
				}
				index = cki.ChannelId;
			} 

			lock (Registries.BufferRegistry.DispatcherQueues[index])
			{
				Registries.BufferRegistry.DispatcherQueues[index].Add(cki);
			}
		}


	}
}
