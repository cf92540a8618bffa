' Rewrites a parsed expression's token list in place into SQL for the object's table, and builds
' the FROM and WHERE text it needs. Dotted field paths are followed hop by hop through each
' field's linked object. Each new hop gets an alias (B, C, ...), its table is added to pFrom and
' its key equality to pWhere. When pOrder is set, the hops are instead chained as LEFT JOINs onto
' the incoming FROM text, which then replaces pFrom while pWhere is emptied. Undotted names get
' the A prefix, and IDs compared with 0 become IS NULL tests. In order mode with pUse1NSubQueries,
' links flagged laSharedID become EXISTS or IN subqueries.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class SAFSQLObjImpl
    Implements ISAFObject, IDisposable

    ''' <summary>
    ''' pRes is edited in place: token values are rewritten, and tokens are inserted or removed.
    ''' pFrom and pWhere are extended and returned. At the end the last character of pFrom is
    ''' dropped, which is the comma after the last added table; if no table was added, that
    ''' character belongs to the incoming text. pLetterSuffix is appended to every alias written.
    ''' pStartAlias only replaces A as the alias that the first hop joins from; undotted names still
    ''' get A.
    ''' </summary>
    Private Sub ParseExpression(ByRef pRes As List(Of EvalToken), ByRef pFrom As String, ByRef pWhere As String, Optional pOrder As Boolean = False, Optional pLetterSuffix As String = "", Optional pStartAlias As String = "", Optional pUse1NSubQueries As Boolean = False)
        ' Reused: first the character position while scanning for dots, then the 1-based hop
        ' number in both For loops, used as the key into dictDots.
        Dim nPos As Integer
        ' Counts the aliases handed out in this call; label 93 turns the count into a name. For
        ' example, 0 gives B, 24 gives Z, 25 gives AB (ChrW(64+1) then ChrW(66+0)), 26 gives AC
        ' and 50 gives BB. The single letter A is never produced. A reused alias does not advance
        ' the count.
        Dim nAliasCount As Integer
        ' Set for a hop whose field has laSharedID, but only when pUse1NSubQueries and pOrder are
        ' both on. It stays set for the later hops of the same path and is reset only when the
        ' next field token starts. While it is set, the hop's alias is not stored in dictAliases,
        ' and its tables go to strSubFrom rather than strOrderFrom. Also while it is set, a value
        ' token that ends the list, or that is neither followed by a list separator nor preceded
        ' by BETWEEN, gets a CloseParenthesis token inserted after it.
        Dim bSubQuery As Boolean
        ' 1-based start of the current path segment, moved to one past each dot.
        Dim nStart As Integer
        ' First the number of dots found so far. Later it is reused for the position of the last
        ' '=' in pWhere, and then for the position of the previous alias's entry in pFrom.
        Dim nFound As Integer
        ' Subquery FROM text: the first table as 'table alias', and each later one as ' LEFT JOIN
        ' table alias ON condition '.
        Dim strSubFrom As String
        ' The first subquery hop's columns are kept here and in strSubRight instead of becoming a
        ' join condition. This one holds the linking column on the outer alias; strSubRight holds
        ' the key on the first subquery table. They produce 'left IN (SELECT right FROM ... WHERE
        ' col' or 'EXISTS (SELECT * FROM ... WHERE left=right)'.
        Dim strSubLeft As String
        Dim strSubRight As String
        ' Object whose Fields resolve the current segment. It starts as the parent and is replaced
        ' by the cached linked object before each later hop.
        Dim pObj As ISAFObject
        ' The text before the path's last dot is the alias key. The text from the dot on is the
        ' column, so alias C with 'ORDER.CUSTOMER.NAME' gives 'C.NAME'.
        Dim nLastDot As Integer
        ' Maps the dot number to its position in strExpr; for 'ORDER.CUSTOMER.NAME' it holds 1→6
        ' and 2→15. Each dot is one hop, and the segment before dot n names the linked field of
        ' hop n.
        Dim dictDots As Dictionary(Of Integer, Integer)
        Dim nDot As Integer
        ' Current token. In the = / <> branch it is pointed at the preceding token or at a new NOT
        ' token, and it may later hold a new CloseParenthesis token, so it is not always
        ' pRes(nIndex).
        Dim pToken As EvalToken
        ' The token after a date field; only LIKE there causes the column to be wrapped in
        ' CONVERT(nvarchar, ..., 104).
        Dim pNextToken As EvalToken
        ' Walk position in pRes, which changes during the walk. A FieldIndicator moves it on once,
        ' so the string after it is retyped as a field name and then stepped over without a
        ' prefix. The loop ends when nIndex reaches the last token, and an empty pRes skips the
        ' body.
        Dim nIndex As Integer = 0
        ' Field of the current segment. Its LinkObject, LinkProperty and LinkAttributes choose the
        ' joined table, the join columns and the subquery case.
        Dim pField As ISAFField
        ' Set from the LinkProperty name of a 'FIELD[TABLE]' segment and passed to LinkOBName. It
        ' replaces the target column in join conditions when the link property's name is ID or
        ' IDREF. It is set only on that path and is not cleared between tokens.
        Dim strLinkName As String = ""
        ' Uppercased field text. If a path ends in '.ID' and the last link value is not ID or
        ' IDREF, the last hop is dropped. 'ORDER.CUSTOMER.ID' becomes 'ORDER.' plus CUSTOMER's
        ' link value, e.g. 'ORDER.CUSTNO', and the one-dot 'CUSTOMER.ID' becomes the plain name,
        ' later written 'A.CUSTNO'. '[NEW_ALIAS]' stays in the key text, so that hop gets its own
        ' alias.
        Dim strExpr As String
        ' Order-mode FROM text, started from the incoming pFrom. Each new hop cuts its last
        ' character and appends ' LEFT JOIN table alias ON ' and then the condition. For example,
        ' 'T A,' becomes 'T A LEFT JOIN T2 B ON A.CUSTNO=B.CUSTNO '.
        Dim strOrderFrom As String
        ' True when LinkOBName returns a different table for the accessed property than for the
        ' bare link. In addition, either the link property's own name must give that same table,
        ' or the link is ID or IDREF; otherwise the hop falls back to the bare table.
        Dim bLinkedProperty As Boolean
        Dim strTable As String
        ' Holds LinkOBName results compared with strTable, then the dictLinkTables entry stored
        ' for the prefix.
        Dim strCheck As String
        ' Maps a path prefix to '[table](alias)' pairs, e.g. '[T1](B)[T2](C)'. A listed table
        ' reuses its alias; a new one is appended and also registered in dictAliases under prefix
        ' & '[alias]'. A prefix found here makes the lookup jump back to label 73, or to label 51
        ' for the whole path, because the table depends on the next segment.
        Dim dictLinkTables As Dictionary(Of String, String)
        ' Used when = or <> has a numeric 0 on its right. It also needs a field token before it,
        ' at position 1 or later, whose text after the first dot starts with ID. The operator then
        ' becomes IS, the 0 becomes NULL, and for <> a NOT token is inserted, so 'A.IDCUST <> 0'
        ' becomes 'A.IDCUST IS NOT NULL'.
        Dim bNegate As Boolean
        ' Base of every path and of the date-field lookup. Its IgnoreMissingFields is on during
        ' the walk and off afterwards.
        Dim pParentObj As ISAFObject
        ' Maps a path prefix to its alias, so later tokens reuse the joins. After
        ' 'ORDER.CUSTOMER.NAME', 'ORDER.CUSTOMER.CITY' adds nothing and becomes 'C.CITY'. Subquery
        ' hops are not stored, and a bypassed hop's entry is removed.
        Dim dictAliases As Dictionary(Of String, String)
        Dim strAlias As String = ""
        ' Alias the hop joins from: pStartAlias or A first, then the previous hop's alias. Outside
        ' order mode, pWhere may end with '=prev.col AND ', where col is the column this hop
        ' leaves from. If prev is also not yet in dictUsedAliases, that table is bypassed:
        ' 'A.X=B.Y AND ' becomes 'A.X=C.Z AND '. If no 'B.' remains in pWhere, B's entry is then
        ' cut from pFrom.
        Dim strPrevAlias As String
        ' Parent field for a plain name. Only a DateTime field followed by LIKE is wrapped.
        Dim pDateField As ISAFField
        ' Value is the column on the previous alias. Name is the column on the new alias, except
        ' that strLinkName is used when Name is ID or IDREF.
        Dim pLinkProp As ISAFProperty

        ' The numeric labels let Erl name the failing statement. Three short stretches below
        ' switch to Resume Next and back.
        On Error GoTo ErrorHandler
1:          strOrderFrom = pFrom
2:          pParentObj = _parent
3:          pParentObj.Fields.Attributes(ISAFFieldsAttributeEnum.IgnoreMissingFields) = True
4:          dictAliases = New Dictionary(Of String, String)
5:          dictLinkTables = New Dictionary(Of String, String)
6:          Dim dictUsedAliases As New Dictionary(Of String, Boolean)
7:          Do While nIndex < pRes.Count
8:              pToken = pRes(nIndex)
9:              If pToken.ObjType = EvalObjEnum.FieldName Then
10:                 bSubQuery = False
11:                 strSubFrom = ""
12:                 strSubLeft = ""
13:                 strSubRight = ""
14:                 strExpr = UCase(Convert.ToString(pToken.ObjVal))
15:                 If InStr(1, Convert.ToString(pToken.ObjVal), ".", CompareMethod.Binary) <> 0 AndAlso Left(Convert.ToString(pToken.ObjVal), 1) <> "[" Then
16:                     dictDots = New Dictionary(Of Integer, Integer)
17:                     nPos = 0
18:                     nFound = 0
19:                     Do
20:                         nStart = nPos + 1
21:                         nPos = InStr(nStart, strExpr, ".", CompareMethod.Binary)
22:                         If nPos > 0 Then
23:                             nFound = nFound + 1
24:                             dictDots.Add(nFound, nPos)
25:                         End If
26:                     Loop While nPos > 0
27:                     If Right(strExpr, 3) = ".ID" Then
28:                         pObj = pParentObj
29:                         nStart = 1
30:                         For nPos = 1 To dictDots.Count
31:                             strTable = Mid(strExpr, nStart, dictDots(nPos) - nStart)
32:                             pField = pObj.Fields.Item(strTable)
33:                             If nPos < dictDots.Count Then
34:                                 pObj = _safSQLConn.CachedISAFObject(_safSQLConn.LinkOBName(Me, pField.LinkObject, "", ""))
35:                                 nStart = dictDots(nPos) + 1
36:                             Else
37:                                 If pField.LinkProperty.Value <> "ID" AndAlso pField.LinkProperty.Value <> "IDREF" Then
38:                                     If nPos > 1 Then
39:                                         strExpr = Left(strExpr, dictDots(nPos - 1)) & pField.LinkProperty.Value
40:                                         dictDots.Remove(nPos)
41:                                     Else
42:                                         pToken.ObjVal = pField.LinkProperty.Value
43:                                         GoTo 222
44:                                     End If
45:                                 End If
46:                             End If
47:                         Next
48:                     End If
49:                     nLastDot = dictDots(dictDots.Count)
50:                     If Not dictAliases.ContainsKey(Left(strExpr, nLastDot - 1)) Then
51:                         pObj = pParentObj
52:                         nStart = 1
53:                         strPrevAlias = If(pStartAlias = "", "A", pStartAlias)
54:                         For nPos = 1 To dictDots.Count
55:                             nDot = dictDots(nPos)
56:                             strTable = Mid(strExpr, nStart, nDot - nStart)
57:                             If InStr(1, strTable, "[", CompareMethod.Binary) <> 0 Then
58:                                 If InStr(1, strTable, "[NEW_ALIAS]", CompareMethod.Binary) <> 0 Then
59:                                     strTable = Left(strTable, InStr(1, strTable, "[", CompareMethod.Binary) - 1)
60:                                 Else
61:                                     pField = pObj.Fields.Item(Left(strTable, InStr(1, strTable, "[", CompareMethod.Binary) - 1))
62:                                     strLinkName = pField.LinkProperty.Name
63:                                     strTable = Mid(strTable, InStr(1, strTable, "[", CompareMethod.Binary) + 1)
64:                                     If Right(strTable, 1) = "]" Then
65:                                         strTable = Left(strTable, Len(strTable) - 1)
66:                                     End If
67:                                     bLinkedProperty = False
68:                                     GoTo 90
69:                                 End If
70:                             End If
71:                             pField = pObj.Fields.Item(strTable)
72:                             If Not dictAliases.ContainsKey(Left(strExpr, nDot - 1)) Then
73:                                 If nPos = dictDots.Count Then
74:                                     strTable = _safSQLConn.LinkOBName(Me, pField.LinkObject, Mid(strExpr, nDot + 1), strLinkName)
75:                                 Else
76:                                     strTable = _safSQLConn.LinkOBName(Me, pField.LinkObject, Mid(strExpr, nDot + 1, dictDots(nPos + 1) - nDot - 1), strLinkName)
77:                                 End If
78:                                 bLinkedProperty = False
79:                                 strCheck = _safSQLConn.LinkOBName(Me, pField.LinkObject, "", "")
80:                                 If strTable <> strCheck Then
81:                                     bLinkedProperty = True
82:                                     strCheck = _safSQLConn.LinkOBName(Me, pField.LinkObject, pField.LinkProperty.Name, "")
83:                                     If strTable <> strCheck Then
84:                                         If pField.LinkProperty.Name <> "ID" AndAlso pField.LinkProperty.Name <> "IDREF" Then
85:                                             strTable = _safSQLConn.LinkOBName(Me, pField.LinkObject, "", "")
86:                                             bLinkedProperty = False
87:                                         End If
88:                                     End If
89:                                 End If
90:                                 If pUse1NSubQueries AndAlso pOrder AndAlso (pField.LinkAttributes And LinkAttributeEnum.laSharedID) = LinkAttributeEnum.laSharedID Then
91:                                     bSubQuery = True
92:                                 End If
93:                                 strAlias = If(nAliasCount \ 25 > 0, ChrW(64 + nAliasCount \ 25), "") & ChrW(66 + nAliasCount Mod 25)
94:                                 If bLinkedProperty Then
95:                                     If dictLinkTables.ContainsKey(Left(strExpr, nDot - 1)) Then
96:                                         strCheck = dictLinkTables(Left(strExpr, nDot - 1))
97:                                         If InStr(strCheck, "[" & strTable & "]") <> 0 Then
98:                                             strAlias = Mid(strCheck, InStr(InStr(strCheck, "[" & strTable & "]"), strCheck, "](") + 2)
                                            ' After the Mid, strAlias runs from the alias on, e.g.
                                            ' 'C)[T3](D)'; cutting before the first ')' leaves
                                            ' 'C'.
                                            strAlias = Left(strAlias, InStr(strAlias, ")") - 1)
