Imports System.IO
Imports System.Text
Imports DataBaseTool.BelvoRo.VB
Imports Xunit

''' <summary>
''' The rules the jobs rest on: the template language, the macros, SvReader and the switches.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Expands a template as Module1's ParseMacro does, with "table" holding one record.
    ''' </summary>
    Private Function Expand(vText As String) As String
        Dim vManager As New AppDataManagerClass
        ' The record holds a quote and a comma, so the CSV and TSV macros show their quoting
        ' rules.
        vManager.AddObjectByName("table", New String() {"1", "a""b", "x,y"}, AppDataManagerClass.enumObjectTypeByName.Record)
        Dim vSt As New StringTokenizerOfeDocArrangementClass
        Dim vParse As New ParseOfeDocArrangementClass(vSt, New AppMacroClass(vSt, vManager))
        vSt.Clear()
        vSt.Text = vText
        Return vParse.Entry
    End Function

    ''' <summary>
    ''' Backslash escapes apply only inside macros. IF does not expand its untaken branch, so the
    ''' faulty LEFT and L_IDX(z) there never throw. LOOP with count 0 outputs nothing. Unknown
    ''' brackets and macros pass through as text. LEN(a(b) gives 3. CSV quotes only fields holding a
    ''' quote or comma, doubling the quote, while TSV quotes nothing. LENB(aあ) is 1 + 2 = 3.
    ''' </summary>
    <Theory>
    <InlineData("あ a\,b \\", "あ a\,b \\")>
    <InlineData("{%REPLACE(a\,b,\,,\\)}", "a\b")>
    <InlineData("{%LEFT({%TRIM(  abc  )},2)}", "ab")>
    <InlineData("{%IF(3>2,yes,no)}", "yes")>
    <InlineData("{%IF(10<9,yes,no)}", "no")>
    <InlineData("{%IF(abc!=abd,yes,no)}", "yes")>
    <InlineData("{%IF(1=2,{%LEFT(a)}[L_IDX(z)],ok)}", "ok")>
    <InlineData("{%LOOP:i:2({%LOOP:j:2([L_IDX(i)][L_IDX(j)] )})}", "11 12 21 22 ")>
    <InlineData("{%LOOP:i:0(x[L_IDX(i)])}y", "y")>
    <InlineData("[x] {%X(1)} {%LEN(a(b)}", "[x] {%X(1)} 3")>
    <InlineData("{%GET_FIELD_VALUES_IN_CSV(table,1-)}", "1,""a""""b"",""x,y""")>
    <InlineData("{%GET_FIELD_VALUES_IN_TSV(table,3,1)}", "x,y" & vbTab & "1")>
    <InlineData("{%LENB(aあ)}{%MIDB(あいう,2,4)}{%RIGHTB(aあい,3)}", "3いうい")>
    <InlineData("{%REGEX_REPLACE(a1b22,\d+,#)}{%REGEX_CAPTURE(x(\d+),ax42)}", "a#b#42")>
    <InlineData("{%FORMAT(7,000)}{%STRING(ab,2)}{%MID(abcde,4,5)}{%RIGHT(abc,2)}", "007ababdebc")>
    <InlineData("{%FORMAT(2019/05/01,gggee)}{%FORMAT(2019/04/30,gge)}", "令和01平31")>
    Public Sub Templates_expand(vText As String, vExpected As String)
        Assert.Equal(vExpected, Expand(vText))
    End Sub

    ''' <summary>
    ''' Each case checks that the message contains the given text. An IF with no comparison operator
    ''' counts as a syntax error.
    ''' </summary>
    <Theory>
    <InlineData("{%IF(abc,yes,no)}", "文法エラー:")>
    <InlineData("{%LEFT(abc,1", "文法エラー:")>
    <InlineData("{%LOOP:i:x()}", "繰り返し回数が数字ではありません")>
    <InlineData("[L_IDX(i)]", "L_IDXで指定されたループキーワード(i)が存在しません")>
    <InlineData("{%LEFT(abc)}", "LEFTマクロの引数は2つ")>
    <InlineData("{%MID(abc,x)}", "MIDマクロの2番目の引数は数字")>
    <InlineData("{%GET_FIELD_VALUES_IN_CSV(table)}", "GET_FIELD_VALUES_IN_CSVマクロの引数は2つ以上")>
    <InlineData("{%GET_FIELD_VALUES_IN_CSV(in,1)}", "inは登録されていません")>
    <InlineData("{%GET_FIELD_VALUES_IN_CSV(table,a)}", "列指定の構文が誤っています")>
    Public Sub Template_errors_throw(vText As String, vMessage As String)
        Assert.Contains(vMessage, Assert.ThrowsAny(Of Exception)(Function() Expand(vText)).Message)
    End Sub

    <Fact>
    Public Sub Date_macro_moves_from_now()
        ' The DATE macro's second argument moves the current date, and -1y goes back one year.
        Assert.Equal(Date.Now.AddYears(-1).Year.ToString, Expand("{%DATE(yyyy,-1y)}"))
    End Sub

    <Fact>
    Public Sub SvReader_reads_quoted_fields()
        Dim vFile As String = Path.GetTempFileName()
        ' The first record's quoted field spans a CR LF. That record ends with LF alone, and the
        ' last record ends at end of file with an empty quoted field.
        File.WriteAllText(vFile, "a,""b,""""c""""" & vbCrLf & "d"",e" & vbLf & "f,""""")
        Dim vReader As New SvReader(vFile, Encoding.UTF8)
        vReader.Escape = True
        Assert.Equal(New String() {"a", "b,""c""" & vbCrLf & "d", "e"}, vReader.ReadLineSv())
        Assert.Equal(New String() {"f", ""}, vReader.ReadLineSv())
        Assert.Equal(New String() {"f", ""}, vReader.Record)
        ' Peek returning -1 shows that both records used up the whole file.
        Assert.Equal(-1, vReader.Peek)
        vReader.Close()
        File.Delete(vFile)
    End Sub

    <Fact>
    Public Sub CommandLine_splits_files_and_switches()
        ' A leading - or / marks a switch. The key is upper-cased, and the rest of the switch is
        ' its argument, so "-dTest.db" gives D with "Test.db", while "/e" gives E with no
        ' argument. The bare "-" is counted neither as a file nor as a switch.
        Dim vCommand As New CommandLineClass({"in.csv", "-dTest.db", "/e", "-", "x.txt"}, True)
        Assert.Equal(2, vCommand.File.Count)
        Assert.Equal("D,E", vCommand.Switch.GetAllDataKey(","))
        Assert.Equal("Test.db", vCommand.SwitchArgument.DataValue("D"))
        Assert.False(vCommand.SwitchArgument.Exists("E"))
    End Sub
End Class
