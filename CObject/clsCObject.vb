Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Web

'==============================================================================================================================
' CObject: Base object for course concept with SQL-based data object
'==============================================================================================================================
<Serializable()> MustInherit Public Class CObject

#Region "Properties"
    ''' <summary>
    ''' Fields are held by lower-cased name, each as a CData whose NewValue is the current value.
    ''' </summary>
    Protected mhtProperties As Hashtable
    Private mbIsDeleted As Boolean
    Private mbIsHTML As Boolean = True
    Protected Delegate Sub AfterSaveHandler(ByVal poObject As CObject, ByVal idbTran As SqlTransaction, ByVal idbConn As SqlConnection)
    Protected Delegate Sub BeforeSaveHandler(ByVal poObject As CObject, ByVal idbTran As SqlTransaction, ByVal idbConn As SqlConnection)
    Protected Delegate Sub TransactionOutputHandler(ByVal poObject As Object)
    Protected delAfterSave As AfterSaveHandler
    Protected delBeforeSave As AfterSaveHandler
    Protected delTransactionOutPut As TransactionOutputHandler
    Private mbTestMode As Boolean = False
#End Region




    ' <summary>
    ' The default constructor is a minimal implementation to ensture that
    ' the hastable is instantiated for every object.
    ' </summary>
    ' <remarks></remarks>
    '-------------------------------------------------------------------------------
    Public Sub New()

        mhtProperties = New Hashtable
    End Sub

    ' <summary>
    ' Supporting shared methods to convert DateTime structure to sql friendly file 
    ' </summary>
    ' <remarks></remarks>
    '-------------------------------------------------------------------------------
    Public ReadOnly Property USCulture() As System.Globalization.CultureInfo
        Get
            ' A new culture object is created on every call.
            Return System.Globalization.CultureInfo.CreateSpecificCulture("en-us")
        End Get
    End Property
    ''' <summary>
    ''' en-us short date, month first, e.g. March 7, 2004 gives "3/7/2004".
    ''' </summary>
    Public Function USDateString(ByVal dtDate As DateTime) As String
        Return dtDate.ToString("d", USCulture)
    End Function
    Public Enum StringFormat
        ShortDate = 0
        LongDate = 1
        LongDateShortTime = 2
        LongDateLongTime = 3
        GeneralDateTime = 4
        Month = 5
        RoundTrip = 6
        Sortable = 7
        Universal = 8
        YearMonth = 9
        LongTime = 10
        ShortTime = 11
    End Enum
    ''' <summary>
    ''' With no culture given, the current thread's culture is used. A format value not listed below
    ''' returns an empty string. E.g. Sortable gives "2004-03-07T00:00:00" in any culture, and
    ''' RoundTrip gives "2004-03-07T00:00:00.0000000".
    ''' </summary>
    Public Function DateString(ByVal dtDate As DateTime, Optional ByVal f As StringFormat = StringFormat.ShortDate, Optional ByVal pCultureInfo As System.Globalization.CultureInfo = Nothing) As String
        Dim sReturnString As String = String.Empty
        'If we werent passed a thread instantiate one, this is provide capability to format strings for a different culture
        'than the server is setup for
        Dim loCultureInfo As System.Globalization.CultureInfo
        If pCultureInfo Is Nothing Then
            loCultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        Else
            loCultureInfo = pCultureInfo
        End If
        Select Case f
            Case StringFormat.GeneralDateTime
                sReturnString = dtDate.ToString("g", loCultureInfo)
            Case StringFormat.LongDate
                sReturnString = dtDate.ToString("D", loCultureInfo)
            Case StringFormat.LongDateLongTime
                sReturnString = dtDate.ToString("F", loCultureInfo)
            Case StringFormat.LongDateShortTime
                sReturnString = dtDate.ToString("f", loCultureInfo)
            Case StringFormat.Month
                sReturnString = dtDate.ToString("m", loCultureInfo)
            Case StringFormat.RoundTrip
                sReturnString = dtDate.ToString("o", loCultureInfo)
            Case StringFormat.ShortDate
                sReturnString = dtDate.ToString("d", loCultureInfo)
            Case StringFormat.Sortable
                sReturnString = dtDate.ToString("s", loCultureInfo)
            Case StringFormat.Universal
                sReturnString = dtDate.ToString("U", loCultureInfo)
            Case StringFormat.YearMonth
                sReturnString = dtDate.ToString("Y", loCultureInfo)
            Case StringFormat.LongTime
                sReturnString = dtDate.ToString("T", loCultureInfo)
            Case StringFormat.ShortTime
                sReturnString = dtDate.ToString("t", loCultureInfo)
        End Select
        Return sReturnString
    End Function
    ' <summary>
    ' Reads HTTPSchema (localhost, secure.domain.com based on Developemnt, Stage, or Production Platform from machine.config appSettings
    ' </summary>
    ' <remarks></remarks>
    '-------------------------------------------------------------------------------
    Public ReadOnly Property HTTPSchema() As String
        Get
            Dim loAppSettings As New System.Configuration.AppSettingsReader
            ' AppSettingsReader throws when the HTTPSchema key is absent.
            Return loAppSettings.GetValue("HTTPSchema", GetType(String)).ToString
        End Get
    End Property


    ' <summary>
    ' Constructor for an INTeger based key CObject
    ' </summary>
    ' <remarks></remarks>
    '-------------------------------------------------------------------------------
    Sub New(ByVal piKey As Integer)
        ' Me.New must run first so the hashtable exists before Clone and Key are used. When no row
        ' matches, the table stays empty and State reports IsNew.
        Me.New()

        Dim loColl As CCollection
        ' Call this CObject's base collection method; won't pass any addt'l focus words
        loColl = New CCollection(Me.Clone(), Me.Key & " = " & piKey.ToString, False)
        If Not loColl.DataObject Is Nothing Then
            ' Get the property Hash from the data object (stuffed w/ all datafields)
            Me.mhtProperties = loColl.DataObject.Properties
        End If
    End Sub

    ' <summary>
    ' Constructor for a String-based key CObject
    ' </summary>
    ' <remarks></remarks>
    '-------------------------------------------------------------------------------
    Sub New(ByVal psKey As String)
        Me.New()

        Dim loColl As CCollection
        ' Call this CObject's base collection method; wont' pass any addt'l focus words

        loColl = New CCollection(Me.Clone(), Me.Key & " = '" & Replace(psKey, "'", "''") & "'", False)
        If Not loColl.DataObject Is Nothing Then
            ' Get the property Hash from the data object (stuffed w/ all datafields)
            mhtProperties = loColl.DataObject.Properties
        End If
    End Sub


    Public MustOverride ReadOnly Property Key() As String

    Public Overridable Sub Refresh()
        Dim loColl As CCollection
        ' The key field must already be present. String keys are quoted with doubled apostrophes,
        ' other keys use ToString.
        Dim loKeyValue As Object = CType(Properties.Item(Me.Key.ToLower), CData).NewValue
        Dim lsKeyValue As String
        If TypeOf loKeyValue Is String Then
            lsKeyValue = "'" & Replace(CStr(loKeyValue), "'", "''") & "'"
        Else
            lsKeyValue = loKeyValue.ToString
        End If
        loColl = New CCollection(Me.Clone(), Me.Key & " = " & lsKeyValue, False)
        If Not loColl.DataObject Is Nothing Then
            ' Get the property Hash from the data object (stuffed w/ all datafields)
            Me.mhtProperties = loColl.DataObject.Properties
        Else
            ' When no row matches, the table is emptied and State reports IsNew, as after loading
            ' a key that no row has.
            mhtProperties = New Hashtable
        End If
    End Sub
    '--------------------------------------------------------------------------------
    'Allow the CObject to turn off HTML String First/ Second RTM Bug 
    '--------------------------------------------------------------------------------
    Public Property IsHTML() As Boolean
        Get
            Return mbIsHTML
        End Get
        Set(ByVal Value As Boolean)
            mbIsHTML = Value
        End Set
    End Property

    Public Function GetProcedure(ByVal peCommandType As CommandType) As SqlCommand
        Dim loCommand As New SqlCommand
        Dim sProc As String = ProcedureSigniture(peCommandType)
        Dim sKey As String
        Dim oParam As SqlParameter
        For Each sKey In Properties.Keys
            ' The match is against the lower-cased signature, so only lower-case keys, as
            ' SetProperty stores them, can match.
            If sProc.ToLower.IndexOf("{" & sKey & "}") >= 0 Then
                'The field in question is not allowed to be passed, delete the entry from the signature. 
                If Not IsDBNull(Properties(sKey.ToLower).NewValue) Then
                    oParam = loCommand.CreateParameter
                    oParam.ParameterName = "@" & sKey.Replace(" ", "_").Replace("[", "").Replace("]", "")
                    oParam.Value = HTMLEnCode(CType(Properties(sKey.ToLower).NewValue, String))

                    Select Case Properties(sKey.ToLower).NewValue.GetType.FullName
                        Case "System.String"
                            oParam.SqlDbType = SqlDbType.VarChar
                            'Possible overload of CR conditionals for infinite text fields????
                        Case "System.DateTime"
                            oParam.SqlDbType = SqlDbType.DateTime
                        Case "System.Boolean"
                            oParam.SqlDbType = SqlDbType.Bit
                        Case "System.Double"
                            oParam.SqlDbType = SqlDbType.Decimal
                            ' The number itself, as its text may take exponent form (1E-05), which no decimal reads.
                            oParam.Value = Properties(sKey.ToLower).NewValue
                        Case "System.Int32"
                            oParam.SqlDbType = SqlDbType.Int
                    End Select
                    loCommand.Parameters.Add(oParam)
                    ' Each replacement lower-cases the whole command text.
                    sProc = sProc.ToLower.Replace("{" & sKey & "}", "@" & sKey.Replace(" ", "_").Replace("[", "").Replace("]", ""))
                End If
            End If
        Next
        'Cover our tracks, nukes all null fields and unwired dataset entries that have made it this far
        Do While sProc.IndexOf("{") > -1
            ' Each pass replaces every occurrence of the first leftover placeholder with NULL.
            ' Every '{' must have a '}' after it.
            Dim liStart As Integer = sProc.IndexOf("{")
            Dim liEnd As Integer = sProc.IndexOf("}") + 1
            Dim lsToReplace As String = sProc.Substring(liStart, liEnd - liStart)
            'Cover the nulls case.
            sProc = sProc.Replace(lsToReplace, "NULL")
        Loop
        loCommand.CommandText = sProc
        Return loCommand
    End Function

    '--------------------------------------------------------------------------------
    'THIS METHOD IS DEPRECATED AS Of 12.02.2002, Use GetProcedure instead.
    '--------------------------------------------------------------------------------
    <Obsolete("Stop using this!Use GetProcedure instead.", True)> _
    Public Function GetProcedureText(ByVal peCommandType As CommandType) As String
        ' Obsolete as an error, so no caller can compile against it. GetProcedure replaces it.
        Dim sStatement As String = ProcedureSigniture(peCommandType)
        Dim sKey As String
        Dim oValue As Object
        For Each sKey In Properties.Keys
            If Not IsDBNull(Properties(sKey.ToLower).NewValue) Then
                Select Case Properties(sKey.ToLower).NewValue.GetType.FullName
                    Case "System.String"
                        oValue = "'" & Replace(Properties(sKey.ToLower).NewValue.ToString(), "'", "''") & "'"
                        '*** Cant Put 1's and 0's
                    Case "System.DateTime"
                        oValue = "'" & USDateString(CType(Properties(sKey.ToLower).NewValue, Date)) & "'"
                    Case "System.Boolean"
                        oValue = CType(Properties(sKey.ToLower).NewValue, Integer)
                    Case Else
                        oValue = Properties(sKey.ToLower).NewValue
                End Select
            Else
                oValue = "NULL"
            End If
            sStatement = sStatement.Replace("{" & sKey & "}", oValue)
        Next
        Dim asParts() As String
        Dim i As Integer
        Dim lsPart As String
        asParts = sStatement.Split(New Char() {"{"c})
        sStatement = ""
        For i = asParts.GetLowerBound(0) To asParts.GetUpperBound(0)
            If InStr(asParts(i), "}") Then
                lsPart = Mid(asParts(i), InStr(asParts(i), "}") + 1)
                lsPart = "NULL" & lsPart
            Else
                lsPart = asParts(i)
            End If
            sStatement = sStatement & lsPart
        Next
        oValue = Nothing
        Return sStatement
    End Function

    Public Sub MarkAsDeleted()
        mbIsDeleted = True
    End Sub

    Public ReadOnly Property MarkedForDeletion() As Boolean
        Get
            Return mbIsDeleted
        End Get
    End Property


    Protected Friend Function GetCommandObj() As SqlCommand
        ' Picks the signature that matches the state: insert, update or delete.
        Select Case State
            Case DataState.IsNew
                Return GetProcedure(CommandType.SQLInsert)
            Case DataState.IsDirty
                Return GetProcedure(CommandType.SQLUpdate)
            Case DataState.IsDeleted
                Return GetProcedure(CommandType.SQLDelete)
            Case Else
                Throw New SystemException("GetCommand has Unknown Datastate")
        End Select
    End Function

#Region "Delta object"

    ' <summary>
    ' Property hashtable that contains all the CDATA values
    ' </summary>
    Public Property Properties() As Hashtable
        Get
            Properties = mhtProperties
        End Get
        Set(ByVal Value As Hashtable)
            mhtProperties = Value
        End Set
    End Property

    ''' <summary>
    ''' Keys are lower-cased. Only NewValue is set, and any earlier value in the CData is left
    ''' alone.
    ''' </summary>
    Protected Friend Sub SetProperty(ByVal psProperty As String, ByVal poValue As Object)

        ' Create the new field if it hasn't been set yet.  Note that we
        ' are not changing the "old" value for the data field here,
        ' just creating a new delta object
        If Not mhtProperties.ContainsKey(psProperty.ToLower) Then
            mhtProperties.Add(psProperty.ToLower, New CData)
        End If
        ' Set this new value as the "NewValue" part of this CData object

        mhtProperties.Item(psProperty.ToLower).NewValue = poValue

    End Sub

    ''' <summary>
    ''' Returns Nothing for an absent field, which differs from a stored DBNull.
    ''' </summary>
    Protected Friend Function GetProperty(ByVal psProperty As String) As Object

        If mhtProperties.ContainsKey(psProperty.ToLower) Then
            Return mhtProperties.Item(psProperty.ToLower).NewValue
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Deleted takes precedence, and a missing key field means new. Otherwise the object is dirty,
    ''' so IsUnchanged is never returned and every save of a loaded object runs the update.
    ''' </summary>
    Public ReadOnly Property State() As DataState
        Get
            ' Unchanged or Dirty?
            State = DataState.IsDirty
            ' Deleted?
            If mbIsDeleted Then
                State = DataState.IsDeleted
            ' New?
            ElseIf Not Properties.ContainsKey(Key.ToLower) Then
                State = DataState.IsNew
            End If

        End Get
    End Property

