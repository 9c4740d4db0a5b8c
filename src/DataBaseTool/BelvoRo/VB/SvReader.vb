Imports System.IO

Namespace DataBaseTool.BelvoRo.VB
''' <summary>
''' Reads delimiter-separated records. With Escape, a field in double quotes may hold the
''' delimiter, doubled quotes and line breaks.
''' </summary>
Public Class SvReader
    Inherits StreamReader

    Public Property Delimiter As String = SvCommon.COMMA
    Public Property Escape As Boolean = False

    ''' <summary>
    ''' Record is an empty array until ReadLineSv has run once.
    ''' </summary>
    Private mRecord As String() = {}

    ''' <summary>
    ''' ReadLineSvで最後に読み込んだレコード
    ''' </summary>
    Public ReadOnly Property Record() As String()
        Get
            Return mRecord
        End Get
    End Property

    Public Sub New(ByVal vFilePath As String, ByVal vEncoding As System.Text.Encoding)
        MyBase.New(vFilePath, vEncoding)
    End Sub

    ''' <summary>
    ''' The record is read one character at a time with one flag. Outside quotes, the delimiter
    ''' closes a field, and CR, LF or CR LF ends the record. Inside quotes, every character is kept
    ''' except a quote: two quotes give one, and a single quote closes the quoted part. With Escape
    ''' off, quotes are ordinary characters. For example, a,"b,""c" gives {"a", "b,""c"}.
    ''' </summary>
    Public Function ReadLineSv() As String()
        Dim vFields As New List(Of String)
        Dim vField As New System.Text.StringBuilder
        Dim vQuoted As Boolean = False
        Dim vChar As Integer = Read()
        Do Until vChar = -1
            If vQuoted Then
                ' When the next character is also a quote, it is a doubled quote: the second one
                ' is consumed here and kept.
                If vChar = AscW(SvCommon.DOUBLE_QUOTE) AndAlso Peek() = vChar Then
                    vField.Append(ChrW(Read()))
                ElseIf vChar = AscW(SvCommon.DOUBLE_QUOTE) Then
                    vQuoted = False
                Else
                    vField.Append(ChrW(vChar))
                End If
            ElseIf Escape AndAlso vChar = AscW(SvCommon.DOUBLE_QUOTE) Then
                vQuoted = True
            ElseIf ChrW(vChar) = Delimiter Then
                vFields.Add(vField.ToString)
                vField.Clear()
            ElseIf vChar = 10 OrElse vChar = 13 Then
                ' CR LF、CR、LFのいずれもレコードの終わり
                If vChar = 13 AndAlso Peek() = 10 Then
                    Read()
                End If
                Exit Do
            Else
                vField.Append(ChrW(vChar))
            End If
            vChar = Read()
        Loop
        ' The last field is added after the loop, so at end of file the loop never runs and the
        ' record is {""}.
        vFields.Add(vField.ToString)
        mRecord = vFields.ToArray
        Return mRecord
    End Function
End Class
End Namespace
