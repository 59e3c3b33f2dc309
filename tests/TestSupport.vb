<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reads what this machine's services kept: the SMTP server's mailbox (.ci/services) and Mono's
''' event log (MONO_EVENTLOG_TYPE).
''' </summary>
Module TestSupport

    Public Const MailDir As String = "/var/tmp/obranex/mail/new"

    ''' <summary>The stored messages that contain every piece.</summary>
    Public Function Mails(ParamArray pieces As String()) As List(Of String)
        Return Directory.GetFiles(MailDir).Select(Function(f) File.ReadAllText(f)) _
            .Where(Function(t) pieces.All(Function(p) t.Contains(p))).ToList()
    End Function

    ''' <summary>The entries of a log written under a source.</summary>
    Public Function LogEntries(logName As String, source As String) As List(Of EventLogEntry)
        Return New clsEventLog().QueryEventLog(logName).Cast(Of EventLogEntry)() _
            .Where(Function(e) e.Source = source).ToList()
    End Function

    Public Function Unique(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

End Module
