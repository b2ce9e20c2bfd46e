Imports System.Text.RegularExpressions

Public Class DotblogrString

    Public Function EnterText(ByVal Text As String) As String
        ' Stored text goes into SQL string literals, so no apostrophe may remain.
        Return If(Replace(EnterPreview(Text), "'", "&#39;"), "")
    End Function

    Public Function GetText(ByVal Text As String) As String
        Text = Replace(Text, "<br />", vbCrLf)
        Return Replace(Text, "&#39;", "'")
    End Function

    Public Function EnterPreview(ByVal Text As String) As String
        Text = Replace(Text, vbCrLf, "<br />")
        Return If(Replace(Text, vbLf, "<br />"), "")
    End Function

    Public Function EnterComment(ByVal Text As String) As String
        ' Every tag goes but the line breaks that EnterText wrote.
        Return Regex.Replace(If(Text, ""), "<(?!br />)(.|\n)*?>", "")
    End Function

End Class
