Namespace Global.PriraTo

    ''' <summary>
    ''' String, byte and address helpers shared by the MIME classes.
    ''' </summary>
    <CLSCompliant(True)> _
    Public Module modStrings

        ''' <summary>
        ''' Bytes in the named charset to a String; an unknown or empty name falls back to
        ''' System.Text.Encoding.Default.
        ''' </summary>
        Public Function LocalizeStringToUTFString(ByVal sCharset As String, ByVal arrData As Byte()) As String
            Dim oEncoding As System.Text.Encoding
            Try
                oEncoding = System.Text.Encoding.GetEncoding(sCharset)
            Catch ex As Exception
                oEncoding = System.Text.Encoding.Default
            End Try
            Return oEncoding.GetString(arrData)
        End Function

        ''' <summary>
        ''' Each byte becomes the one character of that code, so a cut at n characters is a cut at
        ''' n bytes.
        ''' </summary>
        Public Sub ByteArrayToString(ByVal arrData As Byte(), ByRef sOutput As String)
            Dim arrChars(arrData.Length - 1) As Char
            For iIndex As Integer = 0 To arrData.Length - 1
                arrChars(iIndex) = ChrW(arrData(iIndex))
            Next
            sOutput = New String(arrChars)
        End Sub

        Public Sub ByteArrayToStringASCII(ByVal arrData As Byte(), ByRef sOutput As String)
            ByteArrayToString(arrData, sOutput)
        End Sub

        ''' <summary>
        ''' The reverse of ByteArrayToString: one byte per character, the low byte of its code.
        ''' </summary>
        Public Function ConvertStringToByteArrayEx(ByVal sInput As String) As Byte()
            Dim arrData(sInput.Length - 1) As Byte
            For iIndex As Integer = 0 To sInput.Length - 1
                arrData(iIndex) = CByte(AscW(sInput(iIndex)) And &HFF)
            Next
            Return arrData
        End Function

        ''' <summary>
        ''' True for a charset whose characters can take more than one byte, such as utf-8 or
        ''' shift_jis; False for single-byte and unknown names.
        ''' </summary>
        Public Function IsMultibyteCharset(ByVal sCharset As String) As Boolean
            Try
                Return Not System.Text.Encoding.GetEncoding(sCharset).IsSingleByte
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' True when the text holds any character outside printable ASCII and tab.
        ''' </summary>
        Public Function StringNeedsEncoding(ByVal sInput As String) As Boolean
            If sInput Is Nothing Then Return False
            For Each chInput As Char In sInput
                If chInput <> vbTab AndAlso (AscW(chInput) < 32 OrElse AscW(chInput) > 126) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' The number of times sItem occurs in sList, compared case-insensitively.
        ''' </summary>
        Public Function CountItems(ByVal sList As String, ByVal sItem As String) As Integer
            Dim iCount As Integer = 0
            If String.IsNullOrEmpty(sList) OrElse String.IsNullOrEmpty(sItem) Then Return 0
            Dim iPos As Integer = sList.IndexOf(sItem, StringComparison.OrdinalIgnoreCase)
            Do While iPos >= 0
                iCount += 1
                iPos = sList.IndexOf(sItem, iPos + sItem.Length, StringComparison.OrdinalIgnoreCase)
            Loop
            Return iCount
        End Function

        ''' <summary>
        ''' HTML-encodes the text. Every caller passes False for bEncodeLineBreaks, which changes
        ''' nothing.
        ''' </summary>
        Public Function HTMLEncode(ByVal sInput As String, ByVal bEncodeLineBreaks As Boolean) As String
            Return System.Web.HttpUtility.HtmlEncode(sInput)
        End Function

        ''' <summary>
        ''' The address in an address such as Bob &lt;bob@x.com&gt;; without angle brackets the
        ''' trimmed text.
        ''' </summary>
        Public Function GetAddressPart(ByVal sAddress As String) As String
            Dim iStart As Integer = sAddress.LastIndexOf("<"c)
            If iStart < 0 Then Return sAddress.Trim
            Dim iEnd As Integer = sAddress.IndexOf(">"c, iStart)
            If iEnd < 0 Then iEnd = sAddress.Length
            Return sAddress.Substring(iStart + 1, iEnd - iStart - 1).Trim
        End Function

        ''' <summary>
        ''' The display name before the angle brackets, trimmed and unquoted; without angle
        ''' brackets the whole text.
        ''' </summary>
        Public Function GetAddressAliasPart(ByVal sAddress As String) As String
            Dim iStart As Integer = sAddress.LastIndexOf("<"c)
            If iStart < 0 Then Return sAddress
            Dim sAlias As String = sAddress.Substring(0, iStart).Trim
            If sAlias.Length >= 2 AndAlso sAlias.StartsWith("""") AndAlso sAlias.EndsWith("""") Then
                sAlias = sAlias.Substring(1, sAlias.Length - 2)
            End If
            Return sAlias
        End Function

    End Module

End Namespace
