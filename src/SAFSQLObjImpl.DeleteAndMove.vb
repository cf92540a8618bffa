' Provides the record-level operations of a SQL-backed object: cancelling a pending edit, deleting
' the current record after reference checks, and moving the cursor over the recordset held in
' _rec. Every method sets _isValid, and each one except Delete discards the pending update buffers
' _updates and _updateGDocument. Delete clears those buffers only after its SQL delete runs.
' Errors in CancelUpdate, Delete and Move go to SAFObject_Err, which returns whether to retry,
' skip or give up. Option Compare Text makes the =, Like and Left comparisons below
' case-insensitive, so "l_items" also counts as a list table.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.SAFSQLServer.SAFSQLUtil
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class SAFSQLObjImpl
  Implements ISAFObject
  Implements IDisposable
  ' *************************************************************************************************
  ' CANCELUPDATE
  ' *************************************************************************************************
  Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    ' If the cursor sits on BOF or EOF there is no current row to cancel, so only the flags and,
    ' in quick-read mode, the buffers are reset and True is returned.
    On Error GoTo errcatch
1:    _isAdding = False
2:    _isValid = True
3:    If UseQuickRead = True Then
      ' --------------------------------------------
      ' Clear the Updates array
      ' --------------------------------------------
4:      _updateGDocument = Nothing
5:      _updates = Nothing
6:    End If
7:    If _rec.BOF OrElse _rec.EOF Then
8:      Return True
9:    End If
10:   _rec.CancelUpdate()
11:   Return True

' Erl() gives the numeric label of the statement that failed, and that label is passed with the
' type name to SAFObject_Err; a result other than the two resume cases falls through to Return
' False.
errcatch:
12:   Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> CancelUpdate", Erl())
      ' Resume runs the failing statement again.
      Case SAFSQLConnect.ErrorResumeEnum.Resume
13:       Resume
      ' Resume Next continues at the statement after the one that failed.
      Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
14:       Resume Next
15:   End Select
16:   Return False
  End Function
  ' *************************************************************************************************
  ' DELETE Record
  ' *************************************************************************************************
  <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
  Public Function [Delete]() As Boolean Implements ISAFObject.Delete
1:    _isAdding = False
2:    If (CInt(Field("SYS_FLAGS")) And 2) <> 0 Then
3:      Err.Clear()
4:      Err.Source = "SAFServer"
      'error Object is read-only
5:      Err.Description = (_safConnect.Parent.Translate(_tableName, SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client)) & ": " & ErrMessage(SAFServerErrorEnum.SAFSRV_OBJECT_READ_ONLY)
6:      Err.Raise(SAFServerErrorEnum.SAFSRV_OBJECT_READ_ONLY)
7:      Return False
8:    End If
9:    If _deleteEnabled = False Then
10:     Err.Clear()
11:     Err.Source = "SAFServer"
      'error Delete method is disabled
12:     Err.Description = (_safConnect.Parent.Translate(_tableName, SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client)) & ": " & ErrMessage(SAFServerErrorEnum.SAFSRV_OBJECT_DELETE_DISABLED)
13:     Err.Raise(SAFServerErrorEnum.SAFSRV_OBJECT_DELETE_DISABLED)
14:     Return False
15:   End If
    ' The read-only check (bit value 2 of SYS_FLAGS; flags 3 gives 3 And 2 = 2 and is rejected,
    ' flags 1 gives 0 and passes) and the delete-disabled check run before this handler is armed.
    ' Their Err.Raise therefore leaves the method to the caller rather than reaching errcatch.
    ' From here on, every raise goes through errcatch.
    On Error GoTo errcatch

16:   If _rec.BOF OrElse _rec.EOF Then
17:     Return False
18:   End If
    ' flush the SQL buffer
