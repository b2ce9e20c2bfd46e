<%@ Page Language="C#" Inherits="DotblogdbCreator" %>
<html><head><title>Create the database</title></head><body>
<form runat="server">
<p>Connection string: <asp:TextBox ID="txtString" runat="server" Columns="80" />
<asp:Button ID="btnDB" runat="server" Text="Create" OnClick="btnDB_Click" /></p>
<p><asp:Label ID="lblResult" runat="server" Visible="false" /></p>
</form>
</body></html>
