<%@ Page Language="C#" Inherits="DotblogSendTBPings" %>
<html><head><title>Trackback pings</title></head><body>
<form runat="server">
<p>Post title: <asp:TextBox ID="txtTitle" runat="server" Columns="80" /></p>
<p>Post URL: <asp:TextBox ID="txtPost" runat="server" Columns="80" /></p>
<p>Excerpt:<br /><asp:TextBox ID="txtExc" runat="server" TextMode="MultiLine" Rows="4" Columns="80" /></p>
<p>Trackback URLs:<br /><asp:TextBox ID="txtTB1" runat="server" Columns="80" /><br />
<asp:TextBox ID="txtTB2" runat="server" Columns="80" /><br />
<asp:TextBox ID="txtTB3" runat="server" Columns="80" /><br />
<asp:TextBox ID="txtTB4" runat="server" Columns="80" /></p>
<p><asp:Button ID="btnPing" runat="server" Text="Ping" OnClick="BtnPing_Click" /></p>
<p><asp:Label ID="lblTB" runat="server" Visible="false" /></p>
<p><asp:Label ID="lblErr" runat="server" /></p>
</form>
</body></html>
