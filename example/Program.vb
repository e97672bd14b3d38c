''' <summary>
''' Loads a message, prints what it holds, then builds a reply to it and prints the reply.
''' Usage: Example.exe [path of an .eml file]; the sample.eml beside it by default.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim sPath As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.eml"))
        Dim oMessage As New MIMEMessage()
        If Not oMessage.Load(New DirectoryInfo(sPath), False, False) Then
            Console.Error.WriteLine("Could not load " & sPath & ": " & oMessage.LastError.Message)
            Environment.Exit(1)
        End If

        Console.WriteLine("Subject: " & oMessage.Subject)
        Console.WriteLine("From:    " & oMessage.FromRecipient.Serialise())
        Console.WriteLine("To:      " & oMessage.ToRecipients.Render(Recipient.RecipientAddressFormat.EmailAddressOnly))
        If oMessage.CCRecipients IsNot Nothing Then Console.WriteLine("Cc:      " & oMessage.CCRecipients.Render(Recipient.RecipientAddressFormat.EmailAddressOnly))
        Console.WriteLine("Date:    " & oMessage.GetDateSent())
        Console.WriteLine()
        Console.WriteLine(oMessage.GetTextBody())
        Console.WriteLine()
        For Each oRow As DataRow In oMessage.ListAttachments().Rows
            Console.WriteLine("Attachment: " & CStr(oRow("ContentDepositionFileName")) & " (" & CStr(oRow("ContentType")) & ", about " & CStr(oRow("ContentSize")) & " bytes)")
        Next

        Dim sSender As String = oMessage.FromRecipient.Serialise(True)
        oMessage.SmartReply(sSender, "", "RE: " & oMessage.Subject, "Friday works for me." & vbCrLf & "Bob", "<p>Friday works for me.<br>Bob</p>")
        oMessage.FromRecipient = New Recipient("Bob <bob@example.org>")
        ' The reply is a new message: it gets its own date and id when it is serialised.
        oMessage.DeleteHeader("Date")
        oMessage.DeleteHeader("Message-ID")
        Console.WriteLine()
        Console.WriteLine("===== Reply =====")
        Console.WriteLine(oMessage.SerialiseMessage())
    End Sub
End Module
