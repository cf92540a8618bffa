' MakeTable creates or rebuilds the SQL Server schema for one object's real table in up to three
' phases, always in this order: the table itself with its grants, then views, cascades and the
' delete trigger, then the indexes. Each phase runs only when its flag is set, and all of them
' work on the shared fields _realTableName, _tableName, _indexInfo and _useReferentialIntegrity.
' The clustered-index choice is read from _indexInfo twice, once to mark the primary key
' NONCLUSTERED at creation and once to build the clustered index later, so the two checks must
' stay in step. Errors are routed to one handler that skips some of them, retries others, or
' re-raises them with the object name prefixed. Option Compare Text makes every "=", "<>" and Like
' in the file case-insensitive.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions


Partial Public Class SAFSQLObjImpl
    Implements ISAFObject

    Private Sub MakeTable(ByRef pNewFields As ISAFFields, Optional ByVal pNewTable As Boolean = True, Optional ByVal pNewIndexes As Boolean = True, Optional ByVal pNewQueries As Boolean = False)
        Dim rs As SAFSQLClient.IRecordset
        Dim idxName As String
        Dim SQLString As String
        Dim nRetry As Integer
        Dim i As Integer
        Dim oField As ISAFField
        Dim NewTextInRow As Boolean
        Dim docTable As ISAFObject
        Dim params As SAFParamsTypeLib.ISAFParams
        Dim OldUniqueName As String
        Dim GotUniqIndex As Boolean
        Dim IsClustered As Boolean
        Dim IsPrimaryKey As Boolean
        Dim tableInfo As Object
        Dim TriggerSQL As String
        Dim TriggerCode As String

        ' Every failing statement below jumps to err_h. Where that handler uses Resume Next, only
        ' the failing statement is skipped and the rest of the build goes on.
        On Error GoTo err_h
        _safSQLConn.SQLBufferCommit()
        If pNewTable = True Then

            SQLString = "CREATE TABLE dbo." & _realTableName & " ("
            ' Only fields with FType below 1000 that are not birthday, telephone-area-code or
            ' aggregate fields get a physical column. Each fragment from CreateSQLField is
            ' expected to end with a separator, which is stripped after the loop.
            For Each oField In pNewFields
                With oField
                    ' Do not create physical column for non-relational fields
                    If .FType < 1000 AndAlso Not CBool(.Attributes(SAFConst.SAFFieldAttribute.acIsBirthDayString)) _
                        AndAlso Not CBool(.Attributes(SAFConst.SAFFieldAttribute.acIsTelephoneAreaCodesString)) AndAlso Not CBool(.Attributes(SAFConst.SAFFieldAttribute.acIsAggregate)) Then
                        SQLString = SQLString & CType(oField, SAFSQLField).CreateSQLField(_realTableName)
                    End If
                    ' This flag is set for NText fields that are not birthday or phone fields. It
                    ' later decides whether the table gets the 'text in row' option.
                    If .FType = SAFConst.SAFDataType.adNText AndAlso Not CBool(.Attributes(SAFConst.SAFFieldAttribute.acIsBirthDayString)) _
                        AndAlso Not CBool(.Attributes(SAFConst.SAFFieldAttribute.acIsTelephoneAreaCodesString)) Then
                        NewTextInRow = True
                    End If
                End With
            Next
            ' Drops the trailing separator and closes the list. For example, "CREATE TABLE dbo.T
            ' (A int,B int," becomes "CREATE TABLE dbo.T (A int,B int)".
            SQLString = Left(SQLString, Len(SQLString) - 1) & ")"
            ' The primary key is made NONCLUSTERED in two cases. The first is when the configured
            ' clustered columns differ from the primary ones. The second is when a database
            ' clustered index with a custom name (not starting with I_, U_, C_ or PK_) covers
            ' other columns. In both cases the clustered slot stays free for the index phase.
            ' Replace uses text compare, so any case of " PRIMARY KEY" matches.
            If Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "Clustered")) <> Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "Primary")) OrElse
                (Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "DatabaseClustered")) <> "" AndAlso
                Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "DatabaseClustered")) <> Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "Primary")) AndAlso
                Left(Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "ClusteredName")), 2) <> "I_" AndAlso
                Left(Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "ClusteredName")), 2) <> "U_" AndAlso
                Left(Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "ClusteredName")), 2) <> "C_" AndAlso
                Left(Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "ClusteredName")), 3) <> "PK_") Then
                SQLString = Replace(SQLString, " PRIMARY KEY", " PRIMARY KEY NONCLUSTERED", , , vbTextCompare)
            End If

            SQLExecute(SQLString)

            ' On WDocumentRow, SAFUser may read only the listed columns, while SAFPalk gets SELECT
            ' on the whole table. Every other table gives SAFUser SELECT on all columns.
            If _realTableName = "WDocumentRow" Then
                SQLExecute("GRANT SELECT ON WDocumentRow TO SAFPalk")
                SQLExecute("GRANT SELECT ON WDocumentRow(ID, SYS_FLAGS, SORTNO, IDBRACCOUNT, IDDRSTORE, IDGAREGISTER1, IDGAREGISTER2, IDGAREGISTER3, IDGAREGISTER4, IDGAREGISTER5, IDGBREGISTER1, IDGBREGISTER2, IDGBREGISTER3, IDGBREGISTER4, IDGBREGISTER5, IDGRARTICLE, IDGRCOMPANY, IDGRDEPARTMENT, IDGRPROJECT, IDWDOCUMENT, IDWRFORMULA, IDWRINCOME, IDWROECD, IDWRPAYACCOUNT, IDWRPAYHOLDBACK, IDWRPERSONDISABILITY, IDWRPERSONVACATION, IDVDVOUCHERROW, IDEXPENSEACCOUNT, IDINTERIMACCOUNT, IDWORKER) TO SAFUser")
            Else
                SQLExecute("GRANT SELECT ON " & _realTableName & " TO SAFUser")
            End If
            SQLExecute("GRANT DELETE ON " & _realTableName & " TO SAFUser")
            SQLExecute("GRANT INSERT ON " & _realTableName & " TO SAFUser")
            SQLExecute("GRANT UPDATE ON " & _realTableName & " TO SAFUser")
            SQLExecute("GRANT REFERENCES ON " & _realTableName & " TO SAFUser")
            SQLExecute("GRANT VIEW DEFINITION ON " & _realTableName & " TO SAFUser WITH GRANT OPTION")

            ' A failure to set 'text in row' is ignored. The normal handler is restored right
            ' after the call.
            If NewTextInRow Then
                On Error Resume Next
                SQLExecute("exec sp_tableoption '" & _realTableName & "', 'text in row', 'ON'")
                On Error GoTo err_h
            End If
        End If

        If pNewQueries Then
            ' When the object name differs from the real table, any view with the object's name is
            ' dropped first. It is then recreated from _inheritQuery, so that repeated runs do not
            ' fail on an existing view.
            If _tableName <> _realTableName Then

                SQLString = SQLStoredProcs.ML("SET NOCOUNT ON;", 0)
                SQLString = SQLString & SQLStoredProcs.ML("IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.VIEWS WHERE TABLE_NAME = N'" & _tableName & "')", 0)
                SQLString = SQLString & SQLStoredProcs.ML("DROP VIEW dbo." & _tableName, 1)
                SQLExecute(SQLString)
                SQLString = SQLStoredProcs.ML("CREATE VIEW dbo." & _tableName & _
                " AS " & _
                _inheritQuery, 0)
                SQLExecute(SQLString)
                SQLExecute("GRANT ALL ON " & _tableName & " TO SAFUser")
            End If

            ' Removes the table's existing constraints before new cascades are added. Each row's
            ' first column is read as "table:constraint". The segment before ".dbo." (or before
            ' the first dot) is bracketed, so "X.dbo.T:FK_A" runs ALTER TABLE [X].dbo.T DROP
            ' CONSTRAINT FK_A.
            rs = NewRecordset("exec sp_helpconstraint '" & _realTableName & "'", 3)
            If Not rs.EOF Then
                With rs
                    Do While Not .EOF
                        SQLString = Left(.StrField(0), InStr(.StrField(0), ":", CompareMethod.Text) - 1)
                        If InStr(SQLString, ".dbo.", CompareMethod.Text) Then
                            SQLString = "[" & Left(SQLString, InStr(1, SQLString, ".dbo.", CompareMethod.Text) - 1) & "]" & Mid(SQLString, InStr(1, SQLString, ".dbo.", CompareMethod.Text))
                        Else
                            SQLString = "[" & Left(SQLString, InStr(1, SQLString, ".", CompareMethod.Text) - 1) & "]" & Mid(SQLString, InStr(1, SQLString, ".", CompareMethod.Text))
                        End If
                        SQLExecute("ALTER TABLE " & SQLString & " DROP CONSTRAINT " & Mid(.StrField(0), InStr(.StrField(0), ":", CompareMethod.Text) + 1))
                        .MoveNext()
                    Loop
                End With
            End If
            CloseRecordset(rs)

            ' Drops every trigger whose name starts with SAF_DEL_. The OBJECT_ID check that
            ' follows also drops SAF_DEL_<table> if it still exists, so the CREATE TRIGGER later
            ' cannot collide.
            rs = NewRecordset("exec sp_helptrigger N'" & _realTableName & "'", 0)
            With rs
                Do While Not .EOF
                    If Left(.StrField("trigger_name"), 8) = "SAF_DEL_" Then
                        SQLExecute("DROP TRIGGER " & .StrField("trigger_name"))
                    End If
                    .MoveNext()
                Loop
            End With
            CloseRecordset(rs)
            SQLExecute("IF OBJECT_ID('SAF_DEL_" & _realTableName & "') IS Not Null DROP TRIGGER SAF_DEL_" & _realTableName)
            TriggerCode = ""

            ' Errors are ignored inside this loop. After each ALTER, Err.Number is tested by hand
            ' to choose between a cascading foreign key and trigger code.
            On Error Resume Next
            For Each oField In pNewFields
                With oField
                    ' Only integrity links qualify: fields of type adSAFUnknown that carry
                    ' acLinkIntegrity, are not the "Field->REFTYPE" link, and are not birthday,
                    ' phone or aggregate fields.
                    If Not CBool(.Attributes(SAFConst.SAFFieldAttribute.acIsBirthDayString)) AndAlso Not CBool(.Attributes(SAFConst.SAFFieldAttribute.acIsAggregate)) _
                        AndAlso Not CBool(.Attributes(SAFConst.SAFFieldAttribute.acIsTelephoneAreaCodesString)) AndAlso .FType = SAFConst.SAFDataType.adSAFUnknown _
                        AndAlso .LinkObject <> "Field->REFTYPE" AndAlso (.LinkAttributes And SAFConst.SAFFieldLinkAttribute.acLinkIntegrity) Then
                        ' With referential integrity on and a link to another table, a cascading
                        ' foreign key is added on the child table. If the ALTER fails, GoTo jumps
                        ' into the Else branch so the child is deleted by the trigger instead. A
                        ' DDStoreDRow link to DRStockReserveRel gets neither a foreign key nor
                        ' trigger code.
                        If _useReferentialIntegrity AndAlso .LinkObject <> _realTableName Then
                            If _realTableName <> "DDStoreDRow" OrElse .LinkObject <> "DRStockReserveRel" Then
                                ' Clears any earlier error so the test below reflects only this
                                ' ALTER.
                                Err.Clear()
                                SQLExecute("ALTER TABLE " & .LinkObject & " WITH CHECK ADD CONSTRAINT DEL_" & .LinkObject & "_" & .LinkProperty.Name & " FOREIGN KEY (" & .LinkProperty.Name & ") REFERENCES " & _realTableName & " (" & .LinkProperty.Value & ") ON DELETE CASCADE ON UPDATE CASCADE NOT FOR REPLICATION")
                                If Err.Number Then GoTo DeleteTrigger
                            End If
                        Else
