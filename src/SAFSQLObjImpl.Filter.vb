' Turns an object's filter and sort expressions into SQL for its query, and holds helpers for
' creating related objects, reading the record ID and staging field writes. MakeFilter either lets
' CacheEvaluator reparse and regenerate a filter or breaks it into IN / NOT IN subqueries, which
' ComputeFilterPart builds one segment at a time with numbered AF aliases. When the sort touches
' referenced fields, MakeFilter also rewrites _query and _order, so callers must use the changed
' _query after calling it. Option Compare Text makes =, Like and InStr calls without an explicit
' compare argument case-insensitive, so "select * " matches "SELECT * ".
Option Compare Text

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class SAFSQLObjImpl
    Implements ISAFObject


    ''' <summary>
    ''' Returns the WHERE text for pFilter and may change _query and _order on the way. A filter
    ''' with dotted reference fields, EXCL blocks, aggregates, forced access or _complexFilter
    ''' becomes subqueries; a filter that needs none of these is only reparsed by CacheEvaluator; if
    ''' only the sort needs joins, the filter passes through unchanged. For queries starting "SELECT
    ''' QB.DealDate" or "SELECT UT.* FROM ", a leading "ID IN (" or "A.ID IN (" is re-prefixed with
    ''' QR., A12. or UT. so it targets the alias those queries use. After an unresumed error the
    ''' result is "".
    ''' </summary>
    Private Function MakeFilter(ByVal pFilter As String) As String
        Dim i, i1, i2 As Integer
        ' Text between EXCL blocks: a leading AND/OR connector is moved into newFilter and the
        ' rest goes through ComputeFilterPart, while parts of four characters or fewer, such as a
        ' lone ")", are copied as they are.
        Dim plainPart As String
        Dim evaluator As CacheEvaluator
        ' Row 0 holds the text inside an EXCL's parentheses, row 1 the AND/OR connector before it,
        ' row 2 where that connector starts, and row 3 the position just after the closing
        ' parenthesis; there is one column per EXCL.
        Dim exclParts(,) As String
        ' While rebuilding, mc is the EXCL column. After the For loop it is one past the last
        ' column, so the trailing segment gets an alias no loop pass used: with one EXCL (columns
        ' 0 and 1) the segments use AF77 and AF78, and the trailing one AF81. Later mc holds the
        ' position of "*" in _query.
        Dim mc As Integer
        ' Becomes "IDREF" for inherited objects, whose real table differs from _tableName, so the
        ' generated IN subqueries are matched against the reference column instead of ID.
        Dim idField As String
        Dim newFilter As String
        Dim strTemp As String
        ' Set for directly instanced documents with an inherited query, for inherited objects
        ' unless the filter is empty and the sort is just ID, and for GDocument filters mentioning
        ' Date. It forces the subquery and join path even for filters and sorts without dotted
        ' fields.
        Dim writeAccessFrom As Boolean
        Dim isAliasQuery As Boolean
        Dim tokens As List(Of EvalToken)
        Dim x1 As String = ""

        ' Starts with one column, so the first EXCL lands in column 0; every scan pass adds a
        ' column, so the last column stays empty and the rebuild loop skips it by testing the
        ' length of row 0.
        ReDim exclParts(3, 0)

        ' Errors in the labelled statements jump to ErrSection, which hands Erl, the label of the
        ' failing statement, to SAFObject_Err.
        On Error GoTo ErrSection

        ' sostituisce nei filtri #IDSAFUSER# con l'ID dell'utente che ha effettuato il login
1:      If InStr(1, pFilter, "#IDSAFUSER#", CompareMethod.Text) > 0 Then
2:          pFilter = Replace(pFilter, "#IDSAFUSER#", Convert.ToString(_safConnect.UserID))
3:      End If

4:      idField = "ID"
        ' su estensioni
5:      If Not _isISAFObject Then

6:          If Left(_query, 9) = "SELECT * " Then
                ' oggetto con query specializzata
7:              If _realTableName = _tableName AndAlso Len(_inheritQuery) > 0 AndAlso _isDocument Then
                    ' caso di istanza diretta
8:                  writeAccessFrom = True
9:              ElseIf _realTableName <> _tableName Then
                    ' caso di oggetto ereditato
10:                 idField = "IDREF"
11:                 If Len(pFilter) = 0 AndAlso _order = "ID" Then
12:                     _order = "IDREF"
13:                 Else
14:                     writeAccessFrom = True
15:                 End If
16:             End If

17:         End If
18:     End If

19:     If _safType = "GDocument" AndAlso InStr(pFilter, "Date", CompareMethod.Text) > 0 Then
20:         writeAccessFrom = True
21:     End If

        ' se c'e' il carattere '.' vuole dire che il filtro coinvolge
        ' campi di referenze.
22:     If InWhereStr(pFilter, ".", 1) <> 0 OrElse InWhereStr(pFilter, "EXCL", 1) <> 0 OrElse InStr(1, _order, ".", CompareMethod.Binary) <> 0 OrElse (writeAccessFrom AndAlso Len(pFilter & _order) > 0) OrElse _complexFilter Then

23:         If InWhereStr(pFilter, ".", 1) <> 0 OrElse InWhereStr(pFilter, "EXCL", 1) <> 0 OrElse InAggrStr(pFilter, 1) <> 0 OrElse (writeAccessFrom AndAlso Len(pFilter) > 0) OrElse _complexFilter Then

24:             If InWhereStr(pFilter, "EXCL", 1) Then
25:                 pFilter = Replace(pFilter, ")AND", ") AND")
26:                 pFilter = Replace(pFilter, ")OR", ") OR")
                    ' cerca le Excl
27:                 i = InWhereStr(pFilter, "EXCL", 1)
28:                 Do While i > 0
                        ' ricava il Filtro Minimo
29:                     i1 = InWhereStr(pFilter, "(", i) + 1
30:                     i = MatchParenthesis(pFilter, i1 - 1)
31:                     exclParts(0, UBound(exclParts, 2)) = Mid(pFilter, i1, i - i1)
32:                     If InStrRev(pFilter, "AND ", i1, CompareMethod.Text) Then
                            ' The connector is the last "AND " before the opening parenthesis, and
                            ' row 1 keeps the trimmed text from it up to the EXCL keyword. For
                            ' "T.A=1 AND EXCL(R.B=2)", row 0 is "R.B=2", row 1 is "AND" and the
                            ' plain part is "T.A=1", giving "ID IN (SELECT AF77.ID ...) AND ID NOT
                            ' IN (SELECT AF78.ID ...)".
                            i2 = InStrRev(pFilter, "AND ", i1, CompareMethod.Text)
33:                         exclParts(1, UBound(exclParts, 2)) = Trim(Mid(pFilter, i2, InWhereStr(pFilter, "EXCL", i2) - i2))
34:                     ElseIf InStrRev(pFilter, "OR ", i1, CompareMethod.Text) Then
                            ' Used only when no "AND " precedes the EXCL. With neither connector,
                            ' i2 stays 1 and row 1 stays empty, so the plain part before the EXCL
                            ' is empty.
                            i2 = InStrRev(pFilter, "OR ", i1, CompareMethod.Text)
35:                         exclParts(1, UBound(exclParts, 2)) = Trim(Mid(pFilter, i2, InWhereStr(pFilter, "EXCL", i2) - i2))
36:                     Else
37:                         i2 = 1
38:                     End If
39:                     exclParts(2, UBound(exclParts, 2)) = Convert.ToString(i2)
40:                     exclParts(3, UBound(exclParts, 2)) = Convert.ToString(i + 1)
41:                     i = InWhereStr(pFilter, "EXCL", i)
42:                     ReDim Preserve exclParts(3, UBound(exclParts, 2) + 1)
43:                 Loop
                    ' costruisce il filtro
44:                 i = 1
45:                 newFilter = ""
46:                 For mc = 0 To UBound(exclParts, 2)
47:                     If Len(exclParts(0, mc)) > 0 Then
48:                         plainPart = Trim(Mid(pFilter, i, CInt(exclParts(2, mc)) - i))
49:                         If Len(plainPart) > 4 Then
50:                             If Left(plainPart, 4) = "AND " Then
51:                                 newFilter = newFilter & " AND "
52:                                 plainPart = Mid(plainPart, 5)
53:                             ElseIf Left(plainPart, 6) = ") AND " Then
54:                                 newFilter = newFilter & ") AND "
55:                                 plainPart = Mid(plainPart, 7)
56:                             ElseIf Left(plainPart, 3) = "OR " Then
57:                                 newFilter = newFilter & " OR "
58:                                 plainPart = Mid(plainPart, 4)
59:                             ElseIf Left(plainPart, 5) = ") OR " Then
60:                                 newFilter = newFilter & ") OR "
61:                                 plainPart = Mid(plainPart, 6)
62:                             End If
63:                             newFilter = newFilter & ComputeFilterPart(BalanceParenthesis(plainPart), idField, 77 + (mc * 2))
64:                         Else
65:                             newFilter = newFilter & plainPart
66:                         End If
67:                         newFilter = newFilter & " " & exclParts(1, mc) & " " & ComputeFilterPart(BalanceParenthesis(exclParts(0, mc)), idField, 77 + (mc * 2) + 1, True)
68:                         i = CInt(exclParts(3, mc)) + 1
69:                     End If
70:                 Next
71:                 plainPart = Trim(Mid(pFilter, i))
72:                 If Len(plainPart) > 4 Then
73:                     If Left(plainPart, 4) = "AND " Then
74:                         newFilter = newFilter & " AND "
75:                         plainPart = Mid(plainPart, 5)
76:                     ElseIf Left(plainPart, 6) = ") AND " Then
77:                         newFilter = newFilter & " AND "
78:                         plainPart = Mid(plainPart, 7)
79:                     ElseIf Left(plainPart, 3) = "OR " Then
80:                         newFilter = newFilter & " OR "
81:                         plainPart = Mid(plainPart, 4)
82:                     ElseIf Left(plainPart, 5) = ") OR " Then
83:                         newFilter = newFilter & " OR "
84:                         plainPart = Mid(plainPart, 6)
85:                     End If
86:                     newFilter = newFilter & ComputeFilterPart(BalanceParenthesis(plainPart), idField, 77 + (mc * 2))
87:                 Else
88:                     newFilter = newFilter & plainPart
89:                 End If
90:                 pFilter = BalanceParenthesis(newFilter)
91:             Else
92:                 pFilter = ComputeFilterPart(pFilter, idField, 77)
93:             End If
94:         End If

95:     Else
96:         evaluator = New CacheEvaluator
97:         evaluator.ParseExpression(pFilter, False, False)
98:         pFilter = evaluator.MakeExpression()
99:     End If

100:    If Left(_query, 18) = "SELECT QB.DealDate" Then
101:        If Left(pFilter, 7) = "ID IN (" Then
                ' aggiornamento filtro per utilizzo query con coinvolgimento in booking
102:            pFilter = If(InStr(_query, "BBookingRow QR", CompareMethod.Text) <> 0, "QR.", "A12.") & pFilter
103:        ElseIf Left(pFilter, 9) = "A.ID IN (" Then
                ' aggiornamento filtro per utilizzo query con coinvolgimento in booking
104:            pFilter = If(InStr(_query, "BBookingRow QR", CompareMethod.Text) <> 0, "QR.", "A12.") & Mid(pFilter, 3)
105:        End If
106:    ElseIf Left(_query, 17) = "SELECT UT.* FROM " AndAlso Left(pFilter, 9) = "A.ID IN (" Then
            ' aggiornamento filtro per utilizzo query determinata da filtro su UTE
107:        pFilter = "UT." & Mid(pFilter, 3)
108:    End If

109:    If InStr(1, _order, ".", CompareMethod.Binary) <> 0 OrElse (writeAccessFrom AndAlso Len(_order) > 0) Then

            ' Lets the sort use fields of other tables. The base table gets alias A, or keeps UT,
            ' QR or A12 in the special queries. ParseExpression works on the parsed sort tokens
            ' against _query and SOuterJoin, the sort is regenerated, and an ID tiebreaker is
            ' appended: "X desc" becomes "X desc, A.ID desc", and an empty sort becomes "A.ID".
            If Not _isISAFObject Then

                ' Join conditions returned by ParseExpression for the sort; they are put in front
                ' of the filter, joined to it by AND.
                Dim SOuterJoin As String
                ' Alias the special queries already give their base table; when empty, A is used
                ' for the star, the ID tiebreaker and the filter.
                Dim InnerTable As String
                ' The WHERE clause cut off a "SELECT QB.DealDate" query so further tables can
                ' follow its FROM list; it is appended back once ParseExpression has run.
                Dim parsInnerTable As String

110:            SOuterJoin = ""
111:            InnerTable = ""
112:            parsInnerTable = ""

113:            If Right(_query, 2) = " A" Then
114:                _query = _query & ","
115:            ElseIf Left(_query, 17) = "SELECT UT.* FROM " Then
116:                _query = _query & ","
117:                InnerTable = "UT"
118:            ElseIf Left(_query, 18) = "SELECT QB.DealDate" Then
119:                parsInnerTable = " " & Mid(_query, InStr(_query, "WHERE ", CompareMethod.Text))
120:                _query = Left(_query, InStr(_query, "WHERE ", CompareMethod.Text) - 1) & ","
121:                InnerTable = If(InStr(_query, "BBookingRow QR", CompareMethod.Text) <> 0, "QR", "A12")
122:            Else
123:                _query = _query & " A,"
124:            End If

125:            evaluator = New CacheEvaluator
126:            evaluator.ParseExpression(_order, False, False)
127:            tokens = evaluator.ParseResult

128:            ParseExpression(tokens, _query, SOuterJoin, True, "", InnerTable, False)

                ' costruisce query
129:            _query = _query & parsInnerTable

130:            mc = InStr(1, _query, "*", CompareMethod.Binary)
131:            If mc > 0 AndAlso InnerTable = "" Then
132:                _query = Left(_query, mc - 1) & "A." & Mid(_query, mc)
133:            End If

134:            _order = evaluator.MakeExpression()

135:            If Not _order Like "*" & If(InnerTable = "", "A", InnerTable) & ".ID" AndAlso Not _order Like "*" & If(InnerTable = "", "A", InnerTable) & ".ID desc" Then
136:                _order = _order & If(Len(_order) <> 0, ", ", "") & If(InnerTable = "", "A", InnerTable) & ".ID" & If(Right(_order, 5) = " desc", " desc", "")
137:            End If

138:            If Len(pFilter) > 0 AndAlso InnerTable = "" Then
139:                If isAliasQuery Then
140:                    pFilter = Replace(pFilter, _tableName & ".", "A.", , , CompareMethod.Text)
141:                ElseIf InStr(1, pFilter, ".", CompareMethod.Binary) = 0 Then
142:                    evaluator = New CacheEvaluator
143:                    evaluator.ParseExpression(pFilter, False, False)
144:                    tokens = evaluator.ParseResult

145:                    strTemp = _query
146:                    ParseExpression(tokens, strTemp, x1, True, "", "", False)
147:                    pFilter = evaluator.MakeExpression()
148:                End If
149:                pFilter = SOuterJoin & If(Len(pFilter) = 0, "", " AND (" & pFilter & ")")
150:                If Left(pFilter, 5) = " AND " Then
151:                    pFilter = Mid(pFilter, 6)
152:                End If
153:            End If

154:        End If

        End If

155:    MakeFilter = pFilter
        ' Keeps the normal path from falling into the error handler.
        Exit Function

' SAFObject_Err chooses between retrying the failing statement, continuing after it, or leaving
' the function with an empty filter.
ErrSection:
156:    Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> MakeFilter", Erl)
            Case SAFSQLConnect.ErrorResumeEnum.Resume
157:            Resume
            Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
158:            Resume Next
159:    End Select
160:    MakeFilter = ""

    End Function

    ''' <summary>
    ''' Wraps one filter segment as "[A.]idField [NOT] IN (SELECT AFn.ID FROM ... WHERE ...)". Brace
    ''' blocks and aggregate calls are first hidden as quoted literals so CacheEvaluator parses them
    ''' as strings. ParseExpression then fills OQ, the FROM list, and x3, the leading conditions,
    ''' using the "F"+alias prefix. Finally aggregate literals become the field's LinkQuery and
    ''' brace blocks are restored. Different pAlias values keep sibling subqueries from sharing
    ''' alias names.
    ''' </summary>
    Private Function ComputeFilterPart(ByVal pFilterPart As String, ByVal pIDFieldName As String, ByVal pAlias As Integer, Optional ByVal pNot As Boolean = False) As String

        Dim SubS As String
        Dim x1 As Integer
        Dim x2 As Integer
        Dim k As Integer
        Dim SubStr() As String
        Dim evaluator As CacheEvaluator
        Dim k1 As Integer
        Dim OQ As String
        Dim tcol As List(Of EvalToken)
        Dim x3 As String = ""

        ' Text in braces is swapped for a quoted placeholder '<<<{k}>>>' so CacheEvaluator reads
        ' it as a string literal. The last block puts each one back in the same k order, with
        ' the table name rewritten to the AF alias and the outer braces removed.
        If InWhereStr(pFilterPart, "{", 1) Then
            k = 0
            x1 = InWhereStr(pFilterPart, "{", 1)
            Do
                ' A block ends at the first "}" after its opening brace.
                x2 = InWhereStr(pFilterPart, "}", x1)
                ReDim Preserve SubStr(k)
                SubStr(k) = Mid(pFilterPart, x1, x2 - x1 + 1)
                ' With k=0, "{T.F=1}" becomes "'<<<{0}>>>'", and the original text is kept in
                ' SubStr(0).
                pFilterPart = Left(pFilterPart, x1 - 1) & "'<<<{" & k & "}>>>'" & Mid(pFilterPart, x2 + 1)
                ' The next search starts at the last placeholder, so braces already replaced are
                ' not found again.
                x1 = InWhereStr(pFilterPart, "{", InStrRev(pFilterPart, "}>>>'", , CompareMethod.Text))
                k = k + 1
            Loop While x1 > 0
        End If


        ' Each aggregate call, up to the first ")" after it, becomes a '<<<...>>>' literal. The
        ' InParseAggrStr block swaps it for the LinkQuery of the field named by that text.
        If InAggrStr(pFilterPart, 1) Then
            x1 = InAggrStr(pFilterPart, 1)
            Do
                x2 = InWhereStr(pFilterPart, ")", x1)
                SubS = Mid(pFilterPart, x1, x2 - x1 + 1)
                ' Trimmed aggregate text is wrapped in the same quote-and-marker form, so it
                ' survives parsing as a string literal.
                pFilterPart = Left(pFilterPart, x1 - 1) & "'<<<" & Trim(SubS) & ">>>'" & Mid(pFilterPart, x2 + 1)
                x1 = InAggrStr(pFilterPart, x2)
            Loop While x1 > 0
        End If

        ' The subquery's own table gets alias AF plus pAlias, so AF77 for the first segment
        ' MakeFilter builds.
        OQ = _tableName & " AF" & pAlias & ","

        evaluator = New CacheEvaluator()
        evaluator.ParseExpression(pFilterPart, False, False)
        tcol = evaluator.ParseResult

        ParseExpression(tcol, OQ, x3, True, "F" & pAlias, "", False)

        ' The regenerated segment is wrapped in parentheses, so its OR terms cannot bind with the
        ' conditions ParseExpression put before it.
        x3 = x3 & If(Len(x3) = 0, "", " AND ") & "(" & evaluator.MakeExpression() & ")"

        If InParseAggrStr(pFilterPart, 1) Then
            x1 = InParseAggrStr(x3, 1)
            Do
                k1 = InStr(x1, x3, ")>>>'", CompareMethod.Text)
                ' Takes the text after "'<<<" up to and including the aggregate's ")", which
                ' FieldIndex looks up as a field name; Mid(x3, k1 + 5) then skips the five
                ' characters ")>>>'".
                SubS = Mid(x3, x1 + 4, k1 - x1 - 3)
                k = FieldIndex(SubS)
                x3 = Left(x3, x1 - 1) & _fieldsColl(k).LinkQuery & Mid(x3, k1 + 5)
                x1 = InParseAggrStr(x3, k1)
            Loop While x1 > 0
            ' Without " A" in the FROM list it is appended so LinkQuery references to A resolve;
            ' otherwise " A." references in the conditions are redirected to this subquery's
            ' alias.
            If InWhereStr(OQ, " A", 1) = 0 Then
                OQ = OQ & " A"
            Else
                x3 = Replace(x3, " A.", " AF" & pAlias & ".", , , CompareMethod.Text)
            End If
        End If


        If InStr(pFilterPart, "'<<<{", CompareMethod.Text) Then
            k = 0
            x1 = InStr(x3, "'<<<{", CompareMethod.Text)
            Do
                k1 = InStr(x1, x3, "}>>>'", CompareMethod.Text)
                SubS = SubStr(k)
                SubS = Replace(SubS, _tableName & ".", "AF" & pAlias & ".", , , CompareMethod.Text)
                ' Mid(SubS, 2, Len(SubS) - 2) drops the outer braces, so with table T and alias 77
                ' the block "{T.F=1}" returns as "AF77.F=1".
                x3 = Left(x3, x1 - 1) & Mid(SubS, 2, Len(SubS) - 2) & Mid(x3, k1 + 5)
                x1 = InStr(k1, x3, "'<<<{", CompareMethod.Text)
                k = k + 1
            Loop While x1 > 0
        End If

        ' The leading "A." matches the alias MakeFilter gives the base table when the sort has a
        ' dotted field. NOLOCK is added only when OQ has no JOIN, no NOLOCK hint already, and at
        ' most one " FROM ", since the first and last positions then match, both being 0 when
        ' absent.
        ComputeFilterPart = If(InStr(1, _order, ".", CompareMethod.Binary) <> 0, "A.", "") &
            pIDFieldName &
            If(pNot, " NOT", "") &
            " IN (SELECT AF" &
            pAlias &
            ".ID FROM " &
            OQ &
            If(_useNoLock AndAlso
                InStr(OQ, " JOIN ", CompareMethod.Text) = 0 AndAlso
                InStr(1, OQ, " WITH (NOLOCK", CompareMethod.Binary) = 0 AndAlso
                InStr(OQ, " FROM ", CompareMethod.Text) = InStrRev(OQ, " FROM ", , CompareMethod.Text), " WITH (NOLOCK)",
                "") &
            " WHERE " &
            x3 &
            ")"

    End Function

    ''' <summary>
    ''' "Field-&gt;REFTYPE" creates the type named in the current record's REFTYPE field, or a
    ''' generic ISAFObject when no record is current. Text in parentheses is taken as a subquery and
    ''' gives a generic object that reads "SELECT * FROM (...) Q". Any other value is passed to
    ''' NewObject as a type name.
    ''' </summary>
    Private Function CreateSAFObject(ByVal pObjType As String) As ISAFObject

        Dim new_obj As ISAFObject


        If pObjType = "Field->REFTYPE" Then
            If _rec.BOF OrElse _rec.EOF Then
                CreateSAFObject = _safConnect.Parent.NewObject("ISAFObject")
            Else
                CreateSAFObject = _safConnect.Parent.NewObject(Convert.ToString(Field("REFTYPE")))
            End If
        ElseIf Left(pObjType, 1) = "(" AndAlso Right(pObjType, 1) = ")" Then
            new_obj = _safConnect.Parent.NewObject("ISAFObject")
            new_obj.Query = "SELECT * FROM " & pObjType & " Q"
            CreateSAFObject = new_obj
        Else
            CreateSAFObject = _safConnect.Parent.NewObject(pObjType)
        End If
    End Function


    ''' <summary>
    ''' Reads the ID from the column in _idField. If that fails, it picks the first column (quick
    ''' read or generic object) or "ID", stores it in _idField so later calls use it directly, and
    ''' reads again.
    ''' </summary>
    Private Function GetID() As Integer
        'ID as index field

        On Error Resume Next
1:      GetID = CInt(_rec.FieldValue(_idField))

2:      If Err.Number Then

            ' From here a second failure reaches the caller instead of being suppressed.
            On Error GoTo 0

3:          If UseQuickRead OrElse _isISAFObject Then
4:              _idField = _rec.FieldName(0)
5:          Else
6:              _idField = "ID"
7:          End If

8:          GetID = CInt(_rec.FieldValue(_idField))
9:      End If

10:
    End Function

    ''' <summary>
    ''' FType SAF_OBJECT means Value names a field of the current record, with "IDREF" read as "ID".
    ''' Other types return Value unchanged.
    ''' </summary>
    Private Function GetPropertyValue(ByVal pProp As ISAFProperty) As String
        Select Case pProp.FType
            Case SAFDataType.SAF_OBJECT
                GetPropertyValue = Convert.ToString(Field(If(pProp.Value = "IDREF", "ID", pProp.Value)))
            Case Else
                GetPropertyValue = pProp.Value
        End Select
    End Function

    ''' <summary>
    ''' Stages a pending write in one of two dictionaries, chosen by the field's GDocument attribute
    ''' and created on first use. Keys ignore case, so "Name" and "NAME" share one entry, and a
    ''' later value for a field replaces the earlier one.
    ''' </summary>
    Private Sub WriteField(ByVal index As String, ByVal value As Object)
        Dim dct As Dictionary(Of String, Object)
        Dim fld As ISAFField = GetField(index)
        If CBool(fld.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.ISAFFAGDocument)) Then
            If _updateGDocument Is Nothing Then
                _updateGDocument = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            End If
            dct = _updateGDocument
        Else
            If (_updates Is Nothing) Then
                _updates = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            End If
            dct = _updates
        End If

        If (dct.ContainsKey(index)) Then
            dct(index) = value
        Else
            dct.Add(index, value)
        End If
        fld = Nothing
    End Sub

    ''' <summary>
    ''' Returns Nothing for an unknown field name; otherwise builds the parameter with the field's
    ''' own type through FillParameter.
    ''' </summary>
    Private Function GetParameter(ByVal index As String, ByVal value As Object) As Parameter
        Dim fld As ISAFField = GetField(index)
        If fld Is Nothing Then
            GetParameter = Nothing
            Exit Function
        End If
        GetParameter = FillParameter(index, fld.FType, value)

    End Function

End Class
