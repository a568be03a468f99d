Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO

' The tests share one stand-in and the TestMode environment variable: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in once, in process, on the port that the config names, with a fresh data folder
''' holding the items table of the tests' Item class.
''' </summary>
Public Module Database
    Private ReadOnly moStarted As New Lazy(Of Boolean)(AddressOf StartServer)

    Public Sub Start()
        If Not moStarted.Value Then Throw New InvalidOperationException("The stand-in did not start")
    End Sub

    Private Function StartServer() As Boolean
        Dim lsDataSource As String = New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("GFIS Data").ConnectionString).DataSource
        SqlServer.Server.Start(CInt(lsDataSource.Split(","c)(1)), Path.Combine(Path.GetTempPath(), "backend-tests-" & Guid.NewGuid().ToString("N")))
        Dim loConn As New Connection(Connection.SourceDataBase.GFISData)
        loConn.Command("CREATE TABLE items (id INTEGER PRIMARY KEY AUTOINCREMENT, name TEXT, amount DECIMAL, quantity INT, created DATETIME, active BIT)").ExecuteNonQuery()
        loConn.Dispose()
        Return True
    End Function
End Module
