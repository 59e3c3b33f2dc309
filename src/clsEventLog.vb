Imports System.Diagnostics

Public Class clsEventLog

#Region "WriteToEventLog Methods"

    ''' <summary>
    ''' Write to Event Log
    ''' </summary>
    ''' <param name="Entry">Entry to log</param>
    ''' <param name="AppName">Source</param>
    ''' <returns>True if successfully posted to Event Log</returns>
    ''' <remarks></remarks>
    Public Function WriteToEventLog(ByVal Entry As String, _
                                    ByVal AppName As String) As Boolean
        Return _WriteToEventLog(Entry, AppName)
    End Function


    ''' <summary>
    ''' Write to Event Log
    ''' </summary>
    ''' <param name="Entry">Entry to log</param>
    ''' <param name="AppName">Source</param>
    ''' <param name="EventType">Event Type: Information, Warning, Error</param>
    ''' <returns>True if successfully posted to Event Log</returns>
    ''' <remarks></remarks>
    Public Function WriteToEventLog(ByVal Entry As String,
                                    ByVal AppName As String,
                                    ByVal EventType As System.Diagnostics.EventLogEntryType) As Boolean
        Return _WriteToEventLog(Entry, AppName, EventType)
    End Function

    Public Function WriteToEventLog(ByVal Entry As String,
                                    ByVal AppName As String,
                                    ByVal EventType As System.Diagnostics.EventLogEntryType,
                                    ByVal LogName As String) As Boolean
        Return _WriteToEventLog(Entry, AppName, EventType, LogName)
    End Function

    Private Function _WriteToEventLog(ByVal Entry As String,
                                      ByVal AppName As String,
                                      Optional ByVal EventType As _
                                        System.Diagnostics.EventLogEntryType _
                                        = Diagnostics.EventLogEntryType.Information,
                                      Optional ByVal LogName As String = "Application") As Boolean

        Dim objEventLog As System.Diagnostics.EventLog = New System.Diagnostics.EventLog()

        Try
            'Register the App as an Event Source
            If Not System.Diagnostics.EventLog.SourceExists(AppName) Then
                System.Diagnostics.EventLog.CreateEventSource(AppName, LogName)
            End If

            objEventLog.Source = AppName

            'WriteEntry is overloaded; this is one
            'of nine ways you can call it
            objEventLog.WriteEntry(Entry, EventType)
            Return True

        Catch Ex As Exception
            Return False
        Finally
            objEventLog.Dispose()
        End Try

    End Function

#End Region

#Region "Read Methods"

    Public Function QueryEventLog(ByVal LogName As String) As System.Diagnostics.EventLogEntryCollection
        Dim objEventLog As New EventLog(LogName)
        Return objEventLog.Entries
    End Function

#End Region

End Class
