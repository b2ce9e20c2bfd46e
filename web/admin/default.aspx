<%@ Page Language="C#" Inherits="DotblogLogin" %>
<html><head><title>Log in</title></head><body>
<form runat="server">
<p>User name: <asp:TextBox ID="txtUser" runat="server" /></p>
<p>Password: <asp:TextBox ID="txtPass" runat="server" TextMode="Password" /></p>
<p><asp:Button ID="btnLogin" runat="server" Text="Log in" OnClick="btnLogin_Click" /></p>
<p><asp:Label ID="lblErr" runat="server" /></p>
</form>
</body></html>