DeleteTrigger:
                            ' Children in DCurBalanceStore and DCurPosBalance are left out of the
                            ' trigger while BalanceMode is "IndexedView". Each other child gets a
                            ' DELETE joined to the deleted pseudo-table. LinkProperty.Name is the
                            ' child column and LinkProperty.Value the parent column, matching the
                            ' FOREIGN KEY clause above.
                            If (.LinkObject <> "DCurBalanceStore" AndAlso .LinkObject <> "DCurPosBalance") OrElse CStr(_safConnect.Execute("BalanceMode", Nothing)) <> "IndexedView" Then
                                TriggerCode = TriggerCode & SQLStoredProcs.ML("DELETE " & .LinkObject, 3)
                                TriggerCode = TriggerCode & SQLStoredProcs.ML("FROM " & .LinkObject & ", deleted", 4)
                                TriggerCode = TriggerCode & SQLStoredProcs.ML("WHERE " & .LinkObject & "." & .LinkProperty.Name & " = deleted." & .LinkProperty.Value, 4)
                            End If
                        End If
                    End If
                End With
            Next
            On Error GoTo err_h
            ' For GDocument, every table info marked isDocument gets a cascade from its IDREF
            ' column to GDocument.ID. The same fallback applies: if the foreign key cannot be
            ' added, trigger code is collected instead.
            If _tableName = "GDocument" Then
                On Error Resume Next
                For Each tableInfo In _safConnect.Parent.TableInfos
                    ' Errors are cleared per table info, so a failure on one document table does
                    ' not send a later one to the trigger branch.
                    Err.Clear()
                    If CBool(SAFServFunctions.ParamsValue(CType(tableInfo, SAFParamsTypeLib.ISAFParams), "isDocument")) Then
                        docTable = _safConnect.Parent.NewObject(Convert.ToString(CType(tableInfo, SAFParamsTypeLib.ISAFParams).Name))
                        With docTable
                            If Len(.Attributes(SAFConst.SAFObjectAttribute.acInheritQuery)) = 0 OrElse Convert.ToString(.Attributes(SAFConst.SAFObjectAttribute.acVirtualAddress)) <> Convert.ToString(.Attributes(SAFConst.SAFObjectAttribute.acRealTableName)) Then
                                If _useReferentialIntegrity AndAlso Convert.ToString(.Attributes(SAFConst.SAFObjectAttribute.acVirtualAddress)) <> "GDocument" Then
                                    SQLExecute("ALTER TABLE " & Convert.ToString(.Attributes(SAFConst.SAFObjectAttribute.acVirtualAddress)) & " WITH CHECK ADD CONSTRAINT DEL_" & Convert.ToString(.Attributes(SAFConst.SAFObjectAttribute.acVirtualAddress)) & "_IDREF FOREIGN KEY (IDREF) REFERENCES GDocument (ID) ON DELETE CASCADE ON UPDATE CASCADE NOT FOR REPLICATION")
                                    If Err.Number Then GoTo DeleteTriggerDocument
                                Else
