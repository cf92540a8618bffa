Option Compare Text

Imports System.Collections.Generic
Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Reflection
Imports System.Globalization

Partial Public Class SAFSQLObjImpl
    'attributes

    Default Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Dim lIndex As Integer
            Dim lvValue As Object = Nothing
            Dim lField As SAFTypeLibNET.ISAFField

            Dim lTempObj As SAFTypeLibNET.ISAFObject
            Dim lAssObj As SAFTypeLibNET.ISAFObject

            On Error GoTo exitHand

            If Len(pIndex) = 0 Then GoTo exitHand

            ' Names starting with "@" return Nothing without any lookup.
            If AscW(pIndex) = AscW("@") Then Exit Property

            If Me.UseQuickRead Then
                If pIndex = _idField OrElse pIndex = "ID" Then
                    Field = GetID()
                    Exit Property
                End If

                On Error GoTo err1
                lIndex = FieldIndex(pIndex)

                If lIndex = -1 Then Exit Property

                If _fieldsColl(lIndex).IsLink Then
                    lField = _fields(pIndex)
                    GoTo linkObject
                Else
                    ' Fields with this attribute keep their pending values in _updateGDocument,
                    ' all others in _updates.
                    If GetField(pIndex).Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeYLinkChatDoc) Then
                        If _updateGDocument IsNot Nothing Then
                            If _updateGDocument.ContainsKey(pIndex) Then
                                lvValue = _updateGDocument(pIndex)
                                If IsDBNull(lvValue) OrElse lvValue Is Nothing Then
                                    lvValue = DefaultValue(pIndex)
                                End If
                            End If
                        End If
                    Else
                        If _updates IsNot Nothing Then
                            If _updates.ContainsKey(pIndex) Then
                                lvValue = _updates(pIndex)
                                If IsDBNull(lvValue) OrElse lvValue Is Nothing Then
                                    lvValue = DefaultValue(pIndex)
                                End If
                            End If
                        End If
                    End If
' Any error in the pending-value lookup above, or in FieldIndex, lands here with lvValue still
' Nothing, so the read falls back to the record or the default.
err1:
                    On Error GoTo exitHand

                    ' With no pending value, a positioned record continues with the join, link or
                    ' plain read; with no current row, the field default is returned.
                    If IsDBNull(lvValue) OrElse lvValue Is Nothing Then
                        If _rec.BOF OrElse _rec.EOF Then
                            lvValue = DefaultValue(pIndex)
                        Else
                            GoTo nextStep
                        End If
                    End If

                    Field = lvValue
                    Exit Property
                End If
            ElseIf _isISAFObject Then
                GoTo simpleRecordset
            Else
                lIndex = FieldIndex(pIndex)
            End If

nextStep:

            If lIndex < 0 Then Exit Property

            If _fieldsColl(lIndex).IsJoin Then
                Dim recJoin As Mellaria.SAF.SAFSQLClient.IRecordset = Me.JoinRec
                Dim i As Integer
                Dim lID As Integer

                If recJoin Is Nothing Then Return DefaultValue(pIndex)

                'prepare rec
                With recJoin
                    If .BOF AndAlso .EOF Then
                        'no records
                        Return _joinRec.DefaultValue(_fieldsColl(lIndex).NewName)
                    End If

                    lID = GetID()

                    ' Repositioning is skipped when the cursor already sits on this record's ID.
                    If Not (.BOF OrElse .EOF) AndAlso .Id = lID Then
                        'this is current record
                    Else
                        .MoveFirst()

                        .Find("ID=" & lID)
                        If .EOF Then
                            'try to get the default record
                            FillJoinRec(10)
                        End If
                    End If

                    'jetzt loesen vom record
                End With

                On Error Resume Next
                i = 0
                ' The read is tried at most four times: i is raised before the test, so attempts
                ' run for i = 1, 2, 3 and 4, and the loop stops when 4 <= 3 fails.
                Do   'problem with SQLODBC... gives Invalid cursor state

                    i = i + 1
                    lvValue = _joinRec.FieldValue(_fieldsColl(lIndex).NewName)

                Loop While Err.Number <> 0 AndAlso i <= 3

                On Error GoTo exitHand

                Field = lvValue
                Exit Property
            ElseIf _fieldsColl(lIndex).IsLink Then
                lField = _fields(pIndex)
            Else
                'Simple Field
                GoTo simpleRecordset
            End If

