Imports System.Data.SqlClient
Imports System.Globalization
Imports CObject.TestAttributes

''' <summary>
''' CObjectTests never calls Database.Start, so every check here runs on objects and commands alone,
''' with no open connection.
''' </summary>
Public Class CObjectTests
    <Fact>
    Public Sub GetProcedureBindsValuesAndNullsTheRest()
        ' Quantity is never set, so the object holds no quantity field, and the name carries an
        ' ampersand that IsHTML, on by default, must encode.
        Dim loItem As New Item With {.Name = "a & b", .Amount = 2.5, .Created = #3/7/2004#, .Active = True}
        Dim loCommand As SqlCommand = loItem.GetProcedure(CObject.CommandType.SQLInsert)
        ' Each {column} placeholder in Item's signature becomes an @column parameter when the
        ' field exists. The unset {quantity} becomes the literal NULL instead. The expected text
        ' is lower case although the signature is written in upper case.
        Assert.Equal("insert into items (name, amount, quantity, created, active) values (@name, @amount, NULL, @created, @active); select @@identity", loCommand.CommandText)
        Assert.Equal("a &amp; b", loCommand.Parameters("@name").Value)
        ' The SqlDbType follows the property's type. String maps to VarChar, Double to Decimal,
        ' Date to DateTime and Boolean to Bit.
        Assert.Equal(SqlDbType.VarChar, loCommand.Parameters("@name").SqlDbType)
        Assert.Equal(SqlDbType.Decimal, loCommand.Parameters("@amount").SqlDbType)
        Assert.Equal(SqlDbType.DateTime, loCommand.Parameters("@created").SqlDbType)
        Assert.Equal(SqlDbType.Bit, loCommand.Parameters("@active").SqlDbType)

        ' With IsHTML off, the same string is bound as written, with no entity encoding.
        loItem.IsHTML = False
        Assert.Equal("a & b", loItem.GetProcedure(CObject.CommandType.SQLInsert).Parameters("@name").Value)
    End Sub

    <Fact>
    Public Sub CastHelpersReadNullsAsDefaultsAndDecodeHtml()
        ' A new object has no fields. Each cast helper turns the missing value into its type's
        ' default, and a missing date into CObject.NULL_DATE.
        Dim loItem As New Item
        Assert.Equal("", loItem.Name)
        Assert.Equal(0, loItem.Id)
        Assert.Equal(0, loItem.Quantity)
        Assert.Equal(0.0, loItem.Amount)
        Assert.False(loItem.Active)
        Assert.Equal(CObject.CObject.NULL_DATE, loItem.Created)

        loItem.Name = "a &amp; b"
        loItem.Quantity = 7
        Assert.Equal("a & b", loItem.Name)
        Assert.Equal(7, loItem.Quantity)
        loItem.IsHTML = False
        Assert.Equal("a &amp; b", loItem.Name)
    End Sub

    <Fact>
    Public Sub DateStringsInEveryFormat()
        Dim loItem As New Item
        ' The Utc kind keeps the Universal row at the same clock time (10:15:30) whatever zone the
        ' test machine is in.
        Dim ldDate As New DateTime(2004, 3, 7, 10, 15, 30, 250, DateTimeKind.Utc)
        Dim loUS As CultureInfo = CultureInfo.CreateSpecificCulture("en-US")
        ' USDateString takes no culture and still gives month/day/year.
        Assert.Equal("3/7/2004", loItem.USDateString(ldDate))
        Dim aoExpected(,) As Object = {
            {CObject.CObject.StringFormat.ShortDate, "3/7/2004"},
            {CObject.CObject.StringFormat.LongDate, "Sunday, March 7, 2004"},
            {CObject.CObject.StringFormat.LongDateShortTime, "Sunday, March 7, 2004 10:15 AM"},
            {CObject.CObject.StringFormat.LongDateLongTime, "Sunday, March 7, 2004 10:15:30 AM"},
            {CObject.CObject.StringFormat.GeneralDateTime, "3/7/2004 10:15 AM"},
            {CObject.CObject.StringFormat.Month, "March 7"},
            {CObject.CObject.StringFormat.Sortable, "2004-03-07T10:15:30"},
            {CObject.CObject.StringFormat.Universal, "Sunday, March 7, 2004 10:15:30 AM"},
            {CObject.CObject.StringFormat.YearMonth, "March 2004"},
            {CObject.CObject.StringFormat.LongTime, "10:15:30 AM"},
            {CObject.CObject.StringFormat.ShortTime, "10:15 AM"}}
        ' Each row pairs a StringFormat with its en-US text, and the culture is passed explicitly,
        ' so the thread culture plays no part here.
        For i As Integer = 0 To aoExpected.GetUpperBound(0)
            Assert.Equal(aoExpected(i, 1), loItem.DateString(ldDate, aoExpected(i, 0), loUS))
        Next
        ' RoundTrip needs no culture. The 250 ms shows as seven fraction digits, and an
        ' Unspecified kind adds no zone suffix.
        Assert.Equal("2004-03-07T10:15:30.2500000", loItem.DateString(New DateTime(2004, 3, 7, 10, 15, 30, 250), CObject.CObject.StringFormat.RoundTrip))

        ' Without a culture argument DateString falls back to the thread culture. The original is
        ' restored in Finally so later tests, which run one at a time, keep it.
        Dim loCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("de-DE")
            Assert.Equal("07.03.2004", loItem.DateString(ldDate))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = loCulture
        End Try
    End Sub

    <Fact>
    Public Sub HTTPSchemaComesFromTheConfig()
        Assert.Equal("http://localhost", New Item().HTTPSchema)
    End Sub

    <Fact>
    Public Sub StateFollowsTheKeyAndTheDeletionMark()
        ' With no "id" field the object counts as new.
        Dim loItem As New Item With {.Name = "new"}
        Assert.Equal(DataState.IsNew, loItem.State)
        ' Adding "id" straight to Properties, under the lower-cased name, is enough to make State
        ' report an existing row.
        loItem.Properties.Add("id", New CData With {.NewValue = 1})
        Assert.Equal(DataState.IsDirty, loItem.State)
        Assert.False(loItem.MarkedForDeletion)
        ' MarkAsDeleted only sets the flag and state; nothing is sent to a database here.
        loItem.MarkAsDeleted()
        Assert.True(loItem.MarkedForDeletion)
        Assert.Equal(DataState.IsDeleted, loItem.State)
    End Sub

    <Fact>
    Public Sub TestAttributesReadBackByReflection()
        ' The attributes are read back by reflection, so they are checked as metadata, not through
        ' any save.
        Dim loName = GetType(Item).GetProperty("Name")
        Assert.Equal("Widget", CType(Attribute.GetCustomAttribute(loName, GetType(TestData)), TestData).TestDataString)
        Assert.Equal("name", CType(Attribute.GetCustomAttribute(loName, GetType(TestColumnName)), TestColumnName).ColumnName)
        Dim loId = GetType(Item).GetProperty("Id")
        Assert.True(Attribute.IsDefined(loId, GetType(DoNotUpdate)))
        Assert.True(Attribute.IsDefined(loId, GetType(DoNotInsert)))
    End Sub
End Class
