Imports System.Text.RegularExpressions
Imports PriraTo

''' <summary>
''' Holds one recipient as a display name and an address. The fields are set directly, by the
''' two-argument constructor, or by Resolve parsing a raw header value. Render produces display text
''' and Serialise produces header text.
''' </summary>
<CLSCompliant(True)> Public Class Recipient
    Public DisplayName As String
    Public EMailAddress As String

    ''' <summary>
    ''' Both fields stay Nothing here, whereas Clear sets them to empty strings; Render and
    ''' Serialise test with String.IsNullOrEmpty, so both states behave alike there.
    ''' </summary>
    Sub New()

    End Sub
    ''' <summary>
    ''' The argument order is address first, then display name, which is the reverse of the field
    ''' order.
    ''' </summary>
    Sub New(ByVal sEMailAddress As String, ByVal sDisplayName As String)
        DisplayName = sDisplayName
        EMailAddress = sEMailAddress
    End Sub
    ''' <summary>
    ''' The Boolean from Resolve is discarded, so a recipient built this way gives no sign of
    ''' whether parsing succeeded.
    ''' </summary>
    Sub New(ByVal sRecipientAddress As String)
        Resolve(sRecipientAddress)
    End Sub
    Sub Clear()
        DisplayName = ""
        EMailAddress = ""
    End Sub

    '----------------------------------------------------------------------------
    Public Shared Function UnEscapeAlias(ByVal sAlias As String) As String
        ' Removes a backslash that comes before any character other than a backslash, so \"Ann\"
        ' becomes "Ann". A pair of backslashes is not matched as a pair: \\x becomes \x. Nothing
        ' or empty input returns String.Empty.
        If Not String.IsNullOrEmpty(sAlias) Then
            Dim re As System.Text.RegularExpressions.Regex
            re = New System.Text.RegularExpressions.Regex("\\([^\\])")
            Return re.Replace(sAlias, "$1")
        End If
        Return String.Empty

    End Function
    '----------------------------------------------------------------------------
    Public Function Resolve(ByVal sRecipientAddress As String) As Boolean
        ' Tries System.Net.Mail.MailAddress first, and falls back to GetAddressPart and
        ' GetAddressAliasPart when that step is skipped or throws. Returns True when MailAddress
        ' parsed the input, or when the fallback ran without throwing on input that was fully
        ' quoted or contained a backslash-quote pair.
        Dim bResult As Boolean = True
        Dim bQuotedOrEscaped As Boolean = False
        Try
            '//Should we try and use the .Net mailAddress code
            If Not String.IsNullOrEmpty(sRecipientAddress) AndAlso sRecipientAddress.Contains("@") Then
                ' The literal tested here is the two characters backslash and double quote.
                If Not sRecipientAddress.Contains("\""") Then  'Don't trigger the code if we have an escaped character
                    Try
                        Dim oAddress As New System.Net.Mail.MailAddress(sRecipientAddress)
                        Me.DisplayName = oAddress.DisplayName
                        Me.EMailAddress = oAddress.Address
                        bResult = True
                        ' bResult is already True at this point, so the fallback block below is
                        ' skipped.
                        Exit Try
                    Catch ex As Exception
                        '//There was a problem with the mailAddress componenet.
                        bQuotedOrEscaped = sRecipientAddress.StartsWith("""") And sRecipientAddress.EndsWith("""")
                        bResult = False
                    End Try
                Else
                    '//MAs code doesnt allow escapes. We dont support them in other code.
                    bQuotedOrEscaped = True
                    bResult = False
                End If
            Else
                bResult = False
            End If
        Catch ex As Exception
            bResult = False
        End Try

        If bResult = False Then
            Try
                ' The fallback assigns the fields whatever the outcome, and only its success flag
                ' depends on the quoting found earlier.
                bResult = bQuotedOrEscaped
                EMailAddress = GetAddressPart(sRecipientAddress)
                DisplayName = GetAddressAliasPart(sRecipientAddress)
                If DisplayName = EMailAddress Then DisplayName = "" '// If DisplayName and address are the same, there is no DisplayName
            Catch ex As Exception
                bResult = False
            End Try
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Each character is compared against every entry in arrChars, so the cost is the input length
    ''' times the number of entries. sInput must not be Nothing, because ToCharArray is called on
    ''' it.
    ''' </summary>
    Private Function ReplaceAllChars(ByVal sInput As String, ByVal arrChars() As Char, ByVal replacementChar As Char) As String
        Dim chars() As Char = sInput.ToCharArray
        For iIndex As Integer = 0 To chars.Length - 1
            For Each aChar As Char In arrChars
                If chars(iIndex) = aChar Then chars(iIndex) = replacementChar
            Next
        Next
        Return New String(chars)
    End Function

    ''' <summary>
    ''' Flattens LF, CR and NUL to spaces, then escapes each bare double quote as \" while keeping
    ''' existing \" pairs unchanged.
    ''' </summary>
    Private Function ReformatAddress(ByVal sInput As String) As String
        Dim sTmp As String
        Dim aCr() As Char = New Char() {Chr(10), Chr(13), Chr(0)}
        '//This function will replace CR LF etc with valid output

        sTmp = ReplaceAllChars(sInput, aCr, Chr(32))
        ' The step above removed every LF, so LF can mark existing \" pairs safely; without the
        ' marker they would become \\". For example, a\"b"c becomes a<LF>b"c, then a<LF>b\"c, then
        ' a\"b\"c.
        sTmp = sTmp.Replace("\""", vbLf)
        '//Add outer escape
        sTmp = sTmp.Replace("""", "\""")
        '//Replace temporary endmarker with original
        sTmp = sTmp.Replace(vbLf, "\""")

        Return sTmp
    End Function
    '----------------------------------------------------------------------------
    Public Enum RecipientAddressFormat
        ''' <summary>
        ''' Case Else in Render is reached only when an integer outside 0 to 4 is cast to this enum.
        ''' </summary>
        AliasAndAddress = 0
        EmailAddressOnly = 1
        RawAliasOnly = 2
        CalculatedAliasOnly = 3
        RawEmailAddress = 4
    End Enum

    ''' <summary>
    ''' AliasAndAddress, EmailAddressOnly and Case Else pass their output through HTMLEncode.
    ''' RawAliasOnly, RawEmailAddress and CalculatedAliasOnly return the text unencoded. MIME
    ''' decoding happens only when bDecode is set.
    ''' </summary>
    Public Function Render(Optional ByVal iFormat As RecipientAddressFormat = RecipientAddressFormat.AliasAndAddress, Optional ByVal bDecode As Boolean = False, Optional ByVal sCharset As String = "UTF-8") As String
        Select Case iFormat
            Case RecipientAddressFormat.RawAliasOnly
                Return DisplayName
            Case RecipientAddressFormat.CalculatedAliasOnly
                If Not String.IsNullOrEmpty(DisplayName) Then
                    If bDecode Then
                        Return ReformatAddress(TransferEncoding.DecodeMIMEHeader(DisplayName, sCharset, False, False))
                    Else
                        Return DisplayName
                    End If
                Else
                    ' With no display name, the alias form falls back to the bare address.
                    Return EMailAddress
                End If
            Case RecipientAddressFormat.EmailAddressOnly
                Return HTMLEncode(EMailAddress, False)
            Case RecipientAddressFormat.RawEmailAddress
                Return EMailAddress
            Case RecipientAddressFormat.AliasAndAddress
                If String.IsNullOrEmpty(EMailAddress) Then
                    If bDecode Then
                        Return HTMLEncode(ReformatAddress(TransferEncoding.DecodeMIMEHeader(DisplayName, sCharset, False, False)), False)
                    Else
                        Return HTMLEncode(DisplayName, False)
                    End If
                Else

                    If Not String.IsNullOrEmpty(DisplayName) Then
                        If bDecode Then

                            Return """" & HTMLEncode(ReformatAddress(TransferEncoding.DecodeMIMEHeader(DisplayName, sCharset, False, False)), False) & """ &lt;" & HTMLEncode(EMailAddress, False) & "&gt;"
                        Else
                            Return """" & HTMLEncode(DisplayName, False) & """ &lt;" & HTMLEncode(EMailAddress, False) & "&gt;"
                        End If
                    End If
                    Return "&lt;" & HTMLEncode(EMailAddress, False) & "&gt;"
                End If
            Case Else

                ' Joins the two parts with a single space, without quotes or brackets.
                If String.IsNullOrEmpty(EMailAddress) Then
                    Return HTMLEncode(DisplayName, False)
                Else
                    Return HTMLEncode(DisplayName, False) & " " & HTMLEncode(EMailAddress, False)
                End If

        End Select
    End Function
    '----------------------------------------------------------------------------
    '           Body
    '----------------------------------------------------------------------------
    Public Function Serialise(Optional ByVal bEncode As Boolean = False) As String
        ' Produces header text of the form name <address>. With bEncode, the name goes through
        ' EncodeMIMEHeader. If the result does not start with the lowercase Q prefix, and an
        ' unquoted name contains a space or an @, the encoded text is replaced by the name in
        ' quotes, so Ann Lee becomes "Ann Lee".
        Dim sResult As String = ""
        If bEncode Then
            If Not String.IsNullOrEmpty(DisplayName) Then
                sResult = TransferEncoding.EncodeMIMEHeader(DisplayName, "utf-8", False, True)
                If Not sResult.StartsWith("=?utf-8?Q?") AndAlso (Not DisplayName.StartsWith("""") And Not DisplayName.EndsWith("""") And (DisplayName.Contains(" ") Or DisplayName.Contains("@"))) Then
                    sResult = """" & DisplayName & """"
                End If
            End If
        Else
            sResult = DisplayName
        End If
        If Not String.IsNullOrEmpty(sResult) Then
            sResult += " "
        End If
        ' The address is always bracketed, so an empty address still yields <>.
        sResult &= "<" & EMailAddress & ">"
        Return sResult
    End Function
End Class

'----------------------------------------------------------------------------
<CLSCompliant(True)> Public Class MIMERecipients
    ''' <summary>
    ''' Holds the recipients in the order they were added; both constructors create the list. Items
    ''' hands out this same list, so changes made by callers alter it directly.
    ''' </summary>
    Private Data As List(Of Recipient)
    '----------------------------------------------------------------------------
    Function AddRecipient(ByVal sRecipient As String) As Boolean
        ' Any string is added, whatever Resolve made of it.
        Data.Add(New Recipient(sRecipient))
    End Function
    '----------------------------------------------------------------------------
    Function Serialise(Optional ByVal sDelimiter As String = ",", Optional ByVal bEncode As Boolean = False) As String
        Dim oList As HeaderItemValueList
        Dim oRecipient As Recipient

        oList = New HeaderItemValueList(80, sDelimiter & " ")
        For Each oRecipient In Data
            ' Each recipient's header form is appended in list order, with sDelimiter followed by
            ' a space passed to the list.
            oList.AppendTo(oRecipient.Serialise(bEncode))
        Next

        Return oList.GetString()
    End Function
    '----------------------------------------------------------------------------
    Function Items() As List(Of Recipient)
        Return Data
    End Function
    '----------------------------------------------------------------------------
    Public Shared Function ParseAddressList(ByRef sInstring As String, Optional ByVal MaxRecipients As Integer = -1) As List(Of String)
        Dim iCharPos As Integer
        Dim sLastChar As String
        Dim bInQuote As Boolean
        Dim sChar As Char
        Dim iStartPos As Integer
        Dim aResult As New List(Of String)
        Try
            sLastChar = ""
            sChar = Chr(0)
            bInQuote = False
            iStartPos = 1
            For iCharPos = 1 To sInstring.Length
                sChar = GetChar(sInstring, iCharPos)
                Select Case sChar
                    Case """"
                        ' The jump skips the toggle but still lands on the label, so sLastChar is
                        ' still updated.
                        If sLastChar = "\" Then GoTo Notsplitchar
                        bInQuote = Not bInQuote
                    Case ",", ";"
                        If Not bInQuote Then
                            aResult.Add(Mid(sInstring, iStartPos, iCharPos - iStartPos).Replace(vbCr, "").Replace(vbLf, ""))
                            ' Because sInstring is ByRef, this Mid assignment writes a tab into
                            ' the caller's own string at every split point.
                            Mid(sInstring, iCharPos, 1) = vbTab
                            iStartPos = iCharPos + 1
                        End If
                End Select
Notsplitchar:
                sLastChar = sChar
            Next
            ' Positions are 1-based, as used by GetChar and Mid. Only this last piece is trimmed;
            ' earlier pieces keep their spaces.
            If iStartPos < sInstring.Length Then aResult.Add(Trim(Mid(sInstring, iStartPos)).Replace(vbCr, "").Replace(vbLf, ""))
        Catch e As Exception

        End Try
        Return aResult
    End Function
    '----------------------------------------------------------------------------
    Public Shared Function SplitAddresses(ByRef sInstring As String) As String
        Dim iCharPos As Integer
        Dim sLastChar As String
        Dim sChar As String
        Dim bInQuote As Boolean
        sLastChar = ""
        sChar = ""
        bInQuote = False
        For iCharPos = 1 To Len(sInstring)
            sChar = Mid(sInstring, iCharPos, 1)
            Select Case sChar
                Case """"
                    If sLastChar = "\" Then GoTo Notsplitchar
                    bInQuote = Not bInQuote
                Case ",", ";"
                    If Not bInQuote Then
                        Mid(sInstring, iCharPos, 1) = vbTab
                    End If
            End Select
Notsplitchar:
            sLastChar = sChar
        Next
        Return sInstring
    End Function
    '----------------------------------------------------------------------------
    Function Render(Optional ByVal iFormat As Recipient.RecipientAddressFormat = Recipient.RecipientAddressFormat.AliasAndAddress, Optional ByVal MaxRecipients As Integer = -1, Optional ByVal bDecode As Boolean = False, Optional ByVal sCharset As String = "UTF-8") As String
        Dim oRecipient As Recipient
        Dim sResult As New Text.StringBuilder
        Dim iCount As Integer = 0
        ' Render the recipients list

        For Each oRecipient In Data
            ' A value of zero or less places no cap on the number of recipients.
            If MaxRecipients > 0 AndAlso iCount >= MaxRecipients Then
                '//We absolutely wish to exit else we get problems comparing like this
                Exit For
            End If
            iCount += 1
            ' The separator depends on the builder length, not on iCount, so recipients that
            ' render empty at the start add no leading comma.
            If sResult.Length > 0 Then
                sResult.Append(", ")
            End If
            sResult.Append(oRecipient.Render(iFormat, bDecode, sCharset))
        Next
        Return sResult.ToString
    End Function

    '----------------------------------------------------------------------------
    Public Shared Function FormatAddressListAsHTML(ByVal AddressList As String) As String
        '//This code is confirmed used for mta tasking and command line work and webmail. Do not
        '//Change it unless you have removed webmail from the product.
        AddressList = Trim(AddressList)
        'Resolve the address list
        Dim strFormattedAddresses As String = Replace(Replace(AddressList, vbCrLf & vbTab, " "), vbTab, ",")
        ' A CRLF followed by a tab is collapsed to a space before the remaining tabs become
        ' commas; in the other order the continuation tab would turn into a comma. Angle brackets
        ' are then escaped.
        strFormattedAddresses = Replace(strFormattedAddresses, "<", "&lt;")
        strFormattedAddresses = Replace(strFormattedAddresses, ">", "&gt;")

        'Return the formatted address
        Return strFormattedAddresses
    End Function

    '----------------------------------------------------------------------------
    Public Shared Function FormatAddressListAsNormal(ByVal AddressList As String) As String
        AddressList = Trim(AddressList)
        'Resolve the address list
        Dim strFormattedAddresses As String = Replace(Replace(AddressList, vbCrLf & vbTab, " "), vbTab, ",")
        ' Uses the same folding and tab-to-comma order as the HTML form, then turns &lt; and &gt;
        ' back into brackets.
        strFormattedAddresses = Replace(strFormattedAddresses, "&lt;", "<")
        strFormattedAddresses = Replace(strFormattedAddresses, "&gt;", ">")
        'Return the formatted address

        Return strFormattedAddresses
    End Function

    '----------------------------------------------------------------------------
    Function AppendAddresses(ByRef sAddresses As String, Optional ByVal MaxRecipients As Integer = -1) As Boolean
        ' MaxRecipients counts every recipient in Data, including those already present before
        ' this call. Blank pieces are skipped, the result is always True, and the tabs written by
        ' ParseAddressList reach the caller's string.
        Dim sAddress As String
        Dim aAddresses As List(Of String)
        AppendAddresses = True
        '// Parse the address list
        aAddresses = ParseAddressList(sAddresses)
        For Each sAddress In aAddresses
            If MaxRecipients > 0 AndAlso Data.Count >= MaxRecipients Then Exit For
            sAddress = Trim(sAddress)
            If Not String.IsNullOrEmpty(sAddress) Then
                AddRecipient(sAddress)
            End If
        Next

    End Function
    '----------------------------------------------------------------------------
    Sub Clear()
        Data.Clear()
    End Sub
    '----------------------------------------------------------------------------
    Sub New()
        Data = New List(Of Recipient)
    End Sub
    Sub New(ByRef sAddresses As String)
        ' ByRef passes the caller's variable, so after construction their string has its splitting
        ' separators replaced by tabs.
        Data = New List(Of Recipient)
        Me.AppendAddresses(sAddresses)
    End Sub
End Class
