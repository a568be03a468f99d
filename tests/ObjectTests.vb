Imports System.Data.SqlClient

''' <summary>
''' CObject, CTransaction, CCollection and CDataTable against the stand-in; values are read back from the database.
''' </summary>
Public Class ObjectTests
    Public Sub New()
        Database.Start()
    End Sub

    ''' <summary>
    ''' Reads the row straight from the database through a new connection, bypassing CObject. It
    ''' returns Nothing once the row is gone.
    ''' </summary>
    Private Shared Function Row(ByVal plId As Long) As DataRow
        Dim loTable As DataTable = New Connection(Connection.SourceDataBase.GFISData).GetDataTable("SELECT * FROM items WHERE id = " & plId)
        Return If(loTable.Rows.Count = 0, Nothing, loTable.Rows(0))
    End Function

    Private Shared Function Saved(ByVal psName As String) As Item
        ' Quantity is set so saved rows do not hold NULL there.
        Dim loItem As New Item With {.Name = psName, .Quantity = 1}
        loItem.Save()
        Return loItem
    End Function

    <Fact>
    Public Sub SaveInsertsReadsTheKeyBackThenUpdates()
        Dim loItem As New Item With {.Name = "Tom & Jerry", .Amount = 2.5, .Quantity = 3, .Created = #3/7/2004 10:15:30 AM#, .Active = True}
        loItem.WatchSaves()
        loItem.Save()
        Assert.True(loItem.Id > 0)
        ' The before hook sees a connection open on "GFIS Data". The after hook already sees the
        ' new key.
        Assert.Equal({"before GFIS Data", "after " & loItem.Id}, loItem.Saves)
        Dim loRow As DataRow = Row(loItem.Id)
        ' The database keeps the HTML-encoded name, not the text that was set.
        Assert.Equal("Tom &amp; Jerry", loRow("name"))
        Assert.Equal(2.5D, loRow("amount"))
        Assert.Equal(3, loRow("quantity"))
        Assert.Equal(#3/7/2004 10:15:30 AM#, loRow("created"))
        Assert.Equal(True, loRow("active"))

        loItem.Quantity = 4
        loItem.Amount = 0.00001
        loItem.Save()
        Assert.Equal(4, Row(loItem.Id)("quantity"))
        ' A value as small as 0.00001 survives the Double-to-Decimal binding exactly.
        Assert.Equal(0.00001D, Row(loItem.Id)("amount"))
        Assert.Equal(1L, New Connection(Connection.SourceDataBase.GFISData).ExecuteScalar("SELECT COUNT(*) FROM items WHERE name = 'Tom &amp; Jerry'"))
    End Sub

    <Fact>
    Public Sub LoadsByIntegerOrStringKeyAndRefreshes()
        Dim loSaved As Item = Saved("O'Brien")
        Dim loByInteger As New Item(CInt(loSaved.Id))
        Assert.Equal("O'Brien", loByInteger.Name)
        ' A loaded object reports IsDirty, the same state an id field alone produces.
        Assert.Equal(DataState.IsDirty, loByInteger.State)
        Assert.Equal(loSaved.Id, New Item(loSaved.Id.ToString()).Id)
        ' A key that matches no row leaves the object new rather than throwing.
        Assert.Equal(DataState.IsNew, New Item(-1).State)
        Assert.Equal(DataState.IsNew, New Item("none").State)

        Call New Connection(Connection.SourceDataBase.GFISData).ExecuteScalar("UPDATE items SET quantity = 9 WHERE id = " & loSaved.Id)
        ' Refresh reloads from the database, so the quantity changed behind the object's back is
        ' picked up.
        loByInteger.Refresh()
        Assert.Equal(9, loByInteger.Quantity)

        ' A row that is gone leaves the object empty and new, as loading a missing key does.
        Call New Connection(Connection.SourceDataBase.GFISData).ExecuteScalar("DELETE FROM items WHERE id = " & loSaved.Id)
        loByInteger.Refresh()
        Assert.Equal(DataState.IsNew, loByInteger.State)
        Assert.Equal("", loByInteger.Name)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheRow()
        Dim loItem As Item = Saved("doomed")
        loItem.Delete()
        ' Delete both sets the mark and removes the row.
        Assert.True(loItem.MarkedForDeletion)
        Assert.Null(Row(loItem.Id))
    End Sub

    <Fact>
    Public Sub TransactionSavesAllOrRollsBackInTestMode()
        Dim loFirst As New Item With {.Name = "first"}
        Dim loSecond As New Item With {.Name = "second"}
        Dim loEvents As New List(Of String)
        Dim loTran As New CTransaction
        ' Handlers added to the transaction fire for each object, interleaved per object in
        ' AddObject order.
        AddHandler loTran.BeforeSave, Sub(poObject, poTran, poConn) loEvents.Add("before " & CType(poObject, Item).Name)
        AddHandler loTran.AfterSave, Sub(poObject, poTran, poConn) loEvents.Add("after " & CType(poObject, Item).Name)
        loTran.AddObject(loFirst)
        loTran.AddObject(loSecond)
        loTran.Save()
        Assert.Equal({"before first", "after first", "before second", "after second"}, loEvents)
        Assert.Equal("second", Row(loSecond.Id)("name"))
        ' The ids are consecutive because the objects are inserted in the order they were added.
        Assert.Equal(loFirst.Id + 1, loSecond.Id)

        Dim loDropped As New Item With {.Name = "dropped"}
        Try
            Environment.SetEnvironmentVariable("TestMode", "True")
            ' Under TestMode the insert runs and fills Id, but the transaction is rolled back, so
            ' no row remains.
            loDropped.Save()
        Finally
            Environment.SetEnvironmentVariable("TestMode", Nothing)
        End Try
        Assert.True(loDropped.Id > 0)
        Assert.Null(Row(loDropped.Id))

        ' A command that fails (SQL Server's datetime starts in 1753) rolls back what went before and closes the connection.
        Dim loConn As IDbConnection = Nothing
        Dim loKept As New Item With {.Name = "kept"}
        Dim loFailing As New CTransaction
        ' Keeps the connection passed to the first object's AfterSave so its state can be checked
        ' after the failure.
        AddHandler loFailing.AfterSave, Sub(poObject, poTran, poConn) loConn = poConn
        loFailing.AddObject(loKept)
        ' The year 1700 is before datetime's lower bound, so the second insert fails and the first
        ' one, already saved, is rolled back.
        loFailing.AddObject(New Item With {.Name = "too old", .Created = #1/1/1700#})
        Assert.ThrowsAny(Of Exception)(Sub() loFailing.Save())
        Assert.Equal(ConnectionState.Closed, loConn.State)
        Assert.Null(Row(loKept.Id))
    End Sub

    <Fact>
    Public Sub TransactionWithOutputRaisesEachScalar()
        Dim loOutputs As New List(Of Object)
        ' With HasOutPut set, each object's scalar result (here the new id) is raised through
        ' TransactionOutput.
        Dim loTran As New CTransaction With {.HasOutPut = True}
        AddHandler loTran.TransactionOutput, Sub(poOutput) loOutputs.Add(poOutput)
        loTran.AddObject(New Item With {.Name = "out 1"})
        loTran.AddObject(New Item With {.Name = "out 2"})
        loTran.Save()
        Assert.Equal(2, loOutputs.Count)
        Assert.Equal("out 2", Row(CLng(loOutputs(1)))("name"))
        Assert.Equal(CLng(loOutputs(0)) + 1, CLng(loOutputs(1)))
    End Sub

    <Fact>
    Public Sub ChildTransactionLeavesCommitAndCloseToTheCaller()
        Dim loConn As SqlConnection = New Connection().GetConnection(Connection.SourceDataBase.GFISData)
        Dim loOuter As SqlTransaction = loConn.BeginTransaction()
        Dim loItem As New Item With {.Name = "child"}
        ' Built on a caller's transaction and connection, the CTransaction neither commits nor
        ' closes. The caller stays responsible for both.
        Dim loChild As New CTransaction(loOuter, loConn)
        loChild.AddObject(loItem)
        loChild.Save()
        Assert.Equal(ConnectionState.Open, loConn.State)
        ' The check must join loOuter, because SqlClient refuses commands on a connection with a
        ' pending transaction unless they are enlisted in it.
        Assert.Equal(1L, New SqlCommand("SELECT COUNT(*) FROM items WHERE id = " & loItem.Id, loConn, loOuter).ExecuteScalar())
        loOuter.Rollback()
        loConn.Close()
        Assert.Null(Row(loItem.Id))
    End Sub

    <Fact>
    Public Sub CollectionLoadsAllFilteredAndOrderedRows()
        Dim loLow As Item = Saved("coll low")
        Dim loHigh As New Item With {.Name = "coll high", .Quantity = 5}
        loHigh.Save()

        Dim llCount As Long = New Connection(Connection.SourceDataBase.GFISData).ExecuteScalar("SELECT COUNT(*) FROM items")
        ' A collection with no filter loads every row in the table.
        Assert.Equal(llCount, New CCollection(New Item).CDatatable.Count)
        ' The filter matches one row, so DataObject holds that row's Item.
        Assert.Equal(loHigh.Id, New CCollection(New Item, "name = 'coll high'").DataObject.Properties("id").NewValue)
        Dim loOrdered As CDataTable = New CCollection(New Item, "name LIKE 'coll %'", "quantity DESC").CDatatable
        ' The CDataTable enumerates the loaded Items in the order clause's order, highest quantity
        ' first.
        Assert.Equal({"coll high", "coll low"}, loOrdered.Cast(Of Item).Select(Function(o) o.Name))
        Assert.Equal(2, New CCollection(New Item, "name LIKE 'coll %'", True).DataTable.Rows.Count)
        ' Both the filter and the order text pass through the injection check, so "--" or an EXEC
        ' of an sp_ procedure throws.
        Assert.Throws(Of Exception)(Function() New CCollection(New Item, "name = 'x' --"))
        Assert.Throws(Of Exception)(Function() New CCollection(New Item, "1 = 1", "name; exec sp_who"))
    End Sub

    <Fact>
    Public Sub DataTableFindsByKeyAndSavesAllItsObjects()
        Dim loFirst As Item = Saved("table one")
        Dim loSecond As Item = Saved("table two")
        Dim loTable As CDataTable = New CCollection(New Item, "name LIKE 'table %'").CDatatable
        ' GetObjectByKey takes the Long key and returns Nothing when no loaded object has it.
        Dim loFound As Item = loTable.GetObjectByKey(loSecond.Id)
        Assert.Equal("table two", loFound.Name)
        Assert.Null(loTable.GetObjectByKey(-1L))

        For Each loItem As Item In loTable
            loItem.Quantity = 7
        Next
        ' Saving the table with Nothing as the transaction argument saves each of its objects, so
        ' both rows receive the new quantity.
        loTable.Save(Nothing)
        Assert.Equal(7, Row(loFirst.Id)("quantity"))
        Assert.Equal(7, Row(loSecond.Id)("quantity"))
    End Sub
End Class
