' Builds an HTML list of links to the ten newest published entries by setting the query, opening
' the reader, reading its rows and closing it, in that order.
Imports DotblogWebData
Imports System.Web
Public Class DotblogRPost

    Public Function GetRPosts() As String

        Dim dwd As DotblogWData
        dwd = New DotblogWData

        Dim strHolder As String
        strHolder = ""

        ' The highest datEntryID counts as newest, and enDraft=0 leaves drafts out.
        dwd.SQLString = "SELECT TOP 10 datEntryID, enEntryTitle FROM datEntry WHERE enDraft=0 ORDER BY datEntryID DESC"
        dwd.OpenBasicReader()

        While dwd.dtrWD.Read

            ' Only the title is HTML-encoded; each link opens details.aspx in a new window and
            ' ends with a line break.
            strHolder = strHolder & "<a href=" & """" & "details.aspx?Entry=" & _
            dwd.dtrWD("datEntryID") & """ target=" & """" & "_blank" & _
            """" & ">" & HttpUtility.HtmlEncode(Convert.ToString(dwd.dtrWD("enEntryTitle"))) & "</a><br />"

        End While

        dwd.CloseBasicReader()
        ' Returns an empty string when no rows match.
        GetRPosts = strHolder

    End Function


 

End Class
