<%@ Page Language="C#" %>
<html><head><title>Permissions</title></head><body><p>You do not have permission to use that page. <a href="edit.aspx">Back to the entries</a>.</p></body></html>
