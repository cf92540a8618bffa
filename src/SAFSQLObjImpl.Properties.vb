' Implements the ISAFObject navigation and configuration properties over the recordset held in
' _rec. Reads mostly pass straight through, while writes change fields and then reopen the
' recordset through OpenRSet. Order, Filter and the filter attributes share _order, _initOrder,
' _filter, _initFilter, _archiveFilter, _activeFilter and _complexFilter, so each write rebuilds
' the combined filter before the reopen. Most members send errors to _safSQLConn.SAFObject_Err
' with a context tag and Erl, and its answer chooses between retrying, skipping or falling through
' to a default. Option Compare Text makes every plain string comparison here case-insensitive,
' including the query prefix and table name tests.
Option Compare Text
Option Explicit On

#Region " DECLARATIONS "

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class SAFSQLObjImpl
    Implements IDisposable, ISAFObject

#End Region

#Region " SAFObject Implementation "

    ''' <summary>
    ''' The getter yields the current bookmark only when positioned on a record, and Nothing at BOF
    ''' or EOF. The setter marks the object valid and discards _updateGDocument and _updates before
    ''' anything else. Pending updates are therefore dropped even when _isAdding makes it leave
    ''' without moving. Nothing or DBNull also leaves the position unchanged.
    ''' </summary>
    Public Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            On Error GoTo SAFObjErr

1:              If _rec.EOF = False AndAlso _rec.BOF = False Then
2:                  Return _rec.Bookmark
3:              Else
4:                  Return Nothing
            End If

            Exit Property

' Erl gives the most recent numeric line label reached, so the handler learns which step failed,
' for example 2 when reading _rec.Bookmark. Any answer other than Resume or ResumeNext falls
' through to the default return below.
SAFObjErr:

5:              Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Bookmark_Get", Erl)
                ' Resume runs the failing statement again, so whether a retry happens depends
                ' entirely on what SAFObject_Err decided.
                Case SAFSQLConnect.ErrorResumeEnum.Resume
6:                      Resume
                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
7:                      Resume Next
8:              End Select

9:              Return Nothing
        End Get
        Set(ByVal value As Object)
            ' -1 marks that no position was captured; a real bookmark is saved only when the
            ' recordset stands on a record.
            Dim oldBookMark As Integer = -1

            ' Setter failures skip SAFObject_Err: the handler below only tries to restore the
            ' previous position, and the caller sees no error.
            On Error GoTo errLabel

10:             _isValid = True
11:             _updateGDocument = Nothing
12:             _updates = Nothing

13:             If _isAdding = True Then
14:                 Exit Property
15:             End If

17:             If Not (_rec.BOF OrElse _rec.EOF) Then
18:                 oldBookMark = _rec.Bookmark
19:             End If

20:             If value IsNot Nothing AndAlso Not IsDBNull(value) Then
21:                 _rec.Bookmark = CInt(value)
22:             End If

23:             Exit Property
' If the move started from BOF or EOF, nothing was saved and the recordset stays wherever the
' failed assignment left it.
errLabel:
24:             If oldBookMark <> -1 Then
25:                 _rec.Bookmark = oldBookMark
26:             End If
        End Set
    End Property

    ''' <summary>
    ''' Passes _rec.BOF through; when the handler falls through, Return Nothing in a Boolean getter
    ''' yields False.
    ''' </summary>
    Public ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            On Error GoTo SAFObjErr

1:              Return _rec.BOF

            Exit Property

SAFObjErr:

2:              Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> BOF", Erl)
                Case SAFSQLConnect.ErrorResumeEnum.Resume
3:                      Resume
                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
4:                      Resume Next
5:              End Select

