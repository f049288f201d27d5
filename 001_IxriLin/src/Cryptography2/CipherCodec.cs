namespace Cryptography2
{
    internal static class CipherCodec
    {
        /// <summary>
        /// The trial flag: true while no valid domain code is set for the expected domain.
        /// </summary>
        internal static bool IsFallback
        {
            get
            {
                return string.IsNullOrEmpty(ClientSessions.ClientConnections.LicenseKey)
                    || !ClientSessions.ClientConnections.IsLicenseValid(ClientSessions.ClientConnections.ExpectedDomain);
            }
        }
    }
}
