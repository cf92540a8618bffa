Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFSQLClient

Partial Public Class SAFSQLObjImpl
    Implements ISAFObject, IDisposable

    ''' <summary>
    ''' Holds the 1-based row position of the last Find and carries it into the next call. Next and
    ''' Previous step from it, and Last replaces it with the real row count. For example, 37 matches
    ''' make _findRow 37, and a following Previous asks for row 36.
    ''' </summary>
    Private _findRow As Integer

    ''' <summary>
    ''' Moves to the requested record pointer or error it does not exist
    ''' </summary>
    ''' Description:
    ''' Move the record pointer to the requested back or forward or error if the pointer does not exist. 
    ''' Multiple conditions may be supplied on the find using an AND operator. Finds on specific columns should be wrapped in single speech marks.
    ''' <code language="VBS">
    ''' ' Prints the address field for a company with an ID of 100
    ''' If oCompany.Find("'ID' = 100") Then
    '''    Response.Write(oCompany.Address)
    ''' EndIf
    ''' </code>
    ''' <param name="pFind" type="String">Find condition to use in the ACTIVE filter</param>
    ''' <param name="pDirection" type="SAFFindDirectionEnum">Direction to find from and to start from. Previous, Next, First, Last, FirstAndDoNotUseCurrent, LastAndDoNotUseCurrent</param>
    Public Function Find(ByVal pFind As String, Optional ByVal pDirection As SAFFindDirectionEnum = SAFFindDirectionEnum.First) As Boolean Implements ISAFObject.Find
        Dim x As Integer
        ' Saved copies of _activeFilter, _order and _query. These fields are rewritten only to
        ' build the query and are put back before the recordset is opened.
        Dim sActive As String = ""
        Dim tmpRec As IRecordset
        ' Example: if MakeQuery gives "SELECT * FROM T WHERE ..." and _findRow is 3, this becomes
        ' "SELECT TOP 3 WITH TIES ID FROM T WHERE ...", so only IDs come back. An existing TOP n is
        ' replaced with _findRow, and " ORDER BY ID" is added when there is no ORDER BY.
        Dim sNewQuery As String
        ' Taken from bit 8 of pDirection before pDirection is reduced to its low two bits. It only
        ' turns NOLOCK into FORCESEEK on SQL 2008 connections where the query has no LIKE '%
        ' pattern.
        Dim bNextPrev As Boolean
        Dim sOrder As String = ""
        Dim sPrevOrder As String
        Dim aOrderSplit As String()
        Dim sPrevQuery As String = ""
        Dim sNewSQL As String
        Dim bFound As Boolean
        Dim sTmpFilter As String = ""
        Dim nx As Integer
        Dim ni As Integer

        ' Find empties the pending update dictionaries and commits the SQL buffer before
        ' searching, so buffered changes are written and unsaved edits dropped. An empty _rec
        ' returns False at once. Without quick read, or when the third character of pFind is a
        ' space or "=", _rec is searched directly, and any error there falls through to the SQL
        ' path below.
        On Error Resume Next
1:      _isValid = True
2:      _updateGDocument = Nothing
3:      _updates = Nothing

4:      If _rec.BOF AndAlso _rec.EOF Then
5:          Return False
6:      End If
7:      _safSQLConn.SQLBufferCommit()


8:      bNextPrev = ((pDirection And 8) = 8)
9:      pDirection = pDirection And 3

10:     If pFind Like "* Like ' *'" Then
11:         pFind = Left(pFind, Len(pFind) - 3) & "*'"
12:     End If

13:     If Not UseQuickRead OrElse Mid(pFind, 3, 1) = " " OrElse Mid(pFind, 3, 1) = "=" Then
14:         _rec.MoveFirst()
15:         _rec.Find(pFind)
16:         If Err.Number <> 0 Then
17:             GoTo quickfindfailed
18:         End If
19:         If _rec.EOF Then
20:             Return False
21:         End If

22:         Return True
23:     End If
' SQL path. It runs a TOP _findRow WITH TIES query over the active filter AND the find condition,
' takes the _findRow-th row, then moves _rec to the row with the same ID.
nextspot:
        ' From here on, errors go to errorhandler, which puts back the saved filter, order and
        ' query.
        On Error GoTo errorhandler
24:     If _useSequentialFind Then
25:         Select Case pDirection
                ' Sequential finds use TOP 1 for First and Last. Next and Previous fetch up to
                ' 1,000,000 rows and step _rec one row at a time until its ID is in that set, or
                ' until BOF or EOF.
                Case SAFFindDirectionEnum.First, SAFFindDirectionEnum.Last
26:                 _findRow = 1
                Case SAFFindDirectionEnum.Next, SAFFindDirectionEnum.Previous
27:                 _findRow = 1000000
28:         End Select
29:     Else
30:         Select Case pDirection
                Case SAFFindDirectionEnum.First
31:                 _findRow = 1
                ' Relies on _findRow from the previous Find, so Next only advances correctly when it
                ' uses the same filter and order.
                Case SAFFindDirectionEnum.Next
32:                 _findRow = _findRow + 1
                Case SAFFindDirectionEnum.Last
33:                 _findRow = 1000000
                ' _findRow stays at zero here rather than going negative.
                Case SAFFindDirectionEnum.Previous
34:                 If _findRow = 0 Then
35:                 Else
36:                     _findRow = _findRow - 1
37:                 End If
38:         End Select
39:     End If

40:     sActive = _activeFilter
41:     sOrder = _order
42:     sPrevQuery = _query

43:     If Len(_order) = 0 Then
44:         If UseQuickRead Then
45:             _order = _idField
46:         Else
47:             _order = "1"
48:         End If
49:     End If

50:     If _useSequentialFind AndAlso (pDirection = SAFFindDirectionEnum.Last OrElse pDirection = SAFFindDirectionEnum.Previous) Then
51:         If Not _order = "" Then
52:             aOrderSplit = Split(_order, ",", -1, vbBinaryCompare)
53:             For x = 0 To UBound(aOrderSplit)
                    aOrderSplit(x) = Trim(aOrderSplit(x))
54:                 If aOrderSplit(x) Like "* DESC*" Then
55:                     aOrderSplit(x) = Left(aOrderSplit(x), InStr(1, aOrderSplit(x), " ", vbBinaryCompare) - 1)
56:                 Else
57:                     aOrderSplit(x) = aOrderSplit(x) & " DESC"
58:                 End If
59:             Next x
60:             _order = Join(aOrderSplit, ",")
61:         End If
62:     End If
63:     If InStr(1, _activeFilter, "<?>", vbBinaryCompare) <> 0 Then
64:         nx = 1
65:         x = 1
66:         Do While InStr(nx, _activeFilter, "<?>", vbBinaryCompare) > 0
67:             ni = InStr(nx, _activeFilter, "<?>", vbBinaryCompare)
68:             sTmpFilter = sTmpFilter & Mid(_activeFilter, nx, ni - nx) & Convert.ToString(If(IsNumeric(_linkProperty.Value), _linkProperty.Value, "'" & Replace(Convert.ToString(_linkProperty.Value), "'", "''") & "'"))
69:             nx = ni + 3
70:             x = x + 1
71:         Loop
72:         _activeFilter = sTmpFilter & Mid(_activeFilter, nx)
73:     End If

74:     If Len(_activeFilter) > 0 Then
75:         If Not InStr(1, pFind, ".", vbBinaryCompare) = InStrRev(pFind, ".", -1, vbBinaryCompare) Then
76:             x = InStr(1, pFind, ".", vbBinaryCompare)
77:             If InStr(_activeFilter, Left(pFind, x), vbTextCompare) Then
78:                 pFind = Left(pFind, x - 1) & "[NEW_ALIAS]" & Mid(pFind, x)
79:             End If
80:         End If
81:         sPrevOrder = _order
82:         sNewSQL = MakeFilter(pFind)
83:         _order = sPrevOrder
84:         _query = sPrevQuery
85:         _activeFilter = "(" & MakeFilter(_activeFilter) & ") AND (" & sNewSQL & ")"
86:     Else
87:         _activeFilter = MakeFilter(pFind)
88:     End If

89:     If UseQuickRead Then
90:         If Left(Trim(_activeFilter), 14) = "ID IN (SELECT " AndAlso Not _idField = "ID" Then
91:             _activeFilter = _idField & Mid(Trim(_activeFilter), 3)
92:         ElseIf Left(Trim(_activeFilter), 15) = "(ID IN (SELECT " AndAlso Not _idField = "ID" Then
93:             _activeFilter = "(" & _idField & Mid(Trim(_activeFilter), 4)
94:         End If
95:     End If

96:     sNewQuery = MakeQuery()

97:     _query = sPrevQuery
98:     _activeFilter = sActive
99:     _order = sOrder

100:    If Left(sNewQuery, 11) = "SELECT TOP " Then
101:        If StrComp(Mid(sNewQuery, InStr(12, sNewQuery, " ") + 1, 1), "*", vbBinaryCompare) = 0 Then
102:            sNewQuery = "SELECT TOP " & _findRow & " WITH TIES ID " & Mid(sNewQuery, InStr(12, sNewQuery, " ") + 2)
103:        Else
104:            sNewQuery = "SELECT TOP " & _findRow & " WITH TIES " & Mid(sNewQuery, InStr(12, sNewQuery, " "))
105:        End If
106:    Else
107:        If StrComp(Mid(sNewQuery, 8, 1), "*", vbBinaryCompare) = 0 Then
108:            sNewQuery = "SELECT TOP " & _findRow & " WITH TIES ID " & Mid(sNewQuery, 9)
109:        Else
110:            sNewQuery = "SELECT TOP " & _findRow & " WITH TIES " & Mid(sNewQuery, 7)
111:        End If
112:    End If

113:    If Right(sNewQuery, 17) = " OPTION (FAST 50)" Then
114:        sNewQuery = Left(sNewQuery, Len(sNewQuery) - 17)
115:    End If

116:    If _useNoLock Then
117:        If InStr(sNewQuery, " JOIN ") = 0 AndAlso InStr(1, sNewQuery, " WITH (NOLOCK", vbBinaryCompare) = 0 AndAlso InStr(sNewQuery, " FROM ") = InStrRev(sNewQuery, " FROM ") Then
118:            sNewQuery = Replace(sNewQuery, " WHERE ", " WITH (NOLOCK) WHERE ", 1, -1, vbBinaryCompare)
119:        End If
120:    End If

121:    If _safSQLConn.IsSQL2008 AndAlso bNextPrev Then
122:        If InStr(sNewQuery, " LIKE '%") = 0 Then
123:            sNewQuery = Replace(sNewQuery, " WITH (NOLOCK) ", " WITH (NOLOCK, FORCESEEK) ", 1, -1, vbBinaryCompare)
124:        End If
125:    End If

126:    If InStr(sNewQuery, "ORDER BY") = 0 Then
127:        sNewQuery = sNewQuery & " ORDER BY ID"
128:    End If

        ' Open errors are handled here, not by the shared handler. If the message mentions
        ' FORCEPLAN, the query is retried once with the FORCESEEK hint removed. Any other failure,
        ' or a second one, returns False.
        On Error Resume Next

129:    tmpRec = NewRecordset(sNewQuery, 0)
130:    If Err.Number <> 0 Then
131:        CloseRecordset(tmpRec)
132:        If Err.Description Like "*FORCEPLAN*" Then
133:            Err.Clear()
134:            sNewQuery = Replace(sNewQuery, " WITH (NOLOCK, FORCESEEK) ", " WITH (NOLOCK) ", 1, -1, vbBinaryCompare)
135:            tmpRec = NewRecordset(sNewQuery, 0)
136:        End If
137:        If Err.Number <> 0 Then
138:            CloseRecordset(tmpRec)
139:            Return False
140:        End If
141:    End If

142:    With tmpRec
143:        If .BOF OrElse .EOF Then
144:            CloseRecordset(tmpRec)
145:            Return False
146:        End If

147:        If _useSequentialFind AndAlso (pDirection = SAFFindDirectionEnum.Next OrElse pDirection = SAFFindDirectionEnum.Previous) Then
148:            Do
149:                If pDirection = SAFFindDirectionEnum.Next Then
150:                    _rec.MoveNext()
151:                Else
152:                    _rec.MovePrevious()
153:                End If
154:                If _rec.EOF Or _rec.BOF Then
155:                    Exit Do
156:                End If

157:                .MoveFirst()
158:                .Find("ID=" & _rec.StrField("ID"))
159:            Loop While .EOF

160:            If _rec.BOF Or _rec.EOF Then
161:                bFound = False
162:            Else
163:                bFound = True
164:            End If
165:        Else
166:            If pDirection = SAFFindDirectionEnum.Last Then
167:                .MoveLast()
168:                _findRow = .RecordCount
169:            Else
170:                For x = 1 To _findRow - 1
171:                    .MoveNext()
172:                    If .EOF Then
173:                        CloseRecordset(tmpRec)
174:                        Return False
175:                    End If
176:                Next x
177:            End If

178:            _rec.MoveFirst()
179:            _rec.Find("ID=" & .StrField("ID"))

180:            If _rec.EOF Then
181:                bFound = False
182:            Else
183:                bFound = True
184:            End If
185:        End If
186:    End With

187:    CloseRecordset(tmpRec)
188:    Return bFound

quickfindfailed:
189:    GoTo nextspot
' Only saved values that are not empty are written back. SAFObject_Err gets the type, the call
' text and Erl. Any answer other than Resume or ResumeNext makes Find return False.
errorhandler:
190:    If Len(sPrevQuery) > 0 Then
191:        _query = sPrevQuery
192:    End If
193:    If Len(sActive) > 0 Then
194:        _activeFilter = sActive
195:    End If
196:    If Len(sOrder) > 0 Then
197:        _order = sOrder
198:    End If

199:    Select Case _safSQLConn.SAFObject_Err(Me.DataConn, _safType & " -> Find(" & pFind & "," & Convert.ToString(CInt(pDirection)) & ")", Erl())
            ' Re-runs the failing statement, and keeps doing so for as long as the handler answers
            ' Resume.
            Case SAFSQLConnect.ErrorResumeEnum.Resume
200:            Resume
            ' Skips the failing statement and carries on after it.
            Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
201:            Resume Next
202:    End Select

203:    Return False
    End Function

    ''' <summary>
    ''' Send a new query to the database to reflect any changes that may have been made since opening the object
    ''' </summary>
    ''' Requery options:
    ''' The "pDeep" option needs to be harnessed very carefully as using it with a member retrieval based on a field that contains
    ''' decendancy may result in the entire table (with their members) to be loaded to memory.
    ''' SAF has multiple levels of caching and a full dehydration and hydration is
    ''' not wise unless needed and to be used in small amounts only.
    ''' <code language="VBS">
    ''' ' Sends a full update from the database. This includes deep members, deep member attributes and sub objects
    ''' oCompany.Requery(true, true, true)
    ''' </code>
    ''' <param name="pMemberQuery" type="Boolean">Optionally, query the objects member data. This is the default</param>
    ''' <param name="pDeep" type="Boolean">Optionally, query any deep members and sub objects</param>
    ''' <param name="pLocalQuery" type="Boolean">Optionally, query any sub objects storing their linking detail in the objects body</param>
    Public Function Requery(Optional ByVal pMemberQuery As Boolean = True, Optional ByVal pDeep As Boolean = False, Optional ByVal pLocalQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Dim rF As ISAFField
        Dim oCol As SAFSQLFields
        Dim x As Integer
        Dim VC As Dictionary(Of String, ISAFField).ValueCollection
        Dim subObj As ISAFObject
        Dim sPropVal As String

        On Error GoTo errorhandler

1:      _safSQLConn.SQLBufferCommit()

2:      If pLocalQuery Then
3:          _safSQLConn.UpdateRSet(_tableName)

4:          If Me._joinRec IsNot Nothing Then
5:              CloseRecordset(Me._joinRec)
6:              Me._joinRec = Nothing
7:          End If

8:          If CType(_safConnect.Attributes(ISAFConnectAttributeEnum.ForwardOnly), Integer) = 0 Then
9:              If _linkPropExists Then
10:                 Call OpenRSet()
11:             Else
                    On Error Resume Next
                    On Error GoTo errorhandler
12:                 CloseRecordset(Me._rec)
13:                 If UseQuickRead Then
14:                     _rec = NewRecordset(_rec.Query, 0)
15:                     _updateGDocument = Nothing
16:                     _updates = Nothing
17:                 Else
18:                     _rec = NewRecordset(_rec.Query, 0)
19:                 End If
20:                 If UseQuickRead OrElse _isISAFObject Then
21:                     _idField = _rec.FieldName(0)
22:                 Else
23:                     _idField = "ID"
24:                 End If
25:             End If
26:         End If
27:     Else
28:         If _forceRecordRequery Then
29:             If UseQuickRead Then
30:                 CloseRecordset(Me._joinRec)
31:                 _joinRec = Nothing
32:                 _updateGDocument = Nothing
33:                 _updates = Nothing
34:             Else
35:                 If Not _readOnly AndAlso Not _forwardOnly Then
36:                     If Not _rec.BOF AndAlso Not _rec.EOF Then
                            ' Close and reopen errors are ignored here. This happens only when the
                            ' object is writable, not forward-only, and on a current row. The
                            ' query text is read from _rec after it has been closed.
                            On Error Resume Next
37:                         CloseRecordset(Me._rec)
38:                         _rec = NewRecordset(_rec.Query, 0)
                            On Error GoTo errorhandler
39:                     End If
40:                 End If
41:             End If
42:         End If
43:     End If

44:     If pMemberQuery Then
45:         If _forceLinkRequery Then
46:             CloseRecordset(Me._joinRec)
47:             _joinRec = Nothing
48:         End If

49:         oCol = CType(Fields, SAFSQLFields)
50:         VC = oCol.Items()
' Restart point used after a field's sub-object has been dropped. The loop starts again from the
' first field.
restartfields:
            On Error GoTo errorhandler
51:         For Each rF In VC
52:             x = 0

53:             If rF.FType = SAFDataType.[Object] AndAlso rF.ISAFObject IsNot Nothing Then
                    ' An error while requerying a sub-object jumps to fieldHasNoISAFObject instead
                    ' of the shared handler.
                    On Error GoTo fieldHasNoISAFObject
54:                 subObj = rF.ISAFObject
55:                 If Me._rec.BOF OrElse Me._rec.EOF Then
56:                     subObj.LinkProperty.Value = If(rF.LinkProperty.FType = SAFDataType.StringType, "", "0")
57:                     subObj.Requery(pDeep, pDeep, True)
58:                 Else
59:                     sPropVal = GetPropertyValue(rF.LinkProperty)
                        ' True only when the link requery is not forced, the sub-object has a
                        ' current row, and its link value already matches this record. It then
                        ' requeries without a local query, and its link value is left as it is.
                        ' Otherwise the link value is set, with empty becoming "" for string links
                        ' and "0" for other types, and it requeries with pLocalQuery True.
                        Dim bareRequery As Boolean
60:                     If _forceLinkRequery Then
61:                         bareRequery = False
62:                     ElseIf subObj.BOF OrElse subObj.EOF Then
63:                         bareRequery = False
64:                     Else
65:                         bareRequery = True
66:                         If Not subObj.LinkProperty.Value = sPropVal Then
67:                             bareRequery = False
68:                         End If
69:                     End If

70:                     If Not bareRequery Then
71:                         subObj.LinkProperty.Value = If(Len(sPropVal) = 0, If(rF.LinkProperty.FType = SAFDataType.StringType, "", "0"), sPropVal)
72:                     End If

73:                     If bareRequery Then
74:                         subObj.Requery(pDeep, pDeep)
75:                     Else
76:                         subObj.Requery(pDeep, pDeep, True)
77:                     End If
78:                 End If
                    On Error GoTo errorhandler
79:             End If
80:         Next
81:     End If

82:     Return True

' Clears the failing field's sub-object so that the restarted loop skips it. Fields that come
' before it are requeried again.
fieldHasNoISAFObject:
83:     If x = 0 Then
84:         rF.ISAFObject = Nothing
85:         GoTo restartfields
86:     End If

' Error 3705 skips the failing statement without going to the shared handler.
errorhandler:
87:     If Err.Number = 3705 Then
88:         Resume Next
89:     End If
90:     Select Case _safSQLConn.SAFObject_Err(Me.DataConn, _safType & " -> Requery(" & Convert.ToString(pMemberQuery) & "," & Convert.ToString(pDeep) & "," & Convert.ToString(pLocalQuery) & ")", Erl())
            Case SAFSQLConnect.ErrorResumeEnum.Resume
91:             Resume
            ' Skips the failing statement and carries on after it.
            Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
92:             Resume Next
93:     End Select

94:     Return False
    End Function
End Class
