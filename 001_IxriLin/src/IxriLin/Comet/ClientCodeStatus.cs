/*
 * Serializable records of a client's comet state: ClientCodeStatus holds session and client ids
 * plus one ClientStatus per unique id, and ClientStatus keeps the time of that id's last
 * operation.
 */
using System;
using System.Collections.Generic;

namespace IxriLin.Comet {

    /// <summary>
    /// Comet status of a client and of its connections
    /// </summary>
    [Serializable]
    internal class ClientCodeStatus {
        public string SessionId     = string.Empty;
        public bool   NewConnection = true;
        public string ClientId      = string.Empty;
        public Dictionary<string, ClientStatus> uniqueIds = new Dictionary<string, ClientStatus>();

        public ClientCodeStatus() {
        }

        public ClientCodeStatus(string clientId) {
            ClientId = clientId;
        }
    }

    [Serializable]
    internal class ClientStatus {
        internal DateTime lastOperation;

        public ClientStatus() {
            if (!CometSettings.sleepMode) {
                // Outside sleep mode the time starts half a ListenerTimeout in the past, e.g.
                // 30000 gives 15 s ago; in sleep mode it starts at now.
                lastOperation = DateTime.Now.AddMilliseconds((double)(-1 * (CometSettings.ListenerTimeout / 2)));
                return;
            }
            lastOperation = DateTime.Now;
        }
    }
}