#End Region

#Region "Data type casts"

    ''' <summary>
    ''' Nothing and DBNull both come back as "". Other values are HTML-decoded when IsHTML is set.
    ''' </summary>
    Protected Function CastToString(ByVal poValue As Object) As String
        ' null values?
        If poValue Is Nothing Then Return ""
        If IsDBNull(poValue) Then Return ""
        Return HTMLDeCode(CStr(poValue))
    End Function
    ' <summary>
    ' HTML Decode/decodes based on the IsHTML Flag which gets around the shared module requirement
    ' </summary>
    ' <remarks>
    ' Add a property to disable string parsing for legacy content ,manual disable/enable
    '
    ' </remarks>
    Protected Function HTMLDeCode(ByVal ps As String) As String
        ' Writes through GetProcedure encode and reads through CastToString decode under this same
        ' flag. Both directions must agree for text to round-trip.
        If IsHTML Then
            ' convert special characters into HTML encoded,
            ' By pass add HTML encoding by set the CObject IsHTML Property to false
            ' Specfically used when inserting content into the system database.
            Dim loHTTPApp As New HttpApplication
            Return loHTTPApp.Server.HtmlDecode(ps)
        Else
            Return ps
        End If
    End Function
    ' <summary>
    ' HTML Encode/ encodes based on the IsHTML Flag which gets around the shared module requirement
    ' </summary>
    ' <remarks></remarks>
    Protected Function HTMLEnCode(ByVal ps As String) As String
        If IsHTML Then
            ' convert special characters into HTML encoded,
            ' By pass add HTML encoding by set the CObject IsHTML Property to false
            ' Specfically used when inserting content into the system database.
            Dim loHTTPApp As New HttpApplication
            Return loHTTPApp.Server.HtmlEncode(ps)
        Else
            Return ps
        End If
    End Function
    ''' <summary>
    ''' Nothing and DBNull read as 0, the same as a stored zero. The other numeric casts do the
    ''' same.
    ''' </summary>
    Protected Function CastToLong(ByVal poValue As Object) As Long
        ' null values?
        If poValue Is Nothing Then Return 0
        If IsDBNull(poValue) Then Return 0
        Return CType(poValue, Long)
    End Function

    Protected Function CastToInteger(ByVal poValue As Object) As Integer
        ' null values?
        If poValue Is Nothing Then Return 0
        If IsDBNull(poValue) Then Return 0
        Return CType(poValue, Integer)
    End Function

    Protected Function CastToDate(ByVal poValue As Object) As Date
        ' null values?
        If poValue Is Nothing Then Return NULL_DATE
        If IsDBNull(poValue) Then Return NULL_DATE
        Return CType(poValue, Date)
    End Function

    ''' <summary>
    ''' Null dates read as 1/1/1900, the same as a stored 1/1/1900.
    ''' </summary>
    Public Const NULL_DATE As DateTime = #1/1/1900#

    Protected Function CastToBoolean(ByVal poValue As Object) As Boolean
        ' null values?
        If poValue Is Nothing Then Return False
        If IsDBNull(poValue) Then Return False
        Return CType(poValue, Boolean)
    End Function

    Protected Function CastToDouble(ByVal poValue As Object) As Double
        ' null values?
        If poValue Is Nothing Then Return 0
        If IsDBNull(poValue) Then Return 0
        Return CType(poValue, Double)
    End Function

