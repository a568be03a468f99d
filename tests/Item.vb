Imports CObject.TestAttributes

''' <summary>
''' The tests' own CObject subclass, written as any caller writes one: a row of the items table.
''' </summary>
Public Class Item
    Inherits CObject.CObject

    ''' <summary>
    ''' Filled only after WatchSaves hooks the save delegates.
    ''' </summary>
    Public ReadOnly Saves As New List(Of String)

    ''' <summary>
    ''' Builds an empty, new object. The key constructors below load the row, and an unknown key
    ''' leaves the object new and empty.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal piKey As Integer)
        MyBase.New(piKey)
    End Sub

    Public Sub New(ByVal psKey As String)
        MyBase.New(psKey)
    End Sub

    ' Written with a capital, as a caller may write the column: CObject keeps fields by lower-cased name.
    Public Overrides ReadOnly Property Key() As String
        Get
            Return "Id"
        End Get
    End Property

    ''' <summary>
    ''' Returns a fresh empty Item, not a copy of this object's fields.
    ''' </summary>
    Public Overrides Function Clone() As CObject.CObject
        Return New Item
    End Function

    ''' <summary>
    ''' All of Item's SQL runs against GFISData, where Database creates the items table.
    ''' </summary>
    Public Overrides ReadOnly Property SourceDataBase() As Connection.SourceDataBase
        Get
            Return Connection.SourceDataBase.GFISData
        End Get
    End Property

    ''' <summary>
    ''' Each {column} placeholder is bound to the matching field or replaced by NULL when the field
    ''' is absent. The id placeholder therefore needs a loaded key before an update or delete.
    ''' </summary>
    Protected Overrides Function ProcedureSigniture(ByVal peCommandType As CObject.CommandType) As String
        Select Case peCommandType
            Case CObject.CommandType.SQLInsert
                ' The trailing SELECT @@IDENTITY returns the new row's id, which a save reads back
                ' into Id.
                Return "INSERT INTO items (name, amount, quantity, created, active) VALUES ({name}, {amount}, {quantity}, {created}, {active}); SELECT @@IDENTITY"
            Case CObject.CommandType.SQLUpdate
                Return "UPDATE items SET name = {name}, amount = {amount}, quantity = {quantity}, created = {created}, active = {active} WHERE id = {id}"
            Case CObject.CommandType.SQLDelete
                Return "DELETE FROM items WHERE id = {id}"
            Case Else
                ' Every other command type gets the unfiltered SELECT of all six columns.
                Return "SELECT id, name, amount, quantity, created, active FROM items"
        End Select
    End Function

    ''' <summary>
    ''' Records each BeforeSave and AfterSave call in Saves.
    ''' </summary>
    Public Sub WatchSaves()
        ' BeforeSave records the connection's database name. AfterSave records Id, which the
        ' insert has already filled by then.
        delBeforeSave = Sub(poObject, poTran, poConn) Saves.Add("before " & poConn.Database)
        delAfterSave = Sub(poObject, poTran, poConn) Saves.Add("after " & CType(poObject, Item).Id)
    End Sub

    ''' <summary>
    ''' Id is the identity column. These attributes mark it so that it is never written, and tests
    ''' check them by reflection.
    ''' </summary>
    <DoNotInsert(), DoNotUpdate()>
    Public ReadOnly Property Id() As Long
        Get
            ' Read under the lower-cased "id". CastToLong gives 0 until a load or insert sets it.
            Return CastToLong(GetProperty("id"))
        End Get
    End Property

    <TestColumnName("name"), TestData("Widget")>
    Public Property Name() As String
        Get
            Return CastToString(GetProperty("name"))
        End Get
        Set(ByVal Value As String)
            SetProperty("name", Value)
        End Set
    End Property

    Public Property Amount() As Double
        Get
            ' Stored as Double but bound as Decimal to a DECIMAL column.
            Return CastToDouble(GetProperty("amount"))
        End Get
        Set(ByVal Value As Double)
            SetProperty("amount", Value)
        End Set
    End Property

    Public Property Quantity() As Integer
        Get
            Return CastToInteger(GetProperty("quantity"))
        End Get
        Set(ByVal Value As Integer)
            SetProperty("quantity", Value)
        End Set
    End Property

    Public Property Created() As Date
        Get
            ' Gives CObject.NULL_DATE when no date has been set or loaded.
            Return CastToDate(GetProperty("created"))
        End Get
        Set(ByVal Value As Date)
            SetProperty("created", Value)
        End Set
    End Property

    Public Property Active() As Boolean
        Get
            Return CastToBoolean(GetProperty("active"))
        End Get
        Set(ByVal Value As Boolean)
            SetProperty("active", Value)
        End Set
    End Property
End Class
