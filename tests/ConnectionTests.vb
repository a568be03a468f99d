Public Class ConnectionTests
    <Fact>
    Public Sub ConnectionStringsComeFromTheConfigByDatabaseName()
        Dim loConn As New Connection()
        Assert.Equal("GFIS Data", loConn.GetDataBaseName(Connection.SourceDataBase.GFISData))
        Assert.Equal("EYCOLLECT3", loConn.GetDataBaseName(Connection.SourceDataBase.EYCollect))
        For Each leDataBase As Connection.SourceDataBase In [Enum].GetValues(GetType(Connection.SourceDataBase))
            Assert.Contains("Initial Catalog=" & loConn.GetDataBaseName(leDataBase) & ";", loConn.GetConnectionString(leDataBase))
        Next
    End Sub

    <Fact>
    Public Sub InjectionGuardPassesPlainSqlAndRefusesCommentsAndSystemProcedures()
        Dim loConn As New Connection()
        Assert.Equal("SELECT * FROM items WHERE name = 'exec'", loConn.TestForSQLInjection("SELECT * FROM items WHERE name = 'exec'"))
        Assert.Throws(Of Exception)(Function() loConn.TestForSQLInjection("SELECT 1 -- comment"))
        Assert.Throws(Of Exception)(Function() loConn.TestForSQLInjection("select 1; EXEC sp_who"))
        Assert.Throws(Of Exception)(Function() loConn.TestForSQLInjection("select 1; exec+xp_cmdshell 'dir'"))
    End Sub

    <Fact>
    Public Sub WebServerNameComesFromTheConfig()
        Assert.Equal("localhost", New Connection().WebServerName)
    End Sub
End Class
