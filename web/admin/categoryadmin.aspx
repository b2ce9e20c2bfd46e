<%@ Page Language="C#" Inherits="DotblogCategoryAdmin" %>
<html><head><title>Categories</title></head><body>
<form runat="server">
<asp:Repeater ID="rptCategories" runat="server"><ItemTemplate>
<p><%# Eval("ctItem") %> <a href="EditCategory.aspx?cat=<%# Eval("datCategoryID") %>">Edit</a> <a href="DeleteCategory.aspx?cat=<%# Eval("datCategoryID") %>">Delete</a></p>
</ItemTemplate></asp:Repeater>
</form>
</body></html>