linkObject:

            Do
                On Error GoTo exitHand

                'LinkFeld: LINK-Object or NORMAL Field?
                lTempObj = lField.ISAFObject
                If lTempObj Is Nothing Then
                    ' The linked object is created once and stored on the field, so later reads
                    ' reuse it with its filter and order.
                    lField.ISAFObject = CreateSAFObject(_safSQLConn.LinkOBName(Me, lField.LinkObject, "", ""))

                    lAssObj = lField.ISAFObject
                    lAssObj.Parent = _parent

                    'eigenschaften
                    lAssObj.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeFilter) = lField.LinkProperty

                    With lField
                        Dim linkProp As SAFTypeLibNET.ISAFProperty = .LinkProperty

                        lAssObj.LinkProperty.Name = linkProp.Name
                        lAssObj.LinkProperty.ParentName = linkProp.Value

                        lAssObj.LinkProperty.FType = linkProp.FType
                        ' An empty link value becomes "" for string links and "0" for other types,
                        ' so the filter always gets a value of the right kind.
                        lAssObj.LinkProperty.Value = If(Len(GetPropertyValue(lField.LinkProperty)) = 0, If(linkProp.FType = SAFDataType.SAFdtString, "", "0"), GetPropertyValue(lField.LinkProperty))
                        linkProp = Nothing

                        lAssObj.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeQuery) = .LinkQuery

                        lAssObj.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeSQL) = "SELECT * FROM " & _safSQLConn.LinkOBName(Me, .LinkObject, "", "") & " WHERE " & .LinkQuery
                        lAssObj.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeOrder) = .LinkOrder
                        lAssObj.Init()
                    End With

                    GoTo objectAssigned

                ElseIf lField.LinkObject = "Field->REFTYPE" Then
                    ' A cached object for a "Field->REFTYPE" link is kept only while its SAFType
                    ' matches the link name resolved now; otherwise it is cleared and the next
                    ' pass creates a new one.
                    If _safSQLConn.LinkOBName(Me, lField.LinkObject, "", "") = lTempObj.SAFType Then
                        lAssObj = lField.ISAFObject
                        Exit Do
                    Else
                        lField.ISAFObject = Nothing
                    End If
                Else
                    lAssObj = lField.ISAFObject
                    Exit Do
                End If
            Loop
            ' Reached only through Exit Do, when an existing linked object is reused; a newly
            ' created object jumps past this requery to objectAssigned.
            _parent.Requery(True, False, False)
objectAssigned:
            Field = lAssObj

            Exit Property

simpleRecordset:
            ' Pending edits take precedence here, and unlike the quick read a pending Nothing or
            ' DBNull is returned as it is.
            If _updates IsNot Nothing Then
                If _updates.ContainsKey(pIndex) Then
                    Field = _updates(pIndex)
                Else
                    Field = _rec.FieldValue(pIndex)
                End If
            Else
                Field = _rec.FieldValue(pIndex)
            End If

            Exit Property
exitHand:
            ' The central handler chooses to retry the failing statement or continue after it; any
            ' other answer ends the property with whatever Field holds.
            Select Case _safSQLConn.SAFObject_Err(DataConn(), _safType & " -> Field_Get(" & pIndex & ")", Erl)
                Case SAFSQLConnect.ErrorResumeEnum.Resume
                    Resume
                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
                    Resume Next
            End Select
        End Get
        Set(ByVal Value As Object)
            'USA CRITTOGRAFATO
118:        If AscW(pIndex) = AscW("@") Then 'new to avoid crypt id
119:            Exit Property
120:        End If

