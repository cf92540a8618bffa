' Builds the field collection returned by ISAFObject.Fields from SQL Server metadata and stored
' options, and caches it for later reads. When no recordset is open or quick read is on, columns
' come from GetFieldInfo on the object's table. They are enriched by sp_helpindex and by the
' global UserLinks and UserFields rows of dbo.SAFOption, and document objects also receive the
' GDocument columns. Otherwise columns come from the open recordset. Each linked I_ column gets a
' companion Link_ field, and reverse links from the connection's UserLinks are appended last. The
' shared _fields and _fieldInitDone members keep the result, so later reads return the cached
' collection while _fieldInitDone is True.
Option Compare Text

Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFShared
Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class SAFSQLObjImpl

    Implements ISAFObject


    ''' <summary>
    ''' Option Compare Text makes every =, Like, InStr and StrComp here case-insensitive, so the U_
    ''' and I_ prefixes, option keys and UserLinks values match in any case. When _fields is still
    ''' Nothing and _safType is not ISAFObject, the new empty collection is returned at once, and
    ''' loading happens on a later read. For an ISAFObject with no recordset, or with quick read on,
    ''' no columns are loaded and _fieldInitDone stays False, so every read repeats the attempt.
    ''' </summary>
    Public ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ' Concrete SAFSQLField created for each new column; in the metadata passes it is
            ' configured through newField, its ISAFField view.
            Dim myField As SAFSQLField
            ' Table name used for GetFieldInfo, sp_helpindex and the '<table>#<field>' keys of the
            ' UserLinks option. It is L_ plus the fourth word of _inheritQuery when the object
            ' reads its own table through an inherit query; the metadata path also requires a
            ' document for this. Otherwise it is _realTableName, or _safType in the metadata path
            ' when the two table names match. The closing reverse-link block recomputes it with
            ' _tableName as the fallback.
            Dim strType As String = ""
            ' A column becomes a new field only if it has a U_ or I_ prefix or matches *_??? (an
            ' underscore and exactly three final characters, e.g. Title_ENG). A column already in
            ' _fields is not added again; in the main metadata pass its native-type flag and char
            ' size are adjusted instead.
            Dim FieldName As String
            ' Holds the trimmed COLUMN_DEFAULT text. StrComp returns 0 on a match, so the test
            ' passes only when the text is none of ((0)), (0), ('') or the 1899-12-30 literal and
            ' contains no )-(; otherwise DefaultValue stays unset. The outer brackets are then
            ' stripped: ('abc') gives abc, ((5)) gives 5, and (getdate()) gives getdate(). Text
            ' too short for its pattern, such as (), sets no default.
            Dim FieldDefault As String

            ' Column metadata from GetFieldInfo, with COLUMN_NAME, DATA_TYPE, DATA_LEN and
            ' COLUMN_DEFAULT per row. It is rewound only when it sits before the first row of a
            ' non-empty result. It is reused for the GDocument pass, which marks its new fields
            ' fiaCalc and neither parses defaults nor adjusts existing fields.
            Dim rsFieldInfo As IRecordset
            ' Result of SQL Server's sp_helpindex for the same table. Find on index_keys equal to
            ' the field name matches only an index whose key list is that single column, and any
            ' match sets IndexType to itUnique. MoveFirst comes first because Find searches
            ' forward from the current row, where an earlier lookup may have left it. The main
            ' pass skips the lookup when rsIndex is Nothing.
            Dim rsIndex As IRecordset
            ' Interface view of each new field, then reused for its companion. When an I_ column
            ' has a link target, a second field named Link_ plus the column name is added right
            ' after it. That field has type ftLink, laSingleID and LinkQuery ID=<?>, and a
            ' LinkProperty named ID whose value is the column name; e.g. I_Customer yields
            ' Link_I_Customer.
            Dim newField As ISAFField
            ' _inheritQuery split on single spaces; element 3 is the fourth word, so text shaped
            ' like 'SELECT * FROM Order ...' gives L_Order. Fewer than four words makes StrArr(3)
            ' raise and sends the getter to Err_Handler. Doubled spaces create empty elements and
            ' shift the word position.
            Dim StrArr() As String
            ' Link target of an I_ column, read from UserLinks under '<strType>#<column>', or
            ' 'GDocument#<column>' in the GDocument pass. It is reset to empty for each column so
            ' no target carries over. In the metadata passes an empty target leaves the column
            ' stored instead of linked.
            Dim strLink As String

            ' Loaded only when the first qualifying column is met, from the global rows (IDSAFUser
            ' is null) of dbo.SAFOption, then reused for every later column and pass in this call.
            ' Besides link targets it holds '<key>#NewByOld' entries, which GetDictionaryItem
            ' reads with True as the fallback.
            Dim oUserLinks As IDictionary(Of String, Object) = Nothing
            ' UserFields options, always loaded together with oUserLinks so both are set or both
            ' are Nothing.
            Dim oUserFields As IDictionary(Of String, Object) = Nothing
            ' Connection-level UserLinks map used for reverse links. Only keys that begin with
            ' Global@0@UserLinks@ and whose value equals strType count. The text after the last @
            ' is split at #: L_Order#I_Customer gives field Link_L_Order_I_Customer, LinkObject
            ' Order with the L_ dropped, laSharedID, LinkQuery I_Customer=<?> and LinkProperty
            ' I_Customer with value ID. A segment with no # makes Left receive a negative length
            ' and raise.
            Dim dict As Dictionary(Of String, Object)
            ' Any error in the getter goes to Err_Handler, which gets the numeric label of the
            ' failing statement through Erl. A statement without its own label reports the last
            ' label executed before it.
            On Error GoTo Err_Handler

1:              If _fields Is Nothing Then
2:                  _fields = New SAFSQLFields
3:                  If _safType = "ISAFObject" = False Then
4:                      Return _fields
5:                  End If
6:              End If
7:              If _fieldInitDone = False Then
8:                  If _isISAFObject Then
9:                      _fields.Clear()
10:                 End If
11:                 If _rec Is Nothing OrElse UseQuickRead Then   'The user has not done a save yet, there is no Recordset to take field definitions from .... plan B
12:                     If _safType = "ISAFObject" = False Then
13:                         _fields.Attributes(ISAFFieldsAttributeEnum.fiaVirtual) = True
14:                         If (_realTableName = _tableName AndAlso Len(_inheritQuery) > 0 AndAlso _isDocument) Then
15:                             StrArr = Split(_inheritQuery, " ")
16:                             rsFieldInfo = _safSQLConn.GetFieldInfo("L_" & StrArr(3))
17:                             strType = "L_" & StrArr(3)
18:                         ElseIf _tableName <> _realTableName Then
19:                             rsFieldInfo = _safSQLConn.GetFieldInfo(_realTableName)
20:                             strType = _realTableName
21:                         Else
22:                             rsFieldInfo = _safSQLConn.GetFieldInfo(_safType)
23:                             strType = _safType
24:                         End If

25:                         rsIndex = NewRecordset("exec sp_helpindex N'" & Replace(strType, "'", "''") & "'", 0)
                        ' Errors while testing the index result are ignored. If rsIndex.EOF itself
                        ' fails, Resume Next continues inside the If, so the recordset is closed
                        ' and set to Nothing just as when it has no rows. Either way, later index
                        ' lookups in the main pass are skipped.
                        On Error Resume Next
26:                         If rsIndex.EOF Then
27:                             CloseRecordset(rsIndex)
28:                             rsIndex = Nothing
29:                         End If
                        ' Normal handling is restored before the column loop, so metadata errors
                        ' reach Err_Handler again.
                        On Error GoTo Err_Handler

30:                         With rsFieldInfo
31:                             If (.BOF AndAlso .EOF = False) Then
32:                                 .MoveFirst()
33:                             End If
34:                             While .EOF = False
35:                                 FieldName = .StrField("COLUMN_NAME")
36:                                 If _fields(FieldName) Is Nothing Then
37:                                     If (Left(FieldName, 2) = "U_" OrElse Left(FieldName, 2) = "I_" OrElse FieldName Like "*_???") Then
38:                                         If oUserLinks Is Nothing Then
39:                                             oUserLinks = (NewRecordset("SELECT Name, OptValue FROM dbo.SAFOption WHERE Category = N'UserLinks' AND IDSAFUser is null", 0)).GetKeyValues()
40:                                             oUserFields = (NewRecordset("SELECT Name, OptValue FROM dbo.SAFOption WHERE Category = N'UserFields' AND IDSAFUser is null", 0)).GetKeyValues()
41:                                         End If
42:                                         strLink = ""
43:                                         If (Left(FieldName, 2) = "I_") Then
44:                                             strLink = Convert.ToString(GetDictionaryItem(oUserLinks, strType & "#" & FieldName, ""))
45:                                         End If
46:                                         myField = New SAFSQLField
47:                                         newField = myField
48:                                         newField.Name = FieldName
49:                                         newField.Attributes(ISAFFieldAttributeEnum.fialtType) = .StrField("DATA_TYPE")

50:                                         If (Left(FieldName, 2) = "I_" AndAlso Len(strLink) > 0) Then
51:                                             newField.Attributes(ISAFFieldAttributeEnum.fiaLink) = True
52:                                             newField.Attributes(ISAFFieldAttributeEnum.fialtNewByOld) = GetDictionaryItem(oUserLinks, strType & "#" & FieldName & "#NewByOld", True)
53:                                         Else
54:                                             newField.Attributes(ISAFFieldAttributeEnum.fialtStored) = True
55:                                             newField.Attributes(ISAFFieldAttributeEnum.fialtNewByOld) = GetDictionaryItem(oUserFields, _tableName & "#" & FieldName & "#NewByOld", True)
56:                                         End If

57:                                         If InStr(.StrField("DATA_TYPE"), "char", CompareMethod.Text) Then
58:                                             newField.Size = CInt(.FieldValue("DATA_LEN"))
59:                                         End If

60:                                         If .IsNull("COLUMN_DEFAULT") = False Then
61:                                             FieldDefault = Trim(.StrField("COLUMN_DEFAULT"))
62:                                             If (
                                                    StrComp(FieldDefault, "((0))", CompareMethod.Text) _
                                                    AndAlso StrComp(FieldDefault, "(0)", CompareMethod.Text) _
                                                    AndAlso StrComp(FieldDefault, "('')", CompareMethod.Text) _
                                                    AndAlso StrComp(FieldDefault, "('1899-12-30 00:00:00.000')", CompareMethod.Text) _
                                                    AndAlso InStr(FieldDefault, ")-(", CompareMethod.Text) = 0) Then
63:                                                 If (Left(FieldDefault, 2) = "('" AndAlso Len(FieldDefault) > 4) Then
64:                                                     newField.DefaultValue = Mid(FieldDefault, 3, Len(FieldDefault) - 4)
65:                                                 ElseIf (Left(FieldDefault, 2) = "((" AndAlso Len(FieldDefault) > 4) Then
66:                                                     newField.DefaultValue = Mid(FieldDefault, 3, Len(FieldDefault) - 4)
67:                                                 ElseIf (Left(FieldDefault, 1) = "(" AndAlso Len(FieldDefault) > 2) Then
68:                                                     newField.DefaultValue = Mid(FieldDefault, 2, Len(FieldDefault) - 2)
69:                                                 End If
70:                                             End If
71:                                         End If
72:                                         If newField.IndexType = IndexTypeEnum.itNoIndex AndAlso rsIndex IsNot Nothing Then
73:                                             rsIndex.MoveFirst()
74:                                             rsIndex.Find("index_keys = '" & newField.Name & "'")
75:                                             If rsIndex.EOF = False Then
76:                                                 newField.IndexType = IndexTypeEnum.itUnique
77:                                             End If
78:                                         End If
79:                                         _fields.Add(newField)
80:                                         If (Left(FieldName, 2) = "I_" AndAlso Len(strLink) > 0) Then
81:                                             newField = New SAFSQLField
82:                                             With newField
83:                                                 .Name = "Link_" & FieldName
84:                                                 .FType = SAFDataType.ftLink
85:                                                 .LinkObject = strLink
86:                                                 .LinkAttributes = LinkAttributeEnum.laSingleID
87:                                                 .LinkQuery = "ID=<?>"
88:                                                 With .LinkProperty
89:                                                     .Name = "ID"
90:                                                     .Value = FieldName
91:                                                 End With
92:                                                 .Attributes(ISAFFieldAttributeEnum.fialtNewByOld) = GetDictionaryItem(oUserLinks, strType & "#" & FieldName & "#NewByOld", True)
93:                                             End With
94:                                             _fields.Add(newField)
95:                                         End If
96:                                     End If
97:                                 Else
98:                                     With _fields(FieldName)
99:                                         If (.FType = SAFDataType.ftASCII AndAlso rsFieldInfo.StrField("DATA_TYPE") = "nvarchar") OrElse (.FType = SAFDataType.ftBLOB AndAlso rsFieldInfo.StrField("DATA_TYPE") = "varbinary") Then
100:                                            .Attributes(ISAFFieldAttributeEnum.fialtNativeType) = True
101:                                        End If
102:                                        If InStr(rsFieldInfo.StrField("DATA_TYPE"), "char", CompareMethod.Text) <> 0 AndAlso .Size < CInt(rsFieldInfo.FieldValue("DATA_LEN")) Then
103:                                            .Size = CInt(rsFieldInfo.FieldValue("DATA_LEN"))
104:                                        End If
105:                                    End With
106:                                End If
107:                                .MoveNext()
108:                            End While
109:                        End With
110:                        CloseRecordset(rsFieldInfo)
111:                        CloseRecordset(rsIndex)

112:                        If _tableName <> _realTableName OrElse _isDocument Then
113:                            rsFieldInfo = _safSQLConn.GetFieldInfo("GDocument")
114:                            rsIndex = NewRecordset("exec sp_helpindex N'GDocument'", 0)
115:                            With rsFieldInfo
116:                                If (.BOF AndAlso .EOF = False) Then
117:                                    .MoveFirst()
118:                                End If
119:                                While .EOF = False
120:                                    FieldName = .StrField("COLUMN_NAME")
121:                                    If _fields(FieldName) Is Nothing Then
122:                                        If (Left(FieldName, 2) = "U_" OrElse Left(FieldName, 2) = "I_" OrElse FieldName Like "*_???") Then
123:                                            If oUserLinks Is Nothing Then
124:                                                oUserLinks = (NewRecordset("SELECT Name, OptValue FROM dbo.SAFOption WHERE Category = N'UserLinks' AND IDSAFUser is null", 0)).GetKeyValues()
125:                                                oUserFields = (NewRecordset("SELECT Name, OptValue FROM dbo.SAFOption WHERE Category = N'UserFields' AND IDSAFUser is null", 0)).GetKeyValues()
126:                                            End If

127:                                            strLink = ""
128:                                            If (Left(FieldName, 2) = "I_") Then
129:                                                strLink = Convert.ToString(GetDictionaryItem(oUserLinks, "GDocument#" & FieldName, ""))
130:                                            End If
131:                                            myField = New SAFSQLField
132:                                            newField = myField
133:                                            newField.Name = FieldName
134:                                            newField.Attributes(ISAFFieldAttributeEnum.fialtType) = .StrField("DATA_TYPE")

135:                                            If InStr(.StrField("DATA_TYPE"), "char", CompareMethod.Text) Then
136:                                                newField.Size = CInt(.FieldValue("DATA_LEN"))
137:                                            End If

138:                                            If (Left(FieldName, 2) = "I_" AndAlso Len(strLink) > 0) Then
139:                                                newField.Attributes(ISAFFieldAttributeEnum.fiaLink) = True
140:                                            Else
141:                                                newField.Attributes(ISAFFieldAttributeEnum.fialtStored) = True
142:                                            End If

143:                                            If (Left(FieldName, 2) = "I_" AndAlso Len(strLink) > 0) Then
144:                                                newField.Attributes(ISAFFieldAttributeEnum.fialtNewByOld) = GetDictionaryItem(oUserLinks, "GDocument#" & FieldName & "#NewByOld", True)
145:                                            Else
146:                                                newField.Attributes(ISAFFieldAttributeEnum.fialtNewByOld) = GetDictionaryItem(oUserFields, "GDocument#" & FieldName & "#NewByOld", True)
147:                                            End If
148:                                            newField.Attributes(ISAFFieldAttributeEnum.fiaCalc) = True

149:                                            If newField.IndexType = IndexTypeEnum.itNoIndex Then
150:                                                rsIndex.MoveFirst()
151:                                                rsIndex.Find("index_keys = '" & newField.Name & "'")
152:                                                If rsIndex.EOF = False Then
153:                                                    newField.IndexType = IndexTypeEnum.itUnique
154:                                                End If
155:                                            End If
156:                                            _fields.Add(newField)
157:                                            If (Left(FieldName, 2) = "I_" AndAlso Len(strLink) > 0) Then
158:                                                newField = New SAFSQLField
159:                                                With newField
160:                                                    .Name = "Link_" & FieldName
161:                                                    .FType = SAFDataType.ftLink
162:                                                    .LinkObject = strLink
163:                                                    .LinkAttributes = LinkAttributeEnum.laSingleID
164:                                                    .LinkQuery = "ID=<?>"
165:                                                    With .LinkProperty
166:                                                        .Name = "ID"
167:                                                        .Value = FieldName
168:                                                    End With
169:                                                    .Attributes(ISAFFieldAttributeEnum.fialtNewByOld) = GetDictionaryItem(oUserLinks, "GDocument#" & FieldName & "#NewByOld", True)
170:                                                End With
171:                                                _fields.Add(newField)
172:                                            End If
173:                                        End If
174:                                    End If
175:                                    .MoveNext()
176:                                End While
177:                            End With
178:                            CloseRecordset(rsFieldInfo)
179:                            CloseRecordset(rsIndex)
180:                        End If
181:                        _fields.Attributes(ISAFFieldsAttributeEnum.fiaVirtual) = False
182:                        _fieldInitDone = True
183:                    End If
184:                Else
185:                    _fields.Attributes(ISAFFieldsAttributeEnum.fiaVirtual) = True
186:                    For i As Integer = 0 To _rec.FieldCount - 1
                        ' In the record path, columns come from the open _rec instead of metadata.
                        ' A new column is taken if it has a U_ or I_ prefix, matches *_??? or
                        ' belongs to an ISAFObject, and it starts as a stored field with NewByOld
                        ' True. A name containing a dot is then marked as a link and not stored.
                        ' An I_ column on a non-ISAFObject also becomes a link that is not stored,
                        ' and looks up its target under strType.
                        Dim FName As String = _rec.FieldName(i)
                        ' Type name as reported by the recordset, kept in fialtType; no size,
                        ' default or index is derived here. NewByOld is then read from UserFields
                        ' under '<_tableName>#<column>#NewByOld'. For an I_ column with a link
                        ' target, it is overridden from UserLinks before the Link_ companion is
                        ' added.
                        Dim FType As String = _rec.FieldType(i)

187:                        If _fields(FName) Is Nothing Then
188:                            If (Left(FName, 2) = "U_" OrElse Left(FName, 2) = "I_" OrElse FName Like "*_???" OrElse _safType = "ISAFObject") Then
189:                                If oUserLinks Is Nothing Then
190:                                    oUserLinks = (NewRecordset("SELECT Name, OptValue FROM dbo.SAFOption WHERE Category = N'UserLinks' AND IDSAFUser is null", 0)).GetKeyValues()
191:                                    oUserFields = (NewRecordset("SELECT Name, OptValue FROM dbo.SAFOption WHERE Category = N'UserFields' AND IDSAFUser is null", 0)).GetKeyValues()
192:                                End If
193:                                strLink = ""

194:                                myField = New SAFSQLField
195:                                myField.Name = FName
196:                                myField.Attributes(ISAFFieldAttributeEnum.fialtType) = FType
197:                                myField.Attributes(ISAFFieldAttributeEnum.fialtStored) = True
198:                                myField.Attributes(ISAFFieldAttributeEnum.fialtNewByOld) = True
199:                                _fields.Add(myField)
200:                                If (InStr(1, FName, ".") > 0) Then
201:                                    _fields(FName).Attributes(ISAFFieldAttributeEnum.fiaLink) = True
202:                                    _fields(FName).Attributes(ISAFFieldAttributeEnum.fialtStored) = False

203:                                ElseIf (Left(FName, 2) = "I_" AndAlso _safType <> "ISAFObject") Then
204:                                    _fields(FName).Attributes(ISAFFieldAttributeEnum.fiaLink) = True
205:                                    _fields(FName).Attributes(ISAFFieldAttributeEnum.fialtStored) = False
206:                                    If (_realTableName = _tableName AndAlso Len(_inheritQuery) > 0) Then
207:                                        StrArr = Split(_inheritQuery, " ")
208:                                        strType = "L_" & StrArr(3)
209:                                    Else
210:                                        strType = _realTableName
211:                                    End If
212:                                    strLink = Convert.ToString(GetDictionaryItem(oUserLinks, strType & "#" & FName, ""))
213:                                End If
214:                                _fields(FName).Attributes(ISAFFieldAttributeEnum.fialtNewByOld) = GetDictionaryItem(oUserFields, _tableName & "#" & FName & "#NewByOld", True)
215:                                If (Left(FName, 2) = "I_" AndAlso Len(strLink) > 0) Then
216:                                    _fields(FName).Attributes(ISAFFieldAttributeEnum.fialtNewByOld) = GetDictionaryItem(oUserLinks, strType & "#" & FName & "#NewByOld", True)
217:                                    newField = New SAFSQLField
218:                                    With newField
219:                                        .Name = "Link_" & FName
220:                                        .FType = SAFDataType.ftLink
221:                                        .LinkObject = strLink
222:                                        .LinkAttributes = LinkAttributeEnum.laSingleID
223:                                        .LinkQuery = "ID=<?>"
224:                                        With .LinkProperty
225:                                            .Name = "ID"
226:                                            .Value = FName
227:                                        End With
228:                                        .Attributes(ISAFFieldAttributeEnum.fialtNewByOld) = GetDictionaryItem(oUserLinks, strType & "#" & FName & "#NewByOld", True)
229:                                    End With
230:                                    _fields.Add(newField)
231:                                End If
232:                            End If
233:                        End If
234:                    Next i
235:                    _fields.Attributes(ISAFFieldsAttributeEnum.fiaVirtual) = False
236:                    _fieldInitDone = True
237:                End If

238:                _fields.Attributes(ISAFFieldsAttributeEnum.fiaVirtual) = True
239:                If _tableName = _realTableName AndAlso Len(_inheritQuery) > 0 Then
240:                    StrArr = Split(_inheritQuery, " ")
241:                    strType = "L_" & StrArr(3)
242:                Else
243:                    strType = _tableName
244:                End If
245:                dict = _safSQLConn.UserLinks
246:                If strType <> "ISAFObject" Then
247:                    For Each strUserLinkName As String In dict.Keys
248:                        If CStr(dict(strUserLinkName)) = strType And Left(strUserLinkName, 19) = "Global@0@UserLinks@" Then
249:                            strUserLinkName = Mid(strUserLinkName, InStrRev(strUserLinkName, "@") + 1)
250:                            newField = New SAFSQLField
251:                            With newField
252:                                .Name = "Link_" & Left(strUserLinkName, InStr(1, strUserLinkName, "#") - 1) & "_" & Mid(strUserLinkName, InStr(1, strUserLinkName, "#") + 1)
253:                                .FType = SAFDataType.ftLink
254:                                .LinkObject = Left(strUserLinkName, InStr(1, strUserLinkName, "#") - 1)
255:                                If Left(.LinkObject, 2) = "L_" Then
256:                                    .LinkObject = Mid(.LinkObject, 3)
257:                                End If
258:                                .LinkAttributes = LinkAttributeEnum.laSharedID
259:                                .LinkQuery = (Mid(strUserLinkName, InStr(1, strUserLinkName, "#") + 1)) & "=<?>"
260:                                With .LinkProperty
261:                                    .Name = Mid(strUserLinkName, InStr(1, strUserLinkName, "#") + 1)
262:                                    .Value = "ID"
263:                                End With
264:                            End With
265:                            _fields.Add(newField)
266:                        End If

267:                    Next
268:                End If

269:                _fields.Attributes(ISAFFieldsAttributeEnum.fiaVirtual) = False
270:            End If

271:            Fields = _fields
272:            Exit Property
' SAFObject_Err receives the connection, a '<type> -> Fields_Get' context and Erl, and chooses
' between retrying and continuing. On any other answer the getter returns Nothing while
' _fieldInitDone is still False. Fields added so far stay in _fields unless _isISAFObject clears
' them, and the next read skips them as duplicates.
Err_Handler:
273:            Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Fields_Get", Erl)
                ' Resume re-executes the failing statement, so an error that persists returns here
                ' each time.
                Case SAFSQLConnect.ErrorResumeEnum.[Resume]
274:                    Resume
                ' Resume Next continues after the failing statement, which can leave a field
                ' partly set or skip its Add.
                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
275:                    Resume Next
276:            End Select
277:            Fields = Nothing
        End Get
    End Property

End Class
