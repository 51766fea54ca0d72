''' <summary>
''' Tests GetMimeCode by matching fragments of the text it builds. They cover header order and
''' defaults, the nesting of the multipart bodies, rewritten tracking links, the choice between HTML
''' and rich text, base64 encoding of non-ASCII text, images embedded from a folder, and CustomMime
''' passed through unchanged.
''' </summary>
Public Class MessageDefinitionTests

    ''' <summary>
    ''' Prefix that every rewritten link and the view image are expected to point at, matched
    ''' exactly.
    ''' </summary>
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

        ' Headers come in the order Reply-To, From, To, Subject, each ended by CRLF. Important set
        ' to True gives "Importance: High".
        Assert.StartsWith("Reply-To: news@example.org" & vbCrLf & "From: news@example.org" & vbCrLf &
                          "To: reader@example.net" & vbCrLf & "Subject: Spring offers" & vbCrLf, lMime)
        Assert.Contains("Importance: High" & vbCrLf, lMime)
        ' An outer multipart/related body with boundary PART_1 holds a multipart/alternative body
        ' with boundary PART_2. Each delimiter adds "--" before the boundary, so
        ' "----=_MSG_PART_1" appears as "------=_MSG_PART_1".
        Assert.Contains("Content-Type: multipart/related; boundary=""----=_MSG_PART_1""" & vbCrLf & vbCrLf & "------=_MSG_PART_1" & vbCrLf &
                        "Content-Type: multipart/alternative; boundary=""----=_MSG_PART_2""", lMime)
        ' The LF inside PlainText comes out as CRLF.
        Assert.Contains("------=_MSG_PART_2" & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Transfer-Encoding: 8bit" & vbCrLf & vbCrLf &
                        "line one" & vbCrLf & "line two" & vbCrLf, lMime)
        Assert.Contains("------=_MSG_PART_2" & vbCrLf & "Content-Type: text/html" & vbCrLf, lMime)
        ' The href is replaced by the tracking URL, with the original target after T=. [=RDJOBID]
        ' and [Email] stay as literal placeholders.
        Assert.Contains("<a href=""" & Track & "tr.aspx?ID=[=RDJOBID]&LEA=[Email]&T=http://example.com/x"">x</a>", lMime)
        ' A 1 by 1 image is inserted just before </body>.
        Assert.Contains("<img border=0 src=""" & Track & "t.aspx?ID=[=RDJOBID]&LEA=[Email]&T=V"" width=1 height=1></body>", lMime)
        ' RichText is set here, but the HTML is not blank, so no rich text part is written.
        Assert.DoesNotContain("text/richtext", lMime)
        ' The inner boundary is closed first, then the outer one.
        Assert.EndsWith("------=_MSG_PART_2--" & vbCrLf & vbCrLf & "------=_MSG_PART_1--" & vbCrLf, lMime)
    End Sub

    <Fact>
    Public Sub RichTextIsWrittenOnlyWhenHtmlIsBlank()
        Dim lMessage As New MessageDefinition
        ' HTML of only spaces counts as blank, so the rich text part is written instead. With no
        ' ToLine the To header falls back to [Email], and with Important unset it is Normal.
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
        ' CustomMime comes back byte for byte: its LFs stay LFs, and HTMLText is ignored.
        lMessage.CustomMime = "Subject: own" & vbLf & vbLf & "body"

        Assert.Equal("Subject: own" & vbLf & vbLf & "body", lMessage.GetMimeCode())
    End Sub

    <Fact>
    Public Sub EncodeBase64EncodesOnlyNonAsciiText()
        ' The 800 x characters make the base64 body long enough to need wrapping, which the
        ' 77-character check later holds to lines of at most 76.
        Dim lMessage As New MessageDefinition With {.EncodeBase64 = True, .SubjectLine = "Café du jour", .PlainText = "Café ouvert" & New String("x"c, 800)}

        Dim lMime As String = lMessage.GetMimeCode()

        ' A non-ASCII subject becomes a MIME encoded word, with UTF-8 bytes in base64 between
        ' =?UTF-8?B? and ?=.
        Dim lSubject As Match = Regex.Match(lMime, "Subject: =\?UTF-8\?B\?(.*)\?=" & vbCrLf)
        Assert.True(lSubject.Success, lMime)
        Assert.Equal("Café du jour", Encoding.UTF8.GetString(Convert.FromBase64String(lSubject.Groups(1).Value)))
        ' Base64 has no '-', so the capture stops at the next boundary. Convert.FromBase64String
        ' skips the line breaks of the wrapped body.
        Dim lPlain As Match = Regex.Match(lMime, "Content-Type: text/plain; charset=utf-8" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & "([^-]*)" & vbCrLf & "--")
        Assert.True(lPlain.Success, lMime)
        Assert.Equal("Café ouvert" & New String("x"c, 800), Encoding.UTF8.GetString(Convert.FromBase64String(lPlain.Groups(1).Value)))
        Assert.DoesNotMatch("[^\r\n]{77}", lMime)

        ' The same object, with EncodeBase64 still True, but now all-ASCII text gives a plain
        ' subject and an 8bit body. The encoding is chosen by content, not by the flag alone.
        lMessage.SubjectLine = "Plain"
        lMessage.PlainText = "ascii"
        lMime = lMessage.GetMimeCode()
        Assert.Contains("Subject: Plain" & vbCrLf, lMime)
        Assert.Contains("Content-Transfer-Encoding: 8bit" & vbCrLf & vbCrLf & "ascii" & vbCrLf, lMime)
    End Sub

    <Fact>
    Public Sub ImagesOfTheFolderAreEmbedded()
        ' A new GUID folder under the temp path keeps runs from sharing files. The folder is
        ' passed with a trailing separator.
        Dim lFolder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"), "images")
        Directory.CreateDirectory(lFolder)
        ' Three bytes encode to exactly four base64 characters, "R0lG", while the four bytes of
        ' pic.png need two padding characters: "iVBORw==".
        File.WriteAllBytes(Path.Combine(lFolder, "logo.gif"), New Byte() {71, 73, 70})
        File.WriteAllBytes(Path.Combine(lFolder, "pic.png"), New Byte() {137, 80, 78, 71})
        ' 1000 bytes give 1336 base64 characters (334 groups of 4), so this part must be wrapped
        ' to pass the 77-character check.
        File.WriteAllBytes(Path.Combine(lFolder, "photo.bmp"), New Byte(999) {})
        File.WriteAllText(Path.Combine(lFolder, "notes.txt"), "not an image")
        Dim lMessage As New MessageDefinition With {.TrackViews = False,
            .HTMLImageLocationFolder = lFolder & Path.DirectorySeparatorChar,
            .HTMLText = "<body><img src=""images/logo.gif""></body>"}

        Dim lMime As String = lMessage.GetMimeCode()

        ' The src "images/logo.gif" becomes cid: plus the file name, which is also the part's
        ' Content-ID.
        Assert.Contains("<img src=""cid:logo.gif"">", lMime)
        Assert.Contains("------=_MSG_PART_1" & vbCrLf & "Content-Type: image/gif" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf &
                        "Content-ID: <logo.gif>" & vbCrLf & vbCrLf & "R0lG" & vbCrLf, lMime)
        Assert.Contains("Content-Type: image/png" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf &
                        "Content-ID: <pic.png>" & vbCrLf & vbCrLf & "iVBORw==" & vbCrLf, lMime)
        ' photo.bmp is embedded even though the HTML never refers to it.
        Assert.Contains("Content-ID: <photo.bmp>", lMime)
        ' Every PART_1 delimiter that ends a line is followed by a Content-Type header.
        Assert.DoesNotMatch("------=_MSG_PART_1\r\n(?!Content-Type: )", lMime)
        Assert.DoesNotMatch("[^\r\n]{77}", lMime)
    End Sub

End Class