#End Region


    Public MustOverride Function Clone() As CObject
    ''' <summary>
    ''' Returns the Exec text for the command type, with {field} placeholders named after the
    ''' lower-cased property keys.
    ''' </summary>
    <System.ComponentModel.Description("Return Exec dbo.ProcName {Field1},{Field2},...")> _
    Protected Friend MustOverride Function ProcedureSigniture(ByVal peCommandType As CommandType) As String
    Public MustOverride ReadOnly Property SourceDataBase() As ConnectionServer.Connection.SourceDataBase

    ' <summary>
    ' Calls the CTransaction Object.  Saves a signle record.
    ' </summary>
    ' <remarks></remarks>
    '-------------------------------------------------------------------------------
    Public Overridable Sub Save()
        ' A standalone transaction: it opens its own connection, commits or rolls back, and
        ' closes. The handlers pass each event on to the delegates the subclass sets.
        Dim loTran As New CTransaction

        ' Save a single object
        AddHandler loTran.AfterSave, AddressOf OnAfterSave
        AddHandler loTran.TransactionOutput, AddressOf OnTransactionOutPut
        AddHandler loTran.BeforeSave, AddressOf OnBeforeSave
        loTran.AddObject(Me)
        loTran.Save()
    End Sub
    ' <summary>
    ' Calls the subclass based on the  delegate passed from the CTransaction
    ' </summary>
    ' <remarks></remarks>
    Private Sub OnAfterSave(ByVal poObj As CObject, ByVal pdbTran As SqlTransaction, ByVal pdbConn As SqlConnection)
        If Not delAfterSave Is Nothing Then delAfterSave.Invoke(poObj, pdbTran, pdbConn)
    End Sub

    Private Sub OnBeforeSave(ByVal poObj As CObject, ByVal pdbTran As SqlTransaction, ByVal pdbConn As SqlConnection)
        If Not delBeforeSave Is Nothing Then delBeforeSave.Invoke(poObj, pdbTran, pdbConn)
    End Sub

    Private Sub OnTransactionOutPut(ByVal poObject As Object)
        If Not delTransactionOutPut Is Nothing Then delTransactionOutPut.Invoke(poObject)
    End Sub
    '-----------------------------------------------------------------------------------
    'Enables the Transaction to engage in test mode thereby not physically persisting data
    '-----------------------------------------------------------------------------------
    Public Property TestMode() As Boolean
        Get
            Return mbTestMode
        End Get
        Set(ByVal Value As Boolean)
            mbTestMode = Value
        End Set
    End Property

    '------------------------------------------------------------------------------------
    'Queue Item to be deleted and call the transaction object
    '------------------------------------------------------------------------------------
    Public Sub Delete()
        ' Marked first so State is IsDeleted when the command is built. TransactionOutput is not
        ' wired here, so delTransactionOutPut is not called on delete.
        MarkAsDeleted()
        Dim loTran As New CTransaction
        loTran.AddObject(Me)
        AddHandler loTran.AfterSave, AddressOf OnAfterSave
        AddHandler loTran.BeforeSave, AddressOf OnBeforeSave
        loTran.Save()
    End Sub