DeleteTriggerDocument:

                                    TriggerCode = TriggerCode & SQLStoredProcs.ML("DELETE " & Convert.ToString(.Attributes(SAFConst.SAFObjectAttribute.acVirtualAddress)), 3)
                                    TriggerCode = TriggerCode & SQLStoredProcs.ML("FROM " & Convert.ToString(.Attributes(SAFConst.SAFObjectAttribute.acVirtualAddress)) & ", deleted", 4)
                                    TriggerCode = TriggerCode & SQLStoredProcs.ML("WHERE " & Convert.ToString(.Attributes(SAFConst.SAFObjectAttribute.acVirtualAddress)) & ".IDREF = deleted.ID", 4)
                                End If
                            End If
                        End With
                    End If
                Next
                On Error GoTo err_h
            End If

            ' A trigger is created only when at least one DELETE was collected, whichever way
            ' integrity is configured.
            If Not _useReferentialIntegrity OrElse TriggerCode <> "" Then
                    If Len(TriggerCode) > 0 Then

                        TriggerSQL = SQLStoredProcs.ML("CREATE TRIGGER SAF_DEL_" & _realTableName, 0)
                        TriggerSQL = TriggerSQL & SQLStoredProcs.ML(" ON " & _realTableName, 1)
                        TriggerSQL = TriggerSQL & SQLStoredProcs.ML(" FOR DELETE", 1)
                        TriggerSQL = TriggerSQL & SQLStoredProcs.ML("AS", 0)
                        ' The @@ROWCOUNT test skips the cascade body when a DELETE removed no
                        ' rows.
                        TriggerSQL = TriggerSQL & SQLStoredProcs.ML("IF @@ROWCOUNT > 0", 1)
                        TriggerSQL = TriggerSQL & SQLStoredProcs.ML("BEGIN", 2)
                        TriggerSQL = TriggerSQL & SQLStoredProcs.ML("SET NOCOUNT ON", 3)
                        TriggerSQL = TriggerSQL & TriggerCode
                        TriggerSQL = TriggerSQL & SQLStoredProcs.ML("END", 2)
                        SQLExecute(TriggerSQL)
                    End If
            End If
        End If


        ' Setting GotUniqIndex makes the handler skip any error 5 from here on, so a single
        ' failing DROP or CREATE does not abort the index rebuild.
        If pNewIndexes Then
            GotUniqIndex = True
            OldUniqueName = ""
            rs = NewRecordset("exec sp_helpindex N'" & _realTableName & "'", 0)
            With rs
                Do While Not .EOF
                    ' Only index names that contain an underscore are touched. A clustered index
                    ' that is not the primary key is remembered and dropped after the loop.
                    ' U_<table>_* entries are dropped as constraints, and other non-key indexes
                    ' with DROP INDEX. For example, "U_T_1" cut before its last underscore gives
                    ' "U_T", which equals "U_" & "T".
                    idxName = .StrField("index_Name")
                    If InStrRev(idxName, "_", , CompareMethod.Binary) Then
                        ' "nonclustered" contains "clustered", so it must be excluded explicitly.
                        ' Because of Option Compare Text, the Like match ignores case.
                        IsClustered = .StrField("index_description") Like "*clustered*" AndAlso Not .StrField("index_description") Like "*nonclustered*"
                        IsPrimaryKey = .StrField("index_description") Like "*primary key*"
                        If IsClustered AndAlso Not IsPrimaryKey Then
                            OldUniqueName = idxName
                        ElseIf Left(idxName, InStrRev(idxName, "_", , CompareMethod.Binary) - 1) = "U_" & _realTableName Then
                            SQLExecute("ALTER TABLE " & _realTableName & " DROP CONSTRAINT " & idxName)
                        ElseIf Not IsPrimaryKey Then
                            SQLExecute("DROP INDEX " & _realTableName & "." & idxName)
                        End If
                    End If
                    .MoveNext()
                Loop
            End With
            CloseRecordset(rs)

            ' If several clustered indexes match, only the last name seen is kept and dropped.
            If Len(OldUniqueName) > 0 Then
                SQLExecute("DROP INDEX " & _realTableName & "." & OldUniqueName)

            End If

            ' A custom ClusteredName produces a clustered index on the DatabaseClustered columns.
            ' Otherwise, if the Clustered columns differ from Primary, C_<table> is created on
            ' them. These are the same conditions that made the primary key NONCLUSTERED at table
            ' creation.
            If Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "ClusteredName")) <> "" AndAlso
                Left(Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "ClusteredName")), 3) <> "PK_" AndAlso
                Left(Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "ClusteredName")), 2) <> "I_" AndAlso
                Left(Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "ClusteredName")), 2) <> "U_" AndAlso
                Left(Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "ClusteredName")), 2) <> "C_" Then
                SQLExecute("CREATE CLUSTERED INDEX " & Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "ClusteredName")) & " ON " & _realTableName & " (" & Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "DatabaseClustered")) & ")")
            ElseIf Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "Clustered")) <> "" AndAlso
                Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "Clustered")) <> Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "Primary")) Then
                SQLExecute("CREATE CLUSTERED INDEX C_" & _realTableName & " ON " & _realTableName & " (" & Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "Clustered")) & ")")
            End If

            ' Rebuilds each configured index that has at least Field_1 and is neither clustered
            ' nor primary. InDatabaseOnly entries named I_, U_ or C_ are skipped.
            For Each params In _indexInfo
                If Convert.ToString(SAFServFunctions.ParamsValue(params, "Field_1")) <> "" Then
                    If Not CBool(SAFServFunctions.ParamsValue(params, "Clustered")) Then
                        If Not CBool(SAFServFunctions.ParamsValue(params, "Primary")) Then
                            If Not CBool(SAFServFunctions.ParamsValue(params, "InDatabaseOnly")) OrElse (Left(params.Name, 2) <> "I_" AndAlso Left(params.Name, 2) <> "U_" AndAlso Left(params.Name, 2) <> "C_") Then
                                SQLString = ""
                                ' Collects up to ten bracketed columns and stops at the first
                                ' blank one. For example, with Field_1="A", Field_2="B" and
                                ' Field_2_desc true, the list is "[A],[B] DESC" once the trailing
                                ' comma is removed.
                                For i = 1 To 10
                                    If Convert.ToString(SAFServFunctions.ParamsValue(params, "Field_" & i)) <> "" Then
                                        SQLString = SQLString & "[" & Convert.ToString(SAFServFunctions.ParamsValue(params, "Field_" & i)) & "]" & If(CBool(SAFServFunctions.ParamsValue(params, "Field_" & i & "_desc")), " DESC,", ",")
                                    Else
                                        Exit For
                                    End If
                                Next i
                                SQLString = Left(SQLString, Len(SQLString) - 1)
                                ' Unique entries become UNIQUE constraints, which the drop loop
                                ' removes only when they are named U_<table>_*. All other entries
                                ' become plain indexes.
                                If CBool(SAFServFunctions.ParamsValue(params, "Unique")) Then
                                    SQLExecute("ALTER TABLE " & _realTableName & " ADD CONSTRAINT " & params.Name & " UNIQUE (" & SQLString & ")")
                                Else
                                    SQLExecute("CREATE INDEX " & params.Name & " ON " & _realTableName & " (" & SQLString & ")")
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Exit Sub
err_h:
        ' Error 5 is skipped at the next statement when it reports a duplicate key or an index
        ' that cannot be dropped. In the index phase it is always skipped.
        If Err.Number = 5 AndAlso Err.Description Like "*duplicate key*" Then
            Resume Next
        End If
        If Err.Number = 5 AndAlso Err.Description Like "*Cannot drop the index*" Then
            Resume Next
        End If
        If GotUniqIndex AndAlso Err.Number = 5 Then
            Resume Next
        End If
        ' A connection refused because of transaction mode is retried on the same statement after
        ' 500 ms. nRetry is never reset, so the limit of 100 waits, about 50 seconds, covers the
        ' whole call.
        If Err.Number = 5 AndAlso Err.Description Like "*Cannot create New connection because in manual Or distributed transaction mode*" AndAlso nRetry < 100 Then
            System.Threading.Thread.Sleep(500)
            nRetry = nRetry + 1
            Resume
        End If
        ' Any other error is re-raised with its number and source unchanged, with the object name
        ' prefixed to the description.
        Err.Raise(Err.Number, Err.Source, _tableName & "-> " & Err.Description, Err.HelpFile, Err.HelpContext)
    End Sub

End Class
