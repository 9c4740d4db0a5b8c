Namespace DataBaseTool
Public Class CommonLibClass
    ''' <summary>
    ''' True for every character outside ASCII, so Japanese text lexes as eKANJI.
    ''' </summary>
    Public Shared Function IsKanji(ByVal vChar As Char) As Boolean
        Return AscW(vChar) > 127
    End Function
End Class
End Namespace
