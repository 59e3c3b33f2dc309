''' <summary>
''' Drives clsDatabaseAccess against databases named by configuration sections. SampleDB accepts
''' MySQL-style statements such as DROP TABLE IF EXISTS and SHOW STATUS, while SampleSqlDB is only
''' turned into a connection string. Tables are dropped and recreated first so each run starts from
''' known rows. DatabaseAccessSafeTests checks both the exception type that DatabaseAccess_Safe
''' throws and the mail and event log entries it leaves behind.
''' </summary>
Public Class DatabaseAccessTests

    <Fact>
    Public Sub RunsStatementsFillsAndWritesBackOverOdbc()
        Dim db As New clsDatabaseAccess("SampleDB")
        db.execSQLStmt("DROP TABLE IF EXISTS people")
        db.execSQLStmt("CREATE TABLE people (id INT PRIMARY KEY, name VARCHAR(20))")
        Assert.Equal(2, db.execSQLStmt("INSERT INTO people VALUES (1, 'Ann'), (2, 'Bob')"))

        Dim ds As DataSet = db.getDataSet("SELECT id, name FROM people ORDER BY id", "People")
        Assert.Equal(2, ds.Tables("People").Rows.Count)
        ' Both update calls return 1: first with no row edited, then after one edit. The select
        ' that follows proves the edit was written back.
        Assert.Equal(1, db.updateDataSet(ds))

        ds.Tables("People").Rows(1)("name") = "Bea"
        Assert.Equal(1, db.updateDataSet(ds))
        Assert.Equal("Bea", db.getDataTable("SELECT name FROM people WHERE id = 2").Rows(0)("name"))

        ' Each row pairs a query with a table name. An empty name becomes a default such as Table1
        ' and is written back into the array.
        Dim selects(,) As String = {{"SELECT id FROM people", ""}, {"SELECT COUNT(*) AS n FROM people", "Counts"}}
        Dim two As DataSet = db.getDataSet(selects)
        Assert.Equal(2, two.Tables("Table1").Rows.Count)
        Assert.Equal(2L, Convert.ToInt64(two.Tables("Counts").Rows(0)("n")))
        Assert.Equal("Table1", selects(0, 1))
    End Sub

    <Fact>
    Public Sub FailingStatementReachesTheCaller()
        Assert.ThrowsAny(Of Exception)(Function() New clsDatabaseAccess("SampleDB").execSQLStmt("SELECT * FROM no_such_table"))
    End Sub

    <Fact>
    Public Sub FailedStatementsAndUpdatesCloseTheirConnections()
        Dim db As New clsDatabaseAccess("SampleDB")
        db.execSQLStmt("DROP TABLE IF EXISTS nokey")
        db.execSQLStmt("CREATE TABLE nokey (name VARCHAR(20))")
        db.execSQLStmt("INSERT INTO nokey VALUES ('Ann')")
        Dim ds As DataSet = db.getDataSet("SELECT name FROM nokey", "NoKey")
        ds.Tables("NoKey").Rows(0)("name") = "Bea"

        ' If either failing call left its connection open, the session count afterwards would be
        ' higher than before.
        Dim before As Integer = OpenSessions(db)
        Assert.ThrowsAny(Of Exception)(Function() db.execSQLStmt("SELECT * FROM no_such_table"))
        Assert.ThrowsAny(Of Exception)(Function() db.updateDataSet(ds))
        Assert.Equal(before, OpenSessions(db))
    End Sub

    ''' <summary>The server's count of open sessions, read once the closed ones are gone.</summary>
    Private Shared Function OpenSessions(db As clsDatabaseAccess) As Integer
        ' The pause lets the server drop sessions closed by earlier calls. The session doing this
        ' read is present in both counts, so it cancels out.
        Threading.Thread.Sleep(500)
        Return CInt(db.getDataTable("SHOW STATUS LIKE 'Threads_connected'").Rows(0)("Value"))
    End Function

    <Fact>
    Public Sub SqlConnectionFollowsTheSection()
        Dim cs As String = New clsDatabaseAccess("SampleSqlDB").getSQLDBConnection().ConnectionString
        Assert.Contains("Data Source=127.0.0.1,1", cs)
        Assert.Contains("Initial Catalog=obranex", cs)
        Assert.Contains("User ID=obranex", cs)
        Assert.Contains("Password=obranex", cs)
    End Sub

End Class

Public Class DatabaseAccessSafeTests

    <Fact>
    Public Sub SectionWithoutPropertiesIsReportedAndThrown()
        Dim app As String = Unique("DbCfg")
        Dim safe As New DatabaseAccess_Safe(New ErrorHandler_Helper(New clsErrorHandler(app), app))
        Assert.Throws(Of Configuration_Exception)(Function() safe.GetValidDBAccess("NoSuchDB"))
        Assert.Contains("Configuration Key : NoSuchDB", Mails("Subject: Error - " & app).Single())
    End Sub

    <Fact>
    Public Sub FailedConnectionIsReportedOnceAndThrownAsProcessed()
        Dim app As String = Unique("DbConn")
        Dim helper As New ErrorHandler_Helper(New clsErrorHandler(app), app)
        ' The failed connection is mailed once, and the thrown exception carries HasProcessed
        ' "True". Handing it to ProcessError again therefore only logs, giving one mail and two
        ' log entries.
        Dim ex As Database_Exception = Assert.Throws(Of Database_Exception)(Function() New DatabaseAccess_Safe(helper, "asm", "cls").GetValidDBAccess("SampleSqlDB"))
        Assert.Equal("True", ex.Data("HasProcessed"))
        helper.ProcessError(ex)
        Assert.Contains("Configuration Key : SampleSqlDB", Mails("Subject: Error - " & app).Single())
        Assert.Equal(2, LogEntries("OBRANEX", app).Count)
    End Sub

End Class
