Imports System.Data.SqlClient
Imports System.Data.Odbc

Public Class clsDatabaseAccess

    Dim pstrDataBaseName As String
    Dim pstrServerName As String
    Dim pstrUserID As String
    Dim pstrPWD As String
    Dim pstrProviderType As String
    Dim pstrDSN As String

    Dim pstrCommandTimeout As String = String.Empty

    '=============================================================================================
    'Sub: New(byval pstrDBSpec as string)
    'Purpose: To instantiate the object and get base properties
    Public Sub New(ByVal pstrDBSpec As String)
        MyBase.New()
        Dim objConfig As clsConfigMgr

        objConfig = New clsConfigMgr(pstrDBSpec)

        pstrDataBaseName = objConfig.GetProperty("DB_Name")
        pstrServerName = objConfig.GetProperty("Server_Name")
        pstrUserID = objConfig.GetProperty("UserID")
        pstrPWD = objConfig.GetProperty("Password")
        pstrProviderType = objConfig.GetProperty("Provider_Type")
        pstrDSN = objConfig.GetProperty("DSN")
        pstrCommandTimeout = objConfig.GetProperty("CommandTimeout")
        ' CInt is applied later, when each command runs, so a non-numeric setting fails there
        ' rather than here.
        If pstrCommandTimeout.Length = 0 Then pstrCommandTimeout = "30" 'Default to a timeout for a query of 30 seconds

        objConfig = Nothing

    End Sub
    '=============================================================================================

    '=============================================================================================
    'Function:  getConnectionString() as string
    'Purpose:  To acquire the Db connection string
    Private Function getConnectionString() As String

        ' The string follows Provider_Type, not which connection method is called, so
        ' getSQLDBConnection and getODBCDBConnection only work when they match the configured
        ' provider. Both return unopened connections that the caller must open and dispose.
        Try

            'Let's construct the appropriate connection string based on info we have
            Select Case pstrProviderType
                ' Provider_Type must be exactly "ODBC", case-sensitive. Any other value, including
                ' empty, builds a SqlClient string from server, database and credentials.
                Case "ODBC"
                    Return "DSN=" & pstrDSN & ";" & _
                                "UID=" & pstrUserID & ";" & _
                                "PWD=" & pstrPWD & ";"
                Case Else
                    Return "Data Source=" & pstrServerName & "; " & _
                             "Initial Catalog=" & pstrDataBaseName & "; " &
                             "User ID=" & pstrUserID & "; " &
                             "Password=" & pstrPWD & "; " &
                             "persist security info=True;"
            End Select

        Catch ex As Exception

            'We coudn't build the connection string, so let's throw an error
            getConnectionString = ""
            Throw

        End Try

    End Function
    '=============================================================================================

    '=============================================================================================
    'Function:  getSQLDBConnection()  as SQLConnection
    'Purpose:  To acquire a DB connection to a SQL DB
    Public Function getSQLDBConnection() As SqlConnection

        'Create a connection object
        Return New SqlConnection(getConnectionString)

    End Function
    '=============================================================================================

    '=============================================================================================
    'Function:  getODBCDBConnection()  as OdbcConnection
    'Purpose:  To acquire a DB connection to a non-SQL DB (Access, mySQL, etc)
    Public Function getODBCDBConnection() As OdbcConnection

        'Create a connection object
        Return New OdbcConnection(getConnectionString)

    End Function
    '=============================================================================================

    Public Function getDataTable(ByVal cmdString As String) As DataTable

        Dim sa(0, 1) As String
        sa(0, 0) = cmdString
        sa(0, 1) = "Table1"
        Dim dsTemp As DataSet = _getDataSet(sa)
        ' This is the first table of the result. A command that returns no result set creates no
        ' table, and Tables(0) then throws.
        Return dsTemp.Tables(dsTemp.Tables(0).TableName)

    End Function

    Public Function getDataSet(ByVal cmdString As String) As DataSet

        Dim sa(0, 1) As String
        sa(0, 0) = cmdString
        sa(0, 1) = "Table1"
        Return _getDataSet(sa)

    End Function

    Public Function getDataSet(ByVal cmdString As String, ByVal strTableName As String) As DataSet

        Dim sa(0, 1) As String
        sa(0, 0) = cmdString
        sa(0, 1) = strTableName
        Return _getDataSet(sa)

    End Function

    Public Function getDataSet(ByVal arrTableSelects(,) As String) As DataSet
        Return _getDataSet(arrTableSelects)
    End Function

    Private Function _getDataSet(ByVal arrSelectSpecs(,) As String) As DataSet

        Dim dsTemp As New DataSet
        Try

            'Let's start by determinng the Db provider type

            If (pstrProviderType <> "ODBC") Then

                ' The adapter opens and closes the connection itself during Fill, so it is not
                ' opened here.
                Dim cnSQL As New SqlConnection(getConnectionString)
                Dim cmd As SqlCommand = cnSQL.CreateCommand()
                cmd.CommandType = CommandType.Text
                cmd.CommandTimeout = CInt(pstrCommandTimeout)

                'Build the table schema so we have a dataset model to work with
                Dim da As New SqlDataAdapter
                da.SelectCommand = cmd

                Dim i As Integer
                For i = 0 To UBound(arrSelectSpecs, 1)
                    ' Rows with blank command text are skipped and create no table.
                    If (arrSelectSpecs(i, 0) <> "") Then    'check for blank command text
                        cmd.CommandText = arrSelectSpecs(i, 0)
                        If (arrSelectSpecs(i, 1) = "") Then
                            ' The generated name is written back into the caller's array, since an
                            ' array passed ByVal is still the same array. For example, a blank
                            ' name in row 2 becomes "Table3".
                            arrSelectSpecs(i, 1) = "Table" & (i + 1).ToString
                        End If
                        da.Fill(dsTemp, arrSelectSpecs(i, 1))
                        ' PropertyCollection.Add throws on a duplicate key. If two rows name the
                        ' same table, the second Fill merges into that table and then this line
                        ' fails.
                        dsTemp.Tables(arrSelectSpecs(i, 1)).ExtendedProperties.Add("SqlSelect", cmd.CommandText)
                    End If
                Next

            Else
                Dim cnODBC As New OdbcConnection(getConnectionString)
                Dim cmd As OdbcCommand = cnODBC.CreateCommand()
                ' The CommandTimeout setting is applied only on the SqlClient path; ODBC commands
                ' keep the provider default.
                cmd.CommandType = CommandType.Text

                'Build the table schema so we have a dataset model to work with
                Dim da As New OdbcDataAdapter
                da.SelectCommand = cmd

                Dim i As Integer
                For i = 0 To UBound(arrSelectSpecs, 1)
                    If (arrSelectSpecs(i, 0) <> "") Then    'check for blank command text
                        cmd.CommandText = arrSelectSpecs(i, 0)
                        If (arrSelectSpecs(i, 1) = "") Then
                            arrSelectSpecs(i, 1) = "Table" & (i + 1).ToString
                        End If
                        da.Fill(dsTemp, arrSelectSpecs(i, 1))
                        dsTemp.Tables(arrSelectSpecs(i, 1)).ExtendedProperties.Add("SqlSelect", cmd.CommandText)
                    End If
                Next

            End If

            'return the dataset
            Return dsTemp

        Catch ex As Exception

            ' Exceptions propagate unchanged; callers never receive Nothing.
            _getDataSet = Nothing
            Throw

        End Try

    End Function

    Public Function getSpDataSet(ByVal pcmdSQL As SqlCommand) As DataSet
        Return _getSpDataSet(pcmdSQL)
    End Function

    Public Function getSpDataSet(ByVal pcmdSQL As SqlCommand, ByVal pstrTableName As String) As DataSet
        Return _getSpDataSet(pcmdSQL, pstrTableName)
    End Function

    Public Function getSpDataSet(ByVal pcmdSQL As SqlCommand, ByVal pstrTableName As String, ByVal blnCommandTypeIsSP As Boolean) As DataSet
        Return _getSpDataSet(pcmdSQL, pstrTableName, blnCommandTypeIsSP)
    End Function

    Public Function getSpDataSet(ByVal pcmdSQL As SqlCommand, ByVal blnCommandTypeIsSP As Boolean) As DataSet
        ' The table name falls back to "Table1".
        Return _getSpDataSet(pcmdSQL, , blnCommandTypeIsSP)
    End Function

    Private Function _getSpDataSet(ByVal pcmdSQL As SqlCommand, _
                                           Optional ByVal pstrTableName As String = "Table1", _
                                           Optional ByVal blnCommandTypeIsSP As Boolean = True) As DataSet

        Dim dsTemp As New DataSet
        Try

            Dim cnSQL As New SqlConnection(getConnectionString)

            ' The caller's command is changed in place: its connection, timeout and command type
            ' are overwritten. The adapter opens and closes the connection during Fill.
            pcmdSQL.Connection = cnSQL

            pcmdSQL.CommandTimeout = CInt(pstrCommandTimeout)
            'Set the type of command
            If blnCommandTypeIsSP = True Then
                pcmdSQL.CommandType = CommandType.StoredProcedure
            Else
                pcmdSQL.CommandType = CommandType.Text
            End If

            'Build the table schema so we have a dataset model to work with
            Dim da As New SqlDataAdapter
            da.SelectCommand = pcmdSQL

            da.Fill(dsTemp, pstrTableName)
            Return dsTemp

        Catch ex As Exception

            _getSpDataSet = Nothing
            Throw

        End Try

    End Function

    Public Function updateDataSet(ByVal ds As DataSet) As Integer
        Return _updateDataSet(ds)
    End Function

    Private Function _updateDataSet(ByVal ds As DataSet) As Integer

        'See if dataset contains DataChanges before attempting any action
        If ds.HasChanges() = False Then Return 1 'if no changes to submit, do a success return value

        ' If we do have changes, we need to identify the provider type for processing
        Dim cnSQL As SqlConnection = Nothing
        Dim cnODBC As OdbcConnection = Nothing
        Try

            If pstrProviderType <> "ODBC" Then

                cnSQL = New SqlConnection(getConnectionString)
                cnSQL.Open() 'We need to open the connection first, then attach it to the data adapter
                Dim da As New SqlDataAdapter

                'Must also add the connection specification to the destination table also
                For Each dtable As DataTable In ds.Tables
                    ' Each table's SqlSelect property, set by _getDataSet, is what lets the
                    ' command builder regenerate insert, update and delete commands. A table
                    ' filled any other way, including by getSpDataSet, carries none. The select
                    ' must return a primary key or unique column for update and delete commands to
                    ' be built.
                    da.SelectCommand = New SqlCommand(dtable.ExtendedProperties.Item("SqlSelect"), cnSQL)
                    Dim cb As New SqlCommandBuilder(da)
                    da.Update(ds, dtable.TableName)
                Next

                cnSQL.Close()          ' Make sure to close the connection when finished

            Else

                cnODBC = New OdbcConnection(getConnectionString)
                cnODBC.Open() 'We need to open the connection first, then attach it to the data adapter
                Dim da As New OdbcDataAdapter

                'Must also add the connection specification to the destination table also
                For Each dtable As DataTable In ds.Tables
                    da.SelectCommand = New OdbcCommand(dtable.ExtendedProperties.Item("SqlSelect"), cnODBC)
                    Dim cb As New OdbcCommandBuilder(da)
                    da.Update(ds, dtable.TableName)
                Next

                cnODBC.Close()          ' Make sure to close the connection when finished

            End If

            Return 1

        Catch ex As Exception

            _updateDataSet = 0
            Throw

        Finally
            ' A failed update still releases its connection.
            If cnSQL IsNot Nothing Then cnSQL.Dispose()
            If cnODBC IsNot Nothing Then cnODBC.Dispose()
        End Try

    End Function
    '=============================================================================================

    '=============================================================================================
    'Sub: execStoredProc(ByRef pcmdSQL As SqlCommand)
    'Purpose: To execute a pre-built store procedure with parameters on a new sql connection
    '             This variation presumes that you know what you're doing when presenting the command
    '             object, so no troubleshooting is given, and, the command object is returned with
    '             any output parameter values you may need                
    Public Overridable Sub execStoredProc(ByRef pcmdSQL As SqlCommand)
        _execStoredProc(pcmdSQL)
    End Sub

    Private Sub _execStoredProc(ByRef pcmdSQL As SqlCommand)
        Dim cnSQL As SqlConnection = Nothing
        Try

            cnSQL = New SqlConnection(getConnectionString)

            pcmdSQL.Connection = cnSQL

            ' Any CommandType the caller set is overwritten. Output parameter values are readable
            ' on the caller's command after this returns.
            pcmdSQL.CommandType = CommandType.StoredProcedure
            pcmdSQL.CommandTimeout = CInt(pstrCommandTimeout)

            cnSQL.Open()
            pcmdSQL.ExecuteNonQuery()
            cnSQL.Close()

        Catch ex As Exception

            Throw

        Finally
            If cnSQL IsNot Nothing Then cnSQL.Dispose()
        End Try
    End Sub
    '=============================================================================================

    '=============================================================================================
    'Function: execSQLStmt(ByVal pstrSQLStmt As String) As Integer
    'Purpose: To execute a simple, and usually short, SQL statement and return the number
    '             of rows affected
    Public Function execSQLStmt(ByVal pstrSQLStmt As String) As Integer
        Return _execSQLStmt(pstrSQLStmt)
    End Function

    Private Function _execSQLStmt(ByVal pstrSQLStmt As String) As Integer
        Dim cnSQL As SqlConnection = Nothing
        Dim cnODBC As OdbcConnection = Nothing

        Try
            Dim intResult As Integer

            If (pstrProviderType <> "ODBC") Then
                cnSQL = New SqlConnection(getConnectionString)
                Dim cmd As SqlCommand = cnSQL.CreateCommand()

                cmd.CommandType = CommandType.Text
                cmd.CommandText = pstrSQLStmt
                cmd.CommandTimeout = CInt(pstrCommandTimeout)
                cnSQL.Open()
                ' ExecuteNonQuery returns -1 for statements that report no row count, such as DDL.
                intResult = cmd.ExecuteNonQuery
                cnSQL.Close()

            Else
                cnODBC = New OdbcConnection(getConnectionString)
                Dim cmd As OdbcCommand = cnODBC.CreateCommand()

                cmd.CommandType = CommandType.Text
                cmd.CommandText = pstrSQLStmt
                ' No timeout is set on the ODBC path, so the provider default applies.
                cnODBC.Open()
                intResult = cmd.ExecuteNonQuery
                cnODBC.Close()

            End If

            Return intResult

        Catch ex As Exception

            Throw

        Finally
            If cnSQL IsNot Nothing Then cnSQL.Dispose()
            If cnODBC IsNot Nothing Then cnODBC.Dispose()
        End Try
    End Function
    '=============================================================================================

End Class
