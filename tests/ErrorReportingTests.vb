Imports Microsoft.Win32

Public Class ErrorHandlerTests

    ''' <summary>
    ''' Throwing and catching gives the exception a stack trace and a Source, as a real failure
    ''' would have.
    ''' </summary>
    Private Shared Function Raised(message As String) As Exception
        Try
            Throw New ApplicationException(message)
        Catch ex As Exception
            Return ex
        End Try
    End Function

    <Fact>
    Public Sub EventLogFileWritesTheErrorFileAndTheNamedLog()
        Dim app As String = Unique("EhFile")
        ' EventLog_File appends the error and the custom text to the error file in the working
        ' directory. It also writes one Error entry to the OBRANEX log with the app name as
        ' source, and sends no mail.
        Call New clsErrorHandler(app).ProcessError(clsErrorHandler.Action.EventLog_File, Raised("disk full"), "custom " & app)
        Assert.Contains("Custom Message: custom " & app, File.ReadAllText("./OBRANEX_Errors.log"))
        Dim entry As EventLogEntry = LogEntries("OBRANEX", app).Single()
        Assert.Equal(EventLogEntryType.Error, entry.EntryType)
        Assert.Contains("disk full", entry.Message)
        Assert.Empty(Mails("Subject: Error - " & app))
    End Sub

    <Fact>
    Public Sub FileSendEmailMailsTheExceptionAndItsData()
        Dim app As String = Unique("EhMail")
        Dim ex As Exception = Raised("mail me")
        ' Data entries are listed in the mail as "key : value", and a Nothing value prints as
        ' empty.
        ex.Data.Add("OrderId", "42")
        ex.Data.Add("Empty", Nothing)
        ' File_SendEmail mails from obranex@localhost to support@localhost, neither of which is
        ' passed in here. It writes no event log entry.
        Call New clsErrorHandler(app).ProcessError(clsErrorHandler.Action.File_SendEmail, ex)
        Dim mail As String = Mails("Subject: Error - " & app).Single()
        Assert.Contains("X-MailFrom: obranex@localhost", mail)
        Assert.Contains("X-RcptTo: support@localhost", mail)
        Assert.Contains("OrderId : 42", mail)
        Assert.Contains("Empty : ", mail)
        Assert.Empty(LogEntries("OBRANEX", app))
    End Sub

    <Fact>
    Public Sub HelperMailsAnExceptionOnceAndThenOnlyLogs()
        Dim app As String = Unique("EhHelper")
        ' The helper mails an exception only the first time it sees it and marks it with
        ' HAS_PROCESSED. The repeat call and a Database_Exception built with True only log, giving
        ' one mail and three entries.
        Dim helper As New ErrorHandler_Helper(New clsErrorHandler(app), app)
        Dim ex As Exception = Raised("twice")
        helper.ProcessError(ex)
        helper.ProcessError(ex, "asm", "cls")
        helper.ProcessError(New Database_Exception(True))
        Assert.Single(Mails("Subject: Error - " & app))
        Assert.Equal(3, LogEntries("OBRANEX", app).Count)
        Assert.Equal("True", ex.Data(ErrorHandler_Helper.HAS_PROCESSED).ToString())
    End Sub

End Class

Public Class EventLogAndFileTests

    <Fact>
    Public Sub EventLogEntryIsReadBackFromItsLog()
        Dim app As String = Unique("EvLog")
        ' The last argument names the log and the second names the source under which LogEntries
        ' finds the entry. True means the write succeeded.
        Assert.True(New clsEventLog().WriteToEventLog("hello " & app, app, EventLogEntryType.Warning, "OBRANEXTest"))
        Dim entry As EventLogEntry = LogEntries("OBRANEXTest", app).Single()
        Assert.Equal(EventLogEntryType.Warning, entry.EntryType)
        Assert.Equal("hello " & app, entry.Message)
    End Sub

    <Fact>
    Public Sub WritesAppendsAndReplacesFiles()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Unique("fa")) & "/"
        Directory.CreateDirectory(dir)
        Dim fa As New clsFileAccess
        ' Each call appends a block to err.log, and the Custom Message line appears only for a
        ' non-empty note. Two calls therefore leave exactly one such line, followed by Source and
        ' Message. A directory that does not exist makes the call return False instead of
        ' throwing.
        Assert.True(fa.WriteToErrorFile(New Exception("first"), "", dir, "err.log"))
        Assert.True(fa.WriteToErrorFile(New Exception("second"), "note", dir, "err.log"))
        Dim text As String = File.ReadAllText(dir & "err.log")
        Assert.Contains("Message: first", text)
        Assert.Contains("Custom Message: note" & vbCrLf & "Source: " & vbCrLf & "Message: second", text)
        Assert.Equal(1, text.Split({"Custom Message"}, StringSplitOptions.None).Length - 1)
        Assert.False(fa.WriteToErrorFile(New Exception("x"), "", dir & "missing/", "err.log"))

        ' CreateFile replaces any existing content and AppendFile adds to it. Both end the written
        ' text with a newline.
        fa.CreateFile(dir & "f.txt", "one")
        fa.AppendFile(dir & "f.txt", "two")
        Assert.Equal("one" & Environment.NewLine & "two" & Environment.NewLine, File.ReadAllText(dir & "f.txt"))
        fa.CreateFile(dir & "f.txt", "three")
        Assert.Equal("three" & Environment.NewLine, File.ReadAllText(dir & "f.txt"))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub RegistryValuesReadBack()
        Dim key As String = "Software\" & Unique("OBRANEX")
        ' The first argument fixes whether the instance may write. The read instance below throws
        ' on WriteRegkey.
        Dim writer As New clsRegReadWrite(clsRegReadWrite.regReadWrite.Write, clsRegReadWrite.RegistryRoot.CurrentUser, key)
        writer.WriteRegkey("Name", "value")
        writer.WriteRegkeyBinary("Bytes", New Byte() {1, 2, 3})

        Dim reader As New clsRegReadWrite(clsRegReadWrite.regReadWrite.Read, clsRegReadWrite.RegistryRoot.CurrentUser, key)
        Assert.Equal("value", reader.GetValue("Name"))
        ' Read through the registry API directly to confirm the bytes were stored with the Binary
        ' kind.
        Assert.Equal(New Byte() {1, 2, 3}, CType(Registry.CurrentUser.OpenSubKey(key).GetValue("Bytes"), Byte()))
        Assert.Equal(RegistryValueKind.Binary, Registry.CurrentUser.OpenSubKey(key).GetValueKind("Bytes"))
        ' GetValue answers the string "false" both for a missing value and for a missing key.
        Assert.Equal("false", reader.GetValue("Missing"))
        Assert.Equal("false", New clsRegReadWrite(clsRegReadWrite.regReadWrite.Read, clsRegReadWrite.RegistryRoot.CurrentUser, key & "\none").GetValue("Name"))
        Assert.ThrowsAny(Of Exception)(Sub() reader.WriteRegkey("Name", "other"))
        Registry.CurrentUser.DeleteSubKeyTree(key)
    End Sub

