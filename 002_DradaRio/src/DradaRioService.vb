' Web service client that changes every outgoing HTTP request to use HTTP/1.0, no keep-alive, a
' 15-second timeout and no Expect: 100-continue handshake.
Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Public Class DradaRioService
    Inherits DradaRio.welberio.alerter.Alerter

    Protected Overrides Function GetWebRequest(ByVal uri As System.Uri) As System.Net.WebRequest

        Dim request As System.Net.HttpWebRequest = _
            DirectCast(MyBase.GetWebRequest(uri), _
                System.Net.HttpWebRequest)
        request.KeepAlive = False
        request.ProtocolVersion = System.Net.HttpVersion.Version10
        request.Timeout = 15000

        request.ServicePoint.Expect100Continue = False

        ' These ServicePointManager settings apply to the whole process, so they affect every
        ' later connection, and idle connections are dropped after 15 seconds.
        System.Net.ServicePointManager.Expect100Continue = _
            False
        System.Net.ServicePointManager.MaxServicePointIdleTime = 15000

        Return request

    End Function


End Class
