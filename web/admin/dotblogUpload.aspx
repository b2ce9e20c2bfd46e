<%@ Page Language="C#" Inherits="DotblogFileUpload" %>
<html><head><title>Upload</title></head><body>
<form runat="server" enctype="multipart/form-data">
<p>Folder: <asp:TextBox ID="txtFolder" runat="server" /></p>
<p>File: <input type="file" id="MyFile" runat="server" /></p>
<p><asp:Button ID="btnUpload" runat="server" Text="Upload" OnClick="Upload_Click" /></p>
<p><asp:Label ID="lblErr" runat="server" /></p>
</form>
</body></html>
