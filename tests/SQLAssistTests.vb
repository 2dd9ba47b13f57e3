Imports Fensavex.DB

' SQLAssist's jobs, through the SQL Server stand-in.
Public Class SQLAssistTests
    Implements IClassFixture(Of StandIn)
    ''' <summary>
    ''' xUnit builds one StandIn for the whole class, so every test talks to the same server and
    ''' data folder; each test therefore uses catalogs of its own.
    ''' </summary>
    Private ReadOnly server As StandIn

    Public Sub New(server As StandIn)
        Me.server = server
    End Sub

    ' Connects to a new catalog holding table t: (1, 'one') and (2, NULL).
    Private Function Open(catalog As String) As SQLAssist
        ' SetConnectionString is shared state: the parameterless constructor and ConnectionString
        ' used later in a test take the catalog of the most recent Open.
        SQLAssist.SetConnectionString(server.Server, catalog, "sa", "pw")
        Dim db As New SQLAssist()
        db.ExecuteNonQuery("CREATE TABLE t (id int, name nvarchar(20)); INSERT INTO t VALUES (1, 'one'); INSERT INTO t VALUES (2, NULL)")
        Return db
    End Function

    Private Shared Function Rows(db As SQLAssist) As String
        Dim list As New List(Of String)
        db.ExecuteReader("SELECT id, name FROM t ORDER BY id")
        While db.Read()
            ' db(1, "") turns the NULL name into an empty string, so row 2 prints as 2=.
            list.Add(db(0) & "=" & CStr(db(1, "")))
        End While
        Return String.Join(",", list)
    End Function

    Private Shared Function Args(ParamArray pairs As Object()) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)
        ' pairs alternate name and value: Args("@id", 1) gives the one entry @id = 1.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            d.Add(CStr(pairs(i)), pairs(i + 1))
        Next
        Return d
    End Function

    <Fact>
    Public Sub ConnectsThroughEachConstructor()
        Open("connect").Dispose()
        Using db As New SQLAssist(SQLAssist.ConnectionString)
            ' count(*) comes back as Long, while the declared int column id reads as Integer in
            ' the reader test.
            Assert.Equal(2L, db.ExecuteScalar("count(*)", "t"))
        End Using
        Using db As New SQLAssist(server.Server, "connect", "sa", "pw")
            Assert.Equal("one", db.DLookup("name", "t", "id = 1"))
        End Using
        ' Port 1 with a one-second timeout fails fast; both a refused connection and an unparsable
        ' string surface as SQLAssistException.
        Assert.Throws(Of SQLAssistException)(Function() New SQLAssist("Data Source=127.0.0.1,1;Connect Timeout=1"))
        Assert.Throws(Of SQLAssistException)(Function() New SQLAssist("not a connection string"))
    End Sub

    <Fact>
    Public Sub ExecuteReaderReadsRowsByIndexAndName()
        Using db = Open("reader")
            db.ExecuteReader("SELECT id, name FROM t ORDER BY id")
            Assert.True(db.HasRows)
            Assert.True(db.Read())
            Assert.Equal(New Object() {1, "one"}, db.GetValues())
            Assert.True(db.Read())
            Assert.Equal(2, db(0))
            Assert.Equal(DBNull.Value, db("name"))
            ' The two-argument indexers return the default in place of DBNull and the value
            ' otherwise.
            Assert.Equal("none", db(1, "none"))
            Assert.Equal("none", db("name", "none"))
            Assert.False(db.Read())
            db.ExecuteReader("SELECT name FROM t WHERE id = @id", Args("@id", 1))
            Assert.True(db.Read())
            Assert.Equal("one", db("name", "none"))
            db.ExecuteReader("SELECT name FROM t WHERE id = @id", Args("@id", 3))
            Assert.False(db.HasRows)
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryKeepsOnlyCommittedTransactions()
        Using db = Open("nonquery")
            db.ExecuteNonQuery("UPDATE t SET name = 'two' WHERE id = 2")
            db.ExecuteNonQuery("UPDATE t SET name = @name WHERE id = @id", Args("@name", "uno", "@id", 1))
            ' True opens a transaction: the Commit keeps row 3, and the RollBack after it drops
            ' only row 6.
            db.ExecuteNonQuery("INSERT INTO t VALUES (3, 'kept')", True)
            db.Commit()
            db.ExecuteNonQuery("INSERT INTO t VALUES (6, 'rolled back after a commit')", True)
            db.RollBack()
        End Using
        ' These constructors reuse the nonquery connection string left by Open; a transaction
        ' rolled back, or still open at Dispose, loses rows 4 and 5.
        Using db As New SQLAssist()
            db.ExecuteNonQuery("INSERT INTO t VALUES (4, 'rolled back')", True)
            db.RollBack()
        End Using
        Using db As New SQLAssist()
            db.ExecuteNonQuery("INSERT INTO t VALUES (5, 'disposed')", True)
        End Using
        Using db As New SQLAssist()
            Assert.Equal("1=uno,2=two,3=kept", Rows(db))
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteScalarAndDLookupReturnTheFirstValueOrTheDefault()
        Using db = Open("scalar")
            ' Arguments are column, table, condition, order and default; id DESC makes 2 the first
            ' value.
            Assert.Equal(2, db.ExecuteScalar("id", "t", "id > 0", "id DESC"))
            ' A NULL first value and no row at all both give the default.
            Assert.Equal("none", db.ExecuteScalar("name", "t", "id = 2", "", "none"))
            Assert.Equal("none", db.ExecuteScalar("name", "t", "id = 9", "", "none"))
            Assert.Equal("one", db.ExecuteScalar("SELECT name FROM t WHERE id = @id", Args("@id", 1), "none"))
            Assert.Equal(2, db.DLookup("id", "t", "id > 0", "id DESC"))
            Assert.Equal("none", db.DLookup("name", "t", "id = 2", "", "none"))
            Assert.Equal("none", db.DLookup("name", "t", "id = 9", "", "none"))
            Assert.Equal("one", db.DLookup("SELECT name FROM t WHERE id = @id", Args("@id", 1), "none"))
            Assert.Equal("none", db.DLookup("SELECT name FROM t WHERE id = @id", Args("@id", 9), "none"))
        End Using
    End Sub

    <Fact>
    Public Sub CreateDataAdapterFillsADataTable()
        ' Each DataAdapter.Fill uses the adapter built by the latest CreateDataAdapter call.
        Using db = Open("adapter"), all As New DataTable, one As New DataTable
            db.CreateDataAdapter("SELECT * FROM t")
            db.DataAdapter.Fill(all)
            Assert.Equal(2, all.Rows.Count)
            db.CreateDataAdapter("SELECT name FROM t WHERE id = @id", Args("@id", 1))
            db.DataAdapter.Fill(one)
            Assert.Equal("one", one.Rows.Cast(Of DataRow).Single()("name"))
        End Using
    End Sub

    <Fact>
    Public Sub FailingStatementThrowsAndIsLoggedOnlyWhenAsked()
        SQLAssist.ErrorLogName = Path.Combine(server.Folder, "error.log")
        Using db = Open("failure")
            ' With ErrorLogFlag still false this failure throws but writes no log file.
            Assert.Throws(Of SQLAssistException)(Sub() db.ExecuteNonQuery("SELECT * FROM 無い表"))
            Assert.False(File.Exists(SQLAssist.ErrorLogName))
            SQLAssist.ErrorLogFlag = True
            Try
                Dim ex = Assert.Throws(Of SQLAssistException)(Sub() db.ExecuteReader("SELECT * FROM 無い表"))
                Assert.Contains("no such table: 無い表", ex.Message)
            Finally
                SQLAssist.ErrorLogFlag = False
            End Try
        End Using
        Dim log As String = File.ReadAllText(SQLAssist.ErrorLogName, SQLAssist.ShiftJisEncoding)
        ' Exactly one dated header line shows that only the flagged failure was logged; the log is
        ' read as Shift-JIS and ends with the failing statement.
        Assert.Single(Text.RegularExpressions.Regex.Matches(log, "^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d 【Fensavex.DB.SQLAssist：.ctor：SQLAssist】",
                                                            Text.RegularExpressions.RegexOptions.Multiline))
        Assert.Contains("no such table: 無い表", log)
        Assert.EndsWith(vbNewLine & "SELECT * FROM 無い表" & Environment.NewLine, log)
    End Sub

    <Fact>
    Public Sub TableHelpersChangeOnlyTheMatchingRows()
        Using db = Open("helpers")
            Assert.Equal({"id", "name"}, db.GetFieldList("t"))
            ' The key other is not a column of t and is left out of the insert and update rather
            ' than making them fail.
            db.InsertData("t", Args("id", 3, "name", "three", "other", "not a column"))
            db.UpdateData("t", Args("name", "a", "other", 0), Args("id", 1))
            db.UpdateData("t", Args("name", "b"), "id = 2")
            ' The condition may come as a dictionary, as plain text, or as text starting with
            ' where; each form changes only its own row.
            db.UpdateData("t", Args("name", "c"), " where id = 3")
            Assert.Equal("1=a,2=b,3=c", Rows(db))
            db.DeleteData("t", Args("id", 1))
            db.DeleteData("t", "id = 2")
            Assert.Equal("3=c", Rows(db))
            db.DeleteData("t", "WHERE id = 3")
            Assert.Equal("", Rows(db))
        End Using
    End Sub

    <Fact>
    Public Sub KillConnectionEndsTheOtherSessionsOnACatalog()
        Dim victim = Open("victim")
        victim.ExecuteNonQuery("INSERT INTO t VALUES (3, 'lost')", True)
        Using bystander = Open("bystander")
            ' ConnectionString still names the bystander catalog, so the killing connection is not
            ' itself on victim.
            Using cn As New SqlConnection(SQLAssist.ConnectionString)
                cn.Open()
                SQLAssist.KillConnection(cn, "victim")
            End Using
            ' The killed session fails on its next statement and on Commit, so row 3 is never
            ' committed.
            Assert.Throws(Of SQLAssistException)(Sub() victim.ExecuteNonQuery("DELETE FROM t"))
            Assert.Throws(Of SQLAssistException)(Sub() victim.Commit())
            Dim second = Open("victim2")
            bystander.KillConnection("victim2")
            Assert.Throws(Of SQLAssistException)(Sub() second.ExecuteNonQuery("DELETE FROM t"))
            ' The bystander's session and table survive both kills.
            Assert.Equal("1=one,2=", Rows(bystander))
        End Using
    End Sub

    <Fact>
    Public Sub RestoreDataBaseReplacesTheCatalogWithTheBackup()
        Using source = Open("source")
            source.ExecuteNonQuery("INSERT INTO t VALUES (3, 'three')")
        End Using
        Dim backup As String = Path.Combine(server.Folder, "backup.bak")
        File.Copy(Path.Combine(server.Folder, "source.db"), backup)
        Dim connected = Open("restored")
        SQLAssist.RestoreDataBase(server.Server, "restored", "sa", "pw", backup)
        Using db As New SQLAssist(server.Server, "restored", "sa", "pw")
            Assert.Equal("1=one,2=,3=three", Rows(db))
        End Using
        ' A missing backup file gives FileNotFoundException itself, not SQLAssistException.
        Assert.Throws(Of FileNotFoundException)(Sub() SQLAssist.RestoreDataBase(server.Server, "restored", "sa", "pw", backup & ".missing"))
    End Sub
End Class
