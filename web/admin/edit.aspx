<%@ Page Language="C#" Inherits="DotblogEntryList" %>
<html><head><title>Entries</title></head><body>
<form runat="server">
<p><a href="DotblogAddEntry.aspx">New entry</a> | <a href="categoryadmin.aspx">Categories</a> | <a href="antispam.aspx">Spam</a> | <a href="trackbacks.aspx">Trackbacks</a> | <a href="authors.aspx">Authors</a> | <a href="DotblogBlogrollAdmin.aspx">Blogroll</a> | <a href="dotblogUpload.aspx">Upload</a> | <a href="DotblogSendTBPings.aspx">Trackback pings</a></p>
<asp:Repeater ID="rptEntries" runat="server"><ItemTemplate>
<p><%# Eval("enEntryTitle") %> <a href="editentry.aspx?Entry=<%# Eval("datEntryID") %>">Edit</a> <a href="deleteentry.aspx?Entry=<%# Eval("datEntryID") %>">Delete</a> <a href="editcomments.aspx?Entry=<%# Eval("datEntryID") %>">Comments</a></p>
</ItemTemplate></asp:Repeater>
</form>
</body></html>