19:   _safSQLConn.SQLBufferCommit()
20:   _isValid = True

    ' Each UserLinks Name must hold "table#column". For example, "L_Items#GRArticle" gives rname
    ' "L_Items" and fieldName "GRArticle". A Name without "#" makes Left get length -1, which raises
    ' into errcatch. A matching UserLinks_NoDeleteCheck row skips the check for that Name.
    Dim fieldName, rname As String

    ' With _checkLinks set, three groups of checks must all find nothing before deleting. The
    ' first is rows of the links attribute with column 2 true, where column 0 is the table and
    ' column 1 the column compared with this ID. The second is UserLinks options naming this
    ' table; L_ tables are queried by IDREF. The third, for registers only, is option values equal
    ' to this ID plus five table pairs passed to CheckRegisterUsage. Each hit closes its
    ' recordsets and raises SAFSRV_CANNOT_DELETE_LINKED_RECORD with a translated table name. If
    ' errcatch answers ResumeNext, execution continues at the following Return False.
    Dim rci As Integer
21:   If _checkLinks Then
22:     Dim links(,) As Object = CType(_parent.Attributes(ISAFObjectAttributeEnum.ISAFOBJECTATTR_LINKS), Object(,))
23:     If links IsNot Nothing Then
24:       For rci = 0 To UBound(links, 1)
25:         If CBool(links(rci, 2)) Then 'not linkInherited
            'Check REference
26:           Dim tr As IRecordset = NewRecordset("SELECT TOP 1 ID FROM " & links(rci, 0) & If(_useNoLock, " WITH (NOLOCK) ", "") & " WHERE " & links(rci, 1) & " = " & GetID(), 0)
27:           If Not tr.EOF Then
28:             CloseRecordset(tr)
29:             Err.Clear()
30:             Err.Source = "SAFServer"
31:             Err.Description = ErrMessage(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD) & _safConnect.Parent.Translate(CStr(links(rci, 0)), SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client)
32:             Err.Raise(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD)
33:             Return False
34:           End If
35:           CloseRecordset(tr)
36:         End If
37:       Next rci
38:     End If

39:     Dim r As IRecordset = NewRecordset("SELECT Name FROM SAFOption WHERE Category = 'UserLinks' AND OptValue = '" & Replace(_tableName, "'", "''") & "'", 0)
40:     With r
41:       Do Until .EOF
42:         Dim r1 As IRecordset = NewRecordset("SELECT TOP 1 ID FROM SAFOption WHERE Category = 'UserLinks_NoDeleteCheck' AND OptValue = '" & Replace(_tableName, "'", "''") & "' AND Name = '" & Replace(.StrField("Name"), "'", "''") & "'", 0)
43:         If r1.EOF Then
44:           CloseRecordset(r1)
45:           fieldName = Mid(.StrField("Name"), InStr(1, .StrField("Name"), "#", CompareMethod.Binary) + 1)
46:           rname = Left(.StrField("Name"), InStr(1, .StrField("Name"), "#", CompareMethod.Binary) - 1)
            'Se é lista nao é necassariametne ID chave local
47:           r1 = NewRecordset("SELECT TOP 1 " & If(Left(rname, 2) = "L_", "IDREF", "ID") & " FROM " & rname & If(_useNoLock, " WITH (NOLOCK) ", "") & " WHERE " & fieldName & " = " & GetID(), 0)
48:           If Not r1.EOF Then
49:             CloseRecordset(r1)
50:             CloseRecordset(r)
51:             Err.Clear()
52:             Err.Source = "SAFServer"
              'error Cannot delete! Record is linked to a record in table
53:             Err.Description = ErrMessage(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD) & _safConnect.Parent.Translate(rname, SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client)
54:             Err.Raise(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD)
55:             Return False
56:           End If
57:         End If
58:         CloseRecordset(r1)
59:         .MoveNext()
60:       Loop
61:     End With
62:     CloseRecordset(r)

63:     If CheckTableInfos(_safType, "isRegister") = True Then
        ' VALIDATE OPTIONS LIST properties