99:                                             GoTo 167
100:                                        Else
101:                                            dictLinkTables.Remove(Left(strExpr, nDot - 1))
102:                                            dictLinkTables.Add(Left(strExpr, nDot - 1), strCheck & "[" & strTable & "](" & strAlias & ")")
103:                                            dictAliases.Add(Left(strExpr, nDot - 1) & "[" & strAlias & "]", strAlias)
104:                                            nAliasCount = nAliasCount + 1
105:                                        End If
106:                                    Else
107:                                        dictLinkTables.Add(Left(strExpr, nDot - 1), "[" & strTable & "](" & strAlias & ")")
108:                                        dictAliases.Add(Left(strExpr, nDot - 1), strAlias)
109:                                        nAliasCount = nAliasCount + 1
110:                                    End If
111:                                Else
112:                                    If Not bSubQuery Then
113:                                        dictAliases.Add(Left(strExpr, nDot - 1), strAlias)
114:                                    End If
115:                                    nAliasCount = nAliasCount + 1
116:                                End If
117:                                pFrom = pFrom & strTable & " " & strAlias & pLetterSuffix & ","
118:                                If pOrder Then
119:                                    If bSubQuery Then
120:                                        If strSubLeft = "" Then
121:                                            strSubFrom = strSubFrom & strTable & " " & strAlias & pLetterSuffix
122:                                        Else
123:                                            strSubFrom = strSubFrom & " LEFT JOIN " & strTable & " " & strAlias & pLetterSuffix & " ON "
124:                                        End If
125:                                    Else
126:                                        strOrderFrom = Left(strOrderFrom, Len(strOrderFrom) - 1) & " LEFT JOIN " & strTable & " " & strAlias & pLetterSuffix & " ON "
127:                                    End If
128:                                End If
129:                                pLinkProp = pField.LinkProperty
130:                                nFound = InStrRev(pWhere, "=", -1, CompareMethod.Binary)
131:                                If nFound > 0 AndAlso Not pOrder Then
132:                                    If Mid(pWhere, nFound) = "=" & strPrevAlias & pLetterSuffix & "." & pLinkProp.Value & " AND " Then
133:                                        If Not dictUsedAliases.ContainsKey(strPrevAlias) Then
134:                                            pWhere = Left(pWhere, nFound) & strAlias & pLetterSuffix & "." & If(pLinkProp.Name = "ID" OrElse pLinkProp.Name = "IDREF", strLinkName, pLinkProp.Name) & " AND "
135:                                            If InStr(1, pWhere, strPrevAlias & pLetterSuffix & ".", CompareMethod.Binary) = 0 Then
136:                                                nFound = InStrRev(pFrom, strPrevAlias & pLetterSuffix & ",", -1, CompareMethod.Binary)
137:                                                pFrom = Left(pFrom, InStrRev(pFrom, ",", nFound, CompareMethod.Binary)) & Mid(pFrom, InStr(nFound, pFrom, ",", CompareMethod.Binary) + 1)
138:                                                dictAliases.Remove(Left(strExpr, dictDots(nPos - 1) - 1))
139:                                            End If
140:                                        Else
141:                                            GoTo 147
142:                                        End If
143:                                    Else
144:                                        GoTo 147
145:                                    End If
146:                                Else
147:                                    pWhere = pWhere & strPrevAlias & pLetterSuffix & "." & pLinkProp.Value & "=" & strAlias & pLetterSuffix & "." & If(pLinkProp.Name = "ID" OrElse pLinkProp.Name = "IDREF", strLinkName, pLinkProp.Name) & " AND "
148:                                End If
149:                                If pOrder Then
150:                                    If bSubQuery Then
151:                                        If strSubLeft = "" Then
152:                                            strSubLeft = strPrevAlias & pLetterSuffix & "." & pLinkProp.Value
153:                                            strSubRight = strAlias & pLetterSuffix & "." & If(pLinkProp.Name = "ID" OrElse pLinkProp.Name = "IDREF", strLinkName, pLinkProp.Name)
154:                                        Else
155:                                            strSubFrom = strSubFrom & strPrevAlias & pLetterSuffix & "." & pLinkProp.Value & "=" & strAlias & pLetterSuffix & "." & If(pLinkProp.Name = "ID" OrElse pLinkProp.Name = "IDREF", strLinkName, pLinkProp.Name) & " "
156:                                        End If
157:                                    Else
158:                                        strOrderFrom = strOrderFrom & strPrevAlias & pLetterSuffix & "." & pLinkProp.Value & "=" & strAlias & pLetterSuffix & "." & If(pLinkProp.Name = "ID" OrElse pLinkProp.Name = "IDREF", strLinkName, pLinkProp.Name) & " "
159:                                    End If
160:                                End If
161:                                pLinkProp = Nothing
162:                            Else
163:                                If dictLinkTables.ContainsKey(Left(strExpr, nDot - 1)) Then
164:                                    GoTo 73
165:                                End If
166:                                strAlias = dictAliases(Left(strExpr, nDot - 1))
167:                            End If
168:                            strPrevAlias = strAlias
169:                            If nPos < dictDots.Count Then
170:                                pObj = _safSQLConn.CachedISAFObject(_safSQLConn.LinkOBName(Me, pField.LinkObject, "", ""))
171:                            End If
172:                            nStart = nDot + 1
173:                        Next
174:                    Else
175:                        If dictLinkTables.ContainsKey(Left(strExpr, nLastDot - 1)) Then
176:                            GoTo 51
177:                        End If
178:                        strAlias = dictAliases(Left(strExpr, nLastDot - 1))
179:                    End If
180:                    If bSubQuery Then
181:                        If nIndex < pRes.Count - 1 Then
182:                            If pRes(nIndex + 1).ObjType = EvalObjEnum.OpIs AndAlso nIndex + 1 < pRes.Count - 1 Then
183:                                If pRes(nIndex + 2).ObjType <> EvalObjEnum.NullValue AndAlso pRes(nIndex + 2).ObjType <> EvalObjEnum.OpNot Then
184:                                    GoTo 196
185:                                End If
186:                                pToken.ObjVal = ""
187:                                If pRes(nIndex + 2).ObjType = EvalObjEnum.NullValue Then
188:                                    pToken.ObjVal = "NOT "
189:                                ElseIf pRes(nIndex + 2).ObjType = EvalObjEnum.OpNot AndAlso pRes(nIndex + 3).ObjType = EvalObjEnum.NullValue Then
190:                                    pRes.RemoveAt(nIndex + 3)
191:                                End If
192:                                pRes.RemoveAt(nIndex + 2)
193:                                pRes.RemoveAt(nIndex + 1)
194:                                pToken.ObjVal = Convert.ToString(pToken.ObjVal) & "EXISTS (SELECT * FROM " & strSubFrom & " WHERE " & strSubLeft & "=" & strSubRight & ")"
195:                            Else
196:                                pToken.ObjVal = strSubLeft
197:                                If pRes(nIndex + 1).ObjType = EvalObjEnum.OpNotEqual Then
198:                                    pRes(nIndex + 1).ObjType = EvalObjEnum.OpEqual
199:                                    pToken.ObjVal = Convert.ToString(pToken.ObjVal) & " NOT"
200:                                ElseIf pRes(nIndex + 1).ObjType = EvalObjEnum.OpNot AndAlso pRes(nIndex + 2).ObjType = EvalObjEnum.OpIn Then
201:                                    pRes.RemoveAt(nIndex + 1)
202:                                    pToken.ObjVal = Convert.ToString(pToken.ObjVal) & " NOT"
203:                                End If
204:                                pToken.ObjVal = Convert.ToString(pToken.ObjVal) & " IN (SELECT " & strSubRight & " FROM " & strSubFrom & " WHERE " & strAlias & pLetterSuffix & Mid(strExpr, nLastDot)
205:                            End If
206:                        End If
207:                    Else
208:                        pToken.ObjVal = strAlias & pLetterSuffix & Mid(strExpr, nLastDot)
209:                    End If
210:                    If Not dictUsedAliases.ContainsKey(strAlias) Then
211:                        dictUsedAliases.Add(strAlias, True)
212:                    End If
213:                    If nIndex < pRes.Count - 1 Then
                        ' Errors in the date-LIKE check are skipped here instead of reaching the
                        ' handler. Under Option Compare Text, the test for 'Date' also matches the
                        ' uppercased 'DATE'.
                        On Error Resume Next
