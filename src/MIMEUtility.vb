Imports System.Web
Imports HtmlAgilityPack

<CLSCompliant(True)> Public Class MIMEUtility


    Public Shared ReadOnly NullDate As Date = #1/1/4501#

    ''' <summary>
    ''' Converts HTML to plain text, or to text whose line breaks are HTML line breaks.
    ''' </summary>
    ''' <param name="sBuffer">HTML contents</param>
    ''' <param name="bNoHTML">True to return plain text</param>
    ''' <returns>The text content</returns>
    Public Shared Function ConvertHTMLToText(ByVal sBuffer As String, ByVal bNoHTML As Boolean) As String
        '//We assume below that you have found a body element in the html assuming this is a full page
        Try

            Dim sTextBuffer As New System.Text.StringBuilder(sBuffer)
            Dim doc As New HtmlDocument
            Dim objNodes As HtmlNodeCollection
            ' A line break in the source is white space; lines come from the elements below.
            sTextBuffer.Replace(ControlChars.CrLf, " ")

            doc.LoadHtml(sTextBuffer.ToString)

            objNodes = doc.DocumentNode.SelectNodes("//comment()|//style|//script|//head")
            If Not objNodes Is Nothing Then
                For Each node As HtmlNode In objNodes
                    node.ParentNode.RemoveChild(node)
                Next
            End If

            objNodes = doc.DocumentNode.SelectNodes("//p|//div|//li|//tr")
            If Not objNodes Is Nothing Then
                '//Being that new lines in the body should intentionally be removed form email (not required even). The ultimate format
                '//For the caller is to render this without \r\n, the result being readable only be the win32 mail client.  So
                '//All new lines will be added with <br>. String.Replace is used once all newlines are removed.
                '//Each block element starts a line.
                For Each node As HtmlNode In objNodes
                    node.ParentNode.InsertBefore(doc.CreateTextNode(ControlChars.CrLf), node)
                Next
            End If

            objNodes = doc.DocumentNode.SelectNodes("//p")
            If Not objNodes Is Nothing Then
                For Each node As HtmlNode In objNodes
                    node.AppendChild(doc.CreateTextNode(ControlChars.CrLf))
                Next
            End If
            objNodes = doc.DocumentNode.SelectNodes("//br")
            If Not objNodes Is Nothing Then
                For Each node As HtmlNode In objNodes
                    node.ParentNode.ReplaceChild(doc.CreateTextNode(ControlChars.CrLf), node)
                Next
            End If
            If bNoHTML Then
                Return HtmlEntity.DeEntitize(doc.DocumentNode.InnerText).Trim()
            Else
                Return doc.DocumentNode.InnerText.Trim().Replace(ControlChars.CrLf, "<br>")
            End If
        Catch
            Return ""
        End Try
    End Function

    Public Shared Function GetBodyFromHTMLDocument(ByVal sHTMLDocument As String) As String
        Try
            '// For the moment, we are going to assume that this is a full apge
            '// Create an empty result string
            Dim sResult As String = Nothing

            '// An start of body element exists
            Dim idx_start_of_body As Integer = InStr(sHTMLDocument, "<body", CompareMethod.Text)

            '// Return if no body string is found
            If idx_start_of_body <= 0 Then Return sHTMLDocument

            '// Verify the start of body element contains > to identify the end of the
            '// body element start tag
            Dim idx_end_of_body As Integer = InStr(idx_start_of_body + 5, sHTMLDocument, ">", CompareMethod.Binary)

            '// Return if no end of start tag is found
            If idx_end_of_body <= 0 Then Return sHTMLDocument

            '// Search for a closing body html tag
            Dim idx_end_of_html_body As Integer = InStr(sHTMLDocument, "</body>", CompareMethod.Text)

            '// If no closing body tag is found, simply return the whole document
            If idx_end_of_html_body <= 0 Then Return sHTMLDocument
            Dim sub_string_length As Integer = idx_end_of_html_body - idx_end_of_body - 1

            sResult = sHTMLDocument.Substring(idx_end_of_body, sub_string_length)

            Return sResult

        Catch e As Exception
            Return sHTMLDocument
        End Try

    End Function

    Public Shared Function SetContentFileName(ByVal AttachmentFileName As String, ByRef oResponse As HttpResponse, ByRef oRequest As HttpRequest, ByRef oServer As HttpServerUtility, Optional ByVal sCharset As String = "") As Boolean
        AttachmentFileName = ConvertCharsetToUTF8(AttachmentFileName, sCharset)
        If InStr(oRequest.Browser.Browser, "IE", CompareMethod.Text) <> 0 Or InStr(oRequest.Browser.Browser, "InternetExplorer", CompareMethod.Text) <> 0 Then
            oResponse.AddHeader("Content-Disposition", "attachment; filename=""" & Replace(oServer.UrlEncode(AttachmentFileName), "+", "%20") & """")
        Else
            If InStr(oRequest.Browser.Browser, "FIREFOX", CompareMethod.Text) <> 0 Then
                oResponse.AddHeader("Content-Disposition", "attachment; filename=""" & AttachmentFileName & """")
            ElseIf InStr(oRequest.Browser.Browser, "OPERA", CompareMethod.Text) <> 0 Then
                oResponse.AddHeader("Content-Disposition", "attachment; filename=""" & AttachmentFileName & """")
            ElseIf InStr(oRequest.Browser.Browser, "SAFARI", CompareMethod.Text) <> 0 Then
                oResponse.AddHeader("Content-Disposition", "attachment; filename=""" & AttachmentFileName & """")
            Else
                oResponse.AddHeader("Content-Disposition", "attachment; filename=""" & AttachmentFileName & """")
            End If
        End If
        Return True
    End Function

    Public Shared Function ConvertEncodingToUTF8(ByVal Content As String, ByVal oEncoding As System.Text.Encoding) As String

        If Not String.IsNullOrEmpty(Content) Then
            Dim arrData As Byte() = oEncoding.GetBytes(Content)
            Return System.Text.Encoding.UTF8.GetString(arrData)
        End If
        Return ""
    End Function

    Public Shared Function ConvertCharsetToUTF8(ByVal sContent As String, ByVal sContentCharset As String) As String

        Try
            If Not String.IsNullOrEmpty(sContentCharset) AndAlso sContentCharset.ToLower = "utf-8" Then
                Return sContent
            End If

            Dim oEncoding As System.Text.Encoding = Nothing
            Try
                If Not String.IsNullOrEmpty(sContentCharset) Then
                    oEncoding = System.Text.Encoding.GetEncoding(sContentCharset)
                    If oEncoding Is Nothing Then
                        oEncoding = System.Text.Encoding.Default
                    End If
                Else
                    oEncoding = System.Text.Encoding.Default
                End If
            Catch ex As Exception
                oEncoding = System.Text.Encoding.Default
            End Try


            Dim arrData As Byte() = System.Text.Encoding.Default.GetBytes(sContent)
            Dim arrUTF8 As Byte() = System.Text.Encoding.Convert(oEncoding, System.Text.Encoding.UTF8, arrData)
            Return System.Text.Encoding.UTF8.GetString(arrUTF8)
        Catch e As Exception
            Return sContent
        End Try

    End Function

    Public Shared Function GetSubjectFromMessage(ByVal sRFC822 As String) As String
        Dim iEndOfHeader As Integer = 0
        Dim sHeaderBlock As String = ""
        Dim iStartOfSubject As Integer = 0
        Dim sSubject As String = ""
        '// Try and isolate the message header
        '// A line break is put before the header so that a Subject on its first line is found too
        iEndOfHeader = sRFC822.IndexOf(ControlChars.CrLf & ControlChars.CrLf)
        If iEndOfHeader > 0 Then
            sHeaderBlock = ControlChars.CrLf & sRFC822.Substring(0, iEndOfHeader) & ControlChars.CrLf
        Else
            ' can't isolate header so just take whole buffer (shouldn't happen anyway)
            sHeaderBlock = ControlChars.CrLf & sRFC822 & ControlChars.CrLf
        End If
        iStartOfSubject = sHeaderBlock.IndexOf(ControlChars.CrLf & "subject:", StringComparison.InvariantCultureIgnoreCase)
        If iStartOfSubject >= 0 Then
            iStartOfSubject += 10
            sSubject = sHeaderBlock.Substring(iStartOfSubject, sHeaderBlock.IndexOf(ControlChars.CrLf, iStartOfSubject) - iStartOfSubject).Trim()
        End If

        Return sSubject
    End Function

    Public Shared Function ValidateSubjectAsFilename(ByVal sFileName As String) As String
        If LCase(Left(sFileName, 4)) = "fwd:" Then sFileName = Trim(Right(sFileName, Len(sFileName) - 4))
        sFileName = Replace(sFileName, "/", "_")
        sFileName = Replace(sFileName, "\", "_")
        sFileName = Replace(sFileName, "*", "_")
        sFileName = Replace(sFileName, "?", "_")
        sFileName = Replace(sFileName, """", "_")
        sFileName = Replace(sFileName, "<", "_")
        sFileName = Replace(sFileName, ">", "_")
        sFileName = Replace(sFileName, ":", "_")
        Return sFileName
    End Function
End Class
