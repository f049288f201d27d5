using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Threading;
using IxriLin;
using IxriLin.Caching;
using IxriLin.Comet;
using Xunit;

namespace IxriLin.Tests
{
    public class Target
    {
        public readonly List<string> Calls = new List<string>();

        public void NotificationUpdate(string title, int type, bool flag)
        {
            Calls.Add(title + "|" + type + "|" + flag);
        }
    }

    public class RecordingContext : SynchronizationContext
    {
        public int Posts;

        public override void Post(SendOrPostCallback d, object state)
        {
            Posts++;
            d(state);
        }
    }

    public class Point
    {
        public int X { get; set; }
        public string Name;
    }

    public class Shift
    {
        public int[] Hours { get; set; }
        public int? Break { get; set; }
        public Guid Id;
        public List<string> Names;
    }

    public class LibraryTests
    {
        [Fact]
        public void JsonMethodWritesEachArgumentInItsForm()
        {
            Assert.Equal("show.aj(\"a\\\"b\",3,true,[1,2]);", JSON.Method("show", "a\"b", 3, true, new[] { 1, 2 }));
            Assert.Equal("{\"X\":4,\"Name\":\"p\"}", JSON.ClassTo(new Point { X = 4, Name = "p" }));
            Assert.Equal("[\"x\",null]", JSON.ArrayTo(new[] { "x", null }));
            Assert.Throws<Exception>(() => JSON.Method("m", DayOfWeek.Monday));

            Shift shift = new Shift { Hours = new[] { 8, 9 }, Break = 30, Id = Guid.Empty, Names = new List<string> { "a" } };
            Assert.Equal("{\"Hours\":[8,9],\"Break\":30,\"Id\":\"" + Guid.Empty + "\",\"Names\":[\"a\"]}", JSON.ClassTo(shift));
            Assert.Equal("m.aj({\"a\\\"b\":null,\"c\":[true]});", JSON.Method("m", new Dictionary<string, object> { { "a\"b", null }, { "c", new[] { true } } }));

            System.Globalization.CultureInfo culture = System.Globalization.CultureInfo.CurrentCulture;
            System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            CometSettings.base64EncryptedTransfers = true;
            try
            {
                Assert.Equal("m.aj(1.5,[2.5],\"a\\nb\");", JSON.Method("m", 1.5, new[] { 2.5 }, "a\nb"));
            }
            finally
            {
                System.Globalization.CultureInfo.CurrentCulture = culture;
                CometSettings.base64EncryptedTransfers = false;
            }
        }

        [Fact]
        public void ExtmlCallReachesTheTargetThroughDesktopClient()
        {
            Target target = new Target();
            RecordingContext context = new RecordingContext();
            SynchronizationContext.SetSynchronizationContext(context);
            DesktopClient client = new DesktopClient(target, "http://127.0.0.1:1/", "");
            string pushed = EXTML.Method("NotificationUpdate", "New visitor", 2, true);
            client.Deliver("noise;" + pushed + "more" + EXTML.Method("NotificationUpdate", "Second, with comma", 0, false));
            Assert.Equal(new[] { "New visitor|2|True", "Second, with comma|0|False" }, target.Calls);
            Assert.Equal(2, context.Posts);
        }

        [Fact]
        public void DesktopClientReportsAnUnknownMethodAndAnUnreachableServer()
        {
            List<string> errors = new List<string>();
            SynchronizationContext.SetSynchronizationContext(new RecordingContext());
            DesktopClient client = new DesktopClient(new Target(), "http://127.0.0.1:9/", "");
            client.OnErrorReceived += (c, message) => errors.Add(message);
            client.Deliver(EXTML.Method("Missing", "x"));
            Assert.False(client.Connect());
            Assert.False(client.IsConnected);
            Assert.Equal(2, errors.Count);
            Assert.Contains("Missing", errors[0]);
        }

        [Fact]
        public void PCacheExpiresRemovesAndRestores()
        {
            PCache cache = new PCache();
            List<string> removed = new List<string>();
            cache.OnItemRemoved = (key, value, reason) => removed.Add(key + ":" + reason);
            cache.Insert("plain", "p");
            cache.Insert("sliding", "s", TimeSpan.FromMilliseconds(300));
            cache.Insert("absolute", "a", DateTime.Now.AddMilliseconds(300));
            Assert.Equal("p", cache["plain"]);
            Thread.Sleep(150);
            Assert.Equal("s", cache.Get("sliding"));
            Thread.Sleep(200);
            Assert.Equal("s", cache.Get("sliding"));
            Assert.Null(cache.Get("absolute"));
            Assert.Equal("p", cache.Remove("plain"));
            Thread.Sleep(100);
            Assert.Contains("plain:" + CachedItemRemovedReason.Removed, removed);

            byte[] backup;
            cache.Insert("kept", new List<int> { 1, 2 });
            cache.Insert("note", new Note { Text = "nested" });
            cache.BackupCache(out backup, true);
            PCache restored = new PCache();
            restored.RestoreCache(backup, true);
            Assert.Equal(new List<int> { 1, 2 }, restored.Get("kept"));
            Assert.Equal("nested", ((Note)restored.Get("note")).Text);
        }

