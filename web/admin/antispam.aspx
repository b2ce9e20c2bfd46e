<%@ Page Language="C#" Inherits="DotblogSpamKiller" %>
<html><head><title>Spam</title></head><body>
<form runat="server">
<p>Term: <asp:TextBox ID="txtTerm" runat="server" />
<asp:Button ID="btnSearch" runat="server" Text="Find" OnClick="ButtonClick" />
<asp:Button ID="btnAll" runat="server" Text="Delete all" OnClick="DeleteAll_Click" Visible="false" /></p>
<p><asp:Label ID="lblConfirm" runat="server" Visible="false" />
<asp:Button ID="btnYes" runat="server" Text="Yes" OnClick="btnYes_Click" Visible="false" />
<asp:Button ID="btnNo" runat="server" Text="No" OnClick="BtnNo_Click" Visible="false" /></p>
<asp:Repeater ID="rptEntries" runat="server"><ItemTemplate>
<p><%# Eval("cmName") %>: <%# Eval("cmComment") %> <a href="checkSpam.aspx?Comment=<%# Eval("datCommentsID") %>&amp;Term=<%# Server.UrlEncode(strTerm) %>">Delete</a></p>
</ItemTemplate></asp:Repeater>
<p><asp:Label ID="lblErr" runat="server" /></p>
</form>
</body></html>
