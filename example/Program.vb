' The libraries' example. Start the SQL Server stand-in first (see README.md), then run this program.
Module Program
    Sub Main()
        Dim loConn As New Connection(Connection.SourceDataBase.Library)
        loConn("CREATE TABLE IF NOT EXISTS books (id INTEGER PRIMARY KEY AUTOINCREMENT, title TEXT, price DECIMAL, published DATETIME)").ExecuteNonQuery()
        loConn.Dispose()

        Dim loDune As New Book With {.Title = "Dune", .Price = 9.5, .Published = #8/1/1965#}
        Dim loEmma As New Book With {.Title = "Emma & Co", .Price = 4.25, .Published = #12/23/1815#}
        loDune.Save()
        loEmma.Save()
        Console.WriteLine("Saved: " & loDune.Id & " " & loDune.Title & ", " & loEmma.Id & " " & loEmma.Title)

        Dim loLoaded As New Book(CInt(loDune.Id))
        Console.WriteLine("Loaded by key " & loLoaded.Id & ": " & loLoaded.Title & ", " & loLoaded.Price & ", " & loLoaded.Published.ToString("yyyy-MM-dd"))
        loLoaded.Price = 11
        loLoaded.Save()
        ' loLoaded and loDune are separate objects for the same row. loDune still holds price 9.5
        ' after loLoaded saves 11, until Refresh reads the row again and 11 is printed.
        loDune.Refresh()
        Console.WriteLine("Changed, saved, and refreshed from the database: price " & loDune.Price)

        ' GetCommand turns this into "... FROM books WHERE  id >= n ORDER BY  title DESC", with n
        ' the Dune key, so "Emma & Co" is listed before "Dune". Each item is a clone made by
        ' Book.Clone, which lets For Each cast it to Book.
        Dim loBooks As CDataTable = New CCollection(New Book, "id >= " & loDune.Id, "title DESC").CDatatable
        For Each loBook As Book In loBooks
            Console.WriteLine("Listed: " & loBook.Id & " " & loBook.Title & " " & loBook.Price)
            ' The raised prices live only in the listed objects until loBooks.Save writes them.
            loBook.Price += 1
        Next
        ' The lookup compares each item's "id" property with loEmma's Long Id.
        Console.WriteLine("Found by key " & loEmma.Id & ": " & CType(loBooks.GetObjectByKey(loEmma.Id), Book).Title)
        ' CDataTable.Save opens its own connection and transaction; the argument is not used.
        loBooks.Save(Nothing)
        loEmma.Delete()
        Console.WriteLine("Raised every price by 1 in one transaction, deleted " & loEmma.Id)

        Try
            ' The filter carries a SQL comment marker. Any exception that TestForSQLInjection or
            ' the query raises is caught and its message printed, so the program goes on.
            Dim loRefused As New CCollection(New Book, "title = 'x' -- comment")
        Catch ex As Exception
            Console.WriteLine("Refused: " & ex.Message)
        End Try

        loConn = New Connection(Connection.SourceDataBase.Library)
        Console.WriteLine("Rows in books: " & loConn.ExecuteScalar("SELECT COUNT(*) FROM books"))
        loConn.GetConnection(Connection.SourceDataBase.Library)
        For Each loRow As DataRow In loConn.GetDataTable("SELECT id, title, price FROM books WHERE id >= " & loDune.Id).Rows
            Console.WriteLine("GetDataTable: " & loRow("id") & " " & loRow("title") & " " & loRow("price"))
        Next
        loConn.GetConnection(Connection.SourceDataBase.Library)
        Dim loReader As SqlClient.SqlDataReader = loConn.GetDataReader("SELECT title, published FROM books WHERE id = " & loDune.Id)
        While loReader.Read()
            Console.WriteLine("GetDataReader: " & loReader("title") & ", " & CDate(loReader("published")).ToString("yyyy-MM-dd"))
        End While
        loReader.Close()
    End Sub
End Module

' The example's own CObject subclass: a row of the books table.
Public Class Book
    Inherits CObject.CObject

    Public Sub New()
    End Sub

    Public Sub New(ByVal piKey As Integer)
        MyBase.New(piKey)
    End Sub

    ''' <summary>
    ''' Lowercase "id" matches the property name CCollection stores for the id column, which is the
    ''' name GetObjectByKey looks up.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return "id"
        End Get
    End Property

    ''' <summary>
    ''' CCollection calls this once per loaded row. A new, empty Book keeps rows apart and makes
    ''' each listed item a Book.
    ''' </summary>
    Public Overrides Function Clone() As CObject.CObject
        Return New Book
    End Function

    Public Overrides ReadOnly Property SourceDataBase() As Connection.SourceDataBase
        Get
            Return Connection.SourceDataBase.Library
        End Get
    End Property

    ''' <summary>
    ''' The insert leaves id out so that the AUTOINCREMENT column assigns it. Case Else serves the
    ''' select, which has no WHERE or ORDER BY of its own, so CCollection's filter opens a new WHERE
    ''' clause.
    ''' </summary>
    Protected Overrides Function ProcedureSigniture(ByVal peCommandType As CObject.CommandType) As String
        Select Case peCommandType
            Case CObject.CommandType.SQLInsert
                Return "INSERT INTO books (title, price, published) VALUES ({title}, {price}, {published})"
            Case CObject.CommandType.SQLUpdate
                Return "UPDATE books SET title = {title}, price = {price}, published = {published} WHERE id = {id}"
            Case CObject.CommandType.SQLDelete
                Return "DELETE FROM books WHERE id = {id}"
            Case Else
                Return "SELECT id, title, price, published FROM books"
        End Select
    End Function

    Public ReadOnly Property Id() As Long
        Get
            Return CastToLong(GetProperty("id"))
        End Get
    End Property

    Public Property Title() As String
        Get
            Return CastToString(GetProperty("title"))
        End Get
        Set(ByVal Value As String)
            SetProperty("title", Value)
        End Set
    End Property

    Public Property Price() As Double
        Get
            Return CastToDouble(GetProperty("price"))
        End Get
        Set(ByVal Value As Double)
            SetProperty("price", Value)
        End Set
    End Property

    Public Property Published() As Date
        Get
            Return CastToDate(GetProperty("published"))
        End Get
        Set(ByVal Value As Date)
            SetProperty("published", Value)
        End Set
    End Property
End Class
