<%@ Application Inherits="AlerterStub.Global" %>
