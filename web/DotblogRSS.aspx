<%@ Page Language="C#" Inherits="DotblogRSS" %>
