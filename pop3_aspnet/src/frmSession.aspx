<%@ Page AutoEventWireup="false" Inherits="pop3_aspnet.frmSession" %>
<html>
<head><title>POP3 session</title></head>
<body>
<form runat="server">
<p>Server <asp:TextBox id="txtServer" runat="server" />
Login <asp:TextBox id="txtLogin" runat="server" />
Password <asp:TextBox id="txtPassword" TextMode="Password" runat="server" />
<asp:Button id="cmdConnect" Text="Connect" runat="server" /></p>
<p>Size <asp:TextBox id="txtSize" runat="server" />
Messages <asp:TextBox id="txtNumber" runat="server" />
<asp:Button id="cmdRefresh" Text="Refresh" runat="server" />
<asp:Button id="cmdReset" Text="Reset" runat="server" /></p>
<asp:Table id="lvwMessages" GridLines="Both" runat="server">
<asp:TableRow><asp:TableHeaderCell ColumnSpan="4">Messages</asp:TableHeaderCell></asp:TableRow>
<asp:TableRow><asp:TableHeaderCell>ID</asp:TableHeaderCell><asp:TableHeaderCell>Size</asp:TableHeaderCell><asp:TableHeaderCell>UIDL</asp:TableHeaderCell><asp:TableHeaderCell /></asp:TableRow>
</asp:Table>
<p><asp:Label id="txtStatus" runat="server" /></p>
</form>
<script type="text/javascript">
// each message row (id msg<N>) gets links to open it, its headers only, or delete it
var rows = document.getElementsByTagName("tr");
for (var i = 0; i < rows.length; i++) {
    var id = rows[i].id;
    if (id.indexOf("msg") == 0)
        rows[i].insertCell(-1).innerHTML = '<a target="message" href="frmMessage.aspx?msg_id=' + id + '">open</a> ' +
            '<a target="message" href="frmMessage.aspx?msg_id=' + id + '&amp;headers_only=true">headers</a> ' +
            '<a target="message" href="frmDeleteMessage.aspx?msg_id=' + id + '">delete</a>';
}
</script>
</body>
</html>