6:              Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as BOF: a read failure that is neither retried nor skipped reports False.
    ''' </summary>
    Public ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            On Error GoTo SAFObjErr

1:              Return _rec.EOF

            Exit Property

SAFObjErr:

2:              Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> EOF", Erl)
                Case SAFSQLConnect.ErrorResumeEnum.Resume
3:                      Resume
                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
4:                      Resume Next
5:              End Select

6:              Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the stored order text. The setter reopens the recordset on every accepted
    ''' value, even an unchanged one, and an empty value restores _initOrder.
    ''' </summary>
    Public Property Order() As String Implements ISAFObject.Order
        Get
            On Error GoTo SAFObjErr

1:              Return _order

            Exit Property

SAFObjErr:

2:              Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Order_Get", Erl)
                Case SAFSQLConnect.ErrorResumeEnum.Resume
3:                      Resume
                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
4:                      Resume Next
5:              End Select

6:              Return ""
        End Get
        Set(ByVal value As String)
            ' After trimming, the setter leaves at once when both the current and new order are
            ' empty. It silently ignores any value containing an aggregate call: 'count(ID) DESC'
            ' is dropped without a reopen, while 'LEN(Name)' passes, because only sum(, avg(,
            ' count(, min( and max( are matched, case-insensitively.
            On Error GoTo SAFObjErr

7:              value = Trim(value)

8:              If Len(_order & value) = 0 Then Exit Property

11:             If InStr(1, value, "(", CompareMethod.Binary) <> 0 Then
12:                 If InStr(1, value, "sum(", CompareMethod.Text) <> 0 OrElse InStr(1, value, "avg(", CompareMethod.Text) <> 0 OrElse InStr(1, value, "count(", CompareMethod.Text) <> 0 OrElse InStr(1, value, "min(", CompareMethod.Text) <> 0 OrElse InStr(1, value, "max(", CompareMethod.Text) <> 0 Then
13:                     Exit Property
14:                 End If
15:             End If

16:             If Trim(value) = "" Then
17:                 _order = _initOrder
18:             Else
19:                 _order = value
20:             End If

            'modify initOrder
21:             If Left(_query, 17) = "SELECT UT.* FROM " OrElse Left(_query, 18) = "SELECT QB.DealDate" Then
                ' Only the exact text 1,2,3,4 on those two query shapes becomes the new
                ' _initOrder, so a later empty Order value falls back to it instead of the earlier
                ' initial order.
                If value = "1,2,3,4" Then
22:                     _initOrder = value
23:                 End If
            End If

            'OPEN RECORDSET
24:             OpenRSet()

25:             Exit Property

' Here the context tag carries the attempted value. On fall-through the setter simply ends, so an
' _order assigned before a failing OpenRSet keeps the new value.
SAFObjErr:

26:             Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Order_Let(" & value & ")", Erl)
                Case SAFSQLConnect.ErrorResumeEnum.Resume
27:                     Resume
                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
28:                     Resume Next
29:             End Select

        End Set
    End Property

    ''' <summary>
    ''' The getter returns only the caller's filter, not the combined _activeFilter.
    ''' </summary>
    Public Property Filter() As String Implements ISAFObject.Filter
        Get
            On Error GoTo SAFObjErr

1:              Return _filter

            Exit Property

SAFObjErr:

2:              Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Filter_Get", Erl)
                Case SAFSQLConnect.ErrorResumeEnum.Resume
3:                      Resume
                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
4:                      Resume Next
5:              End Select

6:              Return ""
        End Get
        Set(ByVal value As String)
            ' This handler covers only the normalising steps. Line breaks become spaces, so 'A=1'
            ' CRLF 'AND B=2' arrives as 'A=1 AND B=2', and an empty old and new filter ends the
            ' call without reopening. _complexFilter is cleared first and recomputed only on the
            ' full path.
            On Error GoTo SAFObjErr

            Dim oldFilter As String
            ' These copies let the full path undo itself. If OpenRSet leaves an error in Err,
            ' _filter and _activeFilter go back to their old values and the recordset is reopened
            ' with them, while _complexFilter keeps whatever the failed attempt computed.
            Dim oldActiveFilter As String

7:              _complexFilter = False
8:              value = Trim(value)

9:              If value <> "" Then
10:                 value = Replace(Trim(value), vbCrLf, " ", 1, -1, CompareMethod.Binary)
11:             End If

12:             If Len(_filter & value) = 0 Then Exit Property

            ' From here errors no longer reach SAFObjErr; each failing statement is skipped, and
            ' Err.Number is inspected only after OpenRSet.
            On Error Resume Next
            'TRY CHANGING FILTER ON OPENED RECORDSET FIRST (IF AVAILABLE)
