' Repairs and normalises the application's SQL Server database in one long pass. It covers server
' and database settings, role and table permissions, and dropping temp tables. It also
' deduplicates per-user tree, default and option rows, recomputes rights filters and removes
' orphaned rows across document, booking and file tables. The optional stages are switched by
' options in the "Repair_Database" category: DeleteReportContents, UpdateStoreBalance, FixID and
' UpdateStatistics. The method needs exclusive access, returns False when a Notify checkpoint
' reports cancel and True when it reaches the end. Many statements rely on earlier ones having
' run, so their order matters.
Option Compare Text
Option Explicit On

Imports SAF.Constants.ConnectSAFErrors
Imports SAF.Constants.ServerConst
Imports SAF.Constants.ObjectXXXL
Imports SAF.Constants.ConnectConst
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFSQLClient

Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class SAFSQLConnect
	Implements ISAFConnect
	Public Function RepairDatabase() As Boolean
		' From here on a failing statement is skipped and the next one runs. The result only means
		' "reached the end" (True) or "refused or cancelled" (False). The only places that check
		' Err are the rights-filter loop and the register-option query.
		On Error Resume Next
		Dim oRS As IRecordset
		Dim sTbl As String
		Dim sSQLCond As String
		Dim oSAFObject As ISAFObject
		Dim oSAFParams As ISAFParams
		Dim oSAFViewField As ISAFField
		Dim sFld As String
		Dim TableInfo As Object
		Dim oTableInfo As ISAFParams
		Dim aParts() As String

		' Allow only ExclusiveSession
		If CBool(Execute("ExclusiveOpenPossible", Nothing)) = False Then
			_callback.MsgBox(0, ErrMessage(SAFServerErrorEnum.SAFServer_ExclusiveOpen), 0, "", "", 0)
			Return False
		End If

		' Logs
		WriteLog(LogActionEnum.lgaInform, "", 0, _appName & " version: " & GetVerInfo(), "", CInt(GetVerDate().ToOADate()))
		If Not _callback Is Nothing Then
			' The last argument is 11, plus 35 when DeleteReportContents is set. The 35 equals the
			' number of Notify checkpoints inside that block.
			_callback.Notify(1001, 2, "Andmebaasi korrastus...", 11 + If(CBool(GetOption(0, "Repair_Database", "DeleteReportContents", 0, False)), 35, 0))
			_callback.Notify(1001, 3, "", 0)
		End If
		' Notify("") is the cancel checkpoint used between stages. A False result ends the method
		' with False at once, and steps already run are not undone here.
		If Not Notify("") Then Return False

		SQLExecute("exec sp_configure 'nested triggers', '1'", "")
		' Servers flagged as 2000, 2005 or 2008 use sp_dboption. Any other server uses ALTER
		' DATABASE. Both turn on recursive triggers for the database named by _dataSource.
		If Not _isSQL2000 AndAlso Not _isSQL2005 AndAlso Not _isSQL2008 Then
			SQLExecute("ALTER DATABASE [" & _dataSource & "] SET RECURSIVE_TRIGGERS ON", "")
		Else
			SQLExecute("exec sp_dboption '" & _dataSource & "', 'recursive triggers', 'TRUE'", "")
		End If
		' 'max degree of parallelism' is an advanced option, so 'show advanced options' must be on
		' and applied with RECONFIGURE before it can be read or changed. It is turned back off at
		' the end of this block.
		SQLExecute("exec sp_configure 'show advanced options', '1'", "")
		SQLExecute("RECONFIGURE", "")
		oRS = NewRecordset("exec sp_configure 'max degree of parallelism'", 0, "")
		' A config_value of 0 lets SQL Server use every processor for one query. Only that value
		' is changed to 1; any other value already configured is left as it is.
		If CInt(oRS.FieldValue("config_value")) = 0 Then
			SQLExecute("exec sp_configure 'max degree of parallelism', '1'", "")
			SQLExecute("RECONFIGURE", "")
		End If
		oRS.Close()
		SQLExecute("exec sp_configure 'show advanced options', '0'", "")
		SQLExecute("RECONFIGURE", "")
		' Snapshot isolation settings do not exist on SQL Server 2000, so both are applied only
		' when that flag is off.
		If Not _isSQL2000 Then
			SQLExecute("ALTER DATABASE [" & _dataSource & "] SET ALLOW_SNAPSHOT_ISOLATION ON", "")
			SQLExecute("ALTER DATABASE [" & _dataSource & "] SET READ_COMMITTED_SNAPSHOT ON", "")
		End If
		If Not Notify("") Then Return False

		' If the role already exists the call fails and execution continues, so this and the
		' grants below can repeat on every run.
		SQLExecute("exec sp_addrole 'SAFPalk'", "")
		SQLExecute("GRANT CREATE TABLE TO SAFUser", "")
		SQLExecute("GRANT EXECUTE ON SAF_Log TO SAFUser", "")
		SQLExecute("GRANT EXECUTE ON GDocument_AfterUpdate TO SAFUser", "")
		SQLExecute("GRANT EXECUTE ON GRArticle_CountCost TO SAFUser", "")
		SQLExecute("GRANT EXECUTE ON getFiscalDates TO SAFUser", "")
		SQLExecute("GRANT EXECUTE ON getOption TO SAFUser", "")
		SQLExecute("GRANT EXECUTE ON getUserOption TO SAFUser", "")
		SQLExecute("GRANT EXECUTE ON getUserID TO SAFUser", "")
		SQLExecute("GRANT EXECUTE ON getRowIDFieldName TO SAFUser", "")
		SQLExecute("GRANT EXECUTE ON getRowName TO SAFUser", "")
		' Walks every dbo base table and sets its permissions, plus the 'text in row' option.
		oRS = NewRecordset("SELECT Table_Name FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = 'dbo'", 0, "")
		With oRS
			While Not .EOF
				sTbl = .StrField("Table_Name")
				' Option Compare Text makes this comparison case-insensitive. Here full rights on
				' WDocumentRow go to the SAFPalk role, and SAFUser's table-wide rights are taken
				' away.
				If sTbl = "WDocumentRow" Then
					SQLExecute("GRANT SELECT ON WDocumentRow TO SAFPalk", "")
					SQLExecute("GRANT DELETE ON WDocumentRow TO SAFPalk", "")
					SQLExecute("GRANT INSERT ON WDocumentRow TO SAFPalk", "")
					SQLExecute("GRANT UPDATE ON WDocumentRow TO SAFPalk", "")
					SQLExecute("GRANT REFERENCES ON WDocumentRow TO SAFPalk", "")
					SQLExecute("GRANT VIEW DEFINITION ON WDocumentRow TO SAFPalk WITH GRANT OPTION", "")

					' These revokes run before the column-level grants below, so afterwards
					' SAFUser keeps SELECT and UPDATE only on the listed columns.
					SQLExecute("REVOKE SELECT ON WDocumentRow TO SAFUser", "")
					SQLExecute("REVOKE UPDATE ON WDocumentRow TO SAFUser", "")
					SQLExecute("REVOKE DELETE ON WDocumentRow TO SAFUser", "")
					SQLExecute("REVOKE INSERT ON WDocumentRow TO SAFUser", "")
					SQLExecute("REVOKE REFERENCES ON WDocumentRow TO SAFUser", "")
					SQLExecute("REVOKE VIEW DEFINITION ON WDocumentRow TO SAFUser WITH GRANT OPTION", "")

					' See sätestate muudetud ennast kuigi UpdateTables - väljertseti peal ikka lükatakse sisse kõik välja, ka ID väli
					' Teiste tabelite puhul mitte risk lokaaldokumendi tegemisel!
					SQLExecute("GRANT UPDATE ON WDocumentRow(ID, SYS_FLAGS, SORTNO, IDBRACCOUNT, IDDRSTORE, IDGAREGISTER1, IDGAREGISTER2, IDGAREGISTER3, IDGAREGISTER4, IDGAREGISTER5, IDGBREGISTER1, IDGBREGISTER2, IDGBREGISTER3, IDGBREGISTER4, IDGBREGISTER5, IDGRARTICLE, IDGRCOMPANY, IDGRDEPARTMENT, IDGRPROJECT, IDWDOCUMENT, IDWRFORMULA, IDWRINCOME, IDWROECD, IDWRPAYACCOUNT, IDWRPAYHOLDBACK, IDWRPERSONDISABILITY, IDWRPERSONVACATION, IDVDVOUCHERROW, IDEXPENSEACCOUNT, IDINTERIMACCOUNT, IDWORKER) TO SAFUser", "")
					SQLExecute("GRANT SELECT ON WDocumentRow(ID, SYS_FLAGS, SORTNO, IDBRACCOUNT, IDDRSTORE, IDGAREGISTER1, IDGAREGISTER2, IDGAREGISTER3, IDGAREGISTER4, IDGAREGISTER5, IDGBREGISTER1, IDGBREGISTER2, IDGBREGISTER3, IDGBREGISTER4, IDGBREGISTER5, IDGRARTICLE, IDGRCOMPANY, IDGRDEPARTMENT, IDGRPROJECT, IDWDOCUMENT, IDWRFORMULA, IDWRINCOME, IDWROECD, IDWRPAYACCOUNT, IDWRPAYHOLDBACK, IDWRPERSONDISABILITY, IDWRPERSONVACATION, IDVDVOUCHERROW, IDEXPENSEACCOUNT, IDINTERIMACCOUNT, IDWORKER) TO SAFUser", "")
				Else
					' Every other dbo table gets the full set of rights for SAFUser, including
					' VIEW DEFINITION with grant option.
					SQLExecute("GRANT SELECT ON " & sTbl & " TO SAFUser", "")
					SQLExecute("GRANT DELETE ON " & sTbl & " TO SAFUser", "")
					SQLExecute("GRANT INSERT ON " & sTbl & " TO SAFUser", "")
					SQLExecute("GRANT UPDATE ON " & sTbl & " TO SAFUser", "")
					SQLExecute("GRANT REFERENCES ON " & sTbl & " TO SAFUser", "")
					SQLExecute("GRANT VIEW DEFINITION ON " & sTbl & " TO SAFUser WITH GRANT OPTION", "")
				End If
				' Runs for every dbo table, WDocumentRow included, so small text, ntext and image
				' values are stored inside the data row.
				SQLExecute("sp_tableoption N'" & sTbl & "', 'text in row', 'ON'", "")
				.MoveNext()
			End While
		End With
		oRS.Close()
		If Not Notify("") Then Return False
		oRS = NewRecordset("SELECT Table_Name FROM INFORMATION_SCHEMA.VIEWS WHERE TABLE_SCHEMA = 'dbo'", 0, "")
		While Not oRS.EOF
			' Views get GRANT ALL rather than the per-permission list used for tables.
			SQLExecute("GRANT ALL ON " & oRS.StrField("Table_Name") & " TO SAFUser", "")
			oRS.MoveNext()
		End While
		oRS.Close()
		' Runs after all table and view grants, so it sees the permission state they produced.
		Execute("FixSAFPalk", Nothing)

		If Not Notify("") Then Return False
		' Drops every dbo table whose name starts with Temp or Tmp. Whether 'temp%' in lower case
		' also matches depends on the database collation.
		oRS = NewRecordset("SELECT Table_Name FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = 'dbo' AND (Table_Name Like 'Temp%' OR Table_Name Like 'Tmp%')", 0, "")
		While Not oRS.EOF
			SQLExecute("DROP TABLE " & oRS.StrField("Table_Name"), "")
			oRS.MoveNext()
		End While
		oRS.Close()
		If Not Notify("") Then Return False
		' Users without a root tree row (IDSAFTree NULL) get one, with all of its flag columns set
		' to 1.
		oRS = NewRecordset("SELECT ID FROM SAFUser WHERE ID Not In (SELECT IDSAFUser FROM SAFUTrees WHERE IDSAFTree Is Null)", 0, "")
		While Not oRS.EOF
			SQLExecute("INSERT INTO SAFUTrees (IDSAFUser, MakeFolder, DelFolder, MakeShortC, DelShortC, SetPRPerty, SAFTreeSortNo) VALUES (" & oRS.StrField("ID") & ", 1, 1, 1, 1, 1, 1)", "")
			oRS.MoveNext()
		End While
		oRS.Close()
		If Not Notify("") Then Return False
		' For each (user, tree) group with more than one row, this removes the row with the lowest
		' ID. For example, a group with IDs 4, 9 and 12 loses only 4 in one run. GROUP BY puts
		' NULL trees together, so duplicate root rows count as one group.
		SQLExecute("DELETE FROM SAFUTrees WHERE ID In (SELECT Min(ID) FROM SAFUTrees GROUP BY IDSAFUser, IDSAFTree HAVING Count(*)>1)", "")
		' Keeps the highest ID per (shortcut, user, form) key and deletes the rest. IsNull(…,0)
		' makes two NULL shortcuts match, so rows 3 and 7 with the same user and form and no
		' shortcut leave only 7.
		SQLExecute("DELETE SU FROM SAFUDefault SU, (SELECT * FROM ( SELECT Max(ID) AS ID, Count(*) as C, IDSAFShortcut, IDSAFUser, IDSAFForms FROM SAFUDefault GROUP BY IDSAFShortcut, IDSAFUser, IDSAFForms HAVING Count(*) > 1 ) MX ) X WHERE IsNull(X.IDSAFShortcut, 0) = IsNull(SU.IDSAFShortcut, 0) AND IsNull(X.IDSAFForms, 0) = IsNull(SU.IDSAFForms, 0) AND X.IDSAFuser = SU.IDSAFuser AND X.ID <> SU.ID", "")
		SQLExecute("DELETE FROM SAFUDefault WHERE IDSAFShortCut Is Null AND IDSAFForms Is Null", "")
		' Removes defaults that point to a shortcut that no longer exists. Rows with no shortcut
		' are kept by the final condition.
		SQLExecute("DELETE SU FROM SAFUDefault SU WHERE Not Exists (SELECT * FROM SAFShortCut SC WHERE SC.ID = SU.IDSAFShortCut) AND SU.IDSAFShortCut Is Not Null", "")

		' Deletes a tree row whose SAFIndex does not start with SAF when another row has the same
		' user and tree. If both rows lack that prefix, each sees the other and both go. Rows with
		' a NULL tree never match u2.idsaftree = u.idsaftree.
		SQLExecute("delete u from dbo.safutrees u where u.safindex not like N'SAF%' and exists(select * from dbo.safutrees u2 with(nolock) where u2.id <> u.id and u2.idsafuser = u.idsafuser And u2.idsaftree = u.idsaftree)", "")

		' A per-user Default_BRAccount or Default_GRArticle value with no global (NULL user) row
		' of equal value is promoted to global. For example, user 5 with Default_GRArticle = 12
		' and no global 12 becomes a global 12. Two users holding the same value are both
		' promoted, because NOT EXISTS sees the table as it was before the update.
		SQLExecute("UPDATE O SET IDSAFUser = NULL FROM SAFUserOption O WHERE O.IDSAFUser Is Not NULL And O.Category IN ('Default_BRAccount', 'Default_GRArticle') AND NOT EXISTS (SELECT * FROM SAFUserOption so WHERE O.Category = so.CATEGORY AND O.OPTVALUE = so.OPTVALUE AND so.IDSAFUSER IS NULL)", "")
		' Whatever per-user rows of these two categories remain after the promotion are deleted,
		' so only global rows stay.
		SQLExecute("DELETE O FROM SAFUserOption O WHERE O.IDSAFUSER IS NOT NULL AND O.Category IN ('Default_BRAccount', 'Default_GRArticle') ", "")

		' Within each (user, category, name) key, with a NULL user counted as 0, a row with an
		' empty or NULL SAFIndex is deleted when a sibling has a non-empty SAFIndex.
		SQLExecute("DELETE A FROM SAFOption A WHERE IsNull(SAFIndex, '') = '' AND Exists (SELECT * FROM SAFOption X WHERE IsNull(A.IDSAFUser, 0) = IsNull(X.IDSAFUser, 0) AND A.Category = X.Category AND A.Name = X.Name AND IsNull(X.SAFIndex, '') <> '')", "")
		' Then only the highest ID per key survives. For example, IDs 10 and 15 for the same
		' global category and name leave 15. This also collapses the duplicate globals that the
		' promotion above can create.
		SQLExecute("DELETE O FROM SAFOption O WHERE O.ID NOT IN (SELECT Max(X.ID) FROM SAFOption X WHERE isnull(O.IDSAFUser, 0) = isnull(X.IDSAFUSER, 0) AND O.Category = X.CATEGORY AND O.Name = X.NAME) AND 1 < (SELECT count(*) FROM SAFOption X WHERE isnull(O.IDSAFUser, 0) = isnull(X.IDSAFUSER, 0) AND O.Category = X.CATEGORY AND O.Name = X.NAME)", "")
		SQLExecute("DELETE A FROM SAFUserOption A WHERE IsNull(SAFIndex, '') = '' AND Exists (SELECT * FROM SAFUserOption X WHERE IsNull(A.IDSAFUser, 0) = IsNull(X.IDSAFUser, 0) AND A.Category = X.Category AND A.Name = X.Name AND IsNull(X.SAFIndex, '') <> '')", "")
		SQLExecute("DELETE O FROM SAFUserOption O WHERE O.ID NOT IN (SELECT Max(X.ID) FROM SAFUserOption X WHERE isnull(O.IDSAFUser, 0) = isnull(X.IDSAFUSER, 0) AND O.Category = X.CATEGORY AND O.Name = X.NAME) AND 1 < (SELECT count(*) FROM SAFUserOption X WHERE isnull(O.IDSAFUser, 0) = isnull(X.IDSAFUSER, 0) AND O.Category = X.CATEGORY AND O.Name = X.NAME)", "")
		' These two option names are removed for every user and for the global rows.
		SQLExecute("DELETE O FROM SAFUserOption O WHERE Name IN ('MaxRowsToShow', 'DisplayRowsDlg')", "")


		' Statement rows are deleted before conditions, so conditions of the rows removed here are
		' caught by the next statement in the same run.
		SQLExecute("DELETE A FROM BQStatementRow A WHERE Not Exists (SELECT * FROM BQStatement X WHERE X.ID = A.IDBQStatement)", "")
		SQLExecute("DELETE A FROM BQStatmCondition A WHERE Not Exists (SELECT * FROM BQStatementRow X WHERE X.ID = A.IDBQStatementRow)", "")
		SQLExecute("DELETE A FROM BQListRow A WHERE Not Exists (SELECT * FROM BQList X WHERE X.ID = A.IDBQList)", "")
		SQLExecute("DELETE A FROM BQListView A WHERE Not Exists (SELECT * FROM BQList X WHERE X.ID = A.IDBQList)", "")
		' Copies DocDate and DealState from the owning document to store rows that differ. A NULL
		' on either side makes <> unknown, so those rows are not updated.
		SQLExecute("UPDATE A SET DocDate = B.DocDate, DealState = B.DealState FROM DDStoreDRow A INNER JOIN GDocument B ON A.IDDoc = B.ID WHERE A.DocDate <> B.DocDate OR A.DealState <> B.DealState", "")

		' Reads every rights row with a non-empty filter. The CAST lets FCondition be compared
		' with '' even if it is stored as a large text type.
		oRS = NewRecordset("SELECT ID, ObjectName, FCondition FROM SAFURights WHERE CAST(IsNull(FCondition, '') AS NVARCHAR(4000)) <> ''", 0, "")
		With oRS
			If Not .EOF Then
				While Not .EOF
					' Clears errors left by earlier statements or by the previous row, so the Err
					' check below reflects only this row's object creation and filter translation.
					Err.Clear()
					oSAFObject = _parent.NewObject(Trim(.StrField("ObjectName")))
					oSAFParams = _parent.newISAFParams()
					' Strips every "#." prefix before translation. For example, "#.Code = 'A'"
					' becomes "Code = 'A'".
					ParamsValue(oSAFParams, "Filter") = Replace(Trim(.StrField("FCondition")), "#.", "", , , vbTextCompare)
					' Asks the named object to turn the filter into an SQL condition, which is
					' then stored in FSQLCondition.
					sSQLCond = Convert.ToString(oSAFObject.Execute("GetFilterSelect", oSAFParams, 0))
					' An empty result, or a row whose object or filter failed, leaves the stored
					' FSQLCondition as it was. Quotes are doubled so the condition survives inside
					' the string literal.
					If sSQLCond <> "" AndAlso Err.Number = 0 Then
						SQLExecute("UPDATE SAFURights SET FSQLCondition = '" & Replace(Trim(sSQLCond), "'", "''", , , vbTextCompare) & "' WHERE ID = " & .StrField("ID"), "")
					End If
					.MoveNext()
				End While
			End If
		End With
		oRS.Close()

		If Not Notify("") Then Return False

		' Optional stage: recomputes store balances and then last article costs.
		If CBool(GetOption(0, "Repair_Database", "UpdateStoreBalance", 0, False)) Then
			oSAFParams = _parent.newISAFParams()
			' The current balance mode is read and fed back unchanged with Recompute = 1, so only
			' a recompute is requested and the mode stays the same.
			ParamsValue(oSAFParams, "Mode") = Execute("BalanceMode", Nothing)
			ParamsValue(oSAFParams, "Recompute") = 1
			Execute("SetBalanceMode", oSAFParams)

			oSAFParams = _parent.newISAFParams()
			' An empty filter is passed to FindLastCost on GRArticle.
			ParamsValue(oSAFParams, "Filter") = ""
			oSAFObject = _parent.NewObject("GRArticle")
			oSAFObject.Execute("FindLastCost", oSAFParams, 0)
		End If

		' Optional stage: empties the report tables, with a cancel checkpoint after each table.
		If CBool(GetOption(0, "Repair_Database", "DeleteReportContents", 0, False)) Then
			SQLExecute("TRUNCATE TABLE BPBalanceRow", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE BPBookingRow", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE BPBudgetRow", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE BPDaybookRow", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE BPFlowRow", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE BPGLedgerRow", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE BPStatementRow", "")
			If Not Notify("") Then Return False
			' DELETE followed by RESEED 0 gives the same end state as TRUNCATE: an empty table,
			' with the next identity value starting again at 1 for an increment of 1.
			SQLExecute("DELETE FROM BPStatmAmount", "")
			SQLExecute("DBCC CHECKIDENT ('dbo.BPStatmAmount', RESEED, 0)", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE CPMovementRow", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE CPReportRow", "")
			If Not Notify("") Then Return False
			SQLExecute("DELETE FROM DPAMovementRow", "")
			SQLExecute("DBCC CHECKIDENT ('dbo.DPAMovementRow', RESEED, 0)", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE DPAMovementAmount", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE DPAMovementSeries", "")
			If Not Notify("") Then Return False
			SQLExecute("DELETE FROM DPInventoryBRow", "")
			SQLExecute("DBCC CHECKIDENT ('dbo.DPInventoryBRow', RESEED, 0)", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE DPInventoryBSeries", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE DPSRPredictionRow", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE SPShipmentRow", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE VPBalanceDoc", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE VPBalanceVoucher", "")
			If Not Notify("") Then Return False
			SQLExecute("DELETE FROM VPIMadeOutDoc", "")
			SQLExecute("DBCC CHECKIDENT ('dbo.VPIMadeOutDoc', RESEED, 0)", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE VPIMadeOutVoucher", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE VPPassBookAmount", "")
			If Not Notify("") Then Return False
			SQLExecute("DELETE FROM VPPassBookRow", "")
			SQLExecute("DBCC CHECKIDENT ('dbo.VPPassBookRow', RESEED, 0)", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE VPSettlDoc", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE VPSettlVoucher", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE WPInf14Row", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE WPPayoutRow", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE WPPersonRows", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE WPReportRow", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE WPStatementRow", "")
			If Not Notify("") Then Return False
			SQLExecute("DELETE FROM WPStatmAmount", "")
			SQLExecute("DBCC CHECKIDENT ('dbo.WPStatmAmount', RESEED, 0)", "")
			If Not Notify("") Then Return False
			SQLExecute("DELETE FROM WPVacationRow", "")
			SQLExecute("DBCC CHECKIDENT ('dbo.WPVacationRow', RESEED, 0)", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE WPVacationAmount", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE WPVacationYear", "")
			If Not Notify("") Then Return False
			SQLExecute("TRUNCATE TABLE WPVacationMonth", "")
			If Not Notify("") Then Return False
		End If
		If Not Notify("") Then Return False
		' Optional FixID stage: repairs document links and removes orphans, then rebuilds indexes,
		' views and stored procedures. Without it, only the stored procedures are recreated, in
		' the Else branch.
		If CBool(GetOption(0, "Repair_Database", "FixID", 0, False)) Then
			' Fills a consignment line's missing invoice from GDocRel. The consignment is the
			' previous document and the invoice the next, so IDPrevDoc = IDRef gives IDSDInvoice =
			' IDNextDoc. The purchase receipt case below works the same way.
			ExecuteSQL("UPDATE D SET IDSDInvoice = REL.IDNextDoc FROM L_SDConsignmD D, GDocRel REL WHERE D.IDRef = REL.IDPrevDoc AND D.IDSDInvoice Is Null AND REL.NextDocName = 'SDInvoice'", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("UPDATE D SET IDPDInvoice = REL.IDNextDoc FROM L_PDReceiptD D, GDocRel REL WHERE D.IDRef = REL.IDPrevDoc AND D.IDPDInvoice Is Null AND REL.NextDocName = 'PDInvoice'", SQLExecuteEnum.saBatchExecute)
			' For orders the direction is reversed: the line's document is the next one, so
			' IDNextDoc = IDRef gives the order through IDPrevDoc.
			ExecuteSQL("UPDATE D SET IDSDOrder = REL.IDPrevDoc FROM L_SDConsignmD D, GDocRel REL WHERE D.IDRef = REL.IDNextDoc AND D.IDSDOrder Is Null AND REL.NextDocName = 'SDOrder'", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("UPDATE D SET IDPDOrder = REL.IDPrevDoc FROM L_PDReceiptD D, GDocRel REL WHERE D.IDRef = REL.IDNextDoc AND D.IDPDOrder Is Null AND REL.NextDocName = 'PDOrder'", SQLExecuteEnum.saBatchExecute)
			' Relations missing either endpoint document are removed after the link columns above
			' have been filled from them.
			ExecuteSQL("DELETE REL FROM GDocRel REL WHERE Not Exists (SELECT * FROM GDocument X WHERE X.ID = REL.IDPrevDoc) OR Not Exists (SELECT * FROM GDocument Y WHERE Y.ID = REL.IDNextDoc)", SQLExecuteEnum.saBatchExecute)

			' First pass: for rows with no IDFirst, IDGDocument takes IDDoc when that document
			' exists. For example, IDDoc 50 with IDGDocument NULL becomes IDGDocument 50.
			ExecuteSQL("UPDATE A SET IDGDocument = A.IDDoc FROM DDStoreDRow A WHERE A.IDFirst Is Null AND IsNull(A.IDGDocument, 0) <> IsNull(A.IDDoc, 0) AND Exists (SELECT * FROM GDocument X WHERE X.ID = A.IDDoc)", SQLExecuteEnum.sysSQLWithoutTrans)
			' Second pass: IDDoc follows IDGDocument wherever that document exists. For example,
			' IDFirst 7, IDGDocument 60 and IDDoc 61 ends with IDDoc 60. Rows already matched by
			' the first pass are skipped.
			ExecuteSQL("UPDATE A SET IDDoc = A.IDGDocument FROM DDStoreDRow A WHERE IsNull(A.IDGDocument, 0) <> IsNull(A.IDDoc, 0) AND Exists (SELECT * FROM GDocument X WHERE X.ID = A.IDGDocument)", SQLExecuteEnum.sysSQLWithoutTrans)

			' For each table: check register option references, user ownership for report tables,
			' and dangling link columns.
			For Each TableInfo In _parent.TableInfos
				oTableInfo = TableInfo
				' The flags are read through the untyped loop variable, while the table name comes
				' from the ISAFParams cast.
				If CBool(ParamsValue(TableInfo, "isRegister")) Then
					Err.Clear()
					' Finds user options declared in SAFOptionList as IDs into this table whose
					' numeric value has no matching row. For example, OptValue "123" with no row
					' 123 is found. A value of 0 or a non-numeric value is never selected.
					oRS = NewRecordset("SELECT * FROM SAFUserOption WHERE ID In (SELECT B.ID FROM SAFOptionList A, SAFUserOption B WHERE A.TableName='" & oTableInfo.Name & "' AND A.Type='ID' AND A.Category=B.Category AND A.Name=B.Name AND IsNumeric(B.OptValue) <> 0 AND Cast(IsNull(B.OptValue, 0) AS money) <> 0 AND Not Exists (SELECT * FROM " & oTableInfo.Name & " X WHERE CAST(B.OptValue AS money)=X.ID))", 0, "")
					' Only a successful query is read. Each hit is logged with its category, name
					' and value before its row is deleted.
					If Err.Number = 0 Then
						If Not oRS.EOF Then
							While Not oRS.EOF
								WriteLog(LogActionEnum.lgaDelete, "SAFUserOption", oRS.Id, "Category: " & oRS.StrField("Category") & vbCrLf & "Name: " & oRS.StrField("Name") & vbCrLf & "OptValue: " & oRS.StrField("OptValue"), "", 0)
								SQLExecute("DELETE FROM SAFUserOption WHERE ID = " & CStr(oRS.Id), "")
								oRS.MoveNext()
							End While
						End If
						oRS.Close()
					End If
				End If
				If CBool(ParamsValue(TableInfo, "isReport")) Then
					' Report tables lose rows whose IDSAFUser no longer matches a user.
					ExecuteSQL("DELETE A FROM " & oTableInfo.Name & " A WHERE Not Exists (SELECT * FROM SAFUser X WHERE A.IDSAFUser = X.ID)", SQLExecuteEnum.saBatchExecute)
				End If
				oSAFObject = _parent.NewObject(oTableInfo.Name)
				For Each oSAFViewField In oSAFObject.Fields
					With oSAFViewField
						' Only updatable link fields are handled, and the REFTYPE pseudo-link is
						' excluded.
						If Not CBool(.Attributes(ISAFFieldAttributeEnum.sfaDontUpdate)) AndAlso .FType = CDbFieldType.edfLink AndAlso .LinkObject <> "Field->REFTYPE" Then
							' LinkProperty.Value is the column in this table and LinkProperty.Name
							' the target column. Links whose own column is ID or IDREF, which is
							' the row's own key, are skipped.
							If .LinkProperty.Value <> "ID" AndAlso .LinkProperty.Value <> "IDREF" AndAlso (.LinkProperty.Name = "ID" OrElse .LinkProperty.Name = "IDREF") Then
								If .LinkProperty.Name = "IDREF" Then
									' IDREF links are checked against the L_-prefixed table. For
									' example, a Value of IDSDOrder with LinkObject SDOrder sets
									' A.IDSDOrder to NULL where no L_SDOrder.IDREF matches.
									ExecuteSQL("UPDATE A SET A." & .LinkProperty.Value & " = NULL  from " & oTableInfo.Name & " A LEFT JOIN L_" & .LinkObject & " X ON A." & .LinkProperty.Value & "=X.IDREF  WHERE A." & .LinkProperty.Value & " IS NOT NULL AND X.IDREF IS NULL", 0)
								Else
									' ID links join the linked table directly. For example,
									' IDGRArticle with no matching GRArticle.ID becomes NULL.
									ExecuteSQL("UPDATE A  SET A." & .LinkProperty.Value & " = NULL  from " & oTableInfo.Name & " A LEFT JOIN " & .LinkObject & " X ON A." & .LinkProperty.Value & "=X." & .LinkProperty.Name & " WHERE A." & .LinkProperty.Value & " IS NOT NULL AND X." & .LinkProperty.Name & " IS NULL", 0)
								End If
							End If
						End If
					End With
				Next
				oTableInfo = Nothing
			Next
			' Viimane kord BDBookingO
			ExecuteSQL("DELETE A FROM GDocument A WHERE A.RefType = 'BDBookingO' AND A.DocState <> 'F' AND A.BookState <> 'OK' AND Exists (SELECT * FROM L_BDBookingO X WHERE A.ID = X.IDREF AND Not Exists (SELECT * FROM BDBookingORow R WHERE X.IDREF = R.IDBDBookingO) AND Not Exists (SELECT * FROM GRComment R WHERE X.IDREF = R.IDGDocument))", SQLExecuteEnum.saBatchExecute)
			' Each document type runs as a pair. First its unfinished header (DocState not 'F',
			' BookState not 'OK') with no rows and no comments is deleted. Then L_ rows with no
			' rows, no header and no comments go. Running the header delete first lets the second
			' statement see the header as missing, while L_ rows of finished documents are kept
			' because their header still exists.
			ExecuteSQL("DELETE A FROM L_BDBookingO A WHERE Not Exists (SELECT * FROM BDBookingORow R WHERE A.IDREF = R.IDBDBookingO) AND Not Exists (SELECT * FROM GDocument X WHERE X.ID = A.IDREF) AND Not Exists (SELECT * FROM GRComment R WHERE A.IDREF = R.IDGDocument)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM GDocument A WHERE A.RefType = 'DDCostInvD' AND A.DocState <> 'F' AND A.BookState <> 'OK' AND Exists (SELECT * FROM L_DDCostInvD X WHERE A.ID = X.IDREF AND Not Exists (SELECT * FROM DDStoreDRow R WHERE X.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GRComment R WHERE X.IDREF = R.IDGDocument))", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM L_DDCostInvD A WHERE Not Exists (SELECT * FROM DDStoreDRow R WHERE A.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GDocument X WHERE X.ID = A.IDREF) AND Not Exists (SELECT * FROM GRComment R WHERE A.IDREF = R.IDGDocument)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM GDocument A WHERE A.RefType = 'DDMovement' AND A.DocState <> 'F' AND A.BookState <> 'OK' AND Exists (SELECT * FROM L_DDMovement X WHERE A.ID = X.IDREF AND Not Exists (SELECT * FROM DDStoreDRow R WHERE X.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GRComment R WHERE X.IDREF = R.IDGDocument))", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM L_DDMovement A WHERE Not Exists (SELECT * FROM DDStoreDRow R WHERE A.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GDocument X WHERE X.ID = A.IDREF) AND Not Exists (SELECT * FROM GRComment R WHERE A.IDREF = R.IDGDocument)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM GDocument A WHERE A.RefType = 'PDInvoice' AND A.DocState <> 'F' AND A.BookState <> 'OK' AND Exists (SELECT * FROM L_PDInvoice X WHERE A.ID = X.IDREF AND Not Exists (SELECT * FROM PDInvoiceRow R WHERE X.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GRComment R WHERE X.IDREF = R.IDGDocument))", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM L_PDInvoice A WHERE Not Exists (SELECT * FROM PDInvoiceRow R WHERE A.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GDocument X WHERE X.ID = A.IDREF) AND Not Exists (SELECT * FROM GRComment R WHERE A.IDREF = R.IDGDocument)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM GDocument A WHERE A.RefType = 'PDOrder' AND A.DocState <> 'F' AND A.BookState <> 'OK' AND Exists (SELECT * FROM L_PDOrder X WHERE A.ID = X.IDREF AND Not Exists (SELECT * FROM PDOrderRow R WHERE X.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GRComment R WHERE X.IDREF = R.IDGDocument))", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM L_PDOrder A WHERE Not Exists (SELECT * FROM PDOrderRow R WHERE A.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GDocument X WHERE X.ID = A.IDREF) AND Not Exists (SELECT * FROM GRComment R WHERE A.IDREF = R.IDGDocument)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM GDocument A WHERE A.RefType = 'PDReceiptD' AND A.DocState <> 'F' AND A.BookState <> 'OK' AND Exists (SELECT * FROM L_PDReceiptD X WHERE A.ID = X.IDREF AND Not Exists (SELECT * FROM DDStoreDRow R WHERE X.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GRComment R WHERE X.IDREF = R.IDGDocument))", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM L_PDReceiptD A WHERE Not Exists (SELECT * FROM DDStoreDRow R WHERE A.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GDocument X WHERE X.ID = A.IDREF) AND Not Exists (SELECT * FROM GRComment R WHERE A.IDREF = R.IDGDocument)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM GDocument A WHERE A.RefType = 'SDConsignmD' AND A.DocState <> 'F' AND A.BookState <> 'OK' AND Exists (SELECT * FROM L_SDConsignmD X WHERE A.ID = X.IDREF AND Not Exists (SELECT * FROM DDStoreDRow R WHERE X.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GRComment R WHERE X.IDREF = R.IDGDocument))", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM L_SDConsignmD A WHERE Not Exists (SELECT * FROM DDStoreDRow R WHERE A.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GDocument X WHERE X.ID = A.IDREF) AND Not Exists (SELECT * FROM GRComment R WHERE A.IDREF = R.IDGDocument)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM GDocument A WHERE A.RefType = 'SDInvoice' AND A.DocState <> 'F' AND A.BookState <> 'OK' AND Exists (SELECT * FROM L_SDInvoice X WHERE A.ID = X.IDREF AND Not Exists (SELECT * FROM SDInvoiceRow R WHERE X.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GRComment R WHERE X.IDREF = R.IDGDocument))", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM L_SDInvoice A WHERE Not Exists (SELECT * FROM SDInvoiceRow R WHERE A.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GDocument X WHERE X.ID = A.IDREF) AND Not Exists (SELECT * FROM GRComment R WHERE A.IDREF = R.IDGDocument)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM GDocument A WHERE A.RefType = 'SDOrder' AND A.DocState <> 'F' AND A.BookState <> 'OK' AND Exists (SELECT * FROM L_SDOrder X WHERE A.ID = X.IDREF AND Not Exists (SELECT * FROM SDOrderRow R WHERE X.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GRComment R WHERE X.IDREF = R.IDGDocument))", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM L_SDOrder A WHERE Not Exists (SELECT * FROM SDOrderRow R WHERE A.IDREF = R.IDDoc) AND Not Exists (SELECT * FROM GDocument X WHERE X.ID = A.IDREF) AND Not Exists (SELECT * FROM GRComment R WHERE A.IDREF = R.IDGDocument)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM GDocument A WHERE A.RefType = 'VDVoucher' AND A.DocState <> 'F' AND A.BookState <> 'OK' AND Exists (SELECT * FROM L_VDVoucher X WHERE A.ID = X.IDREF AND Not Exists (SELECT * FROM VDVoucherRow R WHERE X.IDREF = R.IDVDVoucher) AND Not Exists (SELECT * FROM GRComment R WHERE X.IDREF = R.IDGDocument))", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM L_VDVoucher A WHERE Not Exists (SELECT * FROM VDVoucherRow R WHERE A.IDREF = R.IDVDVoucher) AND Not Exists (SELECT * FROM GDocument X WHERE X.ID = A.IDREF) AND Not Exists (SELECT * FROM GRComment R WHERE A.IDREF = R.IDGDocument)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM GDocument A WHERE A.RefType = 'CADocument' AND A.DocState <> 'F' AND A.BookState <> 'OK' AND Exists (SELECT * FROM L_CADocument X WHERE A.ID = X.IDREF AND Not Exists (SELECT * FROM CADocRow R WHERE X.IDREF = R.IDCADocument) AND Not Exists (SELECT * FROM GRComment R WHERE X.IDREF = R.IDGDocument))", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM L_CADocument A WHERE Not Exists (SELECT * FROM CADocRow R WHERE A.IDREF = R.IDCADocument) AND Not Exists (SELECT * FROM GDocument X WHERE X.ID = A.IDREF) AND Not Exists (SELECT * FROM GRComment R WHERE A.IDREF = R.IDGDocument)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM GDocument A WHERE A.RefType = 'WDocument' AND A.DocState <> 'F' AND A.BookState <> 'OK' AND Exists (SELECT * FROM L_WDocument X WHERE A.ID = X.IDREF AND Not Exists (SELECT * FROM WDocumentRow R WHERE X.IDREF = R.IDWDocument) AND Not Exists (SELECT * FROM GRComment R WHERE X.IDREF = R.IDGDocument))", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM L_WDocument A WHERE Not Exists (SELECT * FROM WDocumentRow R WHERE A.IDREF = R.IDWDocument) AND Not Exists (SELECT * FROM GDocument X WHERE X.ID = A.IDREF) AND Not Exists (SELECT * FROM GRComment R WHERE A.IDREF = R.IDGDocument)", SQLExecuteEnum.saBatchExecute)
			' Row tables are cleaned only after the header deletes above, so rows of just-removed
			' documents go too.
			ExecuteSQL("DELETE A FROM DDStoreDRow A WHERE Not Exists (SELECT * FROM GDocument G WHERE A.IDDoc = G.ID)", SQLExecuteEnum.saBatchExecute)
			' Reservations go after orphan store rows, and the reservation relations are then
			' checked against both store rows and reservations.
			ExecuteSQL("DELETE A FROM DRStockReserve A WHERE Not Exists (SELECT * FROM DDStoreDRow G WHERE A.IDDDStoreDRow = G.ID)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM DRStockReserveRel A WHERE Not Exists (SELECT * FROM DDStoreDRow G WHERE A.IDDDStoreDRow = G.ID)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM DRStockReserveRel A WHERE Not Exists (SELECT * FROM DRStockReserve G WHERE A.IDDRStockReserve = G.ID)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM SDInvoiceRow A WHERE Not Exists (SELECT * FROM GDocument G WHERE A.IDDoc = G.ID)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM PDInvoiceRow A WHERE Not Exists (SELECT * FROM GDocument G WHERE A.IDDoc = G.ID)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM SDOrderRow A WHERE Not Exists (SELECT * FROM GDocument G WHERE A.IDDoc = G.ID)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM PDOrderRow A WHERE Not Exists (SELECT * FROM GDocument G WHERE A.IDDoc = G.ID)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM VDVoucherRow A WHERE Not Exists (SELECT * FROM GDocument G WHERE A.IDVDVoucher = G.ID)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM CADocRow A WHERE Not Exists (SELECT * FROM GDocument G WHERE A.IDCADocument = G.ID)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM WDocumentRow A WHERE Not Exists (SELECT * FROM GDocument G WHERE A.IDWDocument = G.ID)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM GUDocumentRow A WHERE Not Exists (SELECT * FROM GDocument G WHERE A.IDDoc = G.ID)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM BDBookingORow A WHERE Not Exists (SELECT * FROM GDocument G WHERE A.IDBDBookingO = G.ID)", SQLExecuteEnum.saBatchExecute)
			ExecuteSQL("DELETE A FROM GDTax A WHERE Not Exists (SELECT * FROM GDocument G WHERE A.IDGDocument = G.ID)", SQLExecuteEnum.saBatchExecute)
			' sFld collects extra NOT EXISTS clauses for SAFFile. aFld collects matching UPDATE
			' statements, one per user link that points at SAFFile.
			sFld = ""
			Dim aFld(0) As String
			oRS = NewRecordset("SELECT Name FROM dbo.SAFOption WHERE Category = 'UserLinks' AND OptValue = 'SAFFile'", 0, "")
			While Not oRS.EOF
				' A name such as "GRThing#IDSAFFile" splits into table GRThing and column
				' IDSAFFile. Names with no "#" or with more than one are ignored.
				aParts = Split(oRS.StrField("Name"), "#")
				If UBound(aParts) = 1 Then
					sFld = sFld & "AND Not Exists (SELECT * FROM " & aParts(0) & " G WHERE A.ID = G." & aParts(1) & ") "
					' The statement is written into the last slot and the array is then grown by
					' one. After n matches it holds n statements followed by one unset slot.
					aFld(UBound(aFld)) = "UPDATE D SET " & aParts(1) & " = NULL FROM " & aParts(0) & " D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D." & aParts(1) & " = F.ID) AND D." & aParts(1) & " Is Not NULL"
					ReDim Preserve aFld(UBound(aFld) + 1)
				End If
				oRS.MoveNext()
			End While
			oRS.Close()
			' Deletes files with an empty SAFIndex that no listed table and no user-link table
			' references. It must run after sFld is built from the UserLinks options.
			ExecuteSQL("DELETE A FROM SAFFile A WHERE A.SAFIndex = '' AND Not Exists (SELECT * FROM GDocument G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM EREmployee G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM WRPerson G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM WRPersonDependent G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM WRPersonEducation G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM WRPersonWork G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM WRPersonAuto G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM WRPersonDisability G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM WRPersonVacation G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM ERPersonActivity G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM ERPersonDisability G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM ERPersonDocument G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM ERPersonLanguage G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM ERPersonSanction G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM ERPersonSupplies G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM ERPersonTraining G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM GRArticle G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM SAFNote G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM SAFNoteRow G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM CRCapitalAssets G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM GRReport G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM GDContract G WHERE A.ID = G.IDSAFFile) AND Not Exists (SELECT * FROM GRComment G WHERE A.ID = G.IDSAFFile) " & sFld, SQLExecuteEnum.saBatchExecute)
			' Then every known file column pointing to a missing file is set to NULL. The delete
			' above removes only unreferenced files, so these catch references that were already
			' dangling.
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM GDocument D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM EREmployee D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM WRPerson D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM WRPersonDependent D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM WRPersonEducation D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM WRPersonWork D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM WRPersonAuto D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM WRPersonDisability D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM WRPersonVacation D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM ERPersonActivity D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM ERPersonDisability D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM ERPersonDocument D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM ERPersonLanguage D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM ERPersonSanction D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM ERPersonSupplies D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM ERPersonTraining D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM GRArticle D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM GRComment D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM SAFNote D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM SAFNoteRow D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM CRCapitalAssets D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM GDContract D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			ExecuteSQL("UPDATE D SET IDSAFFile = NULL FROM GRReport D WHERE Not Exists (SELECT * FROM SAFFile F WHERE D.IDSAFFile = F.ID) AND D.IDSAFFile Is Not NULL", SQLExecuteEnum.sysSQLWithoutTrans)
			' sFld is reused as the loop variable, now holding each UPDATE built from the user
			' links.
			For Each sFld In aFld
				ExecuteSQL(sFld, SQLExecuteEnum.sysSQLWithoutTrans)
			Next
			' Deletes bookings without a document dated after the fixed booking date. With no
			' DateFixed option, the default is now, so only bookings dated later than the current
			' moment are removed.
			ExecuteSQL("DELETE A FROM BBooking A WHERE A.DealDate > " & SQLDate(Date.FromOADate(CDbl(GetOption(0, "DateFixed", "Booking", Now.ToOADate(), False))), False, False) & " AND Not Exists (SELECT * FROM GDocument X WHERE A.IDDoc = X.ID)", SQLExecuteEnum.saBatchExecute)
			' Booking rows are removed after their headers so rows of the bookings just deleted
			' are caught.
			ExecuteSQL("DELETE A FROM BBookingRow A WHERE Not Exists (SELECT * FROM BBooking G WHERE A.IDBBooking = G.ID)", SQLExecuteEnum.saBatchExecute)
			' Stored procedures are dropped before the structure updates and recreated only after
			' all tables have been processed.
			Execute("DeleteStoredProcs", Nothing)
			oSAFParams = _parent.newISAFParams()
			ParamsValue(oSAFParams, "Action") = "Update_Index"
			' Every table's indexes are updated in one full pass before any view is rebuilt. The
			' same params object is reused with only Action changed.
			For Each TableInfo In _parent.TableInfos
				oSAFObject = _parent.NewObject(CType(TableInfo, ISAFParams).Name)
				oSAFObject.Execute("UpdateTableStruc", oSAFParams, 0)
			Next
			ParamsValue(oSAFParams, "Action") = "Update_View"
			For Each TableInfo In _parent.TableInfos
				oSAFObject = _parent.NewObject(CType(TableInfo, ISAFParams).Name)
				oSAFObject.Execute("UpdateTableStruc", oSAFParams, 0)
			Next
			Execute("CreateStoredProcs", Nothing)
		Else
			' Without FixID, the stored procedures are still dropped and recreated.
			Execute("DeleteStoredProcs", Nothing)
			Execute("CreateStoredProcs", Nothing)
		End If
		If Not Notify("") Then Return False
		' Uuendame statistikat
		If CBool(GetOption(0, "Repair_Database", "UpdateStatistics", 0, False)) Then
			' When UpdateStatistics is set, every dbo table gets a full-scan statistics update.
			oRS = NewRecordset("SELECT Table_Name FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = 'dbo'", 0, "")
			While Not oRS.EOF
				SQLExecute("UPDATE STATISTICS " & oRS.StrField("Table_Name") & " WITH FULLSCAN", "")
				oRS.MoveNext()
			End While
			oRS.Close()
		End If
		If Not Notify("") Then Return False
		' Reached only when no checkpoint cancelled. Individual statement failures were skipped
		' and do not change this result.
		Return True
	End Function

End Class
