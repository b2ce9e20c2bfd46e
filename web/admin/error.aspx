<%@ Page Language="C#" %>
<html><head><title>Error</title></head><body><p>An error occurred. <a href="default.aspx">Log in again</a>.</p></body></html>
