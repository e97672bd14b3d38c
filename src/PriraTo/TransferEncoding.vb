Namespace Global.PriraTo

    ''' <summary>
    ''' Base64 and header word entry points; the header logic itself stands in
    ''' CylaTia.MIME.HeaderItem and CylaTia.MIME.MIMEEncoding.
    ''' </summary>
    <CLSCompliant(True)> _
    Public NotInheritable Class TransferEncoding

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Base64 text, line breaks allowed, to bytes; Nothing when the text is not base64.
        ''' </summary>
        Public Shared Function ConvertFromBase64String(ByVal sInput As String) As Byte()
            Try
                Return Convert.FromBase64String(sInput)
            Catch ex As FormatException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Decodes the encoded words in a header (HeaderItem.DecodeMIMEHeader); sCharset is given
        ''' the charset of the last word decoded. Callers pass False for both Booleans, which change
        ''' nothing.
        ''' </summary>
        Public Shared Function DecodeMIMEHeader(ByVal sHeader As String, Optional ByRef sCharset As String = "", Optional ByVal bStripNulls As Boolean = False, Optional ByVal bStrict As Boolean = False) As String
            If sHeader Is Nothing Then Return ""
            Return New CylaTia.MIME.HeaderItem().DecodeMIMEHeader(sHeader, sCharset)
        End Function

        ''' <summary>
        ''' Writes a header as a =?charset?Q?...?= word when it needs encoding
        ''' (MIMEEncoding.EncodeMIMEHeader). Callers pass True for bQuoteAlias, which changes nothing.
        ''' </summary>
        Public Shared Function EncodeMIMEHeader(ByVal sHeader As String, ByVal sCharset As String, Optional ByVal EncodeCRLF As Boolean = False, Optional ByVal bQuoteAlias As Boolean = False) As String
            Return New CylaTia.MIME.MIMEEncoding().EncodeMIMEHeader(sHeader, If(sCharset, ""), EncodeCRLF)
        End Function

    End Class

End Namespace