121:        If TypeName(Value) = "SAFParams" Then
122:            Value = CType(Value, ISAFParams)("")
123:        ElseIf IsReference(Value) AndAlso TypeName(Value) = "Range" Then
                On Error Resume Next
                Dim vRange As Object
                vRange = Value
124:            Value = Value.GetType().InvokeMember("Value", BindingFlags.GetProperty, Nothing, Value, Nothing)
125:            If Err.Number <> 0 Then
126:                Value = vRange
127:            End If
                On Error GoTo 0
128:        End If

129:        If IsReference(Value) AndAlso Not TypeOf Value Is String AndAlso Not TypeOf Value Is Array AndAlso Not IsDBNull(Value) AndAlso (Not Value Is Nothing OrElse _fields.Item(pIndex).FType = SAFDataType.SAF_OBJECT) Then
                '27/10/2010 - ref errors on emails debug
                On Error GoTo dd1
130:            If Not _rec.EOF AndAlso Not _rec.BOF Then
131:                Dim objField As ISAFField = _fields.Item(pIndex)
132:                If Not objField.FType = SAFDataType.SAF_OBJECT Then
133:                    Exit Property
134:                End If
135:                Dim obj As ISAFObject = Value
136:                If obj Is Nothing Then
137:                    Err.Clear()
138:                    Err.Source = "SAFServer"
139:                    Err.Description = SQLGlobals.ErrMessage(SAFServerErrorEnum.SAF_ERR_NOTSETFLD) & _
                                      "(" & _safConnect.Parent.Translate(_tableName, SAFLanguageEnum.SAF_DB, SAFLanguageEnum.SAF_ENG) & _
                                      "->" & _safConnect.Parent.Translate(pIndex, SAFLanguageEnum.SAF_DB, SAFLanguageEnum.SAF_ENG) & _
                                      ")"
140:                    Err.Raise(SAFServerErrorEnum.SAF_ERR_NOTSETFLD)
141:                    Exit Property
142:                End If
143:                With objField
144:                    If ((.LinkAttributes And 4096) <> 0 OrElse (.LinkAttributes And LinkAttributeEnum.laSharedID) <> 0) AndAlso .LinkProperty.Name <> "ID" AndAlso .LinkProperty.Name <> "IDREF" Then
145:                        obj.Field(.LinkProperty.Name) = GetPropertyValue(.LinkProperty)
146:                        obj.Update()
147:                    Else
148:                        With .LinkProperty
149:                            If .FType = SAFDataType.SAF_OBJECT Then
150:                                Field(.Value) = obj.Field(.Name)
151:                            End If
152:                        End With
153:                        If Not _rec.IsAdded Then
154:                            Me.Update()
155:                        End If
156:                    End If
157:                End With

158:                If _safSQLConn.LogActive AndAlso _logEnabled AndAlso Not _rec.IsAdded Then
159:                    _log = _log & vbCrLf & pIndex & " changed"
160:                End If

161:            End If
162:            Exit Property
dd1:
163:            Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Field_Set(" & pIndex & ")", Erl())
                    Case SAFSQLConnect.ErrorResumeEnum.Resume : Resume
165:                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext : Resume Next
166:            End Select
167:            Exit Property
            End If

            On Error Resume Next
168:        If AscW(pIndex) = AscW("@") Then 'new to avoid crypt id
169:            Exit Property
170:        End If

171:        If CBool(Fields(pIndex).Attributes(ISAFFieldAttributeEnum.SAF_DEFAULT)) Then
172:            Exit Property
173:        End If
            On Error GoTo SkipCheck
174:        If Not UseQuickRead Then
                'if the field isn?t changes, exit
175:            If Not _rec.IsNull(pIndex) AndAlso Not Value.ToString = "System.Byte[]" AndAlso _
                   _rec.StrField(pIndex) = System.Convert.ToString(Value, CultureInfo.InvariantCulture) Then
