<%@ Application Inherits="pop3_aspnet.Global" %>
