<%@ Page Language="C#" Inherits="DotblogTrackbackDelete" %>
<html><head><title>Delete trackback</title></head><body>
<form runat="server">
<p>Delete this trackback?</p>
<p><asp:Label ID="lblID" runat="server" /></p>
<p><asp:Button ID="btnYes" runat="server" Text="Yes" OnClick="btnYes_Click" />
<asp:Button ID="btnNo" runat="server" Text="No" OnClick="btnNo_Click" /></p>
<p><asp:Label ID="lblErr" runat="server" /></p>
</form>
</body></html>
