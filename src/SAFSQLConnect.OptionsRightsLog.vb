' Keeps a per-connection SQL write buffer, cached option values, cached rights rows and a
' change-log queue for the SAF SQL connection. ExecuteSQL collects statements in _sqlBuffer and
' SQLBufferCommit sends them as one batch. The option readers and writers, GetPrivileges and
' SetOption call SQLBufferCommit first, so pending statements reach the database before it is read
' or written directly. GetAccess, GetAudit and GetPrivileges all resolve keys against the _rights
' dictionary that ReadRights fills from SAFURights, walking from the most specific row to the most
' general. Option Compare Text makes the = and Like string tests here case-insensitive, except
' where StrComp asks for binary comparison.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports SC = Mellaria.SAF.SAFSQLClient
Imports PT = Mellaria.SAF.SAFParamsTypeLib
Imports SF = Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class SAFSQLConnect
    Implements ISAFConnect


    'Cache tables for performance purposes

    Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
        ' Follows the error pattern used across this class: SAFObject_Err is given the method name
        ' and Erl, and its answer decides whether to retry the failing line, skip it, or break
        ' into the debugger and return.
        On Error GoTo errH
1:
        ' Returns a reference to a new ISAFObject
        GetISAFObjectImpl = New SAFSQLObjImpl

        Exit Function

errH:
2:
        Select Case SAFObject_Err(DataConn, "GetISAFObjectImpl", Erl)
            Case ErrorResumeEnum.Resume
3:
                Resume
            Case ErrorResumeEnum.ResumeNext
4:
                Resume Next
            Case Else
5:
                Debugger.Break()   ' Debug break
6:
                Exit Function
        End Select
7:
    End Function

    Public Function ExecuteSQL(pSQLString As String, Optional pOptions As SQLExecuteEnum = 0) As Boolean _
        Implements ISAFConnect.ExecuteSQL
        'The ExecuteSQL method of the ISAFConnect interface allows the execution of an SQL batch against the database behind a SAFSQLServer
        'server.  An SQL batch consists of one or more SQL statements separated by semi colon ";" characters.
        'The SQL batch is declared as the pSQLString parameter.

        'One or more options can be specified with the pOptions parameter.  This is an integer value that is a bit-wise combination
        'of the options values.  The options are defined in the SQLExecuteEnum enumeration.

        On Error GoTo errH

1:
        If (pOptions And SQLExecuteEnum.saDirect) <> SQLExecuteEnum.saDirect Then
2:
        End If

3:
        Dim lBuffer = _sqlBuffer

4:
        ' The size test runs before the new statement is added, so the buffer can exceed MaxSQLLen
        ' by one statement until the next call. The batch option flushes older statements first,
        ' so the new one runs in a batch of its own.
        If Len(_sqlBuffer) > MaxSQLLen OrElse (pOptions And SQLExecuteEnum.saBatchExecute) = SQLExecuteEnum.saBatchExecute Then
5:
            SQLBufferCommit()
6:
        End If

7:
        ' Each statement is closed with a semicolon and a line break. SQLBufferCommit depends on
        ' that ending when it handles view DDL.
        _sqlBuffer = _sqlBuffer & pSQLString & ";" & vbCrLf

8:
        If (pOptions And SQLExecuteEnum.saBatchExecute) = SQLExecuteEnum.saBatchExecute Then
9:
            SQLBufferCommit()
10:
        End If

11:
        ExecuteSQL = True
        Exit Function

errH:
12:
        ' The failed batch is dropped so a later commit does not resend it. lBuffer keeps the
        ' earlier contents for the error message.
        _sqlBuffer = ""

13:
        Select Case SAFObject_Err(DataConn, "ExecuteSQL" & vbCrLf &
                lBuffer & vbCrLf & pSQLString & "," & pOptions & ")",
                Erl)
            Case ErrorResumeEnum.Resume
