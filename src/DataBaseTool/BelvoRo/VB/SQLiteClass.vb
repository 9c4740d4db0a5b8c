Imports System.Data.SQLite

Namespace DataBaseTool.BelvoRo.VB
Public Class SQLiteClass

    ''' <summary>
    ''' Handlers get a wrapper around the reader while it sits on the current row. They must read
    ''' that row inside the handler, because Read moves the same reader to the next row afterwards.
    ''' </summary>
    Public Delegate Sub eReadEventHandler(ByRef vReader As MySQLiteDataReader)

    ''' <summary>
    ''' Readの実行時に発生するEvent
    ''' </summary>
    Public Event eRead As eReadEventHandler
    ''' <summary>
    ''' One connection serves every command in this class. The constructor opens it and Disconnect
    ''' closes it.
    ''' </summary>
    Private mConnect As New SQLiteConnection()
    ''' <summary>
    ''' Only BeginTransaction sets this. Commit and Rollback use it directly, so BeginTransaction
    ''' must come first or they hit Nothing.
    ''' </summary>
    Private mTrans As SQLiteTransaction
    Private mSQL As String

    ''' <summary>
    ''' Connectionの実態。
    ''' </summary>
    Public ReadOnly Property Connect() As SQLiteConnection
        Get
            Connect = mConnect
        End Get
    End Property

    ''' <summary>
    ''' 最後に実行されたSQL文
    ''' </summary>
    Public Property SQL() As String
        Get
            SQL = mSQL
        End Get
        Set(ByVal value As String)
            mSQL = value
        End Set
    End Property

    ''' <summary>
    ''' コンストラクター
    ''' </summary>
    ''' <param name="vFilePath">ファイルパス</param>
    ''' <remarks>ConnectStringとしてDataSourceのみを設定している。</remarks>
    Public Sub New(ByVal vFilePath As String)

        With mConnect
            .ConnectionString = "Data Source=" & vFilePath & ";Version=3;"
            ' The connection opens in the constructor, so a bad path fails in New and every later
            ' method can assume an open connection.
            .Open()
        End With

    End Sub


    ''' <summary>
    ''' トランザクションの開始
    ''' </summary>
    Public Sub BeginTransaction()
        ' Each call replaces the stored transaction, so Commit and Rollback act on the most recent
        ' one.
        mTrans = mConnect.BeginTransaction()
    End Sub

    ''' <summary>
    ''' コミット
    ''' </summary>
    Public Sub Commit()

        mTrans.Commit()

    End Sub

    ''' <summary>
    ''' 巻き戻し
    ''' </summary>
    Public Sub Rollback()
        mTrans.Rollback()
    End Sub

    ''' <summary>
    ''' ExecuteNonQueryの実行
    ''' </summary>
    ''' <param name="vSql">実行するＳＱＬ文</param>
    Public Sub ExecuteNonQuery(ByVal vSql As String)

        ' The statement is recorded before it runs, so the SQL property shows it even if execution
        ' throws.
        mSQL = vSql
        Dim cmd = mConnect.CreateCommand
        cmd.CommandText = vSql
        cmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' ExecuteReaderの実行。
    ''' </summary>
    ''' <param name="vSQL">SQL文</param>
    ''' <returns>SQLiteDataReader</returns>
    Public Function GetReader(ByVal vSQL As String) As SQLiteDataReader

        mSQL = vSQL
        Dim SQLCmd As SQLiteCommand = New SQLiteCommand(vSQL, mConnect)
        ' The reader comes back open; the caller owns it and must close it.
        GetReader = SQLCmd.ExecuteReader()
    End Function

    ''' <summary>
    ''' ExecuteReaderの実行とともに実行される。
    ''' </summary>
    ''' <param name="vSQL">SQL文  </param>
    ''' <remarks>Readの実行。　実行と同時にeReadイベントが発生する。</remarks>
    Public Sub Read(ByVal vSQL As String)

        mSQL = vSQL
        Dim SQLCmd As SQLiteCommand = New SQLiteCommand(vSQL, mConnect)
        Dim Reader = SQLCmd.ExecuteReader()
        With Reader
            ' Every row raises eRead once, with a fresh wrapper over the same reader. An empty
            ' result raises no event.
            While (.Read)
                RaiseEvent eRead(New MySQLiteDataReader(Reader))
            End While
            ' The reader is closed only after the loop ends, so no handler ever sees a closed
            ' reader.
            .Close()
        End With
        Reader = Nothing
    End Sub

    ''' <summary>
    ''' vTableNameがテーブル名として存在するかを返す。
    ''' </summary>
    ''' <param name="vTableName">テーブル名</param>
    ''' <returns>True:存在している</returns>
    Public Function ExistsTable(ByVal vTableName As String) As Boolean

        ExistsTable = ExistsAny(vTableName, "table")

    End Function

    ''' <summary>
    ''' vViewNameがビュー名として存在するかを返す。
    ''' </summary>
    ''' <param name="vViewName">ビュー名</param>
    ''' <returns>True:存在している</returns>
    Public Function ExistsView(ByVal vViewName As String) As Boolean

        ExistsView = ExistsAny(vViewName, "view")

    End Function

    ''' <summary>
    ''' vIndexNameがインデックス名として存在するかを返す。
    ''' </summary>
    ''' <param name="vIndexName">インデックス名</param>
    ''' <returns>True:存在している</returns>
    Public Function ExistsIndex(ByVal vIndexName As String) As Boolean

        ExistsIndex = ExistsAny(vIndexName, "index")

    End Function

    ''' <summary>
    ''' The three Exists methods share this check. It returns True when the count of sqlite_master
    ''' rows matching both type and name is not zero.
    ''' </summary>
    Private Function ExistsAny(ByVal vName As String, ByVal vTypeName As String) As Boolean

        Dim SQL2 As SqlCreateClass = New SqlCreateClass()
        Dim lvSQL As String

        ' select count(*) from sqlite_master where type = vTypeName and name = vName

        SQL2.PushItem("count(*)")
        SQL2.TableName = "sqlite_master"
        With SQL2
            ' Two arguments create the block named 条件, with "and" joining its conditions. The
            ' one-argument call below then fetches that same block, so this order is required.
            With .Block("and", "条件")
                .AddOperator("type", "=", vTypeName)
                .AddOperator("name", "=", vName)
            End With
            .Where = .Block("条件").CreateWhere
        End With
        lvSQL = SQL2.CreateSelect


        ' If no row comes back, the result stays at its default of False.
        Using Cmd As New SQLiteCommand(lvSQL, mConnect), Reader As SQLiteDataReader = Cmd.ExecuteReader()
        While (Reader.Read())
            If Reader.GetInt16(0) = 0 Then
                ExistsAny = False
            Else
                ExistsAny = True
            End If
        End While
        End Using

    End Function

    ''' <summary>
    ''' ＳＱＬ Count(*)を求める。ＳＱＬ文を作成してから実行している。
    ''' </summary>
    ''' <param name="vTableName">テーブル名</param>
    ''' <returns>レコード数</returns>
    Public Function GetRecordCount(ByVal vTableName As String, Optional ByVal vWhere As String = "") As Integer

        ' vWhere goes in after "where" as given: ("items", "qty > 3") builds select count(*) from
        ' items where qty > 3. An empty vWhere counts every row.
        Dim obj As SqlCreateClass = New SqlCreateClass()
        Dim lvSQL As String

        obj.PushItem("count(*)")
        obj.TableName = vTableName
        obj.Where = vWhere
        lvSQL = obj.CreateSelect

        Using Cmd As New SQLiteCommand(lvSQL, mConnect), Reader As SQLiteDataReader = Cmd.ExecuteReader()
        While (Reader.Read())
            ' The first row's count is returned at once, and leaving through Exit Function still
            ' disposes the command and reader.
            GetRecordCount = Reader.GetInt32(0)
            Exit Function
        End While
        End Using
        ' Reached only when the query returns no row.
        GetRecordCount = 0
    End Function
    ''' <summary>
    ''' Disconnect
    ''' </summary>
    Public Sub Disconnect()

        ' This only closes the connection; the Connect property still returns the same connection,
        ' now closed.
        mConnect.Close()

    End Sub
End Class

End Namespace
