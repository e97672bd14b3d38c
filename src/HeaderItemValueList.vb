''' <summary>
''' Joins values into one header string separated by the delimiter, breaking to a CRLF-and-tab
''' continuation line when the running length would reach the wrap width (by default a comma and
''' 76); Clear resets both.
''' </summary>
<CLSCompliant(True)> _
Public Class HeaderItemValueList
    Private m_String As String
    Private LineLength As Integer = 0
    Private m_Delimiter As String = ","
    Private m_WrapAt As Integer = 76
    Public Sub New()
    End Sub

    Public Sub New(WrapAt As Integer, sDelimiter As String)
        m_Delimiter = sDelimiter
        m_WrapAt = WrapAt
    End Sub

    Public Sub AppendTo(sValue As String)
        If Not String.IsNullOrEmpty(m_String) Then
            m_String &= m_Delimiter ' add the delimiter if this is not the first value
            LineLength += 1
        End If

        ' With width 76, a length of 70 plus a delimiter is 71, and a 6-character value makes 77,
        ' so the value wraps and the length becomes 7.
        If LineLength + sValue.Length >= m_WrapAt Then
            m_String &= vbCrLf & vbTab ' mark as a continuation
            LineLength = sValue.Length + 1 ' one comma
        Else
            LineLength += sValue.Length
        End If

        m_String &= sValue
    End Sub

    Public Sub Clear()
        LineLength = 0
        m_String = ""
    End Sub

    Public Function GetString() As String
        Return m_String
    End Function
End Class