14:
                Resume
            Case ErrorResumeEnum.ResumeNext
15:
                ' Returns the current value, which is still False at this point because ExecuteSQL
                ' is only set to True after success.
                Return ExecuteSQL
            Case Else
16:
                Debugger.Break()   ' Debug break
17:
                Exit Function
        End Select
18:
    End Function


    Public Function SetOption(optionUserID As Integer, category As String, name As String, optValue As Object,
                Optional userOnly As Boolean = False) As Boolean Implements ISAFConnect.SetOption
1:
        ' While _initActive is set, nothing is written and the call reports failure.
        If _initActive Then
2:
            Return False
        End If

4:
        Try
5:
            If Not optValue Is Nothing AndAlso optValue.GetType.IsEnum Then
6:
                ' Enum values are stored as their Integer value.
                optValue = CInt(optValue)
7:
            End If

8:
            SQLBufferCommit()

9:
            SC.SQLFunctions.WriteOption(connStr, optionUserID, category, name, optValue, userOnly)

            Const KeyPrefix As String = "Global@"

            Dim keyName As String = KeyPrefix & UCase(category) & "@" & UCase(name) & "@"

10:
            ' Cached reads store one entry per user, userOnly flag and default value. All entries
            ' for this category and name share this prefix, so each of them is evicted. ToList
            ' copies the matches first, because removing keys while enumerating the dictionary
            ' would throw.
            Dim keysToDelete = (From kvp In _options Where kvp.Key.StartsWith(keyName)).ToList()

11:
            For Each kvp In keysToDelete
12:
                _options.Remove(kvp.Key)
13:
            Next
14:
            Return True

        Catch ex As Exception
16:
            Return False

        End Try


    End Function

    Public Function GetOption(optionUserID As Integer, category As String, name As String, Optional defValue As Object = "", Optional userOnly As Boolean = False) As Object Implements ISAFConnect.GetOption
1:
        If _initActive Then
2:
            Return defValue
        End If

        Dim optionKey As String

        On Error GoTo errH

        Const KeyPrefix As String = "Global@"
        ' Example: category "Main", name "Size", user 3, userOnly False and default "" give
        ' "Global@MAIN@SIZE@3@0@". The default is part of the key, so reads with different
        ' defaults are cached apart.
        optionKey = KeyPrefix & UCase(category) & "@" & UCase(name) & "@" & Convert.ToString(optionUserID) & If(userOnly, "@1@", "@0@") & UCase(CStr(defValue))

4:
        If _options.ContainsKey(optionKey) Then
5:
            GetOption = _options.Item(optionKey)
6:
        Else
7:
            ' Pending buffered SQL is committed before the read, so a value written earlier in the
            ' same batch is seen.
            SQLBufferCommit()

8:
            GetOption = SC.SQLFunctions.ReadOption(connStr, optionUserID, category, name, defValue, userOnly)

9:
            ' The database result is cached under the full key, and SetOption later evicts it by
            ' prefix.
            _options.Add(optionKey, GetOption)
10:
        End If

11:
        Exit Function

errH:
12:
        _initActive = False

13:
        ' Any failure returns the caller's default instead of raising.
        GetOption = defValue

    End Function

    Public Function SetUserOption(optionUserID As Integer, category As String, name As String, optValue As Object,
                Optional userOnly As Boolean = False) As Boolean Implements ISAFConnect.SetUserOption
1:
        If _initActive Then
2:
            Return False
        End If

4:
        Try
5:
            ' Mirrors SetOption, but writes the user option store and uses the "User@" cache
            ' prefix. Global and user caches can therefore share _options without collisions.
            If Not optValue Is Nothing AndAlso optValue.GetType.IsEnum Then
6:
                optValue = CInt(optValue)
7:
            End If

8:
            SQLBufferCommit()