End Class

Public Class SMTPEmailTests

    <Fact>
    Public Sub SendsToCcBccWithAttachmentHtmlAndPriority()
        Dim subject As String = Unique("Mail")
        Dim attachment As String = Path.Combine(Path.GetTempPath(), subject & ".txt")
        File.WriteAllText(attachment, "attached text")
        ' The priority given to the constructor is exposed as EMail_Priority and sent as
        ' X-Priority 5 for Low.
        Dim mailer As New clsSMTPEmail(MailPriority.Low)
        Assert.Equal(MailPriority.Low, mailer.EMail_Priority)
        ' Recipients in one string are separated by semicolons. The CC and BCC overloads are
        ' reached through their interfaces, and the True on the CC call sends the body as HTML.
        Assert.True(mailer.SendSMTPMail("from@localhost", "a@localhost;b@localhost", subject & " plain", "body", attachment))
        Assert.True(CType(mailer, ISMTPEmailCC).SendSMTPMail("from@localhost", "a@localhost", "c@localhost", subject & " cc", "<b>bold</b>", True))
        Assert.True(CType(mailer, ISMTPEmailBCC).SendSMTPMail("from@localhost", "a@localhost", "hidden@localhost", subject & " bcc", "body"))

        Dim plain As String = Mails("Subject: " & subject & " plain").Single()
        Assert.Contains("X-RcptTo: a@localhost, b@localhost", plain)
        Assert.Contains("X-Priority: 5", plain)
        Assert.Contains(subject & ".txt", plain)
        Dim cc As String = Mails("Subject: " & subject & " cc").Single()
        Assert.Contains("X-RcptTo: a@localhost, c@localhost", cc)
        Assert.Contains("text/html", cc)
        Dim bcc As String = Mails("Subject: " & subject & " bcc").Single()
        Assert.Contains("X-RcptTo: a@localhost, hidden@localhost", bcc)
        ' The hidden address is among the delivery recipients, but no Bcc header is written into
        ' the message.
        Assert.DoesNotContain("Bcc:", bcc)
        File.Delete(attachment)
    End Sub

    <Fact>
    Public Sub FallsThroughToTheNextServer()
        Dim subject As String = Unique("Fallback")
        ' Servers are tried in list order. The failure on the first is logged under
        ' ErrorHandlerGeneric with the attempt number, the server and the subject before the
        ' second server delivers.
        Dim mailer As New clsSMTPEmail("127.0.0.2,127.0.0.1", 5000, 5000, 1, True)
        Assert.True(mailer.SendSMTPMail("from@localhost", "a@localhost", subject, "body"))
        Assert.Single(Mails("Subject: " & subject))
        Assert.Contains(LogEntries("OBRANEX", "ErrorHandlerGeneric"), Function(e) e.Message.Contains("Email attempt 1 on 127.0.0.2 failed") AndAlso e.Message.Contains(subject))
    End Sub

    <Fact>
    Public Sub MinimumWaitAboveMaximumIsWaitedAndFailureReturned()
        ' A minimum wait above the maximum is still waited out. With its only server failing, the
        ' call returns False rather than throwing.
        Dim mailer As New clsSMTPEmail("127.0.0.2", 5001, 5000, 1, True)
        Assert.False(mailer.SendSMTPMail("from@localhost", "a@localhost", Unique("Wait"), "body"))
    End Sub

    <Fact>
    Public Sub SendingSwitchedOffOnlyLogs()
        Dim subject As String = Unique("Off")
        ' Built with False, sending is off: the call returns True and delivers nothing. It records
        ' the subject in an Information entry from SMTPMail in the Application log.
        Assert.True(New clsSMTPEmail(False).SendSMTPMail("from@localhost", "a@localhost", subject, "body"))
        Assert.Empty(Mails(subject))
        Assert.Contains(New clsEventLog().QueryEventLog("Application").Cast(Of EventLogEntry)(),
                        Function(e) e.Source = "SMTPMail" AndAlso e.EntryType = EventLogEntryType.Information AndAlso e.Message.Contains(subject))
    End Sub

    <Fact>
    Public Sub MalformedAddressThrows()
        ' An unparseable recipient throws FormatException out of the call rather than returning
        ' False.
        Assert.ThrowsAny(Of FormatException)(Function() New clsSMTPEmail().SendSMTPMail("from@localhost", "not an address", "s", "b"))
    End Sub

End Class
