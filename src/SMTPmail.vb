' Sends email through one or more SMTP servers with retries on each server and random waits
' between failures. Settings come either from the "SMTPMail" configuration section or from
' explicit constructor arguments. Every public and interface overload calls _SendSMTPMail, passing
' empty strings for absent CC, BCC and attachment arguments and False for an absent HTML flag.
' Servers are tried in listed order, each up to the attempt count, and the first success stops
' both loops. With sending switched off, an information event is written and counted as sent. Send
' failures are logged and the caller sees only False; errors before the loop, such as a bad
' address or a missing attachment, propagate.
Imports System.Net.Mail

Public Interface ISMTPEmail
    ''' <summary>
    ''' Basic overloads: recipients, subject and body, optionally with a ';'-separated attachment
    ''' list and an HTML flag.
    ''' </summary>
    Function SendSMTPMail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal Subject As String, ByVal Message As String) As Boolean
    Function SendSMTPMail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal Subject As String, ByVal Message As String, ByVal Filename As String) As Boolean
    Function SendSMTPMail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal Subject As String, ByVal Message As String, ByVal HTMLFormat As Boolean) As Boolean
    Function SendSMTPMail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal Subject As String, ByVal Message As String, ByVal HTMLFormat As Boolean, ByVal Filename As String) As Boolean
End Interface

''' <summary>
''' CC forms always take the HTML flag, and the class implements them privately, so callers reach
''' them only through an ISMTPEmailCC reference.
''' </summary>
Public Interface ISMTPEmailCC
    Function SendSMTPMail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal CCAddress As String, ByVal Subject As String, ByVal Message As String, ByVal HTMLFormat As Boolean) As Boolean
    Function SendSMTPMail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal CCAddress As String, ByVal Subject As String, ByVal Message As String, ByVal HTMLFormat As Boolean, ByVal Filename As String) As Boolean
End Interface

''' <summary>
''' BCC forms are also implemented privately and can be called only through an ISMTPEmailBCC
''' reference.
''' </summary>
Public Interface ISMTPEmailBCC
    Function SendSMTPMail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal BCCAddress As String, ByVal Subject As String, ByVal Message As String) As Boolean
    Function SendSMTPMail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal BCCAddress As String, ByVal Subject As String, ByVal Message As String, ByVal Filename As String) As Boolean
    Function SendSMTPMail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal BCCAddress As String, ByVal Subject As String, ByVal Message As String, ByVal HTMLFormat As Boolean) As Boolean
    Function SendSMTPMail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal BCCAddress As String, ByVal Subject As String, ByVal Message As String, ByVal HTMLFormat As Boolean, ByVal Filename As String) As Boolean
End Interface

''' <summary>
''' Each member takes its value from System.Net.Mail.MailPriority, so the stored value can be
''' assigned directly to MailMessage.Priority.
''' </summary>
Public Enum MailPriority
    Normal = Net.Mail.MailPriority.Normal
    Low = Net.Mail.MailPriority.Low
    High = Net.Mail.MailPriority.High
