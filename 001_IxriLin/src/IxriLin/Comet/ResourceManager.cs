using System;
using System.IO;
using System.IO.Compression;
using System.Runtime.CompilerServices;
using System.Collections.Generic;
using ClientSessions;

namespace IxriLin.Comet
{
	/// <summary>
	/// Keeps named resources in memory across requests. The name-to-mime table is the registry of
	/// what exists, and the byte stores hold the data for each resource type.
	/// </summary>
	public static class ResourceManager
	{
		static ResourceManager()
		{
			OneShotResources = new Dictionary<string, bool>();
		}

		public enum Compress { None, Gzip, Deflate }
		internal static Dictionary<string, bool> OneShotResources;

        /// <summary>
        /// A missing file raises FileNotFoundException instead of yielding null bytes, so nothing
        /// is ever cached empty for a bad path.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
		static void LoadFileBytes(string fileAndPathLocation, out byte[] data)
		{
			if (File.Exists(fileAndPathLocation))
			{
				data = File.ReadAllBytes(fileAndPathLocation);
			}
			else
			{
				throw new FileNotFoundException("Cannot find file to add resource to cache.", fileAndPathLocation);
			}
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetResourceURL(string specialName, ResourceType type)
		{
			// The type is formatted by its enum name, so with a target of "/app", name "logo" and
			// type Image, the result is "/app/CometResources.axd?group=logo&resource=Image".
			return (CometSettings.ResourceTarget + "/" + "CometResources.axd?group=" + specialName + "&resource=" + type);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		internal static void GetFileNameFromPath(ref string fileAndPathLocation, out string fileMime)
		{
			int pos = fileAndPathLocation.LastIndexOfAny(new char[] { '\\', '/' });
			if (pos < 0)
			{
				fileMime = fileAndPathLocation;
			}
			else
			{
				fileMime = fileAndPathLocation.Substring(pos + 1, fileAndPathLocation.Length - (pos + 1));
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		internal static void TrackClientResource(string name, string clientOrJointId)
		{
			//If this resource is associated with a clientId, associate it  
			//This is used to free resources for the clients.
			if (String.IsNullOrEmpty(clientOrJointId))
			{
				return;
			}

			lock (ClientConnections.ClientGroups)
			{
				if (!ClientConnections.ClientGroups.ContainsKey(clientOrJointId))
				{
					ClientConnections.ClientGroups.Add(clientOrJointId, new List<string>());
				}

				// Adding the same name twice adds a duplicate entry to the list;
				// FreeClientResources then deletes it twice, which DeleteResource tolerates.
				ClientConnections.ClientGroups[clientOrJointId].Add(name);
			}
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void FreeClientResources(string clientOrJointId)
		{
			// The names are copied out under the lock and deleted afterwards, so the group lock is
			// never held while the cache locks are taken.
			string[] resources = null;

			lock (ClientConnections.ClientGroups)
			{
				List<string> list = null;

				ClientConnections.ClientGroups.TryGetValue(clientOrJointId, out list);

				if (list != null)
				{
					resources = list.ToArray();
					list.Clear();
				}

				// The group entry is removed even when it has no list, so a later call for the
				// same id finds nothing.
				ClientConnections.ClientGroups.Remove(clientOrJointId);
			}

			if (resources == null)
			{
				return;
			}

			//iterate and free resources
			foreach (string resource in resources)
			{
				DeleteResource(resource);
			}
		}

        /// <summary>
        /// An add that loses a race with another caller replaces the entry instead.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void AddReplaceResource(string fileLocation, string specialName, ResourceType type, string clientOrJointId)
		{
			//Check if existing, and replace
			if (IsResourceExist(specialName))
			{
				UpdateResource(fileLocation, specialName, type);
			}
			else if (!AddResource(fileLocation, specialName, type, clientOrJointId))
			{
				UpdateResource(fileLocation, specialName, type);
			}
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void AddReplaceResource(ref byte[] bytes, string specialName, ResourceType type, string fileMime, string clientOrJointId)
		{
			//Check if existing, and replace
			if (IsResourceExist(specialName))
			{
				UpdateResource(ref bytes, specialName, type, fileMime);
			}
			else
			{
				//Attempt to add resource, 
				if (!AddResource(ref bytes, specialName, type, fileMime, clientOrJointId))
				{
					//If failed, it means that we were in a race condition and lost, so we need to call update. 
					//Since UpdateResource causes a resource check, we will update the resources properly.
					UpdateResource(ref bytes, specialName, type, fileMime);
				}
			}
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool AddResource(string fileLocation, string specialName, ResourceType type, string clientOrJointId)
		{
			//Get Bytes from fileLocation
			byte[] bytes;
			LoadFileBytes(fileLocation, out bytes);

			//Split the file mime from the fileAndPathLocation
			string fileMime;
			GetFileNameFromPath(ref fileLocation, out fileMime);

			return (AddResource(ref bytes, specialName, type, fileMime, clientOrJointId));
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool AddResource(ref byte[] bytes, string specialName, ResourceType type, string fileMime, string clientOrJointId)
		{
			//Trying to add. Is it already added?
			lock (ClientConnections.StringCache)
			{
				if (ClientConnections.StringCache.ContainsKey(specialName))
					return false;

				ClientConnections.StringCache.Add(specialName, fileMime);
			}

			//Use FileBytes from HashTable according to resource type.
			switch (type)
			{
                case ResourceType.Image:
                    lock (ClientConnections.ChunkBuffers)
                    {
                        ClientConnections.ChunkBuffers.Add(specialName, bytes);
                    }
                    break;
                case ResourceType.Video:
                    lock (ClientConnections.ScriptBuffers)
                    {
                        ClientConnections.ScriptBuffers.Add(specialName, bytes);
                    }
                    break;
                case ResourceType.Text:
                    lock (ClientConnections.BinaryCache)
                    {
                        ClientConnections.BinaryCache.Add(specialName, bytes);
                    }
                    break;
			}

			TrackClientResource(specialName, clientOrJointId);

			return true;
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void GetBytes(string specialName, ResourceType type, out byte[] bytes)
		{
			//Check that is exists first.
			lock (ClientConnections.StringCache)
			{
				// An unknown name yields null rather than throwing.
				if (!ClientConnections.StringCache.ContainsKey(specialName))
				{
					bytes = null;
					return;
				}
			}

			//Use FileBytes from HashTable according to resource type.
			switch (type)
			{
                case ResourceType.Image:
                    lock (ClientConnections.ChunkBuffers)
                    {
                        ClientConnections.ChunkBuffers.TryGetValue(specialName, out bytes);
                    }
                    break;
                case ResourceType.Video:
                    lock (ClientConnections.ScriptBuffers)
                    {
                        ClientConnections.ScriptBuffers.TryGetValue(specialName, out bytes);
                    }
                    break;
                case ResourceType.Text:
                    lock (ClientConnections.BinaryCache)
                    {
                        ClientConnections.BinaryCache.TryGetValue(specialName, out bytes);
                    }
                    break;
                default:
                    bytes = null;
                    break;
			}
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool AppendResource(ref byte[] bytes, string specialName, ResourceType type, string clientOrJointId)
		{
			//Check that is exists first.
			lock (ClientConnections.StringCache)
			{
				// Returns false only when the name is unknown. The type-specific store must hold
				// the name already for the append to have something to extend.
				if (!ClientConnections.StringCache.ContainsKey(specialName))
					return false;
			}

			//Use FileBytes from HashTable according to resource type.
			switch (type)
			{
                case ResourceType.Image:
                    lock (ClientConnections.ChunkBuffers)
                    {
                        ClientConnections.AppendBytes(ref ClientConnections.ChunkBuffers, ref specialName, ref bytes);
                    }
                    break;
                case ResourceType.Video:
                    lock (ClientConnections.ScriptBuffers)
                    {
                        ClientConnections.AppendBytes(ref ClientConnections.ScriptBuffers, ref specialName, ref bytes);
                    }
                    break;
                case ResourceType.Text:
                    lock (ClientConnections.BinaryCache)
                    {
                        //Remove gzip, deflate, as they no longer hold the whole text.
                        ClientConnections.BinaryCache.Remove(specialName + "gzip");
                        ClientConnections.BinaryCache.Remove(specialName + "deflate");
                        ClientConnections.AppendBytes(ref ClientConnections.BinaryCache, ref specialName, ref bytes);
                    }
                    break;
			}

			return true;
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void UpdateResource(string fileLocation, string specialName, ResourceType type)
		{
			//Get Bytes from fileLocation
			byte[] bytes;
			LoadFileBytes(fileLocation, out bytes);

			//Split the file mime from the fileAndPathLocation
			string fileMime;
			GetFileNameFromPath(ref fileLocation, out fileMime);

			//Update resource with new file information.
			UpdateResource(ref bytes, specialName, type, fileMime);
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void UpdateResource(ref byte[] bytes, string specialName, ResourceType type, string fileMime = "")
		{
			//Check if it exists
			lock (ClientConnections.StringCache)
			{
				if (!ClientConnections.StringCache.ContainsKey(specialName))
				{
					// Updating requires a prior add; an unknown name throws instead of creating
					// the entry.
					throw new Exception("Resource " + specialName + " does not exist.");
				}


				//If the fileMime was specified, then the caller is intending to alter the mime for the file
				//Change if applicable
				if (!String.IsNullOrEmpty(fileMime))
				{
					ClientConnections.StringCache[specialName] = fileMime;
				}
			}

			//Use FileBytes from HashTable to delete the old value and set the new one.
			switch (type)
			{
                // An unknown type still applies the mime change above but stores no bytes.
                default:
                    return;
                case ResourceType.Image:
                    lock (ClientConnections.ChunkBuffers)
                    {
                        ClientConnections.ChunkBuffers[specialName] = bytes;
                    }
                    break;
                case ResourceType.Video:
                    lock (ClientConnections.ScriptBuffers)
                    {
                        ClientConnections.ScriptBuffers[specialName] = bytes;
                    }
                    break;
                case ResourceType.Text:
                    lock (ClientConnections.BinaryCache)
                    {
                        //Remove gzip, deflate, if they are there incase they have been served and cached.
                        ClientConnections.BinaryCache.Remove(specialName + "gzip");
                        ClientConnections.BinaryCache.Remove(specialName + "deflate");
                        ClientConnections.BinaryCache[specialName] = bytes;
                    }
                    break;
			}

		}

        [MethodImpl(MethodImplOptions.NoInlining)]
		internal static string FindOwnerKey(string specialName)
		{
			string clientId = string.Empty;

			lock (ClientConnections.ClientGroups)
			{
				foreach (string id in ClientConnections.ClientGroups.Keys)
				{
					if (ClientConnections.ClientGroups[id].Contains(specialName))
					{
						clientId = id;
						break;
					}
				}
			}

			return clientId;
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool IsResourceExist(string specialName)
		{
			bool exists;

			lock (ClientConnections.StringCache)
			{
				exists = ClientConnections.StringCache.ContainsKey(specialName);
			}

			return exists;
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void DeleteResource(string specialName)
		{
			//Try to remove from mimes, and if successful remove images/videos/text as well
			lock (ClientConnections.StringCache)
			{
				// The mime entry decides existence. Removing it first makes later reads report the
				// name as missing even while its bytes are being cleared.
				if (!ClientConnections.StringCache.ContainsKey(specialName))
				{
					return;
				}

				ClientConnections.StringCache.Remove(specialName);
			}

			// Every store is cleared because the type is not recorded with the name.
			lock (ClientConnections.ChunkBuffers)
			{
				ClientConnections.ChunkBuffers.Remove(specialName);
			}

			lock (ClientConnections.ScriptBuffers)
			{
				ClientConnections.ScriptBuffers.Remove(specialName);
			}

			lock (ClientConnections.BinaryCache)
			{
				//Remove any compression since we are removing the text.
				ClientConnections.BinaryCache.Remove(specialName);

				//Also remove gzip in case the text file has been previously served with said compression
				ClientConnections.BinaryCache.Remove(specialName + "gzip");
				ClientConnections.BinaryCache.Remove(specialName + "deflate");
			}
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void ResourceOneShot(string specialName)
		{
			lock (OneShotResources)
			{
				if (!OneShotResources.ContainsKey(specialName))
				{
					OneShotResources.Add(specialName, true);
				}
			}
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool ConsumeImageResource(string specialName, out byte[] file, out string fileMime)
		{
			bool success;

			lock (ClientConnections.StringCache)
			{
				ClientConnections.StringCache.TryGetValue(specialName, out fileMime);
			}

			lock (ClientConnections.ChunkBuffers)
			{
				success = ClientConnections.ChunkBuffers.TryGetValue(specialName, out file);
			}

			if (success)
			{
				bool remove;

				lock (OneShotResources)
				{
					// Removing the mark and testing the result together under one lock means only
					// one concurrent request wins the delete, though others that already read the
					// bytes still serve them.
					remove = OneShotResources.Remove(specialName);
				}

				if (remove)
				{
					DeleteResource(specialName);
				}
			}

			return success;
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool ConsumeVideoResource(string specialName, out byte[] file, out string fileMime)
		{

			bool success;

			lock (ClientConnections.StringCache)
			{
				ClientConnections.StringCache.TryGetValue(specialName, out fileMime);
			}

			lock (ClientConnections.ScriptBuffers)
			{
				success = ClientConnections.ScriptBuffers.TryGetValue(specialName, out file);
			}

			if (success)
			{
				bool remove;

				lock (OneShotResources)
				{
					remove = OneShotResources.Remove(specialName);
				}

				if (remove)
				{
					DeleteResource(specialName);
				}
			}

			return success;
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool TryGetCompressedResource(string specialName, out byte[] file, out string fileMime, Compress compress)
		{
			bool success = false;
			file = null;

			lock (ClientConnections.StringCache)
			{
				ClientConnections.StringCache.TryGetValue(specialName, out fileMime);
			}

			switch (compress)
			{
				case Compress.None:
					{
						lock (ClientConnections.BinaryCache)
						{
							success = ClientConnections.BinaryCache.TryGetValue(specialName, out file);
						}
					}
					break;

				case Compress.Gzip:
					{
						bool assuredGzip;

						lock (ClientConnections.BinaryCache)
						{
							//Try to get the GZIP compressed file if it has been gzipped before.
							assuredGzip = ClientConnections.BinaryCache.TryGetValue(specialName + "gzip", out file);

							//If not, check if the file is there to gzip at all.							
							if (file == null)
							{
								assuredGzip = ClientConnections.BinaryCache.TryGetValue(specialName, out file);

								//If the file is there to gzip, great! gzip it to an array for compressed html output and cache the gzipped file for future requests
								if (file == null)
								{
									return false;
								}
								else
								{
									MemoryStream compressed = new MemoryStream();
									GZipStream zip = new GZipStream(compressed, CompressionMode.Compress);
									zip.Write(file, 0, file.Length);
									zip.Flush();
									// Closing the gzip stream writes its trailer; the bytes are
									// read afterwards so the output is complete. ToArray still
									// works on the closed MemoryStream.
									zip.Close();
									file = compressed.ToArray();
									compressed.Close();

									ClientConnections.BinaryCache.Add(specialName + "gzip", file);
								}
							}
						}

						success = assuredGzip;
					}
					break;

				case Compress.Deflate:
					{
						bool assuredDeflate;

						lock (ClientConnections.BinaryCache)
						{
							//Try to get the deflate compressed file if it has been deflated before.
							assuredDeflate = ClientConnections.BinaryCache.TryGetValue(specialName + "deflate", out file);

							//If not, check if the file is there to deflate at all.							
							if (file == null)
							{
								assuredDeflate = ClientConnections.BinaryCache.TryGetValue(specialName, out file);

								//If the file is there to deflate, deflate it to an array for compressed html output and cache the deflated file for future requests
								if (file == null)
								{
									return false;
								}
								else
								{
									MemoryStream compressed = new MemoryStream();
									DeflateStream zip = new DeflateStream(compressed, CompressionMode.Compress);
									zip.Write(file, 0, file.Length);
									zip.Flush();
									// As with gzip, the deflate stream must be closed before
									// reading so the final block is written.
									zip.Close();
									file = compressed.ToArray();
									compressed.Close();

									ClientConnections.BinaryCache.Add(specialName + "deflate", file);
								}
							}
						}

						success = assuredDeflate;
					}
					break;
			}

			if (success)
			{
				bool remove;

				lock (OneShotResources)
				{
					remove = OneShotResources.Remove(specialName);
				}

				if (remove)
				{
					DeleteResource(specialName);
				}
			}

			return success;
		}
	}
}
