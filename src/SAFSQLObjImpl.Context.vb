' Implements the connection, parent and record-state members of an ISAFObject backed by a SQL
' recordset. Setting Parent derives the table name and the upper-cased type, and setting
' SAFConnect then reads connection options and, unless the type is ISAFObject, uses that type to
' classify the object as document or register. So Parent must be set before SAFConnect for that
' classification to see the right type. Each handler passes the failing label from Erl() to
' SAFObject_Err, whose answer picks Resume (retry the statement) or Resume Next (skip it). Option
' Compare Text makes the plain string comparisons here case-insensitive.
Option Compare Text

Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFSQLClient

Partial Public Class SAFSQLObjImpl
    Implements ISAFObject, IDisposable

    Private _Tag As Object

    Public Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ' The same object is kept twice: as the ISAFConnect returned here and as the SQL
            ' connection that supplies options and error handling.
            SAFConnect = _safConnect
        End Get
        Set(ByVal pValue As ISAFConnect)
            ' The numbered labels exist so that Erl() can tell the error handler which step
            ' failed.
            On Error GoTo Err_SAFObjImpl
2:              _safConnect = pValue
3:              _safSQLConn = pValue
4:              _useReferentialIntegrity = _safSQLConn.UseReferentialIntegrity
5:              _useSequentialFind = _safSQLConn.UseSequentialFind
6:              _userID = _safConnect.UserID
7:              _asynchronous = CBool(_safSQLConn.GetOption(_userID, "Database", "AsyncFetch", 0, False))
8:              _useNoLock = CBool(_safSQLConn.GetOption(_userID, "Database", "NoLock", 1, False))
9:              If Not _isISAFObject Then
10:                 If CheckTableInfos(_safType, "isDocument") Then
11:                     _isDocument = True
12:                 ElseIf CheckTableInfos(_safType, "isRegister") Then
13:                     _isRegister = True
14:                 End If
15:             End If
16:             Exit Property
' Any answer other than Resume or Resume Next falls out of the Select, and the property ends with
' the step unfinished.
Err_SAFObjImpl:
17:             Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> SAFConnect_Set", Erl())
                Case SAFSQLConnect.ErrorResumeEnum.Resume
18:                     Resume
                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
19:                     Resume Next
20:                     Exit Property
            End Select
        End Set
    End Property
    Public Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = _parent
        End Get
        Set(ByVal pValue As ISAFObject)
            ' _realTableName is filled only while it is empty, so a real name stored earlier
            ' survives a later change of parent.
            On Error GoTo Err_SAFObjImpl
2:              _parent = pValue
3:              _tableName = pValue.SAFType
4:              If Len(_realTableName) = 0 Then
5:                  _realTableName = _tableName
6:              End If
7:              _safType = UCase(pValue.SAFType)
8:              If _safType = "ISAFObject" Then
9:                  _isISAFObject = True
10:             Else
11:                 _isISAFObject = False
12:             End If
13:             Exit Property
' A type of "isafobject" in any casing still sets _isISAFObject, because of Option Compare Text.
Err_SAFObjImpl:
14:             Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Parent_Set", Erl())
                Case SAFSQLConnect.ErrorResumeEnum.Resume
15:                     Resume
                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
16:                     Resume Next
17:                     Exit Property
            End Select
        End Set
    End Property

    Public ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ' The link property is created on the first read only; every later read returns that
            ' same instance.
            On Error GoTo Err_SAFObjImpl
1:              If Not _linkPropExists Then
2:                  _linkProperty = New SAFSQLProperty
3:                  _linkPropExists = True
4:              End If
5:              Return _linkProperty
' If the error is not resumed, control falls through to Return Nothing.
Err_SAFObjImpl:
6:              Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> LinkProperty_Get", Erl())
                Case SAFSQLConnect.ErrorResumeEnum.Resume
7:                      Resume
                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
