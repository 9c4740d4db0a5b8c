Imports System.Data.SQLite
Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' Each job through DataBaseTool.exe run under Mono as a user runs it, in a folder of its own.
''' </summary>
Public Class DataBaseToolTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own new folder, because xUnit builds a new instance per test. That keeps
    ''' each test's database and files apart, and Dispose deletes the folder.
    ''' </summary>
    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private mOutput As String

    Public Sub New()
        Directory.CreateDirectory(mDir)
        ' One name is non-ASCII and one contains a comma, so output encoding and CSV quoting are
        ' both exercised.
        Write("create.sql", "create table item (id integer, name text, price integer);" & vbLf &
              "insert into item values (1, 'りんご', 120);" & vbLf &
              "insert into item values (2, 'pen, blue', 80);")
        Write("select.sql", "select * from item order by id")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mDir, True)
    End Sub

    Private Sub Write(vName As String, vText As String, Optional vEncoding As Encoding = Nothing)
        ' Files default to UTF-8 without a BOM. The import test passes Shift_JIS explicitly.
        File.WriteAllText(Path.Combine(mDir, vName), vText, If(vEncoding, New UTF8Encoding(False)))
    End Sub

    Private Function Read(vName As String) As String
        Return File.ReadAllText(Path.Combine(mDir, vName))
    End Function

    ''' <summary>
    ''' Returns the exit code as the signed value that Main returned.
    ''' </summary>
    Private Function Run(ParamArray vArgs() As String) As Integer
        ' Arguments are joined with spaces and not quoted, so a single string such as "select.sql
        ' -Dtest.db" reaches the tool as separate arguments.
        Dim vInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DataBaseTool.exe") & """ " & String.Join(" ", vArgs))
        vInfo.WorkingDirectory = mDir
        vInfo.UseShellExecute = False
        vInfo.RedirectStandardOutput = True
        vInfo.StandardOutputEncoding = Encoding.UTF8
        ' The child gets a UTF-8 locale so its console output matches the UTF-8 decoding set just
        ' above.
        vInfo.EnvironmentVariables("LANG") = "C.UTF-8"
        Using vProcess As Process = Process.Start(vInfo)
            ' Output is read to the end before WaitForExit, so the child cannot stall on a full
            ' output pipe.
            mOutput = vProcess.StandardOutput.ReadToEnd()
            vProcess.WaitForExit()
            ' The process exit code arrives as 0 to 255. Values above 127 are shifted down by 256,
            ' so 206 becomes -50 and 242 becomes -14.
            Return CSByte(If(vProcess.ExitCode > 127, vProcess.ExitCode - 256, vProcess.ExitCode))
        End Using
    End Function

    <Fact>
    Public Sub Help_prints_the_usage()
        Assert.Equal(0, Run("-?"))
        Assert.Contains("Code:-14 Message:入力ファイルが見つかりません。", mOutput)
    End Sub

    <Fact>
    Public Sub Execute_creates_the_database_and_runs_the_statements()
        ' -E executes the file's statements, and -D names the database file, which is created when
        ' it is absent.
        Assert.Equal(0, Run("create.sql", "-E", "-Dtest.db"))
        Using vConnection As New SQLiteConnection("Data Source=" & Path.Combine(mDir, "test.db"))
            vConnection.Open()
            Assert.Equal("pen, blue", New SQLiteCommand("select name from item where price = 80", vConnection).ExecuteScalar())
        End Using
    End Sub

    <Fact>
    Public Sub Select_prints_each_row_as_csv_or_tsv()
        Run("create.sql", "-E", "-Dtest.db")
        Assert.Equal(0, Run("select.sql", "-Dtest.db"))
        ' With CSV, only the field holding a comma is quoted. With -T the fields are tab-separated
        ' and nothing is quoted. Each row ends with LF alone.
        Assert.Equal("1,りんご,120" & vbLf & "2,""pen, blue"",80" & vbLf, mOutput)
        Assert.Equal(0, Run("select.sql", "-Dtest.db", "-T"))
        Assert.Equal("1" & vbTab & "りんご" & vbTab & "120" & vbLf & "2" & vbTab & "pen, blue" & vbTab & "80" & vbLf, mOutput)
        Write("null.sql", "select null, 1")
        Assert.Equal(0, Run("null.sql", "-Dtest.db"))
        ' A NULL column comes out as an empty field.
        Assert.Equal(",1" & vbLf, mOutput)
    End Sub

    <Fact>
    Public Sub Output_template_expands_each_row()
        Run("create.sql", "-E", "-Dtest.db")
        Write("out.txt", "{%GET_FIELD_VALUES_IN_TSV(table,2-3)}|{%IF({%GET_FIELD_VALUES_IN_CSV(table,3)}>100,high,low)}|{%LEFTB({%GET_FIELD_VALUES_IN_TSV(table,2)},4)}")
        Assert.Equal(0, Run("select.sql", "-Dtest.db", "-Uout.txt", "-T"))
        ' LEFTB counts a non-ASCII character as two bytes. So 4 bytes keep "りん" from りんご but
        ' "pen," from "pen, blue".
        Assert.Equal("りんご" & vbTab & "120|high|りん" & vbLf & "pen, blue" & vbTab & "80|low|pen," & vbLf, mOutput)
    End Sub

    <Fact>
    Public Sub Output_file_is_written_or_appended()
        Run("create.sql", "-E", "-Dtest.db")
        Write("one.sql", "select name from item where id = 1")
        ' -O sends the rows to the file instead of standard output, and -A appends to it; the next
        ' run without -A overwrites it.
        Assert.Equal(0, Run("one.sql", "-Dtest.db", "-Oout.csv"))
        Assert.Equal(0, Run("one.sql", "-Dtest.db", "-Oout.csv", "-A"))
        Assert.Equal("", mOutput)
        Assert.Equal("りんご" & vbLf & "りんご" & vbLf, Read("out.csv"))
        Run("one.sql", "-Dtest.db", "-Oout.csv")
        Assert.Equal("りんご" & vbLf, Read("out.csv"))
        ' With -I, the first file is read as CSV data. The template is expanded per record, with
        ' the record registered as "in", and the resulting SQL is run. Here row 2's name keeps its
        ' CSV quotes in out.csv.
        Write("in.txt", "select name from item where id = {%GET_FIELD_VALUES_IN_CSV(in,1)}")
        Write("in.csv", "2" & vbCrLf)
        Assert.Equal(0, Run("in.csv", "-Dtest.db", "-Iin.txt", "-Oout.csv", "-A"))
        Assert.Equal("りんご" & vbLf & """pen, blue""" & vbLf, Read("out.csv"))
    End Sub

    <Fact>
    Public Sub Csv_import_runs_the_input_template_per_record()
        Run("create.sql", "-E", "-Dtest.db")
        ' The CSV macro quotes a name that contains a comma, so REPLACE strips the quote
        ' characters before the name is put inside the SQL string literal.
        Write("in.txt", "insert into item values ({%GET_FIELD_VALUES_IN_CSV(in,1)}, '{%REPLACE({%GET_FIELD_VALUES_IN_CSV(in,2)},"",)}', {%GET_FIELD_VALUES_IN_CSV(in,3)})")
        ' The data file is Shift_JIS and starts with a header line. -S2 starts at the second
        ' record, so only rows 3 and 4 are inserted.
        Write("in.csv", "id,name,price" & vbCrLf & "3,""みかん, 大"",50" & vbCrLf & "4,ぶどう,70" & vbCrLf, Encoding.GetEncoding("shift_jis"))
        Assert.Equal(0, Run("in.csv", "-Dtest.db", "-Iin.txt", "-S2", "-E"))
        Run("select.sql", "-Dtest.db")
        Assert.EndsWith("3,""みかん, 大"",50" & vbLf & "4,ぶどう,70" & vbLf, mOutput)

        Write("bad.csv", "5,ok,1" & vbCrLf & "6,bad,x" & vbCrLf, Encoding.GetEncoding("shift_jis"))
        ' Record 2 expands to SQL with the bare word x as a value. The tool exits with -50 and
        ' reports the record number and the SQL.
        Assert.Equal(-50, Run("bad.csv", "-Dtest.db", "-Iin.txt", "-E"))
        Assert.StartsWith("実行エラー 行:2 SQL:""insert into item values (6, 'bad', x)""", mOutput)
        Run("select.sql", "-Dtest.db")
        ' Record 5 was valid, yet it is not in the table, so a failing record leaves none of that
        ' file's inserts behind.
        Assert.DoesNotContain("5,ok,1", mOutput)
    End Sub

    <Fact>
    Public Sub Message_file_takes_the_error_message()
        ' With -M, the error message goes to the named file and standard output stays empty.
        Assert.Equal(-14, Run("missing.sql", "-Dtest.db", "-Merr.txt"))
        Assert.Equal("", mOutput)
        Assert.Equal("入力ファイルが見つかりません。" & vbLf, Read("err.txt"))
    End Sub

    ''' <summary>
    ''' Each case is valid except at one point, so the code returned shows which check fires. The
    ''' second -13 case shows an unknown switch is reported before -3's missing database folder.
    ''' </summary>
    <Theory>
    <InlineData(-1, "-Dtest.db")>
    <InlineData(-2, "select.sql")>
    <InlineData(-3, "select.sql -Dnofolder/test.db")>
    <InlineData(-4, "select.sql -D")>
    <InlineData(-5, "select.sql -Dtest.db -O")>
    <InlineData(-6, "select.sql -Dtest.db -Inone.txt")>
    <InlineData(-7, "select.sql -Dtest.db -I")>
    <InlineData(-8, "select.sql -Dtest.db -Sx")>
    <InlineData(-9, "select.sql -Dtest.db -S")>
    <InlineData(-10, "select.sql -Dtest.db -Unone.txt")>
    <InlineData(-11, "select.sql -Dtest.db -U")>
    <InlineData(-12, "select.sql -Dtest.db -M")>
    <InlineData(-13, "select.sql -Dtest.db -X")>
    <InlineData(-13, "select.sql -X -Dnofolder/test.db")>
    <InlineData(-14, "none.sql -Dtest.db")>
    Public Sub Argument_checks_return_their_codes_in_order(vCode As Integer, vArgs As String)
        Assert.Equal(vCode, Run(vArgs))
    End Sub
End Class
