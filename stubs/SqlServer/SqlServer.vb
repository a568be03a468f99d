'==============================================================================================================================
' SqlServer: a STAND-IN for Microsoft SQL Server, which can't be had where these libraries are built and tested. It speaks
' the part of SQL Server's TDS protocol that System.Data.SqlClient uses for them (prelogin, login with any user and
' password, SQL batches, sp_executesql calls with their parameters, begin / commit / rollback requests) and hands the SQL
' to SQLite: one .db file per database name in its data folder, one SQLite connection per client connection, each client
' on a thread of its own. The one translation: @@IDENTITY becomes last_insert_rowid().
'==============================================================================================================================
Public Module Program
    ' mono SqlServer.exe [port] [data folder]
    Public Sub Main(ByVal args() As String)
        Dim liPort As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        Dim lsFolder As String = Path.GetFullPath(If(args.Length > 1, args(1), "data"))
        Server.Start(liPort, lsFolder)
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & liPort & ", data in " & lsFolder)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

Public Class Server
    Private Const PACKET_SIZE As Integer = 8000
    Private Shared ReadOnly BASE_DATE As New DateTime(1900, 1, 1)
    ' LCID 1033, SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly COLLATION() As Byte = {9, 4, &HD0, 0, &H34}
    ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
    Private Shared ReadOnly PRELOGIN_REPLY() As Byte = {0, 0, &H1A, 0, 6, 1, 0, &H20, 0, 1, 2, 0, &H21, 0, 1, 3, 0, &H22, 0, 0,
        4, 0, &H22, 0, 1, &HFF, &HB, 0, &HB, &HB8, 0, 0, 2, 0, 0}

    Private ReadOnly moClient As TcpClient
    Private ReadOnly msFolder As String
    Private moStream As NetworkStream
    Private moDb As SqliteConnection
    Private mlTransaction As Long

    Private Sub New(ByVal poClient As TcpClient, ByVal psFolder As String)
        moClient = poClient
        msFolder = psFolder
    End Sub

    ''' <summary>
    ''' Listens on 127.0.0.1 at the port until the process ends; the .db files go into the folder.
    ''' </summary>
    Public Shared Sub Start(ByVal piPort As Integer, ByVal psFolder As String)
        Directory.CreateDirectory(psFolder)
        Dim loListener As New TcpListener(IPAddress.Loopback, piPort)
        loListener.Start()
        Background(Sub()
                       Do
                           Dim loServer As New Server(loListener.AcceptTcpClient(), psFolder)
                           Background(AddressOf loServer.Serve)
                       Loop
                   End Sub)
    End Sub

    Private Shared Sub Background(ByVal poWork As ThreadStart)
        Dim loThread As New Thread(poWork)
        loThread.IsBackground = True
        loThread.Start()
    End Sub

    Private Sub Serve()
        moStream = moClient.GetStream()
        Try
            Dim lyType As Byte
            Dim abMessage() As Byte = ReadMessage(lyType)
            While abMessage IsNot Nothing
                ' SQL_BATCH, RPC and transaction requests start with ALL_HEADERS, whose first DWORD is its length.
                Dim liStart As Integer = If(abMessage.Length >= 4, BitConverter.ToInt32(abMessage, 0), 0)
                Select Case lyType
                    Case &H12
                        Send(PRELOGIN_REPLY)
                    Case &H10
                        Reply(Sub(poOut) Login(poOut, abMessage))
                    Case &H1
                        Reply(Sub(poOut) Execute(poOut, Encoding.Unicode.GetString(abMessage, liStart, abMessage.Length - liStart), New List(Of SqliteParameter)))
                    Case &H3
                        Reply(Sub(poOut) Rpc(poOut, abMessage, liStart + 6))
                    Case &HE
                        Reply(Sub(poOut) Transaction(poOut, BitConverter.ToUInt16(abMessage, liStart)))
                End Select
                abMessage = ReadMessage(lyType)
            End While
        Catch ex As IOException
            ' The client dropped the connection.
        Finally
            If moDb IsNot Nothing Then moDb.Dispose()
            moClient.Close()
        End Try
    End Sub

    ' Joins a client message's packets; Nothing when the client has closed the connection.
    Private Function ReadMessage(ByRef pyType As Byte) As Byte()
        Dim loMessage As New MemoryStream
        Dim abHeader(7) As Byte
        Do
            If Not ReadExact(abHeader) Then Return Nothing
            pyType = abHeader(0)
            Dim abData(abHeader(2) * 256 + abHeader(3) - 9) As Byte
            If Not ReadExact(abData) Then Return Nothing
            loMessage.Write(abData, 0, abData.Length)
        Loop Until (abHeader(1) And 1) = 1
        Return loMessage.ToArray()
    End Function

    Private Function ReadExact(ByVal pab() As Byte) As Boolean
        Dim liRead As Integer = 0
        While liRead < pab.Length
            Dim liCount As Integer = moStream.Read(pab, liRead, pab.Length - liRead)
            If liCount = 0 Then Return False
            liRead += liCount
        End While
        Return True
    End Function

    Private Sub Send(ByVal pab() As Byte)
        Dim liOffset As Integer = 0
        Dim lyPacket As Byte = 1
        Dim lbLast As Boolean
        Do
            Dim liLength As Integer = Math.Min(PACKET_SIZE - 8, pab.Length - liOffset)
            lbLast = liOffset + liLength = pab.Length
            moStream.Write(New Byte() {4, If(lbLast, 1, 0), (liLength + 8) >> 8, (liLength + 8) And 255, 0, 0, lyPacket, 0}, 0, 8)
            moStream.Write(pab, liOffset, liLength)
            liOffset += liLength
            lyPacket = (lyPacket + 1) Mod 256
        Loop Until lbLast
    End Sub

    ' Runs a request into a reply; any failure, such as SQLite's errors, goes back as an SQL error, which the client
    ' raises as SqlException with SQLite's message, and the connection stays usable.
    Private Sub Reply(ByVal poWork As Action(Of BinaryWriter))
        Dim loOut As New BinaryWriter(New MemoryStream)
        Try
            poWork(loOut)
        Catch ex As Exception
            loOut = New BinaryWriter(New MemoryStream)
            Dim abMessage() As Byte = Encoding.Unicode.GetBytes(Regex.Replace(ex.Message, "^SQLite error\r?\n", ""))
            loOut.Write(CByte(&HAA))
            loOut.Write(CUShort(abMessage.Length + 14))
            ' Every failure is reported as error number 50000 with severity 16. SQL Server sends
            ' the number and severity that belong to each error, so code that checks
            ' SqlException.Number sees only 50000 here.
            loOut.Write(50000)
            loOut.Write(New Byte() {1, 16})
            loOut.Write(CUShort(abMessage.Length / 2))
            loOut.Write(abMessage)
            loOut.Write(New Byte() {0, 0})
            loOut.Write(0)
            Done(loOut, 2, 0)
        End Try
        Send(CType(loOut.BaseStream, MemoryStream).ToArray())
    End Sub

    ' LOGIN7: the database name is the (offset, length) pair at bytes 68 and 70.
    Private Sub Login(ByVal poOut As BinaryWriter, ByVal pab() As Byte)
        Dim lsDataBase As String = Encoding.Unicode.GetString(pab, BitConverter.ToUInt16(pab, 68), BitConverter.ToUInt16(pab, 70) * 2)
        ' Each client connection gets its own SQLite connection to the same file. SQLite locks the
        ' whole file for writing, so a write waits at most five seconds while another connection
        ' holds an open write transaction and then fails. SQL Server locks rows and waits up to
        ' the command timeout.
        moDb = New SqliteConnection("Data Source=" & Path.Combine(msFolder, lsDataBase & ".db") & ";Journal Mode=WAL;Default Timeout=5")
        moDb.Open()
        poOut.Write(New Byte() {&HE3, 8, 0, 7, 5})
        poOut.Write(COLLATION)
        poOut.Write(CByte(0))
        poOut.Write(CByte(&HAD))
        poOut.Write(CUShort(10 + 2 * "SqlServer".Length))
        poOut.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteBVarChar(poOut, "SqlServer")
        poOut.Write(New Byte() {&HB, 0, &HB, &HB8})
        Done(poOut, 0, 0)
    End Sub

    ' sp_executesql: @stmt, @params (unused: SQLite binds the @names itself), then the named values.
    Private Sub Rpc(ByVal poOut As BinaryWriter, ByVal pab() As Byte, ByVal piPos As Integer)
        Dim loValues As New List(Of SqliteParameter)
        While piPos < pab.Length
            Dim lsName As String = Encoding.Unicode.GetString(pab, piPos + 1, pab(piPos) * 2)
            piPos += 1 + pab(piPos) * 2
            Dim lyStatus As Byte = pab(piPos)
            piPos += 1
            Dim loValue As Object = ReadValue(pab, piPos)
            loValues.Add(New SqliteParameter(lsName, If((lyStatus And 2) = 0 AndAlso loValue IsNot Nothing, loValue, DBNull.Value)))
        End While
        ' Any RPC request is run as sp_executesql, and the procedure it names is not checked. SQL
        ' Server runs the procedure the request names.
        Execute(poOut, CStr(loValues(0).Value), loValues.GetRange(2, loValues.Count - 2))
    End Sub

    ' One parameter's TYPE_INFO and value as SqlClient sends them; Nothing for NULL.
    Private Shared Function ReadValue(ByVal pab() As Byte, ByRef piPos As Integer) As Object
        Dim lyType As Byte = pab(piPos)
        Select Case lyType
            Case &HA7, &HE7
                ' VarChar (code page 1252) or NVarChar: max length, collation, then a u16 length or, for max length
                ' FFFF, a u64 total and chunks.
                Dim lbChunked As Boolean = BitConverter.ToUInt16(pab, piPos + 1) = &HFFFF
                Dim loData As New MemoryStream
                piPos += 8
                If lbChunked Then
                    If BitConverter.ToInt64(pab, piPos) = -1 Then
                        piPos += 8
                        Return Nothing
                    End If
                    piPos += 8
                    Dim liChunk As Integer = BitConverter.ToInt32(pab, piPos)
                    While liChunk > 0
                        loData.Write(pab, piPos + 4, liChunk)
                        piPos += 4 + liChunk
                        liChunk = BitConverter.ToInt32(pab, piPos)
                    End While
                    piPos += 4
                Else
                    Dim liLength As Integer = BitConverter.ToUInt16(pab, piPos)
                    piPos += 2
                    If liLength = &HFFFF Then Return Nothing
                    loData.Write(pab, piPos, liLength)
                    piPos += liLength
                End If
                Return If(lyType = &HE7, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(loData.ToArray())
            Case &H63
                ' NText: max length (u32), collation, u32 length, UCS-2.
                Dim liLength As Integer = BitConverter.ToInt32(pab, piPos + 10)
                piPos += 14
                If liLength < 0 Then Return Nothing
                piPos += liLength
                Return Encoding.Unicode.GetString(pab, piPos - liLength, liLength)
            Case &H26, &H68, &H6F, &H6A, &H6C
                ' IntN, BitN, DateTimeN: max length; DecimalN, NumericN: max length, precision, scale. Then a length
                ' byte (0 = NULL) and the value.
                Dim lyScale As Byte = pab(piPos + 3)
                piPos += If(lyType = &H6A OrElse lyType = &H6C, 4, 2)
                Dim liLength As Integer = pab(piPos)
                Dim liAt As Integer = piPos + 1
                piPos += 1 + liLength
                If liLength = 0 Then Return Nothing
                Select Case lyType
                    Case &H26
                        Return If(liLength = 8, BitConverter.ToInt64(pab, liAt), If(liLength = 4, BitConverter.ToInt32(pab, liAt),
                            If(liLength = 2, BitConverter.ToInt16(pab, liAt), pab(liAt))))
                    Case &H68
                        Return pab(liAt) <> 0
                    Case &H6F
                        ' Days since 1900-01-01, then 1/300 seconds.
                        Return BASE_DATE.AddDays(BitConverter.ToInt32(pab, liAt)).AddTicks(CLng(BitConverter.ToUInt32(pab, liAt + 4) * 100000L / 3))
                    Case Else
                        ' Sign byte (1 = positive), then the little-endian magnitude.
                        Dim abMagnitude(11) As Byte
                        Array.Copy(pab, liAt + 1, abMagnitude, 0, Math.Min(12, liLength - 1))
                        Return New Decimal(BitConverter.ToInt32(abMagnitude, 0), BitConverter.ToInt32(abMagnitude, 4), BitConverter.ToInt32(abMagnitude, 8), pab(liAt) = 0, lyScale)
                End Select
            Case Else
                ' Parameters of TDS types not listed above, float among them, fail here, while SQL
                ' Server accepts them.
                Throw New NotSupportedException("The SQL Server stand-in does not take parameters of TDS type 0x" & lyType.ToString("X2"))
        End Select
    End Function

    Private Sub Execute(ByVal poOut As BinaryWriter, ByVal psSql As String, ByVal poParameters As List(Of SqliteParameter))
        Using loCommand As New SqliteCommand(Regex.Replace(psSql, "@@IDENTITY", "last_insert_rowid()", RegexOptions.IgnoreCase), moDb)
            loCommand.Parameters.AddRange(poParameters.ToArray())
            Using loReader As SqliteDataReader = loCommand.ExecuteReader()
                Do
                    If loReader.FieldCount > 0 Then WriteResult(poOut, loReader)
                Loop While loReader.NextResult()
                ' SQLite's count is stale after DDL, which SQL Server answers with no count.
                If loReader.RecordsAffected < 0 OrElse Regex.IsMatch(psSql, "^\s*(CREATE|DROP|ALTER)\b", RegexOptions.IgnoreCase) Then
                    Done(poOut, 0, 0)
                Else
                    Done(poOut, &H10, loReader.RecordsAffected)
                End If
            End Using
        End Using
    End Sub

    ' A result set: the column types follow the values SQLite gives, so all rows are read before the metadata is written.
    Private Shared Sub WriteResult(ByVal poOut As BinaryWriter, ByVal poReader As SqliteDataReader)
        Dim liCount As Integer = poReader.FieldCount
        Dim loRows As New List(Of Object())
        While poReader.Read()
            Dim aoRow(liCount - 1) As Object
            poReader.GetValues(aoRow)
            loRows.Add(aoRow)
        End While
        Dim aeTypes(liCount - 1) As TypeCode
        Dim ayScales(liCount - 1) As Byte
        poOut.Write(CByte(&H81))
        poOut.Write(CUShort(liCount))
        For i As Integer = 0 To liCount - 1
            Dim liColumn As Integer = i
            Dim loValues As List(Of Object) = loRows.Select(Function(aoRow) aoRow(liColumn)).Where(Function(o) Not IsDBNull(o)).ToList()
            ' The type comes from the first non-NULL value, not from the declared column. A column
            ' whose values SQLite returns as integers goes out as bigint, and as float when they
            ' are reals, so the same column can change type between queries. An all-NULL column
            ' goes out as nvarchar. Decimal columns get precision 38 and the largest scale among
            ' their values.
            aeTypes(i) = If(loValues.Count > 0, Type.GetTypeCode(loValues(0).GetType()), TypeCode.String)
            ' UserType, then Flags: nullable
            poOut.Write(0)
            poOut.Write(New Byte() {9, 0})
            Select Case aeTypes(i)
                Case TypeCode.Int64
                    poOut.Write(New Byte() {&H26, 8})
                Case TypeCode.Int32, TypeCode.Int16, TypeCode.Byte
                    aeTypes(i) = TypeCode.Int32
                    poOut.Write(New Byte() {&H26, 4})
                Case TypeCode.Double, TypeCode.Single
                    aeTypes(i) = TypeCode.Double
                    poOut.Write(New Byte() {&H6D, 8})
                Case TypeCode.Boolean
                    poOut.Write(New Byte() {&H68, 1})
                Case TypeCode.DateTime
                    poOut.Write(New Byte() {&H6F, 8})
                Case TypeCode.Decimal
                    ayScales(i) = loValues.Max(Function(o) Decimal.GetBits(CDec(o))(3) >> 16 And 255)
                    poOut.Write(New Byte() {&H6A, 17, 38, ayScales(i)})
                Case Else
                    aeTypes(i) = TypeCode.String
                    poOut.Write(New Byte() {&HE7, &H40, &H1F})
                    poOut.Write(COLLATION)
            End Select
            WriteBVarChar(poOut, Left(poReader.GetName(i), 128))
        Next
        For Each aoRow As Object() In loRows
            poOut.Write(CByte(&HD1))
            For i As Integer = 0 To liCount - 1
                WriteValue(poOut, aeTypes(i), ayScales(i), aoRow(i))
            Next
        Next
        Done(poOut, &H11, loRows.Count)
    End Sub

    Private Shared Sub WriteValue(ByVal poOut As BinaryWriter, ByVal peType As TypeCode, ByVal pyScale As Byte, ByVal poValue As Object)
        If IsDBNull(poValue) Then
            If peType = TypeCode.String Then poOut.Write(UShort.MaxValue) Else poOut.Write(CByte(0))
            Return
        End If
        Select Case peType
            Case TypeCode.Int64
                poOut.Write(CByte(8))
                poOut.Write(Convert.ToInt64(poValue))
            Case TypeCode.Int32
                poOut.Write(CByte(4))
                poOut.Write(Convert.ToInt32(poValue))
            Case TypeCode.Double
                poOut.Write(CByte(8))
                poOut.Write(Convert.ToDouble(poValue))
            Case TypeCode.Boolean
                poOut.Write(CByte(1))
                poOut.Write(Convert.ToBoolean(poValue))
            Case TypeCode.DateTime
                Dim ldValue As DateTime = Convert.ToDateTime(poValue)
                poOut.Write(CByte(8))
                poOut.Write((ldValue.Date - BASE_DATE).Days)
                poOut.Write(CUInt(ldValue.TimeOfDay.Ticks * 3 / 100000))
            Case TypeCode.Decimal
                Dim ldValue As Decimal = Convert.ToDecimal(poValue)
                Dim aiBits() As Integer = Decimal.GetBits(Decimal.Truncate(Math.Abs(ldValue) * CDec(10 ^ pyScale)))
                poOut.Write(New Byte() {17, If(ldValue < 0, 0, 1)})
                poOut.Write(aiBits(0))
                poOut.Write(aiBits(1))
                poOut.Write(aiBits(2))
                poOut.Write(0)
            Case Else
                Dim abText() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(poValue, Globalization.CultureInfo.InvariantCulture))
                poOut.Write(CUShort(abText.Length))
                poOut.Write(abText)
        End Select
    End Sub

    Private Sub Transaction(ByVal poOut As BinaryWriter, ByVal piRequest As Integer)
        ' 5 BEGIN, 7 COMMIT, 8 ROLLBACK; each answered with its ENVCHANGE.
        Select Case piRequest
            Case 5
                Run("BEGIN")
                mlTransaction += 1
                poOut.Write(New Byte() {&HE3, 11, 0, 8, 8})
                poOut.Write(mlTransaction)
                poOut.Write(CByte(0))
            Case 7, 8
                Run(If(piRequest = 7, "COMMIT", "ROLLBACK"))
                poOut.Write(New Byte() {&HE3, 11, 0, piRequest + 2, 0, 8})
                poOut.Write(mlTransaction)
        End Select
        Done(poOut, 0, 0)
    End Sub

    Private Sub Run(ByVal psSql As String)
        Using loCommand As New SqliteCommand(psSql, moDb)
            loCommand.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Sub Done(ByVal poOut As BinaryWriter, ByVal piStatus As Integer, ByVal plCount As Long)
        poOut.Write(CByte(&HFD))
        poOut.Write(CUShort(piStatus))
        poOut.Write(CUShort(0))
        poOut.Write(plCount)
    End Sub

    Private Shared Sub WriteBVarChar(ByVal poOut As BinaryWriter, ByVal ps As String)
        poOut.Write(CByte(ps.Length))
        poOut.Write(Encoding.Unicode.GetBytes(ps))
    End Sub
End Class
