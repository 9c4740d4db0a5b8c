' Builds delimited text records from field arrays and picks fields out of a record by 1-based
' column specs. CreateSv joins fields with a delimiter, optionally enclosing and escaping them,
' and GetFieldSpecifiedColumn expands single numbers and ranges into a new field array.
Imports System.Text.RegularExpressions

Namespace DataBaseTool.BelvoRo.VB
''' <summary>
''' SV関連
''' </summary>
Public Class SvCommon
    ''' <summary>
    ''' タブ区切り
    ''' </summary>
    Public Const TAB As String = vbTab
    ''' <summary>
    ''' カンマ区切り
    ''' </summary>
    Public Const COMMA As String = ","

    Public Const DOUBLE_QUOTE As String = """"
    Public Const SINGLE_QUOTE As String = "'"

    ''' <summary>
    ''' SV文字列生成
    ''' </summary>
    ''' <param name="field">フィールド（複数）</param>
    ''' <param name="Delimiter">デリミタ</param>
    ''' <param name="Escape">エスケープするかしないか</param>
    ''' <param name="EncloserBegin">囲み文字 前</param>
    ''' <param name="EncloserEnd">囲み文字 後</param>
    ''' <param name="EncloseAll">常に囲む</param>
    ''' <returns>SV文字列</returns>
    Public Overloads Shared Function CreateSv(ByVal field As [String](), ByVal Delimiter As [String], ByVal Escape As Boolean, ByVal EncloserBegin As [String], ByVal EncloserEnd As [String], ByVal EncloseAll As Boolean) As [String]
        Dim Sb As New System.Text.StringBuilder()
        Dim fieldcount As Integer = 0
        ' With Escape on, a field is enclosed when it contains EncloserEnd (doubled first), the
        ' delimiter, or CR LF; a lone LF does not force it. For example "a", "b,c" and x"y with
        ' comma and double quotes give a,"b,c","x""y".
        For Each itemf As String In field
            Dim encloseFlag As Boolean = EncloseAll
            If Escape = True Then
                If itemf.IndexOf(EncloserEnd) > -1 Then
                    itemf = itemf.Replace(EncloserEnd, EncloserEnd & EncloserEnd)
                    encloseFlag = True
                End If
                If itemf.IndexOf(Delimiter) > -1 Then
                    encloseFlag = True
                End If
                If itemf.IndexOf(ControlChars.Cr & ControlChars.Lf) > -1 Then
                    '改行コードを含んでいる場合は囲む
                    encloseFlag = True
                End If
            End If
            If encloseFlag = True Then
                Sb.Append(EncloserBegin)
                Sb.Append(itemf)
                Sb.Append(EncloserEnd)
            Else
                Sb.Append(itemf)
            End If
            Sb.Append(Delimiter)
            fieldcount += 1
        Next
        ' The delimiter is appended after every field and the trailing one is removed here, so an
        ' empty array gives "".
        If fieldcount > 0 Then
            Sb.Remove(Sb.Length - Delimiter.Length, Delimiter.Length)
        End If

        '戻り値
        Return Sb.ToString()
    End Function

    ''' <summary>
    ''' レコードから列を指定して取得
    ''' </summary>
    Public Overloads Shared Function GetFieldSpecifiedColumn(ByVal field As String(), ByVal Column As ArrayList) As String()
        ' Specs are 1-based and anchored, so surrounding spaces make a spec invalid.
        Dim regSingle As New Regex("^(?<single>\d+)$", RegexOptions.IgnoreCase)
        Dim regRange As New Regex("^(?<from>\d*)-(?<to>\d*)$", RegexOptions.IgnoreCase)
        Dim ary As New List(Of String)
        ' 例：1, 2, 3-5, 7, 10-
        For Each itemc As Object In Column
            Dim m As Match = regSingle.Match(itemc.ToString())
            If m.Success = True Then
                Dim iSingle As Integer
                If Int32.TryParse(m.Groups("single").Value, iSingle) Then
                    ' "0" or a number past the array's length throws from the array index; a
                    ' number too large for Int32 fails TryParse and is skipped.
                    ary.Add(field(iSingle - 1))
                End If
            Else
                m = regRange.Match(itemc.ToString())
                If m.Success = True Then
                    Dim iFrom As Integer = 0
                    Dim iTo As Integer = 0
                    If Not (m.Groups("from").Value.Length > 0 And Int32.TryParse(m.Groups("from").Value, iFrom)) Then
                        iFrom = 0
                    End If
                    If Not (m.Groups("to").Value.Length > 0 And Int32.TryParse(m.Groups("to").Value, iTo)) Then
                        iTo = 0
                    End If
                    ' An empty or zero bound is open, so "-4" means 1 to 4, "10-" means 10 to the
                    ' last field, and "-" or "0-0" adds nothing; a from greater than to adds
                    ' nothing. For 12 fields, specs 1, 3-5, 10- give fields 1,3,4,5,10,11,12 in
                    ' spec order, duplicates allowed.
                    If iFrom > 0 Or iTo > 0 Then
                        If iFrom = 0 Then
                            iFrom = 1
                        End If
                        If iTo = 0 Then
                            iTo = field.Length
                        End If
                        For i As Integer = iFrom To iTo
                            ary.Add(field(i - 1))
                        Next
                    End If
                Else
                    Throw New Exception("列指定の構文が誤っています。数字単独の指定か、1-5のように範囲の指定をしてください。")
                End If
            End If

        Next

        Return ary.ToArray()
    End Function

End Class
End Namespace
