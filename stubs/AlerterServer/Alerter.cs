// STAND-IN for the vendor's SOAP service: only the operations DradaRio calls, answered from App_Data/alerter.xml.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Configuration;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Linq;

namespace AlerterStub
{
    [WebService(Namespace = "http://tempuri.org/lhn/Alerter")]
    [WebServiceBinding(Name = "AlerterSoap", Namespace = "http://tempuri.org/lhn/Alerter")]
    [SoapDocumentService(Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
    public class Alerter : WebService
    {
        // operator id -> online
        internal static readonly Dictionary<int, bool> Online = new Dictionary<int, bool>();

        internal static XElement Data()
        {
            return XElement.Load(HttpRuntime.AppDomainAppPath + "App_Data/alerter.xml");
        }

        internal static XElement FindOperator(string userName, string password)
        {
            return Data().Descendants("operator").FirstOrDefault(o => (string)o.Attribute("user") == userName && (string)o.Attribute("password") == password);
        }

        /// <summary>
        /// The operator id for a known name and password; -1 with the texts for one without a
        /// department, minus the id for a disabled one, 0 otherwise.
        /// </summary>
        [WebMethod]
        public long ZValidateLogin(string sUserName, string sPassword, ref string sURL, ref string sLabelText, ref string sLinkText)
        {
            XElement op = FindOperator(sUserName, sPassword);
            if (op == null)
                return 0;
            int id = (int)op.Attribute("id");
            sURL = WebConfigurationManager.AppSettings["OperatorsPanelURL"];
            if (!(bool)op.Attribute("enabled"))
            {
                sLinkText = "Account disabled";
                sLabelText = "The account of " + sUserName + " is disabled.";
                return -id;
            }
            if ((string)op.Attribute("department") == "")
            {
                sLinkText = "No department";
                sLabelText = sUserName + " is not assigned to a department.";
                return -1;
            }
            lock (Online)
                Online[id] = true;
            return id;
        }

        [WebMethod]
        public double GetClientID(string sLHNUserName)
        {
            XElement op = Data().Descendants("operator").FirstOrDefault(o => (string)o.Attribute("user") == sLHNUserName);
            return op == null ? 0 : (int)op.Parent.Attribute("id");
        }

        [WebMethod]
        public void GetAlerterProperties1(string clientVersion, ref string sVersion, ref string sPokeINURL)
        {
            sVersion = WebConfigurationManager.AppSettings["AlerterVersion"];
            sPokeINURL = WebConfigurationManager.AppSettings["CometURL"];
        }

        [WebMethod]
        public string MyOperatorsPanel()
        {
            return WebConfigurationManager.AppSettings["OperatorsPanelURL"];
        }

        [WebMethod]
        public void LogMeOff(int iOperatorID, string sUserName, string sPassword)
        {
            XElement op = FindOperator(sUserName, sPassword);
            if (op != null && (int)op.Attribute("id") == iOperatorID)
                lock (Online)
                    Online[iOperatorID] = false;
        }

        [WebMethod]
        public bool IsOperatorOnline(int iOperatorID, string sUsername, string sPassword)
        {
            bool online;
            lock (Online)
                return FindOperator(sUsername, sPassword) != null && Online.TryGetValue(iOperatorID, out online) && online;
        }

        [WebMethod]
        public void LogError(string App, string ErrN, string ErrDesc, string Notes)
        {
            lock (Online)
                File.AppendAllText(HttpRuntime.AppDomainAppPath + "App_Data/errors.log", DateTime.Now.ToString("s") + " | " + App + " | " + ErrDesc + " | " + Notes + " | " + ErrN + Environment.NewLine);
        }

        /// <summary>
        /// Today's and the last hour's event counts of the operator's account, and its company.
        /// </summary>
        [WebMethod]
        public bool TodaysStats(int iOperatorID, DateTime LocalTime, string sUsername, string sPassword, ref int iVisitors, ref int iPageViews, ref int iChatSessions, ref int iCallRequests, ref int iTickets, ref string sCompanyName, ref int iVisitorsHour, ref int iPageViewsHour, ref int iChatSessionsHour, ref int iCallRequestsHour, ref int iTicketsHour)
        {
            XElement op = FindOperator(sUsername, sPassword);
            if (op == null || (int)op.Attribute("id") != iOperatorID)
                return false;
            XElement account = op.Parent;
            sCompanyName = (string)account.Attribute("company");
            DateTime now = DateTime.Now;
            Func<string, bool, int> count = (type, hour) => account.Elements("event").Count(e =>
            {
                DateTime at = now.AddMinutes(-(int)e.Attribute("minutes"));
                return (string)e.Attribute("type") == type && (hour ? at > now.AddHours(-1) : at.Date == now.Date);
            });
            iVisitors = count("visitor", false); iVisitorsHour = count("visitor", true);
            iPageViews = count("pageview", false); iPageViewsHour = count("pageview", true);
            iChatSessions = count("chat", false); iChatSessionsHour = count("chat", true);
            iCallRequests = count("callback", false); iCallRequestsHour = count("callback", true);
            iTickets = count("ticket", false); iTicketsHour = count("ticket", true);
            return true;
        }
    }
}
