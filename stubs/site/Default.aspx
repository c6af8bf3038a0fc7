<%@ Page Inherits="DotNetNuke.Framework.DefaultPage" %>
<%-- Stand-in for DotNetNuke's page: one page that holds this module. --%>
<!DOCTYPE html>
<html>
<head><title>Page Counter</title><style>a { margin-right: 1em }</style></head>
<body><form runat="server"></form></body>
</html>
