Imports System.IO

Namespace DataBaseTool.BelvoRo.VB
''' <summary>
''' Reads a whole text file, or writes lines to one that are flushed at once.
''' </summary>
Public Class FileStreamClass
    Private mWriter As StreamWriter
    ''' <summary>
    ''' After ReadToEnd this holds exactly one entry, the whole file text.
    ''' </summary>
    Private mData As New List(Of String)

    ''' <summary>
    ''' ReadToEndで読み込んだ内容。Data(0)がファイル全体。
    ''' </summary>
    Public ReadOnly Property Data() As List(Of String)
        Get
            Return mData
        End Get
    End Property

    ''' <summary>
    ''' This constructor leaves mWriter as Nothing, so an object built this way is for ReadToEnd
    ''' only. WriteLineNow needs the writing constructor.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' 書き込み用に開く。vEncodingがNothing、vNewLineが""の場合は既定値。
    ''' </summary>
    Public Sub New(ByVal vFilePath As String, ByVal vAppend As Boolean, ByVal vEncoding As System.Text.Encoding, ByVal vNewLine As String)
        If vEncoding Is Nothing Then
            mWriter = New StreamWriter(vFilePath, vAppend)
        Else
            mWriter = New StreamWriter(vFilePath, vAppend, vEncoding)
        End If
        If vNewLine <> "" Then
            mWriter.NewLine = vNewLine
        End If
    End Sub

    Public Sub ReadToEnd(ByVal vFilePath As String)
        ' Clearing first means a second call replaces the text rather than adding to it, so
        ' Data(0) is always the latest file read.
        mData.Clear()
        mData.Add(File.ReadAllText(vFilePath))
    End Sub

    Public Sub WriteLineNow(ByVal vText As String)
        mWriter.WriteLine(vText)
        ' Each line is flushed as soon as it is written, so the file already holds it before
        ' Dispose is called.
        mWriter.Flush()
    End Sub

    Public Sub Dispose()
        ' The reading constructor never opens a writer, so the Nothing check lets Dispose be
        ' called on either kind of object.
        If mWriter IsNot Nothing Then
            mWriter.Dispose()
        End If
    End Sub
End Class
End Namespace
