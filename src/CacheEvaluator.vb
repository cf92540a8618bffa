' Turns a filter expression written in a SQL- and VB-like syntax into a token list, then either
' evaluates that list against one object or rebuilds expression text from it. ParseExpression
' scans the text one character at a time and uses StateEnum to track whether an operand or an
' operator may come next. With toPostFix it holds operators on a stack and emits postfix order;
' otherwise it keeps tokens in source order. DoEvaluate runs a postfix list on a value stack,
' reading named fields from the object it is given, while MakeExpression joins a list's tokens
' back into text. The parser and the evaluator share _parseResult and the one array stack below,
' and each resets the stack before use, so a parse must come before the evaluation or text rebuild
' that reads its result. Option Compare Text makes the file's plain string comparisons and Like
' ignore case, which is how IsToken matches keywords written in any case.
Option Compare Text

Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mellaria
Imports Mellaria.SAF.SAFTypeLibNET
#If NetVersion >= 4 Then
Imports Mellaria.SAF.SAFParamsTypeLib
#Else
Imports ParamsTypeLib
#End If


''' <summary>
''' Each instance keeps the last token list and one stack that ParseExpression and DoEvaluate share,
''' so calls on one instance must not overlap; handleCast is set from outside before parsing to
''' enable CAST(.
''' </summary>
Friend Class CacheEvaluator

    ''' <summary>
    ''' Parser states: StateNone before the first token, StateOperand after a value, StateOperator
    ''' after a binary operator or function name, StateUnaryop after a prefix minus, plus, NOT or
    ''' EXCL, and StateInlist from IN until its closing parenthesis. A value in StateOperand raises
    ''' "Operator expected". A binary operator that does not follow an operand raises "Operand
    ''' expected", except minus and plus, which become unary.
    ''' </summary>
    Private Enum StateEnum
        StateNone = 0
        StateOperand = 1
        StateOperator = 2
        StateUnaryop = 3
        StateInlist = 4
    End Enum

    ''' <summary>
    ''' Empty after a successful parse. Each deliberate Err.Raise sets a message first; any other
    ''' runtime failure inside ParseExpression ends with "Unexpected error".
    ''' </summary>
    Private _errMsg As String = ""
    Public ReadOnly Property ErrMsg() As String
        Get
            Return _errMsg
        End Get
    End Property

    ''' <summary>
    ''' Replaced by a new list on each parse. After a failure it may hold a partial result, and
    ''' MakeExpression edits it in place.
    ''' </summary>
    Private _parseResult As List(Of EvalToken) = New List(Of EvalToken)
    Public ReadOnly Property ParseResult() As List(Of EvalToken)
        Get
            Return _parseResult
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 on success or, when checkErrors is True, the 1-based position i reached when
    ''' parsing failed, with ErrMsg holding the reason. sExpression is ByRef: it comes back trimmed,
    ''' and the CAST handling below may shorten it. With toPostFix, operators wait on the stack and
    ''' leave it by precedence, which gives a list DoEvaluate can run. Without it, tokens, commas
    ''' and closing parentheses stay in source order for MakeExpression. With checkErrors False,
    ''' failures are recorded but parsing goes on.
    ''' </summary>
    Public Function ParseExpression(ByRef sExpression As String, Optional ByVal toPostFix As Boolean = True,
                                    Optional ByVal checkErrors As Boolean = True) As Integer
        ' Every Err.Raise below, and any exception such as a failing Double.Parse or
        ' DateTime.Parse, jumps to L_Fatal.
        On Error GoTo L_Fatal

        _errMsg = ""

        Dim c As Integer
        Dim tk As EvalToken
        Dim tokObj As EvalObjEnum
        Dim bHadDecPoint As Boolean
        Dim cEndQuote As Integer
        Dim scrap As String = ""
        Dim st As StateEnum
        Dim iNest As Integer
        Dim i As Integer
        Dim funcParams As String

        ' Resets the stack pointer so that operators left over from an earlier failed parse or
        ' evaluation are dropped.
        RemoveStack()
        _parseResult = New List(Of EvalToken)
        sExpression = Trim(sExpression)

        st = StateEnum.StateNone
        iNest = 0
        ' i is 1-based to match Mid. Most branches that read several characters leave i on the
        ' last one they used, because the loop's end adds 1.
        i = 1
        Do While i <= Len(sExpression)
            tk = Nothing
            ' c holds the UTF-16 code of the current character; the Case values below are those
            ' codes.
            c = AscW(Mid(sExpression, i, 1))

            ' Spaces and control characters separate tokens and are skipped. Continuing here
            ' bypasses the i += 1 at the loop's end, because i has already moved.
            If c <= 32 Then
                i = i + 1
                If i > Len(sExpression) Then
                    Exit Do
                Else
                    Continue Do
                End If
            End If

            Select Case c
                Case 40     ' "("

                    ' A parenthesis right after a value, as in "a (b)", has no operator to join
                    ' the two.
                    If st = StateEnum.StateOperand Then
                        _errMsg = "Operator expected"
                        Err.Raise(1)
                    End If
                    ' After a prefix operator the parenthesised group is its operand, so the state
                    ' moves on as it would after a binary operator.
                    If st = StateEnum.StateUnaryop Then
                        st = StateEnum.StateOperator
                    End If
                    tk = New EvalToken(EvalObjEnum.evopOpParen)
                    ' In postfix mode the open parenthesis is a marker on the stack. GetPrecedence
                    ' gives it 0, so it stops the popping loops for operators ranked above 0.
                    If toPostFix Then
                        PushStack(tk)
                    Else
                        _parseResult.Add(tk)
                    End If
                    iNest += 1

                Case 41     ' ")"

                    ' A ")" either ends an IN list or must follow a value, so "a + )" fails here.
                    If st = StateEnum.StateInlist Then
                        st = StateEnum.StateOperand
                    ElseIf st <> StateEnum.StateOperand Then
                        _errMsg = "Operand expected"
                        Err.Raise(1)
                    End If
                    ' iNest counts open parentheses, including those consumed with a function
                    ' name, so a stray ")" is caught before the stack is read.
                    If iNest = 0 Then
                        _errMsg = "Closing parenthesis without matching open parenthesis"
                        Err.Raise(1)
                    End If
                    ' Operators pushed since the matching "(" move to the output, and the marker
                    ' itself is dropped. Example: in "(a + b) * c" the ")" sends + out, giving a b
                    ' + c *.
                    If toPostFix Then
                        tk = TopStack()
                        PopStack()
                        Do While tk.ObjType <> EvalObjEnum.evopOpParen
                            _parseResult.Add(tk)
                            tk = TopStack()
                            PopStack()
                        Loop
                    Else
                        tk = New EvalToken(EvalObjEnum.evopClParen)
                        _parseResult.Add(tk)
                    End If
                    iNest -= 1

                Case 38, 42, 43, 45, 47, 94     ' "&", "*", "+", -", "/", "^"

                    tk = New EvalToken
                    Select Case c
                        Case 43     ' +
                            tk.ObjType = EvalObjEnum.evopAdd
                        Case 45     ' -
                            tk.ObjType = EvalObjEnum.evopSub
                        Case 42     ' *
                            tk.ObjType = EvalObjEnum.evopMult
                        Case 47     ' "/"
                            tk.ObjType = EvalObjEnum.evopDiv
                        Case 94     ' ^
                            tk.ObjType = EvalObjEnum.evopPwr
                        Case 38     ' &
                            tk.ObjType = EvalObjEnum.evopConcat
                    End Select

                    ' After a value the sign is a binary operator. Every stacked operator of equal
                    ' or higher precedence is output first, so equal ones group to the left.
                    ' Example: "a - b - c" becomes a b - c -, and "a + b * c" becomes a b c * +.
                    If st = StateEnum.StateOperand Then
                        If toPostFix Then
                            Do While Not IsEmptyStack()
                                If GetPrecedence(TopStack()) < GetPrecedence(tk) Then
                                    Exit Do
                                End If
                                _parseResult.Add(TopStack())
                                PopStack()
                            Loop
                            PushStack(tk)
                        Else
                            _parseResult.Add(tk)
                        End If
                        st = StateEnum.StateOperator
                    ElseIf st = StateEnum.StateUnaryop Then
                        _errMsg = "Operand expected"
                        Err.Raise(1)
                    Else
                        ' At the start, after "(" or after another operator, minus becomes
                        ' evopNeg. It is pushed without popping because it applies to the value
                        ' still to come. Plus is dropped and leaves the value as it is. Example:
                        ' "2 * -3" gives 2 3 Neg *.
                        If c = 45 Then    ' Unary We need a unary minus operator
                            tk.ObjType = EvalObjEnum.evopNeg
                            If toPostFix Then
                                PushStack(tk)
                            Else
                                _parseResult.Add(tk)
                            End If
                            st = StateEnum.StateUnaryop
                        ElseIf c = 43 Then    ' unary plus, value only
                            st = StateEnum.StateUnaryop
                        Else
                            _errMsg = "Operand expected"
                            Err.Raise(1)
                        End If
                    End If

                Case 60, 61, 62
                    ' <, =, >, <=, <>, >=

                    tk = New EvalToken

                    Select Case c
                        Case 61 ' "="
                            tk.ObjType = EvalObjEnum.evopEq
                        Case 60 ' "<", or "<=", "<>"
                            ' One character of lookahead picks out the two-character forms; i
                            ' moves onto the second character so the loop's end steps past it.
                            If AscW(Mid(sExpression, i + 1, 1)) = 61 Then
                                i = i + 1
                                tk.ObjType = EvalObjEnum.evopLe
                            ElseIf AscW(Mid(sExpression, i + 1, 1)) = 62 Then
                                i = i + 1
                                tk.ObjType = EvalObjEnum.evopNe
                            Else    'special token for Unity sql
                                ' The three-character symbol "<?>" is output at once as an
                                ' operand, not as a less-than operator. i += 3 with Continue Do
                                ' moves past it without the usual increment.
                                If Mid(sExpression, i, 3) = "<?>" Then
                                    tk.ObjType = EvalObjEnum.evopSymbol
                                    tk.ObjVal = "<?>"
                                    _parseResult.Add(tk)
                                    st = StateEnum.StateOperand
                                    i = i + 3
                                    Continue Do
                                Else
                                    tk.ObjType = EvalObjEnum.evopLt
                                End If
                            End If
                        Case 62 ' ">", or ">="
                            If AscW(Mid(sExpression, i + 1, 1)) = 61 Then
                                i = i + 1
                                tk.ObjType = EvalObjEnum.evopGe
                            Else
                                tk.ObjType = EvalObjEnum.evopGt
                            End If
                    End Select

                    ' Comparisons need a value on their left and pop stacked operators the same
                    ' way the arithmetic ones do. At precedence 10 they come after arithmetic, so
                    ' "a + 1 = b" becomes a 1 + b =.
                    If st = StateEnum.StateOperand Then
                        If toPostFix Then
                            Do While Not IsEmptyStack()
                                If GetPrecedence(TopStack()) < GetPrecedence(tk) Then
                                    Exit Do
                                End If
                                _parseResult.Add(TopStack())
                                PopStack()
                            Loop
                            PushStack(tk)
                        Else
                            _parseResult.Add(tk)
                        End If
                        st = StateEnum.StateOperator
                    Else
                        _errMsg = "Operand expected"
                        Err.Raise(1)
                    End If

                Case 48 To 57, 46
                    '  0 thru 9, .

                    If st = StateEnum.StateOperand Then
                        _errMsg = "Operator expected"
                        Err.Raise(1)
                    End If

                    scrap = ""
                    bHadDecPoint = False

                    ' Digits, "." and, outside an IN list, "," build the number; inside an IN list
                    ' a comma always separates items.
                    Do While (c >= 48 AndAlso c <= 57) OrElse c = 46 OrElse (c = 44 AndAlso st <> StateEnum.StateInlist)

                        ' Either mark is taken as the decimal point and stored as the current
                        ' culture's decimal separator, so Double.Parse below reads "1.5" and "1,5"
                        ' alike as 1.5. A second mark, as in "1.2.3", fails.
                        If c = 46 OrElse c = 44 Then
                            If bHadDecPoint Then
                                _errMsg = "Operand contains multiple decimal points"
                                Err.Raise(1)
                            Else
                                bHadDecPoint = True
                                c = AscW(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                            End If
                        End If

                        scrap = scrap & ChrW(c)

                        i += 1
                        If i > Len(sExpression) Then
                            Exit Do
                        Else
                            c = AscW(Mid(sExpression, i, 1))
                        End If
                    Loop
                    ' The scan stops one character past the number, so i steps back to its last
                    ' character for the loop's increment.
                    i -= 1
                    ' A comma that ends the number (a non-digit follows it, as in "5, x") is a
                    ' separator. Its mark is dropped, whatever the culture made of it, and i steps
                    ' back once more so the comma is read again as a separator.
                    If Mid(sExpression, i, 1) = "," Then
                        scrap = scrap.Substring(0, scrap.Length - 1)
                        If Len(scrap) > 0 Then
                            i -= 1
                        End If
                    End If
                    ' A lone "." has no digits for Double.Parse.
                    If StrComp(scrap, ".", CompareMethod.Binary) = 0 Then
                        _errMsg = "Invalid operand"
                        Err.Raise(1)
                    End If
                    ' The number is output directly in both modes. Inside an IN list the state
                    ' stays StateInlist, so the next item or the closing ")" is accepted.
                    tk = New EvalToken(EvalObjEnum.evopNumber, Double.Parse(scrap))
                    _parseResult.Add(tk)
                    If st <> StateEnum.StateInlist Then st = StateEnum.StateOperand

                Case 34, 39    ' "'", """

                    ' A string constant right after a value has no operator before it.
                    If st = StateEnum.StateOperand Then
                        _errMsg = "Operator expected"
                        Err.Raise(1)
                    End If
                    ' The opening quote, single or double, decides which quote closes the string;
                    ' the other kind is kept as text inside it.
                    cEndQuote = c
                    scrap = ""
                    i = i + 1
                    If i <= Len(sExpression) Then
                        c = AscW(Mid(sExpression, i, 1))
                        Do While True
                            If c = 39 OrElse c = 34 Then
                                ' A doubled closing quote stands for one quote character: i skips
                                ' the first and the second is added below, so 'it''s' gives it's.
                                If c = cEndQuote Then
                                    If Mid(sExpression, i + 1, 1) = ChrW(cEndQuote) Then
                                        i = i + 1
                                    Else
                                        Exit Do
                                    End If
                                End If
                            End If
                            i = i + 1
                            scrap = scrap & ChrW(c)
                            ' Running off the end before the closing quote raises "Invalid string
                            ' constant".
                            If i > Len(sExpression) Then
                                _errMsg = "Invalid string constant"
                                Err.Raise(1)
                                ' This Exit Do is reached only when checkErrors is False, because
                                ' the handler then resumes at the next statement; the string read
                                ' so far is kept.
                                Exit Do
                            End If
                            c = AscW(Mid(sExpression, i, 1))
                        Loop
                    Else
                        _errMsg = "Invalid string constant"
                        Err.Raise(1)
                    End If
                    'If the previous string constant was preceded by "like", construct a
                    'regex pattern to evaluate.
                    If _parseResult.Count > 0 Then
                        ' Only in source-order mode can the last output token be LIKE, because in
                        ' postfix mode LIKE waits on the stack. Any "*" or "?" not followed by "]"
                        ' becomes "%" or "_", so 'ab*' becomes 'ab%'.
                        If _parseResult.Last.ObjType = EvalObjEnum.evopLike Then
                            scrap = Regex.Replace(scrap, "\*(?!\])", "%")
                            scrap = Regex.Replace(scrap, "\?(?!\])", "_")
                        End If
                    End If
                    tk = New EvalToken(EvalObjEnum.evopString, scrap)
                    _parseResult.Add(tk)
                    ' Inside an IN list the state stays at StateInlist, as after a number.
                    If st <> StateEnum.StateInlist Then st = StateEnum.StateOperand

                Case 35  ' "#"

                    ' A date constant is written between "#" signs, and the text is collected up
                    ' to the next "#".
                    If st = StateEnum.StateOperand Then
                        _errMsg = "Operator expected"
                        Err.Raise(1)
                    End If
                    i = i + 1
                    scrap = ""
                    If i <= Len(sExpression) Then
                        c = AscW(Mid(sExpression, i, 1))
                        Do While True
                            ' Text with no closing "#" ends in an error; with checkErrors False,
                            ' Exit Do stops the scan with what was read.
                            If i > Len(sExpression) Then
                                _errMsg = "Invalid date constant"
                                Err.Raise(1)
                                Exit Do
                            End If
                            If c = 35 Then
                                Exit Do
                            Else
                                i = i + 1
                                scrap = scrap & ChrW(c)
                            End If
                            c = AscW(Mid(sExpression, i, 1))
                        Loop
                    Else
                        _errMsg = "Invalid date constant"
                        Err.Raise(1)
                    End If
                    tk = New EvalToken(EvalObjEnum.evopDate)
                    ' Text holding "/" is kept as a string in the date token. Other text goes
                    ' through DateTime.Parse with the current culture, and a failure reaches the
                    ' handler.
                    If InStr(1, scrap, "/", CompareMethod.Text) > 0 Then
                        tk.ObjVal = scrap
                    Else
                        tk.ObjVal = DateTime.Parse(scrap)
                    End If
                    _parseResult.Add(tk)
                    If st <> StateEnum.StateInlist Then st = StateEnum.StateOperand

                Case Else

                    ' An N before a quote, as in N'abc', is skipped so that the quote starts an
                    ' ordinary string. The length test requires at least one character after the
                    ' quote.
                    If (c = AscW("n"c) OrElse c = AscW("N"c)) AndAlso Len(sExpression) > (i + 1) AndAlso (Mid(sExpression, i + 1, 1) = "'" OrElse Mid(sExpression, i + 1, 1) = """") Then
                        i += 1
                        Continue Do
                    Else
                        ' IsToken moves i, passed ByRef, onto the last character of a keyword it
                        ' matches or onto the "(" of a function name; the loop's increment then
                        ' consumes that character.
                        tokObj = IsToken(sExpression, i)

                        If CInt(tokObj) <> -1 Then
                            tk = New EvalToken(tokObj)
                            ' After a value, a keyword is a binary operator such as AND, OR, LIKE
                            ' or IS, and it pops stacked operators of equal or higher precedence
                            ' just as the sign operators do.
                            If st = StateEnum.StateOperand Then
                                If toPostFix Then
                                    Do While Not IsEmptyStack() AndAlso GetPrecedence(TopStack()) >= GetPrecedence(tk)
                                        _parseResult.Add(TopStack())
                                        PopStack()
                                    Loop
                                    PushStack(tk)
                                Else
                                    _parseResult.Add(tk)
                                End If

                                ' For IN, an evopInList marker is output right after the tested
                                ' value so that DoEvaluate knows where the list items start.
                                ' Example: "x IN (1,2)" becomes x InList 1 2 InClause, because
                                ' commas leave no token in postfix mode.
                                If tokObj = EvalObjEnum.evopInClause Then
                                    _parseResult.Add(New EvalToken(EvalObjEnum.evopInList))
                                    st = StateEnum.StateInlist
                                Else
                                    st = StateEnum.StateOperator
                                End If
                            Else
                                ' With no value before it, the keyword must begin an operand.
                                Select Case tk.ObjType
                                    Case EvalObjEnum.evopNULL, EvalObjEnum.evopTrue, EvalObjEnum.evopFalse, EvalObjEnum.evopToday
                                        ' NOW( leaves i on its "("; the extra i += 1 and the
                                        ' loop's increment step over "()", and the token becomes a
                                        ' date holding today's date.
                                        If tk.ObjType = EvalObjEnum.evopToday Then tk = New EvalToken(EvalObjEnum.evopDate, DateTime.Today) : i += 1
                                        _parseResult.Add(tk)
                                        st = StateEnum.StateOperand
                                    ' IN with no value before it still opens a list.
                                    Case EvalObjEnum.evopInClause
                                        _parseResult.Add(tk)
                                        st = StateEnum.StateInlist
                                    ' These names go straight to the output in both modes, and the
                                    ' state then expects an operand.
                                    Case EvalObjEnum.evopDatePart, EvalObjEnum.evopDateAdd, EvalObjEnum.evopCoalesce, EvalObjEnum.evopRound
                                        _parseResult.Add(tk)
                                        st = StateEnum.StateOperator
                                    ' NOT and EXCL are prefix operators. They are pushed like
                                    ' unary minus at precedence 7, so "NOT a = b" becomes a b =
                                    ' NOT and applies NOT to the comparison.
                                    Case EvalObjEnum.evopExclamation, EvalObjEnum.evopNot
                                        If toPostFix Then
                                            PushStack(tk)
                                        Else
                                            _parseResult.Add(tk)
                                        End If
                                        st = StateEnum.StateUnaryop
                                    Case EvalObjEnum.evopSumFunc, EvalObjEnum.evopAvgFunc, EvalObjEnum.evopCountFunc, EvalObjEnum.evopMinFunc, EvalObjEnum.evopMaxFunc, EvalObjEnum.evopIsNull,
                                         EvalObjEnum.evopMonth, EvalObjEnum.evopYear, EvalObjEnum.evopCStr, EvalObjEnum.evopCInt, EvalObjEnum.evopCDate, EvalObjEnum.evopAsc,
                                         EvalObjEnum.evopIsNumeric, EvalObjEnum.evopLTrim, EvalObjEnum.evopRTrim, EvalObjEnum.evopCCur, EvalObjEnum.evopABS, EvalObjEnum.evopCDbl, EvalObjEnum.evopCDec
                                        ' IsToken already consumed the function's "(", so in
                                        ' postfix mode a marker is pushed in its place and iNest
                                        ' counts it. The matching ")" pops back to the marker and
                                        ' leaves the function on the stack, where precedence 30
                                        ' sends it out before any following operator. Example:
                                        ' "LTRIM(a) = 'x'" becomes a LTRIM 'x' =.
                                        If toPostFix Then
                                            PushStack(tk)
                                        Else
                                            _parseResult.Add(tk)
                                        End If
                                        st = StateEnum.StateOperator
                                        If toPostFix Then
                                            tk = New EvalToken(EvalObjEnum.evopOpParen)
                                            PushStack(tk)
                                        End If
                                        iNest += 1
                                    ' CAST( is recognised only while handleCast is True.
                                    ' GetFuncParams reads the text inside the parentheses. When
                                    ' that text holds a space, everything from the space to the
                                    ' closing ")" is cut from sExpression, so "CAST(x AS
                                    ' VARCHAR(10))" becomes "CAST(x)". The call is then parsed as
                                    ' CStr, including its pushed marker.
                                    Case EvalObjEnum.evopCast
                                        funcParams = GetFuncParams(Mid(sExpression, i))
                                        If funcParams <> "" Then
                                            If InStr(funcParams, " ", CompareMethod.Text) <> 0 Then
                                                'replace could only be between function name and "("
                                                sExpression = Left(sExpression, i) & Left(funcParams, InStr(funcParams, " ", CompareMethod.Text) - 1) & Mid(sExpression, i + Len(funcParams) + 1)
                                            End If
                                        End If
                                        tk.ObjType = EvalObjEnum.evopCStr
                                        If toPostFix Then
                                            PushStack(tk)
                                        Else
                                            _parseResult.Add(tk)
                                        End If
                                        st = StateEnum.StateOperator
                                        If toPostFix Then
                                            tk = New EvalToken(EvalObjEnum.evopOpParen)
                                            PushStack(tk)
                                        End If
                                        iNest += 1
                                    Case Else
                                        _errMsg = "Operand expected"
                                        Err.Raise(1)
                                End Select
                            End If
                        ElseIf c = 44 Then    'unmatched comma is ok if it is delimiting a CAST statement
                            If Not (toPostFix) Then
                                tk = New EvalToken(EvalObjEnum.evopComma)
                                _parseResult.Add(tk)
                            End If
                        Else
                            ' Anything else begins a field name, which must not follow a value.
                            If st = StateEnum.StateOperand Then
                                _errMsg = "Operator expected"
                                Err.Raise(1)
                            End If
                            ' In postfix mode a name starts with a letter, "@", "_" or "[" and
                            ' continues through letters, digits, "_", ".", "@" and "]", so "[Qty]"
                            ' and "t.Qty" are single symbols. In source-order mode any character
                            ' except a delimiter or operator sign may appear. "?" is allowed in
                            ' both modes.
                            If IsSymbolCharFirst(c, Not toPostFix) OrElse c = 63 Then
                                scrap = ChrW(c)
                                i = i + 1
                                If i <= Len(sExpression) Then
                                    c = AscW(Mid(sExpression, i, 1))
                                    Do While IsSymbolChar(c, Not toPostFix) OrElse c = 63
                                        scrap = scrap & ChrW(c)
                                        i += 1
                                        If i > Len(sExpression) Then Exit Do
                                        c = AscW(Mid(sExpression, i, 1))
                                    Loop
                                End If
                            Else
                                ' With checkErrors False the handler resumes at the i += 1, which
                                ' steps over the bad character.
                                _errMsg = "Unexpected character encountered"
                                Err.Raise(1)
                                i += 1
                            End If
                            tk = New EvalToken(EvalObjEnum.evopSymbol, scrap)

                            ' DATE() or NOW() read as a name and followed directly by "()" becomes
                            ' today's date, and i moves past the "()".
                            Select Case UCase(scrap)
                                'replace NOW() with today's date value
                                Case "NOW", "DATE"
                                    If Mid(sExpression, i, 2) = "()" Then
                                        tk.ObjType = EvalObjEnum.evopDate
                                        tk.ObjVal = DateTime.Today
                                        i += 2
                                    End If
                            End Select


                            _parseResult.Add(tk)

                            ' The name scan left i on the first character after the name, so i
                            ' steps back for the loop's increment.
                            If st <> StateEnum.StateInlist Then st = StateEnum.StateOperand
                            i -= 1
                        End If
                    End If
            End Select

            i += 1
        Loop

        ' A trailing operator, as in "a +" or a lone "NOT x NOT", has no right operand.
        If st = StateEnum.StateOperator OrElse st = StateEnum.StateUnaryop Then
            _errMsg = "Operand expected"
            Err.Raise(1)
        End If

        ' Every open parenthesis, including one taken with a function name, must be closed.
        If iNest > 0 Then
            _errMsg = "Closing parenthesis expected"
            Err.Raise(1)
        End If

        ' Operators still on the stack go out from the top, so the last one pushed is output
        ' first.
        If toPostFix Then
            Do While Not IsEmptyStack()
                _parseResult.Add(TopStack())
                PopStack()
            Loop
        End If

        Return 0
' With checkErrors True, the partial _parseResult stays and the position i is returned. Otherwise
' the token being built is added, and Resume Next continues from the statement after the failure,
' so a single pass can get past several errors.
L_Fatal:
        If _errMsg = "" Then _errMsg = "Unexpected error"
        If checkErrors Then
            Return i
        Else
            If tk IsNot Nothing Then _parseResult.Add(tk)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Runs a postfix list from ParseExpression with toPostFix True against one object. Values are
    ''' pushed, each operator pops its operands and pushes its result, and the value left on top is
    ''' returned, or 0 if nothing is left. A binary operator pops its right operand into op1 first
    ''' and its left into op2, so 10 3 - computes 10 - 3 = 7. Commas and closing parentheses from a
    ''' source-order list reach Case Else and raise. Errors are not caught here and pass to the
    ''' caller.
    ''' </summary>
    Public Function DoEvaluate(ByRef vObj As Object) As Object

        Dim i As Integer
        Dim inList As Boolean
        Dim op1, op2, fv, inVal As Object
        Dim t As EvalToken
        Dim oSAFObject As SAF.SAFTypeLibNET.ISAFObject = Nothing
        Dim scrap As String = ""
        Dim bUseCache As Boolean

        ' A cache object is recognised by its type name and read through a late-bound ReadField.
        ' Any other object is taken as an ISAFObject and indexed by field name.
        If TypeName(vObj) = "SAFObjCache" Then
            fv = vObj
            bUseCache = True
        Else
            oSAFObject = vObj
            bUseCache = False
        End If

        RemoveStack()

        ' The only evaluation state outside the stack is i and inVal, which carry an IN test from
        ' its evopInList marker to the evopInClause token.
        For Each t In _parseResult
            Select Case t.ObjType
                ' Operands
                Case EvalObjEnum.evopSymbol
                    If bUseCache Then
                        PushStack(fv.ReadField(t.ObjVal))
                    Else
                        PushStack(oSAFObject(CStr(t.ObjVal)))
                    End If
                Case EvalObjEnum.evopNumber, EvalObjEnum.evopString, EvalObjEnum.evopDate
                    PushStack(t.ObjVal)
                Case EvalObjEnum.evopFalse
                    PushStack(False)
                Case EvalObjEnum.evopTrue
                    ' TRUE evaluates to the integer 1 and NULL to 0, while FALSE is the Boolean
                    ' False.
                    If bUseCache Then
                        PushStack(1)
                    Else
                        PushStack(1)
                    End If
                Case EvalObjEnum.evopNULL
                    PushStack(0)
                    ' Boolean operations
                Case EvalObjEnum.evopAnd
                    ' Both sides were already computed when they were pushed, so AndAlso here
                    ' skips no evaluation.
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    PushStack(CBool(op1) AndAlso CBool(op2))
                Case EvalObjEnum.evopOr
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    PushStack(CBool(op1) OrElse CBool(op2))
                Case EvalObjEnum.evopNot, EvalObjEnum.evopExclamation
                    op1 = TopStack()
                    PopStack()
                    PushStack(Not CBool(op1))
                    ' Comparisons
                Case EvalObjEnum.evopNe
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    ' CheckOps may turn both operands into strings first, so mixed types are
                    ' compared as text instead of throwing.
                    CheckOps(op1, op2)
                    PushStack(CBool(op1 <> op2))
                Case EvalObjEnum.evopEq, EvalObjEnum.evopIs
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    CheckOps(op1, op2)
                    ' IS shares the equality test. Since NULL is pushed as 0, "a IS NULL" is true
                    ' when a equals 0.
                    PushStack(CBool(op1 = op2))
                Case EvalObjEnum.evopLt
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    CheckOps(op1, op2)
                    ' op2 is the left operand, so "a < b" tests a < b; the other ordered
                    ' comparisons keep the same order.
                    PushStack(CBool(op2 < op1))
                Case EvalObjEnum.evopLe
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    CheckOps(op1, op2)
                    PushStack(CBool(op2 <= op1))
                Case EvalObjEnum.evopGt
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    CheckOps(op1, op2)
                    PushStack(CBool(op2 > op1))
                Case EvalObjEnum.evopGe
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    CheckOps(op1, op2)
                    PushStack(CBool(op2 >= op1))
                Case EvalObjEnum.evopLike
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    'without this, verifying that the cache object exists between statements with + or - in the Where clause of a SQL query
                    'will not work if the value is a decimal,  Convert to a period(.) if it is a comma
                    If TypeName(op1) = "Double" OrElse TypeName(op1) = "Currency" OrElse IsNumeric(op1) Then
                        op1 = Replace(CStr(op1), ",", ".")
                    End If
                    If TypeName(op2) = "Double" OrElse TypeName(op2) = "Currency" OrElse IsNumeric(op2) Then
                        op2 = Replace(CStr(op2), ",", ".")
                    End If
                    ' The pattern may use "%" as well as "*" for any run of characters, because
                    ' "%" becomes "*" before VB's Like runs, and under Option Compare Text the
                    ' match ignores case. op2, the left operand, is the text being tested.
                    op1 = CStr(op1).Replace("%", "*")
                    PushStack(CStr(op2) Like CStr(op1))
                    ' Arithmetic
                Case EvalObjEnum.evopNeg
                    op1 = TopStack()
                    PopStack()
                    ' Arithmetic runs in Decimal. CDec converts strings with the current culture,
                    ' and a value it cannot convert throws to the caller.
                    PushStack(-CDec(op1))
                Case EvalObjEnum.evopAdd
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    PushStack(CDec(op1) + CDec(op2))
                Case EvalObjEnum.evopSub
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    PushStack(CDec(op2) - CDec(op1))
                Case EvalObjEnum.evopMult
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    PushStack(CDec(op1) * CDec(op2))
                Case EvalObjEnum.evopDiv
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    ' op2 / op1 divides the left operand by the right, and a zero divisor throws a
                    ' DivideByZeroException to the caller.
                    PushStack(CDec(op2) / CDec(op1))
                Case EvalObjEnum.evopPwr
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    ' Math.Pow takes Doubles, so the Decimal operands widen and the result is a
                    ' Double; for example 2 ^ 3 gives the Double 8.
                    PushStack(Math.Pow(CDec(op2), CDec(op1)))
                Case EvalObjEnum.evopConcat
                    op1 = TopStack()
                    PopStack()
                    op2 = TopStack()
                    PopStack()
                    ' Concatenation keeps left-then-right order, op2 & op1.
                    PushStack(CStr(op2) & CStr(op1))
                Case EvalObjEnum.evopAsc
                    op1 = TopStack()
                    PopStack()
                    ' AscW gives the code of the first character only.
                    PushStack(AscW(CStr(op1)))
                Case EvalObjEnum.evopCStr
                    op1 = TopStack()
                    PopStack()
                    PushStack(CStr(op1))
                Case EvalObjEnum.evopCInt
                    op1 = TopStack()
                    PopStack()
                    ' CLNG( maps to this token, which converts with CInt: 32-bit, with halves
                    ' rounded to even, so 2.5 gives 2 and 3.5 gives 4.
                    PushStack(CInt(op1))
                Case EvalObjEnum.evopCDate
                    op1 = TopStack()
                    PopStack()
                    PushStack(CDate(op1))
                Case EvalObjEnum.evopCDec
                    op1 = TopStack()
                    PopStack()
                    PushStack(CDec(op1))
                Case EvalObjEnum.evopCDbl
                    op1 = TopStack()
                    PopStack()
                    PushStack(CDbl(op1))
                Case EvalObjEnum.evopCCur
                    op1 = TopStack()
                    PopStack()
                    ' CCUR( converts to Decimal in the same way as CDEC(.
                    PushStack(CDec(op1))
                Case EvalObjEnum.evopIsNull
                    op1 = TopStack()
                    PopStack()
                    ' Only DBNull counts as null here; Nothing does not.
                    PushStack(IsDBNull(op1))
                Case EvalObjEnum.evopIsNumeric
                    op1 = TopStack()
                    PopStack()
                    PushStack(IsNumeric(op1))
                Case EvalObjEnum.evopLTrim
                    op1 = TopStack()
                    PopStack()
                    PushStack(LTrim(CStr(op1)))
                Case EvalObjEnum.evopMonth
                    op1 = TopStack()
                    PopStack()
                    ' Month gives 0 for a value that is not a date, and Year below does the same.
                    If IsDate(op1) Then
                        PushStack(Month(CDate(op1)))
                    Else
                        PushStack(0)
                    End If
                Case EvalObjEnum.evopRTrim
                    op1 = TopStack()
                    PopStack()
                    PushStack(RTrim(CStr(op1)))
                Case EvalObjEnum.evopYear
                    op1 = TopStack()
                    PopStack()
                    If IsDate(op1) Then
                        PushStack(Year(CDate(op1)))
                    Else
                        PushStack(0)
                    End If
                Case EvalObjEnum.evopInList
                    ' The tested value stays on the stack beneath the list items, and i records
                    ' its index so that evopInClause knows where the items end.
                    inVal = TopStack()
                    i = _curStack
                Case EvalObjEnum.evopInClause
                    inList = False
                    ' Items are popped down to the tested value, and each is compared to it with
                    ' =, so "x IN (1,2)" with x = 2 gives True. After a match the remaining items
                    ' are still popped. The final PopStack removes the tested value itself before
                    ' the result is pushed.
                    Do While _curStack > i AndAlso Not IsEmptyStack() AndAlso inVal IsNot Nothing
                        op1 = TopStack()
                        PopStack()
                        If Not inList Then
                            inList = (inVal = op1)
                        End If
                    Loop
                    PopStack()
                    PushStack(inList)
                Case Else
                    ' Any token with no case here, such as parentheses, commas or functions
                    ' without an evaluation rule, raises a custom error.
                    Err.Raise(vbObjectError + 618,, "Bad token in Evaluate: " & scrap)
            End Select
        Next

        If Not IsEmptyStack() Then
            op1 = TopStack()
            PopStack()
            Return op1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Tries op1 = op2 as a probe. If that comparison throws, as it does for a number against a
    ''' non-numeric string, both operands are replaced by their text through ByRef, so the caller's
    ''' comparison then runs on strings. Example: 5 and "abc" become "5" and "abc".
    ''' </summary>
    Private Sub CheckOps(ByRef op1 As Object, ByRef op2 As Object)
        On Error GoTo L0
        If op1 = op2 Then
        End If
        Return
L0:
        op1 = CStr(op1)
        op2 = CStr(op2)
    End Sub

    ''' <summary>
    ''' Builds expression text from _parseResult. Tokens are read in list order, so the result
    ''' follows the source only for a list parsed with toPostFix False. The date rewrite below stays
    ''' in _parseResult after the call.
    ''' </summary>
    Public Function MakeExpression() As String
        Dim t As EvalToken
        Dim e As String = ""

        ' The scan runs only when the list holds at least one date token.
        If _parseResult.Any(Function(tok) tok.ObjType = EvalObjEnum.evopDate) Then
            ' A date followed by + or - and a number is rewritten into DATEADD tokens. For example
            ' D + 5 becomes DATEADD, day, ",", 5, ",", D, ")", and D - 5 uses -5. The loop runs
            ' from the end, so the tokens a rewrite adds never move a date it has still to read.
            For i As Integer = _parseResult.Count - 3 To 0 Step -1
                ' Starting at Count - 3 keeps i + 2 inside the list, and a list of fewer than
                ' three tokens gets no pass.
                If _parseResult(i).ObjType = EvalObjEnum.evopDate Then
                    If _parseResult(i + 1).ObjType = EvalObjEnum.evopAdd OrElse _parseResult(i + 1).ObjType = EvalObjEnum.evopSub Then
                        If _parseResult(i + 2).ObjType = EvalObjEnum.evopNumber Then
                            _parseResult.Insert(i, New EvalToken(EvalObjEnum.evopDateAdd))
                            _parseResult.Insert(i + 1, New EvalToken(EvalObjEnum.evopSymbol, "day"))
                            _parseResult.Insert(i + 2, New EvalToken(EvalObjEnum.evopComma))
                            ' Three tokens now precede the date, so the operator is read at i + 4
                            ' and the original number at i + 5, negated for a minus.
                            _parseResult.Insert(i + 3, New EvalToken(EvalObjEnum.evopNumber, If(_parseResult(i + 4).ObjType = EvalObjEnum.evopSub,
                                                                                               -_parseResult(i + 5).ObjVal, _parseResult(i + 5).ObjVal)))
                            _parseResult.Insert(i + 4, New EvalToken(EvalObjEnum.evopComma))
                            ' The closing parenthesis goes after the date, which is now at i + 5,
                            ' and RemoveRange then drops the original operator and number at i + 7
                            ' and i + 8.
                            _parseResult.Insert(i + 6, New EvalToken(EvalObjEnum.evopClParen))
                            _parseResult.RemoveRange(i + 7, 2)
                        End If
                    End If
                End If

            Next
        End If

        For Each t In _parseResult
            ' A space is added only where the text so far ends in a letter or digit and the next
            ' token's text starts with one. For example, "a" then "5" gives "a 5", while "a" then
            ' "=" gives "a=".
            e = e & If(e <> "" AndAlso Char.IsLetterOrDigit(e, Len(e) - 1) AndAlso t.ObjStr <> "" AndAlso Char.IsLetterOrDigit(t.ObjStr, 0), " ", "") & t.ObjStr
        Next

        Return e
    End Function

    ''' <summary>
    ''' Matches a keyword at pos by comparing the text there with Mid, and under Option Compare Text
    ''' the match ignores case. Binary keywords need a trailing space and functions need "(" right
    ''' after the name, so "ANDY" and "SUM (" are not keywords. On a match pos moves onto the
    ''' keyword's last letter, its trailing space or the function's "(". Returns -1 when nothing
    ''' matches.
    ''' </summary>
    Private Function IsToken(ByRef expr As String, ByRef pos As Integer) As EvalObjEnum

        ' Selects on the first character's code, so both letter cases are listed; Option Compare
        ' Text does not apply to integer Case values.
        Select Case AscW(Mid(expr, pos))
            Case AscW("A"c), AscW("a"c)
                If Mid(expr, pos, 4) = "AND " Then
                    pos = pos + 2
                    Return EvalObjEnum.evopAnd
                End If
                If Mid(expr, pos, 4) = "ABS(" Then
                    pos = pos + 3
                    Return EvalObjEnum.evopABS
                End If
                If Mid(expr, pos, 4) = "AVG(" Then
                    pos = pos + 3
                    Return EvalObjEnum.evopAvgFunc
                End If
                If Mid(expr, pos, 4) = "ASC(" Then
                    pos = pos + 3
                    Return EvalObjEnum.evopAsc
                End If
            Case AscW("B"c), AscW("b"c)
                If Mid(expr, pos, 8) = "BETWEEN " Then
                    pos = pos + 7
                    Return EvalObjEnum.evopBetween
                End If
            Case AscW("C"c), AscW("c"c)
                If Mid(expr, pos, 6) = "COUNT(" Then
                    pos = pos + 5
                    Return EvalObjEnum.evopCountFunc
                End If
                If Mid(expr, pos, 5) = "CSTR(" Then
                    pos = pos + 4
                    Return EvalObjEnum.evopCStr
                End If
                If Mid(expr, pos, 5) = "CLNG(" Then
                    pos = pos + 4
                    Return EvalObjEnum.evopCInt
                End If
                If Mid(expr, pos, 6) = "CDATE(" Then
                    pos = pos + 5
                    Return EvalObjEnum.evopCDate
                End If
                If Mid(expr, pos, 5) = "CCUR(" Then
                    pos = pos + 4
                    Return EvalObjEnum.evopCCur
                End If
                If Mid(expr, pos, 5) = "CDBL(" Then
                    pos = pos + 4
                    Return EvalObjEnum.evopCDbl
                End If
                If Mid(expr, pos, 5) = "CDEC(" Then
                    pos = pos + 4
                    Return EvalObjEnum.evopCDec
                End If
                If Mid(expr, pos, 8) = "CONVERT(" Then
                    pos = pos + 7
                    Return EvalObjEnum.evopConvert
                End If
                If Mid(expr, pos, 9) = "COALESCE(" Then
                    pos = pos + 8
                    Return EvalObjEnum.evopCoalesce
                End If
                ' CAST( counts only while handleCast is True; otherwise its letters are left to
                ' the name scanner.
                If handleCast AndAlso Mid(expr, pos, 5) = "CAST(" Then
                    pos = pos + 4
                    Return EvalObjEnum.evopCast
                End If
            Case AscW("D"c), AscW("d"c)
                If Mid(expr, pos, 9) = "DATEPART(" Then
                    pos = pos + 8
                    Return EvalObjEnum.evopDatePart
                End If
                If Mid(expr, pos, 8) = "DATEADD(" Then
                    pos = pos + 7
                    Return EvalObjEnum.evopDateAdd
                End If
                If Mid(expr, pos, 4) = "DAY(" Then
                    pos = pos + 3
                    Return EvalObjEnum.evopDay
                End If
            Case AscW("E"c), AscW("e"c)
                If Mid(expr, pos, 5) = "EXCL " Then
                    pos = pos + 3
                    Return EvalObjEnum.evopExclamation
                End If
                If Mid(expr, pos, 5) = "EXCL(" Then
                    pos = pos + 4
                    Return EvalObjEnum.evopExclamation
                End If
            Case AscW("F"c), AscW("f"c)
                ' Appending a space before AscW keeps the check valid at the end of the text:
                ' "FALSE" there is followed by the space, not a name character, while "FALSEY" is
                ' left to the name scanner.
                If Mid(expr, pos, 5) = "FALSE" AndAlso Not IsSymbolChar(AscW(Mid(expr, pos + 5, 1) & " ")) Then
                    pos = pos + 4
                    Return EvalObjEnum.evopFalse
                End If
                If Mid(expr, pos, 7) = "FORMAT(" Then
                    pos = pos + 6
                    Return EvalObjEnum.evopFORMAT
                End If
            Case AscW("I"c), AscW("i"c)
                ' "IN " leaves pos on the space, while "IN(" leaves pos on the "N" so that the
                ' parenthesis is then processed normally.
                If Mid(expr, pos, 3) = "IN " Then
                    pos = pos + 2
                    Return EvalObjEnum.evopInClause
                End If
                If Mid(expr, pos, 3) = "IN(" Then
                    pos = pos + 1
                    Return EvalObjEnum.evopInClause
                End If
                If Mid(expr, pos, 3) = "IS " Then
                    pos = pos + 2
                    Return EvalObjEnum.evopIs
                End If
                If Mid(expr, pos, 7) = "ISNULL(" Then
                    pos = pos + 6
                    Return EvalObjEnum.evopIsNull
                End If
                If Mid(expr, pos, 4) = "INT(" Then
                    pos = pos + 3
                    Return EvalObjEnum.evopInt
                End If
                If Mid(expr, pos, 10) = "ISNUMERIC(" Then
                    pos = pos + 9
                    Return EvalObjEnum.evopIsNumeric
                End If
            Case AscW("L"c), AscW("l"c)
                If Mid(expr, pos, 5) = "LIKE " Then
                    pos = pos + 4
                    Return EvalObjEnum.evopLike
                End If
                If Mid(expr, pos, 6) = "LTRIM(" Then
                    pos = pos + 5
                    Return EvalObjEnum.evopLTrim
                End If
                If Mid(expr, pos, 5) = "LEFT(" Then
                    pos = pos + 4
                    Return EvalObjEnum.evopLeft
                End If
                If Mid(expr, pos, 4) = "LEN(" Then
                    pos = pos + 3
                    Return EvalObjEnum.evopLEN
                End If
            Case AscW("M"c), AscW("m"c)
                If Mid(expr, pos, 4) = "MAX(" Then
                    pos = pos + 3
                    Return EvalObjEnum.evopMaxFunc
                End If
                If Mid(expr, pos, 4) = "MIN(" Then
                    pos = pos + 3
                    Return EvalObjEnum.evopMinFunc
                End If
                If Mid(expr, pos, 6) = "MONTH(" Then
                    pos = pos + 5
                    Return EvalObjEnum.evopMonth
                End If
                If Mid(expr, pos, 4) = "MID(" Then
                    pos = pos + 3
                    Return EvalObjEnum.evopMid
                End If
            Case AscW("N"c), AscW("n"c)
                ' The same end-of-word check as for FALSE, so "NULLS" stays a name.
                If Mid(expr, pos, 4) = "NULL" AndAlso Not IsSymbolChar(AscW(Mid(expr, pos + 4, 1) & " ")) Then
                    pos = pos + 3
                    Return EvalObjEnum.evopNULL
                End If
                If Mid(expr, pos, 4) = "NOT " Then
                    pos = pos + 2
                    Return EvalObjEnum.evopNot
                End If
                If Mid(expr, pos, 4) = "NOW(" Then
                    pos = pos + 3
                    Return EvalObjEnum.evopToday
                End If
            Case AscW("O"c), AscW("o"c)
                If Mid(expr, pos, 3) = "OR " Then
                    pos = pos + 2
                    Return EvalObjEnum.evopOr
                End If
            Case AscW("R"c), AscW("r"c)
                If Mid(expr, pos, 6) = "RTRIM(" Then
                    pos = pos + 5
                    Return EvalObjEnum.evopRTrim
                End If
                If Mid(expr, pos, 6) = "RIGHT(" Then
                    pos = pos + 5
                    Return EvalObjEnum.evopRight
                End If
                If Mid(expr, pos, 6) = "ROUND(" Then
                    pos = pos + 5
                    Return EvalObjEnum.evopRound
                End If
            Case AscW("S"c), AscW("s"c)
                If Mid(expr, pos, 4) = "SUM(" Then
                    pos = pos + 3
                    Return EvalObjEnum.evopSumFunc
                End If
            Case AscW("T"c), AscW("t"c)
                ' The same end-of-word check, so "TRUEX" stays a name.
                If Mid(expr, pos, 4) = "TRUE" AndAlso Not IsSymbolChar(AscW(Mid(expr, pos + 4, 1) & " ")) Then
                    pos = pos + 3
                    Return EvalObjEnum.evopTrue
                End If
            Case AscW("Y"c), AscW("y"c)
                If Mid(expr, pos, 5) = "YEAR(" Then
                    pos = pos + 4
                    Return EvalObjEnum.evopYear
                End If
        End Select

        ' The caller compares CInt of the result with -1.
        Return -1
    End Function

    ''' <summary>
    ''' Higher values bind tighter, running from OR at 5 through comparisons at 10 and arithmetic at
    ''' 20 to 24, with functions and IN at 30. Parentheses and unlisted tokens get 0. Example: "a OR
    ''' b AND c" becomes a b c AND OR.
    ''' </summary>
    Private Function GetPrecedence(ByRef t As EvalToken) As Integer

        Select Case t.ObjType
            Case EvalObjEnum.evopOr
                Return 5
            Case EvalObjEnum.evopAnd
                Return 6
            Case EvalObjEnum.evopNot, EvalObjEnum.evopExclamation
                Return 7
            Case EvalObjEnum.evopIs
                Return 8
            Case EvalObjEnum.evopEq, EvalObjEnum.evopNe, EvalObjEnum.evopLt, EvalObjEnum.evopGt, EvalObjEnum.evopLe, EvalObjEnum.evopGe, EvalObjEnum.evopLike
                Return 10
            Case EvalObjEnum.evopConcat
                Return 20
            Case EvalObjEnum.evopAdd, EvalObjEnum.evopSub
                Return 21
            Case EvalObjEnum.evopMult, EvalObjEnum.evopDiv
                Return 22
            Case EvalObjEnum.evopNeg
                Return 23
            Case EvalObjEnum.evopPwr
                Return 24

            Case EvalObjEnum.evopInClause, EvalObjEnum.evopIsNull, EvalObjEnum.evopMonth, EvalObjEnum.evopYear, EvalObjEnum.evopCStr, EvalObjEnum.evopCInt, EvalObjEnum.evopCDate,
                 EvalObjEnum.evopAsc, EvalObjEnum.evopIsNumeric, EvalObjEnum.evopLTrim, EvalObjEnum.evopRTrim, EvalObjEnum.evopCCur, EvalObjEnum.evopCDbl, EvalObjEnum.evopCDec
                Return 30

            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Decides whether c may start a name. With delimOnly True, used for source-order parsing, any
    ''' character other than separators and operator signs qualifies; otherwise only ASCII letters,
    ''' "@", "_" and "[" do.
    ''' </summary>
    Private Function IsSymbolCharFirst(ByVal c As Integer, Optional ByRef delimOnly As Boolean = False) As Boolean
        If delimOnly Then
            Select Case c
                Case 59, 32, 9, 10, 13, 41, 60, 61, 62, 40, 44
                    Return False      ' ";", or one of these white space characters(HT, LF, CR), " ","(",")",">","<","=",","
                Case 38, 42, 43, 45, 47, 94
                    ' "&", "*", "+", -", "/", "^"
                    Return False
                Case Else
                    Return True
            End Select
        Else
            If (c >= 97 AndAlso c <= 122) OrElse
                (c >= 64 AndAlso c <= 90) OrElse
                    c = 95 OrElse c = 91 Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' The same test for the characters after the first: "]" may end a name such as "[Qty]", and
    ''' digits or "." may follow the first character. IsToken calls it with the default False to
    ''' check whether a keyword ends at a word boundary.
    ''' </summary>
    Private Function IsSymbolChar(ByVal c As Integer, Optional ByRef delimOnly As Boolean = False) As Boolean
        If delimOnly Then
            Select Case c
                Case 59, 32, 9, 10, 13, 41, 60, 61, 62, 40, 44
                    Return False      ' ";", or one of these white space characters(HT, LF, CR), " ","(",")",">","<","=",","
                Case 38, 42, 43, 45, 47, 94
                    ' "&", "*", "+", -", "/", "^"
                    Return False
                Case Else
                    Return True
            End Select
        Else
            Select Case c
                Case 97 To 122, 65 To 90, 48 To 57, 95, 46, 64, 93
                    ' a thru z, A thru Z, 0 thru 9, or
                    ' "_", ".", "@", or "]"
                    Return True
            End Select
        End If

        Return False
    End Function

    ''' <summary>
    ''' p must start with "(". Returns the text after it up to, but not including, the matching ")",
    ''' counting nested pairs, or everything after "(" when no ")" matches. Example: "(x AS
    ''' VARCHAR(10)) + 1" gives "x AS VARCHAR(10)".
    ''' </summary>
    Private Function GetFuncParams(ByVal p As String) As String
        Dim ch As Char
        Dim x As Integer = 1
        Dim iNest As Integer = 1
        Dim ret As String = ""

        If p = "" OrElse p(0) <> "(" Then
            Return ""
        End If

        ' x is a 0-based index into p that starts after the opening "(" already checked.
        While x < Len(p)
            ch = p(x)

            Select Case ch
                Case "("c
                    iNest += 1
                Case ")"c
                    iNest -= 1
                    If iNest = 0 Then Exit While
                Case Else
            End Select
            ret += ch
            x += 1
        End While

        Return ret
    End Function

    ''' <summary>
    ''' Index of the top item, -1 when the stack is empty; RemoveStack sets it that way at each
    ''' entry point.
    ''' </summary>
    Private _curStack As Integer
    Private Const CStackChunk As Integer = 100
    ''' <summary>
    ''' Created on the first push and kept between calls; it never shrinks.
    ''' </summary>
    Private _stack() As Object
    ''' <summary>
    ''' _stack has _maxStack + 1 slots, and a push that reaches index _maxStack grows it by
    ''' CStackChunk.
    ''' </summary>
    Private _maxStack As Integer
    ''' <summary>
    ''' When True, IsToken recognises CAST( and ParseExpression treats the call as CStr.
    ''' </summary>
    Friend handleCast As Boolean

    ''' <summary>
    ''' Empties the stack by index only; stored references stay until they are overwritten.
    ''' </summary>
    Private Sub RemoveStack()
        _curStack = -1
    End Sub

    Private Function IsEmptyStack() As Boolean
        Return _curStack < 0
    End Function

    ''' <summary>
    ''' Returns Nothing when the stack is empty instead of throwing.
    ''' </summary>
    Private Function TopStack() As Object
        TopStack = Nothing
        If _curStack >= 0 Then
            TopStack = _stack(_curStack)
        End If
    End Function

    ''' <summary>
    ''' Popping an empty stack does nothing.
    ''' </summary>
    Private Sub PopStack()
        If _curStack >= 0 Then
            _curStack = _curStack - 1
        End If
    End Sub

    ''' <summary>
    ''' Example: the first push moves _curStack from -1 to 0, which equals _maxStack 0, so the array
    ''' is created with slots 0 to 100; a later push at index 100 grows it to 0 to 200.
    ''' </summary>
    Private Sub PushStack(ByVal pElement As Object)
        _curStack = _curStack + 1
        If _curStack >= _maxStack Then
            _maxStack = _maxStack + CStackChunk
            ReDim Preserve _stack(_maxStack)
        End If
        _stack(_curStack) = pElement
    End Sub

End Class