9:
            SC.SQLFunctions.WriteUserOption(connStr, optionUserID, category, name, optValue, userOnly)

            Const KeyPrefix As String = "User@"

            Dim keyName As String = KeyPrefix & UCase(category) & "@" & UCase(name) & "@"

10:
            Dim keysToDelete = (From kvp In _options Where kvp.Key.StartsWith(keyName)).ToList()

11:
            For Each kvp In keysToDelete
12:
                _options.Remove(kvp.Key)
13:
            Next
14:
            Return True

        Catch ex As Exception
16:
            Return False

        End Try

    End Function

    Public Function GetUserOption(optionUserID As Integer, category As String, name As String, Optional defValue As Object = "", Optional userOnly As Boolean = False) As Object Implements ISAFConnect.GetUserOption
1:
        If _initActive Then
2:
            Return defValue
        End If

        Dim optionKey As String

        On Error GoTo errH

        Const KeyPrefix As String = "User@"
        ' Same key layout as GetOption, with the "User@" prefix.
        optionKey = KeyPrefix & UCase(category) & "@" & UCase(name) & "@" & Convert.ToString(optionUserID) & If(userOnly, "@1@", "@0@") & UCase(CStr(defValue))

4:
        If _options.ContainsKey(optionKey) Then
5:
            GetUserOption = _options.Item(optionKey)
6:
        Else
7:
            SQLBufferCommit()

8:
            GetUserOption = SC.SQLFunctions.ReadUserOption(connStr, optionUserID, category, name, defValue, userOnly)

9:
            _options.Add(optionKey, GetUserOption)
10:
        End If

11:
        Exit Function

errH:
12:
        _initActive = False

13:
        GetUserOption = defValue

    End Function

    Private Function RightsKey(category As String, objectName As String, objectID As Long, fieldName As String, idSAFUser As Long) As String
        ' Each part is trimmed so padded table values and padded arguments give the same key.
        ' Example: ("DOCUMENT", "X", 7, "", 5) gives "DOCUMENT@X@7@@5".
        RightsKey = Trim(category) & "@" & Trim(objectName) & "@" & objectID & "@" & Trim(fieldName) & "@" & idSAFUser
    End Function

    Private Function ReadRights() As Boolean
        'ReadRights caches the SAFURights table
        On Error Resume Next

1:
        ' Loads only while the cache is empty, so later calls reuse the first load.
        If _rights.Count = 0 Then
            Dim lKey As String
            Dim lRights As Rights

            Dim t As SC.IRecordset
2:
            t = NewRecordset("SELECT Category, ObjectName, ObjectID, FieldName, isnull(IDSAFUser, 0) AS IDSAFUser, Granted, Denied, Auditing FROM SAFURights", 0, "")
3:
            ' If the query with FieldName fails, it is retried with an empty FieldName column, so
            ' every row then keys at object level.
            If Err.Number <> 0 Then
4:
                ' A NULL IDSAFUser becomes 0, the same user ID that GetAccess and GetAudit fall
                ' back to.
                t = NewRecordset("SELECT Category, ObjectName, ObjectID, '' AS FieldName, isnull(IDSAFUser, 0) AS IDSAFUser, Granted, Denied, Auditing FROM SAFURights", 0, "")
5:
            End If

            On Error GoTo 0
6:
            While Not t.EOF
                lKey = RightsKey(t.StrField("Category"), t.StrField("ObjectName"), CLng(t.FieldValue("ObjectID")), t.StrField("FieldName"), CLng(t.FieldValue("IDSAFUser")))
7:
                ' With duplicate keys, the first row read is kept and later ones are ignored.
                If _rights.ContainsKey(lKey) Then
8:
                Else
9:
                    lRights = New Rights(CInt(t.FieldValue("Granted")), CInt(t.FieldValue("Denied")), CInt(t.FieldValue("Auditing")))
10:
                    _rights.Add(lKey, lRights)
11:
                End If
12:
                t.MoveNext()
13:
            End While
