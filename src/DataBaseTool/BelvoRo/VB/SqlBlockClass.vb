' Builds the text of a WHERE-clause fragment from parenthesised conditions and nested blocks.
' AddOperator and Add append an entry to mData and, in the same order, the block's current
' LogicalOperator to mOpeData. CreateWhere renders each entry in turn, nested blocks recursively,
' and joins them with those recorded operators. The outer wrapping depends on LogicalOperator and
' OptionValue at the moment CreateWhere runs. The SqlCreateClass given to the constructor is read
' only for its database type when date conditions are formatted.
Imports DataBaseTool.BelvoRo.VB

Namespace DataBaseTool.BelvoRo.VB

    ''' -------------------------------------------------------------------------------
    ''' <summary>
    ''' クラス概要: Where句に追加される条件を保持します。
    ''' </summary>
    ''' -------------------------------------------------------------------------------
    Public Class SqlBlockClass

#Region "クラス変数"
        ''' <summary>
        ''' Condition strings or references to child blocks, in insertion order.
        ''' </summary>
        Private mData As DataClass
        ''' <summary>
        ''' Operator recorded per entry; CreateWhere looks these up by the keys of the rendered
        ''' entries, so both lists must be filled in the same order.
        ''' </summary>
        Private mOpeData As DataClass
        ''' <summary>
        ''' An unset String compares equal to "" in VB, so a never-assigned operator or option
        ''' counts as empty.
        ''' </summary>
        Private mLogicalOperator As String
        Private mOptionValue As String
        Private mBlockName As String
        Private mRefSqlCreate As SqlCreateClass
#End Region

