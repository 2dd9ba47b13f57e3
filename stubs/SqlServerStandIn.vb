' A stand-in for SQL Server, for the tests and the example only. It speaks as much TDS 7.4 as
' System.Data.SqlClient needs for Fensavex.DB.SQLAssist and runs every statement on SQLite
' (Mono.Data.Sqlite): each catalog is the file <data folder>/<catalog>.db, made on first use.
' Start: mono SqlServerStandIn.exe <port> <data folder>; it listens on 127.0.0.1 only.
Module SqlServerStandIn
    Private DataFolder As String
    Private ReadOnly Gate As New Object  ' one request runs at a time, server-wide
    Private ReadOnly Sessions As New List(Of Session)
    Private ReadOnly DbIds As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private NextSpid As Integer = 51
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, 0, &H34}

    Sub Main(args As String())
        DataFolder = Directory.CreateDirectory(args(1)).FullName
        DbId("master")
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(0))
        Do
            Dim t As New Thread(AddressOf New Session(listener.AcceptTcpClient()).Serve)
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Function DbId(catalog As String) As Integer
        If Not DbIds.ContainsKey(catalog) Then DbIds(catalog) = DbIds.Count + 1
        Return DbIds(catalog)
    End Function

    Private Class Session
        Public Spid As Integer
        Public Catalog As String = "master"
        Private ReadOnly Client As TcpClient
        Private Db As SqliteConnection
        Private Transaction As Long
        Private DoneToken As Byte  ' DONE for a batch, DONEINPROC inside an RPC
        Private ReadOnly o As New MemoryStream
        Private ReadOnly w As New BinaryWriter(o)

        Public Sub New(c As TcpClient)
            Client = c
        End Sub

        Public Sub Serve()
            Try
                Do
                    Dim type As Byte
                    Dim r As New BinaryReader(New MemoryStream(ReadMessage(type)), Encoding.Unicode)
                    SyncLock Gate
                        Handle(type, r)
                        Send()
                    End SyncLock
                Loop
            Catch
                ' the client left, or its session was killed
            Finally
                SyncLock Gate
                    Close()
                End SyncLock
            End Try
        End Sub

        Public Sub Close()
            Sessions.Remove(Me)
            If Db IsNot Nothing Then Db.Dispose()  ' drops an open transaction
            Client.Close()
        End Sub

        Private Function ReadMessage(ByRef type As Byte) As Byte()
            Dim msg As New MemoryStream
            Dim head(7) As Byte
            Do
                ReadFull(head)
                type = head(0)
                Dim body(head(2) * 256 + head(3) - 9) As Byte
                ReadFull(body)
                msg.Write(body, 0, body.Length)
            Loop Until (head(1) And 1) = 1
            Return msg.ToArray()
        End Function

        Private Sub ReadFull(buffer As Byte())
            Dim n As Integer = 0
            While n < buffer.Length
                Dim k As Integer = Client.GetStream().Read(buffer, n, buffer.Length - n)
                If k = 0 Then Throw New EndOfStreamException()
                n += k
            End While
        End Sub

        Private Sub Send()
            Dim data As Byte() = o.ToArray()
            Dim pos As Integer = 0, id As Integer = 1
            Do
                Dim n As Integer = Math.Min(4088, data.Length - pos)
                Dim last As Boolean = pos + n = data.Length
                Client.GetStream().Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255),
                                                     CByte(Spid >> 8), CByte(Spid And 255), CByte(id And 255), 0}, 0, 8)
                Client.GetStream().Write(data, pos, n)
                pos += n
                id += 1
            Loop Until pos = data.Length
            o.SetLength(0)
        End Sub

        Private Sub Handle(type As Byte, r As BinaryReader)
            Select Case type
                Case 18  ' pre-login: version 11.0, encryption not supported, MARS off
                    w.Write(New Byte() {0, 0, 16, 0, 6, 1, 0, 22, 0, 1, 4, 0, 23, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2, 0})
                    Return
                Case 16
                    Login(r)
                    Return
            End Select
            Dim final As Byte = If(type = 3, &HFE, &HFD)
            Try
                r.ReadBytes(r.ReadInt32() - 4)  ' ALL_HEADERS
                Dim count As Integer = -1
                Select Case type
                    Case 1
                        DoneToken = &HFD
                        count = Run(New String(r.ReadChars(CInt(r.BaseStream.Length - r.BaseStream.Position) \ 2)), New Dictionary(Of String, Object))
                    Case 3
                        DoneToken = &HFF
                        count = Rpc(r)
                    Case 14
                        TransactionRequest(r.ReadUInt16())
                End Select
                Done(final, If(count < 0, 0, &H10), Math.Max(count, 0))
            Catch ex As Exception
                ' Every failure goes out as error number 50000, state 1, class 16 with the
                ' exception's message, unlike SQL Server, which sends each error's own number and
                ' severity.
                Token(&HAA, Sub()
                                w.Write(50000)
                                w.Write(New Byte() {1, 16})
                                w.Write(CUShort(ex.Message.Length))
                                w.Write(Encoding.Unicode.GetBytes(ex.Message))
                                BVarChar("")
                                BVarChar("")
                                w.Write(0)
                            End Sub)
                Done(final, 2, 0)
            End Try
        End Sub

        Private Sub Login(r As BinaryReader)
            ' Only the database name is read from the login; user and password are never checked,
            ' unlike SQL Server, which refuses wrong credentials, and an unknown catalog gets a
            ' new file where SQL Server refuses the login.
            r.BaseStream.Position = 68
            Dim ib As Integer = r.ReadUInt16(), cch As Integer = r.ReadUInt16()
            r.BaseStream.Position = ib
            If cch > 0 Then Catalog = New String(r.ReadChars(cch))
            Db = New SqliteConnection("Data Source=" & Path.Combine(DataFolder, Catalog & ".db"))
            Db.Open()
            Spid = NextSpid
            NextSpid += 1
            DbId(Catalog)
            Sessions.Add(Me)
            Token(&HE3, Sub()
                            w.Write(CByte(1))
                            BVarChar(Catalog)
                            BVarChar("master")
                        End Sub)
            Token(&HE3, Sub()
                            w.Write(New Byte() {7, 5})
                            w.Write(Collation)
                            w.Write(CByte(0))
                        End Sub)
            Token(&HAD, Sub()
                            w.Write(New Byte() {1, &H74, 0, 0, 4})
                            BVarChar("SQL Server stand-in")
                            w.Write(New Byte() {11, 0, 0, 0})
                        End Sub)
            Done(&HFD, 0, 0)
        End Sub

        ' sp_executesql: the statement, its declarations, then the named parameters
        Private Function Rpc(r As BinaryReader) As Integer
            Dim n As Integer = r.ReadUInt16()
            If n = &HFFFF Then r.ReadUInt16() Else r.ReadChars(n)
            r.ReadUInt16()
            Dim sql As String = Nothing
            Dim args As New Dictionary(Of String, Object)
            While r.BaseStream.Position < r.BaseStream.Length
                Dim name As New String(r.ReadChars(r.ReadByte()))
                r.ReadByte()
                Dim value As Object = ReadValue(r)
                If sql Is Nothing Then
                    sql = CStr(value)
                ElseIf name <> "" Then
                    args(name) = value
                End If
            End While
            Return Run(sql, args)
        End Function

        Private Function ReadValue(r As BinaryReader) As Object
            Dim code As Byte = r.ReadByte()
            If code = &HE7 Then  ' NVARCHAR, or NVARCHAR(MAX) sent in chunks
                Dim max As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                If max <> &HFFFF Then
                    Dim size As Integer = r.ReadUInt16()
                    Return If(size = &HFFFF, DBNull.Value, CObj(Encoding.Unicode.GetString(r.ReadBytes(size))))
                End If
                If r.ReadInt64() = -1 Then Return DBNull.Value
                Dim text As New StringBuilder
                Dim chunk As Integer = r.ReadInt32()
                While chunk > 0
                    text.Append(Encoding.Unicode.GetString(r.ReadBytes(chunk)))
                    chunk = r.ReadInt32()
                End While
                Return text.ToString()
            End If
            r.ReadByte()
            Dim b As Byte() = r.ReadBytes(r.ReadByte())
            If b.Length = 0 Then Return DBNull.Value
            Select Case code
                Case &H26  ' INTN
                    Dim x As Long = If(b(b.Length - 1) >= 128, -1L, 0L)
                    For i As Integer = b.Length - 1 To 0 Step -1
                        x = (x << 8) Or b(i)
                    Next
                    Return x
                Case &H68  ' BITN
                    Return b(0) <> 0
                Case &H6D  ' FLTN
                    Return If(b.Length = 8, BitConverter.ToDouble(b, 0), BitConverter.ToSingle(b, 0))
                Case &H6F  ' DATETIMN: days since 1900, then 1/300 seconds
                    Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddTicks(BitConverter.ToUInt32(b, 4) * 100000L \ 3)
            End Select
            Throw New NotSupportedException("The stand-in takes no parameter of TDS type " & code & ".")
        End Function

        Private Sub TransactionRequest(request As Integer)
            Exec({"BEGIN", "", "COMMIT", "ROLLBACK"}(request - 5))
            If request = 5 Then Transaction += 1
            Token(&HE3, Sub()
                            If request = 5 Then
                                w.Write(New Byte() {8, 8})
                                w.Write(Transaction)
                                w.Write(CByte(0))
                            Else
                                w.Write(New Byte() {CByte(request + 2), 0, 8})
                                w.Write(Transaction)
                            End If
                        End Sub)
        End Sub

        ' Runs one batch; returns the rows that its statements changed, or -1.
        Private Function Run(sql As String, args As Dictionary(Of String, Object)) As Integer
            Dim m As Match = Regex.Match(sql, "^\s*KILL\s+(\d+)\s*;?\s*$", RegexOptions.IgnoreCase)
            If m.Success Then
                Dim victim As Session = Sessions.Find(Function(s) s.Spid = CInt(m.Groups(1).Value))
                If victim Is Me Then Throw New InvalidOperationException("Cannot use KILL to kill your own process.")
                If victim Is Nothing Then Throw New InvalidOperationException("Process ID " & m.Groups(1).Value & " is not an active process ID.")
                victim.Close()
                Return -1
            End If
            m = Regex.Match(sql, "^\s*RESTORE\s+DATABASE\s+(\S+)\s+FROM\s+DISK\s*=\s*(\S+?)\s*;?\s*$", RegexOptions.IgnoreCase)
            If m.Success Then
                ' Database name and disk must be parameters looked up in args; literal values fail
                ' here with a missing key, though SQL Server accepts them, and the restore is a
                ' plain copy of an SQLite file, not a read of a SQL Server backup.
                Dim target As String = CStr(args(m.Groups(1).Value))
                If Sessions.Exists(Function(s) s IsNot Me AndAlso String.Equals(s.Catalog, target, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New InvalidOperationException("Exclusive access could not be obtained because the database is in use.")
                End If
                File.Copy(CStr(args(m.Groups(2).Value)), Path.Combine(DataFolder, target & ".db"), True)
                Return -1
            End If
            If Regex.IsMatch(sql, "master\.\.sys(processes|databases)", RegexOptions.IgnoreCase) Then
                ' These tables hold only spid and dbid, and dbid and name, unlike SQL Server's
                ' sysprocesses and sysdatabases, which have many more columns.
                Exec("DROP TABLE IF EXISTS temp.sysprocesses; DROP TABLE IF EXISTS temp.sysdatabases;" &
                     "CREATE TEMP TABLE sysprocesses(spid int, dbid int); CREATE TEMP TABLE sysdatabases(dbid int, name nvarchar)")
                For Each s As Session In Sessions
                    Exec("INSERT INTO temp.sysprocesses VALUES(@p0, @p1)", s.Spid, DbId(s.Catalog))
                Next
                For Each d As KeyValuePair(Of String, Integer) In DbIds
                    Exec("INSERT INTO temp.sysdatabases VALUES(@p0, @p1)", d.Value, d.Key)
                Next
            End If
            sql = Regex.Replace(sql, "master\.\.", "temp.", RegexOptions.IgnoreCase)
            ' TOP is rewritten only when the whole batch is one SELECT TOP statement; anywhere
            ' else SQLite meets TOP and fails, where SQL Server would run it.
            sql = Regex.Replace(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?)\s*;?\s*$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' sp_columns answers only TABLE_NAME and COLUMN_NAME, unlike SQL Server's, which
            ' returns many more columns.
            sql = Regex.Replace(sql, "^\s*EXEC\s+sp_columns\s+(\S+?)\s*;?\s*$",
                                "SELECT $1 AS TABLE_NAME, name AS COLUMN_NAME FROM pragma_table_info($1) ORDER BY cid", RegexOptions.IgnoreCase)
            Using cmd As New SqliteCommand(sql, Db)
                For Each a As KeyValuePair(Of String, Object) In args
                    cmd.Parameters.AddWithValue(a.Key, a.Value)
                Next
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then Result(reader)
                    Loop While reader.NextResult()
                    Return reader.RecordsAffected
                End Using
            End Using
        End Function

        Private Sub Exec(sql As String, ParamArray values As Object())
            Using cmd As New SqliteCommand(sql, Db)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ' COLMETADATA, ROWs and DONE of one result; a column's type is its declared one, else its values'.
        Private Sub Result(reader As SqliteDataReader)
            Dim count As Integer = reader.FieldCount
            Dim types(count - 1) As Type
            For i As Integer = 0 To count - 1
                types(i) = reader.GetFieldType(i)
            Next
            Dim rows As New List(Of Object())
            While reader.Read()
                Dim values(count - 1) As Object
                reader.GetValues(values)
                rows.Add(values)
                For i As Integer = 0 To count - 1
                    If types(i) Is GetType(Object) AndAlso Not IsDBNull(values(i)) Then types(i) = values(i).GetType()
                Next
            End While
            Dim codes(count - 1) As Byte, sizes(count - 1) As Byte
            w.Write(CByte(&H81))
            w.Write(CUShort(count))
            For i As Integer = 0 To count - 1
                Select Case Type.GetTypeCode(types(i))
                    ' Types follow the .NET value, not the declared SQL type: Byte and Int16 widen
                    ' to a 4-byte int, Decimal goes out as an 8-byte float and all other values as
                    ' NVARCHAR(MAX), where SQL Server keeps each column's own type.
                    Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32 : codes(i) = &H26 : sizes(i) = 4
                    Case TypeCode.Int64 : codes(i) = &H26 : sizes(i) = 8
                    Case TypeCode.Boolean : codes(i) = &H68 : sizes(i) = 1
                    Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : codes(i) = &H6D : sizes(i) = 8
                    Case TypeCode.DateTime : codes(i) = &H6F : sizes(i) = 8
                    Case Else : codes(i) = &HE7  ' NVARCHAR(MAX)
                End Select
                w.Write(0)
                w.Write(1US)  ' nullable
                w.Write(codes(i))
                If codes(i) = &HE7 Then
                    w.Write(&HFFFFUS)
                    w.Write(Collation)
                Else
                    w.Write(sizes(i))
                End If
                BVarChar(reader.GetName(i))
            Next
            For Each values As Object() In rows
                w.Write(CByte(&HD1))
                For i As Integer = 0 To count - 1
                    WriteValue(codes(i), sizes(i), values(i))
                Next
            Next
            Done(DoneToken, &H11, rows.Count)
        End Sub

        Private Sub WriteValue(code As Byte, size As Byte, value As Object)
            If code = &HE7 Then
                If IsDBNull(value) Then
                    w.Write(-1L)
                    Return
                End If
                Dim b As Byte() = Encoding.Unicode.GetBytes(CStr(value))
                w.Write(CLng(b.Length))
                If b.Length > 0 Then
                    w.Write(b.Length)
                    w.Write(b)
                End If
                w.Write(0)
                Return
            End If
            If IsDBNull(value) Then
                w.Write(CByte(0))
                Return
            End If
            w.Write(size)
            Select Case code
                Case &H26
                    If size = 4 Then w.Write(CInt(value)) Else w.Write(CLng(value))
                Case &H68
                    w.Write(CBool(value))
                Case &H6D
                    w.Write(CDbl(value))
                Case &H6F
                    Dim d As Date = CDate(value)
                    w.Write(CInt((d.Date - New Date(1900, 1, 1)).TotalDays))
                    w.Write(CUInt(Math.Round(d.TimeOfDay.Ticks * 3 / 100000)))
            End Select
        End Sub

        Private Sub Done(token As Byte, status As Integer, count As Long)
            w.Write(token)
            w.Write(CUShort(status))
            w.Write(0US)
            w.Write(count)
        End Sub

        ' A token whose body starts with its length in two bytes.
        Private Sub Token(type As Byte, body As Action)
            w.Write(type)
            w.Write(0US)
            Dim start As Long = o.Position
            body()
            Dim size As Long = o.Position - start
            o.Position = start - 2
            w.Write(CUShort(size))
            o.Position = start + size
        End Sub

        Private Sub BVarChar(s As String)
            w.Write(CByte(s.Length))
            w.Write(Encoding.Unicode.GetBytes(s))
        End Sub
    End Class
End Module
