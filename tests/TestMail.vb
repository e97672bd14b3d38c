''' <summary>
''' Builds test messages from their lines.
''' </summary>
Friend Module TestMail
    ''' <summary>
    ''' Lines are joined with CRLF and nothing is added at the end, so a final empty element
    ''' supplies a closing line break.
    ''' </summary>
    Friend Function Eml(ParamArray arrLines As String()) As String
        Return String.Join(vbCrLf, arrLines)
    End Function

    Friend Function Loaded(ParamArray arrLines As String()) As MIMEMessage
        Dim oMessage As New MIMEMessage()
        oMessage.Load(Eml(arrLines))
        Return oMessage
    End Function

    ''' <summary>A plain single-part message from Alice to Bob, with no Cc or Bcc.</summary>
    Friend Function PlainMessage() As MIMEMessage
        ' The body is quoted-printable UTF-8, so it decodes to a string with a non-ASCII
        ' character.
        Return Loaded("From: ""Alice A"" <alice@x.com>", "To: bob@y.com", "Subject: Lunch", "Date: Mon, 1 Jun 2026 10:00:00 +0200",
                      "Content-Type: text/plain; charset=utf-8", "Content-Transfer-Encoding: quoted-printable", "", "Caf=C3=A9 at noon?")
    End Function

    ''' <summary>
    ''' Loads SerialiseMessage output into a new instance, so tests can check what survives a round
    ''' trip.
    ''' </summary>
    Friend Function Reloaded(oMessage As MIMEMessage) As MIMEMessage
        Dim oCopy As New MIMEMessage()
        oCopy.Load(oMessage.SerialiseMessage())
        Return oCopy
    End Function

    ''' <summary>
    ''' Reads the disposition-name column of ListAttachments in row order.
    ''' </summary>
    Friend Function AttachmentNames(oMessage As MIMEMessage) As String()
        Return oMessage.ListAttachments().Rows.Cast(Of System.Data.DataRow)().Select(Function(oRow) CStr(oRow("ContentDepositionFileName"))).ToArray()
    End Function
End Module