14:
        End If

15:
        ReadRights = True
    End Function

    Public Function GetAccess(pUserID As Integer, pCategory As String, pObjectName As String, pObjectID As Integer, pAccessMask As Integer, Optional pFieldName As String = "") As Integer Implements ISAFConnect.GetAccess
        On Error GoTo errH

        Dim bDenied As Integer
        Dim bGranted As Integer
        Dim bResult As Integer
        Dim bAllowed As Integer

        Dim lObjectName As String
1:
        lObjectName = pObjectName

        Dim lUserID As Integer
2:
        lUserID = pUserID

3:
        If pFieldName Is Nothing Then
4:
            pFieldName = ""
5:
        End If

6:
        ' Resolves rights from specific to general: for each object, ID and field level, the
        ' user's row is tried before the user-0 row.
        ReadRights()

        Dim lKey As String
        Dim lRights As Rights

7:
        Do

            lKey = RightsKey(pCategory, lObjectName, pObjectID, pFieldName, lUserID)
8:
            If _rights.ContainsKey(lKey) Then
                lRights = _rights.Item(lKey)
9:
                bDenied = lRights.Denied
10:
                bGranted = lRights.Granted
11:
                ' Rows with an empty object name contribute only their low 16 bits.
                If Len(lObjectName) = 0 Then
12:
                    bDenied = bDenied And &HFFFF
13:
                    bGranted = bGranted And &HFFFF
14:
                End If
15:
                ' Denied bits are added to bResult before granted bits are tested, so a bit denied
                ' at this level or decided at a more specific one is never added to bAllowed.
                ' Example: with Denied 2 and Granted 3 on a fresh loop, bAllowed becomes 1 and
                ' bResult becomes 3.
                bResult = bResult Or bDenied
16:
                bAllowed = bAllowed Or ((bResult Xor bGranted) And bGranted)
17:
                bResult = bResult Or bGranted
18:
            End If

19:
            ' The walk stops once every requested bit has been either granted or denied at some
            ' level.
            If (bResult And pAccessMask) = pAccessMask Then
20:
                Exit Do
21:
            End If
22:
            ' Example with user 5, object "X", ID 7 and field "F": the keys tried are (X,7,F,5),
            ' (X,7,F,0), (X,7,,5), (X,7,,0), (X,0,,5), (X,0,,0), (,0,,5) and (,0,,0). When pUserID
            ' is 0, each level is tried only once.
            If lUserID <> 0 Then
23:
                lUserID = 0
24:
            ElseIf Len(pFieldName) > 0 Then
25:
                pFieldName = ""
26:
                lUserID = pUserID
27:
            ElseIf pObjectID <> 0 Then
28:
                pObjectID = 0
29:
                lUserID = pUserID
30:
            ElseIf Len(lObjectName) > 0 Then
31:
                lObjectName = ""
32:
                lUserID = pUserID
33:
            Else
34:
                Exit Do
35:
            End If
36:
        Loop

37:
        ' Bits that are never decided at any level stay out of the result.
        GetAccess = bAllowed And pAccessMask

        On Error Resume Next
38:
        ' For the current user's WDHoldBack and WDPayOut documents, otDelete is removed unless the
        ' user object's IsSAFPalk call returns True. The comparison with "DOCUMENT" ignores case.
        If (pUserID = _userID AndAlso pCategory = "DOCUMENT") Then
            If (pObjectName = "WDHoldBack" OrElse pObjectName = "WDPayOut") Then
39:
                Dim tempParamsLocal As PT.ISAFParams = _parent.newISAFParams
40:
                SF.ParamsValue(tempParamsLocal, {"UserName"}) = _safUser.Name
41:
                If CBool(_safUser.Execute("IsSAFPalk", tempParamsLocal)) = False Then
42:
                    GetAccess = GetAccess And Not SAFAccess.otDelete
43:
                End If
44:
            End If
        End If

