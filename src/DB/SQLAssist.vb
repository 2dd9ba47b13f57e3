Imports System.Data.SqlClient
Imports System.Text

Namespace DB

    ''' <summary>
    ''' Exception that carries only a message, which it hands straight to ApplicationException; the
    ''' class below raises SQLAssistException on its error path, not this type.
    ''' </summary>
    Public Class MDBAssistException
        Inherits System.ApplicationException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Wraps one SqlConnection and one reusable SqlCommand. The constructor opens the connection.
    ''' Each Execute, lookup or data method then rewrites the shared command's text and parameters
    ''' and runs it. Results come back through the single open reader (Read, Item, GetValues) or
    ''' through a scalar. A transaction is started lazily by ExecuteNonQuery and ended by Commit or
    ''' RollBack. Every caught failure goes through ErrorFunction, which logs it and throws
    ''' SQLAssistException. Dispose rolls back any transaction still pending.
    ''' </summary>
    Public Class SQLAssist
        Implements IDisposable

        'エラー発生場所の構成要素文字列
        Protected Const ERROR_PLACE_FORMAT As String = _
            "【{0}：{1}：SQLAssist】"

        'エグゼクターのデータを出力する際の文字コード名
        Protected Const ENCODE_NAME As String = _
            "Shift-JIS"

        'エグゼクターのタイムスタンプ文字列
        Protected Const TIMESTAMP_FORMAT As String = _
            "yyyy/MM/dd HH:mm:ss"

        'コネクション文字列の構成要素
        Protected Const CONNECTION_FORMAT As String = _
            "Data Source={0};" _
            & "Initial Catalog={1};" _
            & "Persist Security Info=True;" _
            & "User ID={2};" _
            & "Password={3};" _
            & "MultipleActiveResultSets=True;"

        ''' <summary>
        ''' Shared by every instance and read only by the parameterless constructor, so it must be
        ''' set (directly or through SetConnectionString) before that constructor runs.
        ''' </summary>
        Protected Shared _connectionString As String = ""
        ''' <summary>
        ''' Path that WriteDebugMessage appends to, and only while ErrorLogFlag is True.
        ''' </summary>
        Protected Shared _errorLogName As String = ""
        Protected Shared _errorLogFlag As Boolean = False
        ''' <summary>
        ''' Built once when the type is first used, and used only to encode the error log file.
        ''' </summary>
        Protected Shared _shiftJISEncoding As Encoding = Encoding.GetEncoding(ENCODE_NAME)

        ''' <summary>
        ''' Opened in Initialize and closed and disposed in Dispose; every command in this class
        ''' runs on it.
        ''' </summary>
        Protected _connection As SqlConnection
        ''' <summary>
        ''' The one command used for all queries, so each call overwrites the CommandText and
        ''' Parameters left by the previous call.
        ''' </summary>
        Protected _command As SqlCommand
        ''' <summary>
        ''' Holds at most one reader; CloseDataReader runs before every other execution so the
        ''' previous result set is closed first.
        ''' </summary>
        Protected _dataReader As SqlDataReader
        Protected _dataAdapter As SqlDataAdapter
        ''' <summary>
        ''' Assigned only when ExecuteNonQuery is asked for a transaction; Commit and RollBack act
        ''' on it.
        ''' </summary>
        Protected _transaction As SqlTransaction
        Protected _errorMessage As String
        ''' <summary>
        ''' Set in Initialize from the calling method and used as the prefix of Message and of each
        ''' log line.
        ''' </summary>
        Protected _errorPlace As String
        ''' <summary>
        ''' True once any transaction has been started on this instance.
        ''' </summary>
        Protected _isTran As Boolean
        ''' <summary>
        ''' True when the current transaction has been committed or rolled back; together with
        ''' _isTran it decides whether ExecuteNonQuery starts a new transaction and whether Dispose
        ''' must roll back.
        ''' </summary>
        Protected _isCommitOrRollback As Boolean


        ''' <summary>
        ''' データベース接続文字列
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Property ConnectionString() As String
            Get
                Return _connectionString
            End Get
            Set(ByVal value As String)
                _connectionString = value
            End Set
        End Property

        ''' <summary>
        ''' エラーログファイル名
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Property ErrorLogName() As String
            Get
                Return _errorLogName
            End Get
            Set(ByVal value As String)
                _errorLogName = value
            End Set
        End Property

        ''' <summary>
        ''' エラーログを出力するかどうか
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Property ErrorLogFlag() As Boolean
            Get
                Return _errorLogFlag
            End Get
            Set(ByVal value As Boolean)
                _errorLogFlag = value
            End Set
        End Property

        ''' <summary>
        ''' Shift-JISエンコーディング
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property ShiftJisEncoding() As Encoding
            Get
                Return _shiftJISEncoding
            End Get
        End Property

        ''' <summary>
        ''' 接続文字列を組み立てて設定する
        ''' </summary>
        ''' <param name="dbpath"></param>
        ''' <param name="catalog"></param>
        ''' <param name="user"></param>
        ''' <param name="pass"></param>
        ''' <remarks></remarks>
        Public Shared Sub SetConnectionString(ByVal dbpath As String, _
                                              ByVal catalog As String, ByVal user As String, _
                                              ByVal pass As String)
            ' Fills CONNECTION_FORMAT in order; for example ("srv", "db", "u", "p") gives "Data
            ' Source=srv;Initial Catalog=db;Persist Security Info=True;User
            ' ID=u;Password=p;MultipleActiveResultSets=True;". The values are inserted as they
            ' are.
            _connectionString = String.Format(CONNECTION_FORMAT, dbpath, _
                                              catalog, user, pass)
        End Sub

        ''' <summary>
        ''' バックアップファイルからデータベースを復元する
        ''' </summary>
        ''' <param name="dbpath"></param>
        ''' <param name="catalog"></param>
        ''' <param name="user"></param>
        ''' <param name="pass"></param>
        ''' <param name="backup_filename"></param>
        ''' <remarks></remarks>
        Public Shared Sub RestoreDataBase(ByVal dbpath As String, _
                                              ByVal catalog As String, ByVal user As String, _
                                              ByVal pass As String, ByVal backup_filename As String)
            ' Fails with a FileNotFoundException, which has no message, before any connection is
            ' opened.
            If (System.IO.File.Exists(backup_filename) = False) Then
                Throw New System.IO.FileNotFoundException
            End If

            ' Connects to master instead of the target catalog so that this session is not itself
            ' using the database being replaced.
            Dim connection_string As String = _
                String.Format(CONNECTION_FORMAT, dbpath, _
                                              "master", user, pass)

            Using cn As New System.Data.SqlClient.SqlConnection(connection_string)
                cn.Open()
                ' バックアップファイルからデータベースを復元する。
                Dim query As String = _
                    "RESTORE DATABASE @catalog FROM DISK = @backup_filename;"
                ' Both the catalog name and the file path go to the server as parameters.
                Using cm As New System.Data.SqlClient.SqlCommand(query, cn)
                    cm.Parameters.AddWithValue("@catalog", catalog)
                    cm.Parameters.AddWithValue("@backup_filename", backup_filename)
                    ' The statement is executed by filling a throwaway DataTable through the
                    ' adapter; no rows are expected from it.
                    Using da As New System.Data.SqlClient.SqlDataAdapter(cm)
                        '******必要
                        KillConnection(cn, catalog)

                        Using tbl As New System.Data.DataTable
                            da.Fill(tbl)
                        End Using
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' 指定したデータベースに接続しているオープン状態のコネクションを全て閉じる
        ''' </summary>
        ''' <param name="cn"></param>
        ''' <param name="catalog"></param>
        ''' <remarks></remarks>
        Public Shared Sub KillConnection(ByVal cn As SqlConnection, ByVal catalog As String)
            ' 現在のコネクションで開いている他のプロセスをリストアップするSQL文字列を作成
            Dim selectQuery As String = _
                "SELECT spid FROM master..sysprocesses,master..sysdatabases " & _
                "WHERE master..sysprocesses.dbid = master..sysdatabases.dbid " & _
                "AND name=@catalog;"
            ' 現在のコネクションで開いている他のプロセスをリストアップし、削除する。
            Using dt As New DataTable
                Using selectCommand As New SqlCommand(selectQuery, cn)
                    ' A null catalog is passed as an empty string, so the parameter always has a
                    ' value.
                    selectCommand.Parameters.AddWithValue("@catalog", If(catalog, ""))
                    Using da As New SqlDataAdapter(selectCommand)
                        da.Fill(dt)
                    End Using
                End Using
                ' Each spid read from the server is appended to the KILL text; the resulting
                ' command is run through an adapter fill whose table is discarded.
                For i As Integer = 0 To dt.Rows.Count - 1
                    'kill文の作成
                    Dim killquery As String = _
                        "KILL " & dt.Rows(i).Item(0).ToString
                    Using killCommand As New SqlCommand(killquery, cn)
                        Using da As New SqlDataAdapter(killCommand)
                            Using dt2 As New DataTable
                                da.Fill(dt2)
                            End Using
                        End Using
                    End Using
                Next
            End Using
        End Sub


        ''' <summary>
        ''' 開いている接続を全部とじる
        ''' </summary>
        ''' <param name="catalog"></param>
        ''' <remarks></remarks>
        Public Sub KillConnection(ByVal catalog As String)
            ' 現在のコネクションで開いている他のプロセスをリストアップするSQL文字列を作成
            Dim selectQuery As String = _
                "SELECT spid FROM master..sysprocesses,master..sysdatabases " & _
                "WHERE master..sysprocesses.dbid = master..sysdatabases.dbid " & _
                "AND name=@catalog;"
            ' 現在のコネクションで開いている他のプロセスをリストアップし、削除する。
            Using dt As New DataTable
                Using selectCommand As New SqlCommand(selectQuery, _connection)
                    selectCommand.Parameters.AddWithValue("@catalog", If(catalog, ""))
                    Using da As New SqlDataAdapter(selectCommand)
                        da.Fill(dt)
                    End Using
                End Using
                For i As Integer = 0 To dt.Rows.Count - 1
                    'kill文の作成
                    Dim killquery As String = _
                        "KILL " & dt.Rows(i).Item(0).ToString
                    Using killCommand As New SqlCommand(killquery, _connection)
                        Using da As New SqlDataAdapter(killCommand)
                            Using dt2 As New DataTable
                                da.Fill(dt2)
                            End Using
                        End Using
                    End Using
                Next
            End Using
        End Sub


        ''' <summary>
        ''' 詳細なエラーメッセージ取得
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Message As String
            Get
                Return _errorMessage
            End Get
            Set(ByVal value As String)
                ' Builds the stored text from the place prefix, the given text and, on a new line,
                ' the current command text. For example, with place "【A：B：SQLAssist】", value
                ' "timeout" and text "SELECT 1", the getter returns "【A：B：SQLAssist】timeout" +
                ' newline + "SELECT 1". The ?. operator leaves that last part empty when no
                ' command exists yet.
                _errorMessage = _errorPlace & value & vbNewLine _
                                & _command?.CommandText
            End Set
        End Property

        ''' <summary>
        ''' コマンドテキストプロパティ
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Query As String
            Get
                ' Reads the shared command directly; after Dispose, _command is Nothing and this
                ' throws a NullReferenceException.
                Return _command.CommandText
            End Get
            Set(ByVal value As String)
                _command.CommandText = value
            End Set
        End Property

        ''' <summary>
        ''' タイムアウト時間設定プロパティ
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property CommandTimeOut As Integer
            Get
                Return _command.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                ' Applies to every later execution on this instance, because all of them share the
                ' same command.
                _command.CommandTimeout = value
            End Set
        End Property

        ''' <summary>
        ''' データAdapter取得プロパティ
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property DataAdapter As SqlDataAdapter
            Get
                ' Nothing until CreateDataAdapter has run; that method replaces it on each call.
                Return _dataAdapter
            End Get
        End Property
        ''' <summary>
        ''' 初期化
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub Initialize()
            ' The command comes from the connection, so it is already bound to it. Open runs
            ' before the place string is set, so an open failure reaches ErrorFunction with an
            ' empty place prefix.
            _command = _connection.CreateCommand
            _command.CommandText = ""
            _connection.Open()
            _dataReader = Nothing
            _dataAdapter = Nothing
            _isCommitOrRollback = False
            _isTran = False
            ' Frame 1 is the method that called Initialize, which in the shown code is always one
            ' of the constructors, so the place string names that constructor's declaring type and
            ' its method name.
            Dim st As New Diagnostics.StackFrame(1)
            Dim mb As System.Reflection.MethodBase = st.GetMethod
            _errorPlace = String.Format(ERROR_PLACE_FORMAT, _
                                        mb.DeclaringType.FullName, _
                                        mb.Name)
        End Sub

        ''' <summary>
        ''' 例外処理
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub ErrorFunction(ByVal ex As System.Exception)
            ' Always ends by throwing, so any code after a call to this inside a Catch never runs.
            ' Only the message text is carried into the new exception.
            Message = ex.Message
            WriteDebugMessage()
            Throw New SQLAssistException(ex.Message)
        End Sub

        ''' <summary>
        ''' コンストラクタ
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            Try
                ' Any failure while creating or opening the connection leaves through
                ' ErrorFunction as a SQLAssistException, so no instance is returned.
                _connection = New SqlConnection(ConnectionString)
                Initialize()
            Catch ex As Exception
                ErrorFunction(ex)
            End Try
        End Sub
        ''' <summary>
        ''' OverLoad New
        ''' </summary>
        ''' <param name="connection_string"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal connection_string As String)
            Try
                _connection = New SqlConnection(connection_string)
                Initialize()
            Catch ex As Exception
                ErrorFunction(ex)
            End Try
        End Sub
        ''' <summary>
        ''' OverLoad New
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal dbpath As String, _
                       ByVal catalog As String, ByVal user As String, ByVal pass As String)
            Try
                ' Builds the same string as SetConnectionString, but uses it only for this
                ' instance and leaves the shared ConnectionString unchanged.
                Dim connectionString As String = _
                String.Format(CONNECTION_FORMAT, dbpath, _
                                              catalog, user, pass)
                _connection = New SqlConnection(connectionString)
                Initialize()

            Catch ex As Exception
                ErrorFunction(ex)
            End Try
        End Sub


        ''' <summary>
        ''' データリーダーを閉じる
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub CloseDataReader()
            ' Only an open reader is closed and cleared; a reader that is already closed keeps its
            ' reference until the next ExecuteReader replaces it.
            If _dataReader IsNot Nothing AndAlso _dataReader.IsClosed = False Then
                _dataReader.Close()
                _dataReader = Nothing
            End If
        End Sub
        ''' <summary>
        ''' データリーダーを使用するクエリの実行し、データリーダーを作成する
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ExecuteReader()
            Try
                CloseDataReader()
                ' The new reader starts before its first row; callers must call Read before using
                ' Item or GetValues.
                _dataReader = _command.ExecuteReader
            Catch ex As Exception
                ErrorFunction(ex)
            End Try
        End Sub
        ''' <summary>
        ''' OverLoad ExecuteReader
        ''' </summary>
        ''' <param name="query"></param>
        ''' <remarks></remarks>
        Public Sub ExecuteReader(ByVal query As String)
            _command.CommandText = query
            ExecuteReader()
        End Sub
        ''' <summary>
        ''' パラメータ付きのデータリーダーを使用するクエリの実行し、データリーダーを作成する
        ''' </summary>
        ''' <param name="query"></param>
        ''' <param name="parameter"></param>
        ''' <remarks></remarks>
        Public Sub ExecuteReader(ByVal query As String, _
                                 ByVal parameter As Dictionary(Of String, Object))
            ' Parameters are loaded before the text changes and cleared after execution while the
            ' reader stays open. If execution throws, the clear is skipped and the parameters stay
            ' until the next SetParameters.
            SetParameters(parameter)
            ExecuteReader(query)
            _command.Parameters.Clear()
        End Sub

        ''' <summary>
        ''' クエリの実行(トランザクション処理なし)
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ExecuteNonQuery(Optional ByVal transactionable As Boolean = False)
            ' A transaction starts only when one is requested and none is active, meaning none has
            ' ever started or the last one was finished. For example: call 1 with True begins T1;
            ' call 2 with True reuses T1; after Commit, call 3 with True begins T2. Once assigned,
            ' _command.Transaction stays set, so calls with False made while T1 is open also run
            ' inside T1.
            Try
                CloseDataReader()
                If transactionable = True AndAlso (_isTran = False OrElse _isCommitOrRollback = True) Then
                    _transaction = _connection.BeginTransaction
                    _command.Transaction = _transaction
                    _isTran = True
                    _isCommitOrRollback = False
                End If
                _command.ExecuteNonQuery()
            Catch ex As Exception
                ErrorFunction(ex)
            End Try
        End Sub
        ''' <summary>
        ''' OverLoad ExecuteNonQuery
        ''' </summary>
        ''' <param name="query"></param>
        ''' <remarks></remarks>
        Public Sub ExecuteNonQuery(ByVal query As String, _
                                   Optional ByVal transactionable As Boolean = False, _
                                   Optional ByVal let_commit As Boolean = False)
            _command.CommandText = query
            ExecuteNonQuery(transactionable)
            ' Commit ends the whole current transaction, including any earlier statements that
            ' joined it, not only this one.
            If let_commit = True Then Commit()
        End Sub
        ''' <summary>
        ''' OverLoad ExecuteNonQuery  
        ''' </summary>
        ''' <param name="query"></param>
        ''' <param name="parameter"></param>
        ''' <remarks></remarks>
        Public Sub ExecuteNonQuery(ByVal query As String, _
                                   ByVal parameter As Dictionary(Of String, Object), _
                                   Optional ByVal transactionable As Boolean = False, _
                                   Optional ByVal let_commit As Boolean = False)
            ' Dictionary keys are used as the parameter names, so they must match the placeholders
            ' in query; for example, key "@id" with value 5 serves "DELETE FROM T WHERE id = @id".
            SetParameters(parameter)
            ExecuteNonQuery(query, transactionable, let_commit)
            _command.Parameters.Clear()
        End Sub


        ''' <summary>
        ''' データAdapterを作成する
        ''' </summary>
        ''' <param name="query"></param>
        ''' <remarks></remarks>
        Public Sub CreateDataAdapter(ByVal query As String)
            ' The adapter wraps the shared command and does not run anything until a caller fills
            ' it through DataAdapter, so it runs whatever text and parameters the command holds at
            ' that moment.
            CloseDataReader()
            _command.CommandText = query
            _dataAdapter = New SqlDataAdapter(_command)
        End Sub
        ''' <summary>
        ''' OverLoad CreateDataAdapter
        ''' </summary>
        ''' <param name="query"></param>
        ''' <param name="parameter"></param>
        ''' <remarks></remarks>
        Public Sub CreateDataAdapter(ByVal query As String, _
                                     ByVal parameter As Dictionary(Of String, Object))
            ' Unlike the other parameter overloads, this one does not clear the parameters
            ' afterwards, because the adapter needs them when it is filled later.
            SetParameters(parameter)
            CreateDataAdapter(query)
        End Sub

        ''' <summary>
        ''' パラメータの設定
        ''' </summary>
        ''' <param name="parameter"></param>
        ''' <remarks></remarks>
        Protected Sub SetParameters(ByVal parameter As Dictionary(Of String, Object))
            ' Clearing first means the command carries only this dictionary's entries, added in
            ' the dictionary's enumeration order.
            _command.Parameters.Clear()
            For Each key As String In parameter.Keys
                _command.Parameters.Add( _
                            New SqlParameter(key, parameter(key)))
            Next
        End Sub


        ''' <summary>
        ''' コミット
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Commit()
            ' Does nothing when the transaction is already finished. An InvalidOperationException
            ' is reported without a rollback attempt. Any other failure is rolled back first,
            ' because ErrorFunction throws and nothing after it would run.
            Try
                CloseDataReader()
                If _isCommitOrRollback = True Then Exit Sub
                _transaction.Commit()
                _isCommitOrRollback = True
            Catch exp1 As InvalidOperationException
                ' exp1はRollbackされたもの
                ErrorFunction(exp1)
            Catch exp As Exception
                RollBack()
                ErrorFunction(exp)
            End Try
        End Sub

        ''' <summary>
        ''' ロールバック
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub RollBack()
            ' An InvalidOperationException is ignored and leaves _isCommitOrRollback unchanged;
            ' every other failure goes through ErrorFunction.
            Try
                CloseDataReader()
                If _isCommitOrRollback = True Then Exit Sub
                _transaction.Rollback()
                _isCommitOrRollback = True
            Catch exp1 As InvalidOperationException
                ' exp1はCommitされたもの
            Catch exp As Exception
                ErrorFunction(exp)
            End Try
        End Sub

        ''' <summary>
        ''' データリーダーからの取得　インデックス指定
        ''' </summary>
        ''' <param name="index"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                ' Reads a column of the reader's current row; Read must have returned True first.
                Return _dataReader(index)
            End Get
        End Property
        ''' <summary>
        ''' データリーダーからの取得　インデックス指定
        ''' デフォルト値あり
        ''' </summary>
        ''' <param name="index"></param>
        ''' <param name="default"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public ReadOnly Property Item(ByVal index As Integer, ByVal [default] As Object) As Object
            Get
                ' A database NULL (DBNull) or Nothing becomes the given default; for example, a
                ' NULL column read with default 0 returns 0.
                Dim ret As Object = _dataReader(index)
                If (System.DBNull.Value.Equals(ret) OrElse ret Is Nothing) Then
                    ret = [default]
                End If
                Return ret
            End Get
        End Property


        ''' <summary>
        ''' データリーダーからの取得　キー指定
        ''' </summary>
        ''' <param name="name"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return _dataReader(name)
            End Get
        End Property
        ''' <summary>
        ''' データリーダーからの取得　キー指定
        ''' デフォルト値あり
        ''' </summary>
        ''' <param name="index"></param>
        ''' <param name="default"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public ReadOnly Property Item(ByVal index As String, ByVal [default] As Object) As Object
            Get
                ' Same defaulting as the index overload, but the column is looked up by name.
                Dim ret As Object = _dataReader(index)
                If (System.DBNull.Value.Equals(ret) OrElse ret Is Nothing) Then
                    ret = [default]
                End If
                Return ret
            End Get
        End Property


        ''' <summary>
        ''' データリーダーから値の取得
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetValues() As Object()
            ' The array is sized to the current column count; for example, 3 columns make o(2),
            ' which has three slots, and GetValues fills all of them from the current row.
            Dim count As Integer = _dataReader.FieldCount
            Dim o(count - 1) As Object
            _dataReader.GetValues(o)
            Return o
        End Function


        ''' <summary>
        ''' データが存在するか
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property HasRows() As Boolean
            Get
                Return _dataReader.HasRows
            End Get
        End Property

        ''' <summary>
        ''' データリーダーから一行取得
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Read() As Boolean
            Return _dataReader.Read
        End Function


        ''' <summary>
        ''' フィールドリストを取得
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetFieldList(ByVal table_name As String) As String()
            ' Lists column names by running sp_columns through the shared reader, so any reader
            ' opened earlier is closed. Names are returned in the order the procedure reports
            ' them, and the reader is left open at its end until the next execution.
            Dim ret As New List(Of String)
            Dim sql As String = "EXEC sp_columns @table_name"
            Dim param As New Dictionary(Of String, Object)
            param.Add("@table_name", If(table_name, ""))
            ExecuteReader(sql, param)
            While (Read() = True)
                ret.Add(CStr(Me("COLUMN_NAME")))
            End While
            _command.Parameters.Clear()
            Return ret.ToArray
        End Function

        ''' <summary>
        ''' データの挿入
        ''' </summary>
        ''' <param name="table_name"></param>
        ''' <param name="data"></param>
        ''' <remarks></remarks>
        Public Sub InsertData(ByVal table_name As String, _
                              ByVal data As Dictionary(Of String, Object), _
                              Optional ByVal transactionable As Boolean = False, _
                              Optional ByVal let_commit As Boolean = False)
            ' The column list is fetched first because GetFieldList clears the command's
            ' parameters; adding the parameters before that call would lose them.
            Dim fields As String() = GetFieldList(table_name)
            Dim sql As String
            Dim validFields As New List(Of String)
            ' Keeps only the data keys that match a column name, in column order, and ignores any
            ' other keys. ContainsKey uses the dictionary's own comparer for the match.
            For Each field As String In fields
                If data.ContainsKey(field) = True Then
                    validFields.Add(field)
                End If
            Next
            ' For columns [ID, Name, Note] and data {Name, X}, this gives " INSERT INTO T (
            ' [Name]) VALUES (@vb_Name)". If no key matches, the column list is empty and the
            ' execution error goes through ErrorFunction.
            sql = " INSERT INTO " & table_name & " ( [" & _
                  String.Join("], [", validFields.ToArray) & _
                  "]) VALUES (@vb_" & _
                  String.Join(", @vb_", validFields.ToArray) & ")"

            _command.Parameters.Clear()
            For Each field As String In validFields
                _command.Parameters.Add( _
                    New SqlParameter("@vb_" & field, data(field)))
            Next

            ' This overload does not call SetParameters, so the parameters added just above are
            ' sent as they are.
            ExecuteNonQuery(sql, transactionable, let_commit)

            _command.Parameters.Clear()

        End Sub

        ''' <summary>
        ''' データの更新
        ''' </summary>
        ''' <param name="table_name"></param>
        ''' <param name="data"></param>
        ''' <param name="where"></param>
        ''' <remarks></remarks>
        Public Sub UpdateData(ByVal table_name As String, _
                              ByVal data As Dictionary(Of String, Object), _
                              ByVal where As Dictionary(Of String, Object), _
                              Optional ByVal transactionable As Boolean = False, _
                              Optional ByVal let_commit As Boolean = False)
            ' Like InsertData, this fetches the columns before building parameters, because
            ' GetFieldList clears them.
            Dim fields As String() = GetFieldList(table_name)
            ' UPDATE
            Dim sql As String
            ' テーブル名の指定
            Dim validFields As New List(Of String)
            For Each field As String In fields
                If data.ContainsKey(field) = True Then
                    validFields.Add(field)
                End If
            Next
            sql = " UPDATE " & table_name & " SET "
            ' UPDATE 項目の指定
            Dim strs As New List(Of String)
            For Each field As String In validFields
                ' SET names are written without brackets; each value is bound as @vb_ plus the
                ' column name.
                strs.Add(field & " = @vb_" & field)
            Next
            sql = sql & String.Join(", ", strs.ToArray)
            strs.Clear()
            ' WHERE keys are not checked against the table's columns. The @wh_ prefix keeps them
            ' apart from the SET parameters: data {ID=4} with where {ID=3} yields "SET ID = @vb_ID
            ' WHERE ID = @wh_ID".
            For Each key As String In where.Keys
                strs.Add(key & " = @wh_" & key)
            Next
            'Where 句の追加
            If 0 < strs.Count Then
                ' With an empty where dictionary no WHERE clause is added, so the update applies
                ' to every row.
                sql = sql & " WHERE " & String.Join(" AND ", strs.ToArray)
            End If
            _command.Parameters.Clear()
            For Each field As String In validFields
                _command.Parameters.Add( _
                    New SqlParameter("@vb_" & field, data(field)))
            Next
            For Each key As String In where.Keys
                _command.Parameters.Add( _
                    New SqlParameter("@wh_" & key, where(key)))
            Next
            ExecuteNonQuery(sql, transactionable, let_commit)

            _command.Parameters.Clear()

        End Sub
        ''' <summary>
        ''' データの更新
        ''' </summary>
        ''' <param name="table_name"></param>
        ''' <param name="data"></param>
        ''' <param name="where"></param>
        ''' <remarks></remarks>
        Public Sub UpdateData(ByVal table_name As String, _
                              ByVal data As Dictionary(Of String, Object), _
                              Optional ByVal where As String = "", _
                              Optional ByVal transactionable As Boolean = False, _
                              Optional ByVal let_commit As Boolean = False)

            Dim fields As String() = GetFieldList(table_name)
            ' UPDATE
            Dim sql As String
            ' テーブル名の指定
            Dim validFields As New List(Of String)
            For Each field As String In fields
                If data.ContainsKey(field) = True Then
                    validFields.Add(field)
                End If
            Next
            sql = " UPDATE " & table_name & " SET "
            ' UPDATE 項目の指定
            Dim strs As New List(Of String)
            For Each field As String In validFields
                strs.Add(field & " = @vb_" & field)
            Next
            sql = sql & String.Join(", ", strs.ToArray)
            ' WHERE 句の追加
            where = where.Trim
            If where <> "" Then
                If where.ToUpper.StartsWith("WHERE") = False Then
                    where = " WHERE " & where
                End If
            End If
            sql = sql & " " & where
            ' パラメータの設定
            _command.Parameters.Clear()
            For Each field As String In validFields
                _command.Parameters.Add( _
                    New SqlParameter("@vb_" & field, data(field)))
            Next
            ExecuteNonQuery(sql, transactionable, let_commit)

            _command.Parameters.Clear()

        End Sub


        ''' <summary>
        ''' データの削除
        ''' </summary>
        ''' <param name="table_name"></param>
        ''' <param name="where"></param>
        ''' <remarks></remarks>
        Public Sub DeleteData(ByVal table_name As String, _
                            ByVal where As Dictionary(Of String, Object), _
                            Optional ByVal transactionable As Boolean = False, _
                            Optional ByVal let_commit As Boolean = False)
            ' Unlike insert and update, this does not look up columns, so every key goes into the
            ' WHERE clause as given.
            Dim sql As String = "DELETE FROM " & table_name
            Dim strs As New List(Of String)
            For Each key As String In where.Keys
                strs.Add(key & " = @wh_" & key)
            Next
            'Where 句の追加
            If 0 < strs.Count Then
                ' An empty where dictionary leaves no WHERE clause, so every row of the table is
                ' deleted.
                sql = sql & " WHERE " & String.Join(" AND ", strs.ToArray)
            End If
            _command.Parameters.Clear()
            For Each key As String In where.Keys
                _command.Parameters.Add( _
                    New SqlParameter("@wh_" & key, where(key)))
            Next
            ExecuteNonQuery(sql, transactionable, let_commit)

            _command.Parameters.Clear()

        End Sub
        ''' <summary>
        ''' データの削除
        ''' </summary>
        ''' <param name="table_name"></param>
        ''' <param name="where"></param>
        ''' <remarks></remarks>
        Public Sub DeleteData(ByVal table_name As String, _
                              Optional ByVal where As String = "", _
                              Optional ByVal transactionable As Boolean = False, _
                              Optional ByVal let_commit As Boolean = False)

            ' No parameters are set or cleared here; any parameters still on the shared command
            ' are sent with this statement.
            Dim sql As String = "DELETE FROM " & table_name

            ' WHERE 句の追加
            where = where.Trim
            If where <> "" Then
                If where.ToUpper.StartsWith("WHERE") = False Then
                    where = " WHERE " & where
                End If
            End If
            sql = sql & " " & where

            ExecuteNonQuery(sql, transactionable, let_commit)

        End Sub


        ''' <summary>
        ''' 　エラーメッセージ出力
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub WriteDebugMessage()
            ' Each line is the timestamp, the place prefix and the stored message, separated by
            ' spaces.
            Dim msg As String = _
                String.Concat(Now.ToString(TIMESTAMP_FORMAT), _
                                " ", _errorPlace, " ", _errorMessage)

            If ErrorLogFlag Then
                Try
                    ' Appends to the log file in Shift-JIS. Any write failure is swallowed so that
                    ' logging never replaces the exception ErrorFunction throws next.
                    Using sw As New System.IO.StreamWriter(ErrorLogName, True, ShiftJisEncoding)
                        sw.WriteLine(msg)
                    End Using
                Catch
                    ' 何もしない
                End Try
            End If
        End Sub

        ''' <summary>
        ''' 検索結果の一列を取得
        ''' </summary>
        ''' <param name="field_name"></param>
        ''' <param name="table_name"></param>
        ''' <param name="where"></param>
        ''' <param name="order_by"></param>
        ''' <param name="default"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function DLookup(ByVal field_name As String, _
                                ByVal table_name As String, _
                                Optional ByVal where As String = "", _
                                Optional ByVal order_by As String = "", _
                                Optional ByVal [default] As Object = Nothing) As Object
            ' Builds "SELECT TOP 1" from the given pieces inserted verbatim. An empty table_name
            ' omits FROM, as in DLookup("GETDATE()", ""). In VB, comparing a Nothing string with
            ' "" counts as equal, so Nothing pieces are skipped too.
            Dim ret As Object = [default]
            Dim sql As String = " SELECT TOP 1 " & field_name
            If table_name <> "" Then
                sql = sql & " FROM " & table_name
            End If
            If where <> "" Then
                sql = sql & " WHERE " & where
            End If
            If order_by <> "" Then
                sql = sql & " ORDER BY " & order_by
            End If
            ExecuteReader(sql)
            ' When no row comes back, or the first column is NULL, the default is returned; the
            ' reader stays open until the next execution.
            If Read() Then
                ret = Me.Item(0, [default])
            End If
            Return ret
        End Function
        ''' <summary>
        ''' 検索結果の一列を取得
        ''' </summary>
        ''' <param name="sql"></param>
        ''' <param name="param"></param>
        ''' <param name="default"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function DLookup(ByVal sql As String, _
                                Optional ByVal param As Dictionary(Of String, Object) = Nothing, _
                                Optional ByVal [default] As Object = Nothing) As Object
            Dim ret As Object = [default]
            ' With no dictionary, any parameters already on the command are kept; the parameter
            ' overload replaces them and clears them after execution.
            If param Is Nothing Then
                ExecuteReader(sql)
            Else
                ExecuteReader(sql, param)
            End If
            If Read() Then
                ret = Me.Item(0, [default])
            End If
            Return ret
        End Function

        ''' <summary>
        ''' 検索結果をscalarで取得（第一行、第一列目)
        ''' </summary>
        ''' <param name="field_name">対象のフィールド</param>
        ''' <param name="table_name">テーブル元</param>
        ''' <param name="where">検索条件</param>
        ''' <param name="order_by">結果の並び順</param>
        ''' <param name="default">検索結果がNULLだった場合のデフォルト値</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExecuteScalar(ByVal field_name As String, _
                                ByVal table_name As String, _
                                Optional ByVal where As String = "", _
                                Optional ByVal order_by As String = "", _
                                Optional ByVal [default] As Object = Nothing) As Object
            Dim sql As String
            Dim ret As Object = Nothing
            sql = " SELECT TOP 1 " & field_name
            ' Builds the same SELECT TOP 1 text as DLookup, but reads the value with
            ' ExecuteScalar, so no reader is left open.
            If Not String.IsNullOrEmpty(table_name) Then
                sql = sql & " FROM " & table_name
            End If
            If Not String.IsNullOrEmpty(where) Then
                sql = sql & " WHERE " & where
            End If
            If Not String.IsNullOrEmpty(order_by) Then
                sql = sql & " ORDER BY " & order_by
            End If
            _command.CommandText = sql
            ' Server errors here are not caught, so they surface as the original exception rather
            ' than through ErrorFunction.
            ret = ExecuteScalar()
            If (ret Is Nothing OrElse DBNull.Value.Equals(ret)) Then
                ret = [default]
            End If
            Return ret
        End Function
        ''' <summary>
        ''' 検索結果をscalarで取得（第一行、第一列目)
        ''' </summary>
        ''' <param name="sql">実行文</param>
        ''' <param name="param">パラメータ 省略可</param>
        ''' <param name="default">検索結果がNULLだった場合のデフォルト値</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExecuteScalar(ByVal sql As String, _
                                      ByVal param As Dictionary(Of String, Object), _
                                      ByVal [default] As Object) As Object
            Dim ret As Object = Nothing
            _command.CommandText = sql
            ' Parameters are loaded only for a non-empty dictionary, and they are not cleared
            ' afterwards, so they remain on the command until the next call clears them.
            If param IsNot Nothing Then
                If 0 < param.Count Then
                    SetParameters(param)
                End If
            End If
            ret = ExecuteScalar()
            If (ret Is Nothing OrElse DBNull.Value.Equals(ret)) Then
                ret = [default]
            End If
            Return ret
        End Function
        ''' <summary>
        ''' 検索結果をscalarで取得（第一行、第一列目)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ExecuteScalar() As Object
            ' ExecuteScalar returns Nothing when there is no row and DBNull when the value is
            ' NULL; both public overloads turn either into the default.
            CloseDataReader()
            Return _command.ExecuteScalar
        End Function
        ''' <summary>
        ''' 後処理
        ''' </summary>
        ''' <remarks></remarks>
        Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Cleanup runs in this order: roll back a transaction still pending while the
            ' connection is open, close the reader, dispose the adapter, the command and then the
            ' connection. The disposing flag is not used, and after the first call, later calls do
            ' nothing.
            If Not Me.disposedValue Then
                ' コミット、ロールバック処理
                If _isTran = True AndAlso _isCommitOrRollback = False Then
                    RollBack()
                End If
                ' データリーダーを閉じる
                CloseDataReader()
                If _dataAdapter IsNot Nothing Then
                    _dataAdapter.Dispose()
                    _dataAdapter = Nothing
                End If

                If _command IsNot Nothing Then
                    _command.Dispose()
                    _command = Nothing
                End If
                If _connection IsNot Nothing Then
                    _connection.Close()
                    _connection.Dispose()
                    _connection = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
