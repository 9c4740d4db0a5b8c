' Runs SQL against an SQLite database file, either once from a text file or once per CSV row by
' expanding an input template through a macro parser. Main checks the switches and maps each
' failure to a negative return code, then hands off to SqlExec. Result rows reach mSQLite_eRead
' through the wrapper's eRead event, where they are formatted and written to a file or the
' console. The tokenizer, macro class, parser and data manager are shared module state, and the
' names "in" and "table" in mDataManager are what templates read.
Imports System.Text
Imports DataBaseTool.BelvoRo.VB


Namespace DataBaseTool
Module Module1

    ''' <summary>
    ''' Assigned first thing in Main and read by every other method to test switches and fetch their
    ''' arguments.
    ''' </summary>
    Private mCommand As CommandLineClass

    ''' <summary>
    ''' Declared WithEvents so that mSQLite_eRead receives its eRead events. It stays Nothing until
    ''' the D switch is processed, which is why Main's Finally block checks it before disconnecting.
    ''' </summary>
    Private WithEvents mSQLite As SQLiteClass = Nothing

    ''' <summary>
    ''' Return code of Main: 0 on success, or one of the negative codes listed in the help text
    ''' (plus -99 for unexpected errors).
    ''' </summary>
    Private mRetrunValue As Integer

    ''' <summary>
    ''' Output file writer. It is created by SqlExec only when O is given; otherwise it stays
    ''' Nothing and results go to the console.
    ''' </summary>
    Private mOut As FileStreamClass

    ''' <summary>
    ''' Shared with AppMacroClass, so objects registered here by name ("in" for the CSV reader,
    ''' "table" for query results) become visible to template macros.
    ''' </summary>
    Private mDataManager As New AppDataManagerClass

    Private mSt As StringTokenizerOfeDocArrangementClass

    Private mParse As ParseOfeDocArrangementClass

    Private mAppMacro As AppMacroClass

    ''' <summary>
    ''' Set only when a CSV row fails, so Main's error message can report the row number. In the
    ''' plain SQL-file path it keeps its default and the message shows row 0.
    ''' </summary>
    Private mLineCounter As Long

    Private mSql As String


    ''' <summary>
    ''' Validates the command line, runs SqlExec and converts failures into return codes. Every
    ''' path, including the early returns, passes through the Finally block that disconnects the
    ''' database.
    ''' </summary>
    Public Function Main(cmdArgs() As String) As Integer
        Try
            mRetrunValue = 0

            mCommand = New BelvoRo.VB.CommandLineClass(cmdArgs, True)

            ' Help is checked first; it prints usage and returns 0 without validating anything
            ' else.
            If mCommand.Switch.Exists("?") Then
                Console.WriteLine("◆使用方法")
                Console.WriteLine("書式 : DataBaseTool 入力ファイル名 -Dデータベースファイル名 [-E] [-I入力テンプレートファイル名] [-Sデータ開始行] [-O出力ファイル名] [-A] [-T] [-U出力テンプレートファイル名][-Mメッセージ出力ファイル名]")
                Console.WriteLine("")
                Console.WriteLine("入力ファイルはIオプションを指定した場合はCSVファイル、指定しない場合はSQLが記述されたテキストファイルを指定してください。")
                Console.WriteLine("Dオプションは必ず指定してください。データベースファイルが存在しない場合は自動作成します。")
                Console.WriteLine("Eオプションを指定した場合は結果を返さないSQL(insertやupdate、delete)として処理を実行します。Eオプションを指定しないの場合は結果を返すSQL(select)として処理を実行します。")
                Console.WriteLine("Iオプションを指定した場合、入力ファイルで指定されたCSVを読み込み、1行毎にIオプションで指定されたテンプレートファイルを展開して実行します。またSオプションを指定することでCSVファイルのデータ開始行を指定できます。")
                Console.WriteLine("Oオプションを指定した場合、結果をファイルに出力します。指定しない場合は、結果を標準出力に出力します。")
                Console.WriteLine("Oオプションが指定されている場合に、Aオプションを指定すると出力ファイルに追記します。Aオプションが指定されていない場合は上書きとなります。")
                Console.WriteLine("Tオプションを指定した場合、出力データはタブ区切り形式となります。指定しない場合はCSV形式となります。")
                Console.WriteLine("Uオプションを指定した場合、出力データは出力テンプレートファイルの書式に従って出力されます。(Tオプションは無視されます。)")
                Console.WriteLine("Mオプションを指定した場合、エラーメッセージをファイルに出力します。指定しない場合は、標準出力に出力します。")
                Console.WriteLine("")
                Console.WriteLine("例1 : DataBaseTool create.txt -E -Dtest.db")
                Console.WriteLine("例2 : DataBaseTool master.csv -Dtest.db -Iin_template.txt -E")
                Console.WriteLine("例3 : DataBaseTool select.txt -Dtest.db -Uout_template.txt -Oout.txt -Merr.txt")
                Console.WriteLine("")
                Console.WriteLine("◆リターンコード")
                Console.WriteLine("Code: 0 正常")
                Console.WriteLine("Code:-1 Message:入力ファイルが指定されていません。入力ファイルを指定してください。")
                Console.WriteLine("Code:-2 Message:Dスイッチが指定されていません。Dスイッチは必ず指定してください。")
                Console.WriteLine("Code:-3 Message:Dスイッチ引数で指定されたデータベースファイルが作成、又はオープンできません。")
                Console.WriteLine("Code:-4 Message:Dスイッチ引数が指定されていません。データベースファイル名を指定してください。")
                Console.WriteLine("Code:-5 Message:Oスイッチ引数が指定されていません。")
                Console.WriteLine("Code:-6 Message:Iスイッチ引数で指定された入力テンプレートファイルが見つかりません。")
                Console.WriteLine("Code:-7 Message:Iスイッチ引数が指定されていません。入力テンプレートファイル名を指定してください。")
                Console.WriteLine("Code:-8 Message:Sスイッチ引数は整数を指定してください。")
                Console.WriteLine("Code:-9 Message:Sスイッチ引数が指定されていません。データ開始行を指定してください。")
                Console.WriteLine("Code:-10 Message:Uスイッチ引数で指定された出力テンプレートファイルが見つかりません。")
                Console.WriteLine("Code:-11 Message:Uスイッチ引数が指定されていません。出力テンプレートファイル名を指定してください。")
                Console.WriteLine("Code:-12 Message:Mスイッチ引数(メッセージファイル)が指定されていません。")
                Console.WriteLine("Code:-13 Message:仕様外のスイッチが指定されました。")
                Console.WriteLine("Code:-14 Message:入力ファイルが見つかりません。")
                Console.WriteLine("Code:-50 Message:実行エラー。")
                Return mRetrunValue
            End If

            ' Exactly one positional file is required, so both zero files and two or more files
            ' give -1.
            If mCommand.File.Count <> 1 Then
                OutputMessage("入力ファイルが指定されていません。入力ファイルを指定してください。")
                mRetrunValue = -1
                Return mRetrunValue
            End If

            ' D is required even when the loop below would otherwise accept every switch; checking
            ' it here gives -2 before any other switch is examined.
            If Not mCommand.Switch.Exists("D") Then
                OutputMessage("Dスイッチが指定されていません。Dスイッチは必ず指定してください。")
                mRetrunValue = -2
                Return mRetrunValue
            End If
            ' Switches are checked in the order Switch.Key yields them, and the first failure
            ' returns at once. E, A and T take no argument, and any unlisted key gives -13.
            ' Because D opens the database inside this loop, a later failing switch returns after
            ' the database is already open.
            For Each vKey As String In mCommand.Switch.Key
                Select Case vKey
                    Case "D"
                        With mCommand.SwitchArgument
                            If .Exists(vKey) Then

                                Try
                                    ' Constructing the wrapper creates or opens the database file;
                                    ' any exception from it maps to -3.
                                    mSQLite = New SQLiteClass(.DataValue(vKey))


                                Catch ex As Exception
                                    OutputMessage("Dスイッチ引数で指定されたデータベースファイルが作成、又はオープンできません。" & ex.Message)
                                    mRetrunValue = -3
                                    Return mRetrunValue
                                End Try
                            Else
                                OutputMessage("Dスイッチ引数が指定されていません。データベースファイル名を指定してください。")
                                mRetrunValue = -4
                                Return mRetrunValue
                            End If
                        End With
                    Case "E"
                        '何もしない
                    Case "O"
                        If Not mCommand.SwitchArgument.Exists(vKey) Then
                            OutputMessage("Oスイッチ引数(出力ファイル)が指定されていません。")
                            mRetrunValue = -5
                            Return mRetrunValue
                        End If
                    Case "A"
                        '何もしない
                    Case "T"
                        '何もしない
                    Case "I"
                        With mCommand.SwitchArgument
                            If .Exists(vKey) Then
                                If Not System.IO.File.Exists(.DataValue(vKey)) Then
                                    OutputMessage("Iスイッチ引数で指定された入力テンプレートファイルが見つかりません。")
                                    mRetrunValue = -6
                                    Return mRetrunValue
                                End If
                            Else
                                OutputMessage("Iスイッチ引数が指定されていません。入力テンプレートファイル名を指定してください。")
                                mRetrunValue = -7
                                Return mRetrunValue
                            End If
                        End With
                    Case "S"
                        With mCommand.SwitchArgument
                            If .Exists(vKey) Then
                                Dim vStartRow As Integer
                                ' Only the format is checked here; the parsed value is discarded,
                                ' and SqlExec converts the same argument again.
                                If Not Integer.TryParse(.DataValue(vKey), vStartRow) Then
                                    OutputMessage("Sスイッチ引数は整数を指定してください。")
                                    mRetrunValue = -8
                                    Return mRetrunValue
                                End If
                            Else
                                OutputMessage("Sスイッチ引数が指定されていません。データ開始行を指定してください。")
                                mRetrunValue = -9
                                Return mRetrunValue
                            End If
                        End With
                    Case "U"
                        With mCommand.SwitchArgument
                            If .Exists(vKey) Then
                                If Not System.IO.File.Exists(.DataValue(vKey)) Then
                                    OutputMessage("Uスイッチ引数で指定された出力テンプレートファイルが見つかりません。")
                                    mRetrunValue = -10
                                    Return mRetrunValue
                                End If
                            Else
                                OutputMessage("Uスイッチ引数が指定されていません。出力テンプレートファイル名を指定してください。")
                                mRetrunValue = -11
                                Return mRetrunValue
                            End If
                        End With
                    Case "M"
                        If Not mCommand.SwitchArgument.Exists(vKey) Then
                            OutputMessage("Mスイッチ引数(メッセージファイル)が指定されていません。")
                            mRetrunValue = -12
                            Return mRetrunValue
                        End If
                    Case Else
                        OutputMessage("仕様外のスイッチが指定されました。")
                        mRetrunValue = -13
                        Return mRetrunValue
                End Select
            Next

            ' The input file's existence is checked only after all switches pass and the database
            ' is open.
            If Not System.IO.File.Exists(mCommand.File.DataValueOfNumber(1)) Then
                OutputMessage("入力ファイルが見つかりません。")
                mRetrunValue = -14
                Return mRetrunValue
            End If

            ' Any exception from SqlExec becomes -50. The output file is disposed first so it is
            ' released, and the message includes the row and SQL recorded by SqlExec.
            Try
                SqlExec()

            Catch ex As Exception
                If mOut IsNot Nothing Then
                    mOut.Dispose()
                End If
                OutputMessage("実行エラー 行:" & mLineCounter & " SQL:""" & mSql & """ " & ex.Message)
                mRetrunValue = -50
                Return mRetrunValue
            End Try

            Return mRetrunValue

        Catch ex As Exception
            OutputMessage("予期しないエラー" & ex.Message)
            mRetrunValue = -99
            Return mRetrunValue

        Finally
            If mSQLite IsNot Nothing Then
                mSQLite.Disconnect()
            End If

        End Try

    End Function

    Private Sub SqlExec()

        Dim vIn As New FileStreamClass()
        ' Counts CSV lines read, starting at 1, and is compared with the start row. For example,
        ' with -S3 the first two lines are read but skipped, and the template runs from the third
        ' line on.
        Dim vRowCounter As Long = 1
        ' Row numbers are 1-based.
        Dim vStartRow As Integer = 1
        Dim vSql As String = ""

        '字句解析、構文解析及び、予約語マクロクラスの初期化
        mSt = New StringTokenizerOfeDocArrangementClass
        ' Construction order matters: the macro class takes the tokenizer and data manager, and
        ' the parser takes both. ParseMacro relies on all three.
        mAppMacro = New AppMacroClass(mSt, mDataManager)
        mParse = New ParseOfeDocArrangementClass(mSt, mAppMacro)

        If mCommand.Switch.Exists("I") Then
            Dim vCsvFile As String = mCommand.File.DataValueOfNumber(1)
            ' The CSV is decoded as Shift_JIS and split on commas with escaping enabled.
            Dim vCsv As New SvReader(vCsvFile, System.Text.Encoding.GetEncoding("shift_jis"))
            Dim vTempateIn As New FileStreamClass

            ' The template is read once, and its whole text, Data(0), is reused for every row.
            vTempateIn.ReadToEnd(mCommand.SwitchArgument.DataValue("I"))

            vCsv.Delimiter = ","
            vCsv.Escape = True

            ' Registering the reader as "in" lets template macros pull fields from the row most
            ' recently read.
            mDataManager.AddObjectByName("in", vCsv, AppDataManagerClass.enumObjectTypeByName.Svreader)
            If mCommand.Switch.Exists("O") Then
                mOut = New FileStreamClass(mCommand.SwitchArgument.DataValue("O"), mCommand.Switch.Exists("A"), Nothing, "")
            End If
            If mCommand.Switch.Exists("E") Then
                ' With E, all rows run in one transaction: a failing row rolls back every earlier
                ' row, and otherwise a single commit follows the last row.
                mSQLite.BeginTransaction()
            End If
            '入力テンプレートを解析して実行するフェーズ
            If mCommand.Switch.Exists("S") Then
                ' The string argument is converted implicitly to Integer; Main has already
                ' confirmed that it parses.
                vStartRow = mCommand.SwitchArgument.DataValue("S")
            End If
            '入力データの行数だけ繰り返す
            While vCsv.Peek > -1
                '次行を読み込み
                vCsv.ReadLineSv()
                Try
                    If vRowCounter >= vStartRow Then
                        ' The template is expanded again for each row because its macros read the
                        ' current CSV row.
                        vSql = ParseMacro(vTempateIn.Data(0))
                        If mCommand.Switch.Exists("E") Then
                            mSQLite.ExecuteNonQuery(vSql)
                        Else
                            mSQLite.Read(vSql)
                        End If
                    End If
                    ' The counter is advanced only after a successful row, so on failure it still
                    ' holds the failing row's number for the error message.
                    vRowCounter += 1

                Catch ex As Exception
                    ' Records the row and SQL for Main's message, closes the CSV and, with E,
                    ' rolls back before the exception is rethrown.
                    mLineCounter = vRowCounter
                    mSql = vSql
                    vCsv.Close()
                    If mCommand.Switch.Exists("E") Then
                        mSQLite.Rollback()
                    End If
                    Throw ex
                End Try
            End While
            vCsv.Close()
            If mCommand.Switch.Exists("E") Then
                mSQLite.Commit()
            End If
        Else
            ' The whole file is passed as one SQL text in a single call, with no explicit
            ' transaction.
            vIn.ReadToEnd(mCommand.File.DataValueOfNumber(1))

            If mCommand.Switch.Exists("O") Then
                ' Append mode follows A, matching the single-expression form used in the CSV path.
                If mCommand.Switch.Exists("A") Then
                    mOut = New FileStreamClass(mCommand.SwitchArgument.DataValue("O"), True, Nothing, "")
                Else
                    mOut = New FileStreamClass(mCommand.SwitchArgument.DataValue("O"), False, Nothing, "")
                End If
            End If

            If mCommand.Switch.Exists("E") Then
                mSQLite.ExecuteNonQuery(vIn.Data(0))
            Else
                mSQLite.Read(vIn.Data(0))
            End If
        End If

        ' Normal close; on failure Main disposes the writer instead.
        If mOut IsNot Nothing Then
            mOut.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Handles eRead from mSQLite. It publishes the reader's current row under "table", registered
    ''' twice with different types: the reader itself and the row's values as a string array.
    ''' </summary>
    Private Sub mSQLite_eRead(ByRef vReader As MySQLiteDataReader) Handles mSQLite.eRead
        mDataManager.AddObjectByName("table", vReader.SQLiteDataReader, AppDataManagerClass.enumObjectTypeByName.SQLiteDataReader)

        Dim vObject As New List(Of String)
        ' Only visible fields are copied, and each value is converted with ToString.
        For Index As Integer = 0 To vReader.SQLiteDataReader.VisibleFieldCount - 1
            vObject.Add(vReader.SQLiteDataReader.GetValue(Index).ToString)
        Next

        mDataManager.AddObjectByName("table", vObject.ToArray, AppDataManagerClass.enumObjectTypeByName.Record)

        '出力テンプレート解析
        Dim vTempateOut As New FileStreamClass
        Dim vOutData As String
        If mCommand.Switch.Exists("U") Then
            ' The output template file is read again on every event.
            vTempateOut.ReadToEnd(mCommand.SwitchArgument.DataValue("U"))
            vOutData = ParseMacro(vTempateOut.Data(0))
        Else
            '出力テンプレートの指定がなかった場合はテーブルのデータをTSV又はCSV形式で出力する
            If mCommand.Switch.Exists("T") Then
                ' Without a U template, a built-in macro template formats the "table" record as
                ' TSV when T is given and as CSV otherwise.
                vOutData = ParseMacro("{%GET_FIELD_VALUES_IN_TSV(table,1-)}")
            Else
                vOutData = ParseMacro("{%GET_FIELD_VALUES_IN_CSV(table,1-)}")
            End If
        End If

        If mCommand.Switch.Exists("O") Then
            ' This relies on SqlExec having created mOut whenever O is present.
            mOut.WriteLineNow(vOutData)
        Else
            Console.WriteLine(vOutData)
        End If


    End Sub

    ''' <summary>
    ''' Clearing the tokenizer before setting new text keeps state from the previous expansion out
    ''' of this one; Entry parses the text and returns the expanded result.
    ''' </summary>
    Private Function ParseMacro(vText As String) As String
        mSt.Clear()
        mSt.Text = vText
        Return mParse.Entry
    End Function

    Private Sub OutputMessage(vMessage As String)
        ' The message file is opened without append on each call, so each message replaces the
        ' previous one. Line breaks are removed to keep it on one line, and if the file cannot be
        ' opened the message goes to the console instead.
        If mCommand.Switch.Exists("M") Then
            Try
                Dim vMessageOutObj As New FileStreamClass(mCommand.SwitchArgument.DataValue("M"), False, Nothing, "")
                vMessageOutObj.WriteLineNow(vMessage.Replace(vbNewLine, ""))
                vMessageOutObj.Dispose()
            Catch ex As Exception
                Console.WriteLine("Mオプションのファイルオープンエラー " & ex.Message)
                Console.WriteLine(vMessage)
            End Try
        Else
            Console.WriteLine(vMessage)
        End If

    End Sub

End Module


End Namespace
