Public Class MessageDefinitionTests

    Private Const Track As String = "http://www.clickstats.example/tu/"

    <Fact>
    Public Sub HtmlMessageHasHeadersPartsAndTracking()
        Dim lMessage As New MessageDefinition
        lMessage.FromAddress = "news@example.org"
        lMessage.ToLine = "reader@example.net"
        lMessage.SubjectLine = "Spring offers"
        lMessage.Important = True
        lMessage.PlainText = "line one" & vbLf & "line two"
        lMessage.HTMLText = "<html><body><a href=""http://example.com/x"">x</a></body></html>"
        lMessage.RichText = "rich"

        Dim lMime As String = lMessage.GetMimeCode()

        Assert.StartsWith("Reply-To: news@example.org" & vbCrLf & "From: news@example.org" & vbCrLf &
                          "To: reader@example.net" & vbCrLf & "Subject: Spring offers" & vbCrLf, lMime)
        Assert.Contains("Importance: High" & vbCrLf, lMime)
        Assert.Contains("Content-Type: multipart/related; boundary=""----=_MSG_PART_1""" & vbCrLf & vbCrLf & "------=_MSG_PART_1" & vbCrLf &
                        "Content-Type: multipart/alternative; boundary=""----=_MSG_PART_2""", lMime)
        Assert.Contains("------=_MSG_PART_2" & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Transfer-Encoding: 8bit" & vbCrLf & vbCrLf &
                        "line one" & vbCrLf & "line two" & vbCrLf, lMime)
        Assert.Contains("------=_MSG_PART_2" & vbCrLf & "Content-Type: text/html" & vbCrLf, lMime)
        Assert.Contains("<a href=""" & Track & "tr.aspx?ID=[=RDJOBID]&LEA=[Email]&T=http://example.com/x"">x</a>", lMime)
        Assert.Contains("<img border=0 src=""" & Track & "t.aspx?ID=[=RDJOBID]&LEA=[Email]&T=V"" width=1 height=1></body>", lMime)
        Assert.DoesNotContain("text/richtext", lMime)
        Assert.EndsWith("------=_MSG_PART_2--" & vbCrLf & vbCrLf & "------=_MSG_PART_1--" & vbCrLf, lMime)
    End Sub

    <Fact>
    Public Sub RichTextIsWrittenOnlyWhenHtmlIsBlank()
        Dim lMessage As New MessageDefinition
        lMessage.HTMLText = "   "
        lMessage.RichText = "{\rtf1 rich}"

        Dim lMime As String = lMessage.GetMimeCode()

        Assert.Contains("To: [Email]" & vbCrLf, lMime)
        Assert.Contains("Importance: Normal" & vbCrLf, lMime)
        Assert.Contains("Content-Type: text/richtext" & vbCrLf & "Content-Transfer-Encoding: 8bit" & vbCrLf & vbCrLf & "{\rtf1 rich}" & vbCrLf, lMime)
        Assert.DoesNotContain("text/html", lMime)
    End Sub

    <Fact>
    Public Sub CustomMimeIsReturnedAsItIs()
        Dim lMessage As New MessageDefinition
        lMessage.HTMLText = "<body>x</body>"
        lMessage.CustomMime = "Subject: own" & vbLf & vbLf & "body"

        Assert.Equal("Subject: own" & vbLf & vbLf & "body", lMessage.GetMimeCode())
    End Sub

End Class
