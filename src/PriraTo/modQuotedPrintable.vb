Namespace Global.PriraTo

    ''' <summary>
    ''' Quoted-printable (RFC 2045) decoding and encoding of bodies and header words.
    ''' </summary>
    <CLSCompliant(True)> _
    Public Module modQuotedPrintable

        Private Const HexDigits As String = "0123456789ABCDEF"

        ''' <summary>
        ''' Decodes =XX escapes and removes soft line breaks (= before CRLF or LF). An "=" not followed
        ''' by two hex digits stays as it is. bIsHTML is True for text/html parts; HTML is decoded the
        ''' same way. Nothing gives Nothing.
        ''' </summary>
        Public Function QuotedPrintableDecode(ByVal sInput As String, ByVal bIsHTML As Boolean) As Byte()
            If sInput Is Nothing Then Return Nothing

            Dim oOutput As New List(Of Byte)(sInput.Length)
            Dim iPos As Integer = 0
            Do While iPos < sInput.Length
                Dim chInput As Char = sInput(iPos)
                If chInput = "="c Then
                    If iPos + 2 < sInput.Length AndAlso sInput(iPos + 1) = vbCr AndAlso sInput(iPos + 2) = vbLf Then
                        iPos += 3
                        Continue Do
                    ElseIf iPos + 1 < sInput.Length AndAlso sInput(iPos + 1) = vbLf Then
                        iPos += 2
                        Continue Do
                    ElseIf iPos + 2 < sInput.Length AndAlso Uri.IsHexDigit(sInput(iPos + 1)) AndAlso Uri.IsHexDigit(sInput(iPos + 2)) Then
                        oOutput.Add(Convert.ToByte(sInput.Substring(iPos + 1, 2), 16))
                        iPos += 3
                        Continue Do
                    End If
                End If

                If AscW(chInput) < 128 Then
                    oOutput.Add(CByte(AscW(chInput)))
                Else
                    oOutput.AddRange(System.Text.Encoding.Default.GetBytes(chInput))
                End If
                iPos += 1
            Loop
            Return oOutput.ToArray
        End Function

        ''' <summary>
        ''' Encodes bytes as one unbroken line of quoted-printable. "=", "?", "_", control and
        ''' non-ASCII bytes become =XX, so the result also serves inside a =?charset?Q?...?= word.
        ''' CR and LF stay line breaks unless EncodeCRLF. A space or tab before a line break or at
        ''' the end becomes =20 or =09.
        ''' </summary>
        Public Function QuotedPrintableEncode(ByVal arrData As Byte(), ByVal EncodeCRLF As Boolean) As String
            Dim sOutput As New System.Text.StringBuilder
            If arrData Is Nothing Then Return ""

            For iIndex As Integer = 0 To arrData.Length - 1
                Dim bValue As Byte = arrData(iIndex)
                Dim bEscape As Boolean
                Select Case bValue
                    Case 13, 10
                        bEscape = EncodeCRLF
                    Case 9, 32
                        bEscape = iIndex = arrData.Length - 1 OrElse (Not EncodeCRLF AndAlso (arrData(iIndex + 1) = 13 OrElse arrData(iIndex + 1) = 10))
                    Case 61, 63, 95
                        bEscape = True
                    Case Else
                        bEscape = bValue < 32 OrElse bValue > 126
                End Select

                If bEscape Then
                    sOutput.Append("="c).Append(HexDigits(bValue >> 4)).Append(HexDigits(bValue And 15))
                Else
                    sOutput.Append(ChrW(bValue))
                End If
            Next
            Return sOutput.ToString
        End Function

        ''' <summary>
        ''' Adds soft line breaks so that no line passes iMaxLineLength characters (0 means 76),
        ''' never splitting an =XX escape. Existing line breaks are kept.
        ''' </summary>
        Public Function QuotedPrintableSplitBody(ByVal sBody As String, ByVal iMaxLineLength As Integer) As String
            If String.IsNullOrEmpty(sBody) Then Return sBody
            If iMaxLineLength <= 0 Then iMaxLineLength = 76

            Dim sOutput As New System.Text.StringBuilder(sBody.Length + sBody.Length \ iMaxLineLength * 3)
            Dim iLineLength As Integer = 0
            Dim iPos As Integer = 0
            Do While iPos < sBody.Length
                If sBody(iPos) = vbCr OrElse sBody(iPos) = vbLf Then
                    sOutput.Append(sBody(iPos))
                    iLineLength = 0
                    iPos += 1
                    Continue Do
                End If

                ' An escape moves as a whole; one place is kept for the "=" of the soft break.
                Dim iTokenLength As Integer = If(sBody(iPos) = "="c, Math.Min(3, sBody.Length - iPos), 1)
                Dim bLineEndsHere As Boolean = iPos + iTokenLength >= sBody.Length OrElse sBody(iPos + iTokenLength) = vbCr OrElse sBody(iPos + iTokenLength) = vbLf
                If iLineLength + iTokenLength > iMaxLineLength - If(bLineEndsHere, 0, 1) Then
                    sOutput.Append("=" & vbCrLf)
                    iLineLength = 0
                End If

                sOutput.Append(sBody, iPos, iTokenLength)
                iLineLength += iTokenLength
                iPos += iTokenLength
            Loop
            Return sOutput.ToString
        End Function

    End Module

End Namespace
