' Expands a template token stream into text by recursive descent. Entry loads the first token and
' joins statements until a semicolon token, copying plain tokens through and evaluating IF, LOOP,
' macro-call and loop-index constructs. Each construct pushes a status frame whose state string
' tells GetConditionByStatus which token ends the current list. Nested constructs push their own
' frame and pop it on exit. mIfFalse counts enclosing branches that are not taken, so their tokens
' are still consumed while macro calls, loop bookkeeping and index lookups are skipped. LOOP
' rewinds the tokenizer to replay its body once per pass, and mLoopCount gives the pass number to
' index lookups.
Namespace DataBaseTool.BelvoRo.VB

    ''' -------------------------------------------------------------------------------
    ''' <summary>
    ''' クラス概要: 構文解析します。
    ''' </summary>
    ''' -------------------------------------------------------------------------------
    Public Class ParseOfeDocArrangementClass

#Region "クラス変数"
        ''' <summary>
        ''' Source of tokens; LoopStatement reads and rewrites its TokenIndex, Index and PushBack to
        ''' replay a body.
        ''' </summary>
        Private mStringTokenizer As StringTokenizerOfeDocArrangementClass
        ''' <summary>
        ''' One-token lookahead: Match inspects it, and MoveNext and XMatch replace it with the
        ''' tokenizer's Current.
        ''' </summary>
        Private mToken As StringTokenizerOfeDocArrangementClass.Token
        ''' <summary>
        ''' Declared as Object, so the Macro(name, arguments) call in MacroStatment binds late at
        ''' run time.
        ''' </summary>
        Private mMacro As Object
        ''' <summary>
        ''' Stack of status frames, with the newest one (numbered Count) holding the state string
        ''' under key "St"; having no frames means the top-level "Literal" state.
        ''' </summary>
        Private mStatus As DataClass
        ''' <summary>
        ''' Maps a loop identifier to its current pass number while that LOOP runs; the entry is
        ''' removed when the loop ends.
        ''' </summary>
        Private mLoopCount As Hashtable
        ''' <summary>
        ''' Only its Count is used: nonzero means the parser is inside an IF part not taken or a
        ''' LOOP with zero passes, so output and side effects are suppressed.
        ''' </summary>
        Private mIfFalse As Stack
#End Region

#Region "Publicプロパティー"
        ''' <summary>
        ''' []内の文字を保持
        ''' </summary>
        Public Property StringTokenizer As StringTokenizerOfeDocArrangementClass
            Get
                Return mStringTokenizer
            End Get
            Set(value As StringTokenizerOfeDocArrangementClass)
                mStringTokenizer = value
            End Set
        End Property
#End Region

