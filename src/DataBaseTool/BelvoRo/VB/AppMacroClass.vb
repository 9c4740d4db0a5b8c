Namespace DataBaseTool.BelvoRo.VB
''' <summary>
''' Adds the macros that read the fields of a named object to BaseMacroClass's.
''' </summary>
Public Class AppMacroClass
    Inherits BaseMacroClass

    Private mDataManager As AppDataManagerClass

    Sub New(ByVal vStringTokens As StringTokenizerOfeDocArrangementClass, ByVal vDataManager As AppDataManagerClass)
        MyBase.New(vStringTokens)
        mDataManager = vDataManager
        With mStringTokenizer.WordData.Thread("予約語")
            .AddData("", "GET_FIELD_VALUES_IN_CSV")
            .AddData("", "GET_FIELD_VALUES_IN_TSV")
        End With
    End Sub

    ''' <summary>
    ''' The parser calls Macro late-bound, so this one runs and hands other names to the base.
    ''' </summary>
    Public Shadows Function Macro(ByRef vMacroName As String, ByRef vArray As ArrayList) As String
        Select Case vMacroName
            Case "GET_FIELD_VALUES_IN_CSV"
                Return GetFieldValues(vMacroName, vArray, SvCommon.COMMA)
            Case "GET_FIELD_VALUES_IN_TSV"
                Return GetFieldValues(vMacroName, vArray, SvCommon.TAB)
            Case Else
                Return MyBase.Macro(vMacroName, vArray)
        End Select
    End Function

    ''' <summary>
    ''' 1番目の引数はオブジェクト名、以降は列指定(1、3-5、10-など)。
    ''' </summary>
    Private Function GetFieldValues(ByVal vMacroName As String, ByVal vArray As ArrayList, ByVal vDelimiter As String) As String
        If vArray.Count < 2 Then
            Throw New Exception("文法エラー " & vMacroName & "マクロの引数は2つ以上指定してください。")
        End If
        Dim vFields As String() = SvCommon.GetFieldSpecifiedColumn(mDataManager.GetFields(vArray(0)), vArray.GetRange(1, vArray.Count - 1))
        Return SvCommon.CreateSv(vFields, vDelimiter, True, SvCommon.DOUBLE_QUOTE, SvCommon.DOUBLE_QUOTE, False)
    End Function
End Class
End Namespace
