Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports System.Environment
Imports System.Configuration
Imports System.Configuration.ConfigurationManager
Imports System.Text.RegularExpressions

''' <summary>
''' Opens and holds one SQL Server connection per instance and runs SQL text over it. The connection
''' string is found by mapping a SourceDataBase value to a name and looking that name up in the
''' configuration's connectionStrings section. Every query method builds its command through the
''' default Command property, so the SQL text is screened by TestForSQLInjection before it runs.
''' GetDataTable and ExecuteScalar close the shared connection when they finish, and GetDataReader
''' closes it when the reader is closed. After any of these, GetConnection must be called again
''' before the instance runs another query.
''' </summary>
<Serializable()> Public Class Connection
 Inherits System.MarshalByRefObject
 Implements IDisposable

#Region " Local Fields "
 Private Const GLOBAL_SETTINGS = ""
 Private Const LOCAL = "LocalHost"
 Private moConn As SqlConnection

#End Region

#Region " Constructors "
 Public Enum SourceDataBase
  NAC
  SCORECARD
  GFISData
  Bulletins
  EYForms
  EYCollect
  PM
  EYProject
  Library
  TRAX
  GSG
  MetaData
  QualityMeasures
  Feeds
  ExpenseAudit
  RM
  APA

End Enum


 Public Sub New()
  MyBase.New()
 End Sub

 ''' <summary>
 ''' Leaves the instance with an open connection. The parameterless constructor leaves moConn as
 ''' Nothing until GetConnection is called.
 ''' </summary>
 Public Sub New(ByVal peDataBase As SourceDataBase)
  Me.New()
  GetConnection(peDataBase)
 End Sub
#End Region

#Region " Public Properties "
 Public ReadOnly Property [Property]() As SqlConnection
  Get
   Return moConn
  End Get
 End Property
#End Region

#Region " Public Class Methods "
 Public Function GetDataTable(ByVal psSQL As String) As DataTable
  Using loCmd As SqlCommand = Me.Command(psSQL)
   Dim loDA As New SqlDataAdapter(loCmd)
   Dim loDT As New DataTable
   loDA.Fill(loDT)
   ' Closes the shared connection once the table is filled.
   loCmd.Connection.Close()
   Return loDT
  End Using
 End Function

 Public Function GetDataReader(ByVal psSQL As String) As SqlDataReader
  Using loCmd As SqlCommand = Me.Command(psSQL)
   ' CloseConnection ties the connection's lifetime to the reader, so closing the reader also
   ' closes moConn.
   Return loCmd.ExecuteReader(CommandBehavior.CloseConnection)
  End Using
 End Function

 Default Public ReadOnly Property Command(ByVal psSQL As String) As SqlCommand
  Get
   Return New SqlCommand(Me.TestForSQLInjection(psSQL), moConn)
  End Get
 End Property

 Public Function ExecuteScalar(ByVal psSQL As String) As Object
  Dim loCmd As SqlCommand = Me.Command(psSQL)
  Dim loResult As Object

  Try
   ' The connection must already be open, because BeginTransaction needs an open connection.
   loCmd.Transaction = loCmd.Connection.BeginTransaction
   loResult = loCmd.ExecuteScalar

   ' If TestMode is unset, the transaction commits. If it is set, CBool converts it, so "True"
   ' rolls the work back and a value that is not boolean throws.
   Dim lbTestMode As Boolean = If(GetEnvironmentVariable("TestMode") IsNot Nothing, CBool(GetEnvironmentVariable("TestMode")), False)

   If lbTestMode Then
    loCmd.Transaction.Rollback()
   Else
    loCmd.Transaction.Commit()
   End If
   loCmd.Connection.Close()
   Return loResult
  Finally
   If Not (loCmd Is Nothing) Then
    loCmd.Dispose()

   End If
  End Try
 End Function

 Public Function TestForSQLInjection(ByVal psSQL As String) As String
  ' Matches "exec" followed by spaces or plus signs and then an sp or xp word, ignoring case. For
  ' example, "EXEC  sp_who" is rejected.
  Dim oRegularExpression As New Regex("exec(\s|\+)+(s|x)p\w+", RegexOptions.IgnoreCase Or RegexOptions.IgnorePatternWhitespace)
  Dim oREComments As New Regex("(\-\-)")

  ' SQL is returned unchanged only when neither pattern matches. Any "--" anywhere, even inside a
  ' string literal, causes a throw.
  If (Not oRegularExpression.Match(psSQL).Success And
         (Not oREComments.Match(psSQL).Success)) Then
   Return psSQL
  Else
   Throw New Exception("SQL Injection attack possible with:" & psSQL)
  End If

 End Function

 Public Function GetConnection(ByVal peSourceDataBase As SourceDataBase) As SqlConnection
  ' Opens the connection immediately, so the query methods can run right after this call.
  moConn = New SqlConnection(GetConnectionString(peSourceDataBase))
  moConn.Open()
  Return moConn
 End Function

 Public ReadOnly Property WebServerName() As String
  Get
   Dim loSettings As New AppSettingsReader()
   Return loSettings.GetValue("WebServerName", GetType(String)).ToString()
  End Get
 End Property

 Public Function GetConnectionString(ByVal peSourceDataBase As SourceDataBase) As String
  ' For example, EYCollect maps to the entry named "EYCOLLECT3". A name missing from the
  ' configuration makes Item return Nothing, so reading ConnectionString throws.
  GetConnectionString = ConnectionStrings.Item(GetDataBaseName(peSourceDataBase)).ConnectionString()
 End Function

 Public Function GetDataBaseName(ByVal peSourceDataBase As SourceDataBase) As String
  Select Case peSourceDataBase
   Case SourceDataBase.NAC
    Return "NAC"
   Case SourceDataBase.SCORECARD
    Return "ScoreCard"
   Case SourceDataBase.GFISData
    Return "GFIS Data"
   Case SourceDataBase.Bulletins
    Return "Bulletins"
   Case SourceDataBase.EYForms
    Return "EYForms"
   Case SourceDataBase.EYCollect
    Return "EYCOLLECT3"
   Case SourceDataBase.PM
    Return "PM"
   Case SourceDataBase.EYProject
    Return "EYProject"
   Case SourceDataBase.Library
    Return "Library"
   Case SourceDataBase.TRAX
    Return "TRAX"
   Case SourceDataBase.GSG
    Return "GSG"
   Case SourceDataBase.MetaData
    Return "MetaData"
   Case SourceDataBase.QualityMeasures
    Return "QualityMeasures"
   Case SourceDataBase.Feeds
    Return "Feeds"
   Case SourceDataBase.ExpenseAudit
    Return "ExpenseAudit"
   Case SourceDataBase.RM
    Return "RM"
   Case SourceDataBase.APA
    Return "APA"
   ' Reached only for a cast value outside the enum, such as CType(99, SourceDataBase).
   Case Else

    Throw New SystemException("Database Name not found")

  End Select
 End Function


#End Region

#Region " IDisposable Interface "
 Public Sub Dispose() Implements System.IDisposable.Dispose

  If Not moConn Is Nothing Then

   Try
    ' Close is repeated until the state is no longer Open.
    While moConn.State = ConnectionState.Open
     moConn.Close()
    End While

   Finally

    ' Clearing the field in Finally lets a second Dispose call skip all the work.
    moConn = Nothing

   End Try
  End If
 End Sub
#End Region

End Class