176:                Exit Property
177:            ElseIf _rec.IsNull(pIndex) AndAlso System.Convert.ToString(Value, CultureInfo.InvariantCulture) = "" Then
178:                Exit Property
179:            End If
180:        Else
181:            If pIndex = _idField OrElse pIndex = "ID" Then
182:                Exit Property
183:            End If
184:        End If
SkipCheck:
            On Error GoTo SAFObject_Err

            Dim fld As ISAFField
185:        fld = Fields.Item(pIndex)
186:        If fld.FType = SAFDataType.SAF_SUBOBJFLD Then
187:            pIndex = System.Convert.ToString(fld.Attributes(ISAFFieldAttributeEnum.SAF_RELFIELD))
188:            fld = _fields.Item(pIndex)
189:        End If

            Dim actvalue As Object
            Dim oldcode As String = "", newcode As String = ""


190:        If Not _rec.EOF AndAlso Not _rec.BOF Then
                ' check the write enable flag
191:            If CBool(fld.Attributes(ISAFFieldAttributeEnum.SAF_WRITE_ENABLE)) Then
192:                If Not _allowAllWrites AndAlso Not CBool(fld.Attributes(Not ISAFFieldAttributeEnum.SAF_FILE_LOCKED)) Then
                        On Error GoTo 0
193:                    Err.Clear()
194:                    Err.Source = "SAFServer"
195:                    Err.Description = _safConnect.Parent.Translate(_tableName, SAFLanguageEnum.SAF_DB, SAFLanguageEnum.SAF_ENG) & _
                                      "->" & _safConnect.Parent.Translate(pIndex, SAFLanguageEnum.SAF_DB, SAFLanguageEnum.SAF_ENG) & _
                                      ": " & _
                                      SQLGlobals.ErrMessage(SAFServerErrorEnum.SAF_ERR_RECNEEDWRITELOCK)
196:                    Err.Raise(SAFServerErrorEnum.SAF_ERR_RECNEEDWRITELOCK)
197:                    Exit Property
198:                End If
199:            End If
                ' check if the value to assign is changed.
200:            If CBool(fld.Attributes(ISAFFieldAttributeEnum.SAF_VERIFYVALUE)) Then
201:                If _rec.BOF OrElse _rec.EOF OrElse _rec.IsAdded Then
202:                    actvalue = Nothing
203:                Else
204:                    actvalue = Field(pIndex)
205:                End If
                    '14/06/06 non verificava se il valore originario era nullo
206:                If Not IsDBNull(actvalue) AndAlso Not actvalue Is Nothing Then
207:                    If System.Convert.ToString(actvalue) = System.Convert.ToString(Value) Then
208:                        Exit Property
209:                    ElseIf Not _allowAllWrites AndAlso Not CBool(fld.Attributes(Not ISAFFieldAttributeEnum.SAF_FILE_LOCKED)) Then
                            On Error GoTo 0  'in caso di errore nell'assegnare un valore non modificabile resetta il gestore degli errori
210:                        Err.Clear()
211:                        Err.Source = "SAFServer"
212:                        Err.Description = _safConnect.Parent.Translate(_tableName, SAFLanguageEnum.SAF_DB, SAFLanguageEnum.SAF_ENG) & _
                                    "->" & _safConnect.Parent.Translate(pIndex, SAFLanguageEnum.SAF_DB, SAFLanguageEnum.SAF_ENG) & _
                                    ": " & _
                                    SQLGlobals.ErrMessage(SAFServerErrorEnum.SAF_ERR_VALUEJUSTMODIFIED)
213:                        Err.Raise(SAFServerErrorEnum.SAF_ERR_VALUEJUSTMODIFIED)
214:                        Exit Property
215:                    End If
216:                End If
217:            End If
                'reset delle on read attributes
218:            fld.Attributes(Not ISAFFieldAttributeEnum.SAF_FILE_LOCKED) = False

219:            Select Case fld.FType

                    Case SAFDataType.SAF_DATE