45:
        Exit Function

errH:
46:
        Select Case SAFObject_Err(DataConn, "GetAccess" & "(" & CStr(pUserID) & "," & pCategory & "," & pObjectID & "," & pAccessMask & "," & pFieldName & ")", Erl)
            Case ErrorResumeEnum.Resume
47:
                Resume
            Case ErrorResumeEnum.ResumeNext
48:
                Resume Next
            Case Else
49:
                Debugger.Break()   ' Debug break
50:
                Exit Function
        End Select
51:
    End Function

    Public Function GetAudit(pUserID As Integer, pCategory As String, pObjectName As String, pObjectID As Integer, pAuditMask As Integer) As Integer Implements ISAFConnect.GetAudit
        On Error GoTo errH

        Dim bAuditing As Integer

1:
        ' Uses the same specific-to-general walk as GetAccess, but always at object level with no
        ' field. Auditing bits from every level visited are ORed together.
        ReadRights()

        Dim lKey As String
        Dim lRights As Rights
        Dim lUserID As Integer
2:
        lUserID = pUserID

3:
        Do

            lKey = RightsKey(pCategory, pObjectName, pObjectID, "", lUserID)
4:
            If _rights.ContainsKey(lKey) Then
                lRights = _rights.Item(lKey)
5:
                bAuditing = bAuditing Or lRights.Auditing
6:
            End If

7:
            ' Ends early once all requested audit bits are set.
            If (bAuditing And pAuditMask) = pAuditMask Then
8:
                Exit Do
9:
            End If
10:
            If lUserID <> 0 Then
11:
                lUserID = 0
12:
            ElseIf pObjectID <> 0 Then
13:
                pObjectID = 0
14:
                lUserID = pUserID
15:
            ElseIf Len(pObjectName) > 0 Then
16:
                pObjectName = ""
17:
                lUserID = pUserID
18:
            Else
19:
                Exit Do
20:
            End If
21:
        Loop

22:
        GetAudit = bAuditing And pAuditMask

23:
        Exit Function

errH:
24:
        Select Case SAFObject_Err(DataConn, "GetAudit" & "(" & CStr(pUserID) & "," & pCategory & "," & pObjectID & "," & pAuditMask & ")", Erl)
            Case ErrorResumeEnum.Resume
25:
                Resume
            Case ErrorResumeEnum.ResumeNext
26:
                Resume Next
            Case Else
27:
                Debugger.Break()   ' Debug break
28:
                Exit Function
        End Select
29:
    End Function

    Public Function GetPrivileges(pUserID As Integer, pPrivilegesMask As Integer) As Integer Implements ISAFConnect.GetPrivileges
        On Error Resume Next
1:
        ' SAFUser is read once into _safUserTable and searched with Find on later calls.
        SQLBufferCommit()

2:
        If _safUserTable Is Nothing Then
3:
            _safUserTable = NewRecordset("SELECT ID, Granted FROM SAFUser", 0, "")
4:
        End If

        On Error GoTo errH

5:
        ReadRights()

        Dim lKey As String
        ' The global privileges row has category "Privileges", an empty object, ID 0 and user 0.
        ' Its Granted bits form the base for every user.
        lKey = RightsKey("Privileges", "", 0, "", 0)

        Dim lRights As Rights

6:
        If _rights.ContainsKey(lKey) Then

            lRights = _rights.Item(lKey)

7:
            GetPrivileges = pPrivilegesMask And (lRights.Granted)

8:
        End If

9:
        If pUserID <> 0 Then

10:
            With _safUserTable

11:
                If .Find("ID = " & CStr(pUserID)) Then
12:
                    ' The user's own Granted column is added on top of the global bits. Unlike
                    ' GetAccess, nothing here denies a bit.
                    GetPrivileges = GetPrivileges Or (pPrivilegesMask And CInt(.FieldValue("Granted")))
13:
                End If

