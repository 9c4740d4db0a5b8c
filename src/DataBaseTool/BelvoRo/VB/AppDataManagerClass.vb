Namespace DataBaseTool.BelvoRo.VB
''' <summary>
''' Holds the objects the macros read by name, and gives their current fields.
''' </summary>
Public Class AppDataManagerClass
    Public Enum enumObjectTypeByName As Integer
        Svreader
        SQLiteDataReader
        Record
    End Enum

    ''' <summary>
    ''' mObject and mType share their keys and are only written together, so every name in mObject
    ''' also has a type in mType.
    ''' </summary>
    Private mObject As New Dictionary(Of String, Object)
    Private mType As New Dictionary(Of String, enumObjectTypeByName)

    ''' <summary>
    ''' 同じ名前で登録した場合は後から登録したものに置き換わる。Module1は"table"にReaderを登録した直後に
    ''' その行の値(Record)で置き換えるので、マクロが読むのはRecordになる。
    ''' </summary>
    Public Sub AddObjectByName(ByVal vName As String, ByVal vObject As Object, ByVal vType As enumObjectTypeByName)
        mObject(vName) = vObject
        mType(vName) = vType
    End Sub

    ''' <summary>
    ''' 名前に対する現在のフィールド
    ''' </summary>
    Public Function GetFields(ByVal vName As String) As String()
        If Not mObject.ContainsKey(vName) Then
            Throw New Exception("マクロ実行エラー " & vName & "は登録されていません。")
        End If
        ' For an Svreader entry, the fields are the reader's last ReadLineSv record. For any other
        ' type, the stored object itself is handed back as the field array.
        If mType(vName) = enumObjectTypeByName.Svreader Then
            Return CType(mObject(vName), SvReader).Record
        End If
        Return mObject(vName)
    End Function
End Class
End Namespace