214:                        If Right(strExpr, 4) = "Date" Then
215:                            pNextToken = pRes(nIndex + 1)
216:                            If pNextToken.ObjType = EvalObjEnum.OpLike Then
                                ' Only the column at the end is wrapped; a subquery's "IN (SELECT ... WHERE"
                                ' text stays in front of it.
217:                                pToken.ObjVal = Left(Convert.ToString(pToken.ObjVal), Len(Convert.ToString(pToken.ObjVal)) - Len(strAlias & pLetterSuffix & Mid(strExpr, nLastDot))) & "CONVERT(nvarchar, " & strAlias & pLetterSuffix & Mid(strExpr, nLastDot) & ", 104)"
218:                            End If
219:                        End If
                        ' The rest of the token again goes to the shared handler.
                        On Error GoTo ErrorHandler
220:                    End If
221:                Else
222:                    Select Case Convert.ToString(pToken.ObjVal).ToUpper()
                        ' Reached for undotted or bracketed names and for a one-dot '.ID' path. In
                        ' order mode DESC is rewritten with a leading space; otherwise it is left
                        ' as is.
                        Case "DESC"
223:                            If pOrder Then
224:                                pToken.ObjVal = " desc"
225:                            End If
                        ' These words pass through with no prefix and no date check.
                        Case "SELECT", "FROM", "WHERE", "<?>", "DAY", "CAST", "AS", "NVARCHAR"
                        ' 'NAME' becomes 'A.NAME', or 'Ax.NAME' with suffix x. Bracketed names
                        ' keep their text.
                        Case Else
