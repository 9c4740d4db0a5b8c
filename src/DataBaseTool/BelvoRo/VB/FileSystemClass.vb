' Lists files and folders in two ways. GetFilesWithEvents walks a folder with the Win32
' FindFirstFile/FindNextFile calls and raises eFindFile for each match, leaving that entry's size,
' dates and attributes in the public properties for the handler to read. GetFiles and GetFolders
' use Directory.GetFiles/GetDirectories instead and collect one DataClass row per path, with each
' value keyed by an eProperty number. The FindOption bit flags decide whether subfolders are
' searched and which extra values are gathered. Shared helpers retry move and delete calls for a
' set number of seconds, test whether a file's size is stable, clean and uniquify names, and add
' or strip trailing backslashes.
Imports System.IO
Imports System.IO.Directory
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO


Namespace DataBaseTool.BelvoRo.VB

    ''' <summary>
    ''' ファイル・フォルダ取得のメッソドを責務としてユーザー定義型へ移動
    ''' </summary>
    Public Class FileSystemClass
        ''' <summary>
        ''' Auto picks the Unicode or ANSI entry point to match CharSet.Auto on WIN32_FIND_DATA, so
        ''' the native call and the string buffers agree on character width.
        ''' </summary>
        Private Declare Auto Function FindFirstFile Lib "kernel32.dll" (ByVal lpFileName As String, ByRef lpFindData As WIN32_FIND_DATA) As IntPtr

        Private Declare Auto Function FindNextFile Lib "kernel32.dll" (ByVal hFindFile As IntPtr, ByRef lpFindData As WIN32_FIND_DATA) As Boolean

        Private Declare Function FindClose Lib "kernel32.dll" (ByVal hFindFile As IntPtr) As Boolean

        ''' <summary>
        ''' The handler must read Size, CreationTime, LastWriteTime and Attribute while handling the
        ''' event, because the walk overwrites them for the next entry.
        ''' </summary>
        Public Event eFindFile(ByRef vFileName As String, ByVal vFolderName As String)

        Private Const MAX_PATH As Integer = 260
        ''' <summary>
        ''' A return value equal to this means FindFirstFile found nothing or could not open the
        ''' path, so the walk is skipped entirely.
        ''' </summary>
        Private Const INVALID_HANDLE_VALUE As Integer = -1
        ''' <summary>
        ''' GetFiles and GetFolders both clear and return this same instance, so a later call
        ''' replaces the rows that an earlier caller is still holding.
        ''' </summary>
        Private mData As New DataClass
        Private mLastWriteTime As Date
        Private mCreationTime As Date
        Private mSize As Long
        Private mFs As FileStream
        Private mFindOption As Long
        ''' <summary>
        ''' ClearProperty does not reset this, so when the Attribute flag is off it keeps whatever
        ''' value it was last given.
        ''' </summary>
        Private mAttribute As eAttribute

        ''' <summary>
        ''' The values are bit flags combined with Or. For example, SearchSubFolder Or FileSize =
        ''' &amp;H5 makes GetFiles recurse and add a size value for each file.
        ''' </summary>
        Public Enum eFindOption As Long
            None = 0
            SearchSubFolder = &H1
            Folder = &H2
            FileSize = &H4
            FolderSize = &H10      'for不可
            Attribute = &H20
            CreationTime = &H40
            LastWriteTime = &H100
        End Enum

        ''' <summary>
        ''' These match the Win32 attribute bits; GetFilesWithEvents tests Directory (16) against
        ''' sfileAttributes to tell folders from files.
        ''' </summary>
        Public Enum eAttribute As Long
            _ReadOnly = 1
            Hidden = 2
            System = 4
            Directory = 16
            Archive = 32
            Normal = 128
        End Enum

        Public Property CreationTime() As Date
            Get
                Return mCreationTime
            End Get
            Set(ByVal Value As Date)
                mCreationTime = Value
            End Set
        End Property

        Public Property LastWriteTime() As Date
            Get
                Return mLastWriteTime
            End Get
            Set(ByVal Value As Date)
                mLastWriteTime = Value
            End Set
        End Property

        ''' <summary>
        ''' In the event walk this holds the file length or the recursive folder total, depending on
        ''' the FileSize and FolderSize flags, and 0 when the matching flag is off.
        ''' </summary>
        Public Property Size() As Long
            Get
                Return mSize
            End Get
            Set(ByVal Value As Long)
                mSize = Value
            End Set
        End Property

        Public Property Attribute() As Long
            Get
                Return mAttribute
            End Get
            Set(ByVal Value As Long)
                mAttribute = Value
            End Set
        End Property


        Public Property FindOption() As eFindOption
            Get
                Return mFindOption
            End Get
            Set(ByVal Value As eFindOption)
                mFindOption = Value
            End Set
        End Property

        ''' <summary>
        ''' File & Folder情報
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Data() As DataClass
            Get
                Return mData
            End Get
        End Property

#Region "構造体"
        ''' <summary>
        ''' Sequential layout keeps the fields in native order, so the marshaller can copy the find
        ''' data straight into this structure.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
        Private Structure WIN32_FIND_DATA
            ''' <summary>
            ''' Field order must match the native structure. The 64-bit times and size are each
            ''' split into two 32-bit halves, and the code here never recombines them.
            ''' </summary>
            Public sfileAttributes As Integer
            Public creationTime_lowDateTime As Integer
            Public creationTime_highDateTime As Integer
            Public lastAccessTime_lowDateTime As Integer
            Public lastAccessTime_highDateTime As Integer
            Public lastWriteTime_lowDateTime As Integer
            Public lastWriteTime_highDateTime As Integer
            Public nFileSizeHigh As Integer
            Public nFileSizeLow As Integer
            Public dwReserved0 As Integer
            Public dwReserved1 As Integer
            ''' <summary>
            ''' These are fixed inline character buffers. Longer names are cut to MAX_PATH, and the
            ''' unused tail holds NUL characters that TrimNull removes.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)>
            Public fileName As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)>
            Public alternateFileName As String
        End Structure
#End Region


        'High speed method at present
        Public Sub GetFilesWithEvents(ByRef vFolder As String, ByRef vFile As String)
            Dim f As WIN32_FIND_DATA = New WIN32_FIND_DATA
            Dim h As Long
            Dim p As String

            ' The "*" pattern returns every entry, and the vFile patterns are applied in managed
            ' code below. This lets one native pass serve both folder recursion and file matching.
            p = Path.Combine(vFolder, "*")

            h = FindFirstFile(p, f)
            If h <> INVALID_HANDLE_VALUE Then
                ' The Finally block runs FindClose even when an event handler or a size
                ' calculation throws, so the search handle is always released.
                Try
                Do
                    '以下順序重要
                    '属性の取得
                    '日付の取得
                    '大きさ（フォルダの場合はフォルダの中の総合計）
                    '取り出して行ったDataはEventにより取り出した時点でOKにしないと探すファイルは見つかってこない
                    '2回目のPropertyにフォルダの場合,ファイル名にピリオドが入っていると、ピリオドより後ろの文字列がフォルダの後ろに入る

                    ClearProperty()

                    ' The attribute is taken from the find data, so no extra file system call is
                    ' made.
                    If (Me.mFindOption And eFindOption.Attribute) = eFindOption.Attribute Then
                        mAttribute = f.sfileAttributes
                    End If

                    ' Skipping "." and ".." stops the recursion from re-entering the current
                    ' folder or climbing to the parent.
                    If (f.sfileAttributes And eAttribute.Directory) = eAttribute.Directory Then
                        If f.fileName <> "." And f.fileName <> ".." Then
                            Dim n As String

                            n = TrimNull(f.fileName)

                            SetOptionOfDate(vFolder, n)

                            ' With FolderSize set, the whole subtree is walked by GetDirectorySize
                            ' before the event is raised, once for every folder at every depth.
                            If (Me.mFindOption And eFindOption.FolderSize) = eFindOption.FolderSize Then
                                Dim d As New DirectoryInfo(Path.Combine(vFolder, n))
                                mSize = GetDirectorySize(d)
                            End If

                            If (Me.mFindOption And eFindOption.Folder) = eFindOption.Folder Then
                                RaiseEvent eFindFile(n, vFolder)
                            End If
                            ' Recursion runs after the event for this folder, so a handler sees
                            ' each folder before its contents (depth-first, pre-order).
                            If (Me.mFindOption And eFindOption.SearchSubFolder) = eFindOption.SearchSubFolder Then
                                p = Path.Combine(vFolder, f.fileName)
                                GetFilesWithEvents(p, vFile)
                            End If
                        End If
                    Else
                        Dim sSearch As String
                        Dim Search As String()
                        Dim n As String

                        n = TrimNull(f.fileName)

                        sSearch = vFile
                        ' vFile may hold several patterns separated by ";", such as "*.txt;*.csv".
                        ' Both sides are upper-cased, so the Like match ignores case, and Exit For
                        ' stops at the first match, so a file that fits two patterns raises the
                        ' event only once.
                        Search = sSearch.Split(";")

                        For Each FileStr As String In Search
                            ' Like uses VB pattern syntax (*, ?, # and [ ]), so a pattern
                            ' containing "#" or "[" matches digits or character classes rather
                            ' than those literal characters.
                            If n.ToUpper Like FileStr.ToUpper Then
                                SetOptionOfDate(vFolder, n)
                                If (Me.mFindOption And eFindOption.FileSize) = eFindOption.FileSize Then
                                    Dim fi As New FileInfo(Path.Combine(vFolder, n))
                                    mSize = fi.Length
                                End If

                                RaiseEvent eFindFile(n, vFolder)
                                Exit For
                            End If
                        Next
                    End If
                Loop While FindNextFile(h, f)
                Finally
                FindClose(h)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Property ファイル名、拡張子名
        ''' 日付の取得
        ''' </summary>
        ''' <param name="vFolderName"></param>
        ''' <param name="vFileName"></param>
        ''' <remarks></remarks>
        Private Sub SetOptionOfDate(ByRef vFolderName As String, ByRef vFileName As String)
            ' The dates come from separate File calls on the combined path, not from the find
            ' data, which adds one file system call per enabled flag.
            If (Me.mFindOption And eFindOption.CreationTime) = eFindOption.CreationTime Then
                mCreationTime = File.GetCreationTime(Path.Combine(vFolderName, vFileName))
            End If
            If (Me.mFindOption And eFindOption.LastWriteTime) = eFindOption.LastWriteTime Then
                mLastWriteTime = File.GetLastWriteTime(Path.Combine(vFolderName, vFileName))
            End If
        End Sub

        ''' <summary>
        ''' Instead of setting fields, this adds the dates to the given row as zero-padded 24-hour
        ''' text. Each value is keyed by the eProperty number as a string, the same key scheme
        ''' GetFiles and GetFolders use.
        ''' </summary>
        Private Sub SetOptionOfDate2(ByRef vThread As DataClass, ByRef vFullPath As String)
            If (Me.mFindOption And eFindOption.CreationTime) = eFindOption.CreationTime Then
                vThread.AddData(Format(File.GetCreationTime(vFullPath), "yyyy/MM/dd HH:mm:ss"), CStr(eProperty.CreationTime))
            End If
            If (Me.mFindOption And eFindOption.LastWriteTime) = eFindOption.LastWriteTime Then
                vThread.AddData(Format(File.GetLastWriteTime(vFullPath), "yyyy/MM/dd HH:mm:ss"), CStr(eProperty.LastWriteTime))
            End If
        End Sub

        ''' <summary>
        ''' This runs before each entry so that a date or size from the previous entry never reaches
        ''' the next event. Dates reset to a fixed sentinel and size to 0.
        ''' </summary>
        Private Sub ClearProperty()
            mCreationTime = "1900/01/01"
            mLastWriteTime = "1900/01/01"
            mSize = 0
        End Sub

        ''' <summary>
        ''' Each ";"-separated pattern is searched separately, so a file that matches two patterns
        ''' produces two rows. Each row holds the FullPath, then the optional dates, FileSize and
        ''' Attribute values, depending on the flags.
        ''' </summary>
        Public Function GetFiles(ByRef vFolder As String, ByRef vFile As String) As DataClass
            mData.Clear()

            Dim option1 As System.IO.SearchOption

            If (Me.mFindOption And eFindOption.SearchSubFolder) = eFindOption.SearchSubFolder Then
                option1 = System.IO.SearchOption.AllDirectories
            Else
                option1 = System.IO.SearchOption.TopDirectoryOnly
            End If

            For Each Str1 As String In vFile.Split(";")
                Dim sDataStr As String

                For Each sDataStr In Directory.GetFiles(vFolder, Str1, option1)
                    Dim mDataThread As DataClass

                    ' Each file gets its own row from mData, and the later AddData calls fill that
                    ' row, not mData itself.
                    mDataThread = mData.CreateThread("")      'ここでもアロケートしているだけ

                    With mDataThread
                        .AddData(sDataStr, CStr(eProperty.FullPath))

                        SetOptionOfDate2(mDataThread, sDataStr)

                        If (Me.mFindOption And eFindOption.FileSize) = eFindOption.FileSize Then
                            Dim fi As New FileInfo(sDataStr)
                            .AddData(fi.Length, CStr(eProperty.FileSize))
                        End If

                        If (Me.mFindOption And eFindOption.Attribute) = eFindOption.Attribute Then
                            Dim fi As New FileInfo(sDataStr)
                            .AddData(fi.Attributes, CStr(eProperty.Attribute))
                        End If
                    End With
                Next sDataStr
            Next Str1

            Return mData
        End Function

        ''' <summary>
        ''' The vFolderName pattern filters only the first level. With SearchSubFolder set, every
        ''' folder beneath a match is added using "*". For example, for the pattern "B*", C:\A\B1
        ''' and all folders under it are listed, but C:\A\X\B2 is not.
        ''' </summary>
        Public Function GetFolders(ByRef vFolder As String, Optional ByRef vFolderName As String = "*") As DataClass
            mData.Clear()

            Dim option1 As System.IO.SearchOption

            If (Me.mFindOption And eFindOption.SearchSubFolder) = eFindOption.SearchSubFolder Then
                option1 = System.IO.SearchOption.AllDirectories
            Else
                option1 = System.IO.SearchOption.TopDirectoryOnly
            End If

            ' The two-argument overload searches only the top level; recursion, when requested,
            ' happens separately for each match below.
            For Each sFldStr As String In Directory.GetDirectories(vFolder, vFolderName)
                GetFoldersSub(sFldStr)
                If option1 = System.IO.SearchOption.AllDirectories Then
                    For Each sFldStr2 As String In Directory.GetDirectories(sFldStr, "*", option1)
                        GetFoldersSub(sFldStr2)
                    Next sFldStr2
                End If
            Next sFldStr

            Return mData
        End Function

        ''' <summary>
        ''' This adds one row for a folder, with its path, the optional dates, the recursive size
        ''' and the attributes, using the same eProperty keys as GetFiles.
        ''' </summary>
        Private Sub GetFoldersSub(ByVal vPath As String)
            Dim mDataThread As DataClass

            mDataThread = mData.CreateThread("")
            With mDataThread
                .AddData(vPath, CStr(eProperty.FullPath))

                SetOptionOfDate2(mDataThread, vPath)

                If (Me.mFindOption And eFindOption.FolderSize) = eFindOption.FolderSize Then
                    Dim d As New DirectoryInfo(vPath)
                    .AddData(GetDirectorySize(d), CStr(eProperty.FolderSize))
                End If
                If (Me.mFindOption And eFindOption.Attribute) = eFindOption.Attribute Then
                    ' FileInfo on a directory path still reads that path's attributes, so the
                    ' Directory bit appears in the stored value.
                    Dim fi As New FileInfo(vPath)
                    .AddData(fi.Attributes, CStr(eProperty.Attribute))
                End If
            End With
        End Sub

        ''' <summary>
        ''' This sums the lengths of all files in the folder, then adds the total of each subfolder
        ''' recursively. An empty tree gives 0, and an exception from any nested folder ends the
        ''' whole calculation.
        ''' </summary>
        Private Function GetDirectorySize(ByVal vDirInfo As DirectoryInfo) As Long
            Dim s As Long = 0
            For Each e As FileInfo In vDirInfo.GetFiles
                s += e.Length
            Next e
            For Each e As DirectoryInfo In vDirInfo.GetDirectories
                s += GetDirectorySize(e)
            Next e
            Return s
        End Function

        ''' <summary>
        ''' CStr turns these values into the keys "0" to "5" that are passed to AddData and identify
        ''' each value in a row.
        ''' </summary>
        Public Enum eProperty As Integer
            FullPath
            FileSize
            FolderSize
            Attribute
            CreationTime
            LastWriteTime
        End Enum

        ''' <summary>
        ''' Each failure counts one tick and sleeps 100 ms, and the loop ends on success or once the
        ''' tick count reaches vSecond * 10. The default of 5 allows 50 attempts, about 5 seconds; a
        ''' vSecond of 0 allows a single attempt.
        ''' </summary>
        Public Shared Sub MoveFile(ByVal vSource As String, ByVal vDestination As String, Optional ByVal vSecond As Double = 5)
            Dim bEnd As Boolean
            Dim iSec As Integer
            Dim sTemp As String

            bEnd = False
            Do
                Try
                    My.Computer.FileSystem.MoveFile(vSource, vDestination)
                    bEnd = True
                Catch ex As Exception
                    iSec += 1
                    Threading.Thread.Sleep(100)
                    sTemp = ex.Message
                End Try
            Loop Until bEnd = True Or iSec >= vSecond * 10
            If bEnd = False Then
                ' The raised error carries only the message of the last failed attempt, together
                ' with both paths.
                Err.Raise(6800, , "MoveFile( " & sTemp & " )" & " " & " SourceFileName = """ & vSource & """" & " " & "DestinationFileName = """ & vDestination & """")
            End If
        End Sub

        ''' <summary>
        ''' This uses the same retry scheme as MoveFile: 100 ms between attempts, up to vSecond * 10
        ''' attempts, then an error carrying the last failure's message.
        ''' </summary>
        Public Shared Sub DeleteFile(ByVal vTarget As String, Optional ByVal vSecond As Double = 5)
            Dim bEnd As Boolean
            Dim iSec As Integer
            Dim sTemp As String

            bEnd = False
            Do
                Try
                    My.Computer.FileSystem.DeleteFile(vTarget)
                    bEnd = True
                Catch ex As Exception
                    iSec += 1
                    Threading.Thread.Sleep(100)
                    sTemp = ex.Message
                End Try
            Loop Until bEnd = True Or iSec >= vSecond * 10
            If bEnd = False Then
                Err.Raise(6800, , "DeleteFile( " & sTemp & " )")
            End If
        End Sub

        Public Shared Sub DeleteFolder(ByVal vTarget As String, Optional ByVal vSecond As Double = 5)
            Dim bEnd As Boolean
            Dim iSec As Integer
            Dim sTemp As String

            bEnd = False
            Do
                Try
                    ' DeleteAllContents removes the folder together with everything beneath it, so
                    ' the retry covers the case where a nested file is briefly in use.
                    My.Computer.FileSystem.DeleteDirectory(vTarget, DeleteDirectoryOption.DeleteAllContents)
                    bEnd = True
                Catch ex As Exception
                    iSec += 1
                    Threading.Thread.Sleep(100)
                    sTemp = ex.Message
                End Try
            Loop Until bEnd = True Or iSec >= vSecond * 10
            If bEnd = False Then
                Err.Raise(6800, , "DeleteFolder( " & sTemp & " )")
            End If
        End Sub

        ''' <summary>
        ''' This reads FileLen vSecond * 5 times, 200 ms apart, which spans about vSecond seconds.
        ''' It returns True only if every sample equals the first, meaning the size did not change
        ''' during that time. With vSecond at 0 no samples are taken and the result is True.
        ''' </summary>
        Public Shared Function FileSizeCheck(ByRef vFileName As String, Optional ByRef vSecond As Integer = 5) As Boolean
            Dim col As New Collection
            Dim i As Integer

            For i = 1 To vSecond * 5
                col.Add(FileLen(vFileName))
                Threading.Thread.Sleep(200)
            Next i

            For i = 1 To col.Count
                ' Collection indexes start at 1, so Item(1) is the first sample that the others
                ' are compared against.
                If CLng(col.Item(1)) <> CLng(col.Item(i)) Then
                    Return False
                End If
            Next
            Return True
        End Function

        Public Shared Function GetSpecialFolder(ByVal vName As Environment.SpecialFolder) As String
            Return Environment.GetFolderPath(vName)
        End Function

        ''' <summary>
        ''' ファイル名、フォルダ名に使用してはいけない文字を除く
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Function DeleteCanNotUseFileName(ByRef vName As String) As String
            ' This removes the characters that Windows forbids in file names, then tab, CR and LF,
            ' and Trim drops leading and trailing spaces. For example, "a:b?.txt" becomes
            ' "ab.txt".
            Dim strTemp As New System.Text.StringBuilder(vName)
            strTemp.Replace("\", "")
            strTemp.Replace("/", "")
            strTemp.Replace(":", "")
            strTemp.Replace("*", "")
            strTemp.Replace("?", "")
            strTemp.Replace("""", "")
            strTemp.Replace("<", "")
            strTemp.Replace(">", "")
            strTemp.Replace("|", "")
            strTemp.Replace(Chr(13) & Chr(10), "")
            strTemp.Replace(Chr(9), "")
            strTemp.Replace(Chr(13), "")
            strTemp.Replace(Chr(10), "")
            Return Trim(strTemp.ToString)
        End Function

        ''' <summary>
        ''' ファイルをロック
        ''' </summary>
        ''' <param name="vTarget"></param>
        ''' <remarks></remarks>
        Public Sub LockFile(ByVal vTarget As String)
            ' FileShare.None makes any other attempt to open the file fail while this stream is
            ' open. The lock lasts until UnLockFile closes mFs, so the two must be called in that
            ' order.
            mFs = New FileStream(vTarget, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Sub

        ''' <summary>
        ''' ファイルのロックを解除
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub UnLockFile()
            mFs.Close()
        End Sub

        ''' <summary>
        ''' If the name exists in vPathName, this tries numbered variants until one is free. For
        ''' example, if "log.txt" exists it tries "log_0001.txt", then "log_0002.txt". Only the name
        ''' is returned, not the path.
        ''' </summary>
        Public Shared Function CreateFileName(Optional ByRef vFileName As String = "", Optional ByRef vPathName As String = "") As String
            Dim i As Short
            Dim sFilePath2 As String
            Dim sExtName As String

            i = 1
            sFilePath2 = vFileName
            sExtName = System.IO.Path.GetExtension(vFileName)
            Do While My.Computer.FileSystem.FileExists(AddYen(vPathName) & sFilePath2) = True
                ' The counter is inserted before the extension, and Format "0000" pads it to four
                ' digits.
                sFilePath2 = Left(vFileName, Len(vFileName) - Len(sExtName)) & "_" & Format(i, "0000") & sExtName
                i = i + 1
            Loop
            Return sFilePath2
        End Function

        ''' <summary>
        ''' This works like CreateFileName but on a full folder path, with the suffix appended to
        ''' the whole path. For example, "C:\Out" becomes "C:\Out_0001" when "C:\Out" exists.
        ''' </summary>
        Public Shared Function CreateFolderName(ByRef vFolderName As String) As String
            Dim i As Short
            Dim sFilePath, sFilePath2 As String

            i = 1
            sFilePath2 = vFolderName
            Do While My.Computer.FileSystem.DirectoryExists(sFilePath2) = True
                sFilePath2 = vFolderName & "_" & Format(i, "0000")
                i = i + 1
            Loop
            sFilePath = sFilePath2
            Return sFilePath
        End Function

        ''' <summary>
        ''' This ensures exactly one trailing backslash without doubling an existing one. An empty
        ''' input becomes "\".
        ''' </summary>
        Public Shared Function AddYen(ByRef vPathName As String) As String
            Dim temp As String

            If Right(vPathName, 1) <> "\" Then
                temp = vPathName & "\"
            Else
                temp = vPathName
            End If
            Return temp
        End Function

        ''' <summary>
        ''' This strips every trailing backslash, not just one. For example, "C:\Data\\" becomes
        ''' "C:\Data".
        ''' </summary>
        Public Shared Function DelYen(ByRef vPathName As String) As String
            Dim temp As String

            temp = vPathName
            Do While Right(temp, 1) = "\"
                temp = Left(temp, Len(temp) - 1)
            Loop
            Return temp
        End Function

        ''' <summary>
        ''' This uses decimal thousands and integer division, so the value is truncated. Anything
        ''' under 1000, including 0 and negatives, shows as "1KB"; 1999 gives "1KB", and 1234567
        ''' gives "1,234KB" with the current culture's group separator.
        ''' </summary>
        Public Shared Function ChangeKbSize(ByRef vSize As Integer) As String
            If vSize < 1000 Then
                Return "1KB"
            Else
                Return CStr(Format(vSize \ 1000, "#,##0") & "KB")
            End If
        End Function


        'traslate AHK replacenull function

        Public Function TrimNull(sFileName As String) As String

            ' InStr is 1-based, so iPos - 1 is the number of characters before the first NUL, and
            ' the result ends just before it. With no NUL the string is returned unchanged.
            Dim iPos As Long

            iPos = InStr(1, sFileName, Chr(0))

            If (iPos = 0) Then

                TrimNull = sFileName

            Else

                With sFileName

                    If (iPos - 1 > .Length) Then

                        TrimNull = .Substring(0, .Length)

                    Else

                        TrimNull = .Substring(0, iPos - 1)

                    End If

                End With

            End If

        End Function

        ''' <summary>
        ''' Clamping nLen to the string length keeps Substring from throwing on short text; a
        ''' negative nLen still throws.
        ''' </summary>
        Public Function tLeft(sText As String, nLen As Integer) As String
            If nLen > sText.Length Then nLen = sText.Length
            tLeft = sText.Substring(0, nLen)
        End Function


    End Class

End Namespace
