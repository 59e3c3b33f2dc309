' Builds a database access object for a named configuration section only after two checks pass:
' the section must have properties, and a connection built from it must open. GetValidDBAccess
' runs the section check first, then constructs the object and tests its connection. Each failure
' is sent to the shared error handler before an exception leaves the class.
Imports System.Data.SqlClient

Public Class DatabaseAccess_Safe

    Private _errHandler As ErrorHandler_Helper = Nothing
    Private _assembly_info As String = ""
    Private _class_name As String = ""

    ''' <summary>
    ''' The assembly and class text are taken from the handler itself, so reports show the helper's
    ''' own type unless the three-argument constructor supplies other values.
    ''' </summary>
    Public Sub New(ByVal errHandler As ErrorHandler_Helper)
        _assembly_info = errHandler.AssemblyInfo
        _class_name = errHandler.ClassName
        _errHandler = errHandler
    End Sub
    Public Sub New(ByVal errHandler As ErrorHandler_Helper, ByVal assembly_info As String, ByVal class_name As String)
        _assembly_info = assembly_info
        _class_name = class_name
        _errHandler = errHandler
    End Sub
    Public Function GetValidDBAccess(ByVal dbConfigName As String) As clsDatabaseAccess
        _ValidateConfigSection(dbConfigName)
        Return _GetDB(dbConfigName)
    End Function
    Private Sub _ValidateConfigSection(ByVal dbConfigName As String)
        Try
            Dim configMgr As New clsConfigMgr(dbConfigName)
            ' An empty property list counts as a missing section, and the key name is attached so
            ' the report shows which section failed.
            If (configMgr.GetPropertyList.Count <= 0) Then
                Dim myEx As Exception = New Configuration_Exception
                myEx.Data.Clear()
                myEx.Data.Add("Configuration Key", dbConfigName)
                Throw myEx
            End If
        Catch ex As Exception
            _errHandler.ProcessError(ex, _assembly_info, _class_name)
            Throw
        End Try
    End Sub
    Private Function _GetDB(ByVal dbConfigName As String) As clsDatabaseAccess
        Dim db As New clsDatabaseAccess(dbConfigName)
        _TestDBConnection(db, dbConfigName)
        Return db

    End Function
    Private Sub _TestDBConnection(ByVal db As clsDatabaseAccess, ByVal dbConfigName As String)
        Dim dataConn As SqlConnection = Nothing
        Try
            dataConn = db.getSQLDBConnection()
            dataConn.Open()
        Catch ex As Exception
            ex.Data.Clear()
            ex.Data.Add("Configuration Key", dbConfigName)
            _errHandler.ProcessError(ex, _assembly_info, _class_name)
            ' The connection error is logged with its configuration key, then replaced, so callers
            ' receive a Database_Exception rather than the SqlException.
            Throw New Database_Exception(True)
        Finally
            ' The connection is only a probe, so it is closed here whether the open succeeded or
            ' failed part way.
            If Not dataConn Is Nothing Then
                If (Not dataConn.State = ConnectionState.Closed) Then
                    dataConn.Close()
                    dataConn = Nothing
                End If
            End If
        End Try

    End Sub

End Class
