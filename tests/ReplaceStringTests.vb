Imports DotblogReplaceString
Imports Xunit

Public Class ReplaceStringTests

    ''' <summary>
    ''' xUnit builds a new test-class instance for each fact, so each fact gets its own replacer.
    ''' </summary>
    Private ReadOnly Replacer As New DotblogrString

    <Fact>
    Public Sub EnterTextMakesLineBreaksAndApostrophesSafe()
        ' A CRLF and a lone LF each become one "<br />". A CRLF does not turn into two breaks.
        Assert.Equal("one<br />two<br />three", Replacer.EnterText("one" & vbCrLf & "two" & vbLf & "three"))
        ' An apostrophe becomes &#39;, while other markup passes through unchanged.
        Assert.Equal("it&#39;s <a href=""x"">a</a>", Replacer.EnterText("it's <a href=""x"">a</a>"))
        Assert.Equal("", Replacer.EnterText(""))
        Assert.Equal("", Replacer.EnterPreview(""))
        ' Nothing is treated as empty input.
        Assert.Equal("", Replacer.EnterComment(Nothing))
    End Sub

    <Fact>
    Public Sub GetTextUndoesEnterText()
        Dim Typed As String = "Bob's line" & vbCrLf & "and 'another'"
        ' The input uses CRLF only, so GetText must turn "<br />" back into CRLF and &#39; back
        ' into an apostrophe.
        Assert.Equal(Typed, Replacer.GetText(Replacer.EnterText(Typed)))
    End Sub

    <Fact>
    Public Sub EnterPreviewOnlyBreaksLines()
        ' Unlike EnterText, apostrophes are left as they are.
        Assert.Equal("a<br />b<br />it's", Replacer.EnterPreview("a" & vbCrLf & "b" & vbLf & "it's"))
    End Sub

    <Fact>
    Public Sub EnterCommentDropsTagsButKeepsLineBreaks()
        ' Tags go but their inner text stays, including the script's "hi". An existing "<br />"
        ' survives. The LF inside the anchor tag is removed with the tag instead of becoming a
        ' break.
        Assert.Equal("hi<br />bold link", Replacer.EnterComment("<script>hi</script><br /><b>bold</b> <a" & vbLf & "href='x'>link</a>"))
    End Sub

End Class
