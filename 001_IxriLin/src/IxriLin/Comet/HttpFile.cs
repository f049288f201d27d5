/*
 * Wraps one uploaded posted file and keeps the client and control ids used to message that
 * client's page, plus a server path given at construction. The constructor keeps only the last
 * backslash-separated part of the posted name. Size and content type are read live from the posted
 * file. SaveAs first tells the client to stop its progress display, then writes the file,
 * replacing any existing one. If the write fails, SaveAs tells the client the upload is complete
 * and rethrows.
 */
using System;
using System.IO;
using System.Web;

namespace IxriLin.Comet
{
	public class HttpFile : IDisposable
	{
		//Private variables
		private HttpPostedFile file;
		private string serverMapPath;
		private string clientId;
		private string controlId;
		/// <summary>
		/// Internal rather than private, so code in the same assembly can set it without going
		/// through Sender.
		/// </summary>
		internal object sender;
        private string fileName;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public HttpFile(ref HttpPostedFile file, string mapPath, string clientId, string controlId)
		{
			this.file = file;
			string path = this.file.FileName;
			string[] splt = path.Split('\\');
			// For example, "C:\docs\a.txt" gives "a.txt", and a name with no backslash is kept
			// whole. Forward slashes are not split.
			fileName = splt[splt.Length - 1];
			serverMapPath = mapPath;
			this.clientId = clientId;
			this.controlId = controlId;
		}

		public object Sender
		{
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
			{
				return sender;
			}
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            set
			{
				sender = value;
			}
		}

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void Dispose()
		{
			// Errors while closing are ignored, so Dispose does not throw from here.
			try
			{
				this.file.InputStream.Close();
			}
			catch (Exception)
			{
			}
		}

		#region Properties
		public string ClientId
		{
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
			{
				return this.clientId;
			}
		}
		public string FileName
		{
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
			{
				return this.fileName;
			}
		}
		public string ServerMapPath
		{
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
			{
				return this.serverMapPath;
			}
		}
		public long ContentLength
		{
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
			{
				return this.file.ContentLength;
			}
		}
		public string ContentType
		{
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            get
			{
				return this.file.ContentType;
			}
		}
		#endregion Properties

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void SaveAs(string fileName)
		{
			// Sent before any disk work, so the client's progress display is cancelled even when
			// the save later fails.
			CometWorker.SendToClient(clientId, "jsme.nController.cancelDisplayProgress('" + controlId + "');");

			//Hold thread for 5 milliseconds to allow the server to render.
			System.Threading.Thread.Sleep(5);

			try
			{
				//If the file exists, overwrite.
				if (File.Exists(fileName))
				{
					// A failing delete lands in the same catch as a failing save.
					File.Delete(fileName);
				}

				file.SaveAs(fileName);
			}
			catch (Exception)
			{
				// The client is told the upload ended, and the failure goes on to the caller.
				CometWorker.SendToClient(clientId, JSON.Method("jsme.nController.completeProgress('" + controlId + "', '" + "'); return false;", new object[] {"", false}));
				throw;
			}
		}
    }
}
