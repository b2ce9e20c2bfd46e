<%@ Page Language="C#" Inherits="DotblogCategoryEdit" %>
<html><head><title>Edit category</title></head><body>
<form runat="server">
<p>Category <asp:Label ID="lblID" runat="server" />: <asp:Label ID="lblOld" runat="server" /></p>
<p>New name: <asp:TextBox ID="txtName" runat="server" />
<asp:RequiredFieldValidator runat="server" ControlToValidate="txtName" ErrorMessage="A name is required." EnableClientScript="false" /></p>
<p><asp:Button ID="btnAdd" runat="server" Text="Save" OnClick="btnAdd_Click" /></p>
<p><asp:Label ID="lblErr" runat="server" /></p>
</form>
</body></html>
