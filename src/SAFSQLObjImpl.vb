' Wraps a main recordset, plus an optional join recordset, behind the COM ISAFObject interface.
' Init combines the stored query, order and filter pieces into an active filter and sort order,
' then calls OpenRSet. GetRows copies a block of rows into a two-dimensional array, taking each
' requested field from the main recordset in bulk, from the join recordset row by row, or through
' the Field property. Errors in both go to _safSQLConn.SAFObject_Err, whose answer decides whether
' to retry the failing statement, skip it, or give up. Option Compare Text makes plain string
' comparisons here case-insensitive, but the ORDER BY search asks for a binary comparison.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

<ProgId("SAFSQLConnect_NET.SAFSQLObjImpl")>
<Guid("9EF9DC83-1C8E-417B-B011-9739C9CB50CD")>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
Partial Public Class SAFSQLObjImpl
    Implements SAFTypeLibNET.ISAFObject, IDisposable
    Private Shared OpenObjects As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Shared, so one setting applies to every instance in the process.
    ''' </summary>
    Private Shared _LogOpenObjects As Boolean

    Public Shared Property LogOpenObjects As Boolean
        Get
            Return _LogOpenObjects
        End Get
        Set(value As Boolean)
            _LogOpenObjects = value
        End Set
    End Property

    Private Const ViewNesting As Integer = 2

    Private _safConnect As ISAFConnect
    Private _safSQLConn As SAFSQLConnect
    Private _parent As ISAFObject
    Private _fields As ISAFFields
    Private _linkProperty As ISAFProperty
    Private _userID As Integer
    Private _rec As IRecordset
    Private _updates As Dictionary(Of String, Object)
    Private _updateGDocument As Dictionary(Of String, Object)
    Private _idField As String
    Private _addNewBkm As Integer
    Private ReadOnly _missingFields As HashSet(Of String)
    Private _query As String = ""
    Private _initFilter As String = ""
    Private _archiveFilter As String = ""
    Private _filter As String = ""
    Private _activeFilter As String = ""
    Private _complexFilter As Boolean
    Private _initOrder As String = ""
    Private _order As String = ""
    Private _queryOrder As String = ""
    Private _safType As String = ""
    Private _tableName As String = ""
    Private _realTableName As String = ""
    Private _inheritQuery As String = ""
    Private _activeQuery As String = ""

    Private _actualCount As Integer

    Private _readOnly As Boolean = False
    Private _forwardOnly As Boolean = False
    Private _asynchronous As Boolean = False
    Private _useNoLock As Boolean
    Private _recordsetType As SAFRecordSetType
    Private _useReferentialIntegrity As Boolean = True
    Private _useSequentialFind As Boolean
    Private _isDocument As Boolean = False
    Private _isRegister As Boolean = False
    Private _isISAFObject As Boolean = True
    Private _isCacheRec As Boolean
    Private _useQuickRead As Boolean = False
    Private _isValid As Boolean = True

    Private _addEnabled As Boolean = True
    Private _deleteEnabled As Boolean = True
    Private _updateEnabled As Boolean = True

    Private _settingSysFlag As Boolean
    Private _allowAllWrites As Boolean
    Private _forceRecordRequery As Boolean
    Private _forceLinkRequery As Boolean

    Private _checkLinks As Boolean = True
    Private _linkPropExists As Boolean
    Private _referencingField As String = ""

    Private _nestedUpdate As Boolean
    Private _initDone As Boolean
    Private _fieldInitDone As Boolean
    Private _isAdding As Boolean
    Private _joinRec As IRecordset
    Private _joinQuerySQL As String = ""
    Private _joinFrom As String = ""
    Private _joinList As String = ""
    Private _fieldsColl() As FieldInfoType
    Private _indexInfo As ISAFParams

    Private _log As String = ""
    Private _logEnabled As Boolean
    Private _errorDescription As String = ""

    ''' <summary>
    ''' Set once in the constructor from the shared SQLGlobals.InstanceCounter, so IDs follow
    ''' construction order.
    ''' </summary>
    Private ReadOnly _instanceID As Integer

    Public Sub New()
        MyBase.New()

        _useReferentialIntegrity = True
        _readOnly = False
        _forwardOnly = False
        _asynchronous = False
        _isDocument = False
        _isRegister = False
        _isISAFObject = True
        _isValid = True
        _addEnabled = True
        _deleteEnabled = True
        _updateEnabled = True
        _checkLinks = True
        UseQuickRead = False

        _log = ""
        _logEnabled = True

        ' The shared counter is incremented before its value is read, so the first instance gets
        ' an ID one higher than the counter's starting value.
        SQLGlobals.InstanceCounter += 1
        _instanceID = SQLGlobals.InstanceCounter
        _missingFields = New HashSet(Of String)
    End Sub
    ''' <summary>
    ''' On Error Resume Next lets a failure closing one recordset still go on to close the join
    ''' recordset and drop the connection reference.
    ''' </summary>
    Private Sub Close()
        On Error Resume Next

        CloseRecordset(_rec)
        _rec = Nothing
        CloseRecordset(_joinRec)
        _joinRec = Nothing
        _safConnect = Nothing

    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    ''' <summary>
    ''' Returns False without opening anything when no query has been set; otherwise it builds the
    ''' active filter and order, then opens the recordset.
    ''' </summary>
    Public Shadows Function Init() As Boolean Implements ISAFObject.Init
        On Error GoTo Err_Init
        _isValid = True
        If _query.Length = 0 Then
            Return False
        End If

        Dim userFilter As String

        ' The per-user table filter is added only when the object is not an ISAFObject and its
        ' parent is not in a parent-child relation. For example, init filter "A=1" plus user
        ' filter "B=2" gives "(A=1) AND (B=2)".
        If Not _isISAFObject Then
            If Not CBool(_parent.Attributes(ISAFObjectAttributeEnum.saoAttrParentChild)) Then
                userFilter = _safConnect.SafUser.TableFilter(_userID, _safType)
                If Len(userFilter) > 0 Then
                    If Len(_initFilter) = 0 Then
                        _initFilter = userFilter
                    Else
                        _initFilter = "(" & _initFilter & ") AND (" & userFilter & ")"
                    End If
                End If
            End If
        End If

        _query = _query.Trim()
        ' The search is binary, so only an upper-case " ORDER BY " is split off. For "SELECT *
        ' FROM T ORDER BY Name", Mid takes " Name", trimmed later, and Left keeps the query up to
        ' and including the space before ORDER.
        If InStr(1, _query, " ORDER BY ", CompareMethod.Binary) > 0 Then
            ' An order that is already set wins over the order found in the query.
            If Len(_order) = 0 Then
                _order = Mid(_query, InStr(1, _query, " ORDER BY ", CompareMethod.Binary) + 9)
            End If
            _query = Left(_query, InStr(1, _query, " ORDER BY ", CompareMethod.Binary))
        End If

        _queryOrder = _queryOrder.Trim()
        _initFilter = _initFilter.Trim()
        ' The init filter and user filter are ANDed, then the archive filter is put in front. Init
        ' "A=1", no user filter and archive "Arch=0" give "(Arch=0) AND (A=1)".
        _activeFilter = If(Len(_initFilter) <> 0,
                           If(Len(_filter) <> 0, "(" & _initFilter & ") AND (" & _filter & ")", _initFilter),
                           _filter)
        _archiveFilter = _archiveFilter.Trim()
        _activeFilter = If(Len(_archiveFilter) <> 0,
                           If(Len(_activeFilter) <> 0, "(" & _archiveFilter & ") AND (" & _activeFilter & ")", _archiveFilter),
                           _activeFilter)
        _order = _order.Trim()

        ' Order falls back to _queryOrder only when neither an explicit order nor a query ORDER BY
        ' gave one.
        If _order.Length = 0 Then
            _order = _queryOrder
        End If

        ' A "{" found by InWhereStr marks the filter as complex. Nothing here sets the flag back
        ' to False.
        If InWhereStr(_activeFilter, "{", 1) <> 0 Then
            _complexFilter = True
        End If

        ' _initDone is set before OpenRSet, so the open already sees the object as initialised.
        _initDone = True
        OpenRSet()
        Err.Clear()
        Return True

Err_Init:
        ' Resume retries the failing statement and ResumeNext skips it. Any other answer makes
        ' Init return False.
        Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Init", Erl)
            Case SAFSQLConnect.ErrorResumeEnum.Resume
                Resume
            Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
                Resume Next
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Returns an array shaped (row, column). Column 0 holds the bookmark when pIncludeBookmarks is
    ''' True, and requested fields follow in their given order. pRows -1 means Count rows, and
    ''' pStart, if given, is a bookmark to start from.
    ''' </summary>
    Public Function GetRows(Optional pRows As Integer = -1, Optional pStart As [Object] = Nothing, Optional pFields As [Object] = Nothing, Optional pIncludeBookmarks As Boolean = True) As [Object] Implements ISAFObject.GetRows
        Dim lcFld(), lcJoinFld(), tmpFields(), lcTmpField As String,
            lcArray(,), returnArray(,) As Object,
            lcRows, liStart, liCtr, liCtr2, liFldCol, liRetArr, liIDCol,
            liSource, liDest, tRets(), tJoinRets(), tmpFieldsPos() As Integer,
            lbIsArray As Boolean,
            llCalcIDs As Integer,
            liArrStart As Integer = -1,
            liJoinFieldsCount As Integer,
            liTmpFieldsCount As Integer

        If Not (TypeOf pStart Is System.Reflection.Missing) AndAlso pStart IsNot Nothing Then liArrStart = CInt(pStart)

        On Error GoTo Err_GetRows
        _isValid = True

        llCalcIDs = If(pIncludeBookmarks, 1, 0)
        ' A missing, Nothing or empty pFields gives only the bookmark column. An array adds one
        ' column per element. A single name adds one column, but a name containing "." adds none.
        If TypeOf pFields Is System.Reflection.Missing OrElse pFields Is Nothing Then
            liFldCol = llCalcIDs
        ElseIf IsArray(pFields) Then
            liFldCol = llCalcIDs + UBound(CType(pFields, Array)) + 1
            lbIsArray = False
        Else
            If Len(pFields) = 0 Then
                liFldCol = llCalcIDs
            Else
                If InStr(1, Convert.ToString(pFields), ".", CompareMethod.Binary) <> 0 Then
                    liFldCol = llCalcIDs
                Else
                    liFldCol = llCalcIDs + 1
                End If
                lbIsArray = True
            End If
        End If
        If pRows = -1 Then
            lcRows = Count
        Else
            lcRows = pRows
        End If
        ' With no columns or zero rows the function ends without a value, so the caller gets
        ' Nothing rather than an empty array.
        If liFldCol = 0 OrElse lcRows = 0 Then Exit Function
        liIDCol = -1
        ' For example, pFields = {"NAME","ID"} with bookmarks gives three columns: bookmark, NAME,
        ' ID.
        ReDim returnArray(lcRows - 1, liFldCol - 1)
        If liFldCol > llCalcIDs Then
            ReDim lcJoinFld(liFldCol - 1), lcFld(liFldCol - 1), tmpFields(liFldCol - 1), tJoinRets(liFldCol - 1), tRets(liFldCol - 1), tmpFieldsPos(liFldCol - 1)
            ' Sorts each requested name into one of four groups. Names starting with "@" are left
            ' empty. With UseQuickRead, the first name equal to _idField is filled from GetID.
            ' Names that FieldIndex can't find are read per row through Field. The rest are either
            ' join columns or plain columns, and the plain ones are read in one bulk call.
            For liCtr = llCalcIDs To liFldCol - 1
                If lbIsArray Then
                    lcTmpField = UCase(Convert.ToString(pFields))
                Else
                    lcTmpField = UCase(Convert.ToString(CType(pFields, Object())(liCtr - llCalcIDs)))
                End If

                If AscW(lcTmpField) = AscW("@") Then
                    Continue For
                End If

                If UseQuickRead AndAlso lcTmpField = _idField AndAlso liIDCol = -1 Then
                    liIDCol = liCtr
                    Continue For
                End If

                liDest = FieldIndex(lcTmpField)
                If liDest = -1 Then
                    tmpFields(liTmpFieldsCount) = lcTmpField
                    tmpFieldsPos(liTmpFieldsCount) = liCtr
                    liTmpFieldsCount += 1
                ElseIf _fieldsColl(liDest).IsJoin Then
                    lcJoinFld(liJoinFieldsCount) = _fieldsColl(liDest).NewName
                    tJoinRets(liJoinFieldsCount) = liCtr
                    liJoinFieldsCount += 1
                Else
                    lcFld(liRetArr) = _fieldsColl(liDest).OrigName
                    tRets(liRetArr) = liCtr
                    liRetArr += 1
                End If
            Next
        Else
            ReDim lcJoinFld(0), lcFld(0), tmpFields(0), tJoinRets(0), tRets(0), tmpFieldsPos(0)
        End If

        With _rec
            If liArrStart <> -1 Then .Bookmark = liArrStart

            ' At EOF the sized array is returned with every cell Nothing.
            If .EOF Then Return returnArray
            If .BOF Then .MoveFirst()

            ' The start bookmark is kept so the join and per-row passes can go back to the same
            ' first row after the bulk read.
            liStart = .Bookmark
            ' Load non-join selected fields
            If liRetArr > 0 Then
                ReDim Preserve lcFld(liRetArr - 1)
                lcArray = .GetRows(lcRows, lcFld)

                For liCtr = 0 To UBound(lcArray, 2)
                    liDest = tRets(liCtr)
                    For liCtr2 = 0 To UBound(lcArray, 1)
                        ' A null in a column whose name starts with "ID" becomes 0 and any other
                        ' null becomes Nothing. Because of Option Compare Text, "Identity" or
                        ' "idx" also map to 0.
                        If IsDBNull(lcArray(liCtr2, liCtr)) Then
                            If Left(lcFld(liCtr), 2) = "ID" Then
                                returnArray(liCtr2, liDest) = 0
                            Else
                                returnArray(liCtr2, liDest) = Nothing
                            End If
                        Else
                            returnArray(liCtr2, liDest) = lcArray(liCtr2, liCtr)
                        End If
                    Next
                Next
            End If

            ' Load join selected fields
            If liJoinFieldsCount > 0 Then
                ReDim Preserve lcJoinFld(liJoinFieldsCount - 1)
                .Bookmark = liStart
                ' The join recordset is filled for the same number of rows before the per-row loop
                ' looks up matches in it.
                FillJoinRec(lcRows)
                For liCtr = 0 To lcRows - 1
                    If .EOF Then Exit For
                    If pIncludeBookmarks Then returnArray(liCtr, 0) = .Bookmark
                    liSource = GetID()
                    If liIDCol <> -1 Then returnArray(liCtr, liIDCol) = liSource

                    With JoinRec
                        ' AndAlso binds tighter than OrElse. The join cursor is left where it is
                        ' if the join recordset is empty or already on the row with this ID;
                        ' otherwise it rewinds and searches for "ID=" plus the ID.
                        If .BOF AndAlso .EOF OrElse Not .EOF AndAlso Not .BOF AndAlso .Id = liSource Then
                            '' Do not position
                        Else
                            .MoveFirst()
                            .Find("ID=" & liSource)
                        End If
                        ' When no join row matches, that row's join columns stay Nothing.
                        If Not .EOF Then
                            lcArray = .GetRows(1, lcJoinFld)
                            For liCtr2 = 0 To liJoinFieldsCount - 1
                                liDest = tJoinRets(liCtr2)
                                If IsDBNull(lcArray(0, liCtr2)) Then
                                    If Left(lcJoinFld(liCtr2), 2) = "ID" Then
                                        returnArray(liCtr, liDest) = 0
                                    Else
                                        returnArray(liCtr, liDest) = Nothing
                                    End If
                                Else
                                    returnArray(liCtr, liDest) = lcArray(0, liCtr2)
                                End If
                            Next
                        End If
                    End With

                    ' Fields unknown to FieldIndex are read through Field while the main cursor is
                    ' on the current row, so each call sees that row.
                    If liTmpFieldsCount > 0 Then
                        For liCtr2 = 0 To liTmpFieldsCount - 1
                            returnArray(liCtr, tmpFieldsPos(liCtr2)) = Field(tmpFields(liCtr2))
                        Next
                    End If

                    .MoveNext()
                Next
            ElseIf pIncludeBookmarks OrElse liIDCol <> -1 OrElse liTmpFieldsCount > 0 Then
                .Bookmark = liStart
                For liCtr = 0 To lcRows - 1
                    ' If the recordset ends before lcRows rows, the remaining rows of the array
                    ' stay Nothing.
                    If .EOF Then Exit For
                    If pIncludeBookmarks Then returnArray(liCtr, 0) = .Bookmark
                    If liIDCol <> -1 Then returnArray(liCtr, liIDCol) = GetID()
                    If liTmpFieldsCount > 0 Then
                        For liCtr2 = 0 To liTmpFieldsCount - 1
                            returnArray(liCtr, tmpFieldsPos(liCtr2)) = Field(tmpFields(liCtr2))
                        Next
                    End If
                    .MoveNext()
                Next
            End If

        End With
        Return returnArray

Err_GetRows:
        ' The call arguments and the column count go into the error context so the handler can
        ' report them.
        Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> GetRows(" & Convert.ToString(pRows) & "," & Convert.ToString(pStart) & "," & CStr(liFldCol) & "," & Convert.ToString(pIncludeBookmarks) & ")", Erl)
            Case SAFSQLConnect.ErrorResumeEnum.Resume
                Resume
            Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
                Resume Next
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Names starting with "@" are ignored, matching GetRows, which leaves such columns empty. Any
    ''' other name sets _isAdding before the value goes to the Field setter.
    ''' </summary>
    Public Sub let_Field(pIndex As String, ByVal pValue As [Object]) Implements ISAFObject.let_Field
        If AscW(pIndex) = AscW("@") Then Exit Sub
        _isAdding = True
        Field(pIndex) = pValue
    End Sub
End Class