227:                            If Left(Convert.ToString(pToken.ObjVal), 1) <> "[" Then
228:                                pToken.ObjVal = "A" & pLetterSuffix & "." & Convert.ToString(pToken.ObjVal)
229:                            End If
230:                            If nIndex < pRes.Count - 1 Then
                                ' Errors in the lookup and in the LIKE check are skipped instead
                                ' of going to the handler.
                                On Error Resume Next
                                ' Uses strExpr, the text before the prefix was added, so 'NAME'
                                ' rather than 'A.NAME'.
                                pDateField = pParentObj.Fields.Item(strExpr)
231:                                If pDateField IsNot Nothing AndAlso pDateField.FType = SAFDataType.DateTime Then
232:                                    pNextToken = pRes(nIndex + 1)
233:                                    If pNextToken.ObjType = EvalObjEnum.OpLike Then
234:                                        pToken.ObjVal = "CONVERT(nvarchar, " & Convert.ToString(pToken.ObjVal) & ", 104)"
235:                                    End If
236:                                End If
                                On Error GoTo ErrorHandler
237:                            End If
238:                    End Select
239:                End If
240:            ElseIf pToken.ObjType = EvalObjEnum.OpEqual OrElse pToken.ObjType = EvalObjEnum.OpNotEqual Then
241:                If nIndex < pRes.Count - 1 AndAlso nIndex > 1 Then
242:                    If pRes(nIndex + 1).ObjType = EvalObjEnum.NumericValue AndAlso Convert.ToString(pRes(nIndex + 1).ObjVal) = "0" Then
243:                        pToken = pRes(nIndex - 1)
244:                        If pToken.ObjType = EvalObjEnum.FieldName Then
245:                            If InStr(1, Convert.ToString(pToken.ObjVal), ".", CompareMethod.Binary) = 0 Then
246:                                strExpr = Convert.ToString(pToken.ObjVal)
247:                            Else
248:                                strExpr = Mid(Convert.ToString(pToken.ObjVal), InStr(1, Convert.ToString(pToken.ObjVal), ".", CompareMethod.Binary) + 1)
249:                            End If
250:                            If Left(strExpr, 2) = "ID" Then
251:                                bNegate = pRes(nIndex).ObjType = EvalObjEnum.OpNotEqual
252:                                pRes(nIndex).ObjType = EvalObjEnum.OpIs
253:                                pRes(nIndex + 1).ObjType = EvalObjEnum.NullValue
254:                                If bNegate Then
255:                                    pToken = New EvalToken()
256:                                    pToken.ObjType = EvalObjEnum.OpNot
257:                                    pRes.Insert(nIndex + 1, pToken)
258:                                End If
259:                            End If
260:                        End If
261:                    End If
262:                End If
263:            ElseIf pToken.ObjType = EvalObjEnum.FieldIndicator Then
264:                nIndex = nIndex + 1
265:                pToken = pRes(nIndex)
266:                If pToken.ObjType = EvalObjEnum.StringValue Then
267:                    pToken.ObjType = EvalObjEnum.FieldName
268:                End If
269:            End If
270:            If bSubQuery Then
271:                If pToken.ObjType = EvalObjEnum.NumericValue OrElse pToken.ObjType = EvalObjEnum.StringValue OrElse pToken.ObjType = EvalObjEnum.DateValue OrElse pToken.ObjType = EvalObjEnum.NullValue Then
272:                    If nIndex = pRes.Count - 1 Then
273:                        pToken = New EvalToken()
274:                        pToken.ObjType = EvalObjEnum.CloseParenthesis
275:                        pRes.Insert(nIndex + 1, pToken)
276:                    ElseIf pRes(nIndex + 1).ObjType <> EvalObjEnum.ListSeparator AndAlso pRes(nIndex - 1).ObjType <> EvalObjEnum.OpBetween Then
277:                        pToken = New EvalToken()
278:                        pToken.ObjType = EvalObjEnum.CloseParenthesis
279:                        pRes.Insert(nIndex + 1, pToken)
280:                    End If
281:                End If
282:            End If
283:            If nIndex >= pRes.Count - 1 Then
284:                Exit Do
285:            End If
286:            nIndex = nIndex + 1
287:        Loop
288:        pParentObj.Fields.Attributes(ISAFFieldsAttributeEnum.IgnoreMissingFields) = False
289:        pFrom = Left(pFrom, Len(pFrom) - 1)
290:        If Right(pWhere, 5) = " AND " Then
            ' Drops the ' AND ' after the last condition. In order mode pWhere is then cleared,
            ' since its conditions went into strOrderFrom. That text is trimmed of a trailing '
            ' AND' and a trailing comma before it replaces pFrom.
            pWhere = Left(pWhere, Len(pWhere) - 5)
