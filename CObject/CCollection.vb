Imports System.Reflection
Imports System.Data.SqlClient
Imports System.Data

''' <summary>
''' Loads rows in the constructor by running the template CObject's select command, extended by an
''' optional filter and order, on the connection its SourceDataBase selects. The rows come back
''' either as a plain DataTable when ReturnDataTable is True, or as a CDataTable holding one clone
''' of the template per row. The filtered constructors also expose the first clone as DataObject.
''' The connection is closed once the fill ends.
''' </summary>
Public Class CCollection
    Implements IDisposable

    Private msqlConnection As SqlConnection
    Private moCDataTable As CDataTable
    Private moDataTable As DataTable
    Private moSingleObject As CObject 'Gets filled when only one Item will be returned
    Private moCObject As CObject
    Private mbReturnDataTable As Boolean


    Private disposedValue As Boolean = False        ' To detect redundant calls

#Region " Constructors "
    ''' <summary>
    ''' Unfiltered load. moCDataTable is created here, so CDatatable is an empty list rather than
    ''' Nothing when ReturnDataTable is True. DataObject stays Nothing because MakeSelect is not
    ''' called.
    ''' </summary>
    Public Sub New(ByVal CObject As CObject, Optional ByVal ReturnDataTable As Boolean = False)
        Dim oCon As New ConnectionServer.Connection()
        moCObject = CObject
        msqlConnection = oCon.GetConnection(CObject.SourceDataBase)
        mbReturnDataTable = ReturnDataTable
        moCDataTable = New CDataTable()
        MakeDatatable()
    End Sub

    ' OBJECT is a Where CLause... Without "where"
    Public Sub New(ByVal CObject As CObject, ByVal psFilter As String, Optional ByVal ReturnDataTable As Boolean = False)
        Dim oCon As New ConnectionServer.Connection()
        msqlConnection = oCon.GetConnection(CObject.SourceDataBase)
        mbReturnDataTable = ReturnDataTable
        moCObject = CObject
        ' The filter used is what TestForSQLInjection returns, not psFilter itself. An empty order
        ' string adds no ORDER BY. With ReturnDataTable True, these constructors leave CDatatable
        ' as Nothing.
        MakeSelect(oCon.TestForSQLInjection(psFilter), "")
    End Sub

    ' OBJECT is a Where CLause... Without "where"
    Public Sub New(ByVal CObject As CObject, ByVal psFilter As String, ByVal psOrderBy As String, Optional ByVal ReturnDataTable As Boolean = False)
        Dim oCon As New ConnectionServer.Connection()
        msqlConnection = oCon.GetConnection(CObject.SourceDataBase)
        mbReturnDataTable = ReturnDataTable
        moCObject = CObject
        MakeSelect(oCon.TestForSQLInjection(psFilter), oCon.TestForSQLInjection(psOrderBy))
    End Sub

#End Region

#Region " Property  "
    Public ReadOnly Property CDatatable() As CDataTable
        Get
            CDatatable = moCDataTable
        End Get
    End Property

    Public ReadOnly Property DataTable() As DataTable
        Get
            DataTable = moDataTable
        End Get
    End Property

    Public ReadOnly Property DataObject() As CObject
        Get
            DataObject = moSingleObject
        End Get
    End Property
#End Region

