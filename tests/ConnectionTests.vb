Imports System.Data.SqlClient

Public Class ConnectionTests
    ''' <summary>
    ''' Every test instance calls Start, but the module's Lazy starts the server only on the first
    ''' call.
    ''' </summary>
    Public Sub New()
        Database.Start()
    End Sub

    <Fact>
    Public Sub ConnectionStringsComeFromTheConfigByDatabaseName()
        Dim loConn As New Connection()
        ' GetDataBaseName maps each SourceDataBase value to a database name, which need not match
        ' the enum name (EYCollect gives "EYCOLLECT3").
        Assert.Equal("GFIS Data", loConn.GetDataBaseName(Connection.SourceDataBase.GFISData))
        Assert.Equal("EYCOLLECT3", loConn.GetDataBaseName(Connection.SourceDataBase.EYCollect))
        ' Every enum value must have a config entry whose connection string names its own database
        ' as Initial Catalog, so a new value needs a matching entry.
        For Each leDataBase As Connection.SourceDataBase In [Enum].GetValues(GetType(Connection.SourceDataBase))
            Assert.Contains("Initial Catalog=" & loConn.GetDataBaseName(leDataBase) & ";", loConn.GetConnectionString(leDataBase))
        Next
    End Sub

    <Fact>
    Public Sub OpensTheDatabaseByNameAndDisposeClosesIt()
        ' The constructor that takes a database opens the connection at once and exposes it
        ' through Property.
        Dim loConn As New Connection(Connection.SourceDataBase.EYCollect)
        Dim loSql As SqlConnection = loConn.Property
        Assert.Equal(ConnectionState.Open, loSql.State)
        loConn.Command("CREATE TABLE collect_only (x INT)").ExecuteNonQuery()
        ' Dispose closes the SqlConnection this object opened, as the State check on the kept
        ' reference shows.
        loConn.Dispose()
        Assert.Equal(ConnectionState.Closed, loSql.State)

        ' The table is in EYCOLLECT3, which GetConnection opens again, and not in NAC.
        Dim loCommand As New SqlCommand("SELECT COUNT(*) FROM collect_only", New Connection().GetConnection(Connection.SourceDataBase.EYCollect))
        Assert.Equal(0, CInt(loCommand.ExecuteScalar()))
        loCommand.Connection.Close()
        ' Each SourceDataBase is its own catalog, so NAC cannot see a table created in EYCollect.
        Dim loError = Assert.Throws(Of SqlException)(Function() New Connection(Connection.SourceDataBase.NAC).GetDataTable("SELECT * FROM collect_only"))
        Assert.Contains("no such table: collect_only", loError.Message)
    End Sub

    <Fact>
    Public Sub QueriesIntoADataTableAndIntoAReaderThatClosesTheConnection()
        Dim loConn As New Connection(Connection.SourceDataBase.PM)
        ' The default indexer builds a command from the SQL text.
        loConn("CREATE TABLE fruit (name TEXT, weight INT)").ExecuteNonQuery()
        Assert.Equal(2, loConn("INSERT INTO fruit VALUES ('apple', 150), ('pear', 180)").ExecuteNonQuery())
        ' The indexer runs the injection check, so text holding "--" throws before any command
        ' exists.
        Assert.Throws(Of Exception)(Function() loConn("DELETE FROM fruit -- all"))
        Dim loTable As DataTable = loConn.GetDataTable("SELECT name, weight FROM fruit ORDER BY name")
        Assert.Equal(2, loTable.Rows.Count)
        Assert.Equal("pear", loTable.Rows(1)("name"))
        Assert.Equal(180, loTable.Rows(1)("weight"))

        ' The connection GetConnection returns is not kept. The reader below then works from the
        ' object's own connection.
        loConn.GetConnection(Connection.SourceDataBase.PM)
        Dim loReader As SqlDataReader = loConn.GetDataReader("SELECT name FROM fruit WHERE weight > 160")
        Assert.True(loReader.Read())
        Assert.Equal("pear", loReader.GetString(0))
        Assert.False(loReader.Read())
        loReader.Close()
        ' Closing the reader also closes the object's connection, so a caller that drops the
        ' reader without closing it leaves the connection open.
        Assert.Equal(ConnectionState.Closed, loConn.Property.State)
    End Sub

    <Fact>
    Public Sub ExecuteScalarCommitsOrRollsBackInTestMode()
        Dim loConn As New Connection(Connection.SourceDataBase.Library)
        loConn("CREATE TABLE loans (book TEXT)").ExecuteNonQuery()
        ' ExecuteScalar returns the first value of the last statement. COUNT comes back as a Long.
        Assert.Equal(1L, loConn.ExecuteScalar("INSERT INTO loans VALUES ('kept'); SELECT COUNT(*) FROM loans"))
        Try
            Environment.SetEnvironmentVariable("TestMode", "True")
            Assert.Equal(2L, New Connection(Connection.SourceDataBase.Library).ExecuteScalar("INSERT INTO loans VALUES ('dropped'); SELECT COUNT(*) FROM loans"))
        Finally
            Environment.SetEnvironmentVariable("TestMode", Nothing)
        End Try
        Assert.Equal(1L, New Connection(Connection.SourceDataBase.Library).ExecuteScalar("SELECT COUNT(*) FROM loans"))
    End Sub

    <Fact>
    Public Sub InjectionGuardPassesPlainSqlAndRefusesCommentsAndSystemProcedures()
        Dim loConn As New Connection()
        ' "exec" inside a quoted literal passes, and the SQL is returned unchanged.
        Assert.Equal("SELECT * FROM items WHERE name = 'exec'", loConn.TestForSQLInjection("SELECT * FROM items WHERE name = 'exec'"))
        ' Comments and calls to sp_ or xp_ procedures are refused with a plain Exception, whether
        ' EXEC is followed by a space or a plus sign.
        Assert.Throws(Of Exception)(Function() loConn.TestForSQLInjection("SELECT 1 -- comment"))
        Assert.Throws(Of Exception)(Function() loConn.TestForSQLInjection("select 1; EXEC sp_who"))
        Assert.Throws(Of Exception)(Function() loConn.TestForSQLInjection("select 1; exec+xp_cmdshell 'dir'"))
    End Sub

    <Fact>
    Public Sub WebServerNameComesFromTheConfig()
        Assert.Equal("localhost", New Connection().WebServerName)
    End Sub
End Class
