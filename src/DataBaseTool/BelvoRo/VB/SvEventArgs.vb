' Event arguments carrying an integer record count and a field array.
Namespace DataBaseTool.BelvoRo.VB
''' <summary>
''' SVイベント処理に伴う引数
''' </summary>
Public Class SvEventArgs
    Inherits EventArgs

    Public countRecord As Integer
    Public field As String()
End Class
End Namespace