#Region "Publicプロパティー"
        ''' <summary>
        ''' ブロックの論理演算子を取得設定する
        ''' </summary>
        Public Property LogicalOperator As String
            Get
                Return mLogicalOperator
            End Get
            Set(value As String)
                mLogicalOperator = value
            End Set
        End Property

        ''' <summary>
        ''' ブロックの名前を取得設定する
        ''' </summary>
        Public Property BlockName As String
            Get
                Return mBlockName
            End Get
            Set(value As String)
                mBlockName = value
            End Set
        End Property

        ''' <summary>
        ''' ブロックの左に付加する文字を取得設定する
        ''' </summary>
        Public Property OptionValue As String
            Get
                Return mOptionValue
            End Get
            Set(value As String)
                mOptionValue = value
            End Set
        End Property
#End Region

#Region "Publicメソッド"
        ''' <summary>
        ''' 優先演算子を使わない演算ブロックを追加する
        ''' </summary>
        ''' <param name="vItemName">追加する項目名</param>
        ''' <param name="vOperator">使用する演算子</param>
        ''' <param name="vValue">使用する値</param>
        ''' <param name="vType">追加する値の型</param>
        Public Overloads Sub AddOperator(ByVal vItemName As String,
                                         Optional ByVal vOperator As String = "",
                                         Optional ByVal vValue As String = "",
                                         Optional ByRef vType As SqlCreateClass.enumDataType = SqlCreateClass.enumDataType.T_STRING)
            Dim vStr As String = ""
            ' An empty operator treats vItemName as a complete expression and only parenthesises
            ' it, e.g. "a = 1 OR b = 2" becomes "(a = 1 OR b = 2)".
            If vOperator = "" Then
                'ブロックの場合
                mData.AddData("(" & vItemName & ")", "")
            ElseIf vType = SqlCreateClass.enumDataType.T_STRING Then
                ' Single quotes are doubled before quoting: item "memo", operator "=", value
                ' "it's" gives "(memo = 'it''s')".
                vStr = Replace(vValue, "'", "''")
                mData.AddData("(" & vItemName & " " & vOperator & " " & "'" & vStr & "'" & ")", "")
            ElseIf vType = SqlCreateClass.enumDataType.T_NUMERIC Then
                ' Numeric values are inserted unquoted; a non-numeric value becomes empty text,
                ' giving e.g. "(qty > )".
                If IsNumeric(vValue) Then
                    vStr = vValue
                Else
                    vStr = ""
                End If
                mData.AddData("(" & vItemName & " " & vOperator & " " & vStr & ")", "")
            ElseIf vType = SqlCreateClass.enumDataType.T_DATE Then
                vStr = Replace(vValue, "'", "''")
                'SQL Serverか判定
                If mRefSqlCreate.DataBaseType = SqlCreateClass.enumDatabaseType.SQL_SERVER Then
                    'DateTime型でNullを許容している場合
                    If vType = SqlCreateClass.enumDataType.T_DATE And Len(vStr) = 0 Then
                        ' An empty date produces "is null" whatever operator was passed.
                        mData.AddData("(" & vItemName & " is null" & " )", "")
                    Else
                        mData.AddData("(" & vItemName & " " & vOperator & " " & "'" & vStr & "'" & ")", "")
                    End If
                ElseIf mRefSqlCreate.DataBaseType = SqlCreateClass.enumDatabaseType.ACCESS Then
                    ' For Access the value must parse as a date and contain no '#', otherwise it
                    ' is blanked; the result is wrapped in # delimiters.
                    If Not IsDate(vValue) OrElse vValue.IndexOf("#"c) >= 0 Then
                        vStr = ""
                    End If
                    mData.AddData("(" & vItemName & " " & vOperator & " " & "#" & vStr & "#" & ")", "")
                End If
            End If
            ' The operator current now is stored for this entry; a later change to LogicalOperator
            ' does not affect it.
            mOpeData.AddData(mLogicalOperator, "")
        End Sub

        ''' <summary>
        ''' ブロックを追加する
        ''' </summary>
        ''' <param name="vSqlBlockClass">参照するブロック</param>
        Public Overloads Sub Add(ByRef vSqlBlockClass As SqlBlockClass)
            ' The child block is rendered by its own CreateWhere only when this block's
            ' CreateWhere runs.
            mData.AddReference(vSqlBlockClass, "")
            mOpeData.AddData(mLogicalOperator, "")
        End Sub

        ''' <summary>
        ''' ブロックのWhere句を返却する
        ''' </summary>
        Public Function CreateWhere() As String
            Dim vIdentifer As String
            Dim vResults As String = ""
            Dim vRet As String
            Dim vTempData As New DataClass

            'Dataは演算子を含まない小ブロックのData
            'ITemDataで自分自身の演算子も含めた小ブロックのDataを取得する
            '取得した小ブロック群を順番にWhere句にする
            '最後に優先演算子とWhere句をセットする。
            For Each vIdentifer In mData.Key
                ' Pass one turns every entry into text, calling CreateWhere on child blocks.
                If mData.DataType(vIdentifer) = DataClass.eDataType.StringData Then
                    vTempData.AddData(mData.DataValue(vIdentifer), "")
                ElseIf mData.DataType(vIdentifer) = DataClass.eDataType.Reference Then
                    vTempData.AddData(mData.DataReference(vIdentifer).CreateWhere(), "")
                End If
            Next

            '演算子は小ブロックのData.sub(-1)を取得する
            For Each vIdentifer In vTempData.Key
                ' Pass two joins entries in key order. The entry with key "1" is taken alone and
                ' its operator ignored, and later entries get their recorded operator, or only a
                ' space when it was empty. Entries (a = 1) and (b = 2) added under "AND" give "(a
                ' = 1) AND (b = 2)".
                If mOpeData.DataValue(vIdentifer) = "" Then
                    If vIdentifer = "1" Then
                        vResults = vTempData.DataValue(vIdentifer)
                    Else
                        vResults &= " " & vTempData.DataValue(vIdentifer)
                    End If
                Else
                    If vIdentifer = "1" Then
                        vResults = vTempData.DataValue(vIdentifer)
                    Else
                        vResults &= " " & mOpeData.DataValue(vIdentifer) & " " & vTempData.DataValue(vIdentifer)
                    End If
                End If
            Next

            ' With no operator the joined text is returned bare unless OptionValue is set. With an
            ' operator it is always parenthesised, so the example above becomes "((a = 1) AND (b =
            ' 2))", or "NOT ((a = 1) AND (b = 2))" with OptionValue "NOT".
            If mLogicalOperator = "" Then
                If Not mOptionValue = "" Then
                    vRet = mOptionValue & " (" & vResults & ")"
                Else
                    vRet = vResults
                End If

            ElseIf Not mOptionValue = "" Then
                vRet = mOptionValue & " (" & vResults & ")"
            Else
                vRet = "(" & vResults & ")"
            End If
            Return vRet
        End Function
#End Region

#Region "コンストラクタ"
        ''' <summary>
        ''' コンストラクタ
        ''' </summary>
        Public Sub New(ByRef vRefSqlCreate As SqlCreateClass)
            mData = New DataClass
            mOpeData = New DataClass
            mRefSqlCreate = vRefSqlCreate
        End Sub
#End Region
    End Class
End Namespace
