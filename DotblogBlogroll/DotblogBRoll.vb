' Builds an HTML blogroll string from the datBlogroll rows, sorted by blog name, with each blog as
' a link that opens in a new window and ends in a line break.
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Public Class DotblogBRoll

    Public Function GetBlogroll() As String

        Dim DB As New DotblogWebData.DotblogWData
        Dim strBlogroll As String = ""

        DB.SQLString = "SELECT brURL, brBlogName FROM datBlogroll ORDER BY brBlogName ASC"
        DB.OpenBasicReader()
        While DB.dtrWD.Read()
            strBlogroll &= "<a href=" & Chr(34) & DB.dtrWD("brURL") & Chr(34) & _
            " target=" & Chr(34) & "_blank" & Chr(34) & ">" & DB.dtrWD("brBlogName") & _
            "</a><br />"
        End While
        DB.CloseBasicReader()
        ' With no rows, the loop never runs and the result is an empty string.
        Return strBlogroll

    End Function

End Class