        [Serializable]
        public class Note
        {
            public string Text;
        }

        [Fact]
        public void CometSettingsReadAppSettingsAndKeepSetterRanges()
        {
            Assert.Equal("/comet/Handler.ashx", CometSettings.HandlerTarget);
            Assert.Equal(30000, CometSettings.ListenerTimeout);
            CometSettings.ListenerTimeout = 6000;
            Assert.Equal(30000, CometSettings.ListenerTimeout);
            CometSettings.ConnectionLostTimeout = 70000;
            Assert.Equal(10000, CometSettings.ConnectionLostTimeout);
            CometSettings.ReConnectToSameInstanceTimeout = -1;
            Assert.Equal(6000, CometSettings.ReConnectToSameInstanceTimeout);
        }

        [Fact]
        public void ResourceManagerAddsUpdatesAppendsDeletesAndNamesResources()
        {
            byte[] first = Encoding.ASCII.GetBytes("ab");
            byte[] more = Encoding.ASCII.GetBytes("cd");
            byte[] got;
            Assert.True(ResourceManager.AddResource(ref first, "logo", ResourceType.Image, "png", "client1"));
            Assert.False(ResourceManager.AddResource(ref first, "logo", ResourceType.Image, "png", "client1"));
            Assert.True(ResourceManager.AppendResource(ref more, "logo", ResourceType.Image, "client1"));
            ResourceManager.GetBytes("logo", ResourceType.Image, out got);
            Assert.Equal("abcd", Encoding.ASCII.GetString(got));
            byte[] replaced = Encoding.ASCII.GetBytes("z");
            ResourceManager.UpdateResource(ref replaced, "logo", ResourceType.Image);
            ResourceManager.GetBytes("logo", ResourceType.Image, out got);
            Assert.Equal("z", Encoding.ASCII.GetString(got));
            Assert.Equal(CometSettings.ResourceTarget + "/CometResources.axd?group=logo&resource=Image", ResourceManager.GetResourceURL("logo", ResourceType.Image));
            ResourceManager.DeleteResource("logo");
            Assert.False(ResourceManager.IsResourceExist("logo"));

            byte[] text = Encoding.ASCII.GetBytes("ab");
            byte[] zipped;
            string mime;
            ResourceManager.AddResource(ref text, "notes", ResourceType.Text, "txt", "");
            Assert.True(ResourceManager.TryGetCompressedResource("notes", out zipped, out mime, ResourceManager.Compress.Gzip));
            ResourceManager.AppendResource(ref more, "notes", ResourceType.Text, "");
            ResourceManager.ResourceOneShot("notes");
            Assert.True(ResourceManager.TryGetCompressedResource("notes", out zipped, out mime, ResourceManager.Compress.Gzip));
            using (StreamReader reader = new StreamReader(new GZipStream(new MemoryStream(zipped), CompressionMode.Decompress)))
                Assert.Equal("abcd", reader.ReadToEnd());
            Assert.False(ResourceManager.IsResourceExist("notes"));
        }

        [Fact]
        public void SocketFramesKeepTheirFinalBitMarkersAndCookies()
        {
            Framing.WebSocketFrame frame = new Framing.WebSocketFrame();
            byte[] fragment = { 0x01, 0x02, 0x41, 0x42 };
            frame.ReadHeader(ref fragment);
            Assert.False(frame.IsFinal);

            FramingVariants.DelimitedFrame continuation = new FramingVariants.DelimitedFrame();
            continuation.AppendData(new byte[] { 0x43, 0x44, 0xff }, true);
            Assert.Equal("CD", continuation.ToString());

            HandshakeRequest.WebSocketRequest request = new HandshakeRequest.WebSocketRequest();
            System.Web.HttpCookieCollection cookies = new System.Web.HttpCookieCollection();
            cookies.Add(new System.Web.HttpCookie("shift", "night"));
            request.SetCookies(cookies);
            Assert.Contains("Cookie: shift=night\r\n", request.ToString());
        }
    }
}
