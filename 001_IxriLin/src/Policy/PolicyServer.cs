/*
 * Serves a cross-domain policy from port 843 through SocketServerBase, naming one allowed domain
 * and one port. The domain comes from the constructor argument unless it is empty, in which case a
 * string-table entry is used; the port always comes from the constructor. SendPolicyFile formats
 * string-table entry 22110 with both values and writes the UTF-8 bytes straight to the client
 * socket.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Sockets;
using bh;

namespace Policy {

    /// <summary>
    /// Serves the cross-domain policy file on port 843
    /// </summary>
    internal class PolicyServer : SocketServerBase, IDisposable {

        private const string PolicyTemplate = "<cross-domain-policy>\r\n\t<allow-access-from domain=\"{0}\" to-ports=\"{1}\" />\r\n</cross-domain-policy>\r\n\0";

        private readonly string m_sAllowedDomain = StringTable.Get(22082);
        private readonly int    m_iAllowedPort   = 8080;

        internal PolicyServer(IPAddress aAddress, string aDomain, int aiPort) : base(843, aAddress) {
            // Replaces the field initializer's value, so the fallback domain is entry 22104, not
            // 22082.
            m_sAllowedDomain = StringTable.Get(22104);
            if (aDomain != string.Empty)
                m_sAllowedDomain = aDomain;
            m_iAllowedPort = aiPort;
        }

        /// <summary>
        /// No per-client state is kept.
        /// </summary>
        internal override void AddContext(TcpClient aClient) {
        }

        /// <summary>
        /// Sends the policy file to the client
        /// </summary>
        internal void SendPolicyFile(TcpClient aClient) {
            // Socket errors while sending are swallowed, so the caller cannot tell whether the
            // policy arrived.
            try {
                aClient.Client.Send(Encoding.UTF8.GetBytes(string.Format(StringTable.Get(22110), m_sAllowedDomain, m_iAllowedPort.ToString())));
            }
            catch (SocketException) {
            }
        }
    }
}
