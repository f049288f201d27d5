using System;
using System.IO;
using System.Net;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace IxriLin.Comet
{
    /// <summary>
    /// Connects a desktop program to an IxriLin comet server: the server's pushed calls (EXTML)
    /// are made on the target object, on the thread that created the client.
    /// </summary>
    public class DesktopClient : IDisposable
    {
        // an EXTML call: the type list in brackets, then the serialized XMLTransfer
        private static readonly Regex TransferPattern = new Regex(@"\[[^\[\]<]*\]\s*<XMLTransfer\b.*?</XMLTransfer>", RegexOptions.Singleline);

        private readonly object target;
        private readonly string url;
        private readonly string jointId;
        private readonly WebProxy proxy;
        private readonly SynchronizationContext context;
        private readonly string kind = "1";
        private string clientId;
        private volatile bool connected;
        private Thread listener;

        public event OnConnection OnClientConnected;
        public event OnConnection OnClientDisconnected;
        public event OnError OnErrorReceived;

        public DesktopClient(object target, string url, string jointId)
            : this(null, target, url, jointId)
        {
        }

        public DesktopClient(WebProxy proxy, object target, string url, string jointId)
        {
            this.proxy = proxy;
            this.target = target;
            this.url = url;
            this.jointId = jointId;
            this.context = SynchronizationContext.Current;
        }

        public bool IsConnected
        {
            get { return connected; }
        }

        /// <summary>
        /// Sends the desktop connect request, keeps the client id of the answer and starts
        /// listening; false (with OnErrorReceived) when the server gave no client id.
        /// </summary>
        public bool Connect()
        {
            if (connected)
                return true;
            string answer;
            try
            {
                answer = Request(Param(4162) + "=" + Uri.EscapeDataString(bh.StringTable.agj(4218)) + "&" + Param(4236) + "=" + Uri.EscapeDataString(jointId ?? string.Empty), CometSettings.ListenerTimeout);
            }
            catch (Exception e)
            {
                RaiseError(e.Message);
                return false;
            }
            clientId = ReadClientId(answer);
            if (string.IsNullOrEmpty(clientId))
            {
                RaiseError("The server's answer holds no client id: the client script template is missing.");
                return false;
            }
            connected = true;
            listener = new Thread(Listen);
            listener.IsBackground = true;
            listener.Start();
            Raise(OnClientConnected);
            return true;
        }

        /// <summary>
        /// Calls "Object.Method" with the arguments on the server, in the form CallDispatcher reads.
        /// </summary>
        public void SendAsync(string method, params object[] args)
        {
            if (!connected)
                return;
            int dot = method.LastIndexOf('.');
            StringBuilder call = new StringBuilder();
            call.Append("<executable_xml room_name=\"").Append(clientId).Append("\" id=\"").Append(kind)
                .Append("\" signature=\"").Append(method.Substring(0, dot)).Append("\">").Append(method.Substring(dot + 1)).Append('(');
            for (int i = 0; i < args.Length; i++)
            {
                if (i > 0)
                    call.Append(',');
                call.Append(FormatArgument(args[i]));
            }
            call.Append(")</executable_xml>");
            string script = EncodeReserved(call.ToString());
            ThreadPool.QueueUserWorkItem(delegate
            {
                try
                {
                    Request(Param(4170) + "=" + Uri.EscapeDataString(clientId) + "&" + Param(4162) + "=" + Uri.EscapeDataString(script), CometSettings.ListenerTimeout);
                }
                catch (Exception e)
                {
                    RaiseError(e.Message);
                }
            });
        }

        public void Close()
        {
            if (!connected)
                return;
            connected = false;
            Raise(OnClientDisconnected);
        }

        public void Dispose()
        {
            Close();
        }

        internal static string FormatArgument(object value)
        {
            if (value == null)
                return "\"\"";
            if (value is string || value is char)
                return "\"" + value.ToString().Replace(",", "{COMET_COMMA}") + "\"";
            if (value is bool)
                return value.ToString().ToLower();
            if (value is IFormattable)
                return ((IFormattable)value).ToString(null, System.Globalization.CultureInfo.InvariantCulture);
            return value.ToString();
        }

        /// <summary>
        /// Replaces each reserved character by the numbered escape the server's
        /// CometScriptBuilder.TransformScriptString decodes.
        /// </summary>
        internal string EncodeReserved(string text)
        {
            string reserved = bh.StringTable.agj(12018);
            StringBuilder encoded = new StringBuilder();
            foreach (char c in text)
            {
                int index = reserved.IndexOf(c);
                if (index < 0)
                    encoded.Append(c);
                else
                    encoded.Append(bh.StringTable.agj(12002)).Append(kind).Append(index).Append(bh.StringTable.agj(12012));
            }
            return encoded.ToString();
        }

        /// <summary>
        /// The client id stands in the answer where the client script template holds its marker.
        /// </summary>
        internal static string ReadClientId(string answer)
        {
            string template = Codec.CometScriptBuilder.GetNumberedTemplate();
            string marker = bh.StringTable.agj(10004);
            int at = template.IndexOf(marker);
            if (at <= 0 || answer == null)
                return null;
            string before = template.Substring(Math.Max(0, at - 8), Math.Min(8, at));
            int start = answer.IndexOf(before);
            if (start < 0)
                return null;
            start += before.Length;
            int end = at + marker.Length < template.Length ? answer.IndexOf(template[at + marker.Length], start) : answer.Length;
            return end > start ? answer.Substring(start, end - start) : null;
        }

        private void Listen()
        {
            while (connected)
            {
                try
                {
                    string answer = Request(Param(4170) + "=" + Uri.EscapeDataString(clientId), CometSettings.ListenerTimeout + CometSettings.ConnectionLostTimeout);
                    if (connected)
                        Deliver(answer);
                }
                catch (Exception e)
                {
                    if (!connected)
                        return;
                    RaiseError(e.Message);
                    Thread.Sleep(CometSettings.ConnectionLostTimeout / 2);
                }
            }
        }

        /// <summary>
        /// Decodes each EXTML call in a listen answer and makes it on the target, on the thread
        /// that created this client.
        /// </summary>
        internal void Deliver(string answer)
        {
            foreach (Match match in TransferPattern.Matches(answer))
            {
                string text = match.Value;
                XMLTransfer transfer = Parsing.XmlTransferCodec.DeserializeTransfer(ref text);
                if (transfer == null)
                    continue;
                MethodInfo method = target.GetType().GetMethod(transfer.method_name, BindingFlags.Public | BindingFlags.Instance);
                if (method == null)
                {
                    RaiseError("The target has no public method " + transfer.method_name + ".");
                    continue;
                }
                Post(delegate { method.Invoke(target, transfer.parameters); });
            }
        }

        private string Param(int index)
        {
            return Uri.EscapeDataString(bh.StringTable.agj(index));
        }

        private string Request(string query, int timeout)
        {
            string full = query + "&" + IxriLinConstants.PARAM_REQUEST + "=" + kind + "&" + Param(4182) + "=" + Uri.EscapeDataString(bh.StringTable.agj(4190));
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = "POST";
            request.ContentType = "application/x-www-form-urlencoded";
            request.Timeout = timeout;
            request.ReadWriteTimeout = timeout;
            if (proxy != null)
                request.Proxy = proxy;
            byte[] body = Encoding.UTF8.GetBytes(full);
            using (Stream stream = request.GetRequestStream())
                stream.Write(body, 0, body.Length);
            using (WebResponse response = request.GetResponse())
            using (StreamReader reader = new StreamReader(response.GetResponseStream(), CometSettings.SerializationEncoding))
                return reader.ReadToEnd();
        }

        private void Post(SendOrPostCallback call)
        {
            if (context != null)
                context.Post(call, null);
            else
                call(null);
        }

        private void Raise(OnConnection handler)
        {
            if (handler != null)
                Post(delegate { handler(this); });
        }

        private void RaiseError(string message)
        {
            OnError handler = OnErrorReceived;
            if (handler != null)
                Post(delegate { handler(this, message); });
        }
    }
}
