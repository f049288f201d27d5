<%@ WebHandler Language="C#" Class="AlerterStub.Push" %>
