using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.Hosting;
using IxriLin.Comet;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace IxriLin.Tests
{
    /// <summary>
    /// The server as a host runs it: requests through IxriLinHandler, sends through CometWorker.
    /// </summary>
    public class HandlerTests
    {
        private static readonly List<string> Disconnected = new List<string>();

        static HandlerTests()
        {
            // Settings load from this assembly's App.config before a request starts System.Web's own configuration.
            RuntimeHelpers.RunClassConstructor(typeof(CometSettings).TypeHandle);
            CometWorker.OnClientConnected += delegate (ConnectionDetails details, ref Dictionary<string, object> classList)
            {
                classList.Add("Target", new Target());
            };
            CometWorker.OnClientDisconnected += id => { lock (Disconnected) Disconnected.Add(id); };
        }

        private static string H(int index)
        {
            return Uri.EscapeDataString(bh.StringTable.agj(index));
        }

        /// <summary>
        /// Runs one request through IxriLinHandler and returns what it wrote once it completed.
        /// </summary>
        private static string Request(string query, int seconds = 10)
        {
            StringWriter output = new StringWriter();
            HttpContext context = new HttpContext(new SimpleWorkerRequest("/", Path.GetTempPath(), "comet.axd", query, output));
            IAsyncResult result = new IxriLinHandler().BeginProcessRequest(context, null, null);
            DateTime end = DateTime.Now.AddSeconds(seconds);
            while (!result.IsCompleted && DateTime.Now < end)
                Thread.Sleep(20);
            Assert.True(result.IsCompleted);
            return output.ToString();
        }

        private static string Connect()
        {
            List<string> before = new List<string>(CometWorker.GetClientIds());
            Request(H(4162) + "=" + H(4218) + "&ixr=1&" + H(4182) + "=" + H(4190));
            List<string> after = new List<string>(CometWorker.GetClientIds());
            after.RemoveAll(before.Contains);
            Assert.Single(after);
            return after[0];
        }

        private static string Listen(string clientId, Action whileWaiting = null, string extra = "")
        {
            string answer = null;
            Thread listener = new Thread(() => answer = Request(H(4170) + "=" + Uri.EscapeDataString(clientId) + "&ixr=1&" + H(4182) + "=" + H(4190) + extra, 40));
            listener.Start();
            Thread.Sleep(500);
            if (whileWaiting != null)
                whileWaiting();
            listener.Join();
            return answer;
        }

        [Fact]
        public void ConnectedClientGetsItsObjectsAndReceivesWhatIsSentToIt()
        {
            string clientId = Connect();
            Target target;
            CometWorker.GetClientObject(clientId, "Target", out target);
            Assert.NotNull(target);

            Listen(clientId);
            string pushed = EXTML.Method("NotificationUpdate", "Pushed", 1, true);
            string answer = Listen(clientId, () => CometWorker.SendToClient(clientId, pushed));
            Assert.Contains(pushed, answer);

            SynchronizationContext.SetSynchronizationContext(null);
            new DesktopClient(target, "http://127.0.0.1:1/", "").Deliver(answer);
            Assert.Equal("Pushed|1|True", target.Calls[target.Calls.Count - 1]);
        }

        [Fact]
        public void ClientCallReachesItsServerObject()
        {
            string clientId = Connect();
            Target target;
            CometWorker.GetClientObject(clientId, "Target", out target);
            string error = Dispatch.CallDispatcher.ExecuteCalls("<executable_xml room_name=\"" + clientId + "\" id=\"1\" signature=\"Target\">NotificationUpdate(\"a{COMET_COMMA} b\",4,false)</executable_xml>");
            Assert.Equal("", error);
            Assert.Equal("a, b|4|False", target.Calls[0]);
            Assert.Equal("", Dispatch.CallDispatcher.ExecuteCalls("<executable_xml room_name=\"" + clientId + "\" id=\"1\" signature=\"Target\">NotificationUpdate(\"c, d\",5,true)</executable_xml>"));
            Assert.Equal("c, d|5|True", target.Calls[1]);
            Assert.Contains("Missing", Dispatch.CallDispatcher.ExecuteCalls("<executable_xml room_name=\"" + clientId + "\" id=\"1\" signature=\"Target\">Missing()</executable_xml>"));
        }

        [Fact]
        public void GroupsJointsAndRemovalFollowTheClients()
        {
            string first = Connect();
            string second = Connect();
            CometWorker.Groups.PinClientID(first, "operators");
            CometWorker.Groups.PinClientID(second, "operators");
            Assert.Equal(2, CometWorker.Groups.GetClientIDs("operators").Count);
            Assert.Contains("operators", CometWorker.Groups.GetClientGroups(first));

            CometWorker.Groups.Send("operators", "to-group");
            CometWorker.SendToClients(new[] { second }, "to-some");
            Assert.Equal(0, CometWorker.SendToJoint("no-such-joint", "lost"));
            Listen(second);
            string answer = Listen(second);
            Assert.Contains("to-group", answer);
            Assert.Contains("to-some", answer);

            Assert.True(CometWorker.RemoveClient(first));
            Assert.DoesNotContain(first, CometWorker.GetClientIds());
            Assert.Equal(new List<string> { second }, CometWorker.Groups.GetClientIDs("operators"));
            Assert.Contains(first, Disconnected);

            CometWorker.Groups.UnpinClient(second, "operators");
            Assert.False(CometWorker.Groups.GroupHasMembers("operators"));
        }

        public static void InvokePrivateUIObjects(ConnectionDetails details, ref Dictionary<string, object> classList)
        {
        }

        [Fact]
        public void PrivateUIHandlerIsRemovedFromItsOwnList()
        {
            CometWorker.OnClientConnected += InvokePrivateUIObjects;
            CometWorker.OnClientConnected -= InvokePrivateUIObjects;
            ClientSessions.ClientConnections.LegacyHandlerMode = false;
            Assert.Null(CometWorker.secondaryConnectedHandlers);
        }

        [Fact]
        public void SessionsKnowTheirClients()
        {
            string clientId = Connect();
            Listen(clientId, null, "&ixk=session-1");
            Assert.Equal("session-1", CometWorker.GetSessionId(clientId));
            Assert.Equal(new List<string> { clientId }, CometWorker.GetClientIdsBySessionId("session-1"));
            CometWorker.Groups.PinSessionMembers("session-1", "night-shift");
            Assert.Equal(new List<string> { "night-shift" }, CometWorker.Groups.GetSessionGroups("session-1"));
            CometWorker.ForceExitBySessionId("session-1", null);
            Assert.DoesNotContain(clientId, CometWorker.GetClientIds());
            Assert.Throws<Exception>(() => CometWorker.GetClientIdsBySessionId("session-1"));
        }

        [Fact]
        public void ClientLogKeepsWhatWasSentToAClientUntilCleared()
        {
            CometSettings.LogClientScripts = true;
            try
            {
                string clientId = Connect();
                Assert.NotEmpty(CometWorker.ClientLog.GetClientLogs(clientId));
                string exported = Path.GetTempFileName();
                CometWorker.ClientLog.Export(exported, false);
                Assert.Contains(clientId, File.ReadAllText(exported));
                CometWorker.ClientLog.ClearClientScriptLog(clientId);
                Assert.Empty(CometWorker.ClientLog.GetClientLogs(clientId));

                ClientLogging.ScriptLogger.AddLogEntry("abc125", "k", "[Handler line");
                Assert.Throws<Exception>(() => CometWorker.ClientLog.Export(exported, true));
                Assert.True(CometSettings.LogClientScripts);
                CometWorker.ClientLog.ClearClientScriptLog("abc125");
            }
            finally
            {
                CometSettings.LogClientScripts = false;
            }
        }

        [Fact]
        public void ResourceIsServedThroughTheHandler()
        {
            byte[] image = Encoding.ASCII.GetBytes("PNGDATA");
            ResourceManager.AddReplaceResource(ref image, "served", ResourceType.Image, "png", "");
            Assert.Equal("PNGDATA", Request(H(4150) + "=1&group=served&resource=Image"));
            Assert.Equal("Resource not found.", Request(H(4150) + "=1&group=unknown&resource=Image"));
        }

        [Fact]
        public void HubStartedFromTheSettingsAcceptsSockets()
        {
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            CometSettings.SocketPort = port;
            CometSettings.SocketServerIP = IPAddress.Loopback;
            Assert.NotNull(Hub.CometHub.Listener);
            using (TcpClient client = new TcpClient())
            {
                for (int i = 0; i < 50 && !client.Connected; i++)
                {
                    try { client.Connect(IPAddress.Loopback, port); }
                    catch (SocketException) { Thread.Sleep(100); }
                }
                Assert.True(client.Connected);
            }
        }
    }
}
