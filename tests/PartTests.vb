''' <summary>
''' Attachments, the transfer encodings and parts on their own.
''' </summary>
Public Class PartTests

    ' "Hello", then six 0x90 bytes (a literal 0x90 repeated by a run), then "AB", BinHex-encoded as a.txt.
    Private Const BinHexHello As String = """@%ZG(Kd!&4&@&4dG(Kd!*!&$3#3""NKPE'a[N!#3""N&#!*!%"

    ''' <summary>
    ''' Expected result of decoding BinHexHello, checked against both the part decoder and
    ''' DecodeBinHexStringToArray, so this table and the constant must change together.
    ''' </summary>
    Private Shared ReadOnly HelloAndRun As Byte() = {72, 101, 108, 108, 111, 144, 144, 144, 144, 144, 144, 65, 66}

    <Fact>
    Public Sub Attachments_AreListedNamedAndDecoded()
        Dim oMessage As New MIMEMessage()
        ' The test expects the message/rfc822 part to be named by its Subject plus this extension.
        oMessage.AttachmentExtension = ".eml"
        ' The parts are, in order, a text body, then uuencoded, BinHex, quoted-printable and three
        ' base64 parts, then an embedded message. The two parts named d.txt share a name, which
        ' the ContentCount check below relies on.
        oMessage.Load(Eml("From: a@x.com", "Subject: Files", "Content-Type: multipart/mixed; boundary=""B1""", "",
            "--B1", "Content-Type: text/plain", "", "See files.",
            "--B1", "Content-Type: application/octet-stream; name=""d.txt""", "Content-Transfer-Encoding: x-uuencode", "", "begin 644 d.txt", "%2&5L;&\`", "`", "end",
            "--B1", "Content-Type: application/mac-binhex40; name=""a.txt""", "", "(This file must be converted with BinHex 4.0)", ":" & BinHexHello & ":",
            "--B1", "Content-Type: application/octet-stream", "Content-Disposition: attachment; filename*=utf-8''na%C3%AFve.txt", "Content-Transfer-Encoding: quoted-printable", "", "x=3Dy",
            "--B1", "Content-Type: application/octet-stream", "Content-Disposition: attachment; filename=""=?utf-8?Q?r=C3=A9sum=C3=A9.txt?=""", "Content-Transfer-Encoding: base64", "", "SGk=",
            "--B1", "Content-Type: application/octet-stream; name=""d.txt""", "Content-Transfer-Encoding: base64", "", "SGk=",
            "--B1", "Content-Type: application/octet-stream", "Content-Disposition: attachment", "Content-Transfer-Encoding: base64", "", "SGk=",
            "--B1", "Content-Type: message/rfc822", "", "Subject: Inner note", "From: c@z.com", "", "inner body",
            "--B1--", ""))

        Assert.True(oMessage.HasAttachments())
        Dim oRows As DataRow() = oMessage.ListAttachments().Rows.Cast(Of DataRow)().ToArray()
        ' The text body is not listed. Names come from the Content-Type name, from the RFC 2231
        ' filename* percent-decoded as UTF-8, or raw from a quoted encoded word, and the part with
        ' no name at all gets ATT00001.dat.
        Assert.Equal({"d.txt", "a.txt", "naïve.txt", "=?utf-8?Q?r=C3=A9sum=C3=A9.txt?=", "d.txt", "ATT00001.dat", "Inner note.eml"}, oRows.Select(Function(oRow) CStr(oRow("ContentDepositionFileName"))))
        ' The encoded-word filename stays raw in the disposition column but is expected decoded
        ' here, even though that part's Content-Type carries no name.
        Assert.Equal("résumé.txt", oRows(3)("ContentTypeName"))
        ' The fifth row reads 2 because it is the second part named d.txt, while every other name
        ' occurs once.
        Assert.Equal({"1", "1", "1", "1", "2", "1", "1"}, oRows.Select(Function(oRow) CStr(oRow("ContentCount"))))
        Dim oUIDs As String() = oRows.Select(Function(oRow) CStr(oRow("ContentUID"))).ToArray()
        ' Each attachment must have its own UID, and none may be the empty GUID.
        Assert.Equal(oUIDs.Length, oUIDs.Distinct().Count())
        Assert.DoesNotContain(Guid.Empty.ToString(), oUIDs)

        Dim oParts As MIMEBoundaryList = oMessage.BoundaryList
        ' BoundaryList keeps the text body at index 0, so the attachments follow from 1 in
        ' document order; this first one is uuencoded.
        Assert.Equal(Text.Encoding.ASCII.GetBytes("Hello"), oParts(1).DecodeContent())
        ' BinHex run expansion must yield six copies of the repeated byte before the trailing two.
        Assert.Equal(HelloAndRun, oParts(2).DecodeContent())
        ' Only the ASCII prefix is compared, because the bytes after it are not ASCII.
        Assert.StartsWith("Hello", oParts(2).DecodeContentAsString())
        ' =3D decodes to the equals sign, and this part names no charset.
        Assert.Equal(Text.Encoding.ASCII.GetBytes("x=y"), oParts(3).DecodeContentToUTF8())
        Assert.Equal("Hi", oParts(4).DecodeContentAsString())
        ' The body is returned without the CRLF that comes before the next delimiter.
        Assert.Equal("See files.", oMessage.GetTextBody())
    End Sub

    <Fact>
    Public Sub MIMEEncoding_EncodesHeadersAndDecodesUUAndBinHex()
        Dim oEncoding As New MIMEEncoding()
        ' Q encoding turns é into its UTF-8 bytes =C3=A9 and a space into _, and escapes ?, _ and
        ' = as =3F, =5F and =3D so they cannot be read as syntax.
        Assert.Equal("=?utf-8?Q?Caf=C3=A9_=3F_=5F_=3D?=", oEncoding.EncodeMIMEHeader("Café ? _ =", "utf-8"))
        ' With an empty charset, this ASCII value comes back unchanged.
        Assert.Equal("plain", oEncoding.EncodeMIMEHeader("plain", ""))
        ' Text that already is an encoded word is not encoded again.
        Assert.Equal("=?x?Q?a?=", oEncoding.EncodeMIMEHeader("=?x?Q?a?=", "utf-8"))
        ' HeaderItem.DecodeMIMEHeader must undo EncodeMIMEHeader exactly.
        Assert.Equal("Café ? _ =", New HeaderItem().DecodeMIMEHeader(oEncoding.EncodeMIMEHeader("Café ? _ =", "utf-8"), ""))

        ' ISO-8859-1 maps each char from 0 to 255 to the byte of the same value, so the decoded
        ' strings can be compared byte for byte.
        Dim oLatin1 As Text.Encoding = Text.Encoding.GetEncoding("iso-8859-1")
        Assert.Equal(New Byte() {&H41, &H63, &HA9}, oLatin1.GetBytes(MIMEEncoding.UUDecode("06.I".ToCharArray(), 3)))
        ' Each _ is 95, and minus 32 gives 63, six set bits. Four of them make 24 set bits, or
        ' three 0xFF bytes, of which the count 2 keeps two.
        Assert.Equal(New Byte() {255, 255}, oLatin1.GetBytes(MIMEEncoding.UUDecode("____".ToCharArray(), 2)))
        Assert.Equal(New Byte() {&H41, &H63, &HA9}, oLatin1.GetBytes(MIMEEncoding.UUDecodeString("06.I", 3)))
        ' Eight characters carry six bytes, and this variant returns the bytes directly instead of
        ' a string.
        Assert.Equal(New Byte() {&H41, &H63, &HA9, 255, 255, 255}, MIMEEncoding.UUDecodeStringToArray("06.I____", 6))

        ' Given the whole text and its length, the array decoder expands runs.
        Assert.Equal(HelloAndRun, MIMEEncoding.DecodeBinHexStringToArray(BinHexHello, BinHexHello.Length))
        ' Three 0x90 bytes (90 00 90 03) after none, one and two other bytes, so that the run
        ' falls in each of the three places of a 4-character group.
        For Each sRun As String() In {({"", """@%ZG(Kd!&4&@&4dG(Kd!*!&!`#3""T!!N!-!N!3"}),
                                      ({"A", """@%ZG(Kd!&4&@&4dG(Kd!*!&""!#3""N'3!*!$!*!%"}),
                                      ({"AB", """@%ZG(Kd!&4&@&4dG(Kd!*!&""3#3""N&#N!#3!`#3""!"})}
            ' Each case expects its literal prefix followed by exactly three 0x90 bytes.
            Assert.Equal(Text.Encoding.ASCII.GetBytes(sRun(0)).Concat({144, 144, 144}), MIMEEncoding.DecodeBinHexStringToArray(sRun(1), sRun(1).Length))
        Next
        ' DecodeBinHexString does not expand runs, so it is given text written without them.
        Const BinHexNoRuns As String = """Q&L,R4iG!""849K8G(4iG!!!!!!!!`!!!!!!!%KT)3!!!!!"
        Assert.Equal("Hi!", oEncoding.DecodeBinHexString(BinHexNoRuns, BinHexNoRuns.Length))
        ' A CRLF inserted mid-text is skipped, and the length passed includes its two characters.
        Assert.Equal("Hi!", oEncoding.DecodeBinHexString(BinHexNoRuns.Insert(20, vbCrLf), BinHexNoRuns.Length + 2))
    End Sub

    ''' <summary>
    ''' A multipart/mixed holding a multipart/alternative and a base64 GIF. The plain part ends in a
    ''' blank line before its delimiter, while the HTML part does not.
    ''' </summary>
    Private Const Nested As String = "Subject: N" & vbCrLf & "Content-Type: multipart/mixed; boundary=""M""" & vbCrLf & vbCrLf &
        "--M" & vbCrLf & "Content-Type: multipart/alternative; boundary=""A""" & vbCrLf & vbCrLf &
        "--A" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "plain" & vbCrLf & vbCrLf &
        "--A" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf & "<b>html</b>" & vbCrLf & "--A--" & vbCrLf & vbCrLf &
        "--M" & vbCrLf & "Content-Type: image/gif; name=""p.gif""" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & "R0lG" & vbCrLf & "--M--" & vbCrLf

    <Fact>
    Public Sub MIMEBoundaryList_NumbersKeepsContainersAndFilters()
        Dim oTop As New MIMEBoundary()
        Dim iPosition As Integer = 0
        ' Reads the top header block and moves iPosition past it. The test then parses the headers
        ' and boundary elements so oTop is ready before the list reads the body.
        oTop.GetHeaderBlock(Nested, iPosition)
        oTop.DeserialiseHeaders()
        oTop.GetBoundaryElements()

        Dim oList As New MIMEBoundaryList()
        Dim iLastUID As Integer = 0
        ' iLastUID is passed by reference and ends at the number of the last part found.
        oList.GetBoundaryList(Nested, iPosition, oTop, iLastUID, True)
        Assert.Equal(4, iLastUID)
        ' The nested multipart/alternative is listed as a part with empty content. The blank line
        ' after plain stays in that part's content, but the CRLF just before a delimiter does not.
        Assert.Equal({"1:multipart/alternative:", "2:text/plain:plain" & vbCrLf, "3:text/html:<b>html</b>", "4:image/gif:R0lG"},
                     oList.Select(Function(oPart) oPart.BoundaryIndex & ":" & oPart.ContentType & ":" & oPart.BoundaryContent))
        ' Matching ignores case, and AttachmentsOnly finds the named GIF.
        Assert.Equal("p.gif", oList.GetBoundaryByContentType("IMAGE/", MIMEBoundaryList.MIMEBoundaryTypeFilter.AttachmentsOnly).GetDisplayName())
        ' With the default filter, the search for the GIF returns nothing.
        Assert.Null(oList.GetBoundaryByContentType("image/"))
        ' A fragment of the content type is enough to match.
        Assert.Equal("text/html", oList.GetBoundaryByContentType("html", MIMEBoundaryList.MIMEBoundaryTypeFilter.ExcludeAttachments).ContentType)
        Assert.Null(oList.GetBoundaryByContentType("text/html", MIMEBoundaryList.MIMEBoundaryTypeFilter.AttachmentsOnly))
        Assert.True(oList.HasAttachments())

        Dim oParsed As New MIMEBoundaryList()
        ' The first run advanced iPosition, so it is reset and the header block is read again.
        iPosition = 0
        oTop.GetHeaderBlock(Nested, iPosition)
        oParsed.Parse(Nested, iPosition, oTop)
        ' Parse yields three parts, one fewer than GetBoundaryList, and leaves every BoundaryIndex
        ' at 0.
        Assert.Equal({0, 0, 0}, oParsed.Select(Function(oPart) oPart.BoundaryIndex))
    End Sub

    <Fact>
    Public Sub MIMEBoundary_BuildsAndSerialisesAPart()
        ' The arguments are the content type, raw bytes, transfer encoding, charset, disposition
        ' filename and Content-Type name.
        Dim oPart As New MIMEBoundary("application/pdf", New Byte() {1, 2, 3}, "base64", Nothing, "x.pdf", "X doc.pdf")
        ' Parameters are folded onto tab-indented lines, and the three bytes base64-encode to
        ' AQID.
        Assert.Equal(Eml("Content-Type: application/pdf;", vbTab & "name=""X doc.pdf""", "Content-Transfer-Encoding: base64",
                         "Content-Disposition: attachment;", vbTab & "filename=""x.pdf""", "", "AQID"), oPart.Serialise())
        Assert.True(oPart.IsAttachment())
        Assert.Equal("X doc.pdf", oPart.GetDisplayName())
        ' The size is the three raw bytes, not the four base64 characters.
        Assert.Equal(3, oPart.GetSize())

        Dim oText As New MIMEBoundary("text/plain", Text.Encoding.UTF8.GetBytes("Grüße"), "quoted-printable", "utf-8")
        ' ü and ß are two UTF-8 bytes each, so each becomes two escapes.
        Assert.Equal("Gr=C3=BC=C3=9Fe", oText.BoundaryContent)
        Assert.False(oText.IsAttachment())
        ' A part that is not an attachment has an empty display name.
        Assert.Equal("", oText.GetDisplayName())
        Assert.Equal("Grüße", oText.GetContent("text"))
        ' Here the size is the 15 characters of the encoded text, not the 7 UTF-8 bytes.
        Assert.Equal(15, oText.GetSize())

        Dim o8Bit As New MIMEBoundary("text/plain", Text.Encoding.UTF8.GetBytes("Grüße"), "8bit", "utf-8")
        ' 8bit content is kept as given, and DecodeContent returns the bytes unchanged.
        Assert.Equal("8bit", o8Bit.ContentTransferEncoding)
        Assert.Equal(Text.Encoding.UTF8.GetBytes("Grüße"), o8Bit.DecodeContent())
    End Sub

    <Fact>
    Public Sub LoadAndSerialise_AddNoBlankLinesToParts()
        Dim oMessage As New MIMEMessage()
        oMessage.Load(Nested)
        ' The trailing CRLF is the blank line kept from the plain part.
        Assert.Equal("plain" & vbCrLf, oMessage.GetTextBody())
        ' Three rounds of serialising and loading must not add blank lines to any part.
        For iRound As Integer = 1 To 3
            oMessage = Reloaded(oMessage)
        Next
        Assert.Equal("plain" & vbCrLf, oMessage.GetTextBody())
        Assert.Equal("R0lG", oMessage.BoundaryList.Single(Function(oPart) oPart.ContentType = "image/gif").BoundaryContent)
    End Sub

End Class
