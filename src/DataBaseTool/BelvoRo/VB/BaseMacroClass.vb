' Evaluates string macros for a tokenizer. The constructor registers each macro name with the
' tokenizer's word data, and Macro passes a name and its argument list to one private handler that
' returns the result as a string. Handlers check the argument count and any numeric arguments, and
' throw an Exception with a syntax-error message when a check fails. The byte-based handlers
' measure text in Shift_JIS bytes; LEFTB and RIGHTB rewrite their arguments into MIDB form and
' delegate to MidB. FORMAT and DATE both use _FormatDateTimeJp, which expands Japanese weekday and
' era tokens before normal .NET date formatting.
Namespace DataBaseTool.BelvoRo.VB
Public Class BaseMacroClass
    ''' <summary>
    ''' Held untyped, so WordData and Thread are resolved by late binding at run time.
    ''' </summary>
    Protected mStringTokenizer
    Sub New(vStringTokens)
        mStringTokenizer = vStringTokens
        ' Registers the same names that Macro dispatches on, so a new macro needs both an entry
        ' here and a Case there.
        With mStringTokenizer.WordData.Thread("予約語")
            .AddData("", "TRIM")
            .AddData("", "LEN")
            .AddData("", "LEFT")
            .AddData("", "MID")
            .AddData("", "RIGHT")
            .AddData("", "LENB")
            .AddData("", "LEFTB")
            .AddData("", "MIDB")
            .AddData("", "RIGHTB")
            .AddData("", "REPLACE")
            .AddData("", "REGEX_REPLACE")
            .AddData("", "REGEX_CAPTURE")
            .AddData("", "FORMAT")
            .AddData("", "STRING")
            .AddData("", "DATE")
        End With
    End Sub
    ''' <summary>
    ''' An unrecognised name yields an empty string rather than an error.
    ''' </summary>
    Public Function Macro(ByRef vMacroName As String, ByRef vArray As ArrayList) As String
        Try
            Select Case vMacroName
                Case "TRIM"
                    Macro = _Trim(vArray)
                Case "LEN"
                    Macro = _Len(vArray)
                Case "LEFT"
                    Macro = _Left(vArray)
                Case "MID"
                    Macro = _Mid(vArray)
                Case "RIGHT"
                    Macro = _Right(vArray)
                Case "LENB"
                    Macro = LenB(vArray)
                Case "LEFTB"
                    Macro = LeftB(vArray)
                Case "MIDB"
                    Macro = MidB(vArray)
                Case "RIGHTB"
                    Macro = RightB(vArray)
                Case "REPLACE"
                    Macro = _Replace(vArray)
                Case "REGEX_REPLACE"
                    Macro = RegexReplace(vArray)
                Case "REGEX_CAPTURE"
                    Macro = RegexCapture(vArray)
                Case "FORMAT"
                    Macro = _Format(vArray)

                Case "STRING"
                    Macro = _String(vArray)
                Case "DATE"
                    Macro = _Date(vArray)

                Case Else
                    Macro = ""
            End Select
        Catch ex As Exception
            ' Any failure, including argument checks and parse overflows, is rethrown as a plain
            ' Exception that carries only the original message.
            Throw New Exception(ex.Message)
        End Try

    End Function

    Private Function _Trim(ByVal vArray As ArrayList) As String
        If vArray.Count <> 1 Then
            Throw New Exception("文法エラー TRIMマクロの引数は1つ指定してください。")
        End If

        ' Strips runs of half-width and full-width spaces from both ends only; tabs and inner
        ' spaces are kept.
        Return System.Text.RegularExpressions.Regex.Replace(System.Text.RegularExpressions.Regex.Replace(vArray(0).ToString(), "^(?: |　)+", ""), "(?: |　)+$", "")
    End Function
    Private Function _Len(ByVal vArray As ArrayList) As String
        If vArray.Count <> 1 Then
            Throw New Exception("文法エラー LENマクロの引数は1つ指定してください。")
        End If

        ' Counts UTF-16 characters, so a full-width character counts as 1; LENB gives the byte
        ' count instead.
        Return vArray(0).ToString.Length
    End Function

    Private Function _Left(ByVal vArray As ArrayList) As String
        If vArray.Count <> 2 Then
            Throw New Exception("文法エラー LEFTマクロの引数は2つ指定してください。")
        End If
        If Not IsNumeric(vArray(1).ToString) Then
            Throw New Exception("文法エラー LEFTマクロの2番目の引数は数字を指定してください。")
        End If
        Return Left(vArray(0).ToString, vArray(1))
    End Function
    Private Function _Mid(ByVal vArray As ArrayList) As String
        If vArray.Count < 2 Then
            Throw New Exception("文法エラー MIDマクロの引数は2つ以上指定してください。")
        End If
        If Not IsNumeric(vArray(1).ToString) Then
            Throw New Exception("文法エラー MIDマクロの2番目の引数は数字を指定してください。")
        End If
        ' MID positions are 1-based: "abcdef", 3, 2 takes Substring(2, 2), which is "cd".
        Dim vBase As String = vArray(0).ToString
        Dim vStart As Integer = Integer.Parse(vArray(1).ToString)
        ' A start past the end returns an empty string instead of letting Substring throw.
        If vBase.Length < vStart Then
            Return ""
        End If
        If vArray.Count < 3 Then
            Return vBase.Substring(vStart - 1)
        Else
            If Not IsNumeric(vArray(2).ToString) Then
                Throw New Exception("文法エラー MIDマクロの3番目の引数は数字を指定してください。")
            End If
            Dim vLen As Integer = Integer.Parse(vArray(2).ToString)
            ' A length that reaches past the end is clipped: "abcdef", 5, 10 returns "ef".
            If vBase.Length < vStart - 1 + vLen Then
                Return vBase.Substring(vStart - 1)
            Else
                Return vBase.Substring(vStart - 1, vLen)
            End If
        End If
    End Function
    Private Function _Right(ByVal vArray As ArrayList) As String
        If vArray.Count <> 2 Then
            Throw New Exception("文法エラー RIGHTマクロの引数は2つ指定してください。")
        End If
        If Not IsNumeric(vArray(1).ToString) Then
            Throw New Exception("文法エラー RIGHTマクロの2番目の引数は数字を指定してください。")
        End If
        Return Right(vArray(0).ToString, vArray(1))
    End Function
    Private Function LenB(ByVal vArray As ArrayList) As String
        If vArray.Count <> 1 Then
            Throw New Exception("文法エラー LENマクロの引数は1つ指定してください。")
        End If

        ' Shift_JIS counts half-width characters as 1 byte and most full-width ones as 2, so "aあ"
        ' gives 3.
        Return System.Text.Encoding.GetEncoding("shift_jis").GetByteCount(vArray(0).ToString)
    End Function

    Private Function LeftB(ByVal vArray As ArrayList) As String
        If vArray.Count <> 2 Then
            Throw New Exception("文法エラー LEFTBマクロの引数は2つ指定してください。")
        End If
        If Not IsNumeric(vArray(1).ToString) Then
            Throw New Exception("文法エラー LEFTBマクロの2番目の引数は数字を指定してください。")
        End If
        ' LEFTB is MIDB from byte 1 with the given byte length.
        Return MidB(New ArrayList From {vArray(0), "1", vArray(1)})
    End Function
    Private Function MidB(ByVal vArray As ArrayList) As String
        If vArray.Count < 2 Then
            Throw New Exception("文法エラー MIDマクロの引数は2つ以上指定してください。")
        End If
        If Not IsNumeric(vArray(1).ToString) Then
            Throw New Exception("文法エラー MIDマクロの2番目の引数は数字を指定してください。")
        End If

        Dim vBase As String = vArray(0).ToString
        Dim vStart As Integer = Integer.Parse(vArray(1).ToString)

        Dim vLen As Integer
        If vArray.Count < 3 Then
            ' Without a length, the whole string's byte count is used, and it is clipped below to
            ' what remains.
            vLen = CInt(LenB(vArray.GetRange(0, 1)))
        Else
            If Not IsNumeric(vArray(2).ToString) Then
                Throw New Exception("文法エラー MIDマクロの3番目の引数は数字を指定してください。")
            End If
            vLen = Integer.Parse(vArray(2).ToString)
        End If

        Dim enc = System.Text.Encoding.GetEncoding("shift_jis")
        Dim bytes As Byte() = enc.GetBytes(vBase)

        Dim vCount As Integer = 0
        Dim vByteCount As Integer = 0
        ' Skips whole characters until at least start - 1 bytes are consumed, and vCount counts
        ' the characters skipped. If a 2-byte character straddles the start, it is skipped whole,
        ' so the result begins after it.
        For i As Integer = 0 To vBase.Length - 1
            If vByteCount >= (vStart - 1) Then
                Exit For
            End If
            Dim vWord As String = vBase.Substring(i, 1)
            Dim vWordByte As Integer = enc.GetByteCount(vWord)
            vByteCount += vWordByte
            vCount += 1
        Next

        ' The string ran out before the start byte.
        If vByteCount < vStart - 1 Then
            Return ""
        End If

        Dim vRealLen As Integer = vLen
        ' Clips the length to the bytes left after the skipped prefix.
        If (vByteCount + vRealLen) > bytes.Length Then
            vRealLen = bytes.Length - vByteCount
        End If
        If vRealLen <= 0 Then
            Return ""
        End If

        ' Decodes the byte window only to learn how many characters it spans, then takes that many
        ' characters from the original string. For example, "aあb" (4 bytes) with start 2 and
        ' length 3 skips "a", decodes 3 bytes from offset 1 as "あb", and returns "あb".
        Dim rtnString As String = vBase.Substring(vCount, enc.GetString(bytes, vByteCount, vRealLen).Length)
        ' Drops trailing characters until the result fits in vRealLen bytes, so a 2-byte character
        ' cut by the end of the window is left out rather than split.
        While enc.GetByteCount(rtnString) > vRealLen
            rtnString = rtnString.Substring(0, rtnString.Length - 1)
        End While
        Return rtnString
    End Function

    Private Function RightB(ByVal vArray As ArrayList) As String
        If vArray.Count <> 2 Then
            Throw New Exception("文法エラー RIGHTBマクロの引数は2つ指定してください。")
        End If
        If Not IsNumeric(vArray(1).ToString) Then
            Throw New Exception("文法エラー RIGHTBマクロの2番目の引数は数字を指定してください。")
        End If

        ' Rewrites the argument list in place, including the caller's list, into MIDB form: start
        ' = total bytes - n + 1, length n.
        If vArray.Count < 3 Then
            vArray.Add(vArray(1))
        Else
            vArray(2) = vArray(1)
        End If

        ' For "aあb" with n = 2 this gives start 3 and length 2; MidB skips "a" and "あ", clips the
        ' length to 1 and returns "b", so a 2-byte character crossed by the boundary is not
        ' returned.
        vArray(1) = (LenB(vArray.GetRange(0, 1)) - Integer.Parse(CStr(vArray(2))) + 1)

        Return MidB(vArray)
    End Function

    Private Function _Replace(ByVal vArray As ArrayList) As String
        If vArray.Count <> 3 Then
            Throw New Exception("文法エラー REPLACEマクロの引数は3つ指定してください。")
        End If

        ' Replaces every literal occurrence; no pattern syntax applies.
        Return vArray(0).ToString.Replace(vArray(1).ToString, vArray(2).ToString)
    End Function

    Private Function RegexReplace(ByVal vArray As ArrayList) As String
        If vArray.Count <> 3 Then
            Throw New Exception("文法エラー REGEX_REPLACEマクロの引数は3つ指定してください。")
        End If

        ' The second argument is a .NET regular expression, and the third may use $1-style group
        ' references.
        Return System.Text.RegularExpressions.Regex.Replace(vArray(0).ToString, vArray(1).ToString, vArray(2).ToString)
    End Function

    Private Function RegexCapture(ByVal vArray As ArrayList) As String
        If vArray.Count < 2 Then
            Throw New Exception("文法エラー REGEX_CAPTUREマクロの引数は2つ以上指定してください。")
        End If

        Dim vOptions As System.Text.RegularExpressions.RegexOptions = System.Text.RegularExpressions.RegexOptions.None
        ' Flags are read only when exactly three arguments are given: any "i" enables IgnoreCase
        ' and any "m" enables Multiline, while other letters are ignored.
        If vArray.Count = 3 Then
            If vArray(2).ToString.IndexOf("i") >= 0 Then
                vOptions = vOptions Or System.Text.RegularExpressions.RegexOptions.IgnoreCase
            End If
            If vArray(2).ToString.IndexOf("m") >= 0 Then
                vOptions = vOptions Or System.Text.RegularExpressions.RegexOptions.Multiline
            End If
        End If
        ' The argument order is pattern first and input second, the reverse of Regex.Match.
        Dim vMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(vArray(1).ToString, vArray(0).ToString, vOptions)
        ' Returns group 1 only; a failed match or a pattern without groups gives an empty string.
        If vMatch.Success And vMatch.Groups.Count > 1 Then
            Return vMatch.Groups(1).Value
        End If
        Return ""
    End Function

    Private Function _Format(ByVal vArray As ArrayList) As String
        If vArray.Count <> 2 Then
            Throw New Exception("文法エラー FORMATマクロの引数は2つ指定してください。")
        End If

        Dim vInt As Integer
        Dim vDbl As Double
        Dim vDateTime As DateTime
        ' Uses the first interpretation that parses, in the order Integer, Double, DateTime, so
        ' "12" is formatted as an Integer and "3.5" as a Double.
        If Integer.TryParse(vArray(0), vInt) Then
            Return Format(vInt, vArray(1).ToString)
        ElseIf Double.TryParse(vArray(0), vDbl) Then
            Return Format(vDbl, vArray(1).ToString)
        ElseIf DateTime.TryParse(vArray(0), vDateTime) Then
            Return _FormatDateTimeJp(vDateTime, vArray(1).ToString)
        Else
            ' Text that parses as none of these goes through Format as a string.
            Return Format(vArray(0).ToString, vArray(1).ToString)
        End If
    End Function

    ''' <summary>
    ''' Expands Japanese tokens that the .NET date formatter lacks and then passes the rest to
    ''' DateTime.ToString: aaaa and aaa give the weekday, ggg, gg and g give the era, and ee and e
    ''' give the year within the era.
    ''' </summary>
    Private Function _FormatDateTimeJp(ByVal d As DateTime, ByVal FormatDateTime As String) As String
        If FormatDateTime.IndexOf("a") >= 0 Then
            Dim LongDayOfWeekJp() As String = {"日曜日", "月曜日", "火曜日", "水曜日", "木曜日", "金曜日", "土曜日"}
            Dim ShortDayOfWeekJp() As String = {"日", "月", "火", "水", "木", "金", "土"}
            ' The longer token is replaced first so that "aaaa" is not consumed as "aaa" plus a
            ' stray "a".
            FormatDateTime = FormatDateTime.Replace("aaaa", LongDayOfWeekJp(CInt(d.DayOfWeek)))
            FormatDateTime = FormatDateTime.Replace("aaa", ShortDayOfWeekJp(CInt(d.DayOfWeek)))
        End If
        If FormatDateTime.IndexOf("g") >= 0 Or FormatDateTime.IndexOf("e") >= 0 Then
            ' Era start dates as yyyymmdd integers, newest first; the trailing 0 guarantees that
            ' the search below finds a match.
            Dim eraDef() As Integer = {
                20190501,   '令和
                19890108,   '平成
                19261226,   '昭和
                19120731,   '大正
                18680101,   '明治
                0
                }
            ' Packing the date as yyyymmdd lets integer comparison order dates.
            Dim ymd As Integer = d.Year * 10000 + d.Month * 100 + d.Day
            Dim index As Integer
            ' Stops at the newest era that starts on or before the date.
            For index = 0 To eraDef.Length - 1
                If ymd >= eraDef(index) Then
                    Exit For
                End If
            Next
            ' The era year is the year minus the era's start year plus 1, so any date in the era's
            ' first calendar year gives 1.
            Dim eraYear As Integer = CInt(d.Year - Math.Floor(eraDef(index) / 10000) + 1)
            Dim eraName() As String = {"令和", "平成", "昭和", "大正", "明治", "?"}
            Dim eraNameShort() As String = {"令", "平", "昭", "大", "明", "?"}
            ' H and M are escaped because they are the hour and month specifiers in the later
            ' ToString call.
            Dim eraNameOnly() As String = {"R", "\H", "S", "T", "\M", "?"}
            ' ggg, gg and g are replaced in that order, and ee before e, so shorter tokens never
            ' eat parts of longer ones; replacing every g also keeps the .NET g era specifier from
            ' reaching ToString.
            FormatDateTime = FormatDateTime.Replace("ggg", eraName(index))
            FormatDateTime = FormatDateTime.Replace("gg", eraNameShort(index))
            FormatDateTime = FormatDateTime.Replace("g", eraNameOnly(index))
            FormatDateTime = FormatDateTime.Replace("ee", eraYear.ToString("D2"))
            FormatDateTime = FormatDateTime.Replace("e", eraYear.ToString())
        End If
        Return d.ToString(FormatDateTime)
    End Function

    ''' <summary>
    ''' Uses the first argument as a composite format string and the rest as its items; a single
    ''' argument is returned unchanged.
    ''' </summary>
    Private Function _Format2(ByVal vArray As ArrayList) As String
        If vArray.Count < 1 Then
            Throw New Exception("文法エラー FORMATマクロの引数は1つ以上指定してください。")
        End If

        If vArray.Count < 2 Then
            Return vArray(0).ToString
        End If
        Return String.Format(vArray(0).ToString, vArray.GetRange(1, vArray.Count - 1).ToArray)
    End Function
    Private Function _String(ByVal vArray As ArrayList) As String
        If vArray.Count <> 2 Then
            Throw New Exception("文法エラー STRINGマクロの引数は2つ指定してください。")
        End If
        Dim vInt As Integer
        ' The repeat count must be an integer, and a zero or negative count yields an empty
        ' string.
        If Not Integer.TryParse(vArray(1).ToString, vInt) Then
            Throw New Exception("文法エラー STRINGマクロの引数の繰り返し回数は整数で指定してください。")
        End If

        Dim vWord As String = vArray(0).ToString
        Dim vLen As Integer = vArray(1)

        If vLen < 0 Then
            Return ""
        End If

        ' A single character uses the String constructor, while longer or empty text is appended
        ' vLen times.
        If vWord.Length <> 1 Then
            Dim sb As New System.Text.StringBuilder
            For i = 1 To vLen
                sb.Append(vWord)
            Next
            Return sb.ToString
        Else
            Return New String(CType(vWord, Char), vLen)
        End If

    End Function

    ''' <summary>
    ''' The first argument is the format passed to _FormatDateTimeJp; an optional second argument
    ''' shifts the current time before formatting.
    ''' </summary>
    Private Function _Date(ByVal vArray As ArrayList) As String
        If vArray.Count < 1 Then
            Throw New Exception("文法エラー DATEマクロの引数は1つ以上指定してください。")
        End If
        Dim d As DateTime = System.DateTime.Now
        If vArray.Count > 1 Then
            ' The offset is a sign, digits and one unit letter, so "-2w" gives AddDays(-14), M
            ' means months and m means minutes. Any other text is ignored and the current time is
            ' used.
            Dim vMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(vArray(1).ToString, "^([+-])(\d+)([qyMdwhms])$")
            If vMatch.Success Then
                Dim signCalc As Integer = 1
                ' Digits beyond the Integer range throw here, and Macro rethrows the message.
                Dim timeCalc As Integer = Integer.Parse(vMatch.Groups(2).Value)
                Dim timeConv As String = vMatch.Groups(3).Value
                If vMatch.Groups(1).Value = "-" Then
                    signCalc = signCalc * -1
                End If
                Select Case timeConv
                    Case "q"   '四半期
                        ' A quarter is three months.
                        d = d.AddMonths(timeCalc * 3 * signCalc)
                    Case "y"
                        d = d.AddYears(timeCalc * signCalc)
                    Case "M"
                        d = d.AddMonths(timeCalc * signCalc)
                    Case "d"
                        d = d.AddDays(timeCalc * signCalc)
                    Case "w"
                        d = d.AddDays(timeCalc * 7 * signCalc)
                    Case "h"
                        d = d.AddHours(timeCalc * signCalc)
                    Case "m"
                        d = d.AddMinutes(timeCalc * signCalc)
                    Case "s"
                        d = d.AddSeconds(timeCalc * signCalc)
                    Case Else
                        '何もしない
                End Select
            End If
        End If

        Return _FormatDateTimeJp(d, vArray(0).ToString)
    End Function

End Class
End Namespace
