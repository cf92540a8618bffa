' Brings the database object behind this SAF object into line with its field definitions,
' according to an action string. Buffered SQL is committed first. Three balance tables are skipped
' when the connection reports the IndexedView balance mode. An object with an inherit query on its
' own table is treated as a view, which is rebuilt and then left. Otherwise Update_Table checks
' INFORMATION_SCHEMA and falls back to Create_Table when the table is missing, index info is
' filled, and ChangeStructure or MakeTable does the work. WDocumentRow then gets its rights moved
' to a separate role.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Class SAFSQLObjImpl
    Implements ISAFObject
    Implements IDisposable

    ''' <summary>
    ''' Option Compare Text makes every action comparison case-insensitive, so "update_table"
    ''' matches too. An unknown action passes the early checks and then does nothing in the Select.
    ''' </summary>
    Private Sub UpdateTableStruc(ByVal pAction As String)
        ' The numeric labels on the statements give Erl a value, so the error handler can report
        ' which step failed.
        On Error GoTo Err_1 'On Error GoTo Err_1
1:          _safSQLConn.SQLBufferCommit()
        'Aktualizovat strukturu

2:          If CStr(_safConnect.Execute("BalanceMode", Nothing)) = "IndexedView" Then
3:              If _tableName = "DCurBalanceStore" Or _tableName = "DCurDRStockReserve" Or _tableName = "DCurPosBalance" Then
4:                  Exit Sub
5:              End If
6:          End If

7:          If Len(_inheritQuery) > 0 Then
            ' The object is only a view when its real table is itself. In that case the procedure
            ' returns for every action, so a view never reaches the table code below.
            If _realTableName = _tableName Then
8:                  If pAction = "Update_View" Then
                    ' DROP VIEW fails when no view exists yet, and the CREATE and GRANT statements
                    ' must still run. This handler stays in force until Exit Sub.
                    On Error Resume Next
9:                      SQLExecute("DROP VIEW " + _tableName)
10:                     SQLExecute("CREATE VIEW dbo." + _tableName + " AS " + _inheritQuery)
11:                     SQLExecute("GRANT ALL ON " + _tableName + " TO SAFUser")
12:                 End If
13:                 Exit Sub
            End If
14:         End If
        ' recset stays Nothing unless the Update_Table check below runs, and the WDocumentRow
        ' block tests for that.
        Dim recset As IRecordset
15:         If pAction = "Update_Table" Then
16:             recset = NewRecordset("SELECT Table_Name FROM INFORMATION_SCHEMA.TABLES " & _
                                  " WHERE Table_Schema='dbo' AND Table_Name='" & Replace(UCase(_realTableName), "'", "''") & "'", 0)
17:             If recset.EOF = True Then
18:                 pAction = "Create_Table"
19:             End If
20:             CloseRecordset(recset)
38:         End If
39:         Select Case pAction
            ' _fields is reloaded from Fields() before ChangeStructure alters the existing table.
            Case "Update_Table" 'Aktualizovat tabulku
40:                 _fields = Fields()
41:                 Execute("FillIndexInfo", Nothing, 0)
42:                 ChangeStructure(_fields)
            ' This case uses _fields as it stands, without reloading it. The connection is told to
            ' reset its field info afterwards, so cached field data reflects the new table.
            Case "Create_Table" 'vytvorit tabulku
43:                 Execute("FillIndexInfo", Nothing, 0)
44:                 MakeTable(_fields, True, True, False)
45:                 _safConnect.Execute("ResetFieldInfo", Nothing)
            ' Only the three MakeTable flags differ from the Create_Table and Recreate_Index
            ' calls.
            Case "Update_Index" 'aktualizovat Indexy
46:                 Execute("FillIndexInfo", Nothing, 0)
47:                 MakeTable(_fields, False, False, True)
            Case "Recreate_Index" 'aktualizovat Indexy
48:                 Execute("FillIndexInfo", Nothing, 0)
49:                 MakeTable(_fields, False, True, False)
50:         End Select
21:         If _realTableName = "WDocumentRow" AndAlso Not recset Is Nothing Then
            ' Errors are ignored here because CREATE ROLE fails once the role exists. This
            ' block runs after every Update_Table (the one action that reads recset), once the
            ' table exists, so that it follows the rights MakeTable grants a new or rebuilt table.
            On Error Resume Next
