// STAND-IN for the vendor's comet server: hands each client an AlerterServer object through IxriLin.
using System;
using System.Collections.Generic;
using System.Web;
using IxriLin.Comet;

namespace AlerterStub
{
    public class Global : HttpApplication
    {
        protected void Application_Start(object sender, EventArgs e)
        {
            CometWorker.OnClientConnected += ClientConnected;
            CometWorker.FileUploadRequested += SaveUpload;
        }

        // Uploads are kept in App_Data/uploads as "clientId-fileName".
        private static void SaveUpload(ref HttpFile file)
        {
            string folder = file.ServerMapPath + "/App_Data/uploads/";
            System.IO.Directory.CreateDirectory(folder);
            file.SaveAs(folder + file.ClientId + "-" + file.FileName);
        }

        private static void ClientConnected(ConnectionDetails details, ref Dictionary<string, object> classList)
        {
            classList.Add("AlerterServer", new AlerterServer(details.clientId));
        }
    }

    /// <summary>
    /// The server object DradaRio calls over the comet connection; it keeps each operator's alert
    /// options and the client to push that operator's alerts to.
    /// </summary>
    public class AlerterServer
    {
        public class Options
        {
            public string ClientId;
            public int NewVisitorAlert;
            public int NewTicketAlert;
        }

        public const string Group = "operators";
        public static readonly Dictionary<int, Options> Operators = new Dictionary<int, Options>();
        private readonly string clientId;

        public AlerterServer(string clientId)
        {
            this.clientId = clientId;
        }

        public void RegAlert(int operatorId, int newVisitorAlert, int newTicketAlert, string userName, string password)
        {
            UpdateUserOptions(operatorId, newVisitorAlert, newTicketAlert, userName, password);
        }

        public void UpdateUserOptions(int operatorId, int newVisitorAlert, int newTicketAlert, string userName, string password)
        {
            if (Alerter.FindOperator(userName, password) == null)
                return;
            lock (Operators)
                Operators[operatorId] = new Options { ClientId = clientId, NewVisitorAlert = newVisitorAlert, NewTicketAlert = newTicketAlert };
            CometWorker.Groups.PinClientID(clientId, Group);
        }
    }
}
