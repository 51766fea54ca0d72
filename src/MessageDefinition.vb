' Builds the raw MIME text of one e-mail from public fields: a caller sets the texts and flags,
' then calls GetMimeCode, which returns CustomMime unchanged when it is set and otherwise
' assembles the message. Assembly nests a multipart/alternative block, holding plain text plus
' either HTML or rich text, inside a multipart/related block. Image files from
' HTMLImageLocationFolder are appended to that outer block as base64 parts. ProcessHTMLImages
' first turns folder-relative image paths in the HTML into cid: references that match the
' Content-IDs from GetContentTypeInfo, and PrepareTracking then rewrites links and adds a view
' pixel. Line endings are normalised to CRLF before the closing boundary.
Imports System.IO

Public Class MessageDefinition

    Public PlainText As String = ""
    ''' <summary>
    ''' Any non-whitespace HTMLText becomes the HTML alternative and RichText is then left out, so
    ''' rich text is sent only when the HTML is blank.
    ''' </summary>
    Public HTMLText As String = ""
    Public RichText As String = ""
    Private FileAttachments As String = ""
    Public SubjectLine As String = ""
    Private mFromAddress As String = ""
    Public Important As Boolean = False
    ''' <summary>
    ''' Encoding is conditional even when this is on: the subject and plain text are encoded only if
    ''' they hold characters needing more than one UTF-8 byte. The HTML and rich text parts are
    ''' never encoded.
    ''' </summary>
    Public EncodeBase64 As Boolean = False
    Public TrackViews As Boolean = True
    Public TrackClicks As Boolean = True
    Public InsertRemovalLink As Boolean = True
    Public RemovalLinkText As String = "Click here to unsubscribe"
    Private mCustomMime As String = ""
    Public HTMLImageLocationFolder As String = ""
    ''' <summary>
    ''' Written to the To header as it stands. The default is the literal text [Email], which
    ''' nothing in this class replaces, the same as the tokens PrepareTracking inserts.
    ''' </summary>
    Private mToLine As String = "[Email]"


    Public Property FromAddress() As String
        Get
            Return mFromAddress
        End Get
        Set(ByVal value As String)
            mFromAddress = value
        End Set
    End Property

    Public Property ToLine() As String
        Get
            Return mToLine
        End Get
        Set(ByVal value As String)
            mToLine = value
        End Set
    End Property

    Public Property CustomMime() As String
        Get
            Return mCustomMime
        End Get
        Set(ByVal value As String)
            mCustomMime = value
        End Set
    End Property

    Public Function GetMimeCode() As String

        If mCustomMime <> "" Then Return mCustomMime
        Return AssembleMessageCode()

    End Function

    Private Function ConvertToBase64RFC(ByVal aString As String, ByVal asEncodedWord As Boolean) As String
        ' (A - Z | a - z | 0 - 9 | -_=? | Space | \r | \n)
        If EncodeBase64 = False Then Return aString

        Dim ByteArray = System.Text.Encoding.UTF8.GetBytes(aString)
        ' UTF-8 needs more bytes than the string has characters only when some character lies
        ' outside ASCII. "Cafe" gives 4 bytes for 4 characters and comes back as is, while "Café"
        ' gives 5 and is encoded.
        If ByteArray.Length > aString.Length Then
            ' A body part keeps to lines of 76 characters; an encoded word stays on one line.
            Dim base64String As String = System.Convert.ToBase64String(ByteArray, If(asEncodedWord, Base64FormattingOptions.None, Base64FormattingOptions.InsertLineBreaks))
            If asEncodedWord Then
                Return "=?UTF-8?B?" & base64String & "?="
            Else
                Return base64String
            End If

        Else
            Return aString
        End If
    End Function

    Private Function AssembleMessageCode() As String
        Dim subjectLine As String = ""
        Dim fromAddress As String = ""
        Dim hTMLPart As String = ""
        Dim plainPart As String = ""
        Dim attachmentString As String = ""

        subjectLine = ConvertToBase64RFC(Me.SubjectLine, True)
        fromAddress = Me.FromAddress
        hTMLPart = Me.HTMLText
        plainPart = ConvertToBase64RFC(Me.PlainText, False)
        ' Both arguments are ByRef: image parts land in attachmentString and image paths are
        ' rewritten in hTMLPart. The blank test below still reads HTMLText, so whether an HTML
        ' part is written depends on the original text.
        ProcessHTMLImages(hTMLPart, attachmentString)

        Dim returnString As String = ""

        returnString = returnString & "Reply-To: " & fromAddress & vbCrLf
        returnString = returnString & "From: " & fromAddress & vbCrLf
        returnString = returnString & "To: " & Me.ToLine & vbCrLf
        returnString = returnString & "Subject: " & subjectLine & vbCrLf
        returnString = returnString & "MIME-Version: 1.0" & vbCrLf
        returnString = returnString & "X-Mailer: AspQMail 2.0 4.03 (QSM260971F)" & vbCrLf
        If Important = True Then
            returnString = returnString & "Importance: High" & vbCrLf
        Else
            returnString = returnString & "Importance: Normal" & vbCrLf
        End If
        ' The boundary parameter lacks the two hyphens each delimiter line adds, so delimiters
        ' read "------=_MSG_PART_1". The image parts appended later share this outer boundary.
        returnString = returnString & "Content-Type: multipart/related; boundary=""----=_MSG_PART_1""" & vbCrLf
        returnString = returnString & vbCrLf
        returnString = returnString & "------=_MSG_PART_1" & vbCrLf
        returnString = returnString & "Content-Type: multipart/alternative; boundary=""----=_MSG_PART_2""" & vbCrLf
        returnString = returnString & "Content-Transfer-Encoding: 8bit" & vbCrLf
        returnString = returnString & vbCrLf
        returnString = returnString & vbCrLf
        ' ConvertToBase64RFC returns either its input unchanged or base64 that is always longer,
        ' since n bytes give at least 4n/3 characters and it encodes only when n exceeds the
        ' character count. Equal lengths therefore mean raw 8bit text, an empty PlainText
        ' included. "Café" (4 characters) becomes 8 base64 characters and takes the other branch.
        If plainPart.Length = PlainText.Length Then
            returnString = returnString & "------=_MSG_PART_2" & vbCrLf
            returnString = returnString & "Content-Type: text/plain" & vbCrLf
            returnString = returnString & "Content-Transfer-Encoding: 8bit" & vbCrLf
            returnString = returnString & vbCrLf
            returnString = returnString & PlainText
            returnString = returnString & vbCrLf
        Else
            returnString = returnString & "------=_MSG_PART_2" & vbCrLf
            returnString = returnString & "Content-Type: text/plain; charset=utf-8" & vbCrLf
            returnString = returnString & "Content-Transfer-Encoding: base64" & vbCrLf
            returnString = returnString & vbCrLf
            returnString = returnString & plainPart
            returnString = returnString & vbCrLf
        End If
        ' Whitespace-only HTML counts as empty. The HTML written is the image-rewritten copy after
        ' tracking, trimmed at both ends.
        If Trim(HTMLText).Length > 0 Then
            returnString = returnString & "------=_MSG_PART_2" & vbCrLf
            returnString = returnString & "Content-Type: text/html" & vbCrLf
            returnString = returnString & "Content-Transfer-Encoding: 8bit" & vbCrLf
            returnString = returnString & vbCrLf
            returnString = returnString & Trim(PrepareTracking(hTMLPart))
            returnString = returnString & vbCrLf
        Else
            If Trim(RichText).Length > 0 Then
                returnString = returnString & "------=_MSG_PART_2" & vbCrLf
                returnString = returnString & "Content-Type: text/richtext" & vbCrLf
                returnString = returnString & "Content-Transfer-Encoding: 8bit" & vbCrLf
                returnString = returnString & vbCrLf
                returnString = returnString & Trim(RichText)
                returnString = returnString & vbCrLf
            End If
        End If
        returnString = returnString & "------=_MSG_PART_2--" & vbCrLf
        returnString = returnString & vbCrLf
        If attachmentString <> "" Then returnString = returnString & attachmentString
        ' Three steps normalise line endings: existing CRLFs are parked under a marker string,
        ' bare LFs become CRLF, then the marker turns back into CRLF. So "a<CRLF>b<LF>c" becomes
        ' "a<CRLF>b<CRLF>c" without doubling a CR, and a lone CR is left alone.
        returnString = Replace(returnString, vbCrLf, "<jnjnnjnjfefnjhebjgcgegf>")
        returnString = Replace(returnString, vbLf, vbCrLf)
        returnString = Replace(returnString, "<jnjnnjnjfefnjhebjgcgegf>", vbCrLf)
        ' Appended after normalising, so the closing delimiter is the last line and already ends
        ' in CRLF.
        returnString = returnString & "------=_MSG_PART_1--" & vbCrLf

        Return returnString
    End Function

    ''' <summary>
    ''' Embeds every image file of HTMLImageLocationFolder as a part and points HTML references at
    ''' it. The path must end with the directory separator: for "C:\mail\images\" (or "/mail/images/")
    ''' the last subfolder is "images", and "images/logo.gif" in the HTML becomes "cid:logo.gif".
    ''' </summary>
    Private Function ProcessHTMLImages(ByRef anHTMLText As String, ByRef anAttachmentString As String) As Boolean

        ' An early return leaves both ByRef arguments as they came, so the caller keeps an empty
        ' attachment string and unrewritten HTML. The method also ends here when Dir finds nothing
        ' at the folder path and returns an empty string.
        If HTMLImageLocationFolder = "" Then Return False
        If Dir(HTMLImageLocationFolder) = "" Then Return False


        anAttachmentString = ""

        Dim folderFiles() As String = Directory.GetFiles(HTMLImageLocationFolder)
        Dim lastSubFolder As String

        Dim folderParts() As String

        folderParts = Split(HTMLImageLocationFolder, Path.DirectorySeparatorChar)
        ' Length - 2 skips the empty last element left by the trailing separator. Without that
        ' separator it picks the parent folder, so "C:\mail\images" would give "mail".
        lastSubFolder = folderParts(folderParts.Length - 2)

        For Each file As String In folderFiles
            Dim fileName As String

            fileName = Path.GetFileName(file)

            Dim anImageLocationSearch As String = lastSubFolder & "/" & fileName
            Dim anImageLocationReplace As String = "cid:" & fileName
            ' Every file's path is rewritten, embedded or not, by a case-sensitive match on
            ' "subfolder/name", always with a forward slash.
            anHTMLText = anHTMLText.Replace(anImageLocationSearch, anImageLocationReplace)

            Dim contentTypeInfo As String = GetContentTypeInfo(fileName)
            ' A file of no known image type has no part headers, so it is not embedded.
            If contentTypeInfo = "" Then Continue For
            Dim base64Code As String = EncodeBase64File(file)

            ' Each part opens with the outer delimiter. The headers from GetContentTypeInfo
            ' already end in the blank line that separates them from the data.
            anAttachmentString = anAttachmentString & "------=_MSG_PART_1" & vbCrLf
            anAttachmentString = anAttachmentString & contentTypeInfo
            anAttachmentString = anAttachmentString & base64Code
            anAttachmentString = anAttachmentString & vbCrLf & vbCrLf


        Next file

        Return True
    End Function

    ''' <summary>
    ''' Produces base64 in lines of 76 characters. A failed read throws, so no message is built
    ''' with a broken image.
    ''' </summary>
    Private Function EncodeBase64File(ByVal aFileName As String) As String
        Try
            Dim FileBytes As Byte()
            FileBytes = System.IO.File.ReadAllBytes(aFileName)
            Dim Base64String As String
            Base64String = System.Convert.ToBase64String(FileBytes, Base64FormattingOptions.InsertLineBreaks)
            EncodeBase64File = Base64String
        Catch ex As Exception
            Throw New IOException("Could not read the image " & aFileName, ex)
        End Try

    End Function

    Private Function GetContentTypeInfo(ByVal aFileName As String) As String
        Dim returnString As String = ""
        GetContentTypeInfo = ""

        ' A leading "cid:" in any letter case is dropped so the Content-ID holds the bare name.
        If InStr(LCase(aFileName), "cid:") = 1 Then
            aFileName = (Microsoft.VisualBasic.Right(aFileName, Microsoft.VisualBasic.Len(aFileName) - 4))
        End If


        ' The type comes from the first extension found anywhere in the lower-cased name, tried in
        ' the order gif, jpg or jpeg, png, bmp, so "logo.gif.png" is sent as image/gif. Any other
        ' name yields an empty string.
        If InStr(LCase(aFileName), ".gif") > 0 Then
            aFileName = "<" & aFileName & ">"
            returnString = returnString & "Content-Type: image/gif" & vbCrLf
            returnString = returnString & "Content-Transfer-Encoding: base64" & vbCrLf
            returnString = returnString & "Content-ID: " & aFileName & vbCrLf
            returnString = returnString & vbCrLf
        Else
            If InStr(LCase(aFileName), ".jpg") > 0 Or InStr(LCase(aFileName), ".jpeg") > 0 Then
                aFileName = "<" & aFileName & ">"
                returnString = returnString & "Content-Type: image/jpeg" & vbCrLf
                returnString = returnString & "Content-Transfer-Encoding: base64" & vbCrLf
                returnString = returnString & "Content-ID: " & aFileName & vbCrLf
                returnString = returnString & vbCrLf
            Else
                If InStr(LCase(aFileName), ".png") > 0 Then
                    aFileName = "<" & aFileName & ">"
                    returnString = returnString & "Content-Type: image/png" & vbCrLf
                    returnString = returnString & "Content-Transfer-Encoding: base64" & vbCrLf
                    returnString = returnString & "Content-ID: " & aFileName & vbCrLf
                    returnString = returnString & vbCrLf
                Else
                    If InStr(LCase(aFileName), ".bmp") > 0 Then
                        aFileName = "<" & aFileName & ">"
                        returnString = returnString & "Content-Type: image/bmp" & vbCrLf
                        returnString = returnString & "Content-Transfer-Encoding: base64" & vbCrLf
                        returnString = returnString & "Content-ID: " & aFileName & vbCrLf
                        returnString = returnString & vbCrLf
                    End If
                End If
            End If
        End If

        If InStr(aFileName, "file:\\") = 1 Then
            aFileName = Microsoft.VisualBasic.Right(aFileName, Microsoft.VisualBasic.Len(aFileName) - 8)
            aFileName = Replace(aFileName, "%20", " ")
        End If

        Return returnString
    End Function

    Private Function PrepareTracking(ByVal anHTMLText As String) As String
        Dim myTrackSite As String = "www.clickstats.example"

        Dim htmlReturn As String = anHTMLText

        '<a href=h**********
        If TrackClicks = True Then
            ' An unquoted link, href=h followed by the rest of its URL, becomes href= plus the
            ' tracking URL ending in &T=h, so the original URL follows T= as it stands.
            htmlReturn = Replace(htmlReturn, "href=h", "href=http://" & myTrackSite & "/tu/tr.aspx?ID=[=RDJOBID]&LEA=[Email]&T=h")
            ' Every quoted link is wrapped, whatever its scheme. The original opening quote lands
            ' after &T= and the next line removes it; without that step the attribute would end
            ' right after &T=. So href="X" becomes href="<tracking URL>&T=X".
            htmlReturn = Replace(htmlReturn, "href=""", "href=""http://" & myTrackSite & "/tu/tr.aspx?ID=[=RDJOBID]&LEA=[Email]&T=""")
            htmlReturn = Replace(htmlReturn, "&T=""", "&T=")
        End If

        '</body>
        If htmlReturn.Contains("http://" & myTrackSite & "/tu/t.aspx") = False And TrackViews = True Then
            htmlReturn = Replace(htmlReturn, "</body>", "<img border=0 src=""http://" & myTrackSite & "/tu/t.aspx?ID=[=RDJOBID]&LEA=[Email]&T=V"" width=1 height=1></body>")
            htmlReturn = Replace(htmlReturn, "</BODY>", "<img border=0 src=""http://" & myTrackSite & "/tu/t.aspx?ID=[=RDJOBID]&LEA=[Email]&T=V"" width=1 height=1></BODY>")
            htmlReturn = Replace(htmlReturn, "</Body>", "<img border=0 src=""http://" & myTrackSite & "/tu/t.aspx?ID=[=RDJOBID]&LEA=[Email]&T=V"" width=1 height=1></Body>")
        End If

        Return htmlReturn

    End Function

End Class