14:
            End With

15:
        End If

16:
        ' With an exclusive open, the SAFUser cache is dropped after each call, so the next call
        ' reads the table again.
        If _exclusiveOpen Then

17:
            _safUserTable = Nothing

18:
        End If

19:
        Exit Function

errH:
20:
        _safUserTable = Nothing
21:
        Select Case SAFObject_Err(DataConn, "GetPrivileges" & "(" & CStr(pUserID) & "," & CStr(pPrivilegesMask) & ")", Erl)
            Case ErrorResumeEnum.Resume
22:
                Resume
            Case ErrorResumeEnum.ResumeNext
23:
                Resume Next
            Case Else
24:
                Debugger.Break()   ' Debug break
25:
                Exit Function
        End Select
26:

    End Function

    Public Function WriteLog(pAction As LogActionEnum, pSAFType As String, pRecID As Integer, Optional pDescription As String = "", Optional pName As String = "",
            Optional pDocDate As Integer = 0) As Boolean Implements ISAFConnect.WriteLog

        On Error GoTo errH

1:
        If _logActive Then


2:
            ' While logging is active, add, modify and delete actions are only queued in _logInfo
            ' and True is returned. Other actions fall through to the immediate insert below.
            Select Case pAction
                Case LogActionEnum.saLogAdd, LogActionEnum.saLogModify, LogActionEnum.saLogDelete

3:
                    pSAFType = UCase(pSAFType)

                    Dim i As Integer
4:
                    For i = 0 To UBound(_logInfo)
5:
                        ' One queue entry is kept for each upper-cased type and action pair.
                        ' Binary comparison is used here despite Option Compare Text.
                        If StrComp(_logInfo(i).SAFType, pSAFType, vbBinaryCompare) = 0 AndAlso _
                                _logInfo(i).Action = pAction Then
6:
                            Exit For
                        End If
8:
                    Next

9:
                    ' When no entry matches, the loop leaves i at UBound + 1, so the array grows
                    ' by exactly one slot.
                    If i > UBound(_logInfo) Then
10:
                        ReDim Preserve _logInfo(i)
11:
                        _logInfo(i).SAFType = pSAFType
12:
                        _logInfo(i).Action = pAction
13:
                    End If

14:
                    _logInfo(i).RecID = pRecID
15:
                    ' Descriptions from repeated calls are appended. RecID, DocDate and Name keep
                    ' the last call's values.
                    _logInfo(i).Desc = _logInfo(i).Desc + pDescription
16:
                    ' pDocDate is read as an OLE Automation date number, so 0 maps to that
                    ' format's base date.
                    _logInfo(i).DocDate = DateTime.FromOADate(pDocDate)
17:
                    _logInfo(i).Name = pName

18:
                    Return True
            End Select

20:
        End If

21:
        ' This test ignores case because of Option Compare Text.
        If pSAFType <> "ISAFObject" Then

22:
            ' The row is written through the SAF_Log command with the connection's own user ID,
            ' not a caller-supplied one.
            Dim cmdInsertLog = New SC.Command(Me.connStr, "SAF_Log")

23:
            cmdInsertLog.AddParameter("@UserID", SC.TypeEnum.Integer, _userID)
24:
            cmdInsertLog.AddParameter("@Action", SC.TypeEnum.Integer, pAction)
25:
            cmdInsertLog.AddParameter("@Description", SC.TypeEnum.String, Trim(pDescription))
26:
            cmdInsertLog.AddParameter("@SAFType", SC.TypeEnum.AnsiString, 255, Trim(pSAFType))
27:
            cmdInsertLog.AddParameter("@RecID", SC.TypeEnum.Integer, pRecID)
28:
            cmdInsertLog.AddParameter("@DocDate", SC.TypeEnum.DateTime, DateTime.FromOADate(pDocDate))
29:
            cmdInsertLog.AddParameter("@Name", SC.TypeEnum.AnsiString, 255, Trim(pName))