#Region "Privateメソッド"
        ''' <summary>
        ''' コンストラクタ
        ''' </summary>
        ''' <param name="vStringTokens"></param>
        ''' <param name="vMacro"></param>
        Public Sub New(ByVal vStringTokens As StringTokenizerOfeDocArrangementClass,
                       ByVal vMacro As BaseMacroClass)
            mStringTokenizer = vStringTokens
            mMacro = vMacro
            mStatus = New DataClass
            mLoopCount = New Hashtable
            mIfFalse = New Stack
        End Sub

        ''' <summary>
        ''' 処理前準備
        ''' </summary>
        Private Sub Clear()
            ' Resets per-run state so a second Entry on the same instance starts with no frames,
            ' loop counters or suppression; the tokenizer position is left as it is.
            mStatus = New DataClass
            mLoopCount = New Hashtable
            mIfFalse = New Stack
        End Sub

        ''' <summary>
        ''' 再帰下降構文解析のエントリー
        ''' </summary>
        Public Function Entry() As String
            Try
                Call Clear()
                ' The first MoveNext loads the first token into the lookahead; every parse
                ' function expects mToken to be the next unconsumed token.
                mStringTokenizer.MoveNext()
                mToken = mStringTokenizer.Current
                Return Program()
            Catch ex As Exception
                Throw (ex)
            End Try
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function Program() As String
            ' The top level has no status frame, so this list ends only at a semicolon token.
            Return Statlist("")
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function Statlist(ByVal vRet As String) As String
            ' Parses one statement unconditionally, then more while the current token does not end
            ' the list for the newest frame's state, joining their output after the seed vRet. At
            ' a terminator the first Statement yields "" without consuming, so an empty list costs
            ' nothing.
            Dim vTempRet As String
            With Me
                vTempRet = vRet
                vRet = .Statement
                vTempRet &= vRet
                Do While GetConditionByStatus()
                    vRet = .Statement
                    vTempRet &= vRet
                Loop
                Return vTempRet
            End With
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function GetConditionByStatus() As Boolean
            Dim vRet As Boolean
            Dim vTempSt As String

            With Me
                ';を見つけた場合、終了
                If .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eSEMICOLON) = True Then
                    Return False
                End If

                ' Each state stops at the token that closes its part, e.g. "LoopIdent" at the
                ' colon before the count, "EndArg" at the closing parenthesis, and "MacroArg" at a
                ' separator or the closing parenthesis; an unknown state stops at once.
                vTempSt = .GetStatus()
                Select Case vTempSt
                    Case "Literal"
                        vRet = True
                    Case "LFactor"
                        ' A left operand runs until any of the six relational operator tokens,
                        ' which RelOp then consumes.
                        vRet = Not (.Match(StringTokenizerOfeDocArrangementClass._TokenDef.eGT) Or
                                    .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eLT) Or
                                    .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eGE) Or
                                    .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eLE) Or
                                    .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eEQUAL) Or
                                    .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eNOT_EQUAL))
                    Case "RFactor", "Arg"
                        vRet = Not .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eYENCOMMA)
                    Case "EndArg"
                        vRet = Not .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eRPAREN)
                    Case "LoopIdent"
                        vRet = Not .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eCOLON)
                    Case "LoopCount", "LoopIndex"
                        vRet = Not .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eLPAREN)
                    Case "LoopIdentK"
                        vRet = Not .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eEND_INDEX)
                    Case "MacroArg"
                        vRet = Not (.Match(StringTokenizerOfeDocArrangementClass._TokenDef.eYENCOMMA) Or
                                    .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eRPAREN))

                    Case Else
                        vRet = False
                End Select
            End With

            Return vRet
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function Statement() As String

            ' A macro-begin token followed by IF, LOOP or MACRO, or an index-begin token followed
            ' by L_IDX, starts a construct. Otherwise the begin token is emitted as "{%" or "["
            ' and the token after it is left for the next statement; any other token goes through
            ' Literal.
            Dim vRet As String = ""

            With Me
                If .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eBEGIN_MACRO) Then
                    .MoveNext()

                    If .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eIF) Then
                        .MoveNext()
                        vRet = .IfStatement(vRet)

                    ElseIf .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eLOOP) Then
                        .MoveNext()
                        vRet = .LoopStatement(vRet)

                    ElseIf .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eMACRO) Then

                        ' No MoveNext here: MacroStatment takes the macro name from the text of
                        ' this MACRO token.
                        vRet = .MacroStatment(vRet)
                    Else
                        vRet = "{%"
                    End If

                ElseIf .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eBEGIN_INDEX) Then
                    .MoveNext()

                    If .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eL_IDX) Then
                        .MoveNext()
                        vRet = .LoopIndexStatement(vRet)
                    Else
                        vRet = "["
                    End If

                Else
                    vRet &= .Literal()
                End If
            End With

            Return vRet
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function MacroStatment(ByVal vRet As String) As String

            ' The current MACRO token's text is the macro name passed to Macro.
            Dim vVar As String = mToken.str
            Dim vArguments As New Collections.ArrayList
            Dim vArg As String

            With Me
                .MoveNext()

                ' With a parenthesis, arguments are collected under a new "MacroArg" frame;
                ' without one, "{%" and the name are re-emitted as plain text along with the next
                ' literal token.
                If .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eLPAREN) Then
                    .PushStatus()
                    .MoveNext()
                    .SetStatus("MacroArg")

                    ' An immediately closing parenthesis gives one empty argument, so M() passes a
                    ' single "".
                    If .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eRPAREN) Then
                        vArguments.Add("")

                    End If

                    ' Each argument is a statement list up to a separator or the closing
                    ' parenthesis. M(a<sep>b<sep>) yields "a", "b" and a trailing "" from the
                    ' separator just before the parenthesis. Two adjacent separators give an empty
                    ' middle argument, because Statlist returns "" without consuming at a
                    ' separator.
                    While (Not .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eRPAREN))
                        vArg = .Statlist("")
                        vArguments.Add(vArg)
                        If Not .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eRPAREN) Then
                            ' Anything other than a separator between arguments is a syntax error.
                            Call .XMatch(StringTokenizerOfeDocArrangementClass._TokenDef.eYENCOMMA)
                            If .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eRPAREN) Then
                                vArguments.Add("")
                            End If
                        End If

                    End While

                    Call .XMatch(StringTokenizerOfeDocArrangementClass._TokenDef.eRPAREN)
                    .PopStatus()

                    ' Inside a suppressed branch the arguments are still parsed, which keeps the
                    ' token position right, but the macro is not called.
                    If mIfFalse.Count = 0 Then
                        vRet += mMacro.Macro(vVar, vArguments)
                    End If

                Else
                    vRet &= "{%" & vVar
                    vRet &= .Literal()
                End If

            End With

            Return vRet
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function LoopStatement(ByVal Ret As String) As String

            Dim vIndentifer As String
            Dim vCount As String
            Dim vN As Integer = 1

            With Me
                ' After LOOP the form is colon, identifier, colon, count, then a parenthesised
                ' body; without the first colon the text "{%LOOP" is emitted and the next token is
                ' left for the next statement.
                If .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eCOLON) Then
                    .PushStatus()
                    .MoveNext()
                    .SetStatus("LoopIdent")
                    ' Identifier and count are statement lists themselves, so macros or index
                    ' lookups inside them expand before use.
                    vIndentifer = .Statlist("")

                    Call .XMatch(StringTokenizerOfeDocArrangementClass._TokenDef.eCOLON)
                    .SetStatus("LoopCount")
                    vCount = .Statlist("")

                    ' The count is checked even inside a suppressed branch, so a non-numeric count
                    ' throws there too.
                    If Not IsNumeric(vCount) Then
                        Throw New Exception("マクロ実行エラー LOOPマクロの繰り返し回数が数字ではありません。:" & vCount)
                    End If

                    If mIfFalse.Count = 0 Then
                        If mLoopCount.Contains(vIndentifer) Then
                            mLoopCount.Remove(vIndentifer)
                        End If
                        ' Any earlier entry with this name was removed just above; the first pass
                        ' sees Integer 1 and later passes see the string form of the counter.
                        mLoopCount.Add(vIndentifer, vN)
                    End If

                    Call .XMatch(StringTokenizerOfeDocArrangementClass._TokenDef.eLPAREN)

                    If mIfFalse.Count = 0 Then
                        ' Saves the position just after the opening parenthesis and the current
                        ' lookahead so every pass can rewind to the start of the body.
                        Dim vIndex As Integer = mStringTokenizer.TokenIndex
                        Dim vCol As Integer = mStringTokenizer.Index
                        Dim vPushBack As Stack = mStringTokenizer.PushBack.Clone
                        Dim vToken As StringTokenizerOfeDocArrangementClass.Token = mToken

                        ' CInt rounds half to even, so a count of "2.5" runs 2 passes. With a
                        ' count below 1 no pass runs, and the body is parsed once as a skipped
                        ' branch below.
                        While vN <= CInt(vCount)
                            ' Each pass restores index, column, a new clone of the saved push-back
                            ' stack and the lookahead, so every pass parses the same tokens and
                            ' leaves the saved copy unchanged.
                            mStringTokenizer.TokenIndex = vIndex
                            mStringTokenizer.Index = vCol
                            mStringTokenizer.PushBack = vPushBack.Clone
                            mStringTokenizer.ClearToken(vIndex)
                            mToken = vToken
                            .SetStatus("EndArg")

                            Ret &= .Statlist("")

                            vN += 1
                            ' After pass k the entry holds k+1: with a count of 3, index lookups
                            ' read 1, 2 and 3 during the passes, and the entry holds 4 when it is
                            ' removed.
                            mLoopCount(vIndentifer) = CStr(vN)
                        End While
                        mLoopCount.Remove(vIndentifer)
                        If vN = 1 Then
                            mIfFalse.Push("")
                            .SetStatus("EndArg")
                            .Statlist("")
                            mIfFalse.Pop()
                        End If
                    Else
                        ' In a suppressed branch the body is parsed once just to consume it; the
                        ' enclosing suppressed part discards its output.
                        .SetStatus("EndArg")

                        Ret &= .Statlist("")
                    End If

                    ' Every pass stopped at the body's closing parenthesis, and it is consumed
                    ' here once, after all passes.
                    Call .XMatch(StringTokenizerOfeDocArrangementClass._TokenDef.eRPAREN)
                    .PopStatus()

                Else
                    Ret &= "{%LOOP"
                End If

            End With
            Return Ret
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function LoopIndexStatement(ByVal Ret As String) As String

            Dim vName As String

            With Me
                ' Needs an opening parenthesis after L_IDX, then an identifier ending at the
                ' END_INDEX token; without the parenthesis "[L_IDX" and the next literal token are
                ' emitted as text.
                If .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eLPAREN) Then
                    .MoveNext()
                    .PushStatus()
                    .SetStatus("LoopIdentK")
                    vName = .Statlist("")

                    If mIfFalse.Count = 0 Then
                        ' Reads the pass number of the running LOOP with this identifier; an
                        ' unknown identifier throws, but only outside suppressed branches.
                        If mLoopCount.Contains(vName) Then
                            Ret &= CStr(mLoopCount(vName))
                        Else
                            Throw New Exception("マクロ実行エラー L_IDXで指定されたループキーワード(" & vName & ")が存在しません。")
                        End If
                    End If

                    Call .XMatch(StringTokenizerOfeDocArrangementClass._TokenDef.eEND_INDEX)
                    .PopStatus()

                Else
                    Ret &= "[L_IDX"
                    Ret &= .Literal()

                End If
            End With

            Return Ret
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function IfStatement(ByVal Ret As String) As String

            With Me
                ' Form: parenthesis, relation, separator, then-part, separator, else-part, closing
                ' parenthesis. Both parts are always parsed so the tokens stay aligned, and the
                ' part not taken runs with mIfFalse raised and its output dropped. The relation is
                ' evaluated even inside a suppressed branch.
                If .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eLPAREN) Then
                    .PushStatus()
                    .MoveNext()

                    If .Relation() Then
                        ' Switching the same frame to "Arg" ends the then-part at the next
                        ' separator; "EndArg" then ends the else-part at the closing parenthesis.
                        .SetStatus("Arg")

                        Call .XMatch(StringTokenizerOfeDocArrangementClass._TokenDef.eYENCOMMA)
                        Ret &= .Statlist("")

                        .SetStatus("EndArg")

                        Call .XMatch(StringTokenizerOfeDocArrangementClass._TokenDef.eYENCOMMA)
                        mIfFalse.Push("")
                        .Statlist("")
                        mIfFalse.Pop()
                    Else
                        .SetStatus("Arg")

                        Call .XMatch(StringTokenizerOfeDocArrangementClass._TokenDef.eYENCOMMA)
                        mIfFalse.Push("")
                        .Statlist("")
                        mIfFalse.Pop()

                        .SetStatus("EndArg")

                        Call .XMatch(StringTokenizerOfeDocArrangementClass._TokenDef.eYENCOMMA)
                        Ret &= .Statlist("")
                    End If

                    Call .XMatch(StringTokenizerOfeDocArrangementClass._TokenDef.eRPAREN)
                    .PopStatus()
                Else
                    Ret &= "{%IF"
                    Ret &= .Literal()
                End If
            End With
            Return Ret
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function Relation() As Boolean
            Dim vLeftString As String
            Dim vRightString As String
            Dim vFugo As String

            With Me
                ' The IF frame's state moves from "LFactor", which ends at an operator, to
                ' "RFactor", which ends at the separator before the then-part.
                .SetStatus("LFactor")
                vLeftString = .Factor

                vFugo = .RelOp

                .SetStatus("RFactor")
                vRightString = .Factor()
            End With

            Return Compare(vLeftString, vFugo, vRightString)
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function Compare(ByVal vLeftString As String,
                                 ByVal vFugo As String,
                                 ByVal vRightString As String) As Boolean

            ' Numeric operands are compared as Long, others as strings: "10" > "9" is True here,
            ' while "10a" > "9" compares as text and is False. CLng rounds fractions to the
            ' nearest integer, ties to even, so "1.4" = "1" is True.
            If IsNumeric(vLeftString) And IsNumeric(vRightString) Then
                ' Length counts every character, sign and decimal point included, so "-1234567"
                ' passes and "123456789" throws.
                If Len(vLeftString) > 8 Or Len(vRightString) > 8 Then
                    Throw New Exception("マクロの比較式で9桁以上の数字の比較をすることができません。文字として比較したい場合はオペランドに数字以外の文字を含めてください。")
                End If

                ' Accepted operators after trimming are >, <, >= or =>, <= or =<, = and !=; any
                ' other text makes the relation False.
                Select Case Trim(vFugo)
                    Case ">"
                        If CLng(vLeftString) > CLng(vRightString) Then
                            Return True
                        End If
                        Return False
                    Case "<"
                        If CLng(vLeftString) < CLng(vRightString) Then
                            Return True
                        End If
                        Return False
                    Case ">=", "=>"
                        If CLng(vLeftString) >= CLng(vRightString) Then
                            Return True
                        End If
                        Return False
                    Case "<=", "=<"
                        If CLng(vLeftString) <= CLng(vRightString) Then
                            Return True
                        End If
                        Return False
                    Case "="
                        If CLng(vLeftString) = CLng(vRightString) Then
                            Return True
                        End If
                        Return False
                    Case "!="
                        If CLng(vLeftString) <> CLng(vRightString) Then
                            Return True
                        End If
                        Return False

                    Case Else
                        Return False
                End Select
            Else
                ' Uses String comparison operators, so ordering follows the project's Option
                ' Compare setting, character-code order under the default Binary.
                Select Case Trim(vFugo)
                    Case ">"
                        If vLeftString > vRightString Then
                            Return True
                        End If
                        Return False
                    Case "<"
                        If vLeftString < vRightString Then
                            Return True
                        End If
                        Return False
                    Case ">=", "=>"
                        If vLeftString >= vRightString Then
                            Return True
                        End If
                        Return False
                    Case "<=", "=<"
                        If vLeftString <= vRightString Then
                            Return True
                        End If
                        Return False
                    Case "="
                        If vLeftString = vRightString Then
                            Return True
                        End If
                        Return False
                    Case "!="
                        If vLeftString <> vRightString Then
                            Return True
                        End If
                        Return False

                    Case Else
                        Return False
                End Select
            End If
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function Factor() As String
            Dim vRet As String

            With Me
                ' An operand is a statement list, so it may hold macro calls and index lookups; it
                ' stops at whatever token the caller's current state names.
                vRet = .Statlist("")
            End With

            Return vRet
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function RelOp() As String

            Dim vRet As String = ""

            With Me
                ' Consumes exactly one operator token and returns its text for Compare; a missing
                ' operator is a syntax error that names the token found.
                If .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eGT) Then
                    vRet &= .mToken.str
                    .MoveNext()

                ElseIf .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eLT) Then
                    vRet &= .mToken.str
                    .MoveNext()

                ElseIf .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eGE) Then
                    vRet &= .mToken.str
                    .MoveNext()

                ElseIf .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eLE) Then
                    vRet &= .mToken.str
                    .MoveNext()

                ElseIf .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eEQUAL) Then
                    vRet &= .mToken.str
                    .MoveNext()

                ElseIf .Match(StringTokenizerOfeDocArrangementClass._TokenDef.eNOT_EQUAL) Then
                    vRet &= .mToken.str
                    .MoveNext()

                Else
                    Throw New Exception("文法エラー:" & mToken.str)
                End If
            End With
            Return vRet
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function Literal() As String

            Dim vRet As String = ""
            Dim vSt As String

            ' Copies one token and advances only when the current state allows it; at a terminator
            ' it returns "" and consumes nothing, which is how empty lists end.
            If GetConditionByStatus() Then

                vSt = GetStatus()

                ' In operand and argument states an eYENYEN token yields "\" and an eYENCOMMA
                ' token yields ","; in identifier, count and top-level states the token's raw text
                ' is copied.
                If (vSt = "LFactor") Or
                    (vSt = "RFactor") Or
                    (vSt = "Arg") Or
                    (vSt = "EndArg") Or
                    (vSt = "MacroArg") Then

                    Select Case mToken.def
                        Case StringTokenizerOfeDocArrangementClass.TokenDef.eYENYEN
                            vRet &= "\"
                        Case StringTokenizerOfeDocArrangementClass.TokenDef.eYENCOMMA
                            vRet &= ","
                        Case Else
                            vRet &= mToken.str
                    End Select
                Else
                    vRet &= mToken.str
                End If

                MoveNext()
            End If

            Return vRet
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Sub XMatch(ByVal vNumber As Integer)
            ' Requires the lookahead to be of the given kind and consumes it, otherwise throws a
            ' syntax error with the found token's text.
            If vNumber = mToken.def Then
                mStringTokenizer.MoveNext()
                mToken = mStringTokenizer.Current
            Else
                Throw New Exception("文法エラー:" & mToken.str)
            End If
        End Sub

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function Match(ByVal vNumber As Integer)
            ' Tests the lookahead's kind without consuming it.
            If vNumber = mToken.def Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Sub MoveNext()
            With Me
                mStringTokenizer.MoveNext()
                mToken = .mStringTokenizer.Current
            End With
        End Sub

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Function GetStatus() As String
            ' With no frames the top-level "Literal" state applies, so only a semicolon ends the
            ' list.
            Dim vRet As String
            With mStatus
                If mStatus.Count = 0 Then
                    vRet = "Literal"
                Else
                    vRet = mStatus.ThreadOfNumber(.Count).DataValue("St")
                End If
            End With
            Return vRet
        End Function

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Sub SetStatus(ByVal vSt As String)
            ' Records the state on the newest frame rather than pushing one, so a single frame per
            ' construct moves through its parts; a PushStatus must come first.
            With mStatus
                ''ステータス設定
                .ThreadOfNumber(.Count).AddData(vSt, "St")
            End With
        End Sub

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Sub PushStatus()
            With mStatus
                ' Each construct pushes before setting its first state and pops after its closing
                ' token, so the outer construct's state is back in force when a nested one ends.
                .CreateThread("")
            End With
        End Sub

        ''' <summary>
        ''' 再帰下降構文解析
        ''' </summary>
        Private Sub PopStatus()
            With mStatus
                ' Popping with no frames does nothing.
                If .Count <> 0 Then
                    .RemoveDataOfNumber(.Count)
                End If
            End With
        End Sub

#End Region

    End Class
End Namespace
