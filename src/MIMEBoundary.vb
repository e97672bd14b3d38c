Imports PriraTo.modQuotedPrintable
Imports PriraTo
Imports PriraTo.modStrings
Imports System.Web

''' <summary>
''' Represents a single MIME boundary or an unbounded message.
''' Multiple copies of this object can be contained in a 
''' collection that represents a complete MIME message structure.
''' </summary>
''' <remarks></remarks>
<CLSCompliant(True)> Public Class MIMEBoundary

  ''' <summary>
  ''' Raw header values.
  ''' </summary>
  ''' <remarks></remarks>
  Public HeadersContent As String

  ''' <summary>
  ''' Raw boundary content.
  ''' </summary>
  ''' <remarks></remarks>
  Public BoundaryContent As String

  ''' <summary>
  ''' The EndOfLine delimiter used on this boundary.
  ''' </summary>
  ''' <remarks></remarks>
  Public EndOfLineDelimiter As String = vbCrLf

  ''' <summary>
  ''' Store the decoded version of the Header Item for Content Type
  ''' </summary>
  ''' <remarks></remarks>
  Public ContentType As String

  ''' <summary>
  ''' Holds the Boundary Identifier - only useful for the top level boundary, so if the 
  ''' content type is multi-part or multi-part related, then this will hold the 
  ''' boundaryid.
  ''' </summary>
  ''' <remarks></remarks>
  Public BoundaryId As String

  ''' <summary>
  ''' Content ID for this boundary.
  ''' </summary>
  ''' <remarks></remarks>
  Public ContentId As String

  ''' <summary>
  ''' Content location for this boundary.
  ''' </summary>
  ''' <remarks></remarks>
  Public ContentLocation As String

  ''' <summary>
  ''' Represents the character encoding used on this boundary.
  ''' </summary>
  ''' <remarks></remarks>
  Public CharSet As String

  ''' <summary>
  ''' Boundary disposition indicates the attachment status of this
  ''' boundary.
  ''' </summary>
  ''' <remarks></remarks>
  Public ContentDisposition As String

  ''' <summary>
  ''' The transfer encoding used on this boundary.
  ''' </summary>
  ''' <remarks></remarks>
  Public ContentTransferEncoding As String

  ''' <summary>
  ''' The content-disposition-filename exactly as it appears in the message.
  ''' </summary>
  ''' <remarks></remarks>
  Public EncodedContentDispositionName As String

  ''' <summary>
  ''' The content-disposition-filename decoded into useable format.
  ''' </summary>
  ''' <remarks></remarks>
  Public ContentDispositionName As String

  ''' <summary>
  ''' The content-type-filename decoded into useable format.
  ''' </summary>
  ''' <remarks></remarks>
  Public ContentTypeName As String

  ''' <summary>
  ''' Holds the boundary index, this is filled in when all
  ''' the boundaries are processed after detection.
  ''' </summary>
  ''' <remarks></remarks>
  Public BoundaryIndex As Integer

  Public UID As Guid = Guid.NewGuid()
  Public HeaderValues As New HeadersCollection

  Private _AttachmentExtension As String = ""

  Property AttachmentExtension() As String
    Get
      Return _AttachmentExtension
    End Get
    Set(ByVal value As String)
      _AttachmentExtension = value
    End Set
  End Property

  Public Function GetDisplayName() As String

    Dim sName As String = ""

    ' The Content-Disposition file name is preferred over the Content-Type name. The result is an
    ' empty string when neither is set.
    If Not String.IsNullOrEmpty(ContentDispositionName) Then
      sName = ContentDispositionName
    ElseIf Not String.IsNullOrEmpty(ContentTypeName) Then
      sName = ContentTypeName
    End If

    Return sName
  End Function

  Public Sub New()

  End Sub

  ''' <summary>
  ''' Create a new boundary with all the necessary
  ''' parameters.
  ''' </summary>
  ''' <param name="sContentType">Content type, in MIME format.</param>
  ''' <param name="arrBoundaryData">data to encode into the boundary.</param>
  ''' <param name="sTransferEncoding">Encoding to store the data as, default is Base64.</param>
  ''' <param name="sCharSet">Character set, for text types, default value is UTF-8</param>
  ''' <param name="FileName">File name of the attachment.</param>
  ''' <param name="DisplayName">Name to display for this attachment.</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal sContentType As String, ByRef arrBoundaryData() As Byte, ByVal sTransferEncoding As String, Optional ByVal sCharSet As String = Nothing, Optional ByVal FileName As String = Nothing, Optional ByVal DisplayName As String = Nothing)
    SetDetails(sContentType, arrBoundaryData, sTransferEncoding, sCharSet, FileName, DisplayName)
  End Sub

  Public Function GetSize() As Integer

    GetSize = 0

    If (Not String.IsNullOrEmpty(BoundaryContent)) Then
      GetSize = BoundaryContent.Length
      If ContentTransferEncoding.ToLowerInvariant = "base64" Then
        ' This is an estimate of the decoded byte count, since base64 turns 3 bytes into 4
        ' characters and line breaks add more. 1000 characters report as 730.
        GetSize = CType(0.73 * GetSize, Int64)
      End If
    End If

  End Function

  Public Sub SetDetails(ByVal sContentType As String, ByRef arrBoundaryData() As Byte, ByVal sTransferEncoding As String, Optional ByVal sCharSet As String = Nothing, Optional ByVal sFileName As String = Nothing, Optional ByVal sDisplayName As String = Nothing)
    'If DisplayName is specified but not FileName, then use DisplayName as the FileName.
    'If FileName is specified but not DisplayName, then use FileName as the DisplayName.

    ContentType = sContentType
    CharSet = sCharSet

    ' A FileName of "a.pdf" with no DisplayName sets both to "a.pdf". The reverse also holds.
    If String.IsNullOrEmpty(sDisplayName) Then sDisplayName = sFileName
    If String.IsNullOrEmpty(sFileName) Then sFileName = sDisplayName

    SetBoundaryContent(arrBoundaryData, sTransferEncoding)

    Dim sContentTypeExtended As String = sContentType
    If Not String.IsNullOrEmpty(sDisplayName) Then
      ContentTypeName = sDisplayName
      sContentTypeExtended &= ";" & vbCrLf & vbTab & "name=" & Chr(34) & sDisplayName & Chr(34)
    End If
    If Not String.IsNullOrEmpty(sCharSet) Then sContentTypeExtended &= ";" & vbCrLf & vbTab & "charset=" & Chr(34) & CharSet & Chr(34)

    SetHeaderValue("Content-Type", sContentTypeExtended)
    SetHeaderValue("Content-Transfer-Encoding", sTransferEncoding)
    ' A set ContentId takes precedence over the file name. Inline parts get Content-ID and no
    ' Content-Disposition, so ContentId must be assigned before SetDetails is called.
    If Not String.IsNullOrEmpty(ContentId) Then
      SetHeaderValue("Content-ID", "<" & ContentId & ">")
    ElseIf Not String.IsNullOrEmpty(sFileName) Then
      ContentDisposition = "attachment"
      SetHeaderValue("Content-Disposition", ContentDisposition & ";" & vbCrLf & vbTab & "filename=" & Chr(34) & sFileName & Chr(34))
    End If

  End Sub

  ''' <summary>
  ''' Generates a string with the boundary content.
  ''' </summary>
  ''' <returns>A string containing the boundary.</returns>
  ''' <remarks></remarks>
  Public Function Serialise() As String

    SerialiseHeaders()

    Serialise = HeadersContent & vbCrLf
    Serialise &= BoundaryContent

  End Function

  ''' <summary>
  ''' Builds a header block and content block from the current HeaderValues.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub SerialiseHeaders()

    HeadersContent = HeaderValues.Serialise

  End Sub

  ''' <summary>
  ''' Determine if the contents of this boundary is a complex
  ''' type that should be treated as an attachment.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function IsComplexType() As Boolean

    If Not String.IsNullOrEmpty(ContentType) Then
      ' The comparison is exact, so ContentType must hold the lowercase-comparable media type
      ' without parameters.
      IsComplexType = Array.IndexOf(New String() {"message/rfc822", "text/calendar", "message/delivery-status", "application/mac-binhex40"}, ContentType.ToLowerInvariant) > -1
    Else
      Return False
    End If

  End Function

  ''' <summary>
  ''' Determine if a boundary is an attachment or not, if this boundary
  ''' is an attachment then it is set as such and the display name is 
  ''' also made available in this procedure.
  ''' </summary>
  ''' <param name="bTreatComplexTypesAsAttachments">Treat contents such as RFC822 as attachment boundaries.</param>
  ''' <param name="bIncludeInlineContent">If true then inline content will be included such as <img href=""cid:xyz"">, the cid will be set as the attachment name.</param>
  ''' <returns>True if this boundary is an attachment.</returns>
  ''' <remarks></remarks>
  Public Function IsAttachment(Optional ByVal bTreatComplexTypesAsAttachments As Boolean = True, Optional ByVal bIncludeInlineContent As Boolean = False) As Boolean

    IsAttachment = False

    ' Any exception below is swallowed, and the part is then reported as not an attachment.
    Try
      If Not String.IsNullOrEmpty(ContentTypeName) Then
        Return True
      End If

      Dim bContentHeadersShowAttachment As Boolean = Not String.IsNullOrEmpty(ContentDisposition)
      If bIncludeInlineContent AndAlso bContentHeadersShowAttachment = False Then
        bContentHeadersShowAttachment = Not String.IsNullOrEmpty(ContentId)
      End If

      If bContentHeadersShowAttachment Then
        If ContentDisposition IsNot Nothing AndAlso ContentDisposition.ToLowerInvariant().Contains("attachment") Then
          Return True
        ElseIf bTreatComplexTypesAsAttachments AndAlso IsComplexType() Then
          Return True
        ElseIf bIncludeInlineContent AndAlso If(ContentDisposition Is Nothing, False, ContentDisposition.ToLowerInvariant().Contains("inline")) Then
          Return True
        ElseIf ContentType.ToLowerInvariant Like "application/*" Then
          Return True
        ElseIf ContentType.ToLowerInvariant Like "image/*" Then
          Return True
        ElseIf Not String.IsNullOrEmpty(ContentDispositionName) Then
          Return True
        End If

      End If
    Catch ex As Exception

    End Try

    Return False
  End Function

  ''' <summary>
  ''' Generates a string from a string segment to serve
  ''' as the boundary contents.
  ''' </summary>
  ''' <param name="Content">Segment to be examined.</param>
  ''' <param name="StartPos">String index to start copy operation.</param>
  ''' <param name="EndPos">String index to end copy operation, optional, leave blank to use to end of content.</param>
  ''' <remarks></remarks>
  Public Sub SetContentBySegment(ByRef Content As String, ByVal StartPos As Integer, Optional ByVal EndPos As Integer = -1)

    ' StartPos is 0-based either way. An EndPos of zero or less, including the default -1, copies
    ' to the end. An EndPos at or before StartPos gives an empty body.
    If EndPos > 0 Then
      Dim iLen As Integer = EndPos - StartPos
      If iLen > 0 Then
        BoundaryContent = Content.Substring(StartPos, iLen)
      Else
        BoundaryContent = ""
      End If
    Else
      BoundaryContent = Mid(Content, StartPos + 1)
    End If

  End Sub

  ''' <summary>
  ''' Clear out the boundary content.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub ClearContent()
    BoundaryContent = ""
  End Sub

  ''' <summary>
  ''' Returns zero if null, otherwise the length of the boundary
  ''' is returned.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetContentLength() As Integer
    If String.IsNullOrEmpty(BoundaryContent) Then
      GetContentLength = 0
    Else
      GetContentLength = BoundaryContent.Length
    End If
  End Function

  ''' <summary>
  ''' Delete an existing header from the header values collection.
  ''' </summary>
  ''' <param name="sHeaderName">Header name to be deleted.</param>
  ''' <remarks>Call this routine to delete a header from the header values collection.</remarks>
  Public Function DeleteHeader(ByVal sHeaderName As String) As Boolean
    DeleteHeader = HeaderValues.Delete(sHeaderName)
  End Function

  Public Function HeaderExists(ByVal sHeaderName As String) As Boolean
    HeaderExists = HeaderValues.HeaderNameExists(sHeaderName)
  End Function

  Function GetValueFromNamePairList(ByRef HeaderValues As HeadersCollection, ByVal sHeaderName As String, Optional ByVal bSearchEntireList As Boolean = False) As String
    GetValueFromNamePairList = HeaderValues.GetValueFromNamePairList(sHeaderName, bSearchEntireList)
  End Function

  ''' <summary>
  ''' Set or add a header, if the header already exists then it's the
  ''' associated value is replaced.
  ''' </summary>
  ''' <param name="sHeaderName">Header name to add or change.</param>
  ''' <param name="sValue">New value.</param>
  ''' <param name="bAllowAdds">Allow adding new headers, if this is set to false and the header doesn't exist not action is taken.</param>
  ''' <remarks></remarks>
  Public Function SetHeaderValue(ByVal sHeaderName As String, ByVal sValue As String, Optional ByVal bAllowAdds As Boolean = True, Optional ByVal HeaderEncoding As HeaderItem.EncodingType = HeaderItem.EncodingType.None, Optional ByVal sCharset As String = "utf-8") As Boolean
    SetHeaderValue = HeaderValues.SetValue(sHeaderName, sValue, bAllowAdds, HeaderEncoding, sCharset)
  End Function

  Public Function GetHeaderValue(ByVal sHeaderName As String, Optional ByVal HeaderEncoding As HeaderItem.EncodingType = HeaderItem.EncodingType.None, Optional SearchEntireList As Boolean = False) As String

    ' Headers are parsed from HeadersContent only while the collection is empty. Once any header
    ' exists, later changes to HeadersContent are not seen until DeserialiseHeaders is called.
    If HeaderValues.Count = 0 Then DeserialiseHeaders()

    Dim sValue As String = GetValueFromNamePairList(HeaderValues, sHeaderName, SearchEntireList)

    If HeaderEncoding = HeaderItem.EncodingType.HeaderMIME Then
      sValue = TransferEncoding.DecodeMIMEHeader(sValue, "utf-8", False, False)
    End If
    Return sValue
  End Function

  ''' <summary>
  ''' Returns the end of header delimiter for this boundary,
  ''' ie \r\n\r\n or \n\n
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function EndOfHeaderDelimiter() As String
    Return EndOfLineDelimiter & EndOfLineDelimiter
  End Function

  Public Shared Function GetMatchingCharacterCount(ByVal sInput As String, ByVal cFind As Char) As Integer
    GetMatchingCharacterCount = 0
    ' The number of split pieces minus one is the number of occurrences: a"b" splits into 3
    ' pieces, giving 2.
    GetMatchingCharacterCount = sInput.Split(New Char() {cFind}).Length - 1
  End Function

  ''' <summary>
  ''' Parses a list of key-value attribute pairs from a delimited list.
  ''' This routine handles attributes enclosed in quotes in case any
  ''' values within the quotes contain the delimiter.
  ''' </summary>
  ''' <param name="sAttributeList">Attribute list to be parsed.</param>
  ''' <param name="bStripQuotes">Quotes are stripped by default.</param>
  ''' <returns>A headers collection containing the attributes and values, if not set will be empty.</returns>
  ''' <remarks></remarks>
  Public Shared Function GetHeaderAttributeList(ByVal sAttributeList As String, Optional ByVal bStripQuotes As Boolean = True) As HeadersCollection
    Dim arrAttributes() As String = sAttributeList.Split(";")
    Dim Attributes As New HeadersCollection
    Dim aItem As New HeaderItem
    Dim aValue As New HeaderItemValueList
    Dim sAttr As String
    Dim sUnbroken As String = ""
    Dim cQuote As Char = Chr(34)
    Dim bQuoteMatched As Boolean

    For Each sAttr In arrAttributes
      ' An attribute that throws while being parsed is dropped, and the rest of the list is still
      ' processed.
      Try

        If sUnbroken.Length > 0 Then sUnbroken &= ";"
        sUnbroken &= sAttr

        ' A quoted value containing ';' is split apart by the Split above, and an odd quote count
        ' means the segment is still open. For example name="a;b.txt" arrives as name="a (one
        ' quote) and b.txt" (one quote), which are rejoined as name="a;b.txt" with two quotes.
        bQuoteMatched = GetMatchingCharacterCount(sUnbroken, cQuote) Mod 2 = 0
        If bQuoteMatched Then
          If sUnbroken.Contains("=") Then
            ' The limit of 2 keeps any later '=' inside the value.
            Dim arrNameValues() As String = sUnbroken.Split("=", 2, StringSplitOptions.RemoveEmptyEntries)
            arrNameValues(0) = arrNameValues(0).Trim
            If arrNameValues.Length > 1 Then
              arrNameValues(1) = arrNameValues(1).Trim
              ' Only one pair of surrounding quotes is removed: "ab" becomes ab. Spaces inside the
              ' quotes are kept.
              If bStripQuotes AndAlso (arrNameValues(1).StartsWith(cQuote) And arrNameValues(1).EndsWith(cQuote)) Then
                arrNameValues(1) = Mid(arrNameValues(1), 2, arrNameValues(1).Length - 2)
              End If
              Attributes.Add(New HeaderItem(arrNameValues(0), arrNameValues(1)))
            Else
              Attributes.Add(New HeaderItem(arrNameValues(0), ""))
            End If
            sUnbroken = ""
          Else
            ' An item without '=' is stored with an empty name. For a Content-Type list this is
            ' the media type, which GetBoundaryElements reads as item 0.
            Attributes.Add(New HeaderItem("", sUnbroken.Trim))
            sUnbroken = ""
          End If
        Else
          ' The segment is still open; the next piece is joined to it above.
        End If

      Catch ex As Exception

      End Try
    Next

    Return Attributes

  End Function

  ''' <summary>
  ''' Takes a string and converts it to a rfc2231 filename, for 
  ''' example: abdce%27aas.ext.  The lead string is the charset, then
  ''' a tick, an optional language specifier and then another tick followed
  ''' by the ecnoded text.
  ''' </summary>
  ''' <param name="sIn">String to decoded.</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function DecodeRFC2231FileName(ByVal sIn As String) As String

    ' The length check keeps a lone quote character, which both starts and ends with a quote, from
    ' reaching Mid with a negative length.
    If sIn.StartsWith("""") And sIn.EndsWith("""") And sIn.Length >= 2 Then
      sIn = Mid(sIn, 2, sIn.Length - 2)
    End If

    Dim sEncoding As String = ""
    Dim sEncText As String = ""
    Dim sOutput As String = ""

    If InStr(sIn, "'") Then

      sEncoding = HeaderItem.GetListItem(sIn, "'", 1)
      sEncText = HeaderItem.GetListItem(sIn, "'", 3)

    Else

      sEncoding = "US-ASCII"
      sEncText = sIn

    End If

    sOutput = ""
    Try
      Dim oEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(sEncoding)
      sOutput = HttpUtility.UrlDecode(sEncText.Replace("+", "%2B"), oEncoding)
    Catch ex As Exception
      ' An unknown or empty charset name makes GetEncoding throw, and the text is then returned
      ' still percent-encoded.
      sOutput = sEncText
    End Try

    Return sOutput

  End Function

  Private Function ParseAttributeAsFileName(ByVal sAttribute As String) As String
    If Not String.IsNullOrEmpty(sAttribute) Then
      Return sAttribute.Replace(vbTab, "")
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' Get a multipart attribute value, some attributes are specified as a single
  ''' value or a sequence, for example cid passed in the Content-Type header
  ''' could be name="summer.gif" or name*0="summer" name*1="gif".
  ''' </summary>
  ''' <param name="Attributes">Attribute collection.</param>
  ''' <param name="sAttrName">Attribute to be retrieved.</param>
  ''' <returns>A string containing the value, with the parts of a sequence joined together.</returns>
  ''' <remarks></remarks>
  Public Function GetMultipartAttribute(ByVal Attributes As HeadersCollection, ByVal sAttrName As String, Optional ByVal bDecode As Boolean = True) As Object

    Dim sAttrValue As String = GetValueFromNamePairList(Attributes, sAttrName)

    If String.IsNullOrEmpty(sAttrValue) Then

      Dim iIndex As Integer = 0
      Dim sPartAttrValue As String = ""

      'check for RFC2231 filenames 
      sPartAttrValue = GetValueFromNamePairList(Attributes, sAttrName & "*")
      If Not String.IsNullOrEmpty(sPartAttrValue) Then
        sAttrValue &= DecodeRFC2231FileName(sPartAttrValue)
      Else
        iIndex = 0
        Dim sCharset As String = "US-ASCII"
        Do
          Dim bEncoded As Boolean = False
          sPartAttrValue = GetValueFromNamePairList(Attributes, sAttrName & "*" & iIndex)
          If String.IsNullOrEmpty(sPartAttrValue) Then
            sPartAttrValue = GetValueFromNamePairList(Attributes, sAttrName & "*" & iIndex & "*")
            bEncoded = True
          End If
          If String.IsNullOrEmpty(sPartAttrValue) Then Exit Do
          ' Only an encoded part (name*N*) is percent-decoded, in the charset that the first part names.
          If iIndex = 0 AndAlso bEncoded AndAlso InStr(sPartAttrValue, "'") > 0 Then
            sCharset = HeaderItem.GetListItem(sPartAttrValue, "'", 1)
            sPartAttrValue = HeaderItem.GetListItem(sPartAttrValue, "'", 3)
          End If
          sAttrValue &= If(bEncoded, DecodeRFC2231FileName(sCharset & "''" & sPartAttrValue), sPartAttrValue)
          iIndex += 1
          ' This caps RFC 2231 continuations at indices 0 to 100, so at most 101 parts are joined.
          If iIndex > 100 Then Exit Do
        Loop
      End If

    ElseIf bDecode Then

      sAttrValue = TransferEncoding.DecodeMIMEHeader(sAttrValue, "UTF-8", False, False)

    End If

    If Not String.IsNullOrEmpty(sAttrValue) AndAlso sAttrValue.Length >= 2 AndAlso sAttrValue.StartsWith("""") And sAttrValue.EndsWith("""") Then
      sAttrValue = Mid(sAttrValue, 2, sAttrValue.Length - 2)
    End If

    Return sAttrValue

  End Function

  Public Function ConvertTextToHTML(ByVal sText As String, Optional ByVal EncodeLineBreaks As Boolean = True) As String

    Dim sOutput As String = ""

    sOutput = sText.Replace("&", "&amp;").Replace("<", "&lt;")
    sOutput = sOutput.Replace(">", "&gt;")

    If EncodeLineBreaks Then
      ' CRLF is replaced before LF so each CRLF yields one <br/> and leaves no stray CR. A lone CR
      ' is left unchanged.
      sOutput = sOutput.Replace(vbCrLf, "<br/>")
      sOutput = sOutput.Replace(vbLf, "<br/>")
    End If

    Return sOutput
  End Function

  ''' <summary>
  ''' We then reparse the boundary content and retrieve the various 
  ''' elements we need.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub GetBoundaryElements(Optional ByVal bRepairErrors As Boolean = True)

    Dim sContent As String = GetHeaderValue("content-type", , False)
    If (Not String.IsNullOrEmpty(sContent)) Then

      Dim BoundaryAttributes As HeadersCollection = GetHeaderAttributeList(sContent)
      If BoundaryAttributes.Count > 0 Then
        ' Item 0 is the bare media type with its parameters split off, which is the form
        ' IsComplexType compares against.
        ContentType = BoundaryAttributes(0).HeaderValue
        BoundaryId = GetValueFromNamePairList(BoundaryAttributes, "boundary")
        CharSet = GetValueFromNamePairList(BoundaryAttributes, "charset")
        ContentTypeName = ParseAttributeAsFileName(GetMultipartAttribute(BoundaryAttributes, "name"))
      End If

    End If

    ContentId = GetHeaderValue("content-id")
    ContentLocation = GetHeaderValue("content-location")

    sContent = GetHeaderValue("content-disposition")
    If (Not String.IsNullOrEmpty(sContent)) Then
      'No allowance for serveral dispositiontypes pased to this field - we're assuming there's just one value
      Dim arrContentDisposition() As String = sContent.Split(";", 2, StringSplitOptions.None)
      ContentDisposition = arrContentDisposition(0)
      If arrContentDisposition.Length > 1 Then
        Dim sContentDisposition As String = arrContentDisposition(1)
        Dim BoundaryAttributes As HeadersCollection = GetHeaderAttributeList(sContentDisposition)
        ' Passing False keeps any encoded word in the stored name exactly as it appears in the
        ' message. RFC 2231 forms are still decoded, because bDecode only affects the plain name=
        ' branch.
        EncodedContentDispositionName = ParseAttributeAsFileName(GetMultipartAttribute(BoundaryAttributes, "filename", False))
        If String.IsNullOrEmpty(EncodedContentDispositionName) Then
          EncodedContentDispositionName = ParseAttributeAsFileName(GetMultipartAttribute(BoundaryAttributes, "name", False))
        End If
        ContentDispositionName = ParseAttributeAsFileName(GetMultipartAttribute(BoundaryAttributes, "filename"))
        If String.IsNullOrEmpty(ContentDispositionName) Then
          ContentDispositionName = ParseAttributeAsFileName(GetMultipartAttribute(BoundaryAttributes, "name"))
        End If
      End If
    End If

    If bRepairErrors Then
      ' Trimming lets values such as " base64" still match the Select Case in the decode routines.
      ContentTransferEncoding = GetHeaderValue("content-transfer-encoding").Trim
    Else
      ContentTransferEncoding = GetHeaderValue("content-transfer-encoding")
    End If

    ' This default is applied last, so a part with no Content-Type header, or an empty one, is
    ' treated as text/plain.
    If String.IsNullOrEmpty(ContentType) Then ContentType = "text/plain"

  End Sub

  ''' <summary>
  ''' Converts the serialised headers content to a collection
  ''' of headers.
  ''' </summary>
  ''' <param name="bPreserve">If set to true the content is added to the existing list.</param>
  ''' <remarks></remarks>
  Public Function DeserialiseHeaders(Optional ByVal bPreserve As Boolean = False) As Boolean

    If Not bPreserve Then HeaderValues.Clear()

    If Not String.IsNullOrEmpty(HeadersContent) Then

      DeserialiseHeaders = True 'success

      ' The split needs EndOfLineDelimiter to match the content, as GetHeaderBlock sets it. Blank
      ' lines are dropped.
      Dim arrHeaders() As String = HeadersContent.Split(New String() {EndOfLineDelimiter}, StringSplitOptions.RemoveEmptyEntries)
      Dim aHeader As New HeaderItem
      Dim sLine As String
      Dim arrNameValues() As String

      For Each sLine In arrHeaders
        If sLine.StartsWith(" ") Then
          If aHeader.HeaderValue IsNot Nothing Then
            ' Folded lines are rejoined with their space or tab, except after an encoded word
            ' ending in "?=". This lets adjacent encoded words run together for DecodeMIMEHeader.
            If Not aHeader.HeaderValue.EndsWith("?=") Then aHeader.HeaderValue &= " "
            aHeader.HeaderValue &= sLine.Substring(1)
          End If
        ElseIf sLine.StartsWith(vbTab) Then
          If aHeader.HeaderValue IsNot Nothing Then
            If Not aHeader.HeaderValue.EndsWith("?=") Then aHeader.HeaderValue &= vbTab
            aHeader.HeaderValue &= sLine.Substring(1)
          End If
        Else
          arrNameValues = sLine.Split(":", 2, StringSplitOptions.None)
          If arrNameValues.Length > 1 Then
            If Not String.IsNullOrEmpty(aHeader.HeaderName) Then
              ' A new HeaderItem is added because aHeader is reused for the next header.
              HeaderValues.Add(New HeaderItem(aHeader.HeaderName, aHeader.HeaderValue))
              aHeader.HeaderValue = ""
            End If
            aHeader.HeaderName = arrNameValues(0).TrimStart
            ' A line starting with ':' ends parsing. Headers already added are kept and the
            ' remaining lines are ignored.
            If aHeader.HeaderName.Length = 0 Then Exit For
            If arrNameValues.Length > 1 Then aHeader.HeaderValue &= arrNameValues(1).TrimStart.TrimEnd
          Else 'not a valid header in this boundary
            ' A line with no colon that is not a continuation makes the result False, but the loop
            ' carries on.
            DeserialiseHeaders = False
          End If
        End If
      Next

      If Not String.IsNullOrEmpty(aHeader.HeaderName) Then HeaderValues.Add(aHeader)

    Else
      DeserialiseHeaders = False 'header block is empty
    End If

  End Function

  ''' <summary>
  ''' Pulls out the header block and leaves the body,
  ''' this data is stored in the class variables.
  ''' </summary>
  ''' <param name="Content">Content to be parsed.</param>
  ''' <param name="ContentPos">Current position in the content.</param>
  ''' <remarks></remarks>
  Public Function GetHeaderBlock(ByRef Content As String, ByRef ContentPos As Integer) As Integer

    Dim iLineEndPos As Integer = Content.IndexOf(vbLf, ContentPos)
    EndOfLineDelimiter = vbCrLf
    If iLineEndPos > 0 Then
      ' The line ending is taken from the first LF at or after ContentPos: CRLF if a CR precedes
      ' it, otherwise bare LF. The > 0 check keeps an LF at index 0 from reading index -1.
      If Not Content(iLineEndPos - 1) = vbCr Then
        EndOfLineDelimiter = vbLf
      End If
    End If

    Dim iHeaderEndPos As Integer = Content.IndexOf(EndOfHeaderDelimiter, ContentPos)

    If iHeaderEndPos > 0 Then
      HeadersContent = Content.Substring(ContentPos, iHeaderEndPos - ContentPos)
      ' ContentPos lands on the second line break of the blank line, so the body keeps that break.
      ' Serialise matches this by adding only one vbCrLf after HeadersContent. With CRLF and the
      ' header end found at index 40, the body starts at 42.
      ContentPos = iHeaderEndPos + EndOfLineDelimiter.Length
    Else
      ' If no header end is found, or it is found at index 0, the whole of Content becomes the
      ' header block, not only the part from ContentPos. The body is then empty because ContentPos
      ' moves to the end.
      HeadersContent = Content
      ContentPos = Content.Length 'skip to end of content
    End If

  End Function

  ''' <summary>
  ''' Performs the necessary transfer encoding on the message
  ''' and sets the appropriate properties for this boundary.
  ''' </summary>
  ''' <param name="Data">Data to be encoded.</param>
  ''' <param name="TransferEncoding">All necessary encoding is performed on this boundary.</param>
  ''' <remarks></remarks>
  Public Function SetBoundaryContent(ByVal Data() As Byte, Optional ByVal TransferEncoding As String = Nothing) As Boolean

    ' Callers must pass a TransferEncoding, because ToLowerInvariant is called on it. The Boolean
    ' result is never assigned, so it is always False.
    Select Case TransferEncoding.ToLowerInvariant
      Case "quoted-printable"
        Me.BoundaryContent = QuotedPrintableEncode(Data, False)
        Me.BoundaryContent = modQuotedPrintable.QuotedPrintableSplitBody(Me.BoundaryContent, 0)
        Me.ContentTransferEncoding = TransferEncoding
      Case "base64"
        ' InsertLineBreaks wraps the base64 output every 76 characters.
        Me.BoundaryContent = System.Convert.ToBase64String(Data, Base64FormattingOptions.InsertLineBreaks)
        Me.ContentTransferEncoding = TransferEncoding
      Case "7bit"
        Me.ContentTransferEncoding = "7bit"
        Me.BoundaryContent = System.Text.Encoding.ASCII.GetString(Data)
      Case "8bit", "binary"
        ' Kept as the bytes read through the system default encoding, as DecodeContent and Save
        ' turn them back.
        Me.ContentTransferEncoding = TransferEncoding
        Me.BoundaryContent = System.Text.Encoding.Default.GetString(Data)
      Case Else
        ' Unrecognised encodings are stored as 7bit ASCII text, and bytes above 127 decode to '?'.
        Me.ContentTransferEncoding = "7bit"
        Me.BoundaryContent = System.Text.Encoding.ASCII.GetString(Data)
    End Select

  End Function

  ''' <summary>
  ''' Decodes the contents of a boundary encoded with uuencode.
  ''' </summary>
  ''' <param name="sContent">Content to decode.</param>
  ''' <param name="sContentDispositionFileName">The filename in the begin statement is returned here if available.</param>
  ''' <returns>byte array containing the original data.</returns>
  ''' <remarks></remarks>
  Private Function UUDecodeBoundary(ByVal sContent As String, Optional ByRef sContentDispositionFileName As String = Nothing) As Byte()

    ' Splitting on CR and LF separately with empty entries removed handles both CRLF and bare LF
    ' content.
    Dim arrLines As String() = Me.BoundaryContent.Split(New Char() {CChar(vbLf), CChar(vbCr)}, StringSplitOptions.RemoveEmptyEntries)
    Dim sLine As String
    Dim bytData As New List(Of Byte)

    For Each sLine In arrLines
      If Left(sLine, 6).ToLowerInvariant = "begin " Then
        If Not sContentDispositionFileName Is Nothing Then
          If IsNumeric(Mid(sLine, 7, 3)) Then
            ' For "begin 644 file.txt", the three characters from position 7 are the numeric mode
            ' and the name starts at position 11, giving "file.txt". The name is only captured
            ' when the caller passes a non-Nothing variable.
            sContentDispositionFileName = Mid(sLine, 11)
          End If
        End If
      Else 'decode
        ' A line starting with a backtick carries zero bytes.
        If Left(sLine, 1) = "`" Then
          'ignore, this is a padding character used by some clients to indicate there is no data on this line
        ElseIf Left(sLine, 3).ToLowerInvariant = "end" Then
          ' Everything after the end line is ignored.
          Exit For 'this stops us processing trailing data
        Else
          'decode line, the first character is a length chunk
          'If we can't decode a line just ignore the error
          Try
            ' The first character carries the decoded byte count plus 32. 'M' (77) means 45 bytes,
            ' the usual full line.
            bytData.AddRange(MIMEEncoding.UUDecodeStringToArray(Mid(sLine, 2), Asc(Left(sLine, 1)) - 32))
          Catch ex As Exception

          End Try
        End If
      End If
    Next

    Return bytData.ToArray

  End Function

  ''' <summary>
  ''' BinHex 4.0 may show something like this:
  ''' This file must be converted with BinHex 4.0
  ''' :_QXaaaDScbV'dYD$aPZAGjbC@&K!o!+3%4T3b!3l!&!N#3#3%J"%"`&5X@R4a%"-aiaGB
  ''' </summary>
  ''' <param name="sContent"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function BinHexDecodeBoundary(ByVal sContent As String) As Byte()

    Dim arrLines As String() = Me.BoundaryContent.Split(New Char() {CChar(vbLf), CChar(vbCr)}, StringSplitOptions.RemoveEmptyEntries)
    Dim sLine As String
    Dim sHexData As String = ""
    Dim sRemove As String = "(this file must be converted with binhex 4.0)"

    For Each sLine In arrLines
      ' The BinHex notice line is compared case-insensitively, including its parentheses, and
      ' skipped.
      If Left(sLine, sRemove.Length).ToLowerInvariant = sRemove Then
        'ignore any comments
        Continue For
      End If
      Try
        ' The opening and closing colons frame the BinHex data and are dropped. Lines are joined
        ' without separators.
        If Left(sLine, 1) = ":" Then
          sHexData &= Mid(sLine, 2)
        ElseIf Right(Trim(sLine), 1) = ":" Then
          sHexData &= Left(Trim(sLine), Trim(sLine).Length - 1)
        Else
          sHexData &= sLine
        End If
      Catch ex As Exception

      End Try
    Next

    Return MIMEEncoding.DecodeBinHexStringToArray(sHexData, sHexData.Length)

  End Function

  ''' <summary>
  ''' Returns the decoded content as a string in the original encoding.
  ''' </summary>
  ''' <param name="sCharset">Character set to decode the result too - this is the internet standard character set name and specifies the charset that the requestor wants the data returned in.</param>
  ''' <returns>A string containing the decoded content.</returns>
  ''' <remarks>
  ''' This function will decode the content data based on the transfer encoding mode, then if the charset is specified
  ''' will convert the returned data to that charset.  If the charset is not recognised the content is returned with the 
  ''' current default system codepage being used.
  ''' </remarks>
  Public Function DecodeContentAsString(Optional ByVal sCharset As String = Nothing) As String

    Try

      If String.IsNullOrEmpty(ContentTransferEncoding) Then ContentTransferEncoding = ""
      ' BinHex text usually comes with no transfer encoding, or 7bit.
      If String.Equals(ContentType, "application/mac-binhex40", StringComparison.OrdinalIgnoreCase) Then Return System.Text.Encoding.UTF8.GetString(BinHexDecodeBoundary(BoundaryContent))

      Select Case ContentTransferEncoding.ToLowerInvariant

        Case "quoted-printable"

          DecodeContentAsString = System.Text.Encoding.UTF8.GetString(DecodeContentToUTF8(sCharset))

        Case "base64"

          DecodeContentAsString = System.Text.Encoding.UTF8.GetString(DecodeContentToUTF8(sCharset))

        Case "8bit", "7bit", "", "binary"

          'this shouldn't generally happen
          If Not String.IsNullOrEmpty(sCharset) Then
            If sCharset.ToLowerInvariant <> "utf-8" Then
              DecodeContentAsString = MIMEUtility.ConvertCharsetToUTF8(BoundaryContent, sCharset)
            Else
              DecodeContentAsString = MIMEUtility.ConvertEncodingToUTF8(BoundaryContent, System.Text.Encoding.Default)
            End If
          Else
            DecodeContentAsString = MIMEUtility.ConvertEncodingToUTF8(BoundaryContent, System.Text.Encoding.Default)
          End If

          Return DecodeContentAsString

        Case "x-uuencode", "x-uue", "uuencode" 'not a supported type under MIME rfc

          DecodeContentAsString = System.Text.Encoding.UTF8.GetString(UUDecodeBoundary(BoundaryContent))

        Case Else

          'not a supported encoding, just output the message without translating it

          DecodeContentAsString = BoundaryContent


          Return DecodeContentAsString
      End Select


    Catch ex As Exception

      ' Any failure while decoding returns the raw, still-encoded BoundaryContent.
      DecodeContentAsString = BoundaryContent

    End Try

  End Function

  Public Function DecodeContent() As Byte()


    Try

      If String.Equals(ContentType, "application/mac-binhex40", StringComparison.OrdinalIgnoreCase) Then Return BinHexDecodeBoundary(BoundaryContent)
      Select Case ContentTransferEncoding.ToLowerInvariant
        Case "quoted-printable"
          If (Me.ContentType = "text/html") Then
            Return modQuotedPrintable.QuotedPrintableDecode(BoundaryContent, True)
          End If

          Return modQuotedPrintable.QuotedPrintableDecode(BoundaryContent, False)
        Case "base64"
          Return TransferEncoding.ConvertFromBase64String(BoundaryContent)
        Case "7bit", ""
          Return System.Text.Encoding.Default.GetBytes(BoundaryContent)
        Case "8bit", "binary"
          Return System.Text.Encoding.Default.GetBytes(BoundaryContent)
        Case "x-uuencode", "x-uue", "uuencode" 'not a supported type under MIME rfc
          Return UUDecodeBoundary(BoundaryContent)
        Case Else
          'not a supported encoding, just output the message without translating it
          Return System.Text.Encoding.UTF8.GetBytes(BoundaryContent)
      End Select


    Catch ex As Exception

      Throw ex

    End Try
  End Function


  ''' <summary>
  ''' Returns the content as a byte array in UTF-8 encoding.
  ''' </summary>
  ''' <param name="sCharset">Character set.</param>
  ''' <returns>byte array containing content in UTF-8.</returns>
  ''' <remarks>
  ''' The content is decoded from the transfer encoding mode, then the outcome is converted to UTF-8
  ''' based on the charset string specified.  
  ''' </remarks>
  Public Function DecodeContentToUTF8(Optional ByVal sCharset As String = Nothing) As Byte()

    Dim byteData() As Byte = DecodeContent()
    Dim DecodingSourceEncoding As System.Text.Encoding = Nothing

    If ContentType.ToLowerInvariant.StartsWith("text") Then
      If Not String.IsNullOrEmpty(sCharset) Then
        If sCharset.StartsWith("CP", StringComparison.OrdinalIgnoreCase) Then
          Try
            ' A code page prefixed with CP is read as its number, so "CP1252" and "cp-1252" both
            ' give 1252. If the rest is not numeric, the whole string is tried as a charset name.
            Dim CodePage As Integer = CType(sCharset.Substring(2).Replace("-", ""), Integer)
            DecodingSourceEncoding = System.Text.Encoding.GetEncoding(CodePage)
          Catch ex As Exception
            Try
              DecodingSourceEncoding = System.Text.Encoding.GetEncoding(sCharset)
            Catch i As Exception
              DecodingSourceEncoding = Nothing
            End Try

          End Try
        Else
          Try
            DecodingSourceEncoding = System.Text.Encoding.GetEncoding(sCharset)
          Catch ex As Exception
            DecodingSourceEncoding = Nothing
          End Try
        End If
      End If
      If DecodingSourceEncoding Is Nothing Then
        'if we can't figure out the correct codepage to convert from automatically use the default
        DecodingSourceEncoding = System.Text.Encoding.Default
      End If
      Return System.Text.Encoding.Convert(DecodingSourceEncoding, System.Text.Encoding.UTF8, byteData)
    Else
      Return byteData
    End If

  End Function

  Public Function GetContent(ByVal sFormat As String, Optional ByVal sInheritedCharset As String = "") As String

    ' The inherited charset is stored in CharSet, so later calls keep it even when they pass a
    ' different sInheritedCharset.
    If String.IsNullOrEmpty(CharSet) Then CharSet = sInheritedCharset
    GetContent = DecodeContentAsString(CharSet)
    Dim sContentType As String = String.Empty
    If Not String.IsNullOrEmpty(Me.ContentType) Then
      sContentType = Me.ContentType.ToLowerInvariant
    Else
      sContentType = "text/plain"
    End If

    'if MIME section is html and content is not, apply html to text conversion
    'if MIME section is not and content is html, strip out html tags
    If sFormat.ToLower.Contains("html") Then
      If sContentType <> "text/html" Then
        GetContent = ConvertTextToHTML(GetContent)
      End If
    Else
      ' For text output, anything other than text/plain or text/calendar goes through
      ' HTML-to-text. If that conversion fails, the decoded text is kept.
      If Not sContentType = "text/plain" And Not sContentType = "text/calendar" Then
        Try
          GetContent = MIMEUtility.ConvertHTMLToText(GetContent, True)
        Catch ex As Exception
          'We could not convert the html.  
        End Try
      End If
    End If

  End Function

End Class