30:
            cmdInsertLog.Execute()
31:
            cmdInsertLog.Close()

32:
        End If

33:
        WriteLog = True

        Exit Function

errH:
34:
        ' Any failure is reported as False, and no error is raised to the caller.
        Return False
    End Function


    Friend Sub SQLBufferCommit()
        If _sqlBuffer.Length > 0 Then
            ' Batches with no CREATE, ALTER or DROP text get SET NOCOUNT ON first. DDL batches are
            ' sent without it. These Like tests ignore case.
            If (Not _sqlBuffer Like "*CREATE *" AndAlso Not _sqlBuffer Like "*ALTER *" AndAlso Not _sqlBuffer Like "*DROP *") Then
                _sqlBuffer = "SET NOCOUNT ON;" & vbCrLf & _sqlBuffer
            Else
                ' A view definition is sent without the final semicolon and line break that
                ' ExecuteSQL added.
                If _sqlBuffer Like "CREATE VIEW *" OrElse _sqlBuffer Like "ALTER VIEW *" Then
                    _sqlBuffer = Trim(_sqlBuffer)
                    If Right(_sqlBuffer, 3) = ";" & vbCrLf Then
                        _sqlBuffer = Left(_sqlBuffer, Len(_sqlBuffer) - 3)
                    End If
                End If
            End If
            Dim batch As String = _sqlBuffer
            ' The buffer is emptied before execution, so a failing batch is not sent again by the
            ' next commit.
            _sqlBuffer = ""
            SQLExecute(batch, "")
        End If
    End Sub

    Private Function Notify(Optional ByVal msg As String = "") As Boolean
        If _callback Is Nothing Then Return True
        ' Without a callback, Notify reports True. Otherwise it sends the message as a status
        ' notification with a fixed code and returns the callback's answer.
        Return _callback.Notify(1001, enuSAFNotifies.saStatus, msg, Nothing)
    End Function

    Friend Sub TransactionRSet(pRec As SAFSQLObjImpl)
        ' Keys are "_0", "_1" and so on, taken from the count before each add.
        _rSetTransaction.Add("_" & _rSetTransaction.Count(), pRec)
    End Sub

    Friend Sub UpdateRSet(vTableName As String)
        On Error Resume Next
1:
        ' Each table name is trimmed and upper-cased. It is recorded once unless it is in
        ' _rSetExclude, and repeated names are ignored.
        Dim tbl As String = Trim(UCase(vTableName))

2:
        If (_rSetUpdates.ContainsKey(tbl) = False) Then
3:
            If (_rSetExclude.ContainsKey(tbl) = False) Then
4:
                _rSetUpdates.Add(tbl, True)
5:
            End If
6:
        End If
    End Sub

    Friend Function GetFieldInfo(pTableName As String) As SC.IRecordset
        If _fieldInfo Is Nothing Then
            ' Loaded once. DATA_LEN is 0 for non-character columns and otherwise the smaller of
            ' the octet and character lengths.
            _fieldInfo = NewRecordset("SELECT TABLE_NAME, COLUMN_NAME, DATA_TYPE, COLUMN_DEFAULT, Case When CHARACTER_OCTET_LENGTH Is Null Then 0 Else (Case When CHARACTER_OCTET_LENGTH < CHARACTER_MAXIMUM_LENGTH Then CHARACTER_OCTET_LENGTH Else CHARACTER_MAXIMUM_LENGTH End) End AS DATA_LEN FROM INFORMATION_SCHEMA.COLUMNS", 0, "")
        End If

        ' Single quotes in the table name are doubled. The one shared recordset is re-filtered on
        ' each call, so the filter seen by an earlier caller changes too.
        _fieldInfo.Filter("TABLE_NAME='" & Replace(pTableName, "'", "''") & "'")
        Return _fieldInfo
    End Function

End Class