15:             If Not _rec Is Nothing Then
                ' The fast path needs a recordset, no '#' in the value, and a recordset filter
                ' equal to _filter; the filter is then applied in place. On success the cursor
                ' goes to the first record and the call exits without rebuilding _activeFilter or
                ' reopening. Otherwise the full path combines the archive, init and user filters,
                ' and a '{' found by InWhereStr marks the result complex.
                If InStr(1, value, "#", CompareMethod.Binary) = 0 Then
16:                     If _filter = _rec.GetFilter Then
17:                         If _rec.Filter(value) = True Then
18:                             If _rec.EOF = False Then
19:                                 _rec.MoveFirst()
20:                             End If
21:                             _filter = value
22:                             Exit Property
23:                         End If
24:                     End If
                End If
25:             End If

            'SAVE OLD FILTER AND ACTIVE FILTER
26:             oldFilter = _filter
27:             oldActiveFilter = _activeFilter

            'ASSIGN FILTER
28:             _filter = Trim(value)

            'compute activefilter
29:             _activeFilter = If(Len(_initFilter) <> 0, If(Len(_filter) <> 0, "(" & _initFilter & ") AND (" & _filter & ")", _initFilter), _filter)

            'compute activefilter from ARCHIVEFILTER
30:             _activeFilter = If(Len(_archiveFilter) <> 0, If(Len(_activeFilter) <> 0, "(" & _archiveFilter & ") AND (" & _activeFilter & ")", _archiveFilter), _activeFilter)

31:             If InWhereStr(_activeFilter, "{", 1) <> 0 Then
32:                 _complexFilter = True
33:             End If

            'OPEN RECORDSET
34:             OpenRSet()

            'CHECK FOR ERRORS
35:             If Err.Number <> 0 Then
36:                 _filter = oldFilter
37:                 _activeFilter = oldActiveFilter

38:                 OpenRSet()
39:             End If

40:             Exit Property

' Reached only from errors raised before the On Error Resume Next above, since that statement
' replaces this handler for the rest of the setter.
SAFObjErr:

41:             Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Filter_Let(" & value & ")", Erl)
                Case SAFSQLConnect.ErrorResumeEnum.Resume
42:                     Resume
                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
43:                     Resume Next
44:             End Select

        End Set
    End Property

    ''' <summary>
    ''' The getter returns the raw query text; the setter stores it without reopening the recordset.
    ''' </summary>
    Public Property Query() As String Implements ISAFObject.Query
        Get
            Return _query
        End Get
        Set(ByVal value As String)
            Dim tmpAr() As String

            _query = value
            ' _tableName and _realTableName are taken from the query only for the plain four-token
            ' form. For example, "SELECT * FROM Customers" splits into four parts (UBound 3) and
            ' gives Customers. A WHERE clause or a doubled space leaves them unchanged.
            If _safType = "ISAFObject" AndAlso Left(_query, 14) = "SELECT * FROM " Then
                ' The prefix test is case-insensitive, so 'select * from Customers' also sets the
                ' table names.
                tmpAr = Split(_query, " ", , CompareMethod.Text)
                If UBound(tmpAr) = 3 Then
                    _tableName = tmpAr(3)
                    _realTableName = _tableName
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' There is no handler here: a failure reading RecordCount reaches the caller directly instead
    ''' of going to SAFObject_Err.
    ''' </summary>
    Public ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return _rec.RecordCount
        End Get
    End Property


    ''' <summary>
    ''' Routes through the Attributes setter, so the same branches and error handling apply.
    ''' </summary>
    Public Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter answers the attributes callers read back, Nothing for the others. Reference
    ''' values other than strings and arrays go to the first branch of the setter, which accepts
    ''' only Fields and ignores any other index.
    ''' </summary>
    Public Property Attributes(ByVal pIndex As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' These are plain field reads with no error handler; every index not listed, including
            ' Fields, reads back as Nothing.
            Select Case pIndex
                Case ISAFObjectAttributeEnum.SYSISafobjectErrorDescription : Return _errorDescription
                Case ISAFObjectAttributeEnum.SysIsafobjectTable : Return _tableName
                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeRealTableName : Return _realTableName
                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeInheritQuery : Return _inheritQuery
            End Select
            Return Nothing
        End Get
        Set(ByVal pValue As Object)

81:             If IsReference(pValue) AndAlso Not TypeOf pValue Is String AndAlso Not TypeOf pValue Is Array Then
                ' This handler serves the object branch only; its tag gives the index as a number
                ' and leaves out the value.
                On Error GoTo SAFObjSetErr

82:                 Select Case pIndex
                    ' The object is stored as given; under any other index it is discarded without
                    ' error.
                    Case ISAFObjectAttributeEnum.sysIsafobjectAttributeFields
83:                         _fields = pValue
84:                 End Select

85:                 Exit Property

SAFObjSetErr:
86:                 Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Attributes_Set(" & Convert.ToString(CInt(pIndex)) & ")", Erl)
                    Case SAFSQLConnect.ErrorResumeEnum.Resume
87:                         Resume
                    Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
88:                         Resume Next
89:                 End Select

90:                 Exit Property
            End If

            ' In the scalar branch, strings, arrays and value types are converted per index with
            ' CBool, CInt or Convert.ToString, so an unconvertible value raises into SAFObjErr.
            On Error GoTo SAFObjErr
            ' These locals serve only the DeleteAll case.
            Dim tmpar(,) As Object
            Dim i As Integer
            Dim tmpRecord As IRecordset
            Dim fieldName As String
            Dim condFieldName As String
            Dim tblName As String
            Dim chkBalanceMode As Boolean
            Dim tmpsafOBJ As ISAFObject
91:             Select Case CType(pIndex, Integer)
                ' pValue is ignored; the join recordset is closed before the main one, and both
                ' references are cleared.
                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeMdlSet
92:                     CloseRecordset(_joinRec)
93:                     _joinRec = Nothing
94:                     CloseRecordset(_rec)
95:                     _rec = Nothing
                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeAllowAllWrites
96:                     _allowAllWrites = CBool(pValue)

                ' pValue is read as bit flags: a value with both the ReadOnly and ForwardOnly bits
                ' sets both fields, and a missing bit clears its field. Later writes to the
                ' ReadOnly or ForwardOnly attributes override these without touching
                ' _recordsetType.
                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeRecordsetType
97:                     _recordsetType = CInt(pValue)

98:                     If (_recordsetType And SAFRecordSetType.ReadOnly) = SAFRecordSetType.ReadOnly Then
99:                         _readOnly = True
100:                    Else
101:                        _readOnly = False
102:                    End If

103:                    If (_recordsetType And SAFRecordSetType.ForwardOnly) = SAFRecordSetType.ForwardOnly Then
104:                        _forwardOnly = True
105:                    Else
106:                        _forwardOnly = False
107:                    End If


                ' Repoints references to the current record's ID at pValue, or deletes the
                ' referencing rows, inside one level-one transaction; this code does not delete
                ' the current record itself. It does nothing at BOF or EOF, and it flushes
                ' buffered SQL before the transaction opens.
                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeDeleteAll
111:                    If (_rec.BOF OrElse _rec.EOF) Then Exit Property
114:                    _safSQLConn.SQLBufferCommit()
115:                    chkBalanceMode = CStr(_safConnect.Execute("BalanceMode", Nothing)) = "IndexedView"

116:                    _safConnect.BeginTrans(SAFTransactionType.sysLevel1TransOpen)
                    ' From this point failures go to SAFObjErr1, which rolls back; an error from
                    ' BeginTrans itself still goes to SAFObjErr.
                    On Error GoTo SAFObjErr1
117:                    tmpsafOBJ = _parent
118:                    tmpar = tmpsafOBJ.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeLinks)
119:                    If Not tmpar Is Nothing Then
                        Dim destTable As String
120:                        For i = 0 To UBound(tmpar, 1)
                            ' Each row of the parent's links array pairs a table in column 0 with
                            ' the referencing field in column 1. Example: link (Orders, CustID)
                            ' with GetID 42 and pValue 7 gives UPDATE Orders SET CustID=7 WHERE
                            ' CustID = 42, or targets L_Orders when Orders is a document table.
                            condFieldName = Convert.ToString(tmpar(i, 0))
121:                            If CheckTableInfos(condFieldName, "isDocument") Then
122:                                destTable = "L_" & condFieldName
123:                            Else
124:                                destTable = condFieldName
125:                            End If
126:                            If chkBalanceMode Then
                                ' In IndexedView balance mode these three tables are left
                                ' untouched.
                                If destTable = "DCurBalanceStore" OrElse destTable = "DCurDRStockReserve" OrElse destTable = "DCurPosBalance" Then
                                    GoTo nextIndex
                                End If
                            End If
127:                            If Right(destTable, 3) = "Rel" OrElse destTable = "BRAccInf" Then
                                ' Tables ending in Rel, and BRAccInf, lose the matching rows
                                ' instead of being updated. The exception is when this object's
                                ' real table is GRUnit, where they fall through to the UPDATE.
                                If _realTableName <> "GRUnit" Then
128:                                    _safConnect.ExecuteSQL("DELETE FROM " & destTable & " WHERE " & Convert.ToString(tmpar(i, 1)) & " = " & CStr(GetID()), SQLExecuteEnum.sysSQLWithoutTrans)
129:                                    GoTo nextIndex
                                End If
                            End If
130:                            _safConnect.ExecuteSQL("UPDATE " & destTable & " SET " & Convert.ToString(tmpar(i, 1)) & "=" & Convert.ToString(pValue) & " WHERE " & Convert.ToString(tmpar(i, 1)) & " = " & CStr(GetID()), SQLExecuteEnum.sysSQLWithoutTrans)
nextIndex:
133:                        Next
134:                    End If
135:                    tmpRecord = NewRecordset("SELECT Name FROM SAFOption WHERE Category = 'UserLinks' AND OptValue = '" & Replace(_tableName, "'", "''") & "'", 0)
136:                    With tmpRecord

137:                        Do While Not .EOF
138:                            fieldName = Mid(.StrField("Name"), InStr(1, .StrField("Name"), "#", CompareMethod.Binary) + 1)
139:                            tblName = Left(.StrField("Name"), InStr(1, .StrField("Name"), "#", CompareMethod.Binary) - 1)

140:                            If Right(tblName, 3) = "Rel" OrElse tblName = "BRAccInf" Then
                                ' For user links, each option name is split at its first '#':
                                ' 'Orders#CustID' gives table Orders, the left 6 characters, and
                                ' field CustID, read from position 8. A name without '#' makes
                                ' Left fail with a negative length, which lands in SAFObjErr1. The
                                ' same delete-or-update rule as for the parent links then applies.
                                If _realTableName <> "GRUnit" Then
141:                                    _safConnect.ExecuteSQL("DELETE  FROM " & tblName & " WHERE " & fieldName & " = " & CStr(GetID()), SQLExecuteEnum.sysSQLWithoutTrans)
142:                                    GoTo nextIndex2
                                End If
                            End If
143:                            _safConnect.ExecuteSQL("UPDATE " & tblName & " SET " & fieldName & "=" & Convert.ToString(pValue) & " WHERE " & fieldName & " = " & CStr(GetID()), SQLExecuteEnum.sysSQLWithoutTrans)
nextIndex2:
145:                            .MoveNext()
146:                        Loop
147:                    End With
148:                    _safConnect.CommitTrans(False)
149:                    CloseRecordset(tmpRecord)
150:                    _errorDescription = ""
151:                    Exit Property
' Stores the failure text in _errorDescription, where the ErrorDescription attribute can read it,
' then rolls back and closes tmpRecord. tmpRecord may still be Nothing if the failure came before
' the user-link query.
SAFObjErr1:
152:                    _errorDescription = Err.Description
153:                    _safConnect.Rollback()
154:                    CloseRecordset(tmpRecord)
155:                    Exit Property
                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeCheckLinks
156:                    _checkLinks = CBool(pValue)

                ' Overrides the flag derived from RecordsetType.
                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeReadOnly
157:                    _readOnly = CBool(pValue)

                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeForwardOnly
158:                    _forwardOnly = CBool(pValue)

                Case ISAFObjectAttributeEnum.SysIsafobjectSysFlag
159:                    _settingSysFlag = CBool(pValue)

                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeNestedUpdate
160:                    _nestedUpdate = CBool(pValue)

                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeAddEnabled
161:                    _addEnabled = CBool(pValue)

                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeDeleteEnabled
162:                    _deleteEnabled = CBool(pValue)

                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeUpdateEnabled
163:                    _updateEnabled = CBool(pValue)

                ' Fills _realTableName when it is empty, and the first switch away from ISAFObject
                ' while _isISAFObject is set copies the new name over it once. Example: starting
                ' from ISAFObject, setting Orders makes both names Orders; a later Items changes
                ' only _tableName.
                Case ISAFObjectAttributeEnum.SysIsafobjectTable
164:                    _tableName = Convert.ToString(pValue)

165:                    If Len(_realTableName) = 0 Then
166:                        _realTableName = _tableName
167:                    End If

168:                    If _tableName <> "ISAFObject" Then
169:                        If _isISAFObject Then
170:                            _realTableName = _tableName
171:                        End If
172:                        _isISAFObject = False
173:                    End If

                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeRealTableName
174:                    _realTableName = Convert.ToString(pValue)

                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeInheritQuery
175:                    _inheritQuery = Convert.ToString(pValue)

                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeForceLinkRequery
176:                    _forceLinkRequery = CBool(pValue)

                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeForceRecordRequery
177:                    _forceRecordRequery = CBool(pValue)


                ' The combined filter nests the archive filter outside the init filter outside the
                ' user filter. Archive Arch=0, init Type=1 and user Name='A' give (Arch=0) AND
                ' ((Type=1) AND (Name='A')), and empty parts drop out. _complexFilter is only ever
                ' set here, never cleared, and the reopen waits until _initDone.
                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeFilter_Init
178:                    _initFilter = Trim(Convert.ToString(pValue))

                    'compute activefilter
179:                    _activeFilter = If(Len(_initFilter) <> 0, If(Len(_filter) <> 0, "(" & _initFilter & ") AND (" & _filter & ")", _initFilter), _filter)

                    'compute activefilter from ARCHIVEFILTER
180:                    _activeFilter = If(Len(_archiveFilter) <> 0, If(Len(_activeFilter) <> 0, "(" & _archiveFilter & ") AND (" & _activeFilter & ")", _archiveFilter), _activeFilter)

181:                    If InWhereStr(_activeFilter, "{", 1) <> 0 Then
182:                        _complexFilter = True
183:                    End If

                    'OPEN RECORDSET
184:                    If _initDone = True Then
185:                        OpenRSet()
186:                    End If

                ' Same rebuild as Filter_Init, with the archive text replaced.
                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeArchiveFilter
187:                    _archiveFilter = Trim(Convert.ToString(pValue))

                    'compute activefilter
188:                    _activeFilter = If(Len(_initFilter) <> 0, If(Len(_filter) <> 0, "(" & _initFilter & ") AND (" & _filter & ")", _initFilter), _filter)

                    'compute activefilter from ARCHIVEFILTER
189:                    _activeFilter = If(Len(_archiveFilter) <> 0, If(Len(_activeFilter) <> 0, "(" & _archiveFilter & ") AND (" & _activeFilter & ")", _archiveFilter), _activeFilter)

190:                    If InWhereStr(_activeFilter, "{", 1) <> 0 Then
191:                        _complexFilter = True
192:                    End If

                    'OPEN RECORDSET
193:                    If _initDone = True Then
194:                        OpenRSet()
195:                    End If

                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeIsValid
196:                    _isValid = CBool(pValue)

                Case ISAFObjectAttributeEnum.SYSISafobjectErrorDescription
197:                    _errorDescription = Convert.ToString(pValue)

                ' Sets the current order as well, but does not reopen the recordset or change
                ' _initOrder.
                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeQueryOrder
198:                    _queryOrder = Convert.ToString(pValue)
199:                    _order = _queryOrder

                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeReferencingField
200:                    _referencingField = Convert.ToString(pValue)

                ' Written straight to _rec; a bad position raises into SAFObjErr.
                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeAbsolutePosition
201:                    _rec.AbsolutePosition = CInt(pValue)

202:            End Select

203:            Exit Property

' The tag carries both the index number and the value. On fall-through the setter ends with
' whatever was assigned before the failure.
SAFObjErr:

204:            Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Attributes_Let(" & Convert.ToString(CInt(pIndex)) & "," & Convert.ToString(pValue) & ")", Erl)
                Case SAFSQLConnect.ErrorResumeEnum.Resume
205:                    Resume
                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
206:                    Resume Next
207:            End Select

        End Set
    End Property


#End Region

End Class
