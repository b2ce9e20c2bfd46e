<%@ Page Language="C#" Inherits="DotblogAdminEditComments" %>
<html><head><title>Comments</title></head><body>
<form runat="server">
<asp:Repeater ID="rptEntries" runat="server"><ItemTemplate>
<p><%# Eval("cmName") %>: <%# Eval("cmComment") %> <a href="editcomment.aspx?Entry=<%# Eval("cmDatEntryID") %>&amp;Comment=<%# Eval("datCommentsID") %>">Edit</a></p>
</ItemTemplate></asp:Repeater>
<p><asp:Label ID="lblErr" runat="server" /></p>
</form>
</body></html>
