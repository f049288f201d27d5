<%@ WebService Language="C#" Class="AlerterStub.Alerter" %>