64:       r = NewRecordset("SELECT B.OptValue AS OptValue FROM SAFOptionList A, SAFUserOption B " & "WHERE A.TableName = '" & Replace(_safType, "'", "''") & "' AND A.Type = 'ID' AND A.Category = B.Category AND A.Name = B.Name", 0)
65:       With r
66:         While Not .EOF
67:           If CStr(GetID()) = .StrField("OptValue") Then
68:             CloseRecordset(r)
69:             Err.Clear()
70:             Err.Source = "SAFServer"
71:             Err.Description = ErrMessage(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD) & _safConnect.Parent.Translate(_safType, SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client) & _safConnect.Parent.Translate("Mes_DeleteOptions1", SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client)
72:             Err.Raise(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD)
73:             Return False
74:           End If
75:           .MoveNext()
76:         End While
77:       End With
78:       CloseRecordset(r)

        ' VALIDATE LISTA DE TAREFAS
79:       If CheckRegisterUsage(GetID(), "BQListRow", "BBookingRow") Then
80:         Err.Clear()
81:         Err.Source = "SAFServer"
82:         Err.Description = ErrMessage(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD) & _safConnect.Parent.Translate(_safType, SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client) & _safConnect.Parent.Translate("Mes_DeleteBQList", SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client)
83:         Err.Raise(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD)
84:         Return False
85:       End If

        ' VALIDATE STATEMENT BUDGET FIELD
86:       If CheckRegisterUsage(GetID(), "BQStatmCondition", "BBookingRow") Then
87:         Err.Clear()
88:         Err.Source = "SAFServer"
89:         Err.Description = ErrMessage(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD) & _safConnect.Parent.Translate(_safType, SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client) & _safConnect.Parent.Translate("Mes_DeleteBQStatement", SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client)
90:         Err.Raise(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD)
91:         Return False
92:       End If

        ' VALIDATE LISTA DE REGISTOS
93:       If CheckRegisterUsage(GetID(), "WQListRow", "WDocumentRow") Then
94:         Err.Clear()
95:         Err.Source = "SAFServer"
96:         Err.Description = ErrMessage(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD) & _safConnect.Parent.Translate(_safType, SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client) & _safConnect.Parent.Translate("Mes_DeleteWQList", SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client)
97:         Err.Raise(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD)
98:         Return False
99:       End If
100:      If CheckRegisterUsage(GetID(), "WQListRow2", "WDocumentRow") Then
101:        Err.Clear()
102:        Err.Source = "SAFServer"
103:        Err.Description = ErrMessage(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD) & _safConnect.Parent.Translate(_safType, SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client) & _safConnect.Parent.Translate("Mes_DeleteWQList", SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client)
104:        Err.Raise(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD)
105:        Return False
106:      End If

        ' VALIDATE LISTA CONDICAO DO EXTRATO
107:      If CheckRegisterUsage(GetID(), "WQStatmCondition", "WDocumentRow") Then
108:        Err.Clear()
109:        Err.Source = "SAFServer"
110:        Err.Description = ErrMessage(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD) & _safConnect.Parent.Translate(_safType, SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client) & _safConnect.Parent.Translate("Mes_DeleteWQStatement", SAFLanguageEnum.SAFLanguage_Server, SAFLanguageEnum.SAFLanguage_Client)
111:        Err.Raise(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD)
112:        Return False
113:      End If
114:    End If

115:  End If