End Enum
Public Class clsSMTPEmail
    Implements ISMTPEmailBCC, ISMTPEmailCC, ISMTPEmail

    Private cintTimeout As Integer
    ''' <summary>
    ''' Server host names in try order, split from a comma-separated list.
    ''' </summary>
    Private cstrSMTPServer() As String
    Private cintSendMailAttempts As Integer
    ''' <summary>
    ''' Lower and upper bounds in milliseconds for the random wait after a failed attempt; both are
    ''' at least 5000.
    ''' </summary>
    Private cintMinWaitAttempt As Integer
    Private cintMaxWaitAttempt As Integer
    Private cblnSendEmails As Boolean ' set to false for debug and test runs
    ''' <summary>
    ''' Defaults to High; the MailPriority constructor or the EMail_Priority property can change it.
    ''' </summary>
    Private emailPriority As Integer = MailPriority.High
    '
    Public Sub New()
        Dim objConfig As New clsConfigMgr("SMTPMail")

        '1. database config key
        cstrSMTPServer = Split(objConfig.GetProperty("Server"), ",")

        '2. wait time in ms between attempts when sending email
        If Char.IsNumber(CChar(objConfig.GetProperty("MinWaitAttempt"))) AndAlso (CInt(objConfig.GetProperty("MinWaitAttempt")) >= 5000) Then
            cintMinWaitAttempt = CInt(objConfig.GetProperty("MinWaitAttempt"))
        Else
            cintMinWaitAttempt = 5000
        End If

        ' The maximum falls back to 10000 when it is not numeric or is below 5000; it is not
        ' checked against the minimum here, because the wait step handles that case.
        If Char.IsNumber(CChar(objConfig.GetProperty("MaxWaitAttempt"))) AndAlso (CInt(objConfig.GetProperty("MaxWaitAttempt")) >= 5000) Then
            cintMaxWaitAttempt = CInt(objConfig.GetProperty("MaxWaitAttempt"))
        Else
            cintMaxWaitAttempt = 10000
        End If

        '3. # of retry attempts
        If Char.IsNumber(CChar(objConfig.GetProperty("SendMailAttempts"))) AndAlso ((CInt(objConfig.GetProperty("SendMailAttempts")) > 0)) Then
            cintSendMailAttempts = CInt(objConfig.GetProperty("SendMailAttempts"))
        Else
            cintSendMailAttempts = 10
        End If

        '4. for testing purposes
        cblnSendEmails = True
        ' Any text CBool reads as False, such as "False" or "0", turns sending off; empty or
        ' unparsable text leaves sending on.
        Dim s As String = objConfig.GetProperty("SendEmails")
        If s.Length > 0 Then
            Try
                If CBool(s) = False Then
                    cblnSendEmails = False
                End If
            Catch ex As Exception
            End Try
        End If

        objConfig = Nothing
     End Sub

    ''' <summary>
    ''' Configuration is loaded first, so this argument overrides the "SendEmails" setting.
    ''' </summary>
    Public Sub New(ByVal SendEmails As Boolean)
        MyClass.New()
        cblnSendEmails = SendEmails
    End Sub

    ''' <summary>
    ''' Configuration is loaded first; only the priority differs from the default constructor.
    ''' </summary>
    Public Sub New(ByVal email_Priority As MailPriority)
        MyClass.New()
        Me.emailPriority = email_Priority
    End Sub

    ''' <summary>
    ''' No configuration is read; the bounds and defaults match the configuration path, and a wait
    ''' value above Integer.MaxValue makes CInt throw an OverflowException.
    ''' </summary>
    Public Sub New(ByVal SMTPServer As String, _
                    ByVal MinWaitTimeBetweenRetries As Long, _
                    ByVal MaxWaitTimeBetweenRetries As Long, _
                    ByVal NumberOfSendRetryAttempts As Integer, _
                    ByVal SendEmails As Boolean)
        cstrSMTPServer = Split(SMTPServer, ",")

        If MinWaitTimeBetweenRetries >= 5000 Then
            cintMinWaitAttempt = CInt(MinWaitTimeBetweenRetries)
        Else
            cintMinWaitAttempt = 5000
        End If
        If MaxWaitTimeBetweenRetries >= 5000 Then
            cintMaxWaitAttempt = CInt(MaxWaitTimeBetweenRetries)
        Else
            cintMaxWaitAttempt = 10000
        End If
        If NumberOfSendRetryAttempts > 0 Then
            cintSendMailAttempts = NumberOfSendRetryAttempts
        Else
            cintSendMailAttempts = 10
        End If
        cblnSendEmails = SendEmails
    End Sub

    ''' <summary>
    ''' Builds the message once, then runs the server and attempt loops; blank CC, BCC and Filename
    ''' arguments add nothing.
    ''' </summary>
    Private Function _SendSMTPMail(ByVal FromAddress As String, _
                     ByVal ToAddress As String, _
                     ByVal CCAddress As String, _
                     ByVal BCCAddress As String, _
                     ByVal Subject As String, _
                     ByVal Message As String, _
                     ByVal blnHTMLFormat As Boolean, _
                     ByVal Filename As String) As Boolean


        Dim objMailMessage As MailMessage = Nothing
        Dim objFrom As MailAddress
        Dim objSmtpClient As SmtpClient = Nothing
        'ToAddress may contain one or more email addresses separated by ";"

        Try
            'populate the from field of the message object.
            objFrom = New MailAddress(FromAddress)

            objMailMessage = New MailMessage
            objMailMessage.From = objFrom

            ' Each ';'-separated entry is parsed by MailAddress, so an empty entry, such as one
            ' left by a trailing ';', throws before any send is tried.
            If ToAddress.Length > 0 Then
                Dim strAddresses As String() = Split(ToAddress, ";")
                For intIndex As Integer = 0 To strAddresses.Length - 1
                    objMailMessage.To.Add(New MailAddress(strAddresses(intIndex)))
                Next
            End If

            ' CC entries follow the same rule as the To list.
            If CCAddress.Length > 0 Then
                Dim strAddresses As String() = Split(CCAddress, ";")
                For intIndex As Integer = 0 To strAddresses.Length - 1
                    objMailMessage.CC.Add(New MailAddress(strAddresses(intIndex)))
                Next
            End If

            ' BCC entries follow the same rule as the To list.
            If BCCAddress.Length > 0 Then
                Dim strAddresses As String() = Split(BCCAddress, ";")
                For intIndex As Integer = 0 To strAddresses.Length - 1
                    objMailMessage.Bcc.Add(New MailAddress(strAddresses(intIndex)))
                Next
            End If
            '***file attachments - can pass multiple files
            Dim blnEmailSent As Boolean = False
            ' one or more files may be attached to the email
            If Filename.Trim.Length > 0 Then
                ' Unlike addresses, blank attachment entries are skipped, so "a.txt;;b.txt"
                ' attaches two files; a file that cannot be read throws here.
                Dim strFilenames() As String = Split(Filename, ";")
                For intIndex As Integer = 0 To strFilenames.Length - 1
                    If strFilenames(intIndex).Trim.Length > 0 Then
                        objMailMessage.Attachments.Add(New Attachment(strFilenames(intIndex)))
                    End If
                Next
            End If

            With objMailMessage
                .Subject = Subject
                .Body = Message
                ' The integer field is assigned straight to the library priority, which its enum
                ' values allow.
                .Priority = emailPriority
                If blnHTMLFormat = True Then
                    .IsBodyHtml = True
                Else
                    .IsBodyHtml = False
                End If
            End With

            ' One client is reused for every server; only Host changes between servers.
            objSmtpClient = New SmtpClient

            'loop thru smtp servers if there are multiple servers listed
            'Try to send the email using the first server.
            'If the email still did not send, Try the next server.
            For intIndex As Integer = cstrSMTPServer.GetLowerBound(0) To cstrSMTPServer.GetUpperBound(0)
                objSmtpClient.Host = cstrSMTPServer(intIndex)
                For intAttemptIndex As Integer = 1 To cintSendMailAttempts ' Try sending  per smtp server until successfully sent              
                    Try
                        ' When sending is off, nothing goes to the server; a failure to write the
                        ' event is ignored, and the attempt still counts as sent.
                        If cblnSendEmails Then
                            objSmtpClient.Send(objMailMessage)
                        Else
                            Try
                                Dim strMessage As String = "clsSMTPEMail : property SendEmail = False." & vbCrLf & _
                                                            "Email From    : " & objFrom.Address & vbCrLf & _
                                                            "Email To      : " & ToAddress & vbCrLf & _
                                                            "Email Subject : " & objMailMessage.Subject
                                Dim objEmailEvent As New clsEventLog
                                objEmailEvent.WriteToEventLog(strMessage, "SMTPMail", EventLogEntryType.Information)
                                objEmailEvent = Nothing
                            Catch ex As Exception
                            End Try
                        End If

                        ' Reached only when Send returned without throwing, or when sending is
                        ' switched off.
                        blnEmailSent = True

                    Catch ex As Exception
                        ' wait a random time, log the error and retry
                        Dim ra As System.Random = New System.Random
                        ' The wait comes before logging, and it also runs after the final failed
                        ' attempt. The wait is at least min but below max; a max below min waits
                        ' exactly min. With 2 servers and 10 attempts, a total failure takes 20
                        ' waits of 5 to 10 seconds each.
                        System.Threading.Thread.Sleep(ra.Next(cintMinWaitAttempt, Math.Max(cintMinWaitAttempt, cintMaxWaitAttempt)))
                        Dim objErrorHandler As New clsErrorHandler
                        Dim strMessage As String
                        ' Each failure is logged with its attempt number and server name so that
                        ' retries can be traced in the event log.
                        strMessage = "clsSMTPEmail:  Email attempt " & intAttemptIndex & " on " & cstrSMTPServer(intIndex) & " failed." & vbCrLf & vbCrLf & _
                                "Email Subject = " & Subject
                        objErrorHandler.ProcessError(clsErrorHandler.Action.EventLog, ex, strMessage)
                        objErrorHandler = Nothing
                    End Try

                    ' Exits the attempt loop on success; otherwise the next attempt goes to the
                    ' same server.
                    If blnEmailSent Then Exit For 'Exit the attempt loop.
                Next
                If blnEmailSent Then Exit For 'Exit the SMTPserver loop.

            Next 'Loop to next server

            ' release server resources
            objMailMessage.Attachments.Dispose()

            ' False means every attempt on every server failed.
            Return blnEmailSent

        Catch ex As Exception
            ' Rethrows with the original stack, and the Finally block still runs.
            Throw
        Finally
            ' Releases the attachment files and the server connections on every path.
            If objMailMessage IsNot Nothing Then objMailMessage.Dispose()
            If objSmtpClient IsNot Nothing Then objSmtpClient.Dispose()
        End Try
    End Function

    Public Function SendSMTPMail(ByVal FromAddress As String, _
                                  ByVal ToAddress As String, _
                                  ByVal Subject As String, _
                                  ByVal Message As String) As Boolean Implements ISMTPEmail.SendSMTPMail
        ' Plain-text message without attachments.
        Return _SendSMTPMail(FromAddress, ToAddress, "", "", Subject, Message, False, "")

    End Function
    Public Function SendSMTPMail(ByVal FromAddress As String, _
                                   ByVal ToAddress As String, _
                                   ByVal Subject As String, _
                                   ByVal Message As String, _
                                   ByVal Filename As String) As Boolean Implements ISMTPEmail.SendSMTPMail
        ' Plain-text message with attachments.
        Return _SendSMTPMail(FromAddress, ToAddress, "", "", Subject, Message, False, Filename)
    End Function
    Public Function SendSMTPMail(ByVal FromAddress As String, _
                                  ByVal ToAddress As String, _
                                  ByVal Subject As String, _
                                  ByVal Message As String, _
                                  ByVal HTMLFormat As Boolean) As Boolean Implements ISMTPEmail.SendSMTPMail
        ' No attachments; the caller chooses HTML or plain text.
        Return _SendSMTPMail(FromAddress, ToAddress, "", "", Subject, Message, HTMLFormat, "")
    End Function
    Public Function SendSMTPMail(ByVal FromAddress As String, _
                                 ByVal ToAddress As String, _
                                 ByVal Subject As String, _
                                 ByVal Message As String, _
                                 ByVal HTMLFormat As Boolean, _
                                 ByVal Filename As String) As Boolean Implements ISMTPEmail.SendSMTPMail
        ' The caller chooses the format and passes a ';'-separated attachment list.
        Return _SendSMTPMail(FromAddress, ToAddress, "", "", Subject, Message, HTMLFormat, Filename)
    End Function
    'Array of functions.
    'All of these functions do the same thing but accept different parameters.

    Private Function SendSMTPMailBCC(ByVal FromAddress As String, _
                                 ByVal ToAddress As String, _
                                 ByVal BCCAddress As String, _
                                 ByVal Subject As String, _
                                 ByVal Message As String) As Boolean Implements ISMTPEmailBCC.SendSMTPMail
        ' Plain-text BCC form without attachments.
        Return _SendSMTPMail(FromAddress, ToAddress, "", BCCAddress, Subject, Message, False, "")
    End Function
    Private Function SendSMTPMailBCC(ByVal FromAddress As String, _
                                  ByVal ToAddress As String, _
                                  ByVal BCCAddress As String, _
                                  ByVal Subject As String, _
                                  ByVal Message As String, _
                                  ByVal HTMLFormat As Boolean) As Boolean Implements ISMTPEmailBCC.SendSMTPMail
        ' BCC form without attachments; the caller chooses the format.
        Return _SendSMTPMail(FromAddress, ToAddress, "", BCCAddress, Subject, Message, HTMLFormat, "")
    End Function
    Private Function SendSMTPMailBCC(ByVal FromAddress As String, _
                                 ByVal ToAddress As String, _
                                 ByVal BCCAddress As String, _
                                 ByVal Subject As String, _
                                 ByVal Message As String, _
                                 ByVal HTMLFormat As Boolean, _
                                 ByVal Filename As String) As Boolean Implements ISMTPEmailBCC.SendSMTPMail

        ' BCC form with attachments; the caller chooses the format.
        Return _SendSMTPMail(FromAddress, ToAddress, "", BCCAddress, Subject, Message, HTMLFormat, Filename)
    End Function
    Private Function SendSMTPMailBCC(ByVal FromAddress As String, _
                                 ByVal ToAddress As String, _
                                 ByVal BCCAddress As String, _
                                 ByVal Subject As String, _
                              ByVal Message As String, _
                              ByVal Filename As String) As Boolean Implements ISMTPEmailBCC.SendSMTPMail

        ' Plain-text BCC form with attachments.
        Return _SendSMTPMail(FromAddress, ToAddress, "", BCCAddress, Subject, Message, False, Filename)
    End Function

    'Array of functions.
    'All of these functions do the same thing but accept different parameters.
    Private Function SendSMTPMailCC(ByVal FromAddress As String, _
                                   ByVal ToAddress As String, _
                                   ByVal CCAddress As String, _
                                   ByVal Subject As String, _
                                   ByVal Message As String, _
                                   ByVal HTMLFormat As Boolean) As Boolean Implements ISMTPEmailCC.SendSMTPMail
        ' CC form without attachments.
        Return _SendSMTPMail(FromAddress, ToAddress, CCAddress, "", Subject, Message, HTMLFormat, "")
    End Function
    Private Function SendSMTPMailCC(ByVal FromAddress As String, _
                               ByVal ToAddress As String, _
                               ByVal CCAddress As String, _
                               ByVal Subject As String, _
                               ByVal Message As String, _
                               ByVal HTMLFormat As Boolean, _
                               ByVal Filename As String) As Boolean Implements ISMTPEmailCC.SendSMTPMail
        ' CC form with attachments.
        Return _SendSMTPMail(FromAddress, ToAddress, CCAddress, "", Subject, Message, HTMLFormat, Filename)
    End Function


#Region "Properties"
    Public Property EMail_Priority() As MailPriority
        Get
            ' The field is an Integer, so it is converted back to the local enum for callers.
            Return CType(emailPriority, MailPriority)
        End Get
        Set(ByVal value As MailPriority)
            emailPriority = value
        End Set
    End Property

#End Region


End Class
