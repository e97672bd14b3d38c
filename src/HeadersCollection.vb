''' <summary>
''' 	The headers of a part, or the attributes of one header, in the order they were read.
''' Names compare case-insensitively.
''' </summary>
<CLSCompliant(True)> _
Public Class HeadersCollection
    Inherits System.Collections.Generic.List(Of HeaderItem)

    ''' <summary>
    ''' One "Name: Value" line per header, each ending in CRLF and folded by FormatHeader. The blank
    ''' line that ends a header block is left to the caller.
    ''' </summary>
    Public Function Serialise() As String
        Dim sResult As New System.Text.StringBuilder
        For Each oHeader As HeaderItem In Me
            sResult.Append(HeaderItem.FormatHeader(oHeader.HeaderName & ": " & oHeader.HeaderValue))
            sResult.Append(vbCrLf)
        Next
        Return sResult.ToString
    End Function

    Private Function IsNamed(ByVal oHeader As HeaderItem, ByVal sHeaderName As String) As Boolean
        Return String.Equals(oHeader.HeaderName, sHeaderName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Replaces the value of the first header of that name, or adds the header when bAllowAdds.
    ''' With HeaderMIME the value is first written as an encoded word in sCharset.
    ''' </summary>
    Public Function SetValue(ByVal sHeaderName As String, ByVal sValue As String, Optional ByVal bAllowAdds As Boolean = True, Optional ByVal HeaderEncoding As HeaderItem.EncodingType = HeaderItem.EncodingType.None, Optional ByVal sCharset As String = "utf-8") As Boolean
        If HeaderEncoding = HeaderItem.EncodingType.HeaderMIME Then
            sValue = PriraTo.TransferEncoding.EncodeMIMEHeader(sValue, sCharset)
        End If

        For Each oHeader As HeaderItem In Me
            If IsNamed(oHeader, sHeaderName) Then
                oHeader.HeaderValue = sValue
                Return True
            End If
        Next

        If bAllowAdds Then
            Add(New HeaderItem(sHeaderName, sValue))
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Removes every header of that name; True when any was removed.
    ''' </summary>
    Public Function Delete(ByVal sHeaderName As String) As Boolean
        Return RemoveAll(Function(oHeader) IsNamed(oHeader, sHeaderName)) > 0
    End Function

    Public Function HeaderNameExists(ByVal sHeaderName As String) As Boolean
        Return Exists(Function(oHeader) IsNamed(oHeader, sHeaderName))
    End Function

    ''' <summary>
    ''' The value of the first header of that name, "" when there is none. With bSearchEntireList the
    ''' values of all headers of that name, joined by CRLF.
    ''' </summary>
    Public Function GetValueFromNamePairList(ByVal sHeaderName As String, Optional ByVal bSearchEntireList As Boolean = False) As String
        Dim sValues As New List(Of String)
        For Each oHeader As HeaderItem In Me
            If IsNamed(oHeader, sHeaderName) Then
                sValues.Add(If(oHeader.HeaderValue, ""))
                If Not bSearchEntireList Then Exit For
            End If
        Next
        Return String.Join(vbCrLf, sValues)
    End Function
End Class
