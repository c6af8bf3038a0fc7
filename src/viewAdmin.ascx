<%@ Control Inherits="Galnolio.PageCounter.viewAdmin" AutoEventWireup="false" %>
<p>Count <asp:TextBox ID="tbPageCount" runat="server" /></p>
<p>Style <asp:TextBox ID="tbPageCountStyle" runat="server" /></p>
<p>Format <asp:TextBox ID="tbPageCountFormat" runat="server" /></p>
<p>Header <asp:TextBox ID="tbHeader" runat="server" /></p>
<p>Footer <asp:TextBox ID="tbFooter" runat="server" /></p>
<p>Count editors
<asp:RadioButtonList ID="rblCountAdmin" runat="server">
  <asp:ListItem Value="Y" />
  <asp:ListItem Value="N" Selected="True" />
</asp:RadioButtonList></p>
<asp:Button ID="btnSave" runat="server" Text="Save" />
<asp:Button ID="btnCancel" runat="server" Text="Cancel" />
