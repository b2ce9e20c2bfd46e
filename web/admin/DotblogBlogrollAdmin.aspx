<%@ Page Language="C#" Inherits="DotblogBlogrollAdmin" %>
<html><head><title>Blogroll</title></head><body>
<form runat="server">
<asp:Repeater ID="rptBlogs" runat="server"><ItemTemplate>
<p><a href="<%# Eval("brURL") %>"><%# Eval("brBlogName") %></a></p>
</ItemTemplate></asp:Repeater>
<p>Name: <asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator runat="server" ControlToValidate="txtName" ErrorMessage="A name is required." EnableClientScript="false" /></p>
<p>URL: <asp:TextBox ID="txtURL" runat="server" />
<asp:RequiredFieldValidator runat="server" ControlToValidate="txtURL" ErrorMessage="A URL is required." EnableClientScript="false" /></p>
<p><asp:Button ID="btnAdd" runat="server" Text="Add" OnClick="btnAdd_Click" /></p>
<p><asp:Label ID="lblErr" runat="server" /></p>
</form>
</body></html>
