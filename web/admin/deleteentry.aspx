<%@ Page Language="C#" Inherits="DotblogEntryDelete" %>
<html><head><title>Delete entry</title></head><body>
<form runat="server">
<p>Delete this entry?</p>
<p><asp:Label ID="lblID" runat="server" /></p>
<p><asp:Button ID="btnYes" runat="server" Text="Yes" OnClick="btnYes_Click" />
<asp:Button ID="btnNo" runat="server" Text="No" OnClick="btnNo_Click" /></p>
<p><asp:Label ID="lblErr" runat="server" /></p>
</form>
</body></html>
