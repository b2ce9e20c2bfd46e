<%@ Page Language="C#" Inherits="BravibexSpamDelete" %>
<html><head><title>Delete comment</title></head><body>
<form runat="server">
<p>Delete this comment? It was found with <asp:Label ID="lblTerm" runat="server" />.</p>
<p><asp:Label ID="lblID" runat="server" /></p>
<p><asp:Button ID="btnYes" runat="server" Text="Yes" OnClick="btnYes_Click" />
<asp:Button ID="btnNo" runat="server" Text="No" OnClick="btnNo_Click" /></p>
<p><asp:Label ID="lblErr" runat="server" /></p>
</form>
</body></html>
