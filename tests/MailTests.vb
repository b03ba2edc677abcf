' Calls Mail as a spreadsheet's macro does, beside the stand-ins of stubs/run, and reads what the
' Graph replacement delivered under $MAILBOXES. Each test sends to addresses of its own.
Public Class MailTests
    ''' <summary>
    ''' Mailboxes is the root the Graph replacement writes into, as
    ''' Mailboxes/address/folder/id.json, and Account is the address it signs in, so the sender's
    ''' SentItems lies under Account.
    ''' </summary>
    Private ReadOnly Mailboxes As String = Environment.GetEnvironmentVariable("MAILBOXES")
    Private ReadOnly Account As String = Environment.GetEnvironmentVariable("SIGN_IN_AS")

    ''' <summary>
    ''' A fresh random address for each call keeps that recipient's Inbox free of other tests'
    ''' messages, so Assert.Single counts only this send.
    ''' </summary>
    Private Shared Function NewRecipient() As String
        Return Guid.NewGuid().ToString("N") & "@example.com"
    End Function

    ''' <summary>The messages in a mailbox's folder; with a sender's SentItems, those to one recipient.</summary>
    Private Function Delivered(mailbox As String, folder As String, Optional recipient As String = Nothing) As JsonNode()
        Dim dir = Path.Combine(Mailboxes, mailbox, folder)
        ' A folder that was never created means nothing was delivered there, so an empty array
        ' lets Assert.Empty pass instead of throwing.
        If Not Directory.Exists(dir) Then Return {}
        ' Each file is one stored message; the filter compares only the first toRecipients entry,
        ' which is enough because each send here names one recipient and SentItems is shared by
        ' all tests.
        Return Directory.GetFiles(dir).Select(Function(f) JsonNode.Parse(File.ReadAllText(f))) _
            .Where(Function(m) recipient Is Nothing OrElse CStr(m("toRecipients")(0)("emailAddress")("address")) = recipient).ToArray()
    End Function

    <Fact>
    Public Sub SendMailWithAttachmentDeliversItAndKeepsACopy()
        Dim mail As IMail = New Mail()
        Dim recipient = NewRecipient()
        ' Quotes, a backslash, a slash, CRLF, a tab and a non-ASCII letter check that subject and
        ' body come through JSON encoding unchanged.
        Dim text = "It's ""quoted"" \ / one" & vbCrLf & "two" & vbTab & "é"
        Dim attachment = Path.GetTempFileName()
        ' Bytes 0 and 255 and the quote characters check that the attachment round-trips through
        ' base64 byte for byte.
        Dim bytes As Byte() = {0, 39, 34, 255}
        File.WriteAllBytes(attachment, bytes)

        Assert.True(mail.SendMail(recipient, text, text, attachment, True))

        Dim message = Assert.Single(Delivered(recipient, "Inbox"))
        Assert.Equal(text, CStr(message("subject")))
        Assert.Equal(text, CStr(message("body")("content")))
        Assert.Equal("Text", CStr(message("body")("contentType")))
        Assert.Equal(Path.GetFileName(attachment), CStr(message("attachments")(0)("name")))
        Assert.Equal(bytes, Convert.FromBase64String(CStr(message("attachments")(0)("contentBytes"))))
        Assert.Single(Delivered(Account, "SentItems", recipient))
        Assert.Equal(Account, mail.LastUserEmail)
    End Sub

    <Fact>
    Public Sub SendMailWithoutAttachmentOrCopyAndWithAnEmptyFile()
        Dim mail As IMail = New Mail()
        Dim recipient = NewRecipient()
        Assert.True(mail.SendMail(recipient, "plain", "no attachment", "", False))
        Assert.Null(Assert.Single(Delivered(recipient, "Inbox"))("attachments"))
        Assert.Empty(Delivered(Account, "SentItems", recipient))

        recipient = NewRecipient()
        ' GetTempFileName creates an empty file, so the attachment is expected with empty
        ' contentBytes rather than left out.
        Assert.True(mail.SendMail(recipient, "empty", "empty file", Path.GetTempFileName(), False))
        Assert.Equal("", CStr(Assert.Single(Delivered(recipient, "Inbox"))("attachments")(0)("contentBytes")))
    End Sub

    <Fact>
    Public Sub SendMailFailuresEndInACOMExceptionAndDeliverNothing()
        Dim mail As IMail = New Mail()
        For Each failure In {(Recipient:="no address " & Guid.NewGuid().ToString("N"), Attachment:=""),
                             (Recipient:=NewRecipient(), Attachment:=Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()))}
            Dim thrown = Assert.Throws(Of COMException)(Function() mail.SendMail(failure.Recipient, "s", "b", failure.Attachment, True))
            Assert.Equal(-2147220991, thrown.HResult)
            Assert.StartsWith("SendMail Error: ", thrown.Message)
            Assert.Contains("[SENDMAIL ERROR]", mail.LastLog)
            ' The log holds only the latest send.
            Assert.Single(mail.LastLog.Split("--- SendMail gestart").Skip(1))
            Assert.Empty(Delivered(failure.Recipient, "Inbox"))
            Assert.Empty(Delivered(Account, "SentItems", failure.Recipient))
        Next
    End Sub

    <Fact>
    Public Sub LogoutForcesTheAccountPickerOnceOnly()
        Dim mail As IMail = New Mail()
        Assert.True(mail.SendMail(NewRecipient(), "before", "b", "", False))
        mail.Logout()
        Assert.Equal("", mail.LastUserEmail)
        Assert.DoesNotContain("SendMail gestart", mail.LastLog)

        ' The first send after Logout must take the prompting path, and the send after it returns
        ' to the operating-system account, as the log markers show.
        Assert.True(mail.SendMail(NewRecipient(), "picker", "b", "", False))
        Assert.Contains("GetAccessTokenAsync:WithPrompt", mail.LastLog)
        Assert.DoesNotContain("GetAccessTokenAsync:OperatingSystemAccount", mail.LastLog)
        Assert.Equal(Account, mail.LastUserEmail)

        Assert.True(mail.SendMail(NewRecipient(), "after", "b", "", False))
        Assert.Contains("GetAccessTokenAsync:OperatingSystemAccount", mail.LastLog)
        Assert.DoesNotContain("GetAccessTokenAsync:WithPrompt", mail.LastLog)
    End Sub

    <Fact>
    Public Sub AvailableAccountsSaysNoAccountIsCached()
        ' A new Mail on this machine is expected to find no cached account.
        Dim accounts = New Mail().AvailableAccounts
        Assert.StartsWith("--- Beschikbare Accounts in Windows/App Cache ---", accounts)
        Assert.Contains("Geen accounts gevonden in de lokale cache.", accounts)
    End Sub
End Class