#Region " Private Methodes "
    Private Sub MakeDatatable(Optional ByVal poFilter As String = "", Optional ByVal poOrderBy As String = "")
        Dim oCommand As SqlCommand = GetCommand(poFilter, poOrderBy)
        Dim oAdapter As New SqlDataAdapter(oCommand)
        Dim oTable As New DataTable("Name")
        Dim oData As CData
        ' Allows the select up to 300 seconds, where SqlCommand's default is 30.
        oCommand.CommandTimeout = 300
        Try
            oAdapter.Fill(oTable)
        Finally
            ' Runs after a successful or a failed Fill alike, so loading never leaves the
            ' connection open.
            While (msqlConnection.State <> ConnectionState.Closed)
                msqlConnection.Close()
            End While
        End Try

        If mbReturnDataTable Then
            moDataTable = oTable
        Else
            moCDataTable = New CDataTable()
            'Fill moData with the data...
            For Each oRow As DataRow In oTable.Rows
                ' Each row gets its own clone of the template, so rows share no property state and
                ' the template itself stays unfilled.
                Dim oObject As CObject = moCObject.Clone

                For Each oDCol As DataColumn In oTable.Columns
                    oData = New CData()

                    ' DBNull, numbers, dates and Boolean columns are stored as read. Every other
                    ' value is converted to a string and trimmed, so a char(10) value "ab" padded
                    ' to ten characters becomes "ab". A text value that IsNumeric or IsDate
                    ' accepts, such as "007", takes the first branch and is stored without
                    ' trimming.
                    If (IsDBNull(oRow.Item(oDCol.ColumnName)) Or IsNumeric(oRow.Item(oDCol.ColumnName)) Or IsDate(oRow.Item(oDCol.ColumnName))) Then
                        oData.OldValue = oRow.Item(oDCol.ColumnName)
                    Else
                        If (oDCol.DataType.ToString = "System.Boolean") Then
                            oData.OldValue = oRow.Item(oDCol.ColumnName)
                        Else
                            oData.OldValue = Trim(CStr(oRow.Item(oDCol.ColumnName)))
                        End If
                    End If
                    oData.NewValue = oData.OldValue
                    ' Property names are the lowercased column names, so a column returned as
                    ' Title is stored under "title". GetObjectByKey relies on this by lowercasing
                    ' Key.
                    oObject.SetProperty(oDCol.ColumnName.ToLower, oData.OldValue)
                Next
                moCDataTable.Add(oObject)
            Next
        End If
    End Sub

    Private Function GetCommand(Optional ByVal psFilter As String = "", Optional ByVal psOrderBy As String = "") As SqlCommand
        ' The filter and order are appended as text to the object's select command. Example: base
        ' "SELECT id, title, price, published FROM books", filter "id >= 3" and order "title DESC"
        ' give "... FROM books WHERE  id >= 3 ORDER BY  title DESC".
        Dim oCommand As SqlCommand = moCObject.GetProcedure(CommandType.SQLSelect)

        oCommand.Connection = msqlConnection

        If psFilter.Length <> 0 Or psOrderBy.Length <> 0 Then
            If (psFilter.Length > 0) Then psFilter = psFilter.Insert(0, " ")
            If (psOrderBy.Length > 0) Then psOrderBy = psOrderBy.Insert(0, " ")
        End If

        ' The test looks at the text only. Any " WHERE " already in the command, including one
        ' inside a subquery, makes the filter join with AND instead of opening a new WHERE clause.
        If (psFilter.Length > 0) Then
            'Connect filter with where of AND
            If (InStr(oCommand.CommandText.ToUpper, " WHERE ") = 0) Then
                oCommand.CommandText &= " WHERE " & psFilter
            Else
                oCommand.CommandText &= " AND " & psFilter
            End If
        End If

        If (psOrderBy.Length > 0) Then
            If (InStr(oCommand.CommandText.ToUpper, " ORDER BY ") = 0) Then
                oCommand.CommandText &= " ORDER BY " & psOrderBy
            Else
                ' An existing ORDER BY keeps its keys first, and the given order is added after a
                ' comma as a further sort key.
                oCommand.CommandText &= "," & psOrderBy
            End If
        End If
        GetCommand = oCommand
    End Function

    Private Sub MakeSelect(ByVal psFilter As String, ByVal psOrderBy As String)
        MakeDatatable(psFilter, psOrderBy)
        If mbReturnDataTable Then
        Else
            ' DataObject is the first loaded object. With several matches it is the first in the
            ' given ORDER BY, or in whatever order the select returns when no order is given. No
            ' rows leave it Nothing.
            If moCDataTable.Count = 0 Then
                moSingleObject = Nothing
            ElseIf moCDataTable.Count >= 1 Then
                moSingleObject = CType(moCDataTable(0), CObject)
            End If
        End If
    End Sub

#End Region


#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If

            ' disposedValue makes every Dispose after the first do nothing.
            If msqlConnection.State <> ConnectionState.Closed Then msqlConnection.Close()
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class



#Region " Finding collection class "
''' <summary>
''' Holds the CObjects that CCollection builds, one per row, and saves them together.
''' </summary>
<Serializable()> Public Class CDataTable
    Inherits ArrayList

#Region "Find methodes"

    Public Function GetObjectByKey(ByVal poKey As Object) As CObject
        GetObjectByKey = Nothing
        For Each oObject As CObject In Me
            If oObject.Properties(oObject.Key.ToLower) IsNot Nothing Then
                ' Compares each object's key property, read under its lowercased Key name, with
                ' poKey through Object equality, so a Long key 2 matches a stored Integer 2.
                ' Objects without that property are skipped. The first match is returned, and no
                ' match gives Nothing.
                If oObject.Properties(oObject.Key.ToLower).NewValue = poKey Then
                    GetObjectByKey = oObject
                    Exit For
                End If
            End If
        Next
    End Function

#End Region

    ''' <summary>
    ''' Every item goes into one CTransaction in list order. All of them are written on one
    ''' connection, chosen by the first item's SourceDataBase, and a failure of any item rolls back
    ''' all of them. poConnection is never read.
    ''' </summary>
    Public Sub Save(ByVal poConnection As SqlConnection)
        'Instantiate transaction
        Dim oTransaction As New CTransaction()
        'Add objects to update
        For n As Integer = 0 To Count - 1
            oTransaction.AddObject(CType(Me(n), CObject))
        Next
        oTransaction.Save()
        oTransaction = Nothing
    End Sub

End Class

''' <summary>
''' Pairs a value as loaded (OldValue) with its current value (NewValue). NewValue is the default
''' member, and GetObjectByKey reads it when comparing keys.
''' </summary>
<Serializable(), System.Reflection.DefaultMemberAttribute("NewValue")> Public Class CData
    Private moNewValue As Object
    Private moOldValue As Object

    Public Property NewValue() As Object 'Property "" for collection
        Get
            If IsDBNull(moNewValue) Then Return DBNull.Value
            Return moNewValue
        End Get
        Set(ByVal Value As Object)
            moNewValue = Value
        End Set
    End Property

    Public Property OldValue() As Object
        Get
            If IsDBNull(moOldValue) Then Return DBNull.Value
            Return moOldValue
        End Get
        Set(ByVal Value As Object)
            moOldValue = Value
        End Set
    End Property
End Class

#End Region
