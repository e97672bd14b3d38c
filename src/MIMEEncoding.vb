' Decodes BinHex and uuencoded text into strings or byte arrays, and builds encoded-word header
' values. The BinHex decoders map each character to a 6-bit value through the table, decode the
' name and a fixed 20-byte block to learn the data length, then decode data up to that length; the
' array version also expands runs marked by byte 144. The uudecoders turn every four characters
' into three bytes after mapping the grave accent to space, then trim to a requested byte count.
' EncodeMIMEHeader wraps a header as one Q encoded word only when it needs encoding and holds no
' encoded word already. The methods share no state beyond the constant table.
Imports PriraTo.modQuotedPrintable
Imports PriraTo.modStrings
Imports PriraTo.TransferEncoding

Imports System.Text

''' <summary>
''' Holds no instance fields, so a fresh instance serves every call to the instance methods.
''' </summary>
<CLSCompliant(True)> _
Public Class MIMEEncoding
    ''' <summary>
    ''' A character's zero-based position in this string is its 6-bit value; characters not found
    ''' have no position.
    ''' </summary>
    Private Const BINHEX_table As String = "!" & Chr(34) & "#$%&'()*+,-012345689@ABCDEFGHIJKLMNPQRSTUVXYZ[`abcdefhijklmpqr"

    ''' <summary>
    ''' Decodes in three passes: the length-prefixed name, a fixed 20-byte block holding the data
    ''' length, then the data. Count carries across passes which of the three byte slots in the
    ''' current 4-character group comes next. Characters not in the table are skipped. Returns an
    ''' empty string when any step raises.
    ''' </summary>
    Public Function DecodeBinHexString(InString As String, Bytes As Integer) As String
        Dim ArrayIn() As Byte
        Dim ArrayOut() As Byte
        Dim Size As Integer
        Dim index As Integer
        Dim ArrayIndex As Integer
        Dim MaxIndex As Integer
        Dim DataLength As Integer
        Dim Output As String
        Dim TablePos As Integer
        Dim Count As Short
        Dim Ptr As Integer
        Dim StartOver As Boolean
        Dim NewArray() As Byte
        Dim AfterRunMarker As Boolean

        On Error GoTo ErrorHandler
        Output = ""
        Count = 0
        ' ReDim(n) makes n + 1 elements, so ArrayIn has room for one value per input character and
        ' ArrayOut for one byte per character, more than the three bytes per four characters
        ' produced.
        ReDim ArrayIn(Len(InString))
        ReDim ArrayOut(Len(InString))
        For index = 1 To Len(InString)
            TablePos = InStr(1, BINHEX_table, Mid(InString, index, 1), vbBinaryCompare)
            ' Characters outside the table, such as line breaks, are skipped.
            If TablePos > 0 Then
                ' Ptr packs the kept values densely, so ArrayIn entries past the last kept value
                ' stay zero.
                ArrayIn(Ptr) = TablePos - 1
                Ptr = Ptr + 1
            End If
        Next
        index = 0
        ' The first decoded byte, six bits from value 0 and the top two from value 1, is the name
        ' length: values 1 and 16 give 1 * 4 + 16 \ 16 = 5.
        Size = ArrayIn(index) * 4 + ArrayIn(index + 1) \ 16
        ReDim NewArray(Size - 1)
        ' Starting at -1 lets slot 1 of the first group, the length byte, land on no name index,
        ' while slots 2 and 3 fill name bytes 0 and 1.
        ArrayIndex = -1
        index = 0
        StartOver = True
        Do While ArrayIndex < Size
            If Not StartOver Then
                NewArray(ArrayIndex) = ArrayIn(index) * 4 + ArrayIn(index + 1) \ 16
                Count = 2
            End If

            If ArrayIndex + 1 < Size Then
                ' (b Or &H30) - &H30 clears bits 4 and 5, keeping b's low four bits as the top of
                ' the second byte: 43 Or 48 is 59, minus 48 gives 11, the same as 43 And 15.
                NewArray(ArrayIndex + 1) = ((ArrayIn(index + 1) Or &H30) - &H30) * 16 + ArrayIn(index + 2) \ 4
                Count = 3
            Else
                ' The name ended before slot 2 was needed; Count steps one past the slot just
                ' read, so one decoded byte after the name is passed over. With a 3-byte name,
                ' slot 1 of the second group gives the last byte, Count becomes 3, and slot 2 is
                ' skipped.
                Count = Count + 1
                If Count > 3 Then
                    Count = 1
                End If

                Exit Do
            End If

            If ArrayIndex + 2 < Size Then
                ' Clearing bits 2 to 5 leaves c's low two bits as the top of the third byte, with
                ' all six bits of d below them.
                NewArray(ArrayIndex + 2) = ((ArrayIn(index + 2) Or &H3C) - &H3C) * 64 + ArrayIn(index + 3)
                Count = 1
            Else
                ' Slots 1 and 2 were used, so moving to the next group with Count 1 passes over
                ' slot 3.
                index += 4
                Count = Count + 1
                If Count > 3 Then
                    Count = 1
                End If

                Exit Do
            End If

            index += 4
            If StartOver Then
                ArrayIndex = ArrayIndex + 3
                StartOver = False
            Else
                ArrayIndex = ArrayIndex + 3
            End If

            ' All three slots of the last group were name bytes; Count goes from 1 to 2, so slot 1
            ' of the next group is passed over.
            If ArrayIndex = Size Then
                Count = Count + 1
                If Count > 3 Then
                    Count = 1
                End If

            End If

        Loop
        ' NewArray is reused for the fixed block; ReDim(20) gives 21 elements, of which the first
        ' 20 are filled.
        Size = 20
        ReDim NewArray(20)
        ArrayIndex = 0
        Do While ArrayIndex < Size
            ' Each step reads the slot Count names and then moves on, so the block can begin in
            ' the middle of a group.
            If Count = 1 And ArrayIndex < Size Then
                NewArray(ArrayIndex) = ArrayIn(index) * 4 + ArrayIn(index + 1) \ 16
                ArrayIndex = ArrayIndex + 1
                Count = 2
            End If

            If Count = 2 Then
                If ArrayIndex >= Size Then
                    Exit Do
                End If

                NewArray(ArrayIndex) = ((ArrayIn(index + 1) Or &H30) - &H30) * 16 + ArrayIn(index + 2) \ 4
                ArrayIndex = ArrayIndex + 1
                Count = 3
            End If

            If Count = 3 Then
                If ArrayIndex >= Size Then
                    Exit Do
                End If

                NewArray(ArrayIndex) = ((ArrayIn(index + 2) Or &H3C) - &H3C) * 64 + ArrayIn(index + 3)
                ArrayIndex = ArrayIndex + 1
                Count = 1
            End If

            ' index moves to the next group after each round through the slots, even when the
            ' round began at slot 2 or 3.
            index += 4
            If StartOver Then
                StartOver = False
            End If

        Loop
        ' Bytes 10 to 13 of the block form a big-endian length: 0, 0, 1, 2 gives 256 + 2 = 258.
        DataLength = 16777216 * NewArray(10) + 65536 * NewArray(11) + 256 * NewArray(12) + NewArray(13)
        ArrayIndex = 0
        ' MaxIndex is one less than the input length; since ArrayOut has one element more than
        ' that length, keeping ArrayIndex at or below MaxIndex keeps writes inside it.
        MaxIndex = UBound(ArrayIn, 1) - 1
        AfterRunMarker = False
        Do While ArrayIndex < DataLength
            If ArrayIndex <= MaxIndex Then
                If Count = 1 Then
                    ArrayOut(ArrayIndex) = ArrayIn(index) * 4 + ArrayIn(index + 1) \ 16
                    ' The byte right after a 144 is stored without advancing ArrayIndex, so the
                    ' following byte takes its place, while the 144 itself stays in the output.
                    If AfterRunMarker Then
                        AfterRunMarker = False
                    Else
                        If ArrayOut(ArrayIndex) = 144 Then
                            AfterRunMarker = True
                        End If

                        ArrayIndex = ArrayIndex + 1
                    End If

                    Count = 2
                End If
            End If

            If ArrayIndex <= MaxIndex Then
                If Count = 2 Then
                    ArrayOut(ArrayIndex) = ((ArrayIn(index + 1) Or &H30) - &H30) * 16 + ArrayIn(index + 2) \ 4
                    If AfterRunMarker Then
                        AfterRunMarker = False
                    Else
                        If ArrayOut(ArrayIndex) = 144 Then
                            AfterRunMarker = True
                        End If

                        ArrayIndex = ArrayIndex + 1
                    End If

                    Count = 3
                End If
            End If

            If ArrayIndex <= MaxIndex Then
                If Count = 3 Then
                    ArrayOut(ArrayIndex) = ((ArrayIn(index + 2) Or &H3C) - &H3C) * 64 + ArrayIn(index + 3)
                    If AfterRunMarker Then
                        AfterRunMarker = False
                    Else
                        If ArrayOut(ArrayIndex) = 144 Then
                            AfterRunMarker = True
                        End If

                        ArrayIndex = ArrayIndex + 1
                    End If

                    Count = 1
                End If
            End If

            index += 4
            ' Stop when the next group would start at or past MaxIndex, or once DataLength bytes
            ' are out.
            If index >= MaxIndex Then Exit Do
            If ArrayIndex >= DataLength Then Exit Do
        Loop
        ByteArrayToString(ArrayOut, Output)
        ' Left keeps at most DataLength characters of the converted text.
        DecodeBinHexString = Left(Output, DataLength)
        Exit Function
ErrorHandler:
        DecodeBinHexString = ""
    End Function

    ''' <summary>
    ''' Follows the same three passes as DecodeBinHexString but returns bytes, expands runs, and
    ''' returns Nothing when the data length is out of range or any step raises.
    ''' </summary>
    Public Shared Function DecodeBinHexStringToArray(InString As String, Bytes As Integer) As Byte()
        Dim ArrayIn() As Byte
        Dim ArrayOut() As Byte
        Dim NewArray() As Byte
        Dim Size As Integer
        Dim index As Integer
        Dim ArrayIndex As Integer
        Dim MaxIndex As Integer
        Dim DataLength As Integer
        Dim TablePos As Integer
        Dim Count As Short
        Dim StartOver As Boolean
        Dim j As Integer
        Dim Repeat As Integer
        Dim RepeatChar As Byte
        Dim AfterRunMarker As Boolean

        On Error GoTo ErrorHandler
        Count = 0
        ReDim ArrayIn(Len(InString))
        ReDim ArrayOut(Len(InString))
        For index = 1 To Len(InString)
            TablePos = InStr(1, BINHEX_table, Mid(InString, index, 1), vbBinaryCompare)
            If TablePos > 0 Then
                ' Each character keeps its own slot here: one outside the table becomes value 0 in
                ' place instead of being dropped, so the input should hold only table characters.
                ArrayIn(index - 1) = TablePos - 1
            Else
                ArrayIn(index - 1) = 0
            End If

        Next
        index = 0
        Size = ArrayIn(index) * 4 + ArrayIn(index + 1) \ 16
        ReDim NewArray(Size - 1)
        ArrayIndex = -1
        index = 0
        StartOver = True
        ' The name-length and name passes match the string version, leaving Count naming the next
        ' slot to read.
        Do While ArrayIndex < Size
            If Not StartOver Then
                NewArray(ArrayIndex) = ArrayIn(index) * 4 + ArrayIn(index + 1) \ 16
                Count = 2
            End If

            If ArrayIndex + 1 < Size Then
                NewArray(ArrayIndex + 1) = ((ArrayIn(index + 1) Or &H30) - &H30) * 16 + ArrayIn(index + 2) \ 4
                Count = 3
            Else
                Count = Count + 1
                If Count > 3 Then
                    Count = 1
                End If

                Exit Do
            End If

            If ArrayIndex + 2 < Size Then
                NewArray(ArrayIndex + 2) = ((ArrayIn(index + 2) Or &H3C) - &H3C) * 64 + ArrayIn(index + 3)
                Count = 1
            Else
                index += 4
                Count = Count + 1
                If Count > 3 Then
                    Count = 1
                End If

                Exit Do
            End If

            index += 4
            If StartOver Then
                ArrayIndex = ArrayIndex + 3
                StartOver = False
            Else
                ArrayIndex = ArrayIndex + 3
            End If

            If ArrayIndex = Size Then
                Count = Count + 1
                If Count > 3 Then
                    Count = 1
                End If

            End If

        Loop
        Size = 20
        ReDim NewArray(20)
        ArrayIndex = 0
        AfterRunMarker = False
        Do While ArrayIndex < Size
            If Count = 1 And ArrayIndex < Size Then
                ' After a 144 the next byte is a count: 0 means a literal 144, and n repeats the
                ' previous byte n - 1 more times, so 41, 144, 4 gives four 41s.
                If AfterRunMarker Then
                    Repeat = ArrayIn(index) * 4 + ArrayIn(index + 1) \ 16
                    ' A zero count stands for the marker byte itself, which also becomes the byte
                    ' a later run repeats.
                    If Repeat = 0 Then
                        NewArray(ArrayIndex) = 144
                        RepeatChar = 144
                        ArrayIndex = ArrayIndex + 1
                    Else
                        ' The earlier copy of RepeatChar already counts as one, hence Repeat - 1
                        ' more; a count of 1 adds nothing.
                        For j = 1 To Repeat - 1
                            NewArray(ArrayIndex) = RepeatChar
                            ArrayIndex = ArrayIndex + 1
                        Next
                    End If

                    AfterRunMarker = False
                Else
                    ' A 144 is not written; it only arms AfterRunMarker for the byte that follows,
                    ' which may lie in the next slot or the next group.
                    If ArrayIn(index) * 4 + ArrayIn(index + 1) \ 16 = 144 Then
                        AfterRunMarker = True
                    Else
                        NewArray(ArrayIndex) = ArrayIn(index) * 4 + ArrayIn(index + 1) \ 16
                        RepeatChar = NewArray(ArrayIndex)
                        ArrayIndex = ArrayIndex + 1
                    End If

                End If

                Count = 2
            End If

            If Count = 2 Then
                If ArrayIndex >= Size Then
                    Exit Do
                End If

                If AfterRunMarker Then
                    Repeat = ((ArrayIn(index + 1) Or &H30) - &H30) * 16 + ArrayIn(index + 2) \ 4
                    If Repeat = 0 Then
                        NewArray(ArrayIndex) = 144
                        RepeatChar = 144
                        ArrayIndex = ArrayIndex + 1
                    Else
                        For j = 1 To Repeat - 1
                            NewArray(ArrayIndex) = RepeatChar
                            ArrayIndex = ArrayIndex + 1
                        Next
                    End If

                    AfterRunMarker = False
                Else
                    If ((ArrayIn(index + 1) Or &H30) - &H30) * 16 + ArrayIn(index + 2) \ 4 = 144 Then
                        AfterRunMarker = True
                    Else
                        NewArray(ArrayIndex) = ((ArrayIn(index + 1) Or &H30) - &H30) * 16 + ArrayIn(index + 2) \ 4
                        RepeatChar = NewArray(ArrayIndex)
                        ArrayIndex = ArrayIndex + 1
                    End If

                End If

                Count = 3
            End If

            If Count = 3 Then
                If ArrayIndex >= Size Then
                    Exit Do
                End If

                If AfterRunMarker Then
                    Repeat = ((ArrayIn(index + 2) Or &H3C) - &H3C) * 64 + ArrayIn(index + 3)
                    If Repeat = 0 Then
                        NewArray(ArrayIndex) = 144
                        RepeatChar = 144
                        ArrayIndex = ArrayIndex + 1
                    Else
                        For j = 1 To Repeat - 1
                            NewArray(ArrayIndex) = RepeatChar
                            ArrayIndex = ArrayIndex + 1
                        Next
                    End If

                    AfterRunMarker = False
                Else
                    If ((ArrayIn(index + 2) Or &H3C) - &H3C) * 64 + ArrayIn(index + 3) = 144 Then
                        AfterRunMarker = True
                    Else
                        NewArray(ArrayIndex) = ((ArrayIn(index + 2) Or &H3C) - &H3C) * 64 + ArrayIn(index + 3)
                        RepeatChar = NewArray(ArrayIndex)
                        ArrayIndex = ArrayIndex + 1
                    End If

                End If

                Count = 1
            End If

            index += 4
            If StartOver Then
                StartOver = False
            End If

        Loop
        ' Bytes 10 to 13 of the expanded block give the data length, most significant first.
        DataLength = 16777216 * NewArray(10) + 65536 * NewArray(11) + 256 * NewArray(12) + NewArray(13)
        ' Each group of 4 input characters yields 3 bytes, and a run-length pair of 2 bytes expands to at most 255 bytes
        Dim MaxDataLength As Long = (CLng(UBound(ArrayIn)) \ 4 + 1) * 3 * 128
        ' For 400 input characters UBound is 400, giving (100 + 1) * 3 * 128 = 38784; Exit
        ' Function here returns Nothing, as the error handler does.
        If DataLength < 0 OrElse DataLength > MaxDataLength Then
            Exit Function
        End If

        ' The guard above ties this allocation to the input length; ReDim Preserve(DataLength)
        ' leaves one spare element past the data, and a write beyond it raises and ends in
        ' ErrorHandler.
        ReDim Preserve ArrayOut(DataLength)
        ArrayIndex = 0
        MaxIndex = UBound(ArrayIn)
        AfterRunMarker = False
        Do While ArrayIndex < DataLength
            ' Each slot writes only while ArrayIndex is at most DataLength, the spare element
            ' included, since one group can finish the data partway through.
            If ArrayIndex <= DataLength Then
                If Count = 1 Then
                    If AfterRunMarker Then
                        Repeat = ArrayIn(index) * 4 + ArrayIn(index + 1) \ 16
                        If Repeat = 0 Then
                            ArrayOut(ArrayIndex) = 144
                            RepeatChar = 144
                            ArrayIndex = ArrayIndex + 1
                        Else
                            For j = 1 To Repeat - 1
                                ArrayOut(ArrayIndex) = RepeatChar
                                ArrayIndex = ArrayIndex + 1
                            Next
                        End If

                        AfterRunMarker = False
                    Else
                        If ArrayIn(index) * 4 + ArrayIn(index + 1) \ 16 = 144 Then
                            AfterRunMarker = True
                        Else
                            ArrayOut(ArrayIndex) = ArrayIn(index) * 4 + ArrayIn(index + 1) \ 16
                            RepeatChar = ArrayOut(ArrayIndex)
                            ArrayIndex = ArrayIndex + 1
                        End If

                    End If

                    Count = 2
                End If
            End If

            If ArrayIndex <= DataLength Then
                If Count = 2 Then
                    If AfterRunMarker Then
                        Repeat = ((ArrayIn(index + 1) Or &H30) - &H30) * 16 + ArrayIn(index + 2) \ 4
                        If Repeat = 0 Then
                            ArrayOut(ArrayIndex) = 144
                            RepeatChar = 144
                            ArrayIndex = ArrayIndex + 1
                        Else
                            For j = 1 To Repeat - 1
                                ArrayOut(ArrayIndex) = RepeatChar
                                ArrayIndex = ArrayIndex + 1
                            Next
                        End If

                        AfterRunMarker = False
                    Else
                        If ((ArrayIn(index + 1) Or &H30) - &H30) * 16 + ArrayIn(index + 2) \ 4 = 144 Then
                            AfterRunMarker = True
                        Else
                            ArrayOut(ArrayIndex) = ((ArrayIn(index + 1) Or &H30) - &H30) * 16 + ArrayIn(index + 2) \ 4
                            RepeatChar = ArrayOut(ArrayIndex)
                            ArrayIndex = ArrayIndex + 1
                        End If

                    End If

                    Count = 3
                End If
            End If

            If ArrayIndex <= DataLength Then
                If Count = 3 Then
                    If AfterRunMarker Then
                        Repeat = ((ArrayIn(index + 2) Or &H3C) - &H3C) * 64 + ArrayIn(index + 3)
                        If Repeat = 0 Then
                            ArrayOut(ArrayIndex) = 144
                            RepeatChar = 144
                            ArrayIndex = ArrayIndex + 1
                        Else
                            For j = 1 To Repeat - 1
                                ArrayOut(ArrayIndex) = RepeatChar
                                ArrayIndex = ArrayIndex + 1
                            Next
                        End If

                        AfterRunMarker = False
                    Else
                        If ((ArrayIn(index + 2) Or &H3C) - &H3C) * 64 + ArrayIn(index + 3) = 144 Then
                            AfterRunMarker = True
                        Else
                            ArrayOut(ArrayIndex) = ((ArrayIn(index + 2) Or &H3C) - &H3C) * 64 + ArrayIn(index + 3)
                            RepeatChar = ArrayOut(ArrayIndex)
                            ArrayIndex = ArrayIndex + 1
                        End If

                    End If

                    Count = 1
                End If
            End If

            index += 4
            ' Here MaxIndex is the last ArrayIn index itself, one higher than in the string
            ' version.
            If index >= MaxIndex Then Exit Do
            If ArrayIndex >= DataLength Then Exit Do
        Loop
        ' Dropping the spare element leaves exactly DataLength bytes; a DataLength of 0 yields an
        ' empty array.
        ReDim Preserve ArrayOut(DataLength - 1)
        DecodeBinHexStringToArray = ArrayOut
        Exit Function
' The return value is never set on this path, so the caller gets Nothing.
ErrorHandler:
    End Function

    ''' <summary>
    ''' Each four characters give three bytes, appended as characters until numBytes is reached.
    ''' </summary>
    Public Shared Function UUDecode(Chars As Char(), numBytes As Integer) As String
        Dim sb As New StringBuilder
        Dim index As Integer
        Dim byte4(4 - 1) As Byte
        Dim byte3(3 - 1) As Byte

        ' Chars is read four at a time, so its length must be a multiple of four.
        For index = 0 To Chars.Length - 1 Step 4

            byte4(0) = CByte(Asc(Chars(index + 0)))
            byte4(1) = CByte(Asc(Chars(index + 1)))
            byte4(2) = CByte(Asc(Chars(index + 2)))
            byte4(3) = CByte(Asc(Chars(index + 3)))

            ' The grave accent stands for value 0, the same as a space, so it is mapped to space
            ' before 32 is subtracted.
            If byte4(0) = CByte(Asc("`")) Then byte4(0) = CByte(Asc(" "))
            If byte4(1) = 96 Then byte4(1) = CByte(Asc(" "))
            If byte4(2) = 96 Then byte4(2) = CByte(Asc(" "))
            If byte4(3) = 96 Then byte4(3) = CByte(Asc(" "))

            ' Each character less 32 is a 6-bit value; a character below space, or one far enough
            ' above the grave accent, puts the result outside a byte and CByte raises.
            byte3(0) = CByte(((byte4(0) - Asc(" ")) * 4) + ((byte4(1) - Asc(" ")) \ 16))
            ' Subtracting 32 before Mod is not needed because 32 is a multiple of 16 and of 4: 'A'
            ' is 65, and 65 Mod 16 equals 33 Mod 16, both 1.
            byte3(1) = CByte(((byte4(1) Mod 16) * 16) + ((byte4(2) - Asc(" ")) \ 4))
            byte3(2) = CByte(((byte4(2) Mod 4) * 64) + (byte4(3) - Asc(" ")))

            ' When fewer than three bytes remain before numBytes, only that many are appended, so
            ' numBytes 7 gives 3, 3, then 1; once sb holds numBytes, later groups add nothing.
            If Not sb.Length + 3 <= numBytes Then

                ' Loop to guarantee we do not write 3 bytes when we've only been
                ' asked for 1 or 2.
                ' The RFC (1521) allows us to ignore trailing bytes
                For i = 0 To numBytes - sb.Length - 1

                    sb.Append(Chr(byte3(i)))
                Next
            Else
                sb.Append(Chr(byte3(0)))
                sb.Append(Chr(byte3(1)))
                sb.Append(Chr(byte3(2)))
            End If

        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns the header unchanged unless it needs encoding, in which case it becomes one Q
    ''' encoded word in the given charset, or UTF-8 when none is given.
    ''' </summary>
    Public Function EncodeMIMEHeader(sHeader As String, sHeaderCharset As String, Optional EncodeCRLF As Boolean = False) As String
        If IsNothing(sHeader) Then Return ""
        Dim sEncodedHeader = ""
        Dim UseEncode = False
        If sHeaderCharset.Length > 0 AndAlso IsMultibyteCharset(sHeaderCharset) Then
            UseEncode = True
        End If

        UseEncode = StringNeedsEncoding(sHeader)
        ' Text that already holds "=?" is treated as already encoded and left as it is.
        If InStr(1, sHeader, "=?", vbBinaryCompare) > 0 Then UseEncode = False
        If UseEncode Then     ' Use quoted printable encoding to keep the text as short as possible
            If Len(sHeaderCharset) = 0 Then sHeaderCharset = "UTF-8"
        Else
            If Len(sHeaderCharset) = 0 Then sHeaderCharset = "iso-8859-1"
        End If

        If Not UseEncode Then
            sEncodedHeader = sHeader
        Else
            ' Encoding.GetEncoding raises for a charset name it does not know, and that exception
            ' reaches the caller.
            Dim byteHeader() As Byte = System.Text.Encoding.GetEncoding(sHeaderCharset).GetBytes(sHeader)
            If byteHeader.Length > 0 Then
                ' Spaces in the quoted-printable output become underscores, as the Q form of an
                ' encoded word writes them.
                sEncodedHeader = "=?" & sHeaderCharset & "?Q?" & Replace(QuotedPrintableEncode(byteHeader, EncodeCRLF), " ", "_") & "?="
            Else
                sEncodedHeader = sHeader
            End If

        End If

        Return sEncodedHeader
    End Function

    ''' <summary>
    ''' Decodes whole groups of four characters into bytes, then keeps the first Bytes characters of
    ''' the converted text.
    ''' </summary>
    Public Shared Function UUDecodeString(InString As String, Bytes As Integer) As String
        Dim ArrayIn() As Byte
        Dim ArrayOut() As Byte
        Dim Group As Integer
        Dim Output As String

        Output = ""
        ArrayIn = ConvertStringToByteArrayEx(InString)
        ' Len / 4 is floating division converted to Integer; for a length of 8, ArrayOut(6) has
        ' seven elements, one more than the six decoded bytes, and the last stays zero.
        ReDim ArrayOut(Len(InString) / 4 * 3)
        For Group = 0 To Len(InString) / 4 - 1
            If ArrayIn(Group * 4 + 0) = 96 Then ArrayIn(Group * 4 + 0) = Asc(" ")
            If ArrayIn(Group * 4 + 1) = 96 Then ArrayIn(Group * 4 + 1) = Asc(" ")
            If ArrayIn(Group * 4 + 2) = 96 Then ArrayIn(Group * 4 + 2) = Asc(" ")
            If ArrayIn(Group * 4 + 3) = 96 Then ArrayIn(Group * 4 + 3) = Asc(" ")
            ' Each group writes three bytes starting at Group * 3, so group 1 fills indexes 3 to
            ' 5, using the same bit layout as UUDecode.
            ArrayOut(Group * 3 + 0) = CByte(((ArrayIn(Group * 4 + 0) - Asc(" ")) * 4) + ((ArrayIn(Group * 4 + 1) - Asc(" ")) \ 16))
            ArrayOut(Group * 3 + 1) = CByte(((ArrayIn(Group * 4 + 1) Mod 16) * 16) + ((ArrayIn(Group * 4 + 2) - Asc(" ")) \ 4))
            ArrayOut(Group * 3 + 2) = CByte(((ArrayIn(Group * 4 + 2) Mod 4) * 64) + (ArrayIn(Group * 4 + 3) - Asc(" ")))

        Next
        ByteArrayToStringASCII(ArrayOut, Output)
        ' Left drops anything past Bytes characters, such as the spare zero element.
        UUDecodeString = Left(Output, Bytes)
    End Function

    Public Shared Function UUDecodeStringToArray(InString As String, Bytes As Integer) As Byte()
        Dim ArrayIn() As Byte
        Dim ArrayOut() As Byte
        Dim Group As Integer

        ArrayIn = ConvertStringToByteArrayEx(InString)
        ReDim ArrayOut(Len(InString) / 4 * 3)
        For Group = 0 To Len(InString) / 4 - 1
            If ArrayIn(Group * 4 + 0) = 96 Then ArrayIn(Group * 4 + 0) = Asc(" ")
            If ArrayIn(Group * 4 + 1) = 96 Then ArrayIn(Group * 4 + 1) = Asc(" ")
            If ArrayIn(Group * 4 + 2) = 96 Then ArrayIn(Group * 4 + 2) = Asc(" ")
            If ArrayIn(Group * 4 + 3) = 96 Then ArrayIn(Group * 4 + 3) = Asc(" ")
            ArrayOut(Group * 3 + 0) = CByte(((ArrayIn(Group * 4 + 0) - Asc(" ")) * 4) + ((ArrayIn(Group * 4 + 1) - Asc(" ")) \ 16))
            ArrayOut(Group * 3 + 1) = CByte(((ArrayIn(Group * 4 + 1) Mod 16) * 16) + ((ArrayIn(Group * 4 + 2) - Asc(" ")) \ 4))
            ArrayOut(Group * 3 + 2) = CByte(((ArrayIn(Group * 4 + 2) Mod 4) * 64) + (ArrayIn(Group * 4 + 3) - Asc(" ")))

        Next
        ' With Bytes above zero the array is cut or zero-extended to exactly Bytes elements;
        ' otherwise it keeps all decoded bytes plus the spare zero element at the end.
        If Bytes > 0 Then
            ReDim Preserve ArrayOut(Bytes - 1)
        End If

        UUDecodeStringToArray = ArrayOut
    End Function

End Class
