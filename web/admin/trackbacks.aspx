<%@ Page Language="C#" Inherits="DotblogTrackbackList" %>
<html><head><title>Trackbacks</title></head><body>
<form runat="server">
<asp:Repeater ID="rptEntries" runat="server"><ItemTemplate>
<p><%# Eval("datEntryID") %> <a href="../details.aspx?Entry=<%# Eval("datEntryID") %>"><%# Eval("enEntryTitle") %></a></p>
</ItemTemplate></asp:Repeater>
<p><asp:Button ID="btnPrevious" runat="server" Text="Previous" OnClick="btnPrevious_Click" />
Page <asp:Label ID="lblPage" runat="server" />
<asp:Button ID="btnNext" runat="server" Text="Next" OnClick="btnNext_Click" /></p>
<p><asp:Label ID="lblErr" runat="server" /></p>
</form>
</body></html>
