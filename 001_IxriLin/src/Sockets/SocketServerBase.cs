/*
 * Runs a TCP listener on a thread-pool thread and hands each accepted client to AddContext, which
 * subclasses implement. Start creates the listener and queues ListenLoop, which retries binding
 * and then keeps asynchronous accepts going. A ten-permit semaphore limits how far the loop runs
 * ahead of completions. OnAcceptCompleted returns a permit and passes the client on, and Stop
 * stops the listener and nulls it, which ends the loop.
 */
namespace Sockets
{
    using bi;
    using ClientWriter;
    using System;
    using System.Net;
    using System.Net.Sockets;
    using System.Runtime.CompilerServices;
    using System.Threading;
    using System.Web;

    internal abstract class SocketServerBase
    {
        /// <summary>
        /// Throttles outstanding accepts: the loop takes a permit after each accept it starts, and
        /// OnAcceptCompleted gives one back.
        /// </summary>
        private readonly Semaphore acceptSlots;
        private IPAddress listenAddress;
        internal const int DefaultBufferSize = 0x1000;
        private TcpListener listener;
        private int listenPort;

        internal abstract void AddContext(TcpClient client);
        [MethodImpl(MethodImplOptions.NoInlining)]
        protected SocketServerBase(int port, IPAddress address)
        {
            Bootstrap.aiq();
            acceptSlots = new Semaphore(10, 10);
            // The defaults are every local address on port 80; a port of zero or less, or a null
            // address, keeps the default.
            listenAddress = IPAddress.Any;
            listenPort = 80;
            if (port > 0)
            {
                listenPort = port;
            }
            if (address != null)
            {
                listenAddress = address;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal virtual void Start()
        {
            // Only the first Start after construction or after a Stop creates a listener, so
            // changes to Address and Port take effect on the next Start that follows a Stop.
            if (this.listener == null)
            {
                this.listener = new TcpListener(this.listenAddress, this.listenPort);
                ThreadPool.QueueUserWorkItem(new WaitCallback(this.ListenLoop), null);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal virtual void Stop()
        {
            if (this.listener != null)
            {
                try
                {
                    this.listener.Stop();
                }
                catch
                {
                }
            }
            this.listener = null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ListenLoop(object state)
        {
            try
            {
                int attempts = 0;
                while (true)
                {
                    try
                    {
                        // Binding is retried every 500 ms and the ninth failure is rethrown, so at
                        // most nine attempts are made over about four and a half seconds of
                        // sleeping.
                        this.listener.Start();
                        break;
                    }
                    catch (Exception)
                    {
                        attempts++;
                        Thread.Sleep(500);
                        // A shutdown in progress ends the loop quietly instead of retrying.
                        if (ResponseWriter.IsStopping)
                        {
                            return;
                        }
                        if (attempts > 8)
                        {
                            throw;
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                // An address error is logged and turns on debug output, and the server stays down.
                // Any other failure sets the global stop flag, waits one second and unloads the
                // ASP.NET application domain.
                if (exception.Message.ToLower().Contains("cannot assign requested address"))
                {
                    IxriLin.Comet.CometWorker.AddLog("Unable to start listener: " + exception.Message);
                    IxriLin.Comet.CometWorker.AddLog("The specified port is invalid or in use.");
                    IxriLin.Comet.CometSettings.debugEnabled = true;
                    return;
                }
                ResponseWriter.IsStopping = true;
                Thread.Sleep(0x3e8);
                HttpRuntime.UnloadAppDomain();
                return;
            }
            if (this.listener != null)
            {
                // Stops the listener when the application domain unloads.
                AppDomain.CurrentDomain.DomainUnload += new EventHandler(this.OnDomainUnload);
            }
            while (this.listener != null)
            {
                try
                {
                    this.listener.BeginAcceptTcpClient(new AsyncCallback(this.OnAcceptCompleted), null);
                }
                catch (Exception)
                {
                    // No completion runs for an accept that did not start, so its slot comes back
                    // here; this also covers a listener stopped since the loop's check.
                    try
                    {
                        this.acceptSlots.Release();
                    }
                    catch
                    {
                    }
                }
                // Blocks until a completion releases a permit once all of them are taken. After a
                // failed start, the release above and this wait cancel out; a release on a full
                // semaphore throws and is ignored.
                this.acceptSlots.WaitOne();
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void OnDomainUnload(object sender, EventArgs e)
        {
            try
            {
                this.listener.Stop();
            }
            catch
            {
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void OnAcceptCompleted(IAsyncResult res)
        {
            TcpClient client = null;
            // After Stop the listener is null and the accept is not ended, but the permit is still
            // returned.
            if (this.listener != null)
            {
                try
                {
                    client = this.listener.EndAcceptTcpClient(res);
                }
                catch (Exception)
                {
                    client = null;
                }
            }
            try
            {
                // The permit goes back before AddContext, so slow handling of one client does not
                // hold back the next accept.
                this.acceptSlots.Release();
            }
            catch
            {
            }
            if (client != null)
            {
                this.AddContext(client);
            }
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Dispose()
        {
            // Stop is virtual, so a subclass override such as the one in CometServer2 also runs
            // here.
            this.Stop();
        }

        internal IPAddress Address
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.listenAddress;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.listenAddress = value;
            }
        }

        internal int Port
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.listenPort;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.listenPort = value;
            }
        }
    }
}
