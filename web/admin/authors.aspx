<%@ Page Language="C#" Inherits="DotblogAuthorList" %>
<html><head><title>Authors</title></head><body>
<form runat="server">
<p>Logged in as <asp:Label ID="lblUser" runat="server" /> (<asp:Label ID="lblPass" runat="server" />)</p>
<asp:Repeater ID="rptUsers" runat="server"><ItemTemplate>
<p><a href="EditAuthor.aspx?AuthID=<%# Eval("datAuthorID") %>"><%# Eval("auAuthor") %></a> <%# Eval("auRole") %></p>
</ItemTemplate></asp:Repeater>
<p><asp:Button ID="btnAdd" runat="server" Text="Add an author" OnClick="btnAdd_Click" /></p>
<p><asp:Label ID="lblErr" runat="server" /></p>
</form>
</body></html>
