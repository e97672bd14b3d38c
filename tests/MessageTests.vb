''' <summary>
''' Parsing, reading, composing, serialising, replying to and forwarding whole messages.
''' </summary>
Public Class MessageTests

    <Fact>
    Public Sub Load_ReadsHeadersRecipientsAndFlattensNestedParts()
        ' A multipart/alternative is nested inside a multipart/mixed, with a base64 image as the
        ' last part.
        Dim sSource As String = Eml("From: ""Alice A"" <alice@x.com>", "To: bob@y.com, ""Doe, J"" <j@z.com>", "Cc: carol@z.com",
            "Subject: Re: Why? =?utf-8?Q?caf=C3=A9?=", "Date: Mon, 1 Jun 2026 10:00:00 +0200", "Message-ID: <1@x.com>",
            "Content-Type: multipart/mixed; boundary=""M""", "", "--M", "Content-Type: multipart/alternative; boundary=""A""", "",
            "--A", "Content-Type: text/plain", "", "plain", "--A", "Content-Type: text/html", "", "<b>html</b>", "--A--", "",
            "--M", "Content-Type: image/gif; name=""p.gif""", "Content-Transfer-Encoding: base64", "", "R0lG", "--M--", "")
        Dim oMessage As New MIMEMessage()

        Assert.True(oMessage.Load(sSource))
        Assert.True(oMessage.IsLoaded())
        ' The subject mixes plain text with an encoded word, and both come back as one decoded
        ' string.
        Assert.Equal("Re: Why? café", oMessage.Subject)
        Assert.Equal("alice@x.com", oMessage.FromRecipient.EMailAddress)
        Assert.Equal("Alice A", oMessage.FromRecipient.DisplayName)
        Assert.Equal({"bob@y.com", "j@z.com"}, oMessage.ToRecipients.Items.Select(Function(oRecipient) oRecipient.EMailAddress))
        ' The comma inside "Doe, J" stays in the name rather than splitting the To list.
        Assert.Equal("Doe, J", oMessage.ToRecipients.Items(1).DisplayName)
        Assert.Equal("carol@z.com", oMessage.CCRecipients.Items.Single().EMailAddress)
        Assert.Equal("Mon, 1 Jun 2026 10:00:00 +0200", oMessage.GetDateSent())
        Assert.Equal("<1@x.com>", oMessage.GetMessageId())
        ' BoundaryList holds only the leaf parts, in source order; the two multipart containers
        ' are not listed.
        Assert.Equal({"text/plain", "text/html", "image/gif"}, oMessage.BoundaryList.Select(Function(oPart) oPart.ContentType))
        ' The line break before "--A" belongs to the delimiter, so the content is just "plain".
        Assert.Equal("plain", oMessage.BoundaryList(0).BoundaryContent)
        Assert.Equal(sSource, oMessage.GetSourceMIME())

        ' Delimiter lines ending in a bare LF, with a CRLF further on in an attached text file.
        oMessage.Load(Join({"Subject: LF", "Content-Type: multipart/mixed; boundary=""B""", "", "--B", "Content-Type: text/plain", "", "Hello",
                            "--B", "Content-Type: text/plain; name=""f.txt""", "", "one" & vbCrLf & "two", "--B--", ""}, vbLf))
        ' With bare LF delimiters the first text part is still found as the body, and the CRLF
        ' inside the named text part is kept as part of its content.
        Assert.Equal("Hello", oMessage.GetTextBody())
        Assert.Equal("one" & vbCrLf & "two", oMessage.BoundaryList(1).BoundaryContent)
    End Sub

    <Fact>
    Public Sub Bodies_DecodeEachTransferEncodingAndCharsetAndConvertTheMissingForm()
        ' The text part is quoted-printable in iso-8859-1 with a soft break after "long"; the HTML
        ' part is base64 of utf-8 bytes.
        Dim oMessage As MIMEMessage = Loaded("Subject: Bodies", "Content-Type: multipart/alternative; boundary=""A""", "",
            "--A", "Content-Type: text/plain; charset=iso-8859-1", "Content-Transfer-Encoding: quoted-printable", "", "Caf=E9 au lait, a long=", "line.",
            "--A", "Content-Type: text/html; charset=utf-8", "Content-Transfer-Encoding: base64", "",
            Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("<html><body><p>Café</p></body></html>")), "--A--", "")

        ' =E9 decodes to é in iso-8859-1, and the "=" with its line end vanishes, joining "long"
        ' and "line.".
        Assert.Equal("Café au lait, a longline.", oMessage.GetTextBody())
        Assert.Equal("<html><body><p>Café</p></body></html>", oMessage.GetHTMLBody())
        ' With these arguments only the inside of the body element is returned.
        Assert.Equal("<p>Café</p>", oMessage.GetHTMLBody(True, False))
        Assert.Equal("Café", oMessage.GetPreviewText(True, 4))

        Dim oHTMLOnly As MIMEMessage = Loaded("Subject: H", "Content-Type: text/html; charset=utf-8", "Content-Transfer-Encoding: 8bit", "",
            "<ul><li>Fish &amp; Chips</li><li>£5</li></ul>")
        ' With no text part the text body is made from the HTML, one line per list item with
        ' entities decoded; passing False turns that conversion off and gives "".
        Assert.Equal("Fish & Chips" & vbCrLf & "£5", oHTMLOnly.GetTextBody())
        Assert.Equal("", oHTMLOnly.GetTextBody(False))

        Dim oTextOnly As MIMEMessage = Loaded("Subject: T", "Content-Transfer-Encoding: 7bit", "", "a < b", "c")
        ' Without a Content-Type the part is read as plain text; the HTML form escapes "<" and
        ' joins lines with <br/>, and False again gives "".
        Assert.Equal("a &lt; b<br/>c", oTextOnly.GetHTMLBody())
        Assert.Equal("", oTextOnly.GetHTMLBody(False))

        Dim oComposed As New MIMEMessage()
        oComposed.SetBodyText("Only text")
        Assert.Equal("Only text", oComposed.GetHTMLBody())
    End Sub

    <Fact>
    Public Sub Files_LoadSaveAndMissingPath()
        ' A unique temp file per run; the Finally below deletes it even when an assertion fails.
        Dim sPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".eml")
        Try
            File.WriteAllText(sPath, Eml("From: alice@x.com", "To: bob@y.com", "Subject: Lunch", "", "Line one", "Line two", ""))
            Dim oMessage As New MIMEMessage()
            Assert.True(oMessage.Load(New DirectoryInfo(sPath)))
            ' The default Load drops the file's final line break from the body, while Load with
            ' both Booleans False keeps it.
            Assert.Equal("Line one" & vbCrLf & "Line two", oMessage.GetTextBody())
            Assert.Equal(File.GetLastWriteTimeUtc(sPath), oMessage.GetLastWriteTimeUtc())

            Dim oRaw As New MIMEMessage()
            Assert.True(oRaw.Load(New DirectoryInfo(sPath), False, False))
            Assert.Equal("Line one" & vbCrLf & "Line two" & vbCrLf, oRaw.GetTextBody())

            oMessage.SetRecipients("carol@z.com")
            ' Save with True rewrites the file after the recipient change; a headers-only load
            ' limited to 1024 then sees the new recipient but an empty body, while a full reload
            ' still finds the body.
            Assert.True(oMessage.Save(New DirectoryInfo(sPath), True))
            Dim oHeaders As New MIMEMessage()
            Assert.True(oHeaders.Load(New DirectoryInfo(sPath), True, True, 1024))
            Assert.Equal("carol@z.com", oHeaders.ToRecipients.Items.Single().EMailAddress)
            Assert.Equal("", oHeaders.GetTextBody())
            oHeaders.Load(File.ReadAllText(sPath))
            Assert.Equal("Line one" & vbCrLf & "Line two", oHeaders.GetTextBody())

            oMessage.Close()
            Assert.False(oMessage.IsLoaded())
        Finally
            File.Delete(sPath)
        End Try

        Dim oMissing As New MIMEMessage()
        ' Loading the deleted file, or a Nothing path, returns False and sets LastError instead of
        ' throwing; the message names the path.
        Assert.False(oMissing.Load(New DirectoryInfo(sPath)))
        Assert.Contains(sPath, oMissing.LastError.Message)
        Assert.False(oMissing.Load(CType(Nothing, DirectoryInfo)))
        Assert.NotNull(oMissing.LastError)
    End Sub

    <Fact>
    Public Sub Files_LFLineEndsKeepTheBodyAfterLoadAndHeadersOnlySave()
        Dim sPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".eml")
        Try
            ' Every line ends in a bare LF and the file has no final line break.
            File.WriteAllText(sPath, String.Join(vbLf, "From: a@a.org", "Subject: lf", "", "Line one", "Line two"))
            Dim oMessage As New MIMEMessage()
            Assert.True(oMessage.Load(New DirectoryInfo(sPath), False, False))
            Assert.Equal("Line one" & vbLf & "Line two", oMessage.GetTextBody())

            oMessage.Subject = "new"
            ' Save with True after a Subject change must keep the LF-only body as it was loaded,
            ' as the reload checks.
            Assert.True(oMessage.Save(New DirectoryInfo(sPath), True))
            Dim oSaved As New MIMEMessage()
            Assert.True(oSaved.Load(New DirectoryInfo(sPath), False, False))
            Assert.Equal("new", oSaved.Subject)
            Assert.Equal("Line one" & vbLf & "Line two", oSaved.GetTextBody())
        Finally
            File.Delete(sPath)
        End Try
    End Sub

    <Fact>
    Public Sub Compose_BuildsAMessageThatLoadsBack()
        ' The constructor takes subject, sender, To list, text body and HTML body in that order.
        Dim oMessage As New MIMEMessage("Café menu", "Bob Smith <bob@x.com>", "alice@y.com, ""Doe, J"" <j@z.com>", "Soup" & vbCrLf & "Bread", "<p>Soup</p>")
        Assert.Equal("Soup" & vbCrLf & "Bread", oMessage.GetTextBody())
        ' With True the text body is rebuilt from the new HTML, so after the reload the text reads
        ' "Soup & bread" instead of the two original lines.
        oMessage.SetBodyHTML("<p>Soup &amp; bread</p>", True)
        oMessage.AddRecipients(oMessage.CCRecipients, "carol@z.com")
        oMessage.SetSubject("Menu")
        ' Only the start of the date is checked, because the offset written depends on the
        ' machine's time zone.
        oMessage.SetDate(New DateTime(2026, 6, 1, 10, 0, 0))
        oMessage.SetVersion()
        oMessage.SetMailer("Tests")
        Assert.True(oMessage.AddAttachment(Text.Encoding.UTF8.GetBytes("day one"), "menu.txt", Nothing, "text/plain"))
        Dim oImage As New MIMEBoundary()
        oImage.ContentId = "img1@x"
        oImage.SetDetails("image/png", New Byte() {1, 2, 3}, "base64")
        ' The Content-ID may come back inside angle brackets, hence the Trim in the check below.
        oMessage.AddBoundary(oImage)
        Assert.True(oMessage.AddPart(New MIMEBoundary("text/calendar", Text.Encoding.ASCII.GetBytes("BEGIN:VCALENDAR"), "7bit", "utf-8", "invite.ics")))
        Dim sMessageId As String = oMessage.GetMessageId()

        Dim oCopy As MIMEMessage = Reloaded(oMessage)
        Assert.Equal("Menu", oCopy.Subject)
        Assert.Equal("bob@x.com", oCopy.FromRecipient.EMailAddress)
        Assert.Equal({"alice@y.com", "j@z.com"}, oCopy.ToRecipients.Items.Select(Function(oRecipient) oRecipient.EMailAddress))
        Assert.Equal("carol@z.com", oCopy.CCRecipients.Items.Single().EMailAddress)
        Assert.Equal("Soup & bread", oCopy.GetTextBody())
        Assert.Equal("<p>Soup &amp; bread</p>", oCopy.GetHTMLBody())
        Assert.Equal(sMessageId, oCopy.GetMessageId())
        Assert.StartsWith("Mon, 01 Jun 2026 10:00:00 ", oCopy.GetDateSent())
        Assert.Equal("1.0", oCopy.GetHeaderValue("MIME-Version"))
        Assert.Equal("Tests", oCopy.GetHeaderValue("X-Mailer"))
        ' Attachment names are sorted so the assertion does not depend on part order.
        Assert.Equal({"invite.ics", "menu.txt"}, AttachmentNames(oCopy).OrderBy(Function(sName) sName))
        Assert.Equal("img1@x", oCopy.BoundaryList.Single(Function(oPart) oPart.ContentType = "image/png").ContentId.Trim("<"c, ">"c))

        oMessage.ClearRecipients()
        Assert.Empty(oMessage.ToRecipients.Items())
    End Sub

    ''' <summary>
    ''' Serialises with the given options, loads the result into a new message and returns its
    ''' top-level Content-Type, which shows the layout chosen.
    ''' </summary>
    Private Shared Function TopType(oMessage As MIMEMessage, Optional UpdateHeadersOnly As Boolean = False, Optional MIMEFormat As Long = 0) As String
        Dim oCopy As New MIMEMessage()
        oCopy.Load(oMessage.SerialiseMessage(UpdateHeadersOnly, MIMEFormat))
        Return oCopy.ContentType
    End Function

    <Fact>
    Public Sub Serialise_ChoosesTheLayoutFromTheParts()
        Dim oSingle As New MIMEMessage()
        oSingle.SetSubject("One")
        oSingle.SetBodyText("Only text")
        Assert.Equal("text/plain", TopType(oSingle))
        Assert.Equal("Only text", Reloaded(oSingle).GetTextBody())

        Dim oMessage As New MIMEMessage("Two", "a@x.com", "b@y.com", "Text", "<b>HTML</b>")
        ' Text and HTML give multipart/alternative; adding a part with a Content-ID makes it
        ' multipart/related, and an attachment makes it multipart/mixed.
        Assert.Equal("multipart/alternative", TopType(oMessage))
        Dim oInline As New MIMEBoundary()
        oInline.ContentId = "c1"
        oInline.SetDetails("image/gif", New Byte() {71, 73, 70}, "base64")
        oMessage.AddBoundary(oInline)
        Assert.Equal("multipart/related", TopType(oMessage))
        oMessage.AddAttachment(New Byte() {1, 2}, "a.bin")
        Assert.Equal("multipart/mixed", TopType(oMessage))
        Assert.Equal(4, Reloaded(oMessage).BoundaryList.Count)
        ' Removing the inline part leaves the attachment, so the layout stays multipart/mixed.
        oMessage.BoundaryList.Remove(oInline)
        Dim oMixed As MIMEMessage = Reloaded(oMessage)
        Assert.Equal("multipart/mixed", oMixed.ContentType)
        Assert.Equal({"a.bin"}, AttachmentNames(oMixed))
        Assert.Equal("Text", oMixed.GetTextBody())

        ' Only the headers change, and "preserve format" writes the body that was loaded.
        oMixed.SetRecipients("new@y.com")
        Dim oHeadersOnly As New MIMEMessage()
        ' SerialiseMessage(True) writes the new To header while the attachment still comes back
        ' from the loaded body.
        oHeadersOnly.Load(oMixed.SerialiseMessage(True))
        Assert.Equal("new@y.com", oHeadersOnly.ToRecipients.Items.Single().EMailAddress)
        Assert.Equal({"a.bin"}, AttachmentNames(oHeadersOnly))
        Dim oPreserved As New MIMEMessage()
        ' MIMEFormat 1 keeps the loaded body's format; the text and the attachment both survive.
        oPreserved.Load(oMixed.SerialiseMessage(False, 1))
        Assert.Equal("Text", oPreserved.GetTextBody())
        Assert.Equal({"a.bin"}, AttachmentNames(oPreserved))
    End Sub

    <Fact>
    Public Sub Serialise_LongTextIsWrappedAndUnchangedAfterReloads()
        ' 40 words of 5 characters joined by spaces make a 239-character line, then CRLF and "9.";
        ' serialised, every line must still be at most 76 characters.
        Dim sText As String = String.Join(" ", Enumerable.Repeat("Grüße", 40)) & vbCrLf & "9."
        Dim oMessage As New MIMEMessage("Long", "a@x.com", "b@y.com", sText, "<p>x</p>")
        Dim sSerialised As String = oMessage.SerialiseMessage()
        Assert.All(sSerialised.Split({vbCrLf}, StringSplitOptions.None), Sub(sLine) Assert.InRange(sLine.Length, 0, 76))
        ' Two rounds of reloading must give back the exact text, so the line splitting adds
        ' nothing that survives decoding.
        Dim oCopy As MIMEMessage = Reloaded(Reloaded(oMessage))
        Assert.Equal(sText, oCopy.GetTextBody())
        Assert.Equal(sText, oCopy.BoundaryList(0).DecodeContentAsString("utf-8"))
    End Sub

    <Fact>
    Public Sub ReplyAndForward_SetRecipientsSubjectAndQuoteTheOriginal()
        Dim oReply As MIMEMessage = PlainMessage()
        ' Reply uses the given body as it is and does not quote the original.
        Assert.True(oReply.Reply("alice@x.com", Nothing, "RE: Lunch", "Yes", "<p>Yes</p>"))
        Assert.Equal("RE: Lunch", oReply.Subject)
        Assert.Equal("alice@x.com", oReply.ToRecipients.Items.Single().EMailAddress)
        Assert.Equal("Yes", oReply.GetTextBody())

        Dim oSmartReply As MIMEMessage = PlainMessage()
        Assert.True(oSmartReply.SmartReply("alice@x.com", "", "RE: Lunch", "Yes"))
        Assert.Equal("RE: Lunch", oSmartReply.Subject)
        ' SmartReply puts the new text, a blank line and an "Original Message" block of the old
        ' headers above the old body; the address without a name appears bracketed in To.
        Assert.Equal(Eml("Yes", "", "----- Original Message -----", "From: Alice A [mailto:alice@x.com]", "To: <bob@y.com>",
                         "Sent: Mon, 1 Jun 2026 10:00:00 +0200", "Subject: Lunch", "", "Café at noon?"), oSmartReply.GetTextBody())

        Dim oForward As MIMEMessage = PlainMessage()
        Assert.True(oForward.Forward("dan@q.com", "erin@q.com", "FW: Lunch"))
        Assert.Equal("FW: Lunch", oForward.Subject)
        Assert.Equal("erin@q.com", oForward.CCRecipients.Items.Single().EMailAddress)
        Assert.Equal("Café at noon?", oForward.GetTextBody())

        Dim oSmartForward As MIMEMessage = PlainMessage()
        oSmartForward.AddAttachment(New Byte() {1}, "a.bin")
        Assert.True(oSmartForward.SmartForward("dan@q.com", "", "FW: Lunch", "See below", "<p>See below</p>"))
        Assert.Equal("FW: Lunch", oSmartForward.Subject)
        Assert.StartsWith("See below" & vbCrLf & vbCrLf & "----- Original Message -----", oSmartForward.GetTextBody())
        ' The HTML body ends with the quoted header block followed by the original text.
        Assert.EndsWith("Subject:</strong> Lunch<br /><br />" & vbCrLf & "Café at noon?", oSmartForward.GetHTMLBody())
        Assert.Equal({"a.bin"}, AttachmentNames(Reloaded(oSmartForward)))

        ' The HTML prefix wraps each label in strong, links the sender with mailto, escapes "&"
        ' and the To list's angle brackets, and ends Subject with two br tags.
        Assert.Equal(Eml("<br /><strong>----- Original Message -----</strong><br />",
                         "<strong>From:</strong> Alice [<a href=""mailto:a@x.com"">mailto:a@x.com]</a><br />",
                         "<strong>To:</strong> b@y.com, &lt;c@z.com&gt;<br />", "<strong>Cc:</strong> d@z.com<br />",
                         "<strong>Sent:</strong> today<br />", "<strong>Subject:</strong> Fish &amp; chips<br /><br />", ""),
                     MIMEMessage.GetReplyPrefix("HTML", "Alice", "a@x.com", "b@y.com, <c@z.com>", "d@z.com", "today", "Fish & chips"))
    End Sub

    <Fact>
    Public Sub ConvertIMGCIDToGetContent_PointsCidImagesAtTheContentPage()
        Dim oMessage As New MIMEMessage()
        ' Each cid: image source is pointed at getcontent.aspx with the id in CID, and the old
        ' value moves to originalsrc; other images are left alone.
        Assert.Equal("<p><img src=""getcontent.aspx?CID=img1@x"" originalsrc=""cid:img1@x""><img src=""http://x/y.png""></p>",
                     oMessage.ConvertIMGCIDToGetContent("<p><img src=""cid:img1@x""><img src=""http://x/y.png""></p>"))
        Assert.Equal("<p>no images</p>", oMessage.ConvertIMGCIDToGetContent("<p>no images</p>"))
    End Sub

    <Fact>
    Public Sub ReplyAndForward_MessageWithoutToCcOrBodies_DoNotThrow()
        Dim oSmartForward As MIMEMessage = PlainMessage()
        Assert.True(oSmartForward.SmartForward("dan@q.com", "erin@q.com", "FW: Lunch"))
        Assert.Equal("erin@q.com", oSmartForward.CCRecipients.Items.Single().EMailAddress)

        Dim oReply As MIMEMessage = PlainMessage()
        Assert.True(oReply.Reply("alice@x.com", "carol@z.com", "RE: Lunch"))
        Assert.Equal("carol@z.com", oReply.CCRecipients.Items.Single().EMailAddress)
        Assert.Equal("Café at noon?", oReply.GetTextBody())

        ' A message with only a Bcc, no To or Cc, is loaded afresh for each of the three calls,
        ' since each call changes it; every call must succeed and put the given address in To.
        For Each oAnswer As Func(Of MIMEMessage, Boolean) In {Function(oNoTo) oNoTo.Reply("a@x.com", "", "RE: N"), Function(oNoTo) oNoTo.SmartReply("a@x.com", "", "RE: N"), Function(oNoTo) oNoTo.SmartForward("a@x.com", "", "FW: N")}
            Dim oNoTo As MIMEMessage = Loaded("From: a@x.com", "Bcc: b@y.com", "Subject: N", "", "text")
            Assert.True(oAnswer(oNoTo))
            Assert.Equal("a@x.com", oNoTo.ToRecipients.Items.Single().EMailAddress)
        Next
    End Sub

    <Fact>
    Public Sub Serialise_KeepsTheBodyWhenPartsAreAddedToALoadedSinglePartMessage()
        ' Adding an attachment to a loaded single-part message makes it multipart without losing
        ' the body, and the HTML form is built from the text.
        Dim oAttached As MIMEMessage = PlainMessage()
        oAttached.AddAttachment(New Byte() {1, 2}, "a.bin")
        Dim oCopy As MIMEMessage = Reloaded(oAttached)
        Assert.Equal("Café at noon?", oCopy.GetTextBody())
        Assert.Equal("Café at noon?", oCopy.GetHTMLBody())
        Assert.Equal({"a.bin"}, AttachmentNames(oCopy))

        Dim oHTML As MIMEMessage = Loaded("Subject: H", "Content-Type: text/html; charset=utf-8", "Content-Transfer-Encoding: quoted-printable", "", "<p>Caf=C3=A9</p>")
        oHTML.AddAttachment(New Byte() {1, 2}, "a.bin")
        ' After serialising, the text form exists without conversion, so GetTextBody(False) gives
        ' "Café", where the HTML-only message above gave "".
        Assert.Equal("Café", Reloaded(oHTML).GetTextBody(False))

        Dim oBoth As MIMEMessage = PlainMessage()
        ' With True both forms are produced, so the reload is multipart/alternative and both
        ' bodies read "Tea at two?".
        oBoth.SetBodyText("Tea at two?", True)
        oCopy = Reloaded(oBoth)
        Assert.Equal("multipart/alternative", oCopy.ContentType)
        Assert.Equal("Tea at two?", oCopy.GetTextBody())
        Assert.Equal("Tea at two?", oCopy.GetHTMLBody())
    End Sub

    <Fact>
    Public Sub Load_StartsEachMessageAfresh()
        Dim oMessage As MIMEMessage = Loaded("From: a@x.com", "Subject: Scan", "Content-Type: application/pdf; name=""scan.pdf""",
                                            "Content-Transfer-Encoding: base64", "", "JVBERg==")
        Assert.Equal({"scan.pdf"}, AttachmentNames(oMessage))

        ' Loading again must reset content type, From, body and attachment list rather than merge
        ' with the previous message.
        oMessage.Load(Eml("Subject: Plain", "", "Just text"))
        Assert.Equal("text/plain", oMessage.ContentType)
        Assert.Null(oMessage.FromRecipient)
        Assert.Equal("Just text", oMessage.GetTextBody())
        Assert.Empty(AttachmentNames(oMessage))
        Assert.False(oMessage.HasAttachments())
    End Sub

    <Fact>
    Public Sub SetDate_WritesTheHoursAndMinutesOfTheOffset()
        ' TZ is saved and restored in Finally, and ClearCachedData follows each change so the
        ' local time zone is read again.
        Dim sZone As String = Environment.GetEnvironmentVariable("TZ")
        Try
            ' Asia/Kolkata is five and a half hours ahead of UTC, so the offset must be written as
            ' +0530, minutes included.
            Environment.SetEnvironmentVariable("TZ", "Asia/Kolkata")
            TimeZoneInfo.ClearCachedData()
            Dim oMessage As New MIMEMessage()
            oMessage.SetDate(New DateTime(2026, 6, 1, 10, 0, 0))
            Assert.Equal("Mon, 01 Jun 2026 10:00:00 +0530", oMessage.GetDateSent())
            ' With no argument the test expects the date already set to stay as it is.
            oMessage.SetDate()
            Assert.Equal("Mon, 01 Jun 2026 10:00:00 +0530", oMessage.GetDateSent())
        Finally
            Environment.SetEnvironmentVariable("TZ", sZone)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

End Class