220:                    If Not TypeOf (Value) Is Date Then
221:                        If TypeOf (Value) Is String Then
222:                            Value = Date.Parse(System.Convert.ToString(Value))
223:                        Else
224:                            Value = Date.FromOADate(Value)
225:                        End If
226:                    End If
                        '22/06/06 spostata la gestione del campo data da GetValue
                        'ignora le parti della data diverse da anno mese e giorno
227:                    If DateAndTime.Year(Value) < 1899 Then
                            'condizione per gestire i secoli diversi dal 20?
228:                        If DateAndTime.Year(Value) >= 200 AndAlso DateAndTime.Year(Value) <= 299 Then
229:                            Value = DateSerial(String.Concat(Left(System.Convert.ToString(DateAndTime.Year(Value)), 1), "0", Right(System.Convert.ToString(DateAndTime.Year(Value)), 2)), DateAndTime.Month(Value), DateAndTime.Day(Value))
230:                        ElseIf DateAndTime.Year(Value) >= 190 AndAlso DateAndTime.Year(Value) <= 199 Then
231:                            Value = DateSerial(String.Concat(Left(System.Convert.ToString(DateAndTime.Year(Value)), 2), "0", Right(System.Convert.ToString(DateAndTime.Year(Value)), 1)), DateAndTime.Month(Value), DateAndTime.Day(Value))
232:                        Else
233:                            If Not DatePart(DateInterval.Hour, Value) = 0 OrElse _
                                Not DatePart(DateInterval.Minute, Value) = 0 OrElse _
                                Not DatePart(DateInterval.Second, Value) = 0 Then
234:                                Value = New Date(1899, 12, 30, DatePart(DateInterval.Hour, Value), _
                                                             DatePart(DateInterval.Minute, Value), _
                                                             DatePart(DateInterval.Second, Value))
235:                            Else
236:                                Value = New Date(599264352000000000)
237:                            End If
238:                        End If
239:                    End If
                    Case SAFDataType.SAF_TEXT
240:                    If fld.Size > 0 Then
241:                        Value = Strings.Left(System.Convert.ToString(Value), fld.Size)
242:                    End If

                    Case SAFDataType.SAF_BOOL
243:                    Value = If(CBool(Value), 1, 0)

244:            End Select


245:            If TypeOf (Value) Is String Then
246:                If Len(Value) = 0 Then
247:                    If fld.IndexType = IndexTypeEnum.SAF_Index_Duplicate_Asc_Nulls Then
248:                        Value = DBNull.Value
249:                    End If
250:                End If
251:            End If
252:            If _safSQLConn.LogActive AndAlso _logEnabled Then
253:                actvalue = Field(pIndex)
254:                If IsDBNull(actvalue) Then
255:                    actvalue = Nothing
256:                End If
257:                If IsDBNull(Value) Then
258:                    Value = Nothing
259:                End If
260:                If fld.FType = SAFDataType.SAF_MEMO OrElse fld.FType = SAFDataType.SAF_LONGBINARY Then
261:                    _log = _log & vbCr & vbLf & pIndex & " changed"
262:                ElseIf Strings.StrComp(System.Convert.ToString(actvalue), System.Convert.ToString(Value)) <> 0 AndAlso pIndex <> "TS" Then
263:                    If CBool(fld.Attributes(ISAFFieldAttributeEnum.SAF_NUMERIC)) Then
264:                        If CDec((actvalue)) <> CDec(Value) Then
265:                            If Left(fld.Name, 2) = "ID" Then
                                    Dim tbl, altField As String
266:                                If CheckTableInfos(Mid(fld.Name, 3), "isRegister") Then
267:                                    tbl = Mid(fld.Name, 3)
268:                                    altField = tbl
269:                                ElseIf fld.Name Like "ID*Store" Then
270:                                    tbl = "DRStore"
271:                                    altField = Mid(fld.Name, 3)
272:                                ElseIf fld.Name Like "IDWorker" Then
273:                                    tbl = "EREmployee"
274:                                    altField = "Worker"
275:                                ElseIf fld.Name Like "IDSAFFile" Then
276:                                    tbl = "SAFFile"
277:                                    altField = "SAFFile"
278:                                Else
279:                                    GoTo NotRegFld
280:                                End If
                                    On Error Resume Next
                                    Dim recid As IRecordset
