' Keeps an ordered tree of entries under unique string keys. Each node holds plain strings,
' arbitrary object references or nested nodes of the same class. A node keeps three collections in
' step: a Hashtable of values, a Hashtable of type tags and a list that fixes the order, so every
' add, insert, move and remove must touch all of them consistently. Nested nodes record their
' parent, key and depth, which lets backslash-separated paths be resolved downward and rebuilt
' upward with GetPath. Optional named indexes build a second, parallel tree of key nodes whose Ref
' children point back at the data nodes registered under each key.
Namespace DataBaseTool.BelvoRo.VB
''' <summary>
''' Marked serializable so a whole tree, with its parent links and index tables held in fields, can
''' be written by .NET serialization; every object stored as a reference must then be serializable
''' too.
''' </summary>
<Serializable()> _
Public Class DataClass

    '=データクラス名 (デフォルトは、オブジェクト名)
    Public Property Name() As String

    '=親のデータクラス一覧用キー値
    Public Property ObjectKey() As String

    ''' <summary>
    ''' Tag kept in mType for each key; accessors check it before returning, so DataValue only
    ''' yields strings, DataReference only objects and Thread only nested nodes, and a mismatch
    ''' gives an empty string or Nothing instead of a cast.
    ''' </summary>
    Enum eDataType As Integer
        StringData = 0
        Reference = 1
        Thread = 2
    End Enum

    ''' <summary>
    ''' Maps a key to its value: a String, any Object, or a child DataClass, depending on the tag in
    ''' mType.
    ''' </summary>
    Private mData As Hashtable = New Hashtable()
    ''' <summary>
    ''' Fixes the order used by every positional accessor (number n reads index n - 1 here), by
    ''' iteration and by sorting; sorting and moving change only this list, never mData.
    ''' </summary>
    Private mKey As ArrayList
    ''' <summary>
    ''' Maps each key to its eDataType tag; it must hold the same keys as mData.
    ''' </summary>
    Private mType As Hashtable = New Hashtable()

    ''' <summary>
    ''' Set by CreateThread, InsertThread, SetThread and ReStructure, and cleared by Clear and by
    ''' ReStructure at level 1; GetPath and the index code walk upward through it.
    ''' </summary>
    Private mParent As DataClass = Nothing
    ''' <summary>
    ''' Depth in the tree, 1 for a root; a child made by CreateThread gets its parent's level plus
    ''' one.
    ''' </summary>
    Private mLevelNo As Integer = 1 '=自分の階層番号
    ''' <summary>
    ''' Created on the first AddIndex; holds one entry per index name, each keeping a CurrentRef
    ''' reference to this node's place in that index tree.
    ''' </summary>
    Private mIndexTable As DataClass

    '【機能】コンストラクター
    '【引数】なし
    '【戻値】なし
    '【備考】特になし
    Public Sub New()
        ' ArrayList.Synchronized makes each single list call take a lock; For Each loops over the
        ' list, used by many members here, are not covered by that lock.
        mKey = ArrayList.Synchronized(New ArrayList())
    End Sub

    Private Enum eItemName As Integer
        [Data] = 0
        [Type]
    End Enum

    ''' <summary>
    ''' Selects what Sort compares: Data compares stored string values and Key compares the keys
    ''' themselves; CompareSimple has no branch for Type, so under it every pair compares equal.
    ''' </summary>
    Public Enum eItemType As Integer
        [Data] = 0
        [Key]
        [Type]
    End Enum

    ''' <summary>
    ''' Key naming for CreateThreadOfPath: Name uses each path segment as the key, FullPath uses the
    ''' path accumulated up to and including that segment.
    ''' </summary>
    Public Enum eKeyType As Integer
        [Name] = 0
        [FullPath]
    End Enum

    Public Enum eSortOrder As Integer
        '昇順
        [Ascending] = 0
        '降順
        [Descending]
    End Enum

    ''' <summary>
    ''' How the comparer reads values: StringX compares as text, Numeric converts to Double when
    ''' both sides pass IsNumeric.
    ''' </summary>
    Public Enum eValueType As Integer
        [StringX] = 0
        [Numeric]
    End Enum

    '【機能】指定されたキーのデータ番号を返す
    '【引数】vKey データキー
    '【戻値】取得値
    '【備考】特になし
    Default Public ReadOnly Property DataNo(ByVal vKey As String) As Integer
        Get
            ' Linear scan over the ordered keys; with no match the loop leaves i equal to
            ' mKey.Count, which the check below turns into -1. For keys a, b, c, asking for c
            ' stops at i = 2 and returns 3.
            Dim i As Integer = 0

            For i = 0 To mKey.Count - 1
                If CStr(mKey(i)) = vKey Then
                    Exit For
                End If
            Next
            '=戻り値の設定
            If i >= mKey.Count Then
                Return -1
            Else
                Return i + 1 '=1オリジン
            End If

        End Get
    End Property

    Public ReadOnly Property DataNoOfPath(ByVal vKey As String) As Integer
        Get
            Try
                ' Splits at the last backslash: for "\a\b\k" the prefix "\a\b\" is walked by
                ' ThreadOfPath and "k" is looked up in the node found. With no backslash,
                ' LastIndexOf gives -1, the prefix is empty and resolves to this node, and the
                ' whole string is the key. Any failure, including a segment that is not a nested
                ' node, ends as -1.
                Return Me.ThreadOfPath(vKey.Substring(0, vKey.LastIndexOf("\") + 1)).DataNo(vKey.Substring(vKey.LastIndexOf("\") + 1, vKey.Length - (vKey.LastIndexOf("\") + 1)))
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property

    Public ReadOnly Property DataType(ByVal vKey As String) As eDataType
        Get
            Try
                ' The stored tag is returned as is; -1, which is no eDataType member, comes back
                ' only when the lookup throws, for example for a Nothing key.
                Return mType(vKey)
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property

    '【機能】指定されたキーのデータ値を返す
    '【引数】vKey データキー
    '【戻値】取得値
    '【備考】特になし
    Public ReadOnly Property DataValue(ByVal vKey As String) As String
        Get
            Try
                ' Only string entries are returned; references and nested nodes give an empty
                ' string, so DataType is needed to tell them from an empty value.
                If mType(vKey) = eDataType.StringData Then
                    Return mData(vKey)
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try

        End Get
    End Property

    Public ReadOnly Property DataValueOfPath(ByVal vKey As String) As String
        Get
            Try
                ' Same split as DataNoOfPath, so "\a\k" reads value k of child a; any error along
                ' the path gives an empty string.
                Return Me.ThreadOfPath(vKey.Substring(0, vKey.LastIndexOf("\") + 1)).DataValue(vKey.Substring(vKey.LastIndexOf("\") + 1, vKey.Length - (vKey.LastIndexOf("\") + 1)))
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property DataValueOfPathEx(ByVal vKey As String) As String
        Get
            Try
                ' The last segment may be "*n", which picks the n-th entry (1-based) instead of a
                ' key. The text after the star converts to Integer on the call, so a non-numeric
                ' remainder throws and ends as an empty string. "\*2\name" reads name in this
                ' node's second entry.
                Dim myKey As String = vKey.Substring(vKey.LastIndexOf("\") + 1, vKey.Length - (vKey.LastIndexOf("\") + 1))
                If Left(myKey, 1) = "*" Then '=*が先頭に付加されている場合（データ項目がナンバー指定）
                    Dim strKey As String = Right(myKey, Len(myKey) - 1)
                    Return Me.ThreadOfPathEx(vKey.Substring(0, vKey.LastIndexOf("\") + 1)).DataValueOfNumber(strKey)
                Else
                    Return Me.ThreadOfPathEx(vKey.Substring(0, vKey.LastIndexOf("\") + 1)).DataValue(myKey)
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property


    '【機能】指定されたキーのデータ値を返す
    '【引数】vKey データキー
    '【戻値】取得値
    '【備考】特になし
    Public ReadOnly Property DataReference(ByVal vKey As String) As Object
        Get
            Try
                ' Gives the object only for Reference entries; the index code reads its CurrentRef
                ' links through this.
                If mType(vKey) = eDataType.Reference Then
                    Return mData(vKey)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    '【機能】指定されたキーのデータ値を返す
    '【引数】vKey データキー
    '【戻値】取得値
    '【備考】特になし
    Public ReadOnly Property Thread(ByVal vKey As String) As DataClass
        Get
            Try
                ' Unlike the value accessors, a lookup failure is rethrown with the key added to
                ' the message, while a key that holds a string or reference returns Nothing.
                If mType(vKey) = eDataType.Thread Then
                    Return mData(vKey)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message + "Key:" + vKey)
            End Try
        End Get
    End Property

    '【機能】指定されたキーにスレッドを設定する
    '【引数】vKey  データキー
    '　　　　vValue 設定値
    '【戻値】なし
    '【備考】なし
    Public Sub SetThread(ByVal vKey As String, ByVal vValue As DataClass)
        '=vKeyが存在しない場合、Threadを作成する
        If Me.Exists(vKey) = False Then
            ' A placeholder node is created first so the key exists with the Thread tag; an
            ' existing key holding a string or reference falls to the exception below instead of
            ' being replaced.
            Me.CreateThread(vKey)
        End If

        If mType(vKey) = eDataType.Thread Then
            ' The given node replaces whatever node sat under the key and is renamed to it. The
            ' LevelNo set here is overwritten by ReStructure, which renumbers this whole subtree
            ' so vValue ends one level below this node.
            mData(vKey) = vValue
            vValue.Parent = Me
            vValue.LevelNo = Me.LevelNo
            vValue.Name = vKey
            vValue.ObjectKey = vKey
            ' ReStructure keeps this node's own level, and at level 1 it also clears this node's
            ' Parent.
            Me.ReStructure(Me.LevelNo)
        Else
            Throw New Exception("スレッドタイプ以外は設定できません。(StructuredDataClass Thread)")
        End If
    End Sub

    Public ReadOnly Property ThreadOfPath(ByVal vPath As String) As DataClass
        Get
            ' Empty segments are skipped, so "\a\b\", "a\b" and "a\\b" all reach child b of child
            ' a, and an empty path returns this node. A middle segment naming a string makes
            ' Thread return Nothing and the next step throw; a last segment naming a non-node
            ' makes the result Nothing. Failures are rethrown with the path added.
            Dim myKey() As String = vPath.Split("\")
            Dim dc As DataClass
            Try
                dc = Me
                For Each item As String In myKey
                    If item <> "" Then
                        dc = dc.Thread(item)
                    End If
                Next
            Catch ex As Exception
                Throw New Exception(ex.Message & "Path:" & vPath)
            End Try
            Return dc
        End Get
    End Property

    Public ReadOnly Property ThreadOfPathEx(ByVal vPath As String) As DataClass
        Get
            ' Same walk as ThreadOfPath, but a "*n" segment picks the n-th entry by position, so
            ' "\*1\x" goes to this node's first entry and then to its child x; names and numbers
            ' can be mixed in one path.
            Dim myKey() As String = vPath.Split("\")
            Dim dc As DataClass
            Try
                dc = Me
                For Each item As String In myKey
                    If item <> "" Then
                        If Left(item, 1) = "*" Then '=*が先頭に付加されている場合（データ項目がナンバー指定）
                            Dim strKey As String = Right(item, Len(item) - 1)
                            dc = dc.ThreadOfNumber(strKey)
                        Else '=通常のkey指定
                            dc = dc.Thread(item)
                        End If
                    End If
                Next
            Catch ex As Exception
                Throw New Exception(ex.Message & "Path:" & vPath)
            End Try
            Return dc
        End Get
    End Property

    '【機能】インデックス用キー管理テーブルのデータクラスを返す
    '【引数】なし
    '【戻値】インデックス用キー管理テーブルのデータクラス
    '【備考】なし
    Public ReadOnly Property Index() As DataClass
        Get
            ' Nothing until AddIndex has run at least once on this node.
            Return mIndexTable
        End Get
    End Property

    '【機能】指定されたインデックス名が管理するデータクラスを返す
    '【引数】なし
    '【戻値】インデックス管理キーのデータクラスイ
    '【備考】なし
    Public ReadOnly Property Index(ByVal vName As String) As DataClass
        Get
            If mIndexTable Is Nothing Then
                Return Nothing
            Else
                ' Reading goes through CreateThread, so an unknown name adds an empty entry to the
                ' index table and returns it; Nothing comes back only when the table itself does
                ' not exist.
                Return mIndexTable.CreateThread(vName)
            End If
        End Get
    End Property

    Public ReadOnly Property IndexOfPath(ByVal vIndexName As String, ByVal vPath As String) As DataClass
        Get
            Try
                If mIndexTable Is Nothing Then
                    Return Nothing
                End If

                Dim Temp As DataClass = Nothing
                ' The walk starts at the Key child of this index's CurrentRef, which holds one
                ' node per key registered one level down. Segment 0 is skipped, so the path must
                ' begin with a backslash: for "\A\B" the loop visits A, then B. A trailing
                ' backslash adds an empty last segment, which normally matches nothing and returns
                ' Nothing.
                Dim CurrentDC As DataClass = Me.Index(vIndexName).DataReference("CurrentRef").Thread("Key")
                Temp = Me.Index(vIndexName).DataReference("CurrentRef")

                For I As Integer = 1 To vPath.Split("\").GetLength(0) - 1
                    If (CurrentDC IsNot Nothing) AndAlso (CurrentDC.Exists(vPath.Split("\")(I))) Then
                        If CurrentDC.DataType(vPath.Split("\")(I)) = eDataType.Thread Then
                            Temp = CurrentDC.Thread(vPath.Split("\")(I))

                            ' A key node without Key children ends the chain; any further segment
                            ' then fails the Nothing check and the lookup returns Nothing.
                            If CurrentDC.Thread(vPath.Split("\")(I)).Exists("Key") Then
                                CurrentDC = CurrentDC.Thread(vPath.Split("\")(I)).Thread("Key")
                            Else
                                CurrentDC = Nothing
                            End If
                        Else '=エラー

                            Return Nothing
                        End If
                    Else '=エラー
                        Return Nothing
                    End If
                Next

                ' Returns the key node of the last segment, whose Ref child lists the data nodes
                ' registered under it; a path with no backslash skips the loop and returns
                ' CurrentRef itself.
                Return Temp
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Get
    End Property

    Public ReadOnly Property DataTypeOfNumber(ByVal vKey As Integer) As eDataType
        Get
            Try
                ' Positions are 1-based, so number 1 reads mKey(0); an out-of-range number throws
                ' in the list and ends as -1.
                Return mType(mKey(vKey - 1))
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property

    Public ReadOnly Property DataKeyOfNumber(ByVal vKey As Integer) As String
        Get
            Try
                ' 1-based; an out-of-range number gives an empty string.
                Return mKey(vKey - 1)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property DataValueOfNumber(ByVal vKey As Integer) As String
        Get
            Try
                ' Both lookups go through the ordered key list, so number n reads whatever entry
                ' is at position n now, which changes after Sort, MoveData or an insert.
                If mType(mKey(vKey - 1)) = eDataType.StringData Then
                    Return mData(mKey(vKey - 1))
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try

        End Get
    End Property

    Public ReadOnly Property DataReferenceOfNumber(ByVal vKey As Integer) As Object
        Get
            Try
                ' Nothing for out-of-range numbers and for entries that are not references.
                If mType(mKey(vKey - 1)) = eDataType.Reference Then
                    Return mData(mKey(vKey - 1))
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property ThreadOfNumber(ByVal vKey As Integer) As DataClass
        Get
            Try
                ' Unlike the other positional readers, an out-of-range number is rethrown here.
                If mType(mKey(vKey - 1)) = eDataType.Thread Then
                    Return mData(mKey(vKey - 1))
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Get
    End Property

    '【機能】データ数を返す
    '【引数】なし
    '【戻値】データ数
    '【備考】特になし
    Public ReadOnly Property Count() As Integer
        Get
            ' Counts every entry, whether string, reference or nested node.
            Dim iCount As Integer = mData.Count
            Return iCount
        End Get
    End Property

    '【機能】データ項目の数を返す
    '【引数】なし
    '【戻値】データ数
    Public ReadOnly Property DataCount() As Integer
        Get
            Dim iCount As Integer
            ' Counts only string tags: with two strings, one reference and one child the result is
            ' 2 while Count gives 4.
            For i As Integer = 0 To mKey.Count - 1
                If mType(mKey(i)) = eDataType.StringData Then
                    iCount += 1
                End If
            Next
            Return iCount
        End Get
    End Property

    '【機能】親データクラスを返す
    '【引数】親のデータクラス
    '【戻値】親のデータクラス
    '【備考】特になし
    Public Property Parent() As DataClass
        Get
            Return mParent
        End Get
        Set(ByVal vDataClass As DataClass)
            ' Setting Parent alone changes neither LevelNo nor any collection; CreateThread,
            ' SetThread and ReStructure set them together.
            mParent = vDataClass
        End Set
    End Property

    '【機能】自分の階層No.を返す
    '【引数】階層No.
    '【戻値】自分の階層No.
    '【備考】特になし
    Public Property LevelNo() As Integer
        Get
            Return mLevelNo
        End Get
        Set(ByVal vLevelNo As Integer)
            ' A plain assignment; descendants are not renumbered unless ReStructure is called.
            mLevelNo = vLevelNo
        End Set
    End Property

    '【機能】キーのコレクションを返す
    '【引数】なし
    '【戻値】キー一覧
    Public ReadOnly Property Key() As ArrayList
        Get
            ' Returns the live list held in mKey, so adding or removing keys through it would
            ' leave mData and mType out of step.
            Return mKey
        End Get
    End Property

    Public ReadOnly Property GetAllDataValue(Optional ByVal vDelimiter As String = "") As String
        Get
            Dim TextData As String = ""

            '=区切り変換がデフォルトの場合、","に変換する
            If vDelimiter = "" Then vDelimiter = ","
            ' Only string entries are joined, in key order; references and nested nodes are
            ' skipped without leaving an empty slot.
            For Each StrKey As String In mKey
                If mType(StrKey) = eDataType.StringData Then
                    TextData &= (mData(StrKey) & vDelimiter)
                End If
            Next

            If TextData.Length > 0 Then
                ' Each value was followed by the delimiter, so the last one is cut off: "x" and
                ' "y" build "x,y," and end as "x,y", while "x" and "" end as "x,".
                TextData = Left(TextData, Len(TextData) - Len(vDelimiter))
            End If
            Return TextData
        End Get
    End Property

    Public ReadOnly Property GetAllDataKey(Optional ByVal vDelimiter As String = "") As String
        Get
            Dim TextData As String = ""

            '=区切り変換がデフォルトの場合、","に変換する
            If vDelimiter = "" Then vDelimiter = ","
            ' Unlike GetAllDataValue, every key is listed whatever its type.
            For Each StrKey As String In mKey
                TextData &= (StrKey & vDelimiter)
            Next

            If TextData.Length > 0 Then
                TextData = Left(TextData, Len(TextData) - Len(vDelimiter))
            End If
            Return TextData
        End Get
    End Property

    '【機能】データー追加
    '【引数】vData    追加データ
    '　　　　Key     追加データのキー値でユニークでNothingの場合は、自動発生
    '【戻値】なし
    '【備考】なし
    Public Sub AddData(ByVal vData As String, Optional ByVal vKey As String = "")
        Dim 追加No As Integer = 1
        ' The candidate starts at the entry count plus one and moves up until unused: with keys
        ' "1", "2" and "4" the count is 3, "4" is taken, so "5" is used. The Integer sum is stored
        ' as its string form when assigned to vKey.
        If vKey = "" Then
            '使われていないキー値を見つける
            Do While mData.Contains(CStr(mKey.Count + 追加No))
                追加No += 1
            Loop
            vKey = mKey.Count + 追加No
        End If

        ' An existing key keeps its position and only its value is replaced; a new key is appended
        ' at the end of the order and tagged as a string.
        If mData.Contains(vKey) Then
            mData(vKey) = vData
        Else
            mData.Add(vKey, vData)
            mKey.Add(vKey)
            mType.Add(vKey, eDataType.StringData)
        End If
    End Sub

    Public Function AddReference(ByVal vData As Object, Optional ByVal vKey As String = "") As Object
        Dim 追加No As Integer = 1
        If vKey = "" Then
            '使われていないキー値を見つける
            Do While mData.Contains(CStr(mKey.Count + 追加No))
                追加No += 1
            Loop
            vKey = mKey.Count + 追加No
        End If

        If mData.Contains(vKey) Then
            mData(vKey) = vData
        Else
            mData.Add(vKey, vData)
            mKey.Add(vKey)
            mType.Add(vKey, eDataType.Reference)
        End If
        ' Returns the stored object, so AddIndex can rename a freshly added DataClass reference in
        ' one step.
        Return vData
    End Function

    '【機能】データクラスを追加する
    '【引数】vKey ： データのキー番号(省略可)
    '【戻値】追加したデータクラス
    '【備考】vKeyの指定がない場合、自動採番する
    Public Function CreateThread(Optional ByVal vKey As String = "") As DataClass
        Dim 追加No As Integer = 1
        If vKey = "" Then
            '使われていないキー値を見つける
            Do While mData.Contains(CStr(mKey.Count + 追加No))
                追加No += 1
            Loop
            vKey = mKey.Count + 追加No
        End If

        Dim myDataClass As DataClass
        ' An existing nested node is returned unchanged, making this get-or-create. A key holding
        ' a string or reference has its value replaced by a fresh node but keeps its position. The
        ' type check uses the runtime type name, so only this exact class matches.
        If mData.Contains(vKey) Then
            If mData(vKey).GetType.Name = "DataClass" Then
                Return mData(vKey)
            Else
                myDataClass = New DataClass
            End If
        Else
            myDataClass = New DataClass
        End If

        myDataClass.Name = vKey
        myDataClass.ObjectKey = vKey
        myDataClass.Parent = Me
        ' Depth comes from this node, so a child of a level-1 root gets level 2.
        myDataClass.LevelNo = mLevelNo + 1 '=１ＬＶ下げる

        If mData.Contains(vKey) Then
            mData(vKey) = myDataClass
        Else
            mData.Add(vKey, myDataClass)
            mKey.Add(vKey)
            mType.Add(vKey, eDataType.Thread)
        End If

        Return myDataClass
    End Function

    Public Function ChangeThreadKey(ByVal vKey As String, ByVal vNewKey As String) As DataClass
        If mData.Contains(vKey) Then
            If mData(vKey).GetType.Name = "DataClass" Then
                Dim DC As DataClass = mData(vKey)
                ' The position is saved before removal so the renamed node returns to the same
                ' place: in a, b, c, renaming b to x gives a, x, c. The node object is kept with
                ' its children, parent and index data.
                Dim myIndex As Integer = mKey.IndexOf(vKey)
                mData.Remove(vKey)
                mKey.Remove(vKey)
                mType.Remove(vKey)

                DC.Name = vNewKey
                DC.ObjectKey = vNewKey

                ' Hashtable.Add throws on a duplicate, so vNewKey must not already be in use.
                mData.Add(vNewKey, DC)
                mType.Add(vNewKey, eDataType.Thread)
                mKey.Insert(myIndex, vNewKey)

                Return DC
            Else
                ' When the old key is missing or holds no node, the old entry is left alone and a
                ' node is fetched or created under the new key, appended if new.
                Return Me.CreateThread(vNewKey)
            End If
        Else
            Return Me.CreateThread(vNewKey)
        End If
    End Function

    Public Sub InsertData(ByVal vIndex As Integer, ByVal vData As String, Optional ByVal vKey As String = "")
        Dim 追加No As Integer = 1
        If vKey = "" Then
            '使われていないキー値を見つける
            Do While mData.Contains(CStr(mKey.Count + 追加No))
                追加No += 1
            Loop
            vKey = mKey.Count + 追加No
        End If

        If mData.Contains(vKey) Then
            mData(vKey) = vData
        Else
            mData.Add(vKey, vData)
            mType.Add(vKey, eDataType.StringData)
            ' vIndex is 1-based and must lie from 1 to Count + 1: 1 puts the key first and Count +
            ' 1 appends it. An existing key only has its value replaced and does not move.
            mKey.Insert(vIndex - 1, vKey)
        End If
    End Sub

    Public Sub InsertReference(ByVal vIndex As Integer, ByVal vData As Object, Optional ByVal vKey As String = "")
        Dim 追加No As Integer = 1
        If vKey = "" Then
            '使われていないキー値を見つける
            Do While mData.Contains(CStr(mKey.Count + 追加No))
                追加No += 1
            Loop
            vKey = mKey.Count + 追加No
        End If

        If mData.Contains(vKey) Then
            mData(vKey) = vData
        Else
            mData.Add(vKey, vData)
            mType.Add(vKey, eDataType.Reference)
            ' Same positioning rule as InsertData.
            mKey.Insert(vIndex - 1, vKey)
        End If

    End Sub

    Public Function InsertThread(ByVal vIndex As Integer, Optional ByVal vKey As String = "") As DataClass
        Dim 追加No As Integer = 1
        If vKey = "" Then
            '使われていないキー値を見つける
            Do While mData.Contains(CStr(mKey.Count + 追加No))
                追加No += 1
            Loop
            vKey = mKey.Count + 追加No
        End If

        Dim myDataClass As DataClass
        If mData.Contains(vKey) Then
            If mData(vKey).GetType.Name = "DataClass" Then
                Return mData(vKey)
            Else
                myDataClass = New DataClass
            End If
        Else
            myDataClass = New DataClass
        End If

        myDataClass.Name = vKey
        myDataClass.ObjectKey = vKey
        myDataClass.Parent = Me
        myDataClass.LevelNo = mLevelNo + 1 '=１ＬＶ下げる

        If mData.Contains(vKey) Then
            mData(vKey) = myDataClass
        Else
            mData.Add(vKey, myDataClass)
            mType.Add(vKey, eDataType.Thread)
            ' Get-or-create like CreateThread, but a new key is placed at 1-based position vIndex;
            ' an existing node is returned without moving.
            mKey.Insert(vIndex - 1, vKey)
        End If
        Return myDataClass
    End Function

    '=机能:Indexリストに指定されたキーを生成
    '=引数:なし
    '=戻値:スレッドの処理
    Public Function AddIndex(ByVal vIndexName As String, ByVal vKey As String) As DataClass

        If mIndexTable Is Nothing Then
            mIndexTable = New DataClass()
        End If

        '=インデックス名のオブジェクト作成
        mIndexTable.CreateThread(vIndexName)

        ' The chain links only if the parent already ran AddIndex for this name, so indexes must
        ' be added top-down, root first. Otherwise this node starts its own index tree.
        ' Parent.Index(...) adds an empty entry for the name when the parent has an index table.
        If Parent Is Nothing OrElse (Parent.Index(vIndexName) Is Nothing) OrElse Not Parent.Index(vIndexName).Exists("CurrentRef") Then
            '=親にIndex用オブジェクトが無い場合（自分が先頭に居る場合）
            Dim dc As New DataClass
            ' A new empty DataClass becomes this node's CurrentRef and is named after vKey;
            ' AddIndex calls on the children fill its Key child with one node per key used on the
            ' next level.
            Dim NewData As DataClass = Me.Index(vIndexName).AddReference(dc, "CurrentRef")
            NewData.Name = vKey
            NewData.ObjectKey = vKey
            Return Me.Index(vIndexName).DataReference("CurrentRef")
        Else
            '=親にIndex用オブジェクトがある場合(自分は先頭ではない)
            Dim TempDC As DataClass = CType(Parent.Index(vIndexName).DataReference("CurrentRef"), DataClass).CreateThread("Key").CreateThread(vKey) '=vKeyの子Thread
            TempDC.CreateThread("Ref").AddReference(Me, ObjectKey)
            Return Me.Index(vIndexName).AddReference(TempDC, "CurrentRef")
        End If
    End Function

    Public Sub RemoveIndex(ByVal vIndexName As String)
        ' Removes the named index from this node and from every nested node below it.
        Me.RemoveIndexSub(Me, vIndexName)
    End Sub

    Private Sub RemoveIndexSub(ByVal vData As DataClass, ByVal vIndexName As String)

        '=Index用オブジェクトを削除
        If Not vData.Index Is Nothing Then
            ' CurrentRef is emptied before its entry goes. Reading Index(vIndexName) adds an empty
            ' entry when the name was absent, and the next line removes it either way.
            If vData.Index(vIndexName).Exists("CurrentRef") Then
                CType(vData.Index(vIndexName).DataReference("CurrentRef"), DataClass).Clear()
            End If
            vData.Index.RemoveData(vIndexName)
        End If

        '=自分配下のIndexを削除
        With vData
            ' Recursion reaches every nested node, whether or not it ever had this index.
            For Each Key As String In .Key
                If vData.DataType(Key) = eDataType.Thread Then
                    .RemoveIndexSub(.Thread(Key), vIndexName)
                End If
            Next
        End With
    End Sub

    Public Sub RemoveIndexKey(ByVal vIndexName As String, ByVal vKey As String)
        If Me.Index(vIndexName) IsNot Nothing Then

            ' Empties one key node and everything below it, then removes it from the Key children
            ' of this node's CurrentRef. The outer check only proves the index table exists, since
            ' Index(name) creates the entry on demand.
            With CType(Me.Index(vIndexName).DataReference("CurrentRef"), DataClass)
                If .Exists("Key") AndAlso .Thread("Key").Exists(vKey) Then
                    .Thread("Key").Thread(vKey).Clear()
                    .Thread("Key").RemoveData(vKey)
                End If
            End With
        End If

    End Sub

    Public Function ChangeIndex(ByVal vIndexName As String, ByVal vOldKey As String, ByVal vNewKey As String) As DataClass
        ' mIndexTable must exist, so AddIndex has to have run on this node first; when it is
        ' Nothing this read throws.
        Dim indexDC As DataClass = mIndexTable.Thread(vIndexName)

        If Me.Parent Is Nothing Then

            '=親が無い場合（自分が先頭に居る場合）
            Dim Temp As DataClass = Me.Index(vIndexName).DataReference("CurrentRef")
            Temp.Name = vNewKey
            Temp.ObjectKey = vNewKey
            Return Me.Index(vIndexName).DataReference("CurrentRef")
        Else
            '=親がある場合(自分は先頭ではない)
            Dim IndexData As DataClass = CType(Parent.Index(vIndexName).DataReference("CurrentRef"), DataClass).Thread("Key").ChangeThreadKey(vOldKey, vNewKey)
            IndexData.CreateThread("Ref").AddReference(Me, ObjectKey)
            Return Me.Index(vIndexName).AddReference(IndexData, "CurrentRef")
        End If
    End Function

    '=機能:データの有無チェック
    '=引数:vKey:名前検索のキー
    '=戻値:結果
    Public Function Exists(ByVal vKey As String) As Boolean
        ' Checks this level only; ExistsOfPath walks deeper.
        Exists = mData.Contains(vKey)
    End Function

    Public Function ExistsOfNo(ByVal vKey As Integer) As Boolean
        ' Positions are 1-based and bounded by the entry count: for 3 entries, 1 to 3 are valid
        ' and 0 is not.
        Return (1 <= vKey And vKey <= mData.Count)
    End Function

    Public Function ExistsOfPath(ByVal vPath As String) As Boolean
        Try
            Dim DC As DataClass = Me
            ' Only the segments between the first and the last are checked, and each must be a
            ' nested node. "\a\b\k" checks a and b and is true even if k is missing, matching the
            ' container DataValueOfPath reads from. A path with no backslash skips the loop and
            ' gives True.
            For I = 1 To vPath.Split("\").GetLength(0) - 2
                If DC.Exists(vPath.Split("\")(I)) Then
                    If DC.DataType(vPath.Split("\")(I)) = eDataType.Thread Then
                        DC = DC.Thread(vPath.Split("\")(I))
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function ExistsOfPathEx(ByVal vPath As String) As Boolean
        Try
            Dim DC As DataClass = Me
            ' Same segment range as ExistsOfPath; a "*n" segment is checked by position and must
            ' also be a nested node, and a non-numeric remainder after the star throws and is
            ' rethrown.
            For I = 1 To vPath.Split("\").GetLength(0) - 2
                Dim Key As String = vPath.Split("\")(I)
                If Left(Key, 1) = "*" Then '=*が先頭に付加されている場合（データ項目がナンバー指定）
                    Dim strKey As String = Right(Key, Len(Key) - 1)
                    If DC.ExistsOfNo(strKey) Then
                        If DC.DataTypeOfNumber(strKey) = eDataType.Thread Then
                            DC = DC.ThreadOfNumber(strKey)
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Else
                    If DC.Exists(Key) Then
                        If DC.DataType(Key) = eDataType.Thread Then
                            DC = DC.Thread(Key)
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function ExistsOfIndexPath(ByVal vIndexName As String, ByVal vPath As String) As Boolean
        Try
            If mIndexTable Is Nothing Then
                Return False
            End If

            ' Mirrors IndexOfPath and reports whether every segment after the leading backslash
            ' names a key node along this index chain; a path with no backslash skips the loop and
            ' gives True.
            Dim CurrentDC As DataClass = Me.Index(vIndexName).DataReference("CurrentRef").Thread("Key")

            For I As Integer = 1 To vPath.Split("\").GetLength(0) - 1
                If (CurrentDC IsNot Nothing) AndAlso CurrentDC.Exists(vPath.Split("\")(I)) Then
                    If CurrentDC.DataType(vPath.Split("\")(I)) = eDataType.Thread Then
                        If CurrentDC.Thread(vPath.Split("\")(I)).Exists("Key") Then
                            CurrentDC = CurrentDC.Thread(vPath.Split("\")(I)).Thread("Key")
                        Else
                            CurrentDC = Nothing
                        End If
                    Else '=エラー
                        Return False
                    End If
                Else
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Function CreateThreadOfPath(ByVal vPath As String, Optional ByVal vKeyMode As eKeyType = eKeyType.Name) As DataClass
        Dim myKey() As String = vPath.Split("\")
        Dim dc As DataClass
        Dim strKey As String = ""

        dc = Me
        For Each item As String In myKey
            ' In Name mode each segment is the key and empty ones are skipped by the length check.
            ' In FullPath mode the key is the current node's ObjectKey plus segment plus
            ' backslash, or backslash-segment-backslash at a node without parent: from a root,
            ' "a\b" yields keys "\a\" and "\a\b\". Empty segments still count here, so a leading
            ' backslash adds a level keyed by two backslashes.
            If vKeyMode = eKeyType.Name Then
                strKey = item
            ElseIf vKeyMode = eKeyType.FullPath Then
                If dc.Parent Is Nothing Then '=先頭データ
                    strKey = "\" & item & "\"
                Else
                    strKey = dc.ObjectKey & item & "\"
                End If
            End If

            If strKey.Length > 0 Then
                If dc.Exists(strKey) = False Then
                    dc = dc.CreateThread(strKey)
                Else
                    ' An existing segment that is not a nested node stops the walk with Nothing;
                    ' nodes created before that point remain.
                    If dc.DataType(strKey) = eDataType.Thread Then
                        dc = dc.Thread(strKey)
                    Else
                        Return Nothing
                    End If
                End If
            End If
        Next

        ' Returns the node of the last segment, or this node when every segment was skipped.
        Return dc
    End Function

    Public Sub SwapData(ByVal vKey1 As String, ByVal vKey2 As String, Optional ByVal vType As eValueType = eValueType.StringX)

        Dim vDataNo1 As Long
        Dim vDataNo2 As Long

        ' In Numeric mode the keys are 0-based positions and an out-of-range one returns silently;
        ' if either is not numeric both positions stay 0 and Swap(0, 0) changes nothing. In
        ' StringX mode a missing key becomes -2, from DataNo's -1 minus one.
        If vType = eValueType.Numeric Then
            If IsNumeric(vKey1) AndAlso IsNumeric(vKey2) Then
                vDataNo1 = vKey1
                If (vDataNo1 < 0 Or mKey.Count - 1 < vDataNo1) Then Return
                vDataNo2 = vKey2
                If (vDataNo2 < 0 Or mKey.Count - 1 < vDataNo2) Then Return
            End If

        Else
            vDataNo1 = Me.DataNo(vKey1) - 1
            vDataNo2 = Me.DataNo(vKey2) - 1
        End If

        ' Only the order changes; each key keeps its value.
        If vDataNo1 >= 0 AndAlso vDataNo2 >= 0 Then
            '=値の入れ替え
            Swap(vDataNo1, vDataNo2)
        Else
            If vDataNo1 < 0 Then
                Throw New Exception("DataClass(SwapData) : データの入れ替えに指定されたキーが見つかりません。Key=""" & vKey1 & """")
            End If
            If vDataNo2 < 0 Then
                Throw New Exception("DataClass(SwapData) : データの入れ替えに指定されたキーが見つかりません。Key=""" & vKey2 & """")
            End If
        End If

    End Sub

    Public Sub Reverse()
        ' Reverses the key order only; values, types and nested nodes are untouched.
        mKey.Reverse()
    End Sub

    Public Sub MoveData(ByVal vKey As String, ByVal vIndex As Integer)

        ' Errors are swallowed, so callers get no signal when nothing moved.
        Try
            If Exists(vKey) = False Then
                Return
            End If

            Dim IndexNo As Integer
            ' vIndex is the 1-based position, counted before the move, of the entry the key goes
            ' in front of. Removing first shifts later entries down, hence the extra minus one
            ' when moving later: in a, b, c, d, MoveData("a", 3) gives b, a, c, d and
            ' MoveData("a", 5) gives b, c, d, a.
            If vIndex - 1 > mKey.IndexOf(vKey) Then
                IndexNo = vIndex - 2
            Else
                IndexNo = vIndex - 1
            End If
            ' A position outside the list leaves the key where it is.
            If IndexNo < 0 OrElse IndexNo >= mKey.Count Then
                Return
            End If
            mKey.Remove(vKey)
            mKey.Insert(IndexNo, vKey)
        Catch ex As Exception
        End Try

    End Sub

    Public Function MoveThread(ByVal vKey As String, ByVal vIndex As Integer) As DataClass

        Try
            If Exists(vKey) = False Then
                Return Nothing
            End If

            ' Same position rule as MoveData, limited to nested nodes; Nothing signals a missing
            ' key, a non-node entry or a position out of range.
            If mType(vKey) = eDataType.Thread Then
                Dim IndexNo As Integer
                If vIndex - 1 > mKey.IndexOf(vKey) Then
                    IndexNo = vIndex - 2
                Else
                    IndexNo = vIndex - 1
                End If
                If IndexNo < 0 OrElse IndexNo >= mKey.Count Then
                    Return Nothing
                End If
                mKey.Remove(vKey)
                mKey.Insert(IndexNo, vKey)
                Return mData(vKey)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Sub RemoveData(ByVal vKey As String)

        Try
            If Exists(vKey) = False Then
                Return
            End If

            ' Index links are undone first, while RemoveDataSub can still reach the child through
            ' Thread(vKey).
            RemoveDataSub(vKey)
            mData.Remove(vKey)
            mKey.Remove(vKey)
            mType.Remove(vKey)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub RemoveDataSub(ByVal vKey As String)
        '=子スレッドのIndeクラスを削除
        If (mType(vKey) = eDataType.Thread) Then
            ' Each CurrentRef of the child's own indexes is emptied; if it sits inside a parent's
            ' index tree it is removed there by its Name, which CreateThread set equal to its key.
            ' That key node is shared by every sibling registered under the same key, so all of
            ' them lose it. A top-level CurrentRef has no parent and is only emptied.
            If Thread(vKey).Index IsNot Nothing Then
                With Thread(vKey).Index
                    For Each indexName As String In .Key
                        Dim obj As DataClass = Thread(vKey).Index(indexName).DataReference("CurrentRef")
                        obj.Clear()

                        If Not (obj.Parent Is Nothing) Then
                            Dim mykey As String = obj.Name
                            obj.Parent.RemoveData(mykey)
                        End If
                    Next
                End With
            End If
        End If

    End Sub

    Public Sub RemoveDataOfNumber(ByVal vNo As Integer)

        Try
            ' vNo is 1-based; out-of-range numbers return silently.
            If vNo < 1 Or mKey.Count < vNo Then
                Return
            End If

            ' The key is read by position for each removal and mKey is shortened last, so vNo - 1
            ' still points at the same key throughout.
            RemoveDataSub(mKey(vNo - 1))
            mData.Remove(mKey(vNo - 1))
            mType.Remove(mKey(vNo - 1))
            mKey.RemoveAt(vNo - 1)
        Catch ex As Exception
        End Try

    End Sub

    '【機能】指定されたパスのデータを削除する
    '【引数】vPath : パス
    '【戻値】なし
    Public Sub RemoveDataOfPath(ByVal vPath As String)
        Try
            ' Resolves the path like ThreadOfPath and removes the node found from its parent by
            ' Name, so only nested nodes can be deleted; a path that does not resolve to a node
            ' throws. When the node found has no parent, it is this node, and only a child keyed
            ' by this node's own Name is removed.
            If Me.ThreadOfPath(vPath).Parent Is Nothing Then
                Me.RemoveData(Me.ThreadOfPath(vPath).Name)
            Else
                Me.ThreadOfPath(vPath).Parent.RemoveData(Me.ThreadOfPath(vPath).Name)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    '【機能】データをクリアする
    '【引数】なし
    '【戻値】なし
    '【備考】特になし
    Public Sub Clear()
        ' Nested nodes are detached and cleared depth first before this node's collections are
        ' emptied; referenced objects and the index table are not touched.
        If mData IsNot Nothing Then
            For Each Key As String In mKey
                If mType(Key) = eDataType.Thread Then
                    Dim dc As DataClass = mData(Key)
                    dc.Parent = Nothing
                    dc.Clear()
                End If
            Next
        End If
        If mData IsNot Nothing Then mData.Clear()
        If mType IsNot Nothing Then mType.Clear()
        If mKey IsNot Nothing Then mKey.Clear()
    End Sub

    '【機能】データクラスの階層を振り直す(SetThreadで使用)
    '【引数】階層No
    '【戻値】なし
    '【備考】特になし
    Public Sub ReStructure(ByVal vLevelNo As Integer)
        ' This node takes vLevelNo, each nested node is re-pointed at this node and takes vLevelNo
        ' + 1, and so on down. At level 1 the parent link is cleared even though a former parent
        ' may still store this node.
        mLevelNo = vLevelNo
        If vLevelNo = 1 Then
            mParent = Nothing
        End If
        If mData IsNot Nothing Then
            For Each Key As String In mKey
                If mType(Key) = eDataType.Thread Then
                    Dim dc As DataClass = mData(Key)
                    dc.Parent = Me
                    dc.ReStructure(vLevelNo + 1)
                End If
            Next
        End If
    End Sub

    '【機能】指定データクラスの複製を返す
    '【引数】vCreateThreadFlag ： True) このオブジェクトをKey名として子Thread化する
    '                             False)同じ名前でthread化する
    '　　　　　　vDC:　　　　　　複製データの保存先NULL:新規
    '【備考】特になし
    Public Function Clone(Optional ByVal vCreateThreadFlag As Boolean = False, Optional ByVal vDC As DataClass = Nothing) As DataClass

        Dim pDC As DataClass = Nothing
        ' A destination is made only when none is given, and only then is pDC set. So Clone
        ' returns the new root when vDC is omitted and Nothing when a destination is supplied, the
        ' copy then being read from vDC; the recursive call below uses the second form.
        If vDC Is Nothing Then '=複製データの保存先
            vDC = New DataClass
            pDC = vDC
        End If

        Dim NewDC As DataClass
        ' With the flag set, the copy becomes a child of the destination keyed by this node's
        ' Name, and the returned object is the container rather than the copy; without it the
        ' destination itself takes this node's name, key and level.
        If vCreateThreadFlag = True Then
            NewDC = vDC.CreateThread(Me.Name)
        Else
            NewDC = vDC
            NewDC.Name = Me.Name
            NewDC.ObjectKey = Me.ObjectKey
            NewDC.LevelNo = Me.LevelNo
        End If

        ' Strings are copied, references are stored as the same objects, and nested nodes are
        ' copied recursively into fresh children; the index table is not copied.
        For Each Key As String In mKey
            If Me.DataType(Key) = eDataType.StringData Then
                NewDC.AddData(Me.DataValue(Key), Key)
            ElseIf Me.DataType(Key) = eDataType.Reference Then
                NewDC.AddReference(Me.DataReference(Key), Key)
            ElseIf Me.DataType(Key) = eDataType.Thread Then
                Me.Thread(Key).Clone(False, NewDC.CreateThread(Key))
            End If
        Next

        Return pDC
    End Function

    Public Delegate Sub DelegateVisit(ByVal vObj As DataClass)

    Public Sub Accept(ByVal pDelegateVisit As DelegateVisit)
        ' Calls the visitor once, for this node only; walking the children is left to the
        ' delegate.
        pDelegateVisit.Invoke(Me)
    End Sub
    Public Function GetPath(Optional ByVal vPath As String = "") As String
        ' Each level prepends its Name and a backslash; the root adds only the leading backslash,
        ' not its own name. For root, a, b, b.GetPath() gives "\a\b\", which ThreadOfPath and
        ' ExistsOfPath accept.
        If Parent Is Nothing Then
            Return "\" & vPath
        Else
            Return Parent.GetPath(Name & "\" & vPath)
        End If
    End Function
    Public Function GetPathOfKey(Optional ByVal vPath As String = "") As String
        ' Same as GetPath, but built from each level's ObjectKey instead of Name.
        If Parent Is Nothing Then
            Return "\" & vPath
        Else
            Return Parent.GetPathOfKey(ObjectKey & "\" & vPath)
        End If
    End Function

    '【機能】ソート
    '【引数】ソート順:Ascending 昇順
    '　　　　　　　　　 Descending 降順
    '【戻値】なし
    '【備考】ソートの対象
    '           項目(Data,Key)=文字列として扱われ))
    Public Sub Sort(Optional ByVal vSortOrder As eSortOrder = eSortOrder.Ascending _
                    , Optional ByVal vType As eItemType = eItemType.Data _
                    , Optional ByVal vCompareType As eValueType = eValueType.StringX)

        If mKey.Count >= 2 Then
            Dim pCompare As New myCompareClass(vSortOrder, vType, vCompareType, mData, mType)
            mKey.Sort(pCompare)
        End If

    End Sub

    Public Sub SortEx(ByVal vKey As String, Optional ByVal vMode As eSortOrder = eSortOrder.Ascending, Optional ByVal vCompareType As eValueType = eValueType.StringX)

        If mKey.Count >= 2 Then
            ' Orders the nested nodes by the string each holds under vKey; the non-empty key
            ' routes the comparer to CompareThreadBase.
            Dim pCompare As New myCompareClass(vMode, eItemType.Data, vCompareType, mData, mType, vKey)
            mKey.Sort(pCompare)
        End If

    End Sub

    Public Function SearchEx(ByVal vSearchString As String, ByVal vTargetKey As String) As DataClass
        ' Scans in the current key order and returns the first nested node whose value under
        ' vTargetKey equals vSearchString exactly, or Nothing.
        For Each strKey As String In Key
            If (Me.DataType(strKey) = eDataType.Thread) Then
                If (Me.Thread(strKey).DataValue(vTargetKey) = vSearchString) Then
                    Return Me.Thread(strKey)
                End If
            End If
        Next
        Return Nothing
    End Function

    '【機能】ソートの比較クラス
    '【引数】コンストラクター
    '【戻値】IComparer派生のCompare関数
    '【備考】特になし
    Public Class myCompareClass
        Implements IComparer

        Private mSortOrder As eSortOrder
        ''' <summary>
        ''' Which part is compared, as an eItemType, not the stored data tag.
        ''' </summary>
        Private mType As eItemType
        Private mCompreType As eValueType
        ''' <summary>
        ''' The node's own tables are passed in, so the comparer reads the values as they are while
        ''' Sort runs.
        ''' </summary>
        Private mData As Hashtable
        Private mDataType As Hashtable
        ''' <summary>
        ''' Field to compare inside nested nodes; when empty, Compare uses CompareSimple.
        ''' </summary>
        Private mKey As String

        '【機能】コンストラクター
        '【引数】ソート順:Ascending 昇順,Descending 降順
        '　　　　データタイプ:Data,Key,Type,Data内の指定キー
        '　　　　データコレクション
        '　　　　データタイプデータコレクション
        '【戻値】なし
        '【備考】特になし
        Sub New(ByVal vSortOrder As eSortOrder, ByVal vType As eItemType, ByVal vCompareType As eValueType, ByVal vData As Hashtable, ByVal vDataType As Hashtable, Optional ByVal vKey As String = "")
            mSortOrder = vSortOrder
            mType = vType
            mCompreType = vCompareType
            mData = vData
            mDataType = vDataType
            mKey = vKey
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            If mKey.Length = 0 Then
                '=指定されたキーがない場合
                Return CompareSimple(x, y)
            Else
                '=指定されたキーがある場合
                Return CompareThreadBase(x, y)
            End If
        End Function

        Public Function CompareThreadBase(ByVal x As Object, ByVal y As Object) As Integer
            Dim stX, stY As String

            Dim dcX, dcY As DataClass
            ' x and y are keys from mKey; both must name nested nodes whose vKey field is a
            ' string, otherwise the pair counts as equal. Only Data mode is handled, which SortEx
            ' always passes.
            stX = x
            stY = y

            '=ソートにより処理を分ける
            If mType = eItemType.Data Then
                '=比較ソートの場合
                If mDataType(stX) = eDataType.Thread And mDataType(stY) = eDataType.Thread Then
                    '=両方がスレッドの場合
                    dcX = mData(stX)
                    dcY = mData(stY)

                    ' Text uses the Visual Basic = and > operators, which follow the Option
                    ' Compare setting; Numeric needs both values to pass IsNumeric or the pair is
                    ' equal. Descending only swaps 1 and -1.
                    If dcX.DataType(mKey) = eDataType.StringData And dcY.DataType(mKey) = eDataType.StringData Then
                        '=両方がデータタイプの場合
                        If mCompreType = eValueType.StringX Then
                            '=文字列ソート
                            If dcX.DataValue(mKey) = dcY.DataValue(mKey) Then
                                Return 0
                            ElseIf dcX.DataValue(mKey) > dcY.DataValue(mKey) Then
                                If mSortOrder = eSortOrder.Ascending Then
                                    Return 1
                                Else
                                    Return -1
                                End If
                            Else
                                If mSortOrder = eSortOrder.Ascending Then
                                    Return -1
                                Else
                                    Return 1
                                End If
                            End If
                        ElseIf mCompreType = eValueType.Numeric AndAlso _
                        IsNumeric(dcX.DataValue(mKey)) And IsNumeric(dcY.DataValue(mKey)) Then
                            '=数値ソート
                            If CType(dcX.DataValue(mKey), Double) = CType(dcY.DataValue(mKey), Double) Then
                                Return 0
                            ElseIf CType(dcX.DataValue(mKey), Double) > CType(dcY.DataValue(mKey), Double) Then
                                If mSortOrder = eSortOrder.Ascending Then
                                    Return 1
                                Else
                                    Return -1
                                End If
                            Else
                                If mSortOrder = eSortOrder.Ascending Then
                                    Return -1
                                Else
                                    Return 1
                                End If
                            End If
                        Else
                            '=比較タイプが異なる場合無処理
                        End If
                    Else
                        '=キー指定されたデータ項目がデータタイプでない場合無処理
                    End If
                Else
                    '=スレッドでない場合無処理
                End If
            End If
            Return 0
        End Function

        Public Function CompareSimple(ByVal x As Object, ByVal y As Object) As Integer
            Dim stX, stY As String
            ' In Data mode both entries must be strings; in Key mode the keys themselves are
            ' compared, so entries of every type take part. "10" against "9" puts "10" first as
            ' text but 9 first numerically.
            stX = x
            stY = y
            '=ソートにより処理を分ける
            If mType = eItemType.Data Then
                '=比較ソートの場合
                If mDataType(stX) = eDataType.StringData And mDataType(stY) = eDataType.StringData Then
                    '=両方がデータタイプの場合
                    If mCompreType = eValueType.StringX Then
                        '=文字列ソート
                        If CStr(mData(stX)) = CStr(mData(stY)) Then
                            Return 0
                        ElseIf CStr(mData(stX)) > CStr(mData(stY)) Then
                            If mSortOrder = eSortOrder.Ascending Then
                                Return 1
                            Else
                                Return -1
                            End If
                        Else
                            If mSortOrder = eSortOrder.Ascending Then
                                Return -1
                            Else
                                Return 1
                            End If
                        End If
                    ElseIf mCompreType = eValueType.Numeric AndAlso _
                    IsNumeric(mData(stX)) And IsNumeric(mData(stY)) Then
                        '=数値ソート
                        If CType(mData(stX), Double) = CType(mData(stY), Double) Then
                            Return 0
                        ElseIf CType(mData(stX), Double) > CType(mData(stY), Double) Then
                            If mSortOrder = eSortOrder.Ascending Then
                                Return 1
                            Else
                                Return -1
                            End If
                        Else
                            If mSortOrder = eSortOrder.Ascending Then
                                Return -1
                            Else
                                Return 1
                            End If
                        End If
                    Else
                        '=比較タイプが異なる場合無処理
                    End If
                Else
                    '=データタイプでない場合無処理
                End If
                ' Reached for non-string entries or values that fail the numeric test; 0 leaves
                ' the pair's order to the sort.
                Return 0
            ElseIf mType = eItemType.Key Then
                '=キーのソートの場合
                If mCompreType = eValueType.StringX Then
                    '=文字列ソート
                    If stX = stY Then
                        Return 0
                    ElseIf stX > stY Then
                        If mSortOrder = eSortOrder.Ascending Then
                            Return 1
                        Else
                            Return -1
                        End If
                    Else
                        If mSortOrder = eSortOrder.Ascending Then
                            Return -1
                        Else
                            Return 1
                        End If
                    End If
                ElseIf mCompreType = eValueType.Numeric Then
                    '=数値ソート
                    If IsNumeric(stX) And IsNumeric(stY) Then
                        If CType(stX, Double) = CType(stY, Double) Then
                            Return 0
                        ElseIf CType(stX, Double) > CType(stY, Double) Then
                            If mSortOrder = eSortOrder.Ascending Then
                                Return 1
                            Else
                                Return -1
                            End If
                        Else
                            If mSortOrder = eSortOrder.Ascending Then
                                Return -1
                            Else
                                Return 1
                            End If
                        End If
                    Else
                        '=比較タイプが異なる場合無処理
                    End If
                Else
                    '=データタイプでない場合無処理
                End If
            End If
            Return 0
        End Function
    End Class

    '【機能】入れ替え
    '【引数】キー1,キー2
    '【戻値】なし
    '【備考】特になし
    Private Sub Swap(ByVal vX As Integer, ByVal vY As Integer)

        ' Each position is overwritten by insert then remove: for a, b, c and Swap(0, 2),
        ' inserting c at 0 and removing at 1 gives c, b, c; inserting a at 2 and removing at 3
        ' gives c, b, a. Positions are 0-based, unlike the public numbered accessors.
        Dim vKey1 As String = mKey(vX)
        Dim vKey2 As String = mKey(vY)

        mKey.Insert(vX, vKey2)
        mKey.RemoveAt(vX + 1)
        mKey.Insert(vY, vKey1)
        mKey.RemoveAt(vY + 1)
    End Sub

End Class
End Namespace
