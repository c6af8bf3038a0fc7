<%@ Control Inherits="Galnolio.PageCounter.viewPageCounter" AutoEventWireup="false" %>
<asp:Label ID="lblHeaderText" runat="server" /><br />
<asp:Label ID="lblPageCounter" runat="server" /><br />
<asp:Label ID="lblFooterText" runat="server" />