8:                      Resume Next
9:              End Select
10:             Return Nothing
        End Get
    End Property
    Public ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Always the fixed class name, unlike _safType, which comes from the parent.
            SAFType = "SAFObjImpl"
            Exit Property
        End Get
    End Property
    Public ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Set to True by AddNew.
            IsValid = _isValid
            Exit Property
        End Get
    End Property
    Public Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = _Tag
        End Get
        Set(ByVal Value As Object)
            _Tag = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting this property only re-marks which fields count as joins, and it does nothing when
    ''' the value does not change. When it is enabled, a field named "t.col" is a join, and so is a
    ''' plain field other than the id field unless this is a cache record; only the id field or the
    ''' fields of a cache record stay plain. When it is disabled, only dotted names outside a cache
    ''' record are joins. A field that becomes a join closes and drops _joinRec.
    ''' </summary>
    Private Property UseQuickRead() As Boolean
        Get
            UseQuickRead = _useQuickRead
        End Get
        Set(ByVal Value As Boolean)
            Dim xLastUsed As Integer
            Dim xCounter As Integer

2:              If Value = _useQuickRead Then
3:                  Exit Property
4:              End If
            ' UBound raises on an array that holds nothing, which this statement ignores.
            ' xLastUsed then keeps its preset -1 and the loop is skipped.
            On Error Resume Next
5:              If Not _fieldsColl Is Nothing Then
6:                  If Value = True Then
7:                      xLastUsed = -1
8:                      xLastUsed = UBound(_fieldsColl)
9:                      If xLastUsed <> -1 Then
10:                         For xCounter = 0 To UBound(_fieldsColl)
11:                             With _fieldsColl(xCounter)
12:                                 If InStr(1, .OrigName, ".", vbBinaryCompare) Then
13:                                     .IsJoin = True
                                    'not only a join
14:                                     CloseRecordset(_joinRec)
15:                                     _joinRec = Nothing
16:                                 ElseIf .OrigName <> _idField And Not _isCacheRec Then
                                    'only idfield takes the info from here
17:                                     .IsJoin = True
18:                                     CloseRecordset(_joinRec)
19:                                     _joinRec = Nothing
20:                                 Else
21:                                     .IsJoin = False
22:                                 End If
23:                             End With
24:                         Next
25:                     End If
26:                 Else
27:                     xLastUsed = -1
28:                     xLastUsed = UBound(_fieldsColl)
29:                     If xLastUsed <> -1 Then
30:                         For xCounter = 0 To UBound(_fieldsColl)
31:                             With _fieldsColl(xCounter)
32:                                 If InStr(1, .OrigName, ".", vbBinaryCompare) = 0 Or _isCacheRec Then
33:                                     .IsJoin = False
34:                                 Else 'we are doing join
35:                                     .IsJoin = True
36:                                     CloseRecordset(_joinRec)
37:                                     _joinRec = Nothing
38:                                 End If
39:                             End With
40:                         Next
41:                     End If
42:                 End If
43:             End If
44:             _useQuickRead = Value
        End Set
    End Property
    Private ReadOnly Property DataConn() As Object
        Get
            ' Always Nothing; it is the first argument of every SAFObject_Err call here.
            DataConn = Nothing
        End Get
    End Property
    ''' <summary>
    ''' When adding is disabled, this raises NotAllowed with the translated table name before any
    ''' error handler is installed, so the error goes to the caller.
    ''' </summary>
    Public Function AddNew() As Boolean Implements ISAFObject.AddNew
1:          If Not _addEnabled Then
2:              Err.Clear()
3:              Err.Source = "SAFServer"
4:              Err.Description = _safConnect.Parent.Translate(_tableName) & ": " & ErrMessage(SAFServerErrorEnum.SAFServerError_NotAllowed)
5:              Err.Raise(SAFServerErrorEnum.SAFServerError_NotAllowed)
6:              Return False
7:          End If
        ' It drops pending updates, starts a new row on _rec and flags adding. On a transactional
        ' connection (attribute greater than 0), only the first AddNew records the bookmark and
        ' registers the object with TransactionRSet, because a nonzero _addNewBkm skips
        ' registering again.
        On Error GoTo Err_SAFObjImpl
8:          _isValid = True
9:          _updateGDocument = Nothing
10:         _updates = Nothing
11:         _rec.AddNew()
12:         _isAdding = True
13:         If CInt(_safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectAttribute_Transactional)) > 0 Then
14:             If _addNewBkm = 0 Then
15:                 _addNewBkm = _rec.Bookmark
16:                 _safSQLConn.TransactionRSet(Me)
17:             End If
18:         End If
19:         Return True
' An unresumed error makes AddNew return False.
Err_SAFObjImpl:
20:         Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> AddNew", Erl())
            Case SAFSQLConnect.ErrorResumeEnum.Resume
21:                 Resume
            Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
22:                 Resume Next
23:         End Select
24:         Return False
    End Function

End Class
