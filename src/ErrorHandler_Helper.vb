' Forwards exceptions to an injected clsErrorHandler, asking for event log plus email the first
' time an exception object is reported and event log only after that. The mark is kept in the
' exception's own Data dictionary under HAS_PROCESSED, so an exception reported again as it passes
' up through several layers sends one email. If forwarding itself throws, the exception text goes
' to the event log through clsEventLog under the application name. If that also fails, the system
' event log gets the message of that later error.
Imports System.Reflection

Public Class ErrorHandler_Helper

    Public Const HAS_PROCESSED As String = "HasProcessed"

    Private _errHandler As clsErrorHandler = Nothing
    Private _appName As String = String.Empty

    Sub New(ByVal errHandler As clsErrorHandler, ByVal appName As String)
        _errHandler = errHandler
        _appName = appName
    End Sub

    Public Sub ProcessError(ByVal anEx As Exception)

        Try
            Dim isOkSendEmail As Boolean = _isOkSendEmail(anEx)
            ' The text joins assembly info, class name and this object's ToString with CRLF
            ' between them; this overload always reports the helper's own type.
            Dim txt As String = String.Format("{0}{1}{2}{1}{3}", AssemblyInfo, vbCrLf, ClassName, Me.ToString())
            If (isOkSendEmail) Then
                _errHandler.ProcessError(clsErrorHandler.Action.EventLog_SendEmail, anEx, txt)
            Else
                _errHandler.ProcessError(clsErrorHandler.Action.EventLog, anEx, txt)
            End If
        Catch myEx As Exception
            ProcessEventLog(anEx.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Same as the one-argument overload, but the caller supplies the assembly and class text.
    ''' </summary>
    Public Sub ProcessError(ByVal anEx As Exception, ByVal assembly_Info As String, ByVal class_Name As String)

        Try
            Dim isOkSendEmail As Boolean = _isOkSendEmail(anEx)
            Dim txt As String = String.Format("{0}{1}{2}{1}{3}", assembly_Info, vbCrLf, class_Name, Me.ToString())
            If (isOkSendEmail) Then
                _errHandler.ProcessError(clsErrorHandler.Action.EventLog_SendEmail, anEx, txt)
            Else
                _errHandler.ProcessError(clsErrorHandler.Action.EventLog, anEx, txt)
            End If
        Catch myEx As Exception
            ProcessEventLog(anEx.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Returns False only when the mark already reads "True" in any letter case, and otherwise
    ''' marks the exception and returns True; for example, the first call adds the key and returns
    ''' True, and a second call on the same exception returns False.
    ''' </summary>
    Private Function _isOkSendEmail(ByRef anEx As Exception) As Boolean

        Dim retVal As Boolean = True
        Dim keyExist As Boolean = False

        If (anEx.Data.Contains(HAS_PROCESSED)) Then
            keyExist = True
            ' The stored value may be a Boolean or a string, so it is compared as upper-cased
            ' text, where Boolean True and "True" both become "TRUE".
            If (anEx.Data(HAS_PROCESSED).ToString().ToUpper() = Boolean.TrueString.ToUpper()) Then
                retVal = False
            Else
                'Note: Maybe we want to send only one email per exception.
                anEx.Data(HAS_PROCESSED) = Boolean.TrueString
            End If
        End If

        If (Not keyExist) Then
            _SetExceptionDictionaryKey(anEx, HAS_PROCESSED, True)
        End If

        Return retVal

    End Function

    Private Sub _SetExceptionDictionaryKey(ByRef anEx As Exception, ByVal keyName As String, ByVal keyValue As Boolean)

        If (anEx.Data.Contains(keyName)) Then
            anEx.Data(keyName) = keyValue.ToString()
        Else
            ' A new key stores a Boolean and an existing key stores a string; the text comparison
            ' in _isOkSendEmail treats both forms the same.
            anEx.Data.Add(keyName, keyValue)
        End If

    End Sub

    Protected Friend ReadOnly Property ClassName() As String
        Get
            Return Me.GetType().Name
        End Get
    End Property
    Protected Friend ReadOnly Property AssemblyInfo() As String
        Get
            Dim asb As Assembly = Me.GetType().Assembly
            ' Full name, code base and location of the assembly that defines the runtime type,
            ' joined with commas.
            Return String.Format("{0},{1},{2}", _
                                            asb.FullName, _
                                            asb.CodeBase, _
                                            asb.Location)
        End Get
    End Property

    Public Sub ProcessEventLog(ByVal msg As String)

        Dim evLog As clsEventLog = Nothing

        Try
            evLog = New clsEventLog
            evLog.WriteToEventLog(msg, _appName)
        Catch ex As Exception
            ' Reached when clsEventLog fails; this writes the message of that later error, not
            ' msg.
            EventLog.WriteEntry(_appName, ex.Message)
        Finally
            evLog = Nothing
        End Try

    End Sub

End Class
