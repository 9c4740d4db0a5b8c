Namespace DataBaseTool.BelvoRo.VB
''' <summary>
''' Collects column names, formatted value literals, a table name and clause text, then joins them
''' into insert, update, delete or select statements on request. The last statement built is kept in
''' SQL.
''' </summary>
Public Class SqlCreateClass
    Public Enum enumDataType As Integer
        T_STRING = 0
        T_NUMERIC = 1
        T_DATE = 2

    End Enum
    Public Enum enumDatabaseType As Integer
        ACCESS = 0
        SQL_SERVER = 1

    End Enum
    Private mTableName As String
    Private mWhere As String
    Private mOtherOption As String
    Private mSQL As String
    Private mUpdateFrom As String
    ''' <summary>
    ''' Declared as String, so the enum is held as the text of its number ("1" for SQL_SERVER) and
    ''' converted back when read or compared.
    ''' </summary>
    Private mDataBaseType As String
    ''' <summary>
    ''' Holds the named WHERE blocks created by Block, looked up by that name.
    ''' </summary>
    Private mBlockData As New DataClass
    ''' <summary>
    ''' Column names, keyed by their position number as text ("1", "2" and so on). The order in
    ''' which they enumerate is the column order in the generated SQL.
    ''' </summary>
    Private mItem As New Collection
    ''' <summary>
    ''' Holds value literals ready to paste into SQL, keyed by position text the same way as mItem.
    ''' </summary>
    Private mValue As New Collection
    ''' <summary>
    ''' Maps each column name to its position key, so pushing a known column again reuses its slot
    ''' rather than adding a second one.
    ''' </summary>
    Private mIndex As New Collection

    Public Property TableName() As String
        Get

            TableName = mTableName
        End Get
        Set(ByVal vValue As String)
            mTableName = vValue
        End Set
    End Property

    Public Property Where() As String
        Get

            Where = mWhere
        End Get
        Set(ByVal vValue As String)
            mWhere = vValue
        End Set
    End Property

    Public Property OtherOption() As String
        Get

            OtherOption = mOtherOption
        End Get
        Set(ByVal vValue As String)
            mOtherOption = vValue
        End Set
    End Property

    Public Property SQL() As String
        Get
            SQL = mSQL
        End Get
        Set(ByVal vValue As String)
            mSQL = vValue
        End Set
    End Property

    Public Property UpdateFrom() As String
        Get
            UpdateFrom = mUpdateFrom
        End Get
        Set(ByVal vValue As String)
            mUpdateFrom = vValue
        End Set
    End Property
    Default Public ReadOnly Property Item(vIndex As Short) As String
        Get
            ' Reads by 1-based position, not by key. Any index outside 1..ItemCount returns an
            ' empty string instead of throwing.
            If vIndex > mItem.Count Or vIndex <= 0 Then
                Return ""
            End If

            Return mItem.Item(vIndex)
        End Get
    End Property

    Public ReadOnly Property ItemCount() As Short
        Get
            ItemCount = mItem.Count
        End Get
    End Property

    Public ReadOnly Property Value(vIndex As Short) As String
        Get
            If vIndex > mValue.Count Or vIndex <= 0 Then
                Return ""
            End If

            Return mValue.Item(vIndex)
        End Get
    End Property

    Public ReadOnly Property ValueCount() As Short
        Get
            ValueCount = mValue.Count
        End Get
    End Property

    Public Property DataBaseType() As enumDatabaseType
        Get
            DataBaseType = mDataBaseType
        End Get

        Set(ByVal value As enumDatabaseType)
            mDataBaseType = value
        End Set
    End Property

    ''' <summary>
    ''' Resets everything except the database type and the named blocks, so blocks built with Block
    ''' survive a clear.
    ''' </summary>
    Public Sub AllClear()
        mTableName = ""
        mWhere = ""
        mOtherOption = ""
        mSQL = ""
        mUpdateFrom = ""
        mItem.Clear()
        mValue.Clear()
        mIndex.Clear()
    End Sub

    ''' <summary>
    ''' Keeps the columns, so another row's values can be pushed for the same statement shape.
    ''' </summary>
    Public Sub ValueClear()

        mValue.Clear()

    End Sub

    ''' <summary>
    ''' Pushing a, b and then a again leaves two columns with keys 1 and 2, but they now enumerate
    ''' as b, a, because AddCollection removes the repeated entry and appends it again.
    ''' </summary>
    Public Sub PushItem(ByRef vItem As String)
        Dim lvName As String

        If mIndex.Contains(vItem) Then
            lvName = mIndex(vItem)
            AddCollection(mIndex, lvName, vItem)
        Else
            lvName = mIndex.Count + 1
            AddCollection(mIndex, lvName, vItem)
        End If
        AddCollection(mItem, vItem, mIndex(vItem))
    End Sub

    Public Sub PushValue(ByVal vValue As String, Optional ByVal vDataType As enumDataType = enumDataType.T_STRING)
        Dim lvName2 As String

        ' Values pushed on their own are keyed by arrival order, so they must be pushed in the
        ' same order as their columns.
        lvName2 = mValue.Count + 1
        AddDataSub(vValue, lvName2, vDataType)

    End Sub

    Public Sub PushItemAndValue(ByVal vItem As String, ByVal vValue As String, Optional ByVal vDataType As enumDataType = enumDataType.T_STRING)
        Dim lvName As String
        Dim lvName2 As String

        If mIndex.Contains(vItem) Then
            lvName = mIndex(vItem)
            AddCollection(mIndex, lvName, vItem)
        Else
            lvName = mIndex.Count + 1
            AddCollection(mIndex, lvName, vItem)
        End If
        AddCollection(mItem, vItem, mIndex(vItem))

        ' The value is keyed by the column's position, so pushing a column again replaces its old
        ' value instead of adding another.
        lvName2 = mIndex(vItem)
        AddDataSub(vValue, lvName2, vDataType)

    End Sub
    Private Sub AddDataSub(ByVal vValue As String, ByVal vName As String, vDataType As enumDataType)

        Dim lvValue As String
        lvValue = vValue

        Select Case vDataType
            Case enumDataType.T_STRING
                ' Single quotes are doubled and the whole value is quoted, so it's becomes
                ' 'it''s'.
                lvValue = Replace(vValue, "'", "''")
                AddCollection(mValue, "'" & lvValue & "'", vName)
            Case enumDataType.T_NUMERIC
                ' As in SqlBlockClass.AddOperator, a value that is not numeric becomes empty.
                If Not IsNumeric(vValue) Then
                    lvValue = ""
                End If
                AddCollection(mValue, lvValue, vName)
            Case enumDataType.T_DATE
                ' An empty date becomes the unquoted SQL literal null, whatever the database type.
                If vValue.Length() = 0 Then
                    AddCollection(mValue, "null", vName)
                Else
                    Select Case mDataBaseType
                        Case enumDatabaseType.ACCESS
                            ' Access values drop any # they contain and are wrapped in #. SQL
                            ' Server values drop any single quote and are wrapped in single
                            ' quotes.
                            lvValue = Replace(vValue, "#", "")
                            AddCollection(mValue, "#" & lvValue & "#", vName)
                        Case enumDatabaseType.SQL_SERVER
                            lvValue = Replace(vValue, "'", "")
                            AddCollection(mValue, "'" & lvValue & "'", vName)
                    End Select
                End If
        End Select
    End Sub


    ''' <summary>
    ''' データをDB登録時に使用するＳＱＬを生成する
    ''' </summary>
    ''' <returns>生成したＳＱＬ文字列</returns>
    Public Function CreateInsert() As String

        Dim lvSQL As String
        Dim lvValue As String
        Dim lvGyotop As String
        Dim lvGyoend As String
        Dim lvItem As String

        lvSQL = ""
        lvValue = ""
        lvGyoend = ""

        ' When items or values are missing or their counts differ, Check returns an error message
        ' instead of SQL. That message is returned as the result and mSQL stays unchanged.
        lvSQL = Check()

        If lvSQL = "" Then

            lvGyotop = "insert into " & mTableName & "("
            For Each lvItem In mItem
                lvGyotop = lvGyotop & lvItem & ","
            Next
            lvGyotop = Left(lvGyotop, Len(lvGyotop) - 1)

            lvGyotop = lvGyotop & ") values ("
            For Each lvItem In mValue
                lvValue = lvValue & lvItem & ","
            Next
            lvValue = Left(lvValue, Len(lvValue) - 1)

            lvValue = lvValue & ")"

            ' Columns name and qty with values 'it''s' and 3 on table items give insert into
            ' items(name,qty) values ('it''s',3).
            lvSQL = lvGyotop & lvValue & lvGyoend
            mSQL = lvSQL
        End If

        CreateInsert = lvSQL

    End Function

    ''' <summary>
    ''' 更新時に使用するＳＱＬを生成する
    ''' </summary>
    ''' <returns>生成したＳＱＬ文字列</returns>
    Public Function CreateUpdate() As String

        Dim lvSQL As String
        Dim lvGyotop As String
        Dim lvGyoend As String
        Dim lvItem As String
        Dim ii As Integer


        lvSQL = ""
        lvGyoend = ""

        lvSQL = Check()
        If lvSQL = "" Then

            lvGyotop = "update " & mTableName & " set "

            ' Pairs the k-th column in enumeration order with the k-th value by position, giving
            ' for example update items set name = 'x',qty = 3.
            For Each lvItem In mItem
                ii = ii + 1
                lvGyotop = lvGyotop & lvItem & " = " & mValue.Item(ii) & ","
            Next
            lvGyotop = Left(lvGyotop, Len(lvGyotop) - 1)

            ' From comes before where, so with both set the text ends " From other where id = 1".
            If Trim(mUpdateFrom) <> "" Then
                lvGyoend = " From " & mUpdateFrom
            End If
            If Trim(mWhere) <> "" Then
                lvGyoend = lvGyoend & " where " & mWhere
            End If

            lvSQL = lvGyotop & lvGyoend

            mSQL = lvSQL
        End If

        CreateUpdate = lvSQL

    End Function


    ''' <summary>
    ''' 削除時に使用するＳＱＬを生成する
    ''' </summary>
    ''' <returns>生成したＳＱＬ文字列</returns>
    Public Function CreateDelete() As String

        Dim lvSQL As String
        Dim lvWhere As String
        Dim lvGyotop As String
        Dim lvGyoend As String

        lvSQL = ""
        lvWhere = ""
        lvGyoend = ""

        ' There is no Check here. Columns and values are ignored, and an empty Where gives delete
        ' from table with no condition.
        lvGyotop = "delete from " & mTableName

        If Trim(mWhere) <> "" Then
            lvWhere = " where " & mWhere
        End If

        lvSQL = lvGyotop & lvWhere

        mSQL = lvSQL

        CreateDelete = lvSQL

    End Function

    ''' <summary>
    ''' 選択時に使用するＳＱＬを生成する
    ''' </summary>
    ''' <returns>生成したＳＱＬ文字列</returns>
    Public Function CreateSelect() As String

        Dim lvSQL As String
        Dim lvWhere2 As String
        Dim lvGyotop As String
        Dim lvItem As String

        lvSQL = ""
        lvWhere2 = ""


        ' With no columns, the message text is returned instead of SQL and mSQL keeps its earlier
        ' value.
        If mItem.Count = 0 Then
            CreateSelect = "Itemに何も設定されていません"
            Exit Function
        End If
        lvGyotop = "select "


        For Each lvItem In mItem
            lvGyotop = lvGyotop & lvItem & ","
        Next

        lvGyotop = Left(lvGyotop, Len(lvGyotop) - 1)
        lvGyotop = lvGyotop & " from " & mTableName

        If Trim(mWhere) <> "" Then
            lvWhere2 = " where " & mWhere
        End If

        ' OtherOption goes after the where clause, or straight after the table name when Where is
        ' empty, for example " order by qty".
        If Trim(mOtherOption) <> "" Then
            lvWhere2 = lvWhere2 & " " & mOtherOption
        End If

        lvSQL = lvGyotop & lvWhere2


        mSQL = lvSQL

        CreateSelect = lvSQL

    End Function

    ''' <summary>
    ''' Whereで使用するブロック構造のObjectを生成する。
    ''' </summary>
    Public Function Block(ByVal vValue1 As String, Optional ByVal vValue2 As String = "SqlBlockClassNullString", Optional ByVal vValue3 As String = "") As SqlBlockClass

        ' The default value of vValue2 marks a one-argument call, which only looks up a block.
        ' Looking up an unknown name returns Nothing.
        If vValue2 = "SqlBlockClassNullString" Then
            If mBlockData.Exists(vValue1) = True Then

                Block = mBlockData.DataReference(vValue1)
            Else
                Block = Nothing
            End If
            Exit Function
        End If

        Dim BlocjDat As SqlBlockClass

        If mBlockData.Exists(vValue2) = True Then
            BlocjDat = mBlockData.DataReference(vValue2)
        Else
            ' A new block gets this builder as its owner and is stored under vValue2, so later
            ' one-argument calls can find it.
            BlocjDat = New SqlBlockClass(Me)
            mBlockData.AddReference(BlocjDat, vValue2)
        End If
        ' Every two-argument call overwrites the operator, but OptionValue changes only when
        ' vValue3 is not empty.
        BlocjDat.LogicalOperator = vValue1
        If vValue3 <> "" Then
            BlocjDat.OptionValue = vValue3
        End If
        Block = BlocjDat

    End Function

    ''' <summary>
    ''' The checks run in this order and return the first failure's message. An empty string means
    ''' the statement can be built.
    ''' </summary>
    Private Function Check() As String
        If mItem.Count = 0 Then
            Check = "Itemに何も設定されていません"
            Exit Function
        End If

        If mValue.Count = 0 Then
            Check = "vValueに何も設定されていません"
            Exit Function
        End If

        If mItem.Count <> mValue.Count Then
            Check = "ItemとValueの数が一致しません"
            Exit Function
        End If

        Check = ""

    End Function

    ''' <summary>
    ''' An existing entry is replaced by removing it and adding it again, so it moves to the end of
    ''' the enumeration order.
    ''' </summary>
    Private Sub AddCollection(ByRef vCollection As Collection, ByVal vValue As String, ByVal vName As String)
        If vCollection.Contains(vName) = False Then
            vCollection.Add(vValue, vName)
        Else
            vCollection.Remove(vName)
            vCollection.Add(vValue, vName)
        End If

    End Sub


    Public Sub New()
        ' Defaults to SQL Server formatting, so dates are quoted unless DataBaseType is changed
        ' before values are pushed.
        mDataBaseType = enumDatabaseType.SQL_SERVER
    End Sub
End Class
End Namespace
