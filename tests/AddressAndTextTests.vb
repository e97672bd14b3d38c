''' <summary>
''' Addresses, headers and the text helpers.
''' </summary>
Public Class AddressAndTextTests

    <Fact>
    Public Sub Recipient_ResolvesRendersAndSerialises()
        ' The quotes around "Smith, Bob" are removed from DisplayName, but Serialise(True) must
        ' restore them because the name holds a comma.
        Dim oRecipient As New Recipient("""Smith, Bob"" <bob@x.com>")
        Assert.Equal("Smith, Bob", oRecipient.DisplayName)
        Assert.Equal("bob@x.com", oRecipient.EMailAddress)
        Assert.Equal("""Smith, Bob"" &lt;bob@x.com&gt;", oRecipient.Render())
        Assert.Equal("bob@x.com", oRecipient.Render(Recipient.RecipientAddressFormat.EmailAddressOnly))
        Assert.Equal("Smith, Bob", oRecipient.Render(Recipient.RecipientAddressFormat.RawAliasOnly))
        Assert.Equal("Smith, Bob <bob@x.com>", oRecipient.Serialise())
        Assert.Equal("""Smith, Bob"" <bob@x.com>", oRecipient.Serialise(True))
        ' Repeating the call and rereading DisplayName checks that quoting on output never changes
        ' the stored name.
        Assert.Equal("""Smith, Bob"" <bob@x.com>", oRecipient.Serialise(True))
        Assert.Equal("Smith, Bob", oRecipient.DisplayName)

        ' The alias arrives as a Q word; RawEmailAddress ignores it, while CalculatedAliasOnly
        ' with True decodes it.
        Dim oEncoded As New Recipient("jm@x.de", "=?utf-8?Q?J=C3=B6rg?=")
        Assert.Equal("jm@x.de", oEncoded.Render(Recipient.RecipientAddressFormat.RawEmailAddress))
        Assert.Equal("Jörg", oEncoded.Render(Recipient.RecipientAddressFormat.CalculatedAliasOnly, True))
        ' A non-ASCII alias is written as one utf-8 Q word: ö is =C3=B6, Ü is =C3=9C, and the
        ' space between them becomes "_".
        Assert.Equal("=?utf-8?Q?J=C3=B6rg_=C3=9C?= <u@x.de>", New Recipient("u@x.de", "Jörg Ü").Serialise(True))
        Assert.Equal("""Bob @ Home"" <b@x.com>", New Recipient("b@x.com", """Bob @ Home""").Serialise(True))

        ' Without a display name the calculated alias falls back to the address, and
        ' Serialise(True) writes only the bracketed address.
        Dim oNoName As New Recipient("bob@x.com", Nothing)
        Assert.Equal("&lt;bob@x.com&gt;", oNoName.Render())
        Assert.Equal("bob@x.com", oNoName.Render(Recipient.RecipientAddressFormat.CalculatedAliasOnly))
        Assert.Equal("<bob@x.com>", oNoName.Serialise(True))

        ' An address with a doubled "@" is still split into name and address rather than rejected.
        Dim oRefused As New Recipient("Bob <bob@@x>")
        Assert.Equal("Bob", oRefused.DisplayName)
        Assert.Equal("bob@@x", oRefused.EMailAddress)
    End Sub

    <Fact>
    Public Sub MIMERecipients_ParsesQuotedCommasWrapsAndFormatsLists()
        ' Semicolons and commas both separate addresses, but the comma inside the quoted name does
        ' not.
        Dim oList As New MIMERecipients("""Doe, J"" <j@z.com>; a@b.com, c@d.com")
        Assert.Equal({"j@z.com", "a@b.com", "c@d.com"}, oList.Items.Select(Function(oRecipient) oRecipient.EMailAddress))
        Assert.Equal("""Doe, J"" &lt;j@z.com&gt;, &lt;a@b.com&gt;", oList.Render(, 2))
        ' SplitAddresses replaces each separator outside quotes with a tab and keeps the space
        ' after it; ParseAddressList returns the trimmed pieces.
        Assert.Equal("""x,y"" <a@b>" & vbTab & " c@d", MIMERecipients.SplitAddresses("""x,y"" <a@b>, c@d"))
        Assert.Equal({"""x,y"" <a@b>", "c@d"}, MIMERecipients.ParseAddressList("""x,y"" <a@b>, c@d"))

        Dim oLong As New MIMERecipients()
        For iUser As Integer = 1 To 8
            oLong.AppendAddresses("""User " & iUser & """ <user" & iUser & "@example.com>")
        Next
        Dim sSerialised As String = oLong.Serialise()
        ' Eight recipients fold into four lines, so splitting on CRLF plus tab gives three fold
        ' points, and no line exceeds 80 characters.
        Assert.Equal(3, sSerialised.Split({vbCrLf & vbTab}, StringSplitOptions.None).Length - 1)
        Assert.All(sSerialised.Split({vbCrLf}, StringSplitOptions.None), Sub(sLine) Assert.InRange(sLine.Length, 0, 80))
        ' Unfolding must leave eight comma-separated entries, no empty entry between them and no
        ' CRLF.
        Dim sNormal As String = MIMERecipients.FormatAddressListAsNormal(sSerialised)
        Assert.Equal(8, sNormal.Split(","c).Length)
        Assert.DoesNotContain(",,", sNormal.Replace(" ", ""))
        Assert.DoesNotContain(vbCrLf, sNormal)
        Assert.Equal(sNormal.Replace("<", "&lt;").Replace(">", "&gt;"), MIMERecipients.FormatAddressListAsHTML(sSerialised))
        ' Both formatters turn a tab separator into a comma; only the HTML form escapes the angle
        ' brackets.
        Assert.Equal("a &lt;a@b&gt;,c", MIMERecipients.FormatAddressListAsHTML("a <a@b>" & vbTab & "c"))
        Assert.Equal("a <a@b>,c", MIMERecipients.FormatAddressListAsNormal("a &lt;a@b&gt;" & vbTab & "c"))
    End Sub

    <Fact>
    Public Sub HeaderItem_ReadsFoldsAndDecodesHeaders()
        Assert.Equal("x", HeaderItem.GetSubString("a[x]b", "[", "]"))
        ' GetListItem counts from 1: item 2 of "a,b,c" is "b", and item 4, past the end, is "".
        Assert.Equal("b", HeaderItem.GetListItem("a,b,c", ",", 2))
        Assert.Equal("", HeaderItem.GetListItem("a,b,c", ",", 4))
        ' The value comes back trimmed, unquoted, without a trailing CRLF and unaffected by later
        ' attributes.
        Assert.Equal("iso-8859-1", HeaderItem.GetHeaderAttribute("text/html;charset= iso-8859-1", "charset"))
        Assert.Equal("utf-8", HeaderItem.GetHeaderAttribute("text/plain; charset=""utf-8""; format=flowed", "charset"))
        Assert.Equal("utf-8", HeaderItem.GetHeaderAttribute("text/plain; charset=utf-8" & vbCrLf, "charset"))
        ' The header is 9 + 30×4 + 29 = 158 characters; it must fold into lines of 1 to 78, and
        ' removing the CRLFs must restore it exactly, so folding adds nothing but CRLFs.
        Dim sFolded As String = HeaderItem.FormatHeader("Subject: " & String.Join(" ", Enumerable.Repeat("word", 30)))
        Assert.All(sFolded.Split({vbCrLf}, StringSplitOptions.None), Sub(sLine) Assert.InRange(sLine.Length, 1, 78))
        Assert.Equal("Subject: " & String.Join(" ", Enumerable.Repeat("word", 30)), sFolded.Replace(vbCrLf, ""))

        Dim sCharset As String = ""
        ' Text around the encoded word, "?" included, is kept, and sCharset receives the charset
        ' of the decoded word.
        Assert.Equal("Re: Why? café", New HeaderItem().DecodeMIMEHeader("Re: Why? =?iso-8859-1?Q?caf=E9?=", sCharset))
        Assert.Equal("iso-8859-1", sCharset)
        Assert.Equal("Café and naïve", New HeaderItem().DecodeMIMEHeader("=?iso-8859-1?B?Q2Fm6Q==?= and =?utf-8?Q?na=C3=AFve?=", sCharset))
        Assert.Equal("utf-8", sCharset)
        Assert.Equal("plain text", New HeaderItem().DecodeMIMEHeader("plain text", sCharset))
        ' Whitespace between two adjacent encoded words is dropped, while "_" inside a word
        ' becomes a space.
        Assert.Equal("café au lait, hot", New HeaderItem().DecodeMIMEHeader("=?utf-8?Q?caf=C3=A9?= =?utf-8?Q?_au_lait?=, hot", sCharset))
        Assert.Equal("Hi there", New HeaderItem().DecodeMIMEHeader("=?x-unknown?B?SGk=?= there", sCharset))
    End Sub

    <Fact>
    Public Sub PartHeaders_SetGetDeleteAndAttributeLists()
        ' In Q encoding ü is =C3=BC and ß is =C3=9F; the stored value stays encoded until it is
        ' read with HeaderMIME.
        Dim oPart As New MIMEBoundary()
        Assert.True(oPart.SetHeaderValue("Subject", "Grüße", True, HeaderItem.EncodingType.HeaderMIME))
        Assert.Equal("=?utf-8?Q?Gr=C3=BC=C3=9Fe?=", oPart.GetHeaderValue("subject"))
        Assert.Equal("Grüße", oPart.GetHeaderValue("SUBJECT", HeaderItem.EncodingType.HeaderMIME))
        Assert.False(oPart.SetHeaderValue("X-New", "1", False))
        oPart.SetHeaderValue("Received", "one")
        ' Added directly, since SetHeaderValue would overwrite the first Received; the whole-list
        ' read then joins both values with CRLF.
        oPart.HeaderValues.Add(New HeaderItem("Received", "two"))
        Assert.Equal("one" & vbCrLf & "two", oPart.GetHeaderValue("received", , True))
        Assert.True(oPart.HeaderExists("RECEIVED"))
        ' Every Received header is removed at once, so the second delete finds none and returns
        ' False.
        Assert.True(oPart.DeleteHeader("received"))
        Assert.False(oPart.HeaderExists("Received"))
        Assert.False(oPart.DeleteHeader("Received"))

        ' The leading value gets an empty name, and the semicolon inside the quoted filename does
        ' not split it.
        Dim oAttributes As HeadersCollection = MIMEBoundary.GetHeaderAttributeList("attachment; filename=""a;b.txt""; size=3")
        Assert.Equal({"", "filename", "size"}, oAttributes.Select(Function(oItem) oItem.HeaderName))
        Assert.Equal({"attachment", "a;b.txt", "3"}, oAttributes.Select(Function(oItem) oItem.HeaderValue))
        Assert.Equal("summer.gif", oPart.GetMultipartAttribute(MIMEBoundary.GetHeaderAttributeList("image/gif; name*0=""sum""; name*1=""mer.gif"""), "name"))
        ' The charset precedes the two quotes of an extended value; %E9 read as iso-8859-1 is é.
        Assert.Equal("café.bin", oPart.GetMultipartAttribute(MIMEBoundary.GetHeaderAttributeList("x; filename*=iso-8859-1''caf%E9.bin"), "filename"))
        ' Percent escapes are decoded, but "+" stays a literal plus rather than becoming a space.
        Assert.Equal("Bob's C++ notes.txt", oPart.GetMultipartAttribute(MIMEBoundary.GetHeaderAttributeList("x; filename*=utf-8''Bob%27s%20C++%20notes.txt"), "filename"))
        ' Only the first encoded segment names the charset, and the decoded segments join into one
        ' name.
        Assert.Equal("Bob's notes.txt", oPart.GetMultipartAttribute(MIMEBoundary.GetHeaderAttributeList("x; filename*0*=utf-8''Bob%27s%20; filename*1*=notes.txt"), "filename"))
        Assert.Equal("Bob's notes.txt", oPart.GetMultipartAttribute(MIMEBoundary.GetHeaderAttributeList("x; name*0=""Bob's ""; name*1=""notes.txt"""), "name"))
        Assert.Equal("résumé.txt", oPart.GetMultipartAttribute(MIMEBoundary.GetHeaderAttributeList("x; name=""=?utf-8?Q?r=C3=A9sum=C3=A9.txt?="""), "name"))
    End Sub

    <Fact>
    Public Sub SetContentFileName_AddsTheDownloadHeaderForTheBrowser()
        ' In-memory request, response and server objects need no web server; only the browser name
        ' changes between the two cases.
        Dim oRequest As New HttpRequest("a.aspx", "http://localhost/a.aspx", "")
        Dim oResponse As New HttpResponse(New IO.StringWriter())
        Dim oCapabilities As New HttpBrowserCapabilities()
        oCapabilities.Capabilities = New Hashtable From {{"browser", "IE"}}
        oRequest.Browser = oCapabilities
        Dim oServer As HttpServerUtility = New HttpContext(oRequest, oResponse).Server

        Assert.True(MIMEUtility.SetContentFileName("naïve file.txt", oResponse, oRequest, oServer, "utf-8"))
        ' For IE the name is URL-encoded from its utf-8 bytes, with lower-case hex and %20 for the
        ' space.
        Assert.Equal("attachment; filename=""na%c3%afve%20file.txt""", oResponse.Headers("Content-Disposition"))

        oCapabilities = New HttpBrowserCapabilities()
        oCapabilities.Capabilities = New Hashtable From {{"browser", "Firefox"}}
        oRequest.Browser = oCapabilities
        ' A fresh response keeps the first Content-Disposition header from carrying over; other
        ' browsers get the name unencoded.
        oResponse = New HttpResponse(New IO.StringWriter())
        Assert.True(MIMEUtility.SetContentFileName("naïve file.txt", oResponse, oRequest, oServer, "utf-8"))
        Assert.Equal("attachment; filename=""naïve file.txt""", oResponse.Headers("Content-Disposition"))
    End Sub

    <Fact>
    Public Sub ConvertHTMLToText_OneLinePerBlockWithEntitiesDecoded()
        ' The style text is left out, each li, p, div and br starts a line, the CRLF inside the
        ' paragraph becomes a space, and &nbsp; becomes U+00A0 rather than a plain space.
        Dim sHTML As String = "<html><head><style>p {}</style></head><body><ul><li>one</li><li>two</li><li>three</li></ul>" &
            "<p>Fish &amp; Chips&nbsp;&pound;5 that" & vbCrLf & "was</p>line<br>break<div>a</div><div>b</div><div>c</div><div>d</div></body></html>"
        Assert.Equal(Join({"one", "two", "three", "Fish & Chips" & ChrW(160) & "£5 that was", "line", "break", "a", "b", "c", "d"}, vbCrLf),
                     MIMEUtility.ConvertHTMLToText(sHTML, True))
        ' With False the output stays HTML: blocks are joined by <br> and entities stay escaped.
        Assert.Equal("a<br>b<br>&lt;x&gt;", MIMEUtility.ConvertHTMLToText("<div>a</div><div>b</div><div>&lt;x&gt;</div>", False))
    End Sub

    <Fact>
    Public Sub TextHelpers()
        Assert.Equal("inside", MIMEUtility.GetBodyFromHTMLDocument("<html><BODY class=x>inside</body></html>"))
        Assert.Equal("<p>no body</p>", MIMEUtility.GetBodyFromHTMLDocument("<p>no body</p>"))
        Assert.Equal("café", MIMEUtility.ConvertCharsetToUTF8("café", "utf-8"))
        ' "Ã©" is the utf-8 bytes of é read as iso-8859-1; reinterpreting them restores é.
        Assert.Equal("é", MIMEUtility.ConvertEncodingToUTF8("Ã©", Text.Encoding.GetEncoding("iso-8859-1")))
        ' The name matches case-insensitively, the value is trimmed, and only the header block
        ' before the first blank line is searched.
        Assert.Equal("Hi there", MIMEUtility.GetSubjectFromMessage(Eml("From: a@x.com", "SUBJECT: Hi there ", "", "Subject: not this")))
        Assert.Equal("First", MIMEUtility.GetSubjectFromMessage(Eml("Subject: First", "From: a@x.com", "", "body")))
        Assert.Equal("", MIMEUtility.GetSubjectFromMessage(Eml("From: a@x.com", "", "Subject: in the body")))
        Assert.Equal("", MIMEUtility.GetSubjectFromMessage(""))
        ' The forward prefix is dropped and each "/", ":" and "?" becomes "_".
        Assert.Equal("a_b_c_", MIMEUtility.ValidateSubjectAsFilename("Fwd: a/b:c?"))
    End Sub

End Class
