' Holds one e-mail message as a MIMEBoundary plus a list of child parts and To, CC and BCC
' recipient lists. Load stores raw text in Content. Parse then splits off the headers, copies
' subject and addresses into fields through UpdateFields, and either hands a multipart body to
' BoundaryList.Parse or keeps a single body on this object. SetBodyText, SetBodyHTML and
' AddAttachment edit or add parts, and AddBoundary first moves a single-part body into the list.
' SerialiseMessage writes addresses back into headers, fills Date and Message-Id, and picks a
' layout from counts of attachment and Content-ID parts.
Imports System.Text
Imports System.IO

<CLSCompliant(True)> _
Public Class MIMEMessage
    Inherits MIMEBoundary
    Implements IDisposable

    ''' <summary>
    ''' Raw MIME text from the last Load or SetContent. Parse reads it and GetSourceMIME returns it.
    ''' GetBoundaryBodySection and the preserve-format branch of SerialiseMessage copy the body
    ''' straight from it, so edits made to parts after loading are not seen there. Clear leaves it
    ''' untouched. A file Load that cannot find the file, or a failed headers-only read, empties it.
    ''' </summary>
    Private Content As String

    ''' <summary>
    ''' Child parts of the message. While it is empty the message is single-part and its body sits
    ''' in the fields inherited from MIMEBoundary. SerialiseMessage chooses its layout from the
    ''' count held here.
    ''' </summary>
    Public BoundaryList As MIMEBoundaryList = New MIMEBoundaryList

    ''' <summary>
    ''' Returns this same object, not a copy.
    ''' </summary>
    Public Function GetInstance() As MIMEMessage
        Return Me
    End Function

    ''' <summary>
    ''' Set by the Load overloads and read through IsLoaded; Close resets it. Load from a string
    ''' sets it before parsing and never clears it.
    ''' </summary>
    Private _IsLoaded As Boolean = False

    ''' <summary>
    ''' Written to the From header by UpdateRecipients only when set. SmartForward and SmartReply
    ''' read its members without a Nothing check, so it must be set before they are called.
    ''' </summary>
    Public FromRecipient As Recipient

    ''' <summary>
    ''' Set by each Load overload. When True, Parse treats the whole of Content as the header block
    ''' and the body stays empty.
    ''' </summary>
    Private HeadersOnly As Boolean
    ''' <summary>
    ''' Each list may be Nothing. UpdateRecipients deletes the matching header both when a list is
    ''' Nothing and when it serialises to an empty string.
    ''' </summary>
    Public ToRecipients As MIMERecipients
    Public CCRecipients As MIMERecipients
    Public BCCRecipients As MIMERecipients

    ''' <summary>
    ''' Created on first use by GetRandom and then kept, so all boundary ids and message ids for
    ''' this object come from one sequence. Generators created in the same clock tick get the same
    ''' seed and would repeat the same numbers.
    ''' </summary>
    Private objRandom As Random = Nothing

    Private m_OwnerDomainName As String

    ''' <summary>
    ''' Domain used by GetMessageId only when the From address is empty or missing.
    ''' </summary>
    Public Property OwnerDomainName() As String
        Get
            Return m_OwnerDomainName
        End Get
        Set(ByVal value As String)
            m_OwnerDomainName = value
        End Set
    End Property

    Private _AttachmentExtension As String = ""

    ''' <summary>
    ''' The setter also pushes the value to BoundaryList. AddBoundary copies it onto each part it
    ''' adds, and AddAttachmentBoundary appends it to names made from embedded message subjects.
    ''' </summary>
    Public Property AttachmentExtension() As String
        Get
            Return _AttachmentExtension
        End Get
        Set(ByVal value As String)
            _AttachmentExtension = value
            BoundaryList.AttachmentExtension = _AttachmentExtension
        End Set
    End Property

    ''' <summary>
    ''' File path last used by Save or by the file Load. GetLastWriteTimeUtc reads the file time
    ''' from it. Save sets it before writing, so it changes even when the write fails.
    ''' </summary>
    Public MessagePath As String = ""


    Public Function IsLoaded() As Boolean
        Return _IsLoaded
    End Function

    ''' <summary>
    ''' Filled by the file Load overload on failure. Save and Load from a string leave it alone, so
    ''' a value here may come from an earlier call.
    ''' </summary>
    Public LastError As Exception = Nothing
    ''' <summary>
    ''' Unlike the Subject setter, an empty value is ignored rather than deleting the header, and
    ''' the charset for the encoded header can be chosen.
    ''' </summary>
    Public Sub SetSubject(ByVal value As String, ByVal Optional sCharSet As String = "utf-8")
        If Not String.IsNullOrEmpty(value) Then
            SetHeaderValue("Subject", value, True, HeaderItem.EncodingType.HeaderMIME, sCharSet)
        End If
    End Sub

    ''' <summary>
    ''' Both directions pass HeaderMIME as the encoding type. The setter always uses utf-8 and
    ''' deletes the header for an empty or Nothing value.
    ''' </summary>
    Public Property Subject() As String
        Get
            Return GetHeaderValue("Subject", HeaderItem.EncodingType.HeaderMIME)
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                SetHeaderValue("Subject", value, True, HeaderItem.EncodingType.HeaderMIME, "utf-8")
            Else
                DeleteHeader("Subject")
            End If

        End Set
    End Property

    Private Function GetRandom() As Random
        ' Ticks is a Long, and Mod Int32.MaxValue keeps the seed between 0 and Int32.MaxValue - 1,
        ' so CInt cannot overflow.
        If (objRandom Is Nothing) Then objRandom = New Random(CInt(DateTime.Now.Ticks Mod Int32.MaxValue))
        Return objRandom
    End Function

    ''' <summary>
    ''' AttachmentExtension is still the empty string here, so the list starts with the same empty
    ''' value.
    ''' </summary>
    Public Sub New()
        BoundaryList.AttachmentExtension = Me.AttachmentExtension
    End Sub

    ''' <summary>
    ''' Returns the Date header text as stored, unparsed. The reply helpers put it straight into the
    ''' quoted prefix.
    ''' </summary>
    Public Function GetDateSent() As String
        Dim sDateTime As String = String.Empty

        sDateTime = GetHeaderValue("Date")
        Return sDateTime
    End Function

    Public Function GetSourceMIME() As String
        Return Me.Content
    End Function


    ''' <summary>
    ''' On a new object ContentType is empty, so SetBodyText and SetBodyHTML each add their own
    ''' part, and the message ends up with a text part followed by an HTML part. UpdateRecipients
    ''' runs last so the From and To headers reflect the fields just set. Subject goes through the
    ''' property, so an empty subject leaves no header.
    ''' </summary>
    Public Sub New(ByVal Subject As String, ByVal MailFrom As String, ByVal MailTo As String, ByVal TextContent As String, ByVal HTMLContent As String)
        BoundaryList.AttachmentExtension = Me.AttachmentExtension

        Me.Subject = Subject

        Me.ToRecipients = New MIMERecipients(MailTo)
        Me.FromRecipient = New Recipient(MailFrom)

        SetBodyText(TextContent, False)
        SetBodyHTML(HTMLContent, False)
        UpdateRecipients()
    End Sub

    ''' <summary>
    ''' Copies the address fields into headers, the reverse of UpdateFields. From is written only
    ''' when set and is never deleted here. To, CC and BCC headers are removed whenever their list
    ''' is Nothing or serialises to nothing. SerialiseMessage calls this on every path, so fields
    ''' edited after loading override the loaded headers.
    ''' </summary>
    Public Sub UpdateRecipients()
        Dim sRecipients As String


        If Not (FromRecipient Is Nothing) Then
            SetHeaderValue("From", FromRecipient.Serialise(True), True)
        End If

        If Not (ToRecipients Is Nothing) Then
            sRecipients = ToRecipients.Serialise(",", True)
            If Not String.IsNullOrEmpty(sRecipients) Then
                SetHeaderValue("To", sRecipients, True)
            Else
                DeleteHeader("To")
            End If
        Else
            DeleteHeader("To")
        End If

        If Not (CCRecipients Is Nothing) Then
            sRecipients = CCRecipients.Serialise(",", True)
            If Not String.IsNullOrEmpty(sRecipients) Then
                SetHeaderValue("CC", sRecipients, True)
            Else
                DeleteHeader("CC")
            End If
        Else
            DeleteHeader("CC")
        End If

        If Not (BCCRecipients Is Nothing) Then
            sRecipients = BCCRecipients.Serialise(",", True)
            If Not String.IsNullOrEmpty(sRecipients) Then
                SetHeaderValue("BCC", sRecipients, True)
            Else
                DeleteHeader("BCC")
            End If
        Else
            DeleteHeader("BCC")
        End If
    End Sub

    ''' <summary>
    ''' Copies headers into the address fields after Parse has deserialised them. A recipient field
    ''' is replaced only when its header is non-empty, so a missing header leaves the field as it
    ''' was; Parse normally empties the lists through Clear beforehand. Assigning Subject stores the
    ''' header again through the property, and an empty subject deletes it.
    ''' </summary>
    Public Sub UpdateFields()
        Dim sHeader As String
        Subject = GetHeaderValue("subject")

        sHeader = GetHeaderValue("from")
        If Not String.IsNullOrEmpty(sHeader) Then FromRecipient = New Recipient(sHeader)
        sHeader = GetHeaderValue("to")
        If Not String.IsNullOrEmpty(sHeader) Then ToRecipients = New MIMERecipients(sHeader)
        sHeader = GetHeaderValue("cc")
        If Not String.IsNullOrEmpty(sHeader) Then CCRecipients = New MIMERecipients(sHeader)

        sHeader = GetHeaderValue("bcc")
        If Not String.IsNullOrEmpty(sHeader) Then BCCRecipients = New MIMERecipients(sHeader)
    End Sub

    ''' <summary>
    ''' Does not reset Content, ContentTransferEncoding, ContentId, ContentLocation or the loaded
    ''' flag. The recipient lists are emptied but kept as objects, while FromRecipient becomes
    ''' Nothing.
    ''' </summary>
    Public Sub Clear()
        '' Clear All Parts and Recipients
        ClearParts()
        ClearRecipients()

        '' Clear Buffers
        HeaderValues.Clear()
        BoundaryContent = String.Empty
        BoundaryId = String.Empty

        ContentDisposition = String.Empty
        HeadersContent = String.Empty
        ContentType = String.Empty
        CharSet = String.Empty
        ContentTypeName = String.Empty
        ContentDispositionName = String.Empty
        EncodedContentDispositionName = String.Empty
        FromRecipient = Nothing

    End Sub

    ''' <summary>
    ''' Clears parts, recipients and headers and marks the message as not loaded. Content and
    ''' MessagePath are kept.
    ''' </summary>
    Public Sub Close()
        Clear()
        _IsLoaded = False
    End Sub
    ''' <summary>
    ''' Moves this object's single-part body into a new first part and turns this object into a
    ''' multipart/mixed container, so the body is kept once other parts are added. The new part gets
    ''' the content fields copied over and a header block rebuilt from them. Example: ContentType
    ''' "text/plain", CharSet "utf-8" and ContentTransferEncoding "quoted-printable" give
    ''' "Content-Type: text/plain; charset=utf-8", then CRLF, then "Content-Transfer-Encoding:
    ''' quoted-printable", with no trailing CRLF. ContentId and ContentLocation are copied as fields
    ''' but are not written into this header block.
    ''' </summary>
    Private Sub DelegateMessageBoundary()
        Dim oTopLevel As New MIMEBoundary

        oTopLevel.CharSet = CharSet
        oTopLevel.ContentDisposition = ContentDisposition
        oTopLevel.ContentDispositionName = ContentDispositionName
        oTopLevel.ContentTransferEncoding = ContentTransferEncoding
        oTopLevel.ContentType = ContentType
        oTopLevel.ContentId = ContentId
        oTopLevel.ContentLocation = ContentLocation
        oTopLevel.BoundaryContent = BoundaryContent


        Dim sHeaderBlock As String = ""
        Dim sHeader As String

        If Not String.IsNullOrEmpty(ContentType) Then

            sHeader = "Content-Type: " & ContentType

            If Not String.IsNullOrEmpty(CharSet) Then
                sHeader = sHeader & "; charset=" & CharSet
            End If

            If Not String.IsNullOrEmpty(sHeaderBlock) Then
                sHeaderBlock = sHeaderBlock & vbCrLf
            End If

            sHeaderBlock = sHeaderBlock & sHeader
        End If

        ' Each further header is joined with a CRLF only when the block already holds text, so the
        ' block never starts with a line break.
        If Not String.IsNullOrEmpty(ContentTransferEncoding) Then
            sHeader = "Content-Transfer-Encoding: " & ContentTransferEncoding
            If Not String.IsNullOrEmpty(sHeaderBlock) Then
                sHeaderBlock = sHeaderBlock & vbCrLf
            End If

            sHeaderBlock = sHeaderBlock & sHeader
        End If

        If Not String.IsNullOrEmpty(ContentDisposition) Then
            sHeader = "Content-Disposition: " & ContentDisposition

            ' The filename parameter uses the encoded name in double quotes. Without one, only the
            ' disposition value is written.
            If Not String.IsNullOrEmpty(EncodedContentDispositionName) Then
                sHeader = sHeader & "; filename=" & """" & EncodedContentDispositionName & """"
            End If

            If Not String.IsNullOrEmpty(sHeaderBlock) Then
                sHeaderBlock = sHeaderBlock & vbCrLf
            End If

            sHeaderBlock = sHeaderBlock & sHeader
        End If

        oTopLevel.HeadersContent = sHeaderBlock
        ' Fills the new part's header values from the block just built, so its headers match its
        ' copied fields.
        oTopLevel.DeserialiseHeaders(False)

        BoundaryList.Add(oTopLevel)


        ' Now Overwrite this Object as Multipart Message        
        BoundaryContent = ""
        ' Only the fields change here. This object's old transfer-encoding and disposition headers
        ' are deleted below, and its Content-Type header is left for the serialisation code to
        ' set.
        ContentType = "multipart/mixed"
        ContentDisposition = ""
        ContentDispositionName = ""
        ContentTypeName = ""
        ContentTransferEncoding = ""

        DeleteHeader("Content-Transfer-Encoding")
        DeleteHeader("Content-Disposition")
    End Sub


    ''' <summary>
    ''' Appends a part, copies AttachmentExtension onto it, and returns the same object. Before the
    ''' first part is added, a message whose own ContentType is set and is not multipart becomes a
    ''' container through DelegateMessageBoundary. Example: a loaded single-part text/html message
    ''' given a text part ends with two parts, HTML first and text second. An empty ContentType
    ''' skips that move.
    ''' </summary>
    Public Function AddBoundary(ByRef ThisBoundary As MIMEBoundary) As MIMEBoundary

        ''Add Current Object to BoundaryList if it Contains Content
        If (BoundaryList.Count = 0) Then
            If (Not String.IsNullOrEmpty(Me.ContentType)) AndAlso Not (Me.ContentType.ToLowerInvariant().Contains("multipart/")) Then
                DelegateMessageBoundary()
            End If
        End If

        ThisBoundary.AttachmentExtension = Me.AttachmentExtension
        BoundaryList.Add(ThisBoundary)

        Return ThisBoundary
    End Function

    ''' <summary>
    ''' Does nothing when Content is empty, not even the Clear. With bPreserve, existing parts,
    ''' headers and recipients are not cleared, so whatever parsing does not overwrite remains.
    ''' </summary>
    Public Function Parse(Optional ByVal bPreserve As Boolean = False) As Boolean
        If Not String.IsNullOrEmpty(Content) Then
            ' Remove Existing Boundaries and Headers, Unless bPreserve is passed
            If Not bPreserve Then
                Clear()
            End If


            ' After the header block is read, this holds the zero-based offset where the body
            ' begins.
            Dim iPosn As Int32 = 0

            ' A headers-only load has no body, so the offset is put at the end of Content.
            If Me.HeadersOnly Then
                HeadersContent = Content
                iPosn = Content.Length
            Else
                GetHeaderBlock(Content, iPosn)
            End If

            ' Headers must be deserialised before UpdateFields reads them and before the
            ' ContentType test below.
            DeserialiseHeaders(False)
            UpdateFields()


            GetBoundaryElements(True)
            ' Multipart bodies are split into BoundaryList from the body offset, with this message
            ' passed as the parent. Any other type is kept as this object's own body.
            If Me.ContentType.ToLowerInvariant().Contains("multipart/") Then
                BoundaryList.Parse(Content, iPosn, Me)
            Else
                ' Mid is 1-based while iPosn is 0-based. A leading line break (CRLF or LF, as
                ' GetHeaderBlock found it), the blank line after the headers, is skipped so the body
                ' starts on its first line.
                If Mid(Content, iPosn + 1, EndOfLineDelimiter.Length) = EndOfLineDelimiter Then iPosn = iPosn + EndOfLineDelimiter.Length
                ' The body is taken from iPosn with -1 given as the length argument.
                SetContentBySegment(Content, iPosn, -1)
            End If

        End If
    End Function

    ''' <summary>
    ''' Marks the message loaded before parsing and returns that flag, so this overload reports True
    ''' whatever Parse does. HeadersOnly is reset so an earlier headers-only file load does not cut
    ''' the body off.
    ''' </summary>
    Public Function Load(ByVal MIMEContent As String) As Boolean
        _IsLoaded = True

        HeadersOnly = False
        Content = MIMEContent
        Parse()

        Return _IsLoaded
    End Function

    ''' <summary>
    ''' Only stores the text. Call Parse afterwards to rebuild headers, fields and parts from it.
    ''' </summary>
    Public Sub SetContent(ByVal MIMEContent As String)
        Content = MIMEContent
    End Sub

    ''' <summary>
    ''' Writes SerialiseMessage output to the path of InputFile in Encoding.Default. Serialising
    ''' also changes this object, because it may set Date, Message-Id, MIME-Version and Content-Type
    ''' headers and generate missing body parts. Any exception gives False and is not stored in
    ''' LastError.
    ''' </summary>
    Public Function Save(ByVal InputFile As DirectoryInfo, Optional ByVal UpdateHeadersOnly As Boolean = False, Optional ByVal MIMEFormat As Long = 0) As Boolean
        Dim bResult As Boolean = False

        Try
            MessagePath = InputFile.FullName

            System.IO.File.WriteAllText(InputFile.FullName, SerialiseMessage(UpdateHeadersOnly, MIMEFormat), System.Text.Encoding.Default)

            bResult = True
        Catch ex As Exception
            bResult = False
        End Try

        Return bResult
    End Function


    ''' <summary>
    ''' In the headers-only path, a buffer size of 0 makes the full overload open the reader with
    ''' its default settings.
    ''' </summary>
    Public Function Load(ByVal InputFile As DirectoryInfo, Optional ByVal bNormalise As Boolean = True, Optional ByVal bHeadersOnly As Boolean = False) As Boolean
        Return Load(InputFile, bNormalise, bHeadersOnly, 0)
    End Function

    '' Revision History
    ''  [TABLED 20100816] Methods to Read Large Message with Minimal Additional Memory Footprint
    Public Function Load(ByVal InputFile As DirectoryInfo, ByVal bNormalise As Boolean, ByVal bHeadersOnly As Boolean, ByVal ReadBufferSize As Int32) As Boolean
        ' Two paths. The headers-only path reads lines up to the blank line that ends the header
        ' block; the full path reads the whole file. Both then run Parse and set the loaded flag
        ' only when nothing threw.
        _IsLoaded = False

        HeadersOnly = bHeadersOnly
        If Not (InputFile Is Nothing) Then MessagePath = InputFile.FullName

        '' HeadersOnly Specified Read Only Headers
        If HeadersOnly Then
            Dim sHeaderBlock As New System.Text.StringBuilder
            Dim oStreamReader As StreamReader = Nothing

            Try
                ' A positive buffer size reads with Encoding.Default and byte-order-mark
                ' detection. Otherwise StreamReader's default of UTF-8 with detection is used.
                If (ReadBufferSize > 0) Then
                    oStreamReader = New StreamReader(InputFile.FullName, System.Text.Encoding.Default, True, ReadBufferSize)
                Else
                    oStreamReader = New StreamReader(InputFile.FullName)
                End If

                Dim sInput As String = ""

                ' Peek returns -1 at end of file, so a file with no blank line is read whole as
                ' headers.
                Do While (oStreamReader.Peek() <> -1)
                    sInput = oStreamReader.ReadLine()

                    ' The first empty line ends the header block, so nothing of the body is read.
                    ' Every kept line is ended again with CRLF, whatever line ending the file
                    ' used.
                    If (String.IsNullOrEmpty(sInput)) Then
                        '' No Further Processing Can Be Done
                        Exit Do
                    End If

                    sHeaderBlock.Append(sInput & vbCrLf)
                Loop

                Content = sHeaderBlock.ToString()

                ' Closed before Parse runs. The Dispose in Finally also covers the case where
                ' reading throws.
                oStreamReader.Close()

                Parse()
                _IsLoaded = True
            Catch ex As Exception
                Content = ""
                _IsLoaded = False
                LastError = ex
            Finally
                If Not (oStreamReader Is Nothing) Then
                    oStreamReader.Dispose()
                End If
            End Try

            Return _IsLoaded
        End If

        ' A missing file or a Nothing InputFile goes to the Else branch, which resets the message.
        If Not (InputFile Is Nothing) AndAlso File.Exists(InputFile.FullName) Then
            Try
                ' Normalising reads lines split at CR, LF or CRLF and rejoins them with CRLF, so
                ' "A" LF "B" LF becomes "A" CRLF "B" and the final line break is dropped. Without
                ' it the text keeps its own line endings and is read with ReadAllText's UTF-8
                ' detection instead of Encoding.Default.
                If bNormalise Then
                    Dim arrData As String()
                    arrData = File.ReadAllLines(InputFile.FullName, System.Text.Encoding.Default)
                    Content = String.Join(vbCrLf, arrData)
                    arrData = Nothing
                Else
                    Content = System.IO.File.ReadAllText(InputFile.FullName)
                End If

                Parse()
                _IsLoaded = True
            Catch ex As Exception
                LastError = ex
                _IsLoaded = False
            End Try
        Else
            ' InputFile?.FullName gives Nothing when InputFile is Nothing, so the message then
            ' ends after the colon and spaces.
            LastError = New Exception("Path Not Found:  " & InputFile?.FullName)
            Content = ""

            Clear() ' Ensure MIMEMessage Is Reset
            _IsLoaded = False
        End If


        Return _IsLoaded
    End Function

    ''' <summary>
    ''' Finds the HTML body: this object when it is text/html, otherwise the first non-attachment
    ''' text/html part. With bAllowConversionFromText it falls back to the plain text body, taken
    ''' from this object when it is text/plain or is an untyped message with no parts. The chosen
    ''' part's CharSet is copied onto this message, and GetTextBody later uses it. When bReturnAll
    ''' is False, the content goes through MIMEUtility.GetBodyFromHTMLDocument instead of being
    ''' returned whole. An empty string means no candidate was found.
    ''' </summary>
    Public Function GetHTMLBody(Optional ByVal bAllowConversionFromText As Boolean = True, Optional ByVal bReturnAll As Boolean = True) As String
        Dim oBoundary As MIMEBoundary

        If (Not (ContentType Is Nothing)) AndAlso (ContentType.ToLowerInvariant() = "text/html") Then
            oBoundary = Me
        Else
            oBoundary = BoundaryList.GetBoundaryByContentType("text/html", MIMEBoundaryList.MIMEBoundaryTypeFilter.ExcludeAttachments)
        End If

        If (oBoundary Is Nothing) And (bAllowConversionFromText) Then
            If (String.IsNullOrEmpty(ContentType) AndAlso BoundaryList.Count = 0) OrElse String.Equals(ContentType, "text/plain", StringComparison.OrdinalIgnoreCase) Then
                oBoundary = Me
            Else
                oBoundary = BoundaryList.GetBoundaryByContentType("text/plain", MIMEBoundaryList.MIMEBoundaryTypeFilter.ExcludeAttachments)
            End If
        End If

        If Not (oBoundary Is Nothing) Then
            Me.CharSet = oBoundary.CharSet

            If bReturnAll Then
                Return oBoundary.GetContent("html", "")
            Else
                Return MIMEUtility.GetBodyFromHTMLDocument(oBoundary.GetContent("html", ""))
            End If
        End If
        Return ""
    End Function


    ''' <summary>
    ''' Strings.Left returns the whole text when it is shorter than MaxLength, and an empty body
    ''' gives an empty preview.
    ''' </summary>
    Public Function GetPreviewText(Optional ByVal bAllowConversion As Boolean = True, Optional ByVal MaxLength As Integer = 200) As String
        Dim sContent As String = ""
        Dim sReturn As String = ""

        sContent = Me.GetTextBody(bAllowConversion)

        If Not String.IsNullOrEmpty(sContent) Then
            sReturn = Strings.Left(sContent, MaxLength)
        End If

        Return sReturn
    End Function
    ''' <summary>
    ''' Mirror of GetHTMLBody that prefers text/plain and falls back to text/html. Example: a
    ''' multipart/alternative message lowercases to that type, so the text part is looked up in
    ''' BoundaryList. An untyped message with parts leaves sContentType empty and also searches the
    ''' list. The content is read with this message's CharSet, which an earlier GetHTMLBody call may
    ''' have changed.
    ''' </summary>
    Public Function GetTextBody(Optional ByVal bAllowConversion As Boolean = True) As String
        Dim oBoundary As MIMEBoundary
        Dim sContentType As String = String.Empty

        ' An empty content type is treated as text/plain when the message has no parts.
        If String.IsNullOrEmpty(ContentType) Then
            If BoundaryList.Count = 0 Then sContentType = "text/plain"
        Else
            sContentType = ContentType.ToLowerInvariant()
        End If


        If (sContentType = "text/plain") Then
            oBoundary = Me
        Else
            oBoundary = BoundaryList.GetBoundaryByContentType("text/plain", MIMEBoundaryList.MIMEBoundaryTypeFilter.ExcludeAttachments)
        End If

        If (oBoundary Is Nothing) And (bAllowConversion) Then
            If (sContentType = "text/html") Then
                oBoundary = Me
            Else
                oBoundary = BoundaryList.GetBoundaryByContentType("text/html", MIMEBoundaryList.MIMEBoundaryTypeFilter.ExcludeAttachments)
            End If
        End If

        If Not (oBoundary Is Nothing) Then
            Return oBoundary.GetContent("text", Me.CharSet)
        End If

        Return ""
    End Function

  Public Function GetLastWriteTimeUtc() As DateTime

    Try

      ' MIMEUtility.NullDate is returned when no path is known or when reading the file time
      ' throws.
      If Not (String.IsNullOrEmpty(Me.MessagePath)) Then
        Return File.GetLastWriteTimeUtc(Me.MessagePath)
      Else
        '' Couldn't Find FileTime
        Return MIMEUtility.NullDate
      End If
    Catch ex As Exception
      Return MIMEUtility.NullDate
    End Try

  End Function

    ''' <summary>
    ''' Writes the text body as quoted-printable in sCharset and always returns True. The target is
    ''' this object when it is single-part text/plain, otherwise the first non-attachment text/plain
    ''' part, otherwise a new part added through AddBoundary. Example: for a single-part text/html
    ''' message the lookup fails, AddBoundary moves the HTML into the list, and the text becomes the
    ''' second part. The bytes fall back to UTF-8 when sCharset is not a known encoding name.
    ''' </summary>
    Public Function SetBodyText(ByVal sText As String, Optional ByVal bUpdateHTML As Boolean = False, Optional ByVal sCharset As String = "utf-8") As Boolean
        Dim oTextBoundary As MIMEBoundary
        Dim arrData As Byte()

        If (Not String.IsNullOrEmpty(ContentType)) AndAlso (ContentType.ToLowerInvariant() = "text/plain") Then
            oTextBoundary = Me
        Else
            oTextBoundary = BoundaryList.GetBoundaryByContentType("text/plain", MIMEBoundaryList.MIMEBoundaryTypeFilter.ExcludeAttachments)
        End If

        Try
            arrData = Encoding.GetEncoding(sCharset).GetBytes(sText)
        Catch ex As Exception
            arrData = Encoding.UTF8.GetBytes(sText)
        End Try


        If (oTextBoundary Is Nothing) Then
            AddBoundary(New MIMEBoundary("text/plain", arrData, "quoted-printable", sCharset))
        Else
            oTextBoundary.SetDetails("text/plain", arrData, "quoted-printable", sCharset)
        End If


        If (bUpdateHTML) Then
            ' Convert Text to HTML 
            Dim sHTML As String = ConvertTextToHTML(sText, True)

            Try
                arrData = Encoding.GetEncoding(sCharset).GetBytes(sHTML)
            Catch ex As Exception
                arrData = Encoding.UTF8.GetBytes(sHTML)
            End Try

            ' With bUpdateHTML, the HTML made from the text replaces or adds an HTML part. This
            ' lookup searches only BoundaryList, not this object.
            Dim oHTMLBoundary As MIMEBoundary = BoundaryList.GetBoundaryByContentType("text/html", MIMEBoundaryList.MIMEBoundaryTypeFilter.ExcludeAttachments)

            If oHTMLBoundary Is Nothing Then
                Dim oBoundary As MIMEBoundary = New MIMEBoundary("text/html", arrData, "quoted-printable", sCharset)
                ' AddBoundary first moves a single-part body into its own part.
                AddBoundary(oBoundary)
            Else
                oHTMLBoundary.SetDetails("text/html", arrData, "quoted-printable", sCharset)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Same pattern as SetBodyText for the HTML body: this object when it is single-part text/html,
    ''' otherwise the first non-attachment HTML part, otherwise a new part through AddBoundary.
    ''' Always returns True.
    ''' </summary>
    Public Function SetBodyHTML(ByVal sHTML As String, Optional ByVal bUpdateText As Boolean = False, Optional ByVal sCharset As String = "utf-8") As Boolean
        Dim oHTMLBoundary As MIMEBoundary
        Dim arrData As Byte()

        If (Not String.IsNullOrEmpty(ContentType)) AndAlso (ContentType.ToLowerInvariant() = "text/html") Then
            oHTMLBoundary = Me
        Else
            oHTMLBoundary = BoundaryList.GetBoundaryByContentType("text/html", MIMEBoundaryList.MIMEBoundaryTypeFilter.ExcludeAttachments)
        End If

        Try
            arrData = Encoding.GetEncoding(sCharset).GetBytes(sHTML)
        Catch ex As Exception
            arrData = Encoding.UTF8.GetBytes(sHTML)
        End Try

        If (oHTMLBoundary Is Nothing) Then
            AddBoundary(New MIMEBoundary("text/html", arrData, "quoted-printable", sCharset))
        Else
            oHTMLBoundary.SetDetails("text/html", arrData, "quoted-printable", sCharset)
        End If


        If (bUpdateText) Then
            ' Generate Text 
            Dim arrTextData As Byte()
            Dim sText As String = ""
            ' With bUpdateText, a text version is made by MIMEUtility.ConvertHTMLToText and stored
            ' as a text part. The conversion is skipped for an empty HTML string, which leaves an
            ' empty text body.
            If (Not String.IsNullOrEmpty(sHTML)) Then sText = MIMEUtility.ConvertHTMLToText(sHTML, True)

            Try
                arrTextData = Encoding.GetEncoding(sCharset).GetBytes(sText)
            Catch ex As Exception
                arrTextData = Encoding.UTF8.GetBytes(sText)
            End Try

            Dim oTextBoundary As MIMEBoundary = BoundaryList.GetBoundaryByContentType("text/plain", MIMEBoundaryList.MIMEBoundaryTypeFilter.ExcludeAttachments)

            ' The new text part is added directly, not through AddBoundary. If the list is still
            ' empty, the HTML was written into this object, so a copy of it is added first and the
            ' list then holds HTML followed by text.
            If oTextBoundary Is Nothing Then
                Dim oBoundary As MIMEBoundary = New MIMEBoundary("text/plain", arrTextData, "quoted-printable", sCharset)
                oBoundary.AttachmentExtension = Me.AttachmentExtension

                If BoundaryList.Count = 0 Then
                    Dim oTmp As MIMEBoundary = New MIMEBoundary("text/html", arrData, "quoted-printable", sCharset)
                    BoundaryList.Add(oTmp)
                End If
                BoundaryList.Add(oBoundary)

            Else
                oTextBoundary.SetDetails("text/plain", arrTextData, "quoted-printable", sCharset)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' The message itself is checked before its parts.
    ''' </summary>
    Public Function HasAttachments() As Boolean
        Dim bResult As Boolean = False

        If (IsAttachment(True, False)) Then
            bResult = True
        Else
            Return BoundaryList.HasAttachments()
        End If

        Return bResult
    End Function

    Public Sub SetDate(Optional ByVal oDate As DateTime = #1/1/4501 12:00:00 AM#) '' Save As Date Set As Date.Now
        ' An oDate equal to MIMEUtility.NullDate means no date was given. An existing Date header
        ' is then kept; otherwise the current local time is used. Any other value overwrites the
        ' header.
        If oDate = MIMEUtility.NullDate Then
            If HeaderExists("Date") Then
                ' Don't overwrite - RFC doesn't allow resend with new date
            Else
                oDate = Now()
            End If
        End If

        If oDate <> MIMEUtility.NullDate Then


            Dim sDate As String = oDate.ToString("r", Globalization.DateTimeFormatInfo.InvariantInfo)
            ' Format "r" prints the clock value as it stands and ends in "GMT", so the suffix is
            ' swapped for the local offset: "zzz" gives e.g. "+05:30", written as "+0530".
            sDate = sDate.Replace("GMT", oDate.ToString("zzz", Globalization.DateTimeFormatInfo.InvariantInfo).Replace(":", ""))
            SetHeaderValue("Date", sDate)
        End If
    End Sub


    ''' <summary>
    ''' The default sets MIME-Version to 1.0. SerialiseMessage calls this only for messages with
    ''' more than one part.
    ''' </summary>
    Public Sub SetVersion(Optional ByVal sVersion As String = "1.0")
        SetHeaderValue("MIME-Version", sVersion, True)
    End Sub

    ''' <summary>
    ''' Nothing is set for an empty name. SerialiseMessage passes "", so it adds no X-Mailer header
    ''' itself.
    ''' </summary>
    Public Sub SetMailer(Optional ByVal sMailer As String = "")
        If sMailer.Length > 0 Then
            SetHeaderValue("X-Mailer", sMailer)
        End If
    End Sub

    ''' <summary>
    ''' Writes the body of a multipart/alternative section delimited by sAltBoundaryId: the text
    ''' part, then the HTML part, then, with bWriteAllBoundaries, every part that is neither, and
    ''' finally the closing "--id--" line. A missing text or HTML part is first generated from the
    ''' other and added to the message, so serialising changes the part list. Any exception is
    ''' swallowed and the text built so far is returned.
    ''' </summary>
    Private Function Serialise_AlternativeBoundary(ByVal sAltBoundaryId As String, ByVal Optional bWriteAllBoundaries As Boolean = False) As String
        Dim oTextBoundary As MIMEBoundary
        Dim oHTMLBoundary As MIMEBoundary


        oTextBoundary = BoundaryList.GetBoundaryByContentType("text/plain", MIMEBoundaryList.MIMEBoundaryTypeFilter.ExcludeAttachments)
        oHTMLBoundary = BoundaryList.GetBoundaryByContentType("text/html", MIMEBoundaryList.MIMEBoundaryTypeFilter.ExcludeAttachments)

        Dim sSerialise As String = ""

        Try
            If (oTextBoundary Is Nothing) Then
                If (Not (oHTMLBoundary Is Nothing)) Then
                    ' Generating through SetBodyText adds the part to the message, which is why
                    ' the list is searched again afterwards. When neither body exists, both are
                    ' created empty.
                    SetBodyText(MIMEUtility.ConvertHTMLToText(oHTMLBoundary.GetContent("html"), True))
                Else
                    SetBodyText("")
                End If
                oTextBoundary = BoundaryList.GetBoundaryByContentType("text/plain", MIMEBoundaryList.MIMEBoundaryTypeFilter.ExcludeAttachments)
            End If

            If (oHTMLBoundary Is Nothing) Then
                If (Not (oTextBoundary Is Nothing)) Then
                    SetBodyHTML(oTextBoundary.GetContent("html"))
                Else
                    SetBodyHTML("")
                End If

                oHTMLBoundary = BoundaryList.GetBoundaryByContentType("text/html", MIMEBoundaryList.MIMEBoundaryTypeFilter.ExcludeAttachments)
            End If

            '' Include Main Body
            sSerialise = "--" & sAltBoundaryId & vbCrLf
            ' Each part is written as its own Serialise output plus CRLF, after a delimiter line
            ' made of "--" and the id.
            sSerialise = sSerialise & oTextBoundary.Serialise() & vbCrLf
            '' Boundary Delimiter
            sSerialise = sSerialise & "--" & sAltBoundaryId & vbCrLf
            sSerialise = sSerialise & oHTMLBoundary.Serialise() & vbCrLf

            '' Include any Other Items, Such as Calendar Appointments 
            If bWriteAllBoundaries Then
                ' Other parts are only looked for when the list holds three or more. The type test
                ' compares the lowercased ContentType.
                If (BoundaryList.Count >= 3) Then
                    Dim oBoundary As MIMEBoundary

                    For Each oBoundary In BoundaryList
                        If (oBoundary.ContentType.ToLowerInvariant() <> "text/html") And _
                        (oBoundary.ContentType.ToLowerInvariant() <> "text/plain") Then
                            '' Boundary Delimiter
                            sSerialise = sSerialise & "--" & sAltBoundaryId & vbCrLf
                            sSerialise = sSerialise & oBoundary.Serialise() & vbCrLf
                        End If
                    Next
                End If
            End If

            '' Final Boundary Delimiter
            sSerialise = sSerialise & "--" & sAltBoundaryId & "--" & vbCrLf

        Catch ex As Exception

        End Try


        Return sSerialise
    End Function

    ''' <summary>
    ''' Gives ids of the form "__=_", sType, "_", a random non-negative number, "_", a second one.
    ''' sType is written into the id, so mixed, related and alternative delimiters differ by prefix
    ''' as well as by number.
    ''' </summary>
    Private Function GenerateBoundaryId(ByVal Optional sType As String = "AltPart") As String
        Dim oRand As Random = GetRandom()
        Return "__=_" & sType & "_" & oRand.Next().ToString() & "_" & oRand.Next().ToString()
    End Function

    '' Revision History
    '  [TABLED 20100808] Consider Allowing a Domain to be Passed through Here
    Public Function GetMessageId() As String
        ' Returns the existing Message-Id header, or creates and stores one so later calls return
        ' the same id. A new id is "<", a random number, "@", a domain and ">". The domain is the
        ' part of the From address after its first "@", otherwise OwnerDomainName, otherwise
        ' "localhost".
        Dim MessageId As String = GetHeaderValue("message-id")

        If String.IsNullOrEmpty(MessageId) Then
            Dim oRand As Random = GetRandom()
            Dim sDomain As String = ""

            If Not (Me.FromRecipient Is Nothing) Then
                If (Not String.IsNullOrEmpty(FromRecipient.EMailAddress)) Then
                    Try
                        ' An address without "@" has no second element. The exception sets
                        ' "localhost", so OwnerDomainName is not consulted in that case.
                        sDomain = FromRecipient.EMailAddress.Split("@"c)(1)
                    Catch ex As Exception
                        sDomain = "localhost"
                    End Try
                End If
            End If

            If String.IsNullOrEmpty(sDomain) Then
                sDomain = Me.OwnerDomainName
            End If

            If String.IsNullOrEmpty(sDomain) Then
                sDomain = "localhost"
            End If


            ' Random.Next gives a non-negative Int32, so the local part is made only of decimal
            ' digits.
            MessageId = "<" & oRand.Next().ToString() & "@" & sDomain & ">"
            SetHeaderValue("Message-Id", MessageId)
        End If

        Return MessageId
    End Function

    ''' <summary>
    ''' Used when no part is an attachment or has a Content-ID. The top Content-Type becomes
    ''' multipart/alternative with the boundary parameter folded onto a CRLF-tab continuation line.
    ''' Every part goes into the one alternative section because bWriteAllBoundaries is True.
    ''' </summary>
    Private Function Serialise_MultiPartAlternative() As String

        Dim sRelId As String = GenerateBoundaryId()

        SetHeaderValue("Content-Type", "multipart/alternative;" & vbCrLf & vbTab & "boundary=" & """" & sRelId & """")

        SerialiseHeaders()

        Dim sSerialise As String = HeadersContent & vbCrLf
        sSerialise = sSerialise & "This is a multi-part message in MIME format." & vbCrLf & vbCrLf

        sSerialise = sSerialise & Serialise_AlternativeBoundary(sRelId, True)

        Return sSerialise
    End Function

    ''' <summary>
    ''' Writes an outer multipart of sType whose first child is a nested alternative section holding
    ''' only the text and HTML parts, followed by every remaining content part. Each call draws a
    ''' fresh pair of boundary ids.
    ''' </summary>
    Private Function Serialise_MultiPartMixedOrRelated_MultiPartAlternative(ByVal sType As String)
        Dim sMixId As String = GenerateBoundaryId("MixedPart")
        Dim sAltId As String = GenerateBoundaryId()

        SetHeaderValue("Content-Type", "multipart/" & sType & ";" & vbCrLf & vbTab & "boundary=" & """" & sMixId & """")

        SerialiseHeaders()

        Dim sSerialise As String = ""

        ' The blank line after the headers is one CRLF when they already end in CRLF, and two
        ' otherwise.
        If HeadersContent.EndsWith(vbCrLf) Then
            sSerialise = HeadersContent & vbCrLf
        Else
            sSerialise = HeadersContent & vbCrLf & vbCrLf
        End If

        sSerialise = sSerialise & "This is a multi-part message in MIME format." & vbCrLf & vbCrLf

        '' Start Multipart/Mixed Boundary 1 of 2 
        sSerialise = sSerialise & "--" & sMixId & vbCrLf

        '' Nested - Multipart/Alternative Boundary 
        sSerialise = sSerialise & "Content-Type: multipart/alternative;" & vbCrLf & vbTab & "boundary=" & """" & sAltId & """" & vbCrLf & vbCrLf

        '' Serialise Multipart/Alternative Body 
        sSerialise = sSerialise & Serialise_AlternativeBoundary(sAltId)


        Dim oBoundary As MIMEBoundary

        For Each oBoundary In BoundaryList
            ' A part counts as an attachment when IsAttachment says so or when it has a
            ' Content-ID. Untyped, text/plain or text/html parts that are not attachments are
            ' treated as body parts and written only in the alternative section; multipart parts
            ' are skipped. Example: a text/plain part with an attachment disposition counts as an
            ' attachment, so it is written here as content. These type tests are case-sensitive.
            Dim bBoundaryIsAttachment As Boolean = (oBoundary.IsAttachment(True, False) Or Not (String.IsNullOrEmpty(oBoundary.ContentId)))
            Dim bBoundaryIsMultipart As Boolean = (Not String.IsNullOrEmpty(oBoundary.ContentType)) AndAlso (oBoundary.ContentType.ToLowerInvariant().StartsWith("multipart/"))

            Dim bBoundaryIsPlain As Boolean = (Not bBoundaryIsAttachment) AndAlso ((String.IsNullOrEmpty(oBoundary.ContentType)) OrElse (oBoundary.ContentType = "text/plain"))
            Dim bBoundaryIsHtml As Boolean = (Not bBoundaryIsAttachment) AndAlso ((String.IsNullOrEmpty(oBoundary.ContentType)) OrElse (oBoundary.ContentType = "text/html"))

            Dim bBoundaryIsContent As Boolean = (Not bBoundaryIsMultipart) And (Not bBoundaryIsPlain) And (Not bBoundaryIsHtml)


            If (bBoundaryIsContent) Then

                sSerialise = sSerialise & "--" & sMixId & vbCrLf

                ' Stored header text is reused as it is. Headers are serialised only for a part
                ' that has none.
                If String.IsNullOrEmpty(oBoundary.HeadersContent) Then
                    oBoundary.SerialiseHeaders()
                End If

                If oBoundary.HeadersContent.EndsWith(vbCrLf) Then
                    sSerialise = sSerialise & oBoundary.HeadersContent & vbCrLf
                Else
                    sSerialise = sSerialise & oBoundary.HeadersContent & vbCrLf & vbCrLf
                End If


                ' The part's BoundaryContent is written as stored, followed by CRLF before the
                ' next delimiter.
                sSerialise = sSerialise & oBoundary.BoundaryContent & vbCrLf
            End If
        Next


        sSerialise = sSerialise & "--" & sMixId & "--" & vbCrLf
        Return sSerialise
    End Function

    ''' <summary>
    ''' Builds mixed around related around alternative. The related section holds the alternative
    ''' text and HTML, then every part with a Content-ID; the mixed section then adds attachments
    ''' that have no Content-ID. A part that is both an attachment and has a Content-ID is written
    ''' only in the related section. No preamble line is written in this layout.
    ''' </summary>
    Private Function Serialise_MultiPartMixed_Related_Alternative()
        Dim sMixId As String = GenerateBoundaryId("MixedPart")
        Dim sRelId As String = GenerateBoundaryId("RelatedPart")
        Dim sAltId As String = GenerateBoundaryId()

        SetHeaderValue("Content-Type", "multipart/mixed;" & vbCrLf & vbTab & "boundary=" & """" & sMixId & """")

        SerialiseHeaders()

        Dim sSerialise As String = ""

        If HeadersContent.EndsWith(vbCrLf) Then
            sSerialise = HeadersContent & vbCrLf
        Else
            sSerialise = HeadersContent & vbCrLf & vbCrLf
        End If

        sSerialise = sSerialise & "--" & sMixId & vbCrLf
        sSerialise = sSerialise & "Content-Type: multipart/related;" & vbCrLf & vbTab & "boundary=" & """" & sRelId & """" & vbCrLf & vbCrLf
        sSerialise = sSerialise & "--" & sRelId & vbCrLf
        sSerialise = sSerialise & "Content-Type: multipart/alternative;" & vbCrLf & vbTab & "boundary=" & """" & sAltId & """" & vbCrLf & vbCrLf

        sSerialise = sSerialise & Serialise_AlternativeBoundary(sAltId)

        Dim oBoundary As MIMEBoundary

        '' Inline Content With Content ID
        For Each oBoundary In BoundaryList
            If Not (String.IsNullOrEmpty(oBoundary.ContentId)) Then

                sSerialise = sSerialise & "--" & sRelId & vbCrLf

                If (String.IsNullOrEmpty(oBoundary.HeadersContent)) Then
                    oBoundary.SerialiseHeaders()
                End If

                If (oBoundary.HeadersContent.EndsWith(vbCrLf)) Then
                    sSerialise = sSerialise & oBoundary.HeadersContent & vbCrLf
                Else
                    sSerialise = sSerialise & oBoundary.HeadersContent & vbCrLf & vbCrLf
                End If


                sSerialise = sSerialise & oBoundary.BoundaryContent & vbCrLf
            End If
        Next


        sSerialise = sSerialise & "--" & sRelId & "--" & vbCrLf

        '' Now Walk Through Attachment Boundaries
        For Each oBoundary In BoundaryList
            Dim bBoundaryIsAttachment As Boolean = oBoundary.IsAttachment(True, False) '' Treat Complex Types as Boundaries

            ' Parts with a Content-ID were already written in the related section, so they are
            ' skipped here.
            If bBoundaryIsAttachment And (String.IsNullOrEmpty(oBoundary.ContentId)) Then

                sSerialise = sSerialise & "--" & sMixId & vbCrLf

                If (String.IsNullOrEmpty(oBoundary.HeadersContent)) Then
                    oBoundary.SerialiseHeaders()
                End If

                If oBoundary.HeadersContent.EndsWith(vbCrLf) Then
                    sSerialise = sSerialise & oBoundary.HeadersContent & vbCrLf
                Else
                    sSerialise = sSerialise & oBoundary.HeadersContent & vbCrLf & vbCrLf
                End If


                sSerialise = sSerialise & oBoundary.BoundaryContent & vbCrLf
            End If
        Next


        sSerialise = sSerialise & "--" & sMixId & "--" & vbCrLf
        Return sSerialise
    End Function

    ''' <summary>
    ''' Writes multipart/related whose first child is the alternative text and HTML section,
    ''' followed by each part for which IsAttachment(True, False) holds. A Content-ID alone does not
    ''' place a part here.
    ''' </summary>
    Private Function Serialise_MultiPartRelated()
        Dim sRelId As String = GenerateBoundaryId("RelatedPart")
        Dim sAltId As String = GenerateBoundaryId()

        SetHeaderValue("Content-Type", "multipart/related;" & vbCrLf & vbTab & "boundary=" & """" & sRelId & """")

        SerialiseHeaders()

        Dim sSerialise As String = ""

        If HeadersContent.EndsWith(vbCrLf) Then
            sSerialise = HeadersContent & vbCrLf
        Else
            sSerialise = HeadersContent & vbCrLf & vbCrLf
        End If

        sSerialise = sSerialise & "This is a multipart message in MIME format." & vbCrLf & vbCrLf
        sSerialise = sSerialise & "--" & sRelId & vbCrLf
        sSerialise = sSerialise & "Content-Type: multipart/alternative;" & vbCrLf & vbTab & "boundary=" & """" & sAltId & """" & vbCrLf & vbCrLf

        sSerialise = sSerialise & Serialise_AlternativeBoundary(sAltId)


        Dim oBoundary As MIMEBoundary

        For Each oBoundary In BoundaryList
            Dim bBoundaryIsAttachment As Boolean = oBoundary.IsAttachment(True, False)

            If bBoundaryIsAttachment Then
                sSerialise = sSerialise & "--" & sRelId & vbCrLf

                If String.IsNullOrEmpty(oBoundary.HeadersContent) Then oBoundary.SerialiseHeaders()

                If oBoundary.HeadersContent.EndsWith(vbCrLf) Then
                    sSerialise = sSerialise & oBoundary.HeadersContent & vbCrLf
                Else
                    sSerialise = sSerialise & oBoundary.HeadersContent & vbCrLf & vbCrLf
                End If


                sSerialise = sSerialise & oBoundary.BoundaryContent & vbCrLf
            End If
        Next

        sSerialise = sSerialise & "--" & sRelId & "--" & vbCrLf
        Return sSerialise
    End Function

    ''' <summary>
    ''' Copies every header of oBoundary onto this message through SetHeaderValue, then writes the
    ''' message headers, a blank line and oBoundary's body. Example: a single text/plain
    ''' quoted-printable part gives the message that Content-Type and transfer encoding, with the
    ''' part's body underneath. When oBoundary is this object, the loop just sets its own headers
    ''' again.
    ''' </summary>
    Private Function Serialise_Simple(ByVal oBoundary As MIMEBoundary) As String
        Dim sSerialise As String = ""

        For Each HeaderValue As HeaderItem In oBoundary.HeaderValues
            SetHeaderValue(HeaderValue.HeaderName, HeaderValue.HeaderValue)
        Next

        SerialiseHeaders()

        sSerialise = HeadersContent & vbCrLf
        sSerialise = sSerialise & oBoundary.BoundaryContent


        Return sSerialise
    End Function

    ''' <summary>
    ''' Returns Content after the first end-of-header delimiter, so it is the body as loaded, not as
    ''' edited since. No delimiter, or one at offset 0, gives an empty string.
    ''' </summary>
    Public Function GetBoundaryBodySection() As String
        Dim iPosn As Integer
        Dim sBody As String = ""
        iPosn = Content.IndexOf(EndOfHeaderDelimiter(), 0)

        If (iPosn > 0) Then
            sBody = Content.Substring(iPosn + EndOfHeaderDelimiter().Length)
        End If

        Return sBody
    End Function

    ''' <summary>
    ''' With UpdateHeadersOnly, only the headers are rebuilt from the current fields, and the loaded
    ''' body text is kept. Otherwise Date and Message-Id are filled in first and then the part count
    ''' picks the writer. Both paths change this object's headers.
    ''' </summary>
    Public Function SerialiseMessage(Optional ByVal UpdateHeadersOnly As Boolean = False, Optional ByVal MIMEFormat As Long = 0) As String
        Dim sSerialised As String


        If (UpdateHeadersOnly) Then
            UpdateRecipients()
            SerialiseHeaders()

            ' SerialiseHeaders ends every line in CRLF, so the blank line after it is a CRLF too.
            Return HeadersContent & vbCrLf & GetBoundaryBodySection()
        End If

        '' We Need to Serialise Based on Number of Boundaries
        '' If Only One Boundary
        '' 1 - Plain Text, Serialise As Text
        '' 2 - HTML + Text, Serialise As Multipart Alternative unless MIMEFormat is provided
        ''     Attachments are Output as Mixed, Content with Content ID as Related

        SetMailer("") '' No Default Mailer
        SetDate() '' Save As Date Set As Date.Now 
        GetMessageId() '' Set Message ID

        ' With no parts, the message body is written as it stands. A single part is written as if
        ' it were the whole message.
        If BoundaryList.Count <= 1 Then

            UpdateRecipients()

            If BoundaryList.Count = 1 Then
                sSerialised = Serialise_Simple(BoundaryList.Item(0))
            Else
                sSerialised = Serialise_Simple(Me) '' No Boundary, Trust Body 
            End If
        Else

            SetVersion()

            UpdateRecipients()


            ''  Get / Group Body Content, Attachment Content and CID Content
            If MIMEFormat = 0 Then
                Dim oBoundary As MIMEBoundary

                Dim iAttachmentCount As Integer = 0
                Dim iInlineContentCount As Integer = 0

                ' Attachments are tested first, so a part that is an attachment and also has a
                ' Content-ID counts only as an attachment. Example: text, HTML and one Content-ID
                ' image give counts 0 and 1, so multipart/related with a nested alternative
                ' section is written. Adding a separate attachment makes it mixed around related.
                ' Text and HTML alone fall through to plain multipart/alternative.
                For Each oBoundary In BoundaryList
                    If oBoundary.IsAttachment(True, False) Then
                        iAttachmentCount = iAttachmentCount + 1
                    ElseIf Not (String.IsNullOrEmpty(oBoundary.ContentId)) Then
                        iInlineContentCount = iInlineContentCount + 1
                    End If
                Next

                If (iAttachmentCount = 0) And (iInlineContentCount > 0) Then
                    sSerialised = Serialise_MultiPartMixedOrRelated_MultiPartAlternative("related")
                ElseIf iAttachmentCount > 0 And (iInlineContentCount > 0) Then
                    sSerialised = Serialise_MultiPartMixed_Related_Alternative()
                ElseIf (HasAttachments()) Then
                    ' Reached only when no part was counted as an attachment or Content-ID part.
                    ' HasAttachments also checks the message itself and BoundaryList's own test.
                    sSerialised = Serialise_MultiPartMixedOrRelated_MultiPartAlternative("mixed")
                Else
                    sSerialised = Serialise_MultiPartAlternative()
                End If
            Else
                '' Preserve Format, Try And Output Message As Original Format, Without Sorting Boundaries
                sSerialised = Serialise_Simple(Me) '' Headers, Then The Original Body When One Was Loaded
                If Not String.IsNullOrEmpty(Content) Then sSerialised &= GetBoundaryBodySection()
            End If
        End If

        Return sSerialised
    End Function

    ''' <summary>
    ''' A single-part message body is first moved into its own part, through AddBoundary, so the
    ''' body and the new attachment are both written.
    ''' </summary>
    Public Function AddAttachment(ByRef arrData As Byte(), ByVal sFileName As String, Optional ByVal sDisplayName As String = Nothing, Optional ByVal sContentType As String = "application/octet-stream") As Boolean
        Dim bResult As Boolean = True

        Try
            ''
            '' Need To Check if Current Object Needs To Be Set As a Part
            ''
            If BoundaryList.Count = 0 AndAlso Not String.IsNullOrEmpty(ContentDisposition) AndAlso ContentDisposition.ToLowerInvariant() = "attachment" Then
                ' A message whose own disposition is attachment is moved into a part here even
                ' when its ContentType is empty, which AddBoundary alone would skip. The list then
                ' holds one part, so AddBoundary does not move it again.
                DelegateMessageBoundary()
            End If

            ' The new part is base64 with no charset, named by sFileName and sDisplayName. Any
            ' exception gives False.
            AddBoundary(New MIMEBoundary(sContentType, arrData, "base64", Nothing, sFileName, sDisplayName))
        Catch ex As Exception
            bResult = False
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Unlike AddBoundary, this neither moves a single-part body into the list nor copies
    ''' AttachmentExtension, and it always returns True.
    ''' </summary>
    Public Function AddPart(ByVal item As MIMEBoundary) As Boolean
        BoundaryList.Add(item)
        Return True
    End Function

    Public Sub ClearParts()
        Me.BoundaryList.Clear()
    End Sub

    ''' <summary>
    ''' Turns the loaded message into a forward that quotes it. The original From, To, CC, Date,
    ''' Subject and bodies are read first, because the recipient lists are then emptied and
    ''' refilled. The new text is TextContent, CRLF, the text prefix and the old text; the new HTML
    ''' is HTMLContent, "&lt;br/&gt;", the HTML prefix and the old HTML. Parts are kept, so
    ''' attachments stay. BCC is emptied and not refilled. A Nothing TextContent or HTMLContent
    ''' concatenates as an empty string.
    ''' </summary>
    Public Function SmartForward(ByVal sToRecipients As String, ByVal sCCRecipients As String, ByVal sSubject As String, Optional ByVal TextContent As String = Nothing, Optional ByVal HTMLContent As String = Nothing) As Boolean
        Dim bResult As Boolean

        Dim sHeaderText, sHeaderHTML As String
        Dim sToRecips As String = ""
        If Not (ToRecipients Is Nothing) Then sToRecips = ToRecipients.Serialise(",", False)
        Dim sCCRecips As String = ""
        If Not (CCRecipients Is Nothing) Then sCCRecips = CCRecipients.Serialise(",", False)
        Dim sReceived As String = GetDateSent()

        sHeaderText = TextContent & vbCrLf & GetReplyPrefix("text", FromRecipient.DisplayName, FromRecipient.EMailAddress, sToRecips, sCCRecips, sReceived, Subject) & GetTextBody()

        sHeaderHTML = HTMLContent & "<br/>" & GetReplyPrefix("html", FromRecipient.DisplayName, FromRecipient.EMailAddress, sToRecips, sCCRecips, sReceived, Subject) & GetHTMLBody()

        If Not (ToRecipients Is Nothing) Then ToRecipients.Clear()
        If Not (CCRecipients Is Nothing) Then CCRecipients.Clear()
        If Not (BCCRecipients Is Nothing) Then BCCRecipients.Clear()

        If ToRecipients Is Nothing Then ToRecipients = New MIMERecipients
        ToRecipients.AppendAddresses(sToRecipients)
        If CCRecipients Is Nothing Then CCRecipients = New MIMERecipients
        CCRecipients.AppendAddresses(sCCRecipients)

        SetBodyHTML(sHeaderHTML)
        SetBodyText(sHeaderText)
        If Not String.IsNullOrEmpty(sSubject) Then Me.Subject = sSubject

        bResult = True
        Return bResult
    End Function

    ''' <summary>
    ''' Empties the lists but keeps the objects. FromRecipient is untouched.
    ''' </summary>
    Public Sub ClearRecipients()
        If Not (ToRecipients Is Nothing) Then ToRecipients.Clear()
        If Not (CCRecipients Is Nothing) Then CCRecipients.Clear()
        If Not (BCCRecipients Is Nothing) Then BCCRecipients.Clear()
    End Sub


    ''' <summary>
    ''' A Nothing argument leaves that list unchanged. Any other value, even an empty string,
    ''' replaces the list with a new one filled by AppendAddresses. Always returns True.
    ''' </summary>
    Public Function SetRecipients(ByVal sToRecipients As String, Optional ByVal sCCRecipients As String = Nothing, Optional ByVal sBCCRecipients As String = Nothing) As Boolean
        Dim bResult As Boolean = True

        If Not (sToRecipients Is Nothing) Then
            ToRecipients = Nothing ' Reset Recipient List
            ToRecipients = New MIMERecipients
            ToRecipients.AppendAddresses(sToRecipients)
        End If

        If Not (sCCRecipients Is Nothing) Then
            CCRecipients = Nothing ' Reset Recipient List
            CCRecipients = New MIMERecipients
            CCRecipients.AppendAddresses(sCCRecipients)
        End If

        If Not (sBCCRecipients Is Nothing) Then
            BCCRecipients = Nothing ' Reset Recipient List
            BCCRecipients = New MIMERecipients
            BCCRecipients.AppendAddresses(sBCCRecipients)
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Rewrites each img src that starts with "cid:" (any case) to a getcontent.aspx request and
    ''' keeps the old value in an "originalsrc" attribute. Example: "cid:logo1" becomes
    ''' "getcontent.aspx?CID=logo1". The XPath contains() test is case-sensitive, so a src written
    ''' only with "CID:" is not selected. With no matching images, or on an exception, the input
    ''' string is returned as given rather than re-serialised by the parser.
    ''' </summary>
    Public Function ConvertIMGCIDToGetContent(ByVal sHTML As String) As String


        Dim oDoc As New HtmlAgilityPack.HtmlDocument
        Dim sSRC As String = ""

        oDoc.LoadHtml(sHTML)

        Try
            Dim oImgNodes As HtmlAgilityPack.HtmlNodeCollection = oDoc.DocumentNode.SelectNodes("//img[contains(@src,'cid:')]")

            Dim sCID As String = ""

            If Not (oImgNodes Is Nothing) Then
                For Each oNode As HtmlAgilityPack.HtmlNode In oImgNodes
                    sCID = oNode.Attributes("src").Value

                    If (sCID.StartsWith("cid:", StringComparison.InvariantCultureIgnoreCase)) Then
                        sSRC = oNode.Attributes("src").Value
                        oNode.Attributes.Add("originalsrc", sSRC)
                        oNode.Attributes("src").Value = "getcontent.aspx?CID=" & sSRC.Substring(4) '' Update CID 
                    End If
                Next

                sHTML = oDoc.DocumentNode.OuterHtml
            End If
        Catch ex As Exception

        End Try
        Return sHTML
    End Function

    ''' <summary>
    ''' Keeps the parts and quotes nothing, unlike SmartForward; bodies are replaced only when
    ''' given. ClearRecipients empties all three lists before SetRecipients, so CC stays empty when
    ''' sCCRecipients is Nothing, and BCC always ends empty.
    ''' </summary>
    Public Function Forward(ByVal sToRecipients As String, ByVal sCCRecipients As String, ByVal sSubject As String, Optional ByVal TextContent As String = Nothing, Optional ByVal HTMLContent As String = Nothing) As Boolean

        If Not (HTMLContent Is Nothing) Then SetBodyHTML(HTMLContent)
        If Not (TextContent Is Nothing) Then SetBodyText(TextContent)

        '' Set Recipients by Members
        ClearRecipients()
        SetRecipients(sToRecipients, sCCRecipients)


        If Not (sSubject Is Nothing) AndAlso Not String.IsNullOrEmpty(sSubject) Then
            Subject = sSubject
            '' Set Subject Field
        End If

        Return True
    End Function
    ''' <summary>
    ''' oRecipList is ByRef, so a Nothing field passed in receives the new list. Returns the
    ''' AppendAddresses result, or False when sRecips is empty.
    ''' </summary>
    Public Function AddRecipients(ByRef oRecipList As MIMERecipients, ByVal sRecips As String)
        Dim bResult As Object = False

        If Not (String.IsNullOrEmpty(sRecips)) Then
            If oRecipList Is Nothing Then oRecipList = New MIMERecipients
            bResult = oRecipList.AppendAddresses(sRecips)
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Builds the "Original Message" block placed above a quoted body. Any sMsgFormat containing
    ''' "HTML" in any case gives markup, with values escaped by EncodeHtmlText and address lists
    ''' formatted by FormatAddressListAsHTML. Otherwise it gives plain lines, with From, To and
    ''' Subject HTML-decoded. The Cc line is added only for a non-empty sCCRecipients, and both
    ''' forms end with a blank line.
    ''' </summary>
    Public Shared Function GetReplyPrefix(ByVal sMsgFormat As String, ByVal sFromRecipient As String, ByVal sFromRecipientEmail As String, ByVal sToRecipients As String, ByVal sCCRecipients As String, ByVal sReceived As String, ByVal sSubject As String) As String
        Dim sPrefix As String = ""

        If sMsgFormat.ToUpper().Contains("HTML") Then
            sPrefix = "<br /><strong>----- Original Message -----</strong><br />" & vbCrLf

            sPrefix = sPrefix & "<strong>From:</strong> " & EncodeHtmlText(PriraTo.TransferEncoding.DecodeMIMEHeader(sFromRecipient)) & " [<a href=""mailto:" & EncodeHtmlText(sFromRecipientEmail) & """>mailto:" & EncodeHtmlText(sFromRecipientEmail) & "]</a><br />" & vbCrLf
            sPrefix = sPrefix & "<strong>To:</strong> " & MIMERecipients.FormatAddressListAsHTML(PriraTo.TransferEncoding.DecodeMIMEHeader(sToRecipients)) & "<br />" & vbCrLf

            If Len(sCCRecipients) > 0 Then
                sPrefix = sPrefix & "<strong>Cc:</strong> " & MIMERecipients.FormatAddressListAsHTML(PriraTo.TransferEncoding.DecodeMIMEHeader(sCCRecipients)) & "<br />" & vbCrLf
            End If

            sPrefix = sPrefix & "<strong>Sent:</strong> " & EncodeHtmlText(sReceived) & "<br />" & vbCrLf & "<strong>Subject:</strong> " & EncodeHtmlText(sSubject) & "<br /><br />" & vbCrLf
        Else
            sPrefix = vbCrLf & "----- Original Message -----" & vbCrLf & _
            "From: " & System.Web.HttpUtility.HtmlDecode(PriraTo.TransferEncoding.DecodeMIMEHeader(sFromRecipient)) & " [" & "mailto:" & sFromRecipientEmail & "]" & vbCrLf

            sPrefix = sPrefix & "To: " & System.Web.HttpUtility.HtmlDecode(MIMERecipients.FormatAddressListAsNormal(PriraTo.TransferEncoding.DecodeMIMEHeader(sToRecipients))) & vbCrLf

            If Len(sCCRecipients) > 0 Then
                sPrefix = sPrefix & "Cc: " & MIMERecipients.FormatAddressListAsNormal(PriraTo.TransferEncoding.DecodeMIMEHeader(sCCRecipients)) & vbCrLf
            End If

            sPrefix = sPrefix & "Sent: " & sReceived & vbCrLf & "Subject: " & System.Web.HttpUtility.HtmlDecode(sSubject) & vbCrLf & vbCrLf
        End If

        Return sPrefix
    End Function

    Private Shared Function EncodeHtmlText(ByVal sValue As String) As String
        ' Decoding first keeps already-escaped text from being escaped twice: "&amp;" becomes "&",
        ' then "&amp;" again.
        Return System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.HtmlDecode(sValue))
    End Function


    ''' <summary>
    ''' Like SmartForward, but BoundaryList is cleared, so attachments and other parts of the
    ''' original are dropped before the new bodies are written through SetBodyHTML and SetBodyText.
    ''' The quoted prefix and the old bodies are read before anything is cleared.
    ''' </summary>
    Public Function SmartReply(ByVal sToRecipients As String, ByVal sCCRecipients As String, ByVal sSubject As String, Optional ByVal TextContent As String = Nothing, Optional ByVal HTMLContent As String = Nothing) As Boolean
        Dim bResult As Boolean
        Dim sHeaderText, sHeaderHTML As String
        Dim sFromMIME As String = Me.FromRecipient.Serialise(False)
        Dim sToRecips As String = ""
        If Not (Me.ToRecipients Is Nothing) Then
            sToRecips = Me.ToRecipients.Serialise(",", False)
        End If

        Dim sCCRecips As String = ""
        If Not (Me.CCRecipients Is Nothing) Then
            sCCRecips = Me.CCRecipients.Serialise(",", False)
        End If
        Dim sDateReceived As String = Me.GetDateSent()
        sHeaderText = TextContent & vbCrLf & GetReplyPrefix("text", Me.FromRecipient.DisplayName, Me.FromRecipient.EMailAddress, sToRecips, sCCRecips, sDateReceived, Me.Subject) & Me.GetTextBody()

        sHeaderHTML = HTMLContent & "<br/>" & GetReplyPrefix("html", Me.FromRecipient.DisplayName, Me.FromRecipient.EMailAddress, sToRecips, sCCRecips, sDateReceived, Me.Subject) & Me.GetHTMLBody()

        '' Clear Existing Boundaries 
        BoundaryList.Clear()
        If Not (ToRecipients Is Nothing) Then ToRecipients.Clear()
        If Not (CCRecipients Is Nothing) Then CCRecipients.Clear()

        If Not (BCCRecipients Is Nothing) Then BCCRecipients.Clear()

        If ToRecipients Is Nothing Then ToRecipients = New MIMERecipients
        ToRecipients.AppendAddresses(sToRecipients)

        If CCRecipients Is Nothing Then CCRecipients = New MIMERecipients
        CCRecipients.AppendAddresses(sCCRecipients)
        If Not String.IsNullOrEmpty(sSubject) Then Me.Subject = sSubject '' The Caller Adds RE: If Required

        SetBodyHTML(sHeaderHTML)
        SetBodyText(sHeaderText)

        bResult = True
        Return bResult
    End Function

    ''' <summary>
    ''' Replaces recipients, the subject and any given bodies, keeps the parts and adds no quoted
    ''' text. BCC is emptied and not refilled.
    ''' </summary>
    Public Function Reply(ByVal sToRecipients As String, ByVal sCCRecipients As String, ByVal sSubject As String, Optional ByVal TextContent As String = Nothing, Optional ByVal HTMLContent As String = Nothing) As Boolean
        Dim bResult As Boolean

        If Not (ToRecipients Is Nothing) Then ToRecipients.Clear()
        If Not (CCRecipients Is Nothing) Then CCRecipients.Clear()
        If Not (BCCRecipients Is Nothing) Then BCCRecipients.Clear()
        If ToRecipients Is Nothing Then ToRecipients = New MIMERecipients
        ToRecipients.AppendAddresses(sToRecipients)
        If CCRecipients Is Nothing Then CCRecipients = New MIMERecipients
        CCRecipients.AppendAddresses(sCCRecipients)

        If Not String.IsNullOrEmpty(sSubject) Then Subject = sSubject '' The Caller Adds RE: If Required
        If Not (HTMLContent Is Nothing) Then SetBodyHTML(HTMLContent)
        If Not (TextContent Is Nothing) Then SetBodyText(TextContent)

        bResult = True
        Return bResult
    End Function

    Private Function GetSubjectfromMessage(ByVal sMessage As String) As String
        Dim iPosn As Integer = sMessage.IndexOf(vbCrLf & "Subject:", 0, StringComparison.InvariantCultureIgnoreCase)
        Dim iStartPosn As Integer
        Dim iEndPosn As Integer


        If iPosn > 0 Then
            iStartPosn = iPosn + 10
            iEndPosn = InStr(iPosn, sMessage, vbCrLf)
            If iEndPosn > iStartPosn Then

                Return Mid(sMessage, (iPosn) + 10, iEndPosn - iStartPosn)
            Else
                Return Mid(sMessage, (iPosn) + 10, iEndPosn - iStartPosn)
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Adds a row to dt_Attachment when IsAttachment accepts oBoundary under the two flags, and
    ''' returns whether it did. The file name prefers the encoded disposition name, then the plain
    ''' one; the type name prefers the Content-Type name. UnNamedAttachmentIndex and sAttachmentList
    ''' are ByRef and carried across calls, so numbering and duplicate counts run through the whole
    ''' message.
    ''' </summary>
    Private Function AddAttachmentBoundary(ByRef dt_Attachment As DataTable, ByRef oBoundary As MIMEBoundary, ByRef UnNamedAttachmentIndex As Integer, ByRef sAttachmentList As String, Optional ByVal bTreatComplexTypesAsAttachments As Boolean = True, Optional ByVal bIncludeInlineContent As Boolean = False) As Boolean
        Dim bResult As Boolean = False

        ' Accepts MimeBoundaryList List of Boundaries, Writes to Attachment Datatable 
        If (oBoundary.IsAttachment(bTreatComplexTypesAsAttachments, bIncludeInlineContent)) Then
            Dim dr_Attachment As DataRow = dt_Attachment.NewRow()

            '' First Set Information that Can Be Obtained Directly From Header/disposition Deserialisation
            dr_Attachment.Item("ContentType") = IIf(String.IsNullOrEmpty(oBoundary.ContentType), "", oBoundary.ContentType)
            dr_Attachment.Item("ContentTransferEncoding") = IIf(String.IsNullOrEmpty(oBoundary.ContentTransferEncoding), "", oBoundary.ContentTransferEncoding)
            dr_Attachment.Item("ContentDeposition") = IIf(String.IsNullOrEmpty(oBoundary.ContentDisposition), "", oBoundary.ContentDisposition)

            If Not (String.IsNullOrEmpty(oBoundary.EncodedContentDispositionName)) Then
                dr_Attachment.Item("ContentDepositionFileName") = oBoundary.EncodedContentDispositionName
            ElseIf Not (String.IsNullOrEmpty(oBoundary.ContentDispositionName)) Then
                dr_Attachment.Item("ContentDepositionFileName") = oBoundary.ContentDispositionName
            Else
                dr_Attachment.Item("ContentDepositionFileName") = ""
            End If

            If Not (String.IsNullOrEmpty(oBoundary.ContentDispositionName)) Then
                dr_Attachment.Item("ContentDepositionDisplayName") = oBoundary.ContentDispositionName
            Else
                dr_Attachment.Item("ContentDepositionDisplayName") = ""
            End If
            If Not (String.IsNullOrEmpty(oBoundary.ContentTypeName)) Then
                dr_Attachment.Item("ContentTypeName") = oBoundary.ContentTypeName
            ElseIf Not (String.IsNullOrEmpty(oBoundary.ContentDispositionName)) Then
                dr_Attachment.Item("ContentTypeName") = oBoundary.ContentDispositionName
            End If


            dr_Attachment.Item("ContentUID") = (oBoundary.UID)
            dr_Attachment.Item("ContentID") = IIf(String.IsNullOrEmpty(oBoundary.ContentId), "", oBoundary.ContentId)
            dr_Attachment.Item("ContentSize") = (oBoundary.GetSize())

            ''
            '' Generate unnamed inline attachments, for unloaded boundaries
            ''
            If String.IsNullOrEmpty(oBoundary.ContentDispositionName) And (String.IsNullOrEmpty(oBoundary.ContentTypeName)) Then
                ' Parts with neither name are given one. An embedded message/rfc822 part is named
                ' from its own decoded subject plus AttachmentExtension, passed through
                ' ValidateSubjectAsFilename, and uses no number. Any other part takes the next
                ' number, so the first unnamed part becomes "ATT00001.dat" and the twelfth
                ' "ATT00012.dat". The type comparison is case-sensitive.
                If (oBoundary.ContentType = "message/rfc822") Then
                    ' Embedded Content
                    '20120710 Extends Embedded Content Management
                    Dim sFileName As String = ""
                    Dim sSubject As String = ""
                    Dim oMIMEMessage = New MIMEMessage()

                    ' The embedded part is parsed as a separate message from its stored text so
                    ' that its Subject header can be read.
                    oMIMEMessage.Load(oBoundary.BoundaryContent)
                    Dim sHeader As String = oMIMEMessage.GetHeaderValue("Subject", HeaderItem.EncodingType.None)
                    '' Tabled 20111219 Encoding - Decoding 
                    sSubject = PriraTo.TransferEncoding.DecodeMIMEHeader(sHeader, "")
                    sSubject = MIMEUtility.ValidateSubjectAsFilename(sSubject & AttachmentExtension)

                    dr_Attachment.Item("ContentDepositionFileName") = sSubject
                    dr_Attachment.Item("ContentTypeName") = dr_Attachment.Item("ContentDepositionFileName")
                    '' Do Not Increment UnNamedAttachmentIndex
                Else
                    UnNamedAttachmentIndex = UnNamedAttachmentIndex + 1
                    dr_Attachment.Item("ContentDepositionFileName") = "ATT" & String.Format("{0:d5}", UnNamedAttachmentIndex) & ".dat"
                    dr_Attachment.Item("ContentTypeName") = dr_Attachment.Item("ContentDepositionFileName")
                End If
            Else
                ' When only one of the two names is known, it fills whichever column is still
                ' empty. A missing disposition name replaces the file name with the Content-Type
                ' name.
                If String.IsNullOrEmpty(oBoundary.ContentDispositionName) Then dr_Attachment.Item("ContentDepositionFileName") = (oBoundary.ContentTypeName)
                If String.IsNullOrEmpty(oBoundary.ContentTypeName) Then dr_Attachment.Item("ContentTypeName") = oBoundary.ContentDispositionName
            End If

            ' A display name not yet in the tab-separated list (case-insensitive search) gives a
            ' count of 1. Otherwise the count is the number of entries that CountItems finds for a
            ' tab plus this row's file name, plus one; if it finds two, the row gets 3.
            If (Strings.InStr(1, sAttachmentList & vbTab, oBoundary.GetDisplayName(), CompareMethod.Text) <= 0) Then
                dr_Attachment.Item("ContentCount") = 1
            Else
                dr_Attachment.Item("ContentCount") = PriraTo.modStrings.CountItems(sAttachmentList, vbTab & dr_Attachment.Item("ContentDepositionFileName")) + 1
            End If


            ' Every row's file name is appended after a tab, including the first, which is what
            ' lets the search above match whole entries.
            sAttachmentList = sAttachmentList & vbTab & dr_Attachment.Item("ContentDepositionFileName")
            dt_Attachment.Rows.Add(dr_Attachment)

            bResult = True
        End If

        Return bResult
    End Function


    ''' <summary>
    ''' Returns a table with ten string columns and one row per part treated as an attachment. The
    ''' message itself is tested first, then each direct part in list order. Parts with no CharSet
    ''' take the message's CharSet before the test, which changes those parts. An exception stops
    ''' the walk, and the rows added so far are returned.
    ''' </summary>
    Public Function ListAttachments(Optional ByVal bTreatComplexTypesAsAttachments As Boolean = True, Optional ByVal bIncludeInlineContent As Boolean = False) As DataTable
        Dim dtAttachments As DataTable = New DataTable("Folders")

        dtAttachments.Columns.Add("ContentType", GetType(String))
        dtAttachments.Columns.Add("ContentTypeName", GetType(String))
        dtAttachments.Columns.Add("ContentTransferEncoding", GetType(String))
        dtAttachments.Columns.Add("ContentDeposition", GetType(String))
        dtAttachments.Columns.Add("ContentDepositionFileName", GetType(String))
        dtAttachments.Columns.Add("ContentDepositionDisplayName", GetType(String))
        dtAttachments.Columns.Add("ContentID", GetType(String))
        dtAttachments.Columns.Add("ContentSize", GetType(String))
        dtAttachments.Columns.Add("ContentUID", GetType(String))
        dtAttachments.Columns.Add("ContentCount", GetType(String))


        Dim iUnNamedAttachmentIndex As Integer = 0
        Dim sAttachmentList As String = ""
        Try

            AddAttachmentBoundary(dtAttachments, Me, iUnNamedAttachmentIndex, sAttachmentList, bTreatComplexTypesAsAttachments, bIncludeInlineContent)
            Dim oBoundary As MIMEBoundary


            For Each oBoundary In BoundaryList
                If String.IsNullOrEmpty(oBoundary.CharSet) Then oBoundary.CharSet = Me.CharSet
                AddAttachmentBoundary(dtAttachments, oBoundary, iUnNamedAttachmentIndex, sAttachmentList, bTreatComplexTypesAsAttachments, bIncludeInlineContent)
            Next

        Catch ex As Exception

        End Try

        Return dtAttachments
    End Function

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

#End Region

    ''' <summary>
    ''' Calling Dispose does not empty the message; Close or Clear does that.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
