<%@ Page Language="C#" Inherits="DotblogAddEntry" %>
<html><head><title>New entry</title></head><body>
<form runat="server">
<p>Author: <asp:Label ID="lblAuthor" runat="server" /></p>
<p>Title: <asp:TextBox ID="txtTitle" runat="server" Columns="80" /></p>
<p>Category: <asp:DropDownList ID="drdCategory" runat="server" />
<asp:CheckBox ID="chkTop" runat="server" Text="Keep on top" />
<asp:CheckBox ID="chkDraft" runat="server" Text="Draft" /></p>
<p>Entry:<br /><asp:TextBox ID="txtEntry" runat="server" TextMode="MultiLine" Rows="12" Columns="80" /></p>
<p>Extended entry:<br /><asp:TextBox ID="txtExt" runat="server" TextMode="MultiLine" Rows="6" Columns="80" /></p>
<p><asp:Label ID="lblPreview" runat="server" Visible="false" Text="Preview:" /></p>
<p><asp:Label ID="lblPText" runat="server" Visible="false" /></p>
<p><asp:Button ID="btnPreview" runat="server" Text="Preview" OnClick="btnPreviewClick" />
<asp:Button ID="btnSubmit" runat="server" Text="Save" OnClick="btn_Click" Visible="false" /></p>
<p><asp:Label ID="lblErr" runat="server" /></p>
<p>Trackback URL: <asp:TextBox ID="txtTB" runat="server" Columns="80" /></p>
<p><asp:Label ID="lblPings" runat="server" Visible="false" Text="The entry has been saved." />
<asp:Button ID="btnClear" runat="server" Text="Another entry" OnClick="btnClear_Click" Visible="false" /></p>
<p><asp:Label ID="lblPing" runat="server" /> <asp:Label ID="lblTB" runat="server" Visible="false" /></p>
</form>
</body></html>
