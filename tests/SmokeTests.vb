Public Class SmokeTests
    <Fact>
    Public Sub Loads()
        Dim oMessage As New MIMEMessage()
        oMessage.Load("Subject: =?utf-8?Q?Caf=C3=A9?=" & vbCrLf & "From: Bob <bob@x.com>" & vbCrLf & vbCrLf & "Hello")
        Assert.Equal("Café", oMessage.Subject)
        Assert.Equal("Hello", oMessage.GetTextBody())
    End Sub
End Class
