Imports PriraTo.modQuotedPrintable
Imports PriraTo.modStrings
Imports PriraTo.TransferEncoding


''' <summary>
''' Flat list of the parts found in a message, in the order they are read. Parts nested inside a
''' multipart container go into the same list as the container.
''' </summary>
<CLSCompliant(True)> _
Public Class MIMEBoundaryList
    Inherits System.Collections.Generic.List(Of MIMEBoundary)
    ' Prevent infinite loops, if the boundary parsing is bad
    Public MaxBoundaries As Integer
    Private _AttachmentExtension As String

    Public Sub New()
        Me.MaxBoundaries = 100
    End Sub

    Public Property AttachmentExtension As String
        Get
            Return _AttachmentExtension
        End Get
        Set(value As String)
            _AttachmentExtension = value
        End Set
    End Property

    Public Enum MIMEBoundaryTypeFilter
        All
        AttachmentsOnly
        ExcludeAttachments
    End Enum

    ''' <summary>
    ''' Returns the index just past SeekItem, or -1 when SeekItem is absent. A match at index 0 is
    ''' not skipped, so 0 comes back unchanged.
    ''' </summary>
    Private Function FindAndSkipOver(ByRef Content As String, SeekItem As String, StartOfBoundaryPos As Integer)
        Dim ItemPos = Content.IndexOf(SeekItem, StartOfBoundaryPos)
        If (ItemPos > 0) Then
            ItemPos += SeekItem.Length
        End If

        Return ItemPos
    End Function

    ''' <summary>
    ''' Returns the first index at or after IndexPos that is not CR, LF, tab or space, or
    ''' Content.Length when only white space remains. A negative IndexPos comes back unchanged, and
    ''' empty or Nothing content gives 0.
    ''' </summary>
    Private Function SkipHeaderWhiteSpaceEx(ByRef ContentBuffer As String, ByRef IndexPos As Integer) As Integer
        If IndexPos < 0 Then
            Return IndexPos
        End If

        Dim Pos As Integer = IndexPos
        If Not String.IsNullOrEmpty(ContentBuffer) Then
            Do Until Pos >= ContentBuffer.Length
                If ContentBuffer(Pos) = vbCr Or ContentBuffer(Pos) = vbLf Or ContentBuffer(Pos) = vbTab Or ContentBuffer(Pos) = Chr(32) Then
                Else
                    Exit Do
                End If

                Pos += 1                         ' skip white space
            Loop
        Else
            Pos = 0
        End If

        Return Pos
    End Function

    ''' <summary>
    ''' The match is a case-insensitive substring test, so a short value such as "text/" matches any
    ''' text part. The first part in list order that passes the filter wins, and Nothing is returned
    ''' when none does.
    ''' </summary>
    Public Function GetBoundaryByContentType(sContentType As String, Optional BoundaryFilter As MIMEBoundaryTypeFilter = MIMEBoundaryTypeFilter.ExcludeAttachments) As MIMEBoundary
        For Each boundary In Me
            If boundary.ContentType.ToLowerInvariant.Contains(sContentType.ToLowerInvariant) Then
                Select Case BoundaryFilter
                    Case MIMEBoundaryTypeFilter.All
                        Return boundary
                    Case MIMEBoundaryTypeFilter.AttachmentsOnly
                        If boundary.IsAttachment(True, True) Then
                            Return boundary
                        End If
                    Case MIMEBoundaryTypeFilter.ExcludeAttachments
                        If Not boundary.IsAttachment(False, False) Then
                            Return boundary
                        End If
                End Select
            End If
        Next
        Return Nothing
    End Function

    Public Function HasAttachments() As Boolean
        For Each Item As MIMEBoundary In Me
            If Item.IsAttachment(True, False) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Reads the parts between the delimiters of ParentBoundary, adds them to this list and
    ''' recurses into multipart parts. StartOfBoundaryPos is advanced by reference so the caller
    ''' resumes after the parsed region. Parts are numbered only when LastBoundaryUID starts at zero
    ''' or above, and that counter is shared across the recursion.
    ''' </summary>
    Public Function GetBoundaryList(ByRef Content As String, ByRef StartOfBoundaryPos As Integer, ParentBoundary As MIMEBoundary, Optional ByRef LastBoundaryUID As Integer = -1, Optional SaveFormattingBoundaries As Boolean = False) As Boolean
        Dim Proceed As Integer = 1
        ' NOTE staring pos = location of the Parent.BoundaryID

        If ParentBoundary IsNot Nothing Then
            Dim ParentDelimiter As String = ""
            If Not String.IsNullOrEmpty(ParentBoundary.BoundaryId) Then
                ParentDelimiter = "--" & ParentBoundary.BoundaryId
                ' Find the parent's delimiter, then move past the line break (CRLF or LF) that
                ' ends its line. A missing delimiter gives -1, and a match at index 0 stays 0;
                ' both skip all parsing below.
                StartOfBoundaryPos = Content.IndexOf(ParentDelimiter, StartOfBoundaryPos)
                If (StartOfBoundaryPos > 0) Then
                    Dim LFPos As Integer = Content.IndexOf(vbLf, StartOfBoundaryPos)
                    If LFPos > 0 Then
                        StartOfBoundaryPos = FindAndSkipOver(Content, vbLf, LFPos)
                    End If
                End If

            End If
        End If
        '//
        '// Process boundaries that are lower in the stack than the parent
        Dim bLastElementReached As Boolean = False
        If StartOfBoundaryPos > 0 Then
            Dim BoundaryCount As Integer = 0
            Dim BoundaryEnd As Integer
            Dim bLastContainerReached As Boolean = False
            Do ' Get all of the boundaries when boundaries are contained below other boundaries
                Dim bNoHeaderBlock = False
                Dim Boundary As New MIMEBoundary
                '//
                '// Set up the boundary properties
                If StartOfBoundaryPos >= Content.Length Then
                    Exit Do
                End If

                ' Pre-amble (if the boundary has an associated container)
                If (Content(StartOfBoundaryPos) = vbCr) Then StartOfBoundaryPos += 1
                ' A line break straight after the delimiter means the part has no header block, so
                ' its headers are set empty rather than read.
                If (Content(StartOfBoundaryPos) = vbLf) Then
                    StartOfBoundaryPos += 1
                    bNoHeaderBlock = True
                End If

                StartOfBoundaryPos = SkipHeaderWhiteSpaceEx(Content, StartOfBoundaryPos)
                If StartOfBoundaryPos >= Content.Length Then
                    Exit Do
                End If   ' Avoid out of bounds errors

                '// Get boundary header (fields/values)
                If bNoHeaderBlock Then
                    Boundary.HeadersContent = String.Empty
                Else
                    Boundary.GetHeaderBlock(Content, StartOfBoundaryPos)
                End If

                Boundary.DeserialiseHeaders(False)
                Boundary.GetBoundaryElements(True) ' get boundary identifier and attachment name
                '// -------------------------------------
                '// Recursive function to get boundaries
                '// -------------------------------------
                If StartOfBoundaryPos > 0 Then
                    ' A container recurses with itself as parent, and its own content is not
                    ' stored. The nested call passes False, so containers below this level are
                    ' never added to the list.
                    If Boundary.ContentType.ToLowerInvariant.Contains("multipart/") Then
                        StartOfBoundaryPos = SkipHeaderWhiteSpaceEx(Content, StartOfBoundaryPos)
                        '// The boundary itself has a boundary line, mark it as a "container"
                        If SaveFormattingBoundaries Then
                            Boundary.ClearContent()
                            If LastBoundaryUID >= 0 Then
                                LastBoundaryUID += 1
                                Boundary.BoundaryIndex = LastBoundaryUID
                            End If

                            Add(Boundary)
                            If Count > MaxBoundaries Then
                                Proceed = 0
                            End If                  ' Default is 100
                        End If

                        GetBoundaryList(Content, StartOfBoundaryPos, Boundary, LastBoundaryUID, False) ' There are more boundaries nested underneath (get them).
                        bLastContainerReached = False
                    Else
                        bLastContainerReached = True
                    End If

                    ' Without a parent there is no delimiter to search for. BoundaryEnd keeps its
                    ' initial 0, and the loop ends after one part.
                    If ParentBoundary IsNot Nothing Then
                        Dim ParentDelimiter As String = "--" & ParentBoundary.BoundaryId
                        StartOfBoundaryPos = SkipHeaderWhiteSpaceEx(Content, StartOfBoundaryPos)
                        ' An empty parent boundary id makes the part run to the end of Content.
                        If Not String.IsNullOrEmpty(ParentBoundary.BoundaryId) And StartOfBoundaryPos >= 0 Then
                            BoundaryEnd = Content.IndexOf(ParentDelimiter, StartOfBoundaryPos)
                        Else
                            BoundaryEnd = Content.Length
                        End If

                        ' IndexOf returns -1 when the closing delimiter is missing, which ends the
                        ' loop.
                        If BoundaryEnd > 0 Then
                            If bLastContainerReached Then
                                If LastBoundaryUID >= 0 Then
                                    LastBoundaryUID += 1
                                    Boundary.BoundaryIndex = LastBoundaryUID
                                End If

                                ' Plump the content into the boundary container. The line break before
                                ' the delimiter belongs to the delimiter (RFC 2046).
                                Dim ContentEnd As Integer = BoundaryEnd
                                If ContentEnd > StartOfBoundaryPos AndAlso Content(ContentEnd - 1) = vbLf Then ContentEnd -= 1
                                If ContentEnd > StartOfBoundaryPos AndAlso Content(ContentEnd - 1) = vbCr Then ContentEnd -= 1
                                Boundary.SetContentBySegment(Content, StartOfBoundaryPos, ContentEnd)
                                '// There are no more boundaries, this finishes the last boundary.
                                If Boundary.ContentType = "message/rfc822" AndAlso String.IsNullOrEmpty(Boundary.EncodedContentDispositionName) Then

                                    ' An attached message with no file name is named after its
                                    ' decoded Subject, or ATTnnnnn when the subject is empty. With
                                    ' two parts already listed and AttachmentExtension ".eml" that
                                    ' is "ATT00003.eml". ContentType must equal "message/rfc822"
                                    ' exactly, in lower case.
                                    Dim sHeader = ""
                                    Dim sFileName = ""
                                    Dim oMessage = New MIMEMessage()
                                    oMessage.Load(Boundary.BoundaryContent)
                                    Dim sRawSubject = oMessage.GetHeaderValue("Subject", HeaderItem.EncodingType.None, False)
                                    Dim sCharSet = ""
                                    sHeader = DecodeMIMEHeader(sRawSubject, sCharSet, False, False)
                                    If String.IsNullOrEmpty(sHeader) Then
                                        sFileName = "ATT" & String.Format("{0:d5}", Me.Count + 1) & Me.AttachmentExtension
                                    Else
                                        sFileName = MIMEUtility.ValidateSubjectAsFilename(sHeader & Me.AttachmentExtension)
                                    End If

                                    Boundary.ContentDispositionName = sFileName
                                    Boundary.ContentTypeName = sFileName
                                End If

                                Add(Boundary)
                            End If
                            '// Remove the end boundary plus white space
                            BoundaryEnd += ParentDelimiter.Length

                            ' Two dashes right after the delimiter mark the closing one, and any
                            ' text after it is left unread. Otherwise the next part starts on the
                            ' line after the delimiter.
                            If BoundaryEnd <= Content.Length - 2 Then
                                If Content.Substring(BoundaryEnd, 2) = "--" Then
                                    StartOfBoundaryPos = BoundaryEnd + 2 ' the rest of the message, if there is any rubbish at the bottom of the content
                                    bLastElementReached = True
                                Else
                                    '// Skip the rest of the delimiter line only, so a blank line after it still marks a part with no headers
                                    StartOfBoundaryPos = BoundaryEnd
                                    StartOfBoundaryPos = FindAndSkipOver(Content, vbLf, StartOfBoundaryPos)
                                    If StartOfBoundaryPos < 0 Then StartOfBoundaryPos = Content.Length
                                End If
                            Else
                                '// Must be the last boundary in the hierarchy
                                bLastElementReached = True
                            End If
                        Else
                            '//
                            '// Missing closing boundary caused by user error or attack!
                            '// Still, we should try to show the content.
                            '//
                            Proceed = 0 ' stop
                            Exit Do
                        End If

                    End If

                Else

                    '// Missing closing boundary caused by user error or attack!
                    '// Still, we should try to show the content.
                    Proceed = 0 ' stop
                    BoundaryEnd = 0
                    Exit Do
                End If

            Loop While BoundaryEnd > 0 And Not bLastElementReached And Proceed = 1
        End If

    End Function

    ''' <summary>
    ''' Parses without numbering parts and without keeping multipart containers.
    ''' </summary>
    Public Sub Parse(ByRef Content As String, ByRef ContentPos As Integer, ParentBoundary As MIMEBoundary)
        GetBoundaryList(Content, ContentPos, ParentBoundary)
    End Sub

End Class
