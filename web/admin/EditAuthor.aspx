<%@ Page Language="C#" Inherits="BravibexAuthorEdit" %>
<html><head><title>Edit an author</title></head><body>
<form runat="server">
<p>Author <asp:Label ID="lblID" runat="server" /></p>
<p>User name: <asp:TextBox ID="txtUser" runat="server" />
<asp:RequiredFieldValidator ID="valUser" runat="server" ControlToValidate="txtUser" ErrorMessage="A user name is required." EnableClientScript="false" /></p>
<p>Password: <asp:TextBox ID="txtPass" runat="server" />
<asp:RequiredFieldValidator ID="valPass" runat="server" ControlToValidate="txtPass" ErrorMessage="A password is required." EnableClientScript="false" /></p>
<p>Confirm: <asp:TextBox ID="txtConf" runat="server" />
<asp:RequiredFieldValidator ID="valConf" runat="server" ControlToValidate="txtConf" ErrorMessage="Confirm the password." EnableClientScript="false" />
<asp:CompareValidator ID="valComp" runat="server" ControlToValidate="txtConf" ControlToCompare="txtPass" ErrorMessage="The passwords differ." EnableClientScript="false" /></p>
<p>Level: <asp:DropDownList ID="cboLevel" runat="server" />
<asp:CompareValidator ID="valLevel" runat="server" ControlToValidate="cboLevel" ValueToCompare="0" Operator="GreaterThan" Type="Integer" ErrorMessage="Select a level." EnableClientScript="false" /></p>
<p>E-mail: <asp:TextBox ID="txtEmail" runat="server" />
<asp:CheckBox ID="chkSend" runat="server" Text="Send me comments and trackbacks" />
<asp:Label ID="lblRequired" runat="server" Visible="false" Text="An e-mail address is needed to send mail." /></p>
<p><asp:Button ID="btnAdd" runat="server" Text="Save" OnClick="btnAdd_Click" /></p>
<p><asp:Label ID="lblErr" runat="server" /></p>
</form>
</body></html>
