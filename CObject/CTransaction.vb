Option Explicit On
Imports System.Data.SqlClient

''' <summary>
''' Queues CObjects and saves them in queue order on one connection and one transaction. A child
''' transaction runs on the caller's connection and transaction, and leaves commit, rollback and
''' close to the caller.
''' </summary>
Public Class CTransaction
    Private mqueObjectsToSave As Queue
    Private moConn As IDbConnection
    Private moTran As IDbTransaction
    Private mbIsChildTransaction As Boolean = False
    Private mbHasOutPut As Boolean
    Private Sub Init()
        mqueObjectsToSave = New Queue
    End Sub

    ''' <summary>
    ''' Child constructor. Save will neither end the transaction nor close the connection given
    ''' here.
    ''' </summary>
    Sub New(ByVal poTransaction As IDbTransaction, ByVal poConnection As IDbConnection)
        Init()
        moConn = poConnection
        moTran = poTransaction
        mbIsChildTransaction = True
    End Sub
    Sub New()
        Init()
    End Sub

    Public Property HasOutPut() As Boolean
        Get
            Return mbHasOutPut
        End Get
        Set(ByVal Value As Boolean)
            mbHasOutPut = Value
        End Set
    End Property
    Public ReadOnly Property TransactionList() As Queue
        Get
            Return mqueObjectsToSave
        End Get
    End Property

    Public Sub AddObject(ByVal poDataObject As CObject)
        mqueObjectsToSave.Enqueue(poDataObject)
    End Sub


    Public Delegate Sub AfterSaveEventHandler(ByVal poCobject As CObject, ByVal poTransaction As SqlTransaction, ByVal poConnection As SqlConnection)
    Public Event AfterSave As AfterSaveEventHandler
    Public Delegate Sub BeforeSaveEventHandler(ByVal poCObject As CObject, ByVal poTransaction As SqlTransaction, ByVal poConnection As SqlConnection)
    Public Event BeforeSave As BeforeSaveEventHandler

    Public Delegate Sub TransactionOutputEventHandler(ByVal poOutPut As Object)
    Public Event TransactionOutput As TransactionOutputEventHandler


    Private mbTestMode As Boolean = False

    Public Sub Save()
        Dim loCurrentObject As CObject
        Dim loConnectionObject As New ConnectionServer.Connection
        ' An empty queue opens no connection and commits nothing.
        If mqueObjectsToSave.Count = 0 Then
            'nothing happening here
        Else
            ' Peek, not Dequeue, so this object stays queued for the loop. Only the first object
            ' picks the database, and every queued object runs on that connection.
            loCurrentObject = mqueObjectsToSave.Peek
            'Snag the appropriate Database connection from completely assbackwards ConnectionServer
            If moConn Is Nothing Then
                moConn = loConnectionObject.GetConnection(loCurrentObject.SourceDataBase)
            End If
            If moTran Is Nothing Then
                moTran = moConn.BeginTransaction()
            End If
            Try
                While Not mqueObjectsToSave.Count = 0        'Grab all in one pass until its empty
                    loCurrentObject = mqueObjectsToSave.Dequeue
                    ' Taken before BeforeSave runs, so the identity read-back follows the state the
                    ' object had when it was dequeued.
                    Dim lCurrentState As DataState = loCurrentObject.State
                    RaiseEvent BeforeSave(loCurrentObject, moTran, moConn)
                    'Since our commandobjects arent configured by report (klugey solution in the first place,) we have to use the command objects
                    'Not going to use the dataset here, as it becomes unpredictable for stored procedure execute
                    'after we bludgeon the dataset with the stored procedure, every column bound to the dataset will be updated

                    Dim loCommand As SqlCommand = loCurrentObject.GetCommandObj
                    loCommand.Connection = moConn
                    loCommand.Transaction = moTran
                    ' A command with empty text is not run, but BeforeSave and AfterSave are still
                    ' raised for the object.
                    If loCommand.CommandText.Length > 0 Then
                        ' HasOutPut covers every object in the queue. In this branch no identity is
                        ' read back, even for new objects.
                        If HasOutPut Then
                            'If the stored procedure generates an OUTPUT result, capture it in an anonymous object and call back
                            Dim loOutPut As Object = loCommand.ExecuteScalar
                            RaiseEvent TransactionOutput(loOutPut)
                        Else
                            loCommand.ExecuteNonQuery()
                            If lCurrentState = DataState.IsNew Then
                                ' Runs on the same connection and transaction as the insert just
                                ' executed. Once the key is stored, State reports IsDirty, so a later
                                ' save runs the update.
                                loCommand.CommandText = "SELECT @@IDENTITY"
                                loCurrentObject.SetProperty(loCurrentObject.Key, loCommand.ExecuteScalar)
                            End If
                        End If
                    End If

                    RaiseEvent AfterSave(loCurrentObject, moTran, moConn)
                End While
            Catch
                ' A failing object rolls back the whole queue and closes the connection, unless the
                ' transaction is a child's, whose caller does both.
                If Not mbIsChildTransaction Then
                    moTran.Rollback()
                    moConn.Close()
                    moTran = Nothing
                    moConn = Nothing
                End If
                Throw
            End Try
            If Not mbIsChildTransaction Then
                ' Rolls back only when the TestMode environment variable is set and compares equal
                ' to True. Otherwise the transaction is committed.
                If Not System.Environment.GetEnvironmentVariable("TestMode") Is Nothing AndAlso System.Environment.GetEnvironmentVariable("TestMode") = True Then
                    moTran.Rollback()
                Else
                    moTran.Commit()
                End If
                ' Only the transaction that opened the connection closes it.
                If Not (moConn.State = ConnectionState.Closed) Then moConn.Close()
                ' A later Save opens a new connection and transaction.
                moTran = Nothing
                moConn = Nothing
            End If
        End If
    End Sub
End Class