281:                                If tbl = "SAFFile" Then
282:                                    recid = NewRecordset("SELECT ID, Name FROM " & tbl & " WHERE ID In (" & CDec(actvalue).ToString(CultureInfo.InvariantCulture) & ", " & CDec(Value).ToString(CultureInfo.InvariantCulture) & ")", 0)
283:                                Else
284:                                    recid = NewRecordset("SELECT ID, Code FROM " & tbl & " WHERE ID In (" & CDec(actvalue).ToString(CultureInfo.InvariantCulture) & ", " & CDec(Value).ToString(CultureInfo.InvariantCulture) & ")", 0)
285:                                End If


286:                                If Not recid Is Nothing AndAlso Not recid.EOF Then
287:                                    If recid.Id = CInt(actvalue) Then
288:                                        oldcode = recid.StrField(1)
289:                                    Else
290:                                        newcode = recid.StrField(1)
291:                                    End If
292:                                    recid.MoveNext()
293:                                    If Not recid.EOF Then
294:                                        If recid.Id = CInt(actvalue) Then
295:                                            oldcode = recid.StrField(1)
296:                                        Else
297:                                            newcode = recid.StrField(1)
298:                                        End If
299:                                    End If
300:                                Else
301:                                    CloseRecordset(recid)
302:                                    GoTo NotRegFld
303:                                End If
304:                                CloseRecordset(recid)
                                    On Error GoTo SAFObject_Err
305:                                If tbl = "SAFFile" Then
306:                                    If Not (oldcode = "" And newcode = "" And System.Convert.ToString(actvalue) = "0" And System.Convert.ToString(Value) = "0") Then
307:                                        _log = _log & vbCr & vbLf & altField & ".ID: " & System.Convert.ToString(actvalue) & " -> " & System.Convert.ToString(Value)
308:                                    End If
309:                                Else
310:                                    _log = _log & vbCr & vbLf & altField & ".Code: " & Trim(oldcode) & " -> " & Trim(newcode)
311:                                End If
312:                            Else
NotRegFld:
313:                                _log = _log & vbCr & vbLf & pIndex & ": " & Trim(System.Convert.ToString(actvalue)) & " -> " & Trim(System.Convert.ToString(Value))
314:                            End If
315:                        End If
316:                    Else
317:                        _log = _log & vbCr & vbLf & pIndex & ": " & Trim(System.Convert.ToString(actvalue)) & " -> " & Trim(System.Convert.ToString(Value))
318:                    End If
319:                End If
320:            End If

321:            If Strings.Left(pIndex, 2) = "ID" Then
322:                If CBool(fld.Attributes(ISAFFieldAttributeEnum.SAF_ADVO3)) Then
323:                    If Not IsDBNull(Value) AndAlso Not Value Is Nothing AndAlso CInt(Value) = 0 Then
324:                        Value = DBNull.Value
325:                    End If
326:                End If
327:            ElseIf Strings.Left(pIndex, 2) = "I_" Then
328:                If Not IsDBNull(Value) AndAlso Not Value Is Nothing AndAlso CInt(Value) = 0 Then
329:                    Value = DBNull.Value
330:                End If
331:            End If

332:            Me.WriteField(pIndex, Value)
333:        End If
334:        Exit Property
SAFObject_Err:
335:        Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Field_Let(" & pIndex & "," & If(IsDBNull(Value), "NULL", System.Convert.ToString(Value)) & ")", Erl())
                Case SAFSQLConnect.ErrorResumeEnum.Resume : Resume
337:            Case SAFSQLConnect.ErrorResumeEnum.ResumeNext : Resume Next
338:        End Select
339:    End Set
    End Property
End Class
