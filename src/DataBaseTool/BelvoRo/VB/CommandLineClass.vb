' Splits a command-line argument array into three DataClass collections and can rebuild a command
' line from them. An argument starting with - or / becomes a one-letter switch, and any text after
' that letter is stored as the switch's argument, keyed by the letter; every other argument is a
' file. CreateCommandLine reads the same collections, together with ExeName, to produce the
' Command and Argument strings.
Namespace DataBaseTool.BelvoRo.VB
Public Class CommandLineClass
    Private mSwitch As DataClass
    Private mFile As DataClass
    Private mSwitchArgument As DataClass

    Private mCommand As String
    Public Property Command() As String
        Get
            Return mCommand
        End Get
        Set(ByVal Value As String)
            mCommand = Value
        End Set
    End Property
    Private mExeName As String
    Public Property ExeName() As String
        Get
            Return mExeName
        End Get
        Set(ByVal Value As String)
            mExeName = Value
        End Set
    End Property
    Private mArgument As String
    Public Property Argument() As String
        Get
            Return mArgument
        End Get
        Set(ByVal Value As String)
            mArgument = Value
        End Set
    End Property

    Private mCommandLineArgs() As String
    Private mSwitchToUpper As Boolean = False
    '-----------------------------
    'プロパティ
    '-----------------------------
    Public ReadOnly Property File() As DataClass
        Get
            Return mFile
        End Get
    End Property
    Public ReadOnly Property Switch() As DataClass
        Get
            Return mSwitch
        End Get
    End Property
    Public ReadOnly Property SwitchArgument() As DataClass
        Get
            Return mSwitchArgument
        End Get
    End Property

    '-----------------------------
    '文字コマンドラインを作成
    '-----------------------------
    Public Function CreateCommandLine(Optional ByVal vSwitchSign As String = "/", Optional ByVal vUpper As Boolean = False) As String
        ' Upper-casing here must match how the switch arguments were keyed, because they are
        ' looked up by the switch letter.
        mSwitchToUpper = vUpper
        mCommand = mExeName
        mArgument = ""
        With mFile
            For Each vKey As String In .Key
                ' InStr returns a nonzero position when a space is present, so such file entries
                ' are quoted.
                If InStr(1, .DataValue(vKey), " ") Then
                    mArgument &= """" & .DataValue(vKey) & """ "
                Else
                    mArgument &= .DataValue(vKey) & " "
                End If
            Next
        End With

        With mSwitch
            For Each vKey As String In .Key
                If mSwitchToUpper Then
                    ' Each switch is written as the sign, the letter and its argument with no
                    ' separator, so switch O with argument "out.txt" gives "/Oout.txt".
                    mArgument &= vSwitchSign & .DataValue(vKey).ToUpper & mSwitchArgument.DataValue(.DataValue(vKey).ToUpper) & " "
                Else
                    mArgument &= vSwitchSign & .DataValue(vKey) & mSwitchArgument.DataValue(.DataValue(vKey)) & " "
                End If
            Next
        End With
        '# 最後のスペースを除去
        mArgument = RTrim(mArgument)

        mCommand = mCommand & " " & mArgument
        Return mCommand
    End Function

    '-----------------------------
    '初期化
    '-----------------------------
    Sub New(ByVal vCommandLineArg() As String, Optional ByVal vUpper As Boolean = True)
        ' Parsing depends on vUpper, which defaults to True here but to False in
        ' CreateCommandLine.
        mCommandLineArgs = vCommandLineArg
        mSwitchToUpper = vUpper
        Call Initialize()
        Call AnalyzeComanndLine()
    End Sub
    ''' <summary>
    ''' Creates empty collections without parsing, for building a command line through
    ''' CreateCommandLine.
    ''' </summary>
    Sub New()
        Call Initialize()
    End Sub

    '-----------------------------
    'コマンドラインを解析
    '-----------------------------
    Private Sub AnalyzeComanndLine()
        For Each vOpt As String In mCommandLineArgs
            ' Only the second character is the switch: with upper-casing, "/verbose" records
            ' switch V with argument "erbose", and a lone - or / records nothing.
            If Left(vOpt, 1) = "-" Or Left(vOpt, 1) = "/" Then
                If Len(vOpt) >= 2 Then
                    If mSwitchToUpper Then
                        mSwitch.AddData(vOpt.Substring(1, 1).ToUpper, vOpt.Substring(1, 1).ToUpper)
                    Else
                        mSwitch.AddData(vOpt.Substring(1, 1), vOpt.Substring(1, 1))
                    End If
                End If
                If Len(vOpt) >= 3 Then
                    If mSwitchToUpper Then
                        mSwitchArgument.AddData(Right(vOpt, Len(vOpt) - 2), vOpt.Substring(1, 1).ToUpper)
                    Else
                        mSwitchArgument.AddData(Right(vOpt, Len(vOpt) - 2), vOpt.Substring(1, 1))
                    End If
                End If
            Else
                ' Arguments that are not switches are stored with an empty key.
                mFile.AddData(vOpt, "")
            End If
        Next
    End Sub

    '-----------------------------
    '初期化
    '-----------------------------
    Private Sub Initialize()
        ' All three collections are recreated here, so both constructors run this before any
        ' parsing or building.
        mFile = New DataClass
        mSwitch = New DataClass
        mSwitchArgument = New DataClass
    End Sub

End Class
End Namespace
