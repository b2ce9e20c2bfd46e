<%@ Page Language="C#" Inherits="DotblogDetailEntry" %>
<html><head><title><%= EntryTitle %></title></head><body>
<form runat="server">
<div class="sidebar"><h3>Blogroll</h3><%= new DotblogBlogroll.DotblogBRoll().GetBlogroll() %>
<h3>Recent posts</h3><%= new DotblogMostRecent.DotblogRPost().GetRPosts() %></div>
<h2><asp:Label ID="lblTitle" runat="server" /></h2>
<div class="entry"><%= EntryText %></div>
<% if (ExtendedEntry != "Null") { %><div class="extended"><%= ExtendedEntry %></div><% } %>
<p>Posted by <%= Server.HtmlEncode(Author) %> on <%= PostDate %></p>
<h3>Comments</h3>
<asp:Repeater ID="rptComments" runat="server"><ItemTemplate>
<div class="comment"><p><%# Eval("cmComment") %></p><p>by <a href="<%# Eval("cmURL") %>"><%# Eval("cmName") %></a></p></div>
</ItemTemplate></asp:Repeater>
<p><asp:Label ID="lblPreview" runat="server" Visible="false" Text="Preview:" /></p>
<p><asp:Label ID="lblText" runat="server" Visible="false" /></p>
<p>Name: <asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator runat="server" ControlToValidate="txtName" ErrorMessage="A name is required." EnableClientScript="false" /></p>
<p>E-mail: <asp:TextBox ID="txtEmail" runat="server" />
<asp:RequiredFieldValidator runat="server" ControlToValidate="txtEmail" ErrorMessage="An e-mail address is required." EnableClientScript="false" /></p>
<p>URL: <asp:TextBox ID="txtUrl" runat="server" /></p>
<p>Comment:<br /><asp:TextBox ID="txtComment" runat="server" TextMode="MultiLine" Rows="6" Columns="60" />
<asp:RequiredFieldValidator runat="server" ControlToValidate="txtComment" ErrorMessage="A comment is required." EnableClientScript="false" /></p>
<p><asp:CheckBox ID="chkRemember" runat="server" Text="Remember me" /></p>
<p><asp:Button ID="btnPreview" runat="server" Text="Preview" OnClick="btnPreview_Click" />
<asp:Button ID="btnSubmit" runat="server" Text="Post" OnClick="btnSubmit_Click" Visible="false" /></p>
</form>
</body></html>