291:        End If
292:        If pOrder Then
293:            strOrderFrom = Trim(strOrderFrom)
294:            If Right(strOrderFrom, 4) = " AND" Then
295:                strOrderFrom = Left(strOrderFrom, Len(strOrderFrom) - 4)
296:            End If
297:            If Right(strOrderFrom, 1) = "," Then
298:                strOrderFrom = Left(strOrderFrom, Len(strOrderFrom) - 1)
299:            End If
300:            pFrom = strOrderFrom
301:            pWhere = ""
302:        End If
303:        Exit Sub
' The context and the failing label are passed on, and the result decides how to continue. For any
' other result the sub ends here, and the trimming of pFrom and pWhere is then skipped.
' IgnoreMissingFields, set at label 3, is reset first, so the parent's fields report missing names
' again after the error.
ErrorHandler:
            ' Erl gives the last label passed, so a failure at labels 1 to 3 skips the reset. A
            ' failure on an unlabeled line reports the label above it.
            If Erl() > 3 Then pParentObj.Fields.Attributes(ISAFFieldsAttributeEnum.IgnoreMissingFields) = False
304:        Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> ParseExpression", Erl)
            ' Re-executes the statement that raised the error, with all variables as they were.
            Case SAFSQLConnect.ErrorResumeEnum.Resume
305:                Resume
            ' Continues after the failing statement; changes already made to pRes, pFrom and
            ' pWhere are kept.
            Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
306:                Resume Next
307:        End Select
    End Sub

End Class