116:  If _safSQLConn.LogActive AndAlso _logEnabled Then
117:    If _isDocument Then
118:      _safConnect.WriteLog(LogActionEnum.SAFLog_Delete, _safType, GetID(), _tableName & " (SourceDocNo '" & CStr(Field("SourceDocNo")) & "') deleted" & LogFieldValues() & vbCrLf, CStr(Field("SourceDocNo")), CInt(DateDiff(DateInterval.Day, New DateTime(1899, 12, 30), CDate(Field("DocDate")))))
119:    ElseIf _isRegister Then
120:      _safConnect.WriteLog(LogActionEnum.SAFLog_Delete, _safType, GetID(), _tableName & " (Code '" & CStr(Field("Code")) & "') deleted" & LogFieldValues() & vbCrLf, CStr(Field("Code")), 0)
121:    ElseIf _safType = "GRComment" AndAlso CBool(Field("GRCommentType.IsFile")) Then
122:      _safConnect.WriteLog(LogActionEnum.SAFLog_Delete, _safType, GetID(), _tableName & " (SAFFile.Name '" & CStr(Field("SAFFile.Name")) & "') deleted" & LogFieldValues() & vbCrLf, CStr(Field("Code")), 0)
123:    ElseIf _safType = "GDocument" Then
124:      _safConnect.WriteLog(LogActionEnum.SAFLog_Delete, CStr(Field("RefType")), GetID(), _tableName & " (SourceDocNo '" & CStr(Field("SourceDocNo")) & "') deleted" & LogFieldValues() & vbCrLf, CStr(Field("SourceDocNo")), CInt(DateDiff(DateInterval.Day, New DateTime(1899, 12, 30), CDate(Field("DocDate")))))
125:    ElseIf _safType Like "*Row" AndAlso Not _safType Like "?P*" AndAlso _safType <> "GRTermPaymentRow" AndAlso Not _safType Like "WR*" AndAlso Not _safType Like "CA*" AndAlso Not _safType Like "WQ*" AndAlso Not _safType Like "BQ*" AndAlso Not _safType Like "F*" AndAlso _safType <> "GROBJECTCATROW" AndAlso _safType <> "SAFMacroRow" Then
126:      _safConnect.WriteLog(LogActionEnum.SAFLog_Delete, _safType, GetID(), _tableName & " (GRArticle.Code '" & CStr(Field("GRArticle.Code")) & "') deleted" & LogFieldValues() & vbCrLf, CStr(Field("GRArticle.Code")), 0)
127:    Else
128:      _safConnect.WriteLog(LogActionEnum.SAFLog_Delete, _safType, GetID(), _tableName & " deleted" & LogFieldValues() & vbCrLf, "", 0)
129:    End If
130:  End If

    ' The log entries above read Field values of the current row, so logging must come before the
    ' deletes. Their day number counts from 1899-12-30, so DocDate 1900-01-01 logs 2. Documents
    ' are deleted from GDocument and all others from their own table. The key column is IDREF for
    ' names starting with L_; for example, L_Items with ID 42 gives "DELETE FROM L_Items WHERE
    ' IDREF=42". _rec.Delete then drops the row from the open recordset, and UpdateRSet refreshes
    ' the table tick.
    Dim tn As String = If(_isDocument, "GDocument", _tableName)
131:  If (UseQuickRead OrElse Not String.IsNullOrWhiteSpace(_tableName)) Then
132:    SQLExecute("DELETE FROM " & tn & " WHERE " & If(Left(tn, 2) = "L_", "IDREF", "ID") & "=" & CStr(GetID))

      ' --------------------------------------------
      ' Clear the Updates array
      ' --------------------------------------------
133:    _updateGDocument = Nothing
134:    _updates = Nothing
135:  End If

136:  _rec.Delete()

    ' update table Tick
137:  _safSQLConn.UpdateRSet(_tableName)
138:  Err.Clear()
139:  Return True
' The context passed here is the type name followed by " -> Delete", the same pattern used by the
' other handlers.
errcatch:
140:  Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Delete", Erl())
      ' Resume repeats the failed statement, which may be a link query or the SQL delete.
      Case SAFSQLConnect.ErrorResumeEnum.Resume
141:      Resume
      ' Resume Next skips the failed statement; after a raised link error this reaches the Return
      ' False that follows it.
      Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
142:      Resume Next
143:  End Select
144:  Return False
  End Function
  ''' <summary>
  ''' Pending updates are dropped before moving, so unsaved edits are lost. When pStart is missing
  ''' or Nothing, -1 is passed as the start; an offset of 0 then does nothing at all. For example,
  ''' Move(3) calls _rec.Move(3, -1), and Move(0, 5) calls _rec.Move(0, 5) after converting the
  ''' start with CInt.
  ''' </summary>
  Public Function Move(pOff As Integer, Optional pStart As Object = Nothing) As Boolean Implements ISAFObject.Move
    ' Failures, including a pStart that CInt cannot convert, go to errcatch.
    On Error GoTo errcatch