End Class

<Serializable()> Public Enum CommandType
    SQLSelect
    SQLInsert
    SQLUpdate
    SQLDelete
End Enum

''' <summary>
''' State never returns IsUnchanged.
''' </summary>
<Serializable()> Public Enum DataState
    IsUnchanged
    IsNew
    IsDirty
    IsDeleted
End Enum

Namespace TestAttributes
#Region "CObject Attributes"

    ' <summary>
    ' Enables the developer to inject test data into thier Test
    ' </summary>
    ' <remarks></remarks>
    Public Class TestData
        Inherits Attribute
        Private msTestData As String
        ''' <summary>
        ''' Holds the test data string given to the attribute.
        ''' </summary>
        Public Sub New(ByVal psTestData As String)
            msTestData = psTestData
        End Sub

        Public Property TestDataString() As String
            Get
                Return msTestData
            End Get
            Set(ByVal Value As String)
                msTestData = Value
            End Set
        End Property

    End Class


    Public Class DoNotUpdate
        Inherits Attribute
    End Class
    Public Class DoNotInsert
        Inherits Attribute
    End Class

    Public Class TestColumnName
        Inherits Attribute
        Private msColumnName As String
        ''' <summary>
        ''' Holds the column name given to the attribute.
        ''' </summary>
        Public Sub New(ByVal psString As String)
            msColumnName = psString
        End Sub
        Public Property ColumnName() As String
            Get
                Return msColumnName
            End Get
            Set(ByVal Value As String)
                msColumnName = Value
            End Set
        End Property
    End Class
#End Region
End Namespace
