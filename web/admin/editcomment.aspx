<%@ Page Language="C#" Inherits="DotblogCommentEdit" %>
<html><head><title>Edit comment</title></head><body>
<form runat="server">
<p>Comment <asp:Label ID="lblID" runat="server" /> on entry <asp:Label ID="lblEntry" runat="server" /> by <asp:Label ID="lblAuthor" runat="server" /></p>
<p><asp:TextBox ID="txtEntry" runat="server" TextMode="MultiLine" Rows="8" Columns="80" /></p>
<p><asp:Label ID="lblPText" runat="server" Visible="false" /></p>
<p><asp:Button ID="btnPreview" runat="server" Text="Preview" OnClick="btnPreviewClick" />
<asp:Button ID="btnSubmit" runat="server" Text="Save" OnClick="btn_Click" Visible="false" /></p>
<p><asp:Label ID="lblErr" runat="server" /></p>
</form>
</body></html>
