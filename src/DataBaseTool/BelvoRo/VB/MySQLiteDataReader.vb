Imports System.Data.SQLite
Namespace DataBaseTool.BelvoRo.VB
Public Class MySQLiteDataReader
    Private mReader As SQLiteDataReader

    ''' <summary>
    ''' DataReaderの実態
    ''' </summary>
    Public ReadOnly Property SQLiteDataReader() As SQLiteDataReader
        Get
            SQLiteDataReader = mReader
        End Get
    End Property

    Public Sub New(ByRef vReader As SQLiteDataReader)
        mReader = vReader
    End Sub

    ''' <summary>
    ''' 項目名に対するデータを返す。
    ''' </summary>
    ''' <param name="vName">項目名</param>
    ''' <returns>データ</returns>
    Public Function GetItem(ByVal vName As String) As String
        With mReader
            ' Looks the column up by name on every call, so an unknown name throws from
            ' GetOrdinal, and a database NULL comes back as an empty string.
            Return .GetValue(.GetOrdinal(vName)).ToString
        End With
    End Function

End Class

End Namespace
