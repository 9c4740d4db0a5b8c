' Splits a template string into typed tokens on demand: Text holds the source, MoveNext reads one
' more token and appends it to a list, and Current returns the list entry at TokenIndex. GetToken
' reads characters through GetChar, which takes a pushed-back character before the next one from
' the text, and every scan that reads one character too far gives it back with UnGetChar. Words
' are classified through the DataClass threads that the constructor builds in CreateWordData. Text
' must be set before the first MoveNext, and Clear resets position, look-ahead and token list but
' keeps the text.
Imports System.Text.RegularExpressions
Imports System.Text
Imports DataBaseTool.CommonLibClass
Namespace DataBaseTool.BelvoRo.VB
Public Class StringTokenizerOfeDocArrangementClass

    ''' <summary>
    ''' Members carry implicit values counted from 0 in declaration order (eNUMBER 0 through eEOF
    ''' 25), so inserting a member renumbers every later one, including the values stored in the Def
    ''' thread and reused by _TokenDef.
    ''' </summary>
    Public Enum TokenDef
        eNUMBER         '   0 NUMBER    
        eIF             '   1
        eLOOP           '   2 LOOP
        eLOOPINDEX      '   3 LOOPINDEX
        eIDENT          '   4 IDENT 
        eEQ
        eLT
        eLE
        eGT
        eGE
        eNE
        eCOMMA
        eOPEN
        eBOPEN
        eSOPEN
        eSCLOSE
        eMOPEN
        eMCLOSE
        eKCLOSE
        eKANJI
        eSPACE
        eSIGN
        eYENCOMMA
        eYENYEN
        eMACRO
        eEOF            '  EOF

    End Enum

    ''' <summary>
    ''' The parser's names for the TokenDef values that it matches.
    ''' </summary>
    Public Enum _TokenDef
        ''' <summary>
        ''' Each name reuses the numeric value of a TokenDef member, so a Token.def can be cast
        ''' either way; the TokenDef a name sits on is the one actually matched, not the one its
        ''' name suggests.
        ''' </summary>
        eBEGIN_MACRO = TokenDef.eMOPEN
        eBEGIN_INDEX = TokenDef.eBOPEN
        eL_IDX = TokenDef.eLOOPINDEX
        eIF = TokenDef.eIF
        eLOOP = TokenDef.eLOOP
        eMACRO = TokenDef.eMACRO
        eLPAREN = TokenDef.eSOPEN
        ''' <summary>
        ''' Equal to eMCLOSE, so this matches the two-character ")}" token, while a lone ")" is
        ''' eSCLOSE.
        ''' </summary>
        eRPAREN = TokenDef.eMCLOSE
        eEND_INDEX = TokenDef.eKCLOSE
        ''' <summary>
        ''' Equal to eCOMMA, so this matches a plain "," token; the backslash-comma pair is
        ''' TokenDef.eYENCOMMA.
        ''' </summary>
        eYENCOMMA = TokenDef.eCOMMA
        eGT = TokenDef.eGT
        eLT = TokenDef.eLT
        eGE = TokenDef.eGE
        eLE = TokenDef.eLE
        eEQUAL = TokenDef.eEQ
        eNOT_EQUAL = TokenDef.eNE
        ''' <summary>
        ''' Equal to eEOF, the token produced when the text runs out; eCOLON likewise sits on eSIGN.
        ''' </summary>
        eSEMICOLON = TokenDef.eEOF
        eCOLON = TokenDef.eSIGN
    End Enum

    ''' <summary>
    ''' One scanned token: def is its kind and str the characters it was read from, empty for eEOF.
    ''' </summary>
    Public Class Token
        Public def As TokenDef      '定義
        Public [str] As String = ""     '文字列
        Public type As String = ""      '文字列タイプ
    End Class

    Private mWordData As DataClass
    ''' <summary>
    ''' Every token read so far, in input order; MoveNext appends to it and ClearToken trims it.
    ''' </summary>
    Private mTokens As ArrayList
    Private mSt As StringBuilder
    ''' <summary>
    ''' Position of the next unread character in mSt, advanced only by GetChar.
    ''' </summary>
    Private mIndex As Integer
    ''' <summary>
    ''' Index into mTokens of the token Current returns; -1 means none selected yet.
    ''' </summary>
    Private mTokenIndex As Integer = -1
    Private mChar As Char     '文字


    ''' <summary>
    ''' Look-ahead characters given back by UnGetChar; GetChar empties it before reading from the
    ''' text, and GetToken leaves at most one character here between calls.
    ''' </summary>
    Private mPushBack As New Stack

    Public Property PushBack() As Stack
        Get
            Return mPushBack
        End Get
        Set
            mPushBack = value
        End Set
    End Property

    Public Property WordData() As DataClass
        Get
            Return mWordData
        End Get
        Set()
            mWordData = value
        End Set
    End Property

    ''' <summary>
    ''' Throws while TokenIndex is -1, that is before the first MoveNext or after Reset or Clear,
    ''' since ArrayList rejects a negative index.
    ''' </summary>
    Public ReadOnly Property Current() As Token
        Get
            Return CType(mTokens.Item(mTokenIndex), Token)
        End Get
    End Property
    Public Property TokenIndex() As Integer
        Get
            Return mTokenIndex
        End Get
        Set()
            mTokenIndex = value
        End Set
    End Property
    Public Property Index() As Integer
        Get
            Return mIndex
        End Get
        Set()
            mIndex = value
        End Set
    End Property
    ''' <summary>
    ''' Setting a new text does not reset Index, the token list or the pushed-back character, so
    ''' Clear is needed to scan it from the start.
    ''' </summary>
    Public Property Text() As String
        Get
            If mSt IsNot Nothing Then
                Return mSt.ToString
            Else
                Return ""
            End If
        End Get
        Set()
            mSt = New StringBuilder(value)
        End Set
    End Property

    Sub New()
        mTokens = New ArrayList
        mIndex = 0
        Call CreateWordData()
    End Sub

    ''' <summary>
    ''' The text is kept, so the next MoveNext starts again at its first character.
    ''' </summary>
    Sub Clear()
        mPushBack = New Stack
        mTokens = New ArrayList
        mIndex = 0
        mTokenIndex = -1
    End Sub
    ''' <summary>
    ''' GetToken reads two of these threads: 予約語 decides whether a word is reserved, and Def turns a
    ''' reserved word's text into its TokenDef.
    ''' </summary>
    Private Sub CreateWordData()
        Dim vD As DataClass

        mWordData = New DataClass
        With mWordData

            ' Reserved words; L_IDX is read as one word because the word loop in GetToken also
            ' accepts underscores.
            vD = .CreateThread("予約語")
            With vD
                .AddData("", "IF")
                .AddData("", "LOOP")
                .AddData("", "L_IDX")
            End With

            ' One entry per TokenDef member except eMACRO, so a reserved word not found here
            ' becomes eMACRO.
            vD = .CreateThread("Def")
            With vD
                .AddData(TokenDef.eNUMBER, "NUMBER")
                .AddData(TokenDef.eIF, "IF")
                .AddData(TokenDef.eLOOP, "LOOP")
                .AddData(TokenDef.eLOOPINDEX, "L_IDX")
                .AddData(TokenDef.eIDENT, "IDENT")
                .AddData(TokenDef.eEQ, "EQ")
                .AddData(TokenDef.eLT, "LT")
                .AddData(TokenDef.eLE, "LE")
                .AddData(TokenDef.eGT, "GT")
                .AddData(TokenDef.eGE, "GE")
                .AddData(TokenDef.eNE, "NE")
                .AddData(TokenDef.eCOMMA, "COMMA")
                .AddData(TokenDef.eOPEN, "OPEN")
                .AddData(TokenDef.eBOPEN, "BOPEN")
                .AddData(TokenDef.eSOPEN, "SOPEN")
                .AddData(TokenDef.eSCLOSE, "SCLOSE")
                .AddData(TokenDef.eMOPEN, "MOPEN")
                .AddData(TokenDef.eMCLOSE, "MCLOSE")
                .AddData(TokenDef.eKCLOSE, "KCLOSE")
                .AddData(TokenDef.eKANJI, "KANJI")
                .AddData(TokenDef.eSPACE, "SPACE")
                .AddData(TokenDef.eSIGN, "SIGN")
                .AddData(TokenDef.eYENCOMMA, "YENCOMMA")
                .AddData(TokenDef.eYENYEN, "YENYEN")
                .AddData(TokenDef.eEOF, "EOF")
            End With

            Dim vBuf As DataClass
            ' Str gets one entry per Def key, built from that key and its Def value.
            vBuf = .CreateThread("Str")

            For Each vIndex As String In mWordData.Thread("Def").Key
                vBuf.AddData(vIndex, mWordData.Thread("Def").DataValue(vIndex))
            Next
            vBuf = Nothing
        End With
    End Sub


    ''' <summary>
    ''' Returns ControlChars.NullChar once the text is used up, and keeps returning it on later
    ''' calls, which GetToken turns into eEOF; throws if Text was never set.
    ''' </summary>
    Private Function GetChar() As Char

        If mPushBack.Count = 0 Then
            If mSt.Length > mIndex Then
                GetChar = mSt(mIndex)
                mIndex += 1
            Else
                Return ControlChars.NullChar
            End If

        Else
            GetChar = CStr(mPushBack.Pop)
        End If


    End Function
    ''' <summary>
    ''' Stack order means the last character given back is the first one read again.
    ''' </summary>
    Private Sub UnGetChar(ByVal vChar As Char)

        mPushBack.Push(vChar)
    End Sub

    ''' <summary>
    ''' Classifies by the first character and reads further only while the kind continues. For
    ''' example "{%IF(a&lt;=1)}" yields "{%" eMOPEN, "IF" via the reserved-word lookup, "(" eSOPEN,
    ''' "a" eIDENT, "&lt;=" eLE, "1" eNUMBER, ")}" eMCLOSE, then eEOF with an empty string.
    ''' </summary>
    Private Function GetToken() As Token

        Dim vT As New Token   '生成するトークン
        Dim vNext As Char     '次の文字

        '文字列を一文字取得する
        mChar = GetChar()

        Select Case mChar
            ' Two-character tokens read one character ahead and give it back when the pair does
            ' not match, so "{x" yields "{" eOPEN and leaves "x" for the next call.
            Case "{"
                vNext = GetChar()
                Select Case vNext
                    Case "%"
                        vT.str = mChar & "%"  '文字列結合
                        vT.def = TokenDef.eMOPEN '定義
                        Return vT

                    Case Else
                        vT.str &= mChar  '文字列結合
                        vT.def = TokenDef.eOPEN
                        UnGetChar(vNext)
                        Return vT
                End Select

            Case Else
                If isAlpha(mChar) Then
                    ' Only a letter can start a word, but letters and underscores may continue it;
                    ' the first character outside the word goes back to the look-ahead.
                    Do While (isAlpha(mChar) = True) Or (mChar = "_")
                        vT.str &= mChar
                        mChar = GetChar()
                    Loop
                    UnGetChar(mChar)

                    ' A word found in 予約語 takes its kind from Def, or eMACRO when Def lacks it;
                    ' any other word is eIDENT.
                    If mWordData.Thread("予約語").Exists(vT.str) = True Then
                        If mWordData.Thread("Def").Exists(vT.str) Then
                            vT.def = CType(mWordData.Thread("Def").DataValue(vT.str), TokenDef)
                        Else
                            vT.def = TokenDef.eMACRO
                        End If

                    Else
                        vT.def = TokenDef.eIDENT
                    End If
                    Return vT

                ElseIf isDigit(mChar) Then
                    Do While isDigit(mChar)
                        vT.str &= mChar
                        mChar = GetChar()
                    Loop
                    UnGetChar(mChar)
                    vT.def = TokenDef.eNUMBER
                    Return vT

                ElseIf isKanji(mChar) Then
                    ' A run of characters for which CommonLibClass.IsKanji holds becomes one
                    ' eKANJI token.
                    Do While isKanji(mChar)
                        vT.str &= mChar
                        mChar = GetChar()
                    Loop
                    UnGetChar(mChar)
                    vT.def = TokenDef.eKANJI
                    Return vT

                Else

                    Select Case mChar
                        Case "("
                            vT.str &= mChar
                            vT.def = TokenDef.eSOPEN
                            Return vT

                        Case ")"
                            ' ")" followed by "}" is eMCLOSE and ")" followed by "]" is eKCLOSE;
                            ' anything else leaves a lone ")" as eSCLOSE.
                            vNext = GetChar()
                            Select Case vNext
                                Case "}"
                                    vT.str = mChar & "}"
                                    vT.def = TokenDef.eMCLOSE
                                    Return vT

                                Case "]"
                                    vT.str = mChar & "]"
                                    vT.def = TokenDef.eKCLOSE
                                    Return vT

                                Case Else
                                    vT.str &= mChar
                                    vT.def = TokenDef.eSCLOSE
                                    UnGetChar(vNext)
                                    Return vT
                            End Select

                        Case "["
                            vT.str &= mChar
                            vT.def = TokenDef.eBOPEN
                            Return vT

                        ' "<=" is eLE and "<>" is eNE, as "!=" is below; a lone "<" is eLT.
                        Case "<"
                            vNext = GetChar()
                            Select Case vNext
                                Case "="
                                    vT.str = mChar & "="
                                    vT.def = TokenDef.eLE
                                    Return vT

                                Case ">"
                                    vT.str = mChar & ">"
                                    vT.def = TokenDef.eNE
                                    Return vT

                                Case Else
                                    vT.str &= mChar
                                    vT.def = TokenDef.eLT
                                    UnGetChar(vNext)
                                    Return vT
                            End Select

                        Case ">"
                            vNext = GetChar()
                            Select Case vNext
                                Case "="
                                    vT.str = mChar & "="
                                    vT.def = TokenDef.eGE
                                    Return vT

                                Case Else
                                    vT.str &= mChar
                                    vT.def = TokenDef.eGT
                                    UnGetChar(vNext)
                                    Return vT
                            End Select
                        Case "="
                            vT.str &= mChar
                            vT.def = TokenDef.eEQ
                            Return vT

                        ' "!" that is not followed by "=" becomes a one-character eSIGN without
                        ' gathering a run.
                        Case "!"
                            vNext = GetChar()
                            Select Case vNext
                                Case "="
                                    vT.str = mChar & "="
                                    vT.def = TokenDef.eNE
                                    Return vT

                                Case Else
                                    vT.str &= mChar
                                    vT.def = TokenDef.eSIGN
                                    UnGetChar(vNext)
                                    Return vT
                            End Select
                        ' A backslash pairs with a second backslash (eYENYEN) or a comma
                        ' (eYENCOMMA); alone it is eSIGN.
                        Case "\"
                            vNext = GetChar()
                            Select Case vNext
                                Case "\"
                                    vT.str = mChar & "\"
                                    vT.def = TokenDef.eYENYEN
                                    Return vT

                                Case ","
                                    vT.str = mChar & ","
                                    vT.def = TokenDef.eYENCOMMA
                                    Return vT


                                Case Else
                                    vT.str &= mChar
                                    vT.def = TokenDef.eSIGN
                                    UnGetChar(vNext)
                                    Return vT
                            End Select
                        Case ","
                            vT.str &= mChar
                            vT.def = TokenDef.eCOMMA
                            Return vT

                        Case Else
                            ' Space, tab, CR and LF runs collapse into one eSPACE token, so "a
                            ' \r\n b" gives three tokens.
                            If isWhiteSpace(mChar) Then
                                Do While isWhiteSpace(mChar)
                                    vT.str &= mChar
                                    mChar = GetChar()
                                Loop
                                UnGetChar(mChar)
                                vT.def = TokenDef.eSPACE
                                Return vT

                            ElseIf isSign(mChar) Then
                                ' Adjacent punctuation is gathered into one eSIGN, e.g. "+-" is
                                ' one token, and the run stops before characters that isSign
                                ' excludes, so "+=" gives "+" then "=".
                                Do While isSign(mChar)
                                    vT.str &= mChar
                                    mChar = GetChar()
                                Loop
                                UnGetChar(mChar)
                                vT.def = TokenDef.eSIGN
                                Return vT

                            Else
                                Select Case mChar
                                    ' Reached when GetChar reports the end of the text, and also
                                    ' for a null character inside the text.
                                    Case vbNullChar
                                        vT.def = TokenDef.eEOF
                                        Return vT
                                    Case Else
                                        ' Any other character, such as a control character, is kept as a sign.
                                        vT.str &= mChar
                                        vT.def = TokenDef.eSIGN
                                End Select

                            End If
                            Return vT
                    End Select
                End If
        End Select
    End Function
    Private Function isWhiteSpace(ByRef vChar As Char) As Boolean
        Select Case vChar
            Case " ", vbTab, vbLf, vbCr

                Return True
        End Select

        Return False
    End Function
    Private Function isAlpha(ByRef vChar As Char) As Boolean
        Return Regex.Match(vChar, "[A-Za-z]").Success
    End Function

    ''' <summary>
    ''' Matches printable ASCII punctuation except the characters that start their own tokens in
    ''' GetToken; "}", "]" and "!" still count, so "%}" forms one sign run.
    ''' </summary>
    Private Function isSign(ByRef vChar As Char) As Boolean
        If Regex.Match(vChar, "[,{\[()<>=\\]").Success = True Then
            Return False
        End If
        Return Regex.Match(vChar, "[!-/:-@\[-`{-~]").Success

    End Function
    Private Function isKanji(ByRef vChar As Char) As Boolean
        Return CommonLibClass.IsKanji(vChar)
    End Function
    Private Function isDigit(ByRef vChar As Char) As Boolean
        Return Regex.Match(vChar, "[0-9]").Success

    End Function


    ''' <summary>
    ''' Every call reads and appends one token, even after eEOF, so callers stop on Current.def =
    ''' eEOF. The index then advances by one, and False is returned only when TokenIndex had been
    ''' set to the list count or beyond; after Reset, Current walks the stored tokens again while
    ''' each call still consumes input.
    ''' </summary>
    Public Function MoveNext() As Boolean
        Dim vT As Token = Me.GetToken

        mTokens.Add(vT)

        If mTokenIndex < mTokens.Count - 1 Then
            mTokenIndex += 1
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Only the token cursor moves; the input position and token list stay as they are.
    ''' </summary>
    Public Sub Reset()
        mTokenIndex = -1
    End Sub

    ''' <summary>
    ''' Keeps tokens 0 through vIndex and drops the rest, e.g. five tokens and vIndex 2 leave three,
    ''' and -1 empties the list. TokenIndex, Index and the look-ahead are untouched, so callers must
    ''' realign them.
    ''' </summary>
    Public Sub ClearToken(ByVal vIndex As Integer)
        '指定された位置までトークンを削除

        Dim Count As Integer = mTokens.Count
        If mTokens.Count > vIndex + 1 Then
            mTokens.RemoveRange(vIndex + 1, Count - (vIndex + 1))
        End If

    End Sub

End Class

End Namespace
