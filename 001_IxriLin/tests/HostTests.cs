using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using IxriLin.Comet;
using Xunit;

namespace IxriLin.Tests
{
    /// <summary>
    /// The library inside its host, the stub back end that test.sh starts on 127.0.0.1:8089.
    /// </summary>
    public class HostTests
    {
        private const string Host = "http://127.0.0.1:8089/";

        private static string H(int index)
        {
            return Uri.EscapeDataString(bh.StringTable.agj(index));
        }

        private static string Post(string url, string contentType, byte[] body)
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = "POST";
            request.ContentType = contentType;
            request.Timeout = 30000;
            using (Stream stream = request.GetRequestStream())
                stream.Write(body, 0, body.Length);
            using (WebResponse response = request.GetResponse())
            using (StreamReader reader = new StreamReader(response.GetResponseStream()))
                return reader.ReadToEnd();
        }

        private static List<string> ClientIds()
        {
            using (WebClient web = new WebClient())
                return new List<string>(web.DownloadString(Host + "Push.ashx?clients=1").Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries));
        }

        [Fact]
        public void UploadedFileReachesTheHostsUploadHandler()
        {
            List<string> before = ClientIds();
            // The connect parameters come as a plain body, which the library decodes itself.
            Post(Host + "comet.axd?jsonBody=1", "text/plain", Encoding.UTF8.GetBytes(H(4162) + "=" + H(4218) + "&ixr=1&" + H(4182) + "=" + H(4190)));
            List<string> after = ClientIds();
            after.RemoveAll(before.Contains);
            string clientId = Assert.Single(after);

            string body = "--xyzzy\r\nContent-Disposition: form-data; name=\"file\"; filename=\"notes.txt\"\r\nContent-Type: text/plain\r\n\r\nhello\r\n--xyzzy--\r\n";
            Post(Host + "comet.axd?" + H(4170) + "=" + Uri.EscapeDataString(clientId) + "&ixr=1&" + H(4176) + "=1&" + H(4364) + "=1", "multipart/form-data; boundary=xyzzy", Encoding.ASCII.GetBytes(body));
            string saved = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/AlerterServer/App_Data/uploads", clientId + "-notes.txt");
            Assert.Equal("hello", File.ReadAllText(saved));
        }
    }
}