22:             SQLExecute("CREATE ROLE SAFPalk")
23:             SQLExecute("GRANT SELECT ON WDocumentRow TO SAFPalk")
24:             SQLExecute("GRANT DELETE ON WDocumentRow TO SAFPalk")
25:             SQLExecute("GRANT INSERT ON WDocumentRow TO SAFPalk")
26:             SQLExecute("GRANT UPDATE ON WDocumentRow TO SAFPalk")
27:             SQLExecute("GRANT REFERENCES ON WDocumentRow TO SAFPalk")
28:             SQLExecute("GRANT VIEW DEFINITION ON WDocumentRow TO SAFPalk WITH GRANT OPTION")
29:             SQLExecute("REVOKE SELECT ON WDocumentRow TO SAFUser")
30:             SQLExecute("REVOKE UPDATE ON WDocumentRow TO SAFUser")
31:             SQLExecute("REVOKE DELETE ON WDocumentRow TO SAFUser")
32:             SQLExecute("REVOKE INSERT ON WDocumentRow TO SAFUser")
33:             SQLExecute("REVOKE REFERENCES ON WDocumentRow TO SAFUser")
34:             SQLExecute("REVOKE VIEW DEFINITION ON WDocumentRow TO SAFUser WITH GRANT OPTION")

35:             SQLExecute("GRANT UPDATE ON WDocumentRow(ID, SYS_FLAGS, SORTNO, IDBRACCOUNT, IDDRSTORE, IDGAREGISTER1, IDGAREGISTER2, IDGAREGISTER3, IDGAREGISTER4, IDGAREGISTER5, IDGBREGISTER1, IDGBREGISTER2, IDGBREGISTER3, IDGBREGISTER4, IDGBREGISTER5, IDGRARTICLE, IDGRCOMPANY, IDGRDEPARTMENT, IDGRPROJECT, IDWDOCUMENT, IDWRFORMULA, IDWRINCOME, IDWROECD, IDWRPAYACCOUNT, IDWRPAYHOLDBACK, IDWRPERSONDISABILITY, IDWRPERSONVACATION, IDVDVOUCHERROW, IDEXPENSEACCOUNT, IDINTERIMACCOUNT, IDWORKER) TO SAFUser")
36:             SQLExecute("GRANT SELECT ON WDocumentRow(ID, SYS_FLAGS, SORTNO, IDBRACCOUNT, IDDRSTORE, IDGAREGISTER1, IDGAREGISTER2, IDGAREGISTER3, IDGAREGISTER4, IDGAREGISTER5, IDGBREGISTER1, IDGBREGISTER2, IDGBREGISTER3, IDGBREGISTER4, IDGBREGISTER5, IDGRARTICLE, IDGRCOMPANY, IDGRDEPARTMENT, IDGRPROJECT, IDWDOCUMENT, IDWRFORMULA, IDWRINCOME, IDWROECD, IDWRPAYACCOUNT, IDWRPAYHOLDBACK, IDWRPERSONDISABILITY, IDWRPERSONVACATION, IDVDVOUCHERROW, IDEXPENSEACCOUNT, IDINTERIMACCOUNT, IDWORKER) TO SAFUser")
            ' Restores the normal handler for any later statement.
            On Error GoTo Err_1
37:         End If
51:         Exit Sub
' The handler gets the connection, a context such as "<type> -> UpdateTableStruc(Update_Table)",
' and the failing label from Erl.
Err_1:
52:         Select Case _safSQLConn.SAFObject_Err(DataConn, _safType + " -> UpdateTableStruc(" + pAction + ")", Erl)
            ' Runs the failed statement again.
            Case SAFSQLConnect.ErrorResumeEnum.Resume
53:                 Resume
            ' Skips the failed statement and continues with the next one.
            Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
54:                 Resume Next
            ' Any other answer ends the procedure without raising the error to the caller.
            Case Else : Exit Sub
55:         End Select
    End Sub
End Class
