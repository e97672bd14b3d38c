Imports System.Text
Imports System.Xml
Imports PriraTo
''' -----------------------------------------------------------------------------
''' Project	 : CylaTia.Core.Mime
''' Class	 : HeaderItem
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 	Represents a single mime header item
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
<System.CLSCompliant(True)> _
Public Class HeaderItem
#Region "class variables "
    Public HeaderName As String
    Public HeaderValue As String
#End Region

#Region "Public Enumerations"
    Public Enum EncodingType
        None
        HeaderMIME
    End Enum
#End Region

#Region "Constructors/Destructors"
    Public Sub New ()
        MyBase.new()
    End Sub

    Public Sub New (ByVal sHeaderName As String, ByVal sHeaderValue As String)
        '*****************************************************
        'Purpose: Instantiate the object and load from string passed to it
        '*****************************************************
        MyBase.New()
        HeaderName = sHeaderName
        HeaderValue = sHeaderValue
    End Sub

#End Region

#Region "String Functions"
    Public Shared Function GetSubString(ByRef SourceString As String, ByRef StartString As String, ByRef EndString As String) As String
        '*****************************************************
        'Purpose: Function to return the sub string from the source string, bounded by start and end strings
        'Inputs:  SourceString - the string to parse
        '         StartString  - the string to search for to start
        '         EndString    - the first string after StartString to return
        'Outputs: The sub string from SourceString
        '*****************************************************
        'Modified - 1/10/2004 - Optimised to accept null end string for performance increase
        Dim EndPos As Integer
        Dim StartPos As Integer
        Dim ReturnString As String
        StartPos = 0
        EndPos = 0
        ReturnString = ""
        Try
            ' CompareMethod.Text makes the match case-insensitive. InStr and Mid are 1-based, so
            ' for example GetSubString("a[x]b", "[", "]") returns "x".
            StartPos = InStr(1, SourceString, StartString, CompareMethod.Text)
            If StartPos > 0 Then
                If String.IsNullOrEmpty(EndString) = False Then
                    EndPos = InStr((StartPos + Len(StartString)), SourceString, EndString, CompareMethod.Text)
                    ' If the end string is not found after the start string, the result is ""
                    ' rather than the rest of the source.
                    If StartPos > 0 And EndPos > 0 Then
                        ReturnString = Mid(SourceString, (StartPos + Len(StartString)), (EndPos - (StartPos + Len(StartString))))
                    Else
                        ReturnString = ""
                    End If
                Else
                    ' An empty EndString returns everything after StartString.
                    ReturnString = Mid(SourceString, (StartPos + Len(StartString)))
                End If
            End If
        Catch Ex As Exception
            ReturnString = ""
        End Try
        GetSubString = ReturnString

    End Function

    Public Shared Function GetListItem(ByRef ItemList As String, ByRef Delimiter As String, ByRef ItemNumber As Integer) As String
        '*****************************************************
        'Purpose: Function to retrieve the ItemNumberth item from the delimited list ItemList, using Delimiter
        'Inputs:  ItemList   - the list to find an item in
        '         Delimiter  - the character by which the list is separated.  This cannot be a NULL string
        '         ItemNumber - the index of the item to retrieve
        'Outputs: The value of ItemNumber th item in the list, if found, "" otherwise
        '*****************************************************
        On Error Resume Next
        ' ItemNumber is 1-based. Any index out of range, including 0, raises an error that is
        ' cleared here, so the result is "".
        GetListItem = Split(ItemList, Delimiter)(ItemNumber - 1)
        If Err.Number <> 0 Then
            Err.Clear()
            GetListItem = ""
        End If
    End Function

    Public Shared Function GetHeaderAttribute(ByVal HeaderValue As String, ByVal HeaderLabel As String) As String
        '*****************************************************
        'Purpose: Function to return the value assigned to a label in a MIME header. eg given Content-Type: text/html;charset= iso-8859-1, 
        '         GetHeaderAttribute(HeaderValue,"charset") would return iso-8859-1
        'Inputs:  MIMEHeader - thr MIME header to scan
        'Outputs: The Attribute if found, "" otherwise
        '*****************************************************

        'Modified - 17/1/2002
        '-Now will accept both attr=value and attr="value"
        'Modified - 30/09/2004
        Dim ret As String
        Dim search As String
        Dim endstr As String
        ' Tries label="value" first, then label=value ended by ";", then label=value to the end of
        ' the header. For example, 'text/html; charset="utf-8"' gives utf-8. The label must open the
        ' header or follow ";" or white space, so "name" is not found inside "filename".
        Dim oLabel As RegularExpressions.Match = RegularExpressions.Regex.Match(HeaderValue & "", "(?:^|[;\s])(" & RegularExpressions.Regex.Escape(HeaderLabel) & "=)", RegularExpressions.RegexOptions.IgnoreCase)
        If Not oLabel.Success Then Return ""
        HeaderValue = HeaderValue.Substring(oLabel.Groups(1).Index)
        search = HeaderLabel & "=" & """"
        endstr = """"
        ret = GetSubString(HeaderValue, search, endstr)
        If ret = "" Then
            'try no quote
            search = HeaderLabel & "="
            endstr = ";"

            ret = GetSubString(HeaderValue, search, endstr)
            If ret = "" Then
                search = HeaderLabel & "="
                endstr = ""
                ret = GetSubString(HeaderValue, search, endstr)
            Else
                'remove if there is a newline in the header value
                ret = GetListItem(ret, vbCrLf, 1)
            End If
        End If
        GetHeaderAttribute = ret.Trim()
    End Function

    ''' <summary>
    ''' Encoded-word headers are returned unwrapped, as are headers no longer than nWrapAtChar. Each
    ''' continuation line begins with a space, so the output stays a folded header.
    ''' </summary>
    Public Shared Function FormatHeader(ByVal sHeader As String, Optional ByVal nWrapAtChar As Integer = 78) As String
        '*****************************************************
        'Purpose: wraps header text so that it doesn't go outside 78 characters, as per RFC822
        'Inputs:  Header     - the Header to wrap
        'Outputs: The wrapped header
        '*****************************************************
        'Modified to accept nWrapAtChar - 18/09/2003 
        if sHeader.StartsWith("=?") or sHeader.Length <= nWrapAtChar  Then
            Return sHeader
        End If

        Dim strArray() As String

        'Break header up by spaces
        strArray = (sHeader.Split(" "))

        'New StringBuilder, to store Formatted header.
        Dim sb As New StringBuilder
        Dim bQuoted As Boolean
        Dim tmpString As String = ""
        For Each s As String In strArray
            'if it contains = or " - MIME multipart header for location,e.g Content-ID=<123>, do not separate nor format or html gets ruined
            bQuoted = s.Contains("=") Or s.Contains("""")
            ' A word holding "=" or a quote always joins the current line, even past nWrapAtChar,
            ' so an attr="value" pair is never split. With the default 78, a plain word is added
            ' only while the line plus the word stays under 78.
            If (tmpString.Length + s.Length) < nWrapAtChar Or bQuoted Then
                If tmpString.Length = 0 Then
                    tmpString = s
                Else
                    tmpString = tmpString & " " & s
                End If
            ElseIf tmpString.Length > 0 Then
                sb.Append(tmpString)
                sb.Append(vbCrLf)
                tmpString = " " & s
            Else
                tmpString = " " & s
            End If
        Next 's As String

        'if there is text in the tempstring variable, add it to the stringbuilder.
        If tmpString.Length > 0 Then
            sb.Append(tmpString)
        End If
        'Return formatted string.
        Return sb.ToString
    End Function

#End Region

    Public Function DecodeMIMEHeader(ByRef sHeader As String, ByRef sHeaderCharset As String) As String
        '*****************************************************
        'Purpose: function to decode a MIME encoded header as per RFC822. Assumes the input is an ISO-8859-1 encoded string
        'Inputs:  Header - the header to decode
        '   sHeaderCharset - the charset of the HEADER, filled in when executed
        'Outputs: The decoded (Latin) header
        'Modifed - 13/09/2004 - various
        '*****************************************************
        'Flag to state that the text is encoded and thus needs to be de-encoded using the charset provided
        Dim bMIME As Boolean
        Dim headerOut As String
        Dim NumTimes As Integer
        Dim Pos2 As Integer = 0
        Dim Pos1 As Integer
        Dim Counter As Integer
        Dim HeaderItems As String

        Dim CharSet As String
        Dim Encoding As String
        Dim HeaderText As String
        Dim sMiddle As String
        'Modified - 17/05/2004 - to decode bas64 encoded headers
        'Modified - 23/09/2004 - to strip null characters which are sometimes encountered in these encoded headers
        'Modified - 13/09/2004 - to check for MIME headers which have a Base64 encoded Q, but aren't actually encoded.
        'Modified - 18/09/2004 - to ensure that all characters are made unicode valid.
        'Modified 26/04/2006 - moved getlistitem and getsubstring functions into this class
        'Look for a MIME type of encoding
        bMIME = False
        headerOut = ""
        HeaderItems = Trim(sHeader)
        Pos1 = InStr((Pos2 + 1), HeaderItems, "=?")
        If Pos1 = 0 Then
            DecodeMIMEHeader = headerOut & HeaderItems
            Return DecodeMIMEHeader
        End If

        NumTimes = 100
        Counter = 0
        Try
            Do While Pos1 > 0
                Counter = Counter + 1
                ' Caps the loop at 100 encoded words so that malformed input cannot loop without
                ' end.
                If Counter > NumTimes Then
                    headerOut &= HeaderItems
                    Exit Do
                End If
                ' White space between two encoded words is not part of the text (RFC 2047).
                If Counter > 1 AndAlso Left(HeaderItems, Pos1 - 1).Trim() = "" Then
                    HeaderItems = Mid(HeaderItems, Pos1)
                    Pos1 = 1
                End If
                'Find the next occurance
                Pos2 = InStr(Pos1, HeaderItems, "?=")

                If Pos2 > Pos1 Then
                    'Now get the CharSet that this is encoded as
                    CharSet = LCase(GetListItem(Mid(HeaderItems, Pos1), "?", 2))
                    ' When there are several encoded words, this ends up holding the charset of
                    ' the last one decoded.
                    sHeaderCharset = CharSet
                    'get the Encoding to apply
                    Encoding = LCase(GetListItem(Mid(HeaderItems, Pos1), "?", 3))
                    'get the actual message and de-encode it

                    HeaderText = GetListItem(Mid(HeaderItems, Pos1), "?", 4)

                    ' This matches when the "?=" just found is the separator before the encoded
                    ' text, which happens when that text starts with "=". For example, in
                    ' "=?iso?Q?=41?=" the first "?=" is at Pos1+7, which is Pos1-1+4+3+1. The
                    ' search must then move on to the real terminator.
                    If Pos2 = Pos1 - 1 + 4 + Len(CharSet) + Len(Encoding) Then
                        'apparently encoding type can be bigger than 1, e.g. Thunderbird generates
                        'subject headers with adjacent encoded words.
                        'hence, check to see if the compiled language and encoding parse the position of the end of the string.
                        'if it doesn't (meaning LE encodes of size > 1 are being used) reacquire the position by getting the next occurance of ?=
                        Pos2 = InStr(Pos2 + 1, HeaderItems, "?=")
                        If Pos2 <= Pos1 Then
                            'we've gone beyond the bounds of MIME-encoded text. just return what we have
                            headerOut &= HeaderItems
                            Exit Do
                        End If
                    End If

                    If UCase(Encoding) = "Q" Then
                        ' In Q encoding an underscore stands for a space, so it must be replaced
                        ' before quoted-printable decoding.
                        HeaderText = Replace(HeaderText, "_", " ")
                        Dim newHeaderText As Byte()

                        newHeaderText = modQuotedPrintable.QuotedPrintableDecode(HeaderText, False)

                        'we need to create accommodate a transfer encoding that is variable in length.
                        If newHeaderText Is Nothing Then
                            sMiddle = HeaderText
                        Else
                            sMiddle = modStrings.LocalizeStringToUTFString(CharSet, newHeaderText)
                        End If

                        ' Text before the encoded word is copied as is, undecoded, unless it is only
                        ' the white space after another encoded word, dropped above.
                        headerOut &= Left(HeaderItems, Pos1 - 1) & sMiddle
                        bMIME = True
                    ElseIf UCase(Encoding) = "B" Then
                        '*****************************************'**
                        'support of base 64 when rendering MIME containing subject
                        Dim newHeaderText As Byte()

                        'Default to no character set, and no base64 characters in the case of a null string
                        If Not String.IsNullOrEmpty(HeaderText) Then
                            ' A null result leaves HeaderText as the raw base64 text.
                            newHeaderText = TransferEncoding.ConvertFromBase64String(HeaderText)
                        Else
                            newHeaderText = TransferEncoding.ConvertFromBase64String("")
                        End If

                        If Not IsNothing(newHeaderText) Then
                            ' An unknown charset name falls back to the system default, as in the
                            ' Q branch.
                            HeaderText = modStrings.LocalizeStringToUTFString(CharSet, newHeaderText)
                        End If

                        headerOut &= Left(HeaderItems, Pos1 - 1) & HeaderText
                        '*****************************************'**
                        bMIME = True
                    Else
                        headerOut &= Left(HeaderItems, Pos1 - 1) & HeaderText
                    End If

                    ' Drops everything up to and including "?=", so the next pass searches only
                    ' the remaining text.
                    HeaderItems = Mid(HeaderItems, Pos2 + 2)

                    Pos1 = InStr(1, HeaderItems, "=?")

                    If Pos1 <= 0 Then
                        'No more encoded text
                        headerOut &= HeaderItems
                        Exit Do
                    End If
                Else
                    'No more encoded text
                    headerOut &= HeaderItems
                    Exit Do
                End If

            Loop
        Catch ex As Exception
        End Try


        'the following part tries to bullet-proof the MIME code - if it is not able to be decoded as UTF-8, then
        '  strip out non-ascii characters & validate again 
        'if everything was successful and is valid XML text, this is a fail-through (i.e. DecodeMIMEHeader is returned untouched)
        DecodeMIMEHeader = headerOut

        ' Only decoded text is XML-checked. Headers with no Q or B word come back unchanged.
        If Not bMIME Then
            Return DecodeMIMEHeader
        End If

        'bMIME is filled in above by the decoding loop.
        'The safest thing is to return it as "valid" XML text, by trying to make an XML node with it
        ' ..if it fails, strip out all non-ascii characters and try one last time
        Try
            Dim myReaderSettings As New XmlReaderSettings
            myReaderSettings.ValidationType = ValidationType.DTD
            ' With no resolver, no external entity or DTD is fetched while reading.
            myReaderSettings.XmlResolver = Nothing

            ' The text goes inside CDATA, so only characters that are invalid in XML, or a "]]>"
            ' in the text, make the read fail.
            Dim myReader As Xml.XmlReader = XmlReader.Create(New System.IO.StringReader("<subject><![CDATA[" & DecodeMIMEHeader & "]]></subject>"), myReaderSettings)

            Do While myReader.Read()
            Loop
        Catch ex As Exception

            ' ASCII decoding turns every byte above 127 into "?". Each non-ASCII character
            ' therefore becomes one "?" per UTF-8 byte; for example, "é" becomes "??".
            DecodeMIMEHeader = Text.Encoding.ASCII.GetString(Text.Encoding.UTF8.GetBytes(DecodeMIMEHeader))
        End Try

    End Function

End Class
