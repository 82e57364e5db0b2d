<%@ Application Inherits="WebHost.Global" %>
