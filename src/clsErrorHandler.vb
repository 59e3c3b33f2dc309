Imports System.Text

Public Class clsErrorHandler

#Region "Constants and Declarations"

    Private cstrErrFileName As String
    Private cstrFilePath As String
    Private cstrEventLogName As String
    Private cstrEmailTo As String
    Private cstrEmailFrom As String
    Private cstrAppName As String = "ErrorHandlerGeneric"

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        setErrorHandlerProperties()
    End Sub

    ''' <summary>
    ''' Constructor with optional parameters
    ''' </summary>
    ''' <param name="argAppName">Caller of constructor</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal argAppName As String)

        'Save argument values so available to all modules
        cstrAppName = argAppName
        setErrorHandlerProperties()

    End Sub

#End Region

#Region "Set Error Handler Properties"

    ''' <summary>
    ''' Set error handler properties 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub setErrorHandlerProperties()

        Dim objConfigMgr As New clsConfigMgr("ErrorHandler")

        cstrEmailFrom = objConfigMgr.GetProperty("From")
        cstrEmailTo = objConfigMgr.GetProperty("To")
        cstrEventLogName = objConfigMgr.GetProperty("EventLogName")
        cstrFilePath = objConfigMgr.GetProperty("ErrorFilePath")
        cstrErrFileName = objConfigMgr.GetProperty("ErrorFileName")

        objConfigMgr = Nothing

    End Sub

#End Region

#Region "Error Handling Methods"

    Public Sub ProcessError(ByVal ErrOption As Action, ByVal ex As System.Exception)
        _ProcessError(ErrOption, ex, "")
        'Do not raise error
    End Sub

    Public Sub ProcessError(ByVal ErrOption As Action, ByVal ex As System.Exception, ByVal strMessage As String)
        _ProcessError(ErrOption, ex, strMessage)
        'Do not raise error
    End Sub

    Private Sub _ProcessError(ByVal ErrOption As Action, ByVal ex As System.Exception, Optional ByVal strMessage As String = "")

        Dim objEventLog As clsEventLog
        Dim objEmail As clsSMTPEmail
        Dim objFileAccess As clsFileAccess
        Dim strErrMsg As String = ""
        Dim strCustomMsg As String = ""
        Dim sb As New StringBuilder

        If ErrOption < 1 Then ErrOption = Action.EventLog_File_SendEmail 'Default log option

        '   Append custom message
        If Not strMessage = Nothing Then
            strCustomMsg = strMessage & vbCrLf & vbCrLf
        End If

        '   Email Error --  options 5, 6, 8, 9 [5+4 third digit = 5, +2 second digit = 7, +1 first digit = 8]
        If ErrOption >= Action.SendEmail Then

            '   Construct email content
            sb.Append(strCustomMsg & ex.ToString & vbCrLf & vbCrLf)
            sb.Append("Source:         " & ex.Source & vbCrLf)
            sb.Append("Stack Trace:    " & ex.StackTrace & vbCrLf)

            '   Check exception data collection
            If Not ex.Data Is Nothing Then

                ' Add data collection to error log
                sb.Append(vbCrLf & "Data Collection:    " & vbCrLf)

                ' Extract the key and value and append
                '   each to the specified
                '   output StringBuilder object
                Dim de As DictionaryEntry

                For Each de In ex.Data
                    sb.Append("   " & de.Key.ToString() & " : " & _
                              Convert.ToString(de.Value) & vbCrLf)
                Next

            End If

            ' Include information about the environment in the error log
            Try
                sb.Append(vbCrLf & vbCrLf & "Machine Name:    " & _
                            Environment.MachineName)
                sb.Append(vbCrLf & "Date/Time:       " & Now.ToString())
                sb.Append(vbCrLf & "Operating Sys:   " & Environment.OSVersion.ToString())
                sb.Append(vbCrLf & "CLR Runtime Ver: " & Environment.Version.ToString())
                sb.Append(vbCrLf & "User:            " & Environment.UserName)
                sb.Append(vbCrLf & "Domain Name:     " & Environment.UserDomainName)
            Catch env_ex As Exception
                sb.Append(vbCrLf & "Error retrieving additional " & _
                          "environment information: " & env_ex.ToString())
            End Try

            '   Send email
            objEmail = New clsSMTPEmail(True)
            If Not objEmail.SendSMTPMail(cstrEmailFrom, cstrEmailTo, "Error - " & cstrAppName, sb.ToString()) Then
                strErrMsg = "SendSMTPMail Error;  "
            End If
            ErrOption = ErrOption - Action.SendEmail
            objEmail = Nothing

        End If

        '   File Error -- options 3, 4, 8, 9 [3+2 second digit = 5, +1 first digit = 6]
        If ErrOption >= Action.File Then
            objFileAccess = New clsFileAccess
            If Not objFileAccess.WriteToErrorFile(ex, strMessage, cstrFilePath, cstrErrFileName) Then
                strErrMsg &= "writeFile Error;  "
            End If
            ErrOption = ErrOption - Action.File
            objFileAccess = Nothing
        End If

        '   Event Log Error -- options 1, 2, 4, 6 [1+1 first digit = 2]
        If ErrOption >= Action.EventLog Then
            objEventLog = New clsEventLog
            If Not objEventLog.WriteToEventLog(strCustomMsg & ex.ToString, cstrAppName, EventLogEntryType.Error, cstrEventLogName) Then
                strErrMsg &= "writeEvent Error;  "
            End If
            ErrOption = ErrOption - Action.EventLog
            objEventLog = Nothing
        End If

        ' Check for errors in Error Handler
        If strErrMsg <> "" Then
            Dim objEventLogEH As clsEventLog

            objEventLogEH = New clsEventLog
            strErrMsg = "ErrorHandler incurred the following errors: " & strErrMsg
            objEventLogEH.WriteToEventLog(strErrMsg, "clsErrorHandler", EventLogEntryType.Error)
            objEventLogEH = Nothing
        End If

    End Sub

    Public Enum Action
        'All options with the a [0+ digit] get default setting of 9, all others assume last digit has assigned a value

        DefaultSelection = 0 '0 [0 digit]

        'Log to one repository
        EventLog = 1 '1 [1 digit]
        File = 3 '3 [1 digit]
        SendEmail = 5 '5 [1 digit]

        'Log to two repositories
        EventLog_File = 4 '4 [2 digits]
        EventLog_SendEmail = 6 '6 [2 digits]
        File_SendEmail = 8 '8 [2 digits]

        'Log to all default repositories
        EventLog_File_SendEmail = 9 '9 [3 digits]
    End Enum

#End Region

End Class