1:    _isValid = True
    ' --------------------------------------------
    ' Clear the Updates array
    ' --------------------------------------------
2:    _updateGDocument = Nothing
3:    _updates = Nothing
4:    If TypeOf pStart Is System.Reflection.Missing OrElse pStart Is Nothing Then
5:      If pOff <> 0 Then
6:        _rec.Move(pOff, -1)
7:      End If
8:    Else
9:      _rec.Move(pOff, CInt(pStart))
10:   End If
11:   Return True

' The context shows both arguments, so Move(3) with no start reports "Type -> Move(3,)".
errcatch:
12:   Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Move(" & CStr(pOff) & "," & If(pStart Is Nothing, "", pStart.ToString) & ")", Erl())
      ' Resume retries the same cursor move.
      Case SAFSQLConnect.ErrorResumeEnum.Resume
13:       Resume
      ' Resume Next continues with Return True even though the move failed.
      Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
14:       Resume Next
15:   End Select
16:   Return False
  End Function

  ''' <summary>
  ''' An empty recordset has BOF and EOF both true, so False is returned without calling MoveFirst.
  ''' </summary>
  Public Function FirstRec() As Boolean
    ' Unlike Move, this handler does not call SAFObject_Err; any error just returns False.
    On Error GoTo errcatch
1:    _isValid = True
    ' --------------------------------------------
    ' Clear the Updates array
    ' --------------------------------------------
2:    _updateGDocument = Nothing
3:    _updates = Nothing
4:    If _rec.BOF AndAlso _rec.EOF Then
5:      Return False
6:    End If
7:    _rec.MoveFirst()
8:    Return True
' No error reporting happens here, and the caller only sees False.
errcatch:
9:    Return False
  End Function

  ''' <summary>
  ''' Follows the same emptiness rule as FirstRec, then calls MoveLast.
  ''' </summary>
  Public Function LastRec() As Boolean
    ' Errors skip SAFObject_Err and go straight to errcatch.
    On Error GoTo errcatch
1:    _isValid = True
    ' --------------------------------------------
    ' Clear the Updates array
    ' --------------------------------------------
2:    _updateGDocument = Nothing
3:    _updates = Nothing
4:    If _rec.BOF AndAlso _rec.EOF Then
5:      Return False
6:    End If
7:    _rec.MoveLast()
8:    Return True
' Exit Function returns the Boolean default, False.
errcatch:
9:    Exit Function
  End Function

  ''' <summary>
  ''' False is returned only when the cursor is already on BOF. A move back from the first row lands
  ''' on BOF yet still returns True, so callers must check BOF afterwards.
  ''' </summary>
  Public Function PrevRec() As Boolean
    ' Errors skip SAFObject_Err and go straight to errcatch.
    On Error GoTo errcatch
1:    _isValid = True
    ' --------------------------------------------
    ' Clear the Updates array
    ' --------------------------------------------
2:    _updateGDocument = Nothing
3:    _updates = Nothing
4:    If _rec.BOF Then
5:      Return False
6:    End If
7:    _rec.MovePrevious()
8:    Return True
' Exit Function returns False.
errcatch:
9:    Exit Function
  End Function

  ''' <summary>
  ''' At EOF this returns False without moving. From BOF it calls MoveFirst instead of MoveNext, so
  ''' a cursor before the start lands on the first row. Moving past the last row reaches EOF but
  ''' still returns True.
  ''' </summary>
  Public Function NextRec() As Boolean
    ' Errors skip SAFObject_Err and go straight to errcatch.
    On Error GoTo errcatch
1:    _isValid = True
    ' --------------------------------------------
    ' Clear the Updates array
    ' --------------------------------------------
2:    _updateGDocument = Nothing
3:    _updates = Nothing
4:    With _rec
5:      If .EOF Then
6:        Return False
7:      End If
8:      If .BOF Then
9:        .MoveFirst()
10:     Else
11:       .MoveNext()
12:     End If
13:   End With
14:   Return True
' Exit Function returns False, matching the EOF case.
errcatch:
15:   Exit Function
  End Function
End Class
