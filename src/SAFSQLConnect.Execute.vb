Option Compare Text

Imports System.IO
Imports System.Threading
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFSQLClient

Partial Public Class SAFSQLConnect
	Implements ISAFConnect

	''' <summary>
	''' Dispatches on pName. Under Option Compare Text the match is case-insensitive, so "dbversion"
	''' selects the DBVersion case. The result starts as Nothing, and unless a case installs another
	''' handler, a failing statement is skipped and the case carries on.
	''' </summary>
	Public Function Execute(ByVal pName As String, ByVal pParams As ISAFParams) As Object Implements ISAFConnect.Execute
		Dim slocViewSQL As String, slocWhere As String, slocScript As String
		Dim vloRecordSet As Mellaria.SAF.SAFSQLClient.IRecordset
		Dim vloIndexScripts, vloTempRSet, vloTempRSet2 As Mellaria.SAF.SAFSQLClient.IRecordset
		Dim slocCommand As String
		Dim Log As SAFTypeLibNET.LogActionEnum
		Dim vlbCommit As Boolean
		Dim vldDocDate As Date
		Dim vlnRecID As Integer, vlnDesc As Integer
		Dim vlsLangName As String
		Dim vlsProcName As String
		Dim vloDocData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
		Dim vlnLangFrom As Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum
		Dim vlnLangTo As Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum

		' vlbCommit records whether a callback was already set before this call. If it was not, a
		' callback arriving in pParams lasts only for this call: the end of the method clears it.
		' Cases that leave through Return or Exit Function skip that clearing.
		If Not _callback Is Nothing Then
			vlbCommit = True
		End If
		On Error Resume Next

		'this code was added to grab the CallBack value from ParamList when called externaly via interfaces
		If Not pParams Is Nothing Then
			If pParams.Exists("CallBack") Then
				_callback = SAFServFunctions.ParamsValue(pParams, "CallBack")
			End If
		End If

		Execute = Nothing
		Select Case pName
			Case "DBVersion"	'returns version of MSSQL server being used
				Dim versionString As String
				versionString = SQLGetString("SELECT @@VERSION AS SQLVersion")
				' An empty version string returns "" instead of a product name.
				If versionString = "" Then
					Return ""
				End If

				' Order matters. Express is tested first, so an Express 2014 server reports "SQL
				' Server Express", and "2008 R2" is tested before plain "2008".
				If InStr(versionString, "Express Edition") > 0 Then
					Execute = "SQL Server Express"
				ElseIf InStr(versionString, "SQL Server 2005") > 0 Then
					Execute = "SQL Server 2005"
				ElseIf InStr(versionString, "SQL Server 2008 R2") > 0 Then
					Execute = "SQL Server 2008 R2"
				ElseIf InStr(versionString, "SQL Server 2008") > 0 Then
					Execute = "SQL Server 2008"
				ElseIf InStr(versionString, "SQL Server 2012") > 0 Then
					Execute = "SQL Server 2012"
				ElseIf InStr(versionString, "SQL Server 2014") > 0 Then
					Execute = "SQL Server 2014"
				ElseIf InStr(versionString, "SQL Server 2016") > 0 Then
					Execute = "SQL Server 2016"
				ElseIf InStr(versionString, "SQL Server 2017") > 0 Then
					Execute = "SQL Server 2017"
				ElseIf InStr(versionString, "Desktop Engine") > 0 Then
					Execute = "SQL Server MSDE"
				ElseIf InStr(versionString, "SQL Server 2000") > 0 OrElse InStr(versionString, "SQL Server  2000") > 0 Then
					Execute = "SQL Server 2000"
				ElseIf InStr(versionString, "SQL Azure") > 0 Then
					Execute = "SQL Azure"
				Else
					Execute = "SQL Server"
				End If

			Case "IsMSDE"
				Dim versionString As String
				Execute = False
				versionString = SQLGetString("SELECT @@VERSION AS SQLVersion")
				' True for Desktop Engine or Express Edition, otherwise False.
				If InStr(versionString, "Desktop Engine") > 0 OrElse InStr(versionString, "Express Edition") > 0 Then
					Execute = True
				End If

			Case "IsEvaluation"
				Dim versionString As String
				Execute = False
				versionString = SQLGetString("SELECT SERVERPROPERTY('Edition') AS SQLVersion")
				If versionString Like "*evaluation*" Then
					Execute = True
				End If

			' The answer is in MB: 10240 for Express of the listed years, 4096 for any other
			' Express, 2048 for Desktop Engine, and 0 for everything else.
			Case "MaxSize"
				Dim versionString As String
				versionString = SQLGetString("SELECT @@VERSION AS SQLVersion")
				If InStr(versionString, "Express Edition") > 0 Then
					' For SQL2012 max size is 10GB, for SQL2008R2 it's 10GB, but for SQL2005 it's 4GB
					If InStr(versionString, "2008 R2") > 0 OrElse InStr(versionString, "2012") > 0 OrElse InStr(versionString, "2014") > 0 OrElse InStr(versionString, "2016") > 0 OrElse InStr(versionString, "2017") > 0 OrElse InStr(versionString, "2019") > 0 Then
						Execute = 10240
					Else
						Execute = 4096
					End If
				ElseIf InStr(versionString, "Desktop Engine") > 0 Then
					Execute = 2048
				Else
					Execute = 0
				End If

			Case "ActualSize"
				If _isSQLAzure = True Then
					' Reserved pages times 8192 bytes, divided down to MB. For example, 1280 pages
					' give 10485760 bytes, which is 10 MB.
					Execute = SQLGetInt("SELECT (SUM(reserved_page_count) * 8192) / 1024 / 1024 AS DbSizeInMB FROM sys.dm_db_partition_stats")
				Else
                    Dim vlsUnit As String
                    Dim vldSize As Double
                    vloTempRSet2 = NewRecordset("exec sp_helpdb '" + _dataSource + "'", 2, "")
					While Not vloTempRSet2.EOF
						' Only rows with a filegroup are summed. sp_helpdb leaves the filegroup
						' Null for log files, so only data files count.
						If Not vloTempRSet2.IsNull("filegroup") Then
							' The unit is the last two characters of Size. "5120 KB" gives "KB"
							' and adds Round(5120/1024) = 5 MB. When those two characters are
							' numeric, the whole value is read as a plain number and added as-is
							' through Case Else.
							vlsUnit = Trim(Right(vloTempRSet2.StrField("Size"), 2))
							If IsNumeric(vlsUnit) Then
								vldSize = CDbl(vloTempRSet2.FieldValue("Size"))
							Else
								vldSize = CDbl(Left(vloTempRSet2.StrField("Size"), Len(vloTempRSet2.StrField("Size")) - 2))
							End If
							Select Case vlsUnit
								Case "GB"
									Execute += Round(vldSize * 1024, 0)
								Case "MB"
									Execute += Round(vldSize, 0)
								Case "KB"
									Execute += Round(vldSize / 1024, 0)
								Case ""
									Execute += Round(vldSize / 1024 / 1024, 0)
								Case Else
									Execute += vldSize
							End Select
						End If
						vloTempRSet2.MoveNext()
					End While
					vloTempRSet2.Close()
				End If


			Case "Lock"                'more than one lock possible, if DocDetail lock requested for example
				' Any error from here jumps to LockError, which makes the answer False.
				On Error GoTo LockError
				' Looks for an existing lock on the type. When "ID" has a value, only that RecID
				' is checked, read from the path {"ID", "1"}.
				vloTempRSet2 = NewRecordset("SELECT IDSAFUser, LockType, TS FROM SAFLocks WHERE SAFType = '" + Replace(Convert.ToString(ParamsValue(pParams, "SAFType")), "'", "''") + "'" + If(ParamsCount(pParams, "ID") <> 0, " AND RecID = " + SqlIdValue(ParamsValue(pParams, New String() {"ID", "1"})), ""), 0, "")

				If vloTempRSet2.EOF Then               'no lock for this SAFType
					' With no ID the lock is written with RecID 0. The owner is always the current
					' user and the time is the server's GetDate().
					SQLExecute("INSERT INTO SAFLocks (RecID, SAFType, LockType, IDSAFUser, TS) VALUES (" + If(ParamsCount(pParams, "ID") <> 0, SqlIdValue(ParamsValue(pParams, New String() {"ID", "1"})), "0") + ", '" + Replace(Convert.ToString(ParamsValue(pParams, "SAFType")), "'", "''") + "', '" + Replace(Convert.ToString(ParamsValue(pParams, "LockType")), "'", "''") + "', " & _userID & ", GetDate())", "")
					Execute = True
				Else
					' Only the first existing lock's holder, type and time are copied back into
					' pParams, and the answer is False.
					ParamsValue(pParams, New String() {"IDSAFUSER"}) = vloTempRSet2.StrField("IDSAFUSER")
					ParamsValue(pParams, New String() {"LockType"}) = vloTempRSet2.StrField("LockType")
					ParamsValue(pParams, New String() {"TS"}) = vloTempRSet2.FieldValue("TS")
					Execute = False
				End If
				vloTempRSet2.Close()
				' Leaving the case here keeps the success path from running the LockError line.
				Exit Select

			Case "UnLock"
				On Error GoTo LockError
				' 20.11.98 If parameter SAFType = SAF Type name then lock is cancelled only for this SAFType
				' If parameter SAFType = 'UnlockAll' then all locks are deleted
				If Convert.ToString(ParamsValue(pParams, "SAFType")) = "UnlockAll" Then             '22.7.2002 UNLOCK modified
					' "UnlockAll" removes every lock except those of type 'Database', optionally
					' only the locks of the given user.
					slocWhere = If(Convert.ToString(ParamsValue(pParams, "IDSAFUSER")) <> "", " AND IDSAFUser = " + SqlIdValue(ParamsValue(pParams, "IDSAFUSER")), "")
					slocWhere += " AND SAFType <> 'Database'"
				Else
					slocWhere = If(Convert.ToString(ParamsValue(pParams, "IDSAFUSER")) <> "", " AND IDSAFUser = " + SqlIdValue(ParamsValue(pParams, "IDSAFUSER")), "")
					slocWhere += If(Convert.ToString(ParamsValue(pParams, "SAFType")) <> "", " AND SAFType = '" + Replace(Convert.ToString(ParamsValue(pParams, "SAFType")), "'", "''") + "'", "")
					slocWhere += If(Convert.ToString(ParamsValue(pParams, "LockType")) <> "", " AND LockType = '" + Replace(Convert.ToString(ParamsValue(pParams, "LockType")), "'", "''") + "'", "")
					slocWhere += If(ParamsCount(pParams, "ID") <> 0, " AND RecID = " + SqlIdValue(ParamsValue(pParams, New String() {"ID", "1"})), "")
				End If
				' Mid(..., 6) drops the leading " AND ", so " AND IDSAFUser = 3" becomes "WHERE
				' IDSAFUser = 3". With no condition at all, the DELETE has no WHERE and clears
				' every lock.
				If Len(slocWhere) > 0 Then slocWhere = "WHERE " + Mid(slocWhere, 6)

				SQLExecute("DELETE FROM SAFLocks " + slocWhere, "")
				Execute = True
				Exit Select

			Case "LockInfo"
				On Error GoTo LockError
				' Without IDSAFUSER, the current user's locks are searched.
				vloTempRSet2 = NewRecordset("SELECT * FROM SAFLocks WHERE IDSAFUser = " +
					If(Convert.ToString(ParamsValue(pParams, "IDSAFUSER")) <> "", SqlIdValue(ParamsValue(pParams, New String() {"IDSAFUSER"})), Convert.ToString(_userID)) +
					If(Convert.ToString(ParamsValue(pParams, "SAFType")) <> "", " AND SAFType = '" + Replace(Convert.ToString(ParamsValue(pParams, "SAFType")), "'", "''") + "'", "") +
					If(Convert.ToString(ParamsValue(pParams, "LockType")) <> "", " AND LockType = '" + Replace(Convert.ToString(ParamsValue(pParams, "LockType")), "'", "''") + "'", "") +
					If(ParamsCount(pParams, "ID") <> 0, " AND RecID = " + SqlIdValue(ParamsValue(pParams, New String() {"ID", "1"})), ""),
					0, ""
				)

				If vloTempRSet2.EOF Then
					Execute = False
				Else
					' Only the first matching lock is copied back. Its record ID goes to {"ID",
					' "1"}.
					ParamsValue(pParams, New String() {"ID", "1"}) = vloTempRSet2.FieldValue("RecID")

					ParamsValue(pParams, New String() {"SAFType"}) = vloTempRSet2.FieldValue("SAFType")
					ParamsValue(pParams, New String() {"LockType"}) = vloTempRSet2.FieldValue("LockType")
					ParamsValue(pParams, New String() {"IDSAFUSER"}) = vloTempRSet2.FieldValue("IDSAFUSER")
					ParamsValue(pParams, New String() {"TS"}) = vloTempRSet2.FieldValue("TS")

					Execute = True
				End If
				vloTempRSet2.Close()

				Exit Select
' Reached only through an error in Lock, UnLock or LockInfo.
LockError:
				Execute = False

				'Modified 02.02.2006
				'Added corrections when deadlocks occur 
			Case "ExclusiveOpenPossible"
ExclusiveOpenRetry:
				' attempts has no initializer, so it keeps counting across the GoTo back to the
				' label. The scan therefore runs at most three times, with one-second pauses
				' between.
				Dim otherClients, attempts As Integer
				otherClients = 0
				Execute = True
				Dim prevHostName As String = ""
				attempts += 1
				vloTempRSet2 = NewRecordset("exec sp_who2", 0, "")
				' If sp_who2 fails, the method returns at once with the True set above.
				If Err.Number <> 0 Then Exit Function

				With vloTempRSet2

					.Find("dbname = '" + _dataSource + "'")
					While Not vloTempRSet2.EOF
						Dim command = Trim(.StrField("Command"))
						Dim status = Trim(.StrField("Status"))
						Dim check_HostName = Trim(.StrField("HostName"))
						Dim check_LoginName = Trim(.StrField("Login"))
						Dim programName As String = Trim(.StrField("ProgramName"))

						If command Is Nothing Then
							vloTempRSet2.Close()
							Exit Function
						End If
						' Sessions whose program name ends in "API" become "WEB" and are never
						' counted. Other names containing "SAF" collapse to "SAF".
						If programName Like "*API" Then
							programName = "WEB"
						ElseIf programName Like "*SAF*" Then
							programName = "SAF"
						End If

						' A session on this database counts only if it is not a checkpoint or log
						' backup, not in background status, not entirely blank and not WEB. Idle
						' sessions of non-SAF programs are skipped as well.
						If command <> "CHECKPOINT" AndAlso
							 command <> "BACKUP LOG" AndAlso
							 status <> "background" AndAlso
							 check_HostName & check_LoginName & programName <> "" AndAlso
							 programName <> "WEB" Then 'Filters the autoLogs
							If Not (command = "AWAITING COMMAND" AndAlso Not programName Like "*SAF*") Then
								' The first qualifying session's host, login and program key
								' becomes the reference. Every later session with a different key
								' adds one, so sessions A, A, B give otherClients = 1.
								If prevHostName = "" Then
									prevHostName = check_HostName & check_LoginName & programName
								Else
									If Not (prevHostName = check_HostName & check_LoginName & programName) Then
										otherClients += 1
									End If
								End If
							End If
						End If
						.FindNext("dbname = '" + _dataSource + "'")
					End While
				End With
				vloTempRSet2.Close()

				If otherClients > 0 Then
					If attempts < 3 Then
						Threading.Thread.Sleep(1000) 'Waits for other actions to complete
						GoTo ExclusiveOpenRetry
					Else                            ' SAF is being locked
						Execute = False
					End If
				End If
				Exit Function

			Case "ResetAuditInfo"
				' Drops the cached rights and the cached SAFUser table, so both are read again on
				' next use.
				_rights.Clear()
				If _safUserTable Is Nothing = False Then
					_safUserTable = Nothing
				End If

				Return True
			Case "ResetOptions"
				' With the flag cleared, the next UserLinks read loads SAFOption again.
				_options.Clear()
				_userLinksRead = False
				Return True
			Case "Translate"
				If _language Is Nothing Then
					' SAFLanguage is loaded once per connection and reused by every later
					' Translate call.
					_language = NewRecordset("SELECT * FROM SAFLanguage", 0, "")
				End If

				vlnLangFrom = ParamsValue(pParams, "From")
				If vlnLangFrom = SAFTypeLibNET.SAFLanguageEnum.SAFDefaultLang Then vlnLangFrom = DefaultLang
				vlnLangTo = ParamsValue(pParams, "To")
				If vlnLangTo = SAFTypeLibNET.SAFLanguageEnum.SAFDefaultLang Then vlnLangTo = DefaultLang
				' The source language picks the column that is searched, and the target picks the
				' column that is returned. A language not listed uses SYSTEM.
				Select Case vlnLangFrom
					Case SAFTypeLibNET.SAFLanguageEnum.SAFSystemLang
						vlsLangName = "SYSTEM"
					Case SAFTypeLibNET.SAFLanguageEnum.SAFEnglish
						vlsLangName = "ENGLISH"
					Case SAFTypeLibNET.SAFLanguageEnum.SAFEstonian
						vlsLangName = "ESTONIAN"
					Case SAFTypeLibNET.SAFLanguageEnum.SAFRussian
						vlsLangName = "RUSSIAN"
					Case Else
						vlsLangName = "SYSTEM"
				End Select
				Select Case vlnLangTo
					Case SAFTypeLibNET.SAFLanguageEnum.SAFSystemLang
						vlsProcName = "SYSTEM"
					Case SAFTypeLibNET.SAFLanguageEnum.SAFEnglish
						vlsProcName = "ENGLISH"
					Case SAFTypeLibNET.SAFLanguageEnum.SAFEstonian
						vlsProcName = "ESTONIAN"
					Case SAFTypeLibNET.SAFLanguageEnum.SAFRussian
						vlsProcName = "RUSSIAN"
					Case Else
						vlsProcName = "SYSTEM"
				End Select
				' Blank text returns "" without touching the table.
				If Len(Trim(Convert.ToString(ParamsValue(pParams, New String() {"Text"})))) = 0 Then
					Return ""
				End If
				With _language
					' The recordset is shared across calls, so the search must start from the
					' first row.
					.MoveFirst()
					' For example, From English and Text "Save" search ENGLISH='Save'. With To
					' Estonian, the ESTONIAN column is returned, or the System column when that
					' one is empty.
					.Find(vlsLangName + "='" + Replace(Convert.ToString(ParamsValue(pParams, New String() {"Text"})), "'", "''") + "'")
					If Not .EOF Then
						Execute = .StrField(vlsProcName)
						If CStr(Execute) = "" Then
							Execute = .StrField("System")
						End If
					Else
						' Text that is not found comes back unchanged. The error is raised only
						' when From is not SAFSystemLang, and with Resume Next still active, the
						' raise does not stop the case.
						Execute = Convert.ToString(ParamsValue(pParams, New String() {"Text"}))
						Err.Clear()
						Err.Source = "SAFServer"
						Err.Description = Convert.ToString(ParamsValue(pParams, New String() {"Text"})) + ": " + vlsLangName + " string not found!"
						If CInt(ParamsValue(pParams, "From")) = SAFTypeLibNET.SAFLanguageEnum.SAFSystemLang Then
							Execute = ParamsValue(pParams, New String() {"Text"})
						Else
							Err.Raise(vbObjectError + 617)
						End If
					End If
				End With

			Case "BeginLog"
				_logActive = True
				' Uppercased, because CommitLog compares entry types against it in binary mode.
				_logSAFType = UCase(Convert.ToString(ParamsValue(pParams, New String() {"SAFType"})))
				' Leaves one empty element, so the loop in CommitLog always sees index 0.
				ReDim _logInfo(0)

			Case "CommitLog"
				If _logActive Then
					Dim vlsDesc, vlsObjDesc, vlsDocNo As String
					vlsDesc = ""
					vlsObjDesc = ""
					vlsDocNo = ""
					_logActive = False
					For vlnDesc = 0 To UBound(_logInfo)
						With _logInfo(vlnDesc)
							' The comparison is binary, so an entry matches only when its SAFType
							' is also upper case. Entries of other types contribute only their
							' descriptions, appended after the main ones.
							If StrComp(.SAFType, _logSAFType, CompareMethod.Binary) = 0 Then
								' Any non-Update action overrides the current one, and Update is
								' taken only when nothing is set yet. Entries Update, Insert,
								' Update leave Log at Insert.
								If .Action <> LogActionEnum.SAFLogUpdate OrElse Log = LogActionEnum.SAFLogNone Then Log = .Action
								If Len(.Desc) Then
									vlsDesc = vlsDesc + CStr(IIf(Len(vlsDesc), vbCrLf, "")) + Trim(.Desc)
								End If
								If vlnRecID = 0 Then vlnRecID = .RecID
								' An unset Date is year 1, before 1900, so the first entry
								' supplies the date.
								If vldDocDate < #1/1/1900# Then vldDocDate = .DocDate
								If Len(vlsDocNo) = 0 Then vlsDocNo = .Name
							Else
								If Len(.Desc) > 0 Then
									vlsObjDesc = vlsObjDesc + CStr(IIf(Len(vlsObjDesc), vbCrLf, "")) + .Desc
								End If
							End If
						End With
					Next

					' If no entry matched the logged type, the log reads as an Update described
					' "<TYPE> updated".
					If Log = LogActionEnum.SAFLogNone Then
						Log = LogActionEnum.SAFLogUpdate
						vlsDesc = _logSAFType + " updated"
					End If

					' The current row of DocData fills any RecID, date or document number the
					' entries left empty. Documents supply DocDate and SourceDocNo, and registers
					' supply Code.
					vloDocData = ParamsValue(pParams, New String() {"DocData"})
					If Not vloDocData Is Nothing Then
						' Corrected 10.06.2003
						If vloDocData.EOF = False AndAlso Not vloDocData.BOF Then
							If vlnRecID = 0 Then vlnRecID = vloDocData.Field("ID")

							If ParamsValue(_parent.TableInfos, New String() {_logSAFType, "isDocument"}) Then
								If vldDocDate < #1/1/1900# Then vldDocDate = vloDocData.Field("DocDate")
								If Len(vlsDocNo) = 0 Then vlsDocNo = Convert.ToString(vloDocData.Field("SourceDocNo"))
							Else
								If ParamsValue(_parent.TableInfos, New String() {_logSAFType, "isRegister"}) Then
									If Len(vlsDocNo) = 0 Then vlsDocNo = Convert.ToString(vloDocData.Field("Code"))
								End If
							End If
						End If
					End If
					If Len(vlsObjDesc) > 0 Then
						vlsDesc = vlsDesc + CStr(IIf(Len(vlsDesc), vbCrLf, "")) + vlsObjDesc
					End If
					If Trim(Convert.ToString(ParamsValue(pParams, New String() {"Description"}))) <> "" Then
						vlsDesc = vlsDesc + CStr(IIf(Len(vlsDesc), vbCrLf, "")) + Trim(Convert.ToString(ParamsValue(pParams, New String() {"Description"})))
					End If

					' The date is passed as whole OLE Automation days, with the time dropped.
					WriteLog(Log, _logSAFType, vlnRecID, Trim(vlsDesc), vlsDocNo, CInt(Fix(vldDocDate.ToOADate())))
				End If
				ReDim _logInfo(0)

			Case "RollbackLog"
				_logActive = False
				ReDim _logInfo(0)

			Case "Parser"
				Execute = Nothing

			Case "ParseSQL"
				Execute = Convert.ToString(ParamsValue(pParams, New String() {"SQL"}))

			Case "CreateStoredProcs"
				On Error Resume Next
				' Each statement's error is skipped, so one failing procedure does not stop the
				' rest.
				SQLExecute(SProc_Log(), "")
				SQLExecute(SAF_DCurBalance(), "")
				SQLExecute(SAF_DCurPosBalance(), "")
				SQLExecute(SAF_DCurDRStockReserve(), "")
				SQLExecute("GRANT EXECUTE ON SAF_Log TO SAFUser", "")

				vloRecordSet = NewRecordset("SELECT Table_Name, Table_Schema, View_Definition FROM INFORMATION_SCHEMA.VIEWS WHERE Table_Name Not Like 'sys%'", 0, "")

				With vloRecordSet
					While Not .EOF
						' INFORMATION_SCHEMA holds at most 4000 characters of a definition. Null
						' or long ones are rebuilt by joining the syscomments pieces in colid
						' order.
						If .IsNull("View_Definition") OrElse Len(.StrField("View_Definition")) > 3900 Then
							vloTempRSet = NewRecordset("SELECT text FROM syscomments WHERE id = OBJECT_ID ('" & .StrField("Table_Name") & "') ORDER BY colid", 0, "")
							slocViewSQL = ""
							While Not vloTempRSet.EOF
								slocViewSQL = slocViewSQL & vloTempRSet.StrField("Text")
								vloTempRSet.MoveNext()
							End While
							vloTempRSet.Close()
						Else
							slocViewSQL = .StrField("View_Definition")
						End If
						Err.Clear()
						vloIndexScripts = NewRecordset("SELECT S.Script FROM IndexScripts S WHERE S.TableName = '" & .StrField("Table_Name") & "'", 0, "")
						' When IndexScripts does not exist, the error leaves this view with no
						' index scripts to rerun.
						If Err.Number <> 0 Then vloIndexScripts = Nothing

						' Permissions and index scripts are read before the DROP, because both are
						' gone once the view is dropped. Only "Grant" rows are reapplied
						' afterwards.
						vloTempRSet = GetTablePermissions(.StrField("TABLE_SCHEMA") & "." & .StrField("Table_Name"))

						SQLExecute("DROP VIEW [" & .StrField("TABLE_SCHEMA") & "].[" & .StrField("Table_Name") & "]", "")
						SQLExecute(slocViewSQL, "")
						If Not vloTempRSet Is Nothing Then
							With vloTempRSet
								While Not .EOF
									If Trim(.StrField("ProtectType")) = "Grant" Then
										SQLExecute("GRANT " & Trim(.StrField("Action")) & " ON [" & vloRecordSet.StrField("TABLE_SCHEMA") & "].[" & vloRecordSet.StrField("Table_Name") & "] TO [" & Trim(.StrField("Grantee")) & "]", "")
									End If
									.MoveNext()
								End While
								.Close()
							End With
						End If

						If Not vloIndexScripts Is Nothing Then
							vloTempRSet = vloIndexScripts
							With vloTempRSet
								While Not .EOF
									SQLExecute(.StrField("Script"), "")
									.MoveNext()
								End While
								.Close()
							End With
							vloTempRSet = Nothing
						End If

						.MoveNext()
					End While
				End With

				vloRecordSet.Close()

				Dim rebalanceParams As ISAFParams = _parent.newISAFParams
				' Balance objects are rebuilt in the mode found now, with Recompute set, by
				' calling Execute recursively.
				ParamsValue(rebalanceParams, New String() {"Mode"}) = Execute("BalanceMode", Nothing)
				ParamsValue(rebalanceParams, New String() {"Recompute"}) = True
				Execute("SetBalanceMode", rebalanceParams)

			Case "DeleteStoredProcs"
				SQLExecute("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'SAF_DCurDRStockReserve' AND type = 'TR') DROP TRIGGER SAF_DCurDRStockReserve", "")
				SQLExecute("IF EXISTS (SELECT name FROM sysobjects WHERE name = 'SAF_DCurPosBalance' AND type = 'TR') DROP TRIGGER SAF_DCurPosBalance", "")

			Case "DeleteForeignKeys"
				vloTempRSet = NewRecordset("SELECT Table_Name FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = 'dbo'", 0, "")
				While Not vloTempRSet.EOF
					' Every FOREIGN constraint of every dbo table is dropped, one table at a time.
					vloRecordSet = NewRecordset("exec sp_helpconstraint N'" & vloTempRSet.StrField("Table_Name") & "'", 2, "")
					If Not vloRecordSet Is Nothing Then
						With vloRecordSet
							While Not .EOF
								If Left(.StrField("constraint_type"), 8) = "FOREIGN " Then
									SQLExecute("ALTER TABLE " & vloTempRSet.StrField("Table_Name") & " DROP CONSTRAINT " & .StrField("constraint_name"), "")
								End If
								.MoveNext()
							End While
						End With
					End If
					vloRecordSet.Close()
					vloTempRSet.MoveNext()
				End While
				vloTempRSet.Close()

			Case "RepairDatabase"
				Execute = RepairDatabase()

			Case "SetStrucChange"
				_strucChange = True

			Case "ReSetStrucChange"
				_strucChange = False

			Case "ResetFieldInfo"

				' Clears the recordset cache and the field information, so both are read again on
				' next use.
				CloseRSetCache()
				If _fieldInfo Is Nothing = False Then _fieldInfo = Nothing
			Case "UpdateRSet"

				UpdateRSet(Convert.ToString(ParamsValue(pParams, New String() {"TableName"})))

			Case "EnableRecordsetCache"
				_rSetCType = "REGISTER"
			Case "DisableRecordsetCache"
				_rSetCType = "NONE"
			Case "AppName"
				_appName = Trim(Convert.ToString(ParamsValue(pParams, New String() {"AppName"})))

			Case "ExecuteSQLScript"
				' The file is split on lines that hold only GO between CRLFs, and text comparison
				' lets "go" split too. "A\r\nGO\r\nB" gives A and B. Blank pieces are skipped, and
				' a failing batch does not stop later ones.
				With File.OpenText(Convert.ToString(ParamsValue(pParams, New String() {"FileName"})))
					slocScript = .ReadToEnd()
					.Close()
					'Remember, next rows split the file into array of SQL commands separated with "GO" rows
					Dim sqlCommands() As String = Split(slocScript, vbCrLf & "GO" & vbCrLf, Compare:=vbTextCompare)
					For l = 0 To UBound(sqlCommands)
						If Len(Trim(sqlCommands(l))) > 0 Then
							SQLExecute(sqlCommands(l), "")
						End If
					Next
				End With

			Case "ExecuteSP"
				' Buffered SQL is written first, so the procedure sees it.
				SQLBufferCommit()
				vlsProcName = Convert.ToString(ParamsValue(pParams, New String() {"Name"}))

				Dim cmd As Mellaria.SAF.SAFSQLClient.Command = New Mellaria.SAF.SAFSQLClient.Command(connStr, vlsProcName)
				Dim param As Mellaria.SAF.SAFSQLClient.Parameter
				Dim vloParameters As Object
				' The procedure's own parameters are fetched, then SPParams entry i (counting from
				' 1) fills ordinal i-1. A nested SAFParams value is unwrapped to its Value.
				cmd.DeriveParameters()

				For vlnParam As Integer = 1 To ParamsCount(pParams, New String() {"SPParams"})
					vloParameters = ParamsValue(pParams, New String() {"SPParams", Convert.ToString(vlnParam), "Value"})
					If TypeName(vloParameters) = "SAFParams" Then
						vloParameters = ParamsValue(CType(vloParameters, ISAFParams), New String() {"Value"})
					End If
					cmd.ParameterByOrdinal(vlnParam - 1).Value = vloParameters
				Next

				cmd.Execute()
				' A failed call returns False and leaves SPParams as they were given.
				If Err.Number <> 0 Then
					Execute = False
				Else
					For vlnParam As Integer = 1 To ParamsCount(pParams, New String() {"SPParams"})
						param = cmd.ParameterByOrdinal(vlnParam - 1)
						' Only in/out and output parameters are copied back into SPParams.
						If param.Direction = DirectionEnum.seInOut OrElse param.Direction = DirectionEnum.seOutput Then
							ParamsValue(pParams, New String() {"SPParams", Convert.ToString(vlnParam), "Value"}) = param.Value
						End If
					Next
				End If
				cmd.Close()
				cmd = Nothing

			Case "SelectFromSP"
				SQLBufferCommit()
				vlsProcName = Convert.ToString(ParamsValue(pParams, New String() {"Name"}))
				' Values with a Size are quoted, and others go in as text with commas turned into
				' periods. 'abc' with a Size and 1,5 without give "exec P 'abc', 1.5".
				slocCommand = "exec " & vlsProcName & " "

				'Parameters
				For vlnParam As Integer = 1 To ParamsCount(pParams, New String() {"SPParams"})
					If vlnParam > 1 Then slocCommand = slocCommand + ", "
					If ParamsValue(pParams, New String() {"SPParams", Convert.ToString(vlnParam), "Size"}) IsNot Nothing Then
						slocCommand = slocCommand + "'" + Replace(Convert.ToString(ParamsValue(pParams, New String() {"SPParams", Convert.ToString(vlnParam), "Value"})), "'", "''") + "'"
					Else
						' to make sure that decimal separator is always period.
						slocCommand = slocCommand + Replace(Convert.ToString(ParamsValue(pParams, New String() {"SPParams", Convert.ToString(vlnParam), "Value"})), ",", ".")
					End If
				Next
				slocCommand += ""

				' The result is an object opened by the host on that command text.
				Execute = _parent.InitObject(slocCommand, "", "", "", SAFTypeLibNET.SAFRecordSetType.DBCustomRS)

			Case "Update_DCurPosBalance"
				' Runs exactly the same rebuild as Update_DCurBalance.
				Execute("Update_DCurBalance", Nothing)

			Case "Update_DCurBalance"
				Dim rebalanceParams As ISAFParams = _parent.newISAFParams
				ParamsValue(rebalanceParams, New String() {"Mode"}) = Execute("BalanceMode", Nothing)
				ParamsValue(rebalanceParams, New String() {"Recompute"}) = True
				Execute("SetBalanceMode", rebalanceParams)


			Case "CreateView"
				On Error Resume Next
				With _database
					slocViewSQL = Convert.ToString(ParamsValue(pParams, New String() {"Select"}))

					' A missing view makes the DROP fail, and that error is skipped, so CREATE
					' runs either way.
					SQLExecute("DROP VIEW " & BracketName(Convert.ToString(ParamsValue(pParams, New String() {"Name"}))), "")
					SQLExecute("CREATE VIEW dbo." & BracketName(Convert.ToString(ParamsValue(pParams, New String() {"Name"}))) & " AS " & slocViewSQL, "")
					SQLExecute("GRANT ALL ON " & BracketName(Convert.ToString(ParamsValue(pParams, New String() {"Name"}))) & " TO SAFUser", "")

				End With

			Case "Database_Exists"
				' DataPath is normalised as in CreateDatabase: empty becomes "(local)" and one
				' trailing backslash is removed. The trimmed values are written back into pParams.
				ParamsValue(pParams, New String() {"DataPath"}) = Trim(Convert.ToString(ParamsValue(pParams, New String() {"DataPath"})))
				ParamsValue(pParams, New String() {"DataName"}) = Trim(Convert.ToString(ParamsValue(pParams, New String() {"DataName"})))
				If Convert.ToString(ParamsValue(pParams, New String() {"DataPath"})) = "" Then
					ParamsValue(pParams, New String() {"DataPath"}) = "(local)"
				Else
					If Right(Convert.ToString(ParamsValue(pParams, New String() {"DataPath"})), 1) = "\" Then
						ParamsValue(pParams, New String() {"DataPath"}) = Left(Convert.ToString(ParamsValue(pParams, New String() {"DataPath"})), Len(Convert.ToString(ParamsValue(pParams, New String() {"DataPath"}))) - 1)
					End If
				End If

				Dim vlsTempConnStr As String
				' The saved string is restored at ErrorDummy, both after success and after an
				' error.
				vlsTempConnStr = connStr

				connStr = Connection.setConnection(_appName, CStr(ParamsValue(pParams, New String() {"DataPath"})), "", CStr(ParamsValue(pParams, New String() {"User"})), CStr(ParamsValue(pParams, New String() {"UserInfo"})))

				On Error GoTo ErrorDummy

				vloTempRSet2 = NewRecordset("SELECT 1 FROM master..sysdatabases WHERE Name = '" & Replace(Convert.ToString(ParamsValue(pParams, New String() {"DataName"})), "'", "''") & "'", 0, "")
				' A database that is not found leaves the answer Nothing, not False.
				If vloTempRSet2.EOF = False Then
					Execute = True
				End If
				vloTempRSet2.Close()
ErrorDummy:
				connStr = vlsTempConnStr

			Case "FieldExists"
				' Only columns of dbo tables are checked.
				vloTempRSet2 = NewRecordset("SELECT TOP 1 * FROM INFORMATION_SCHEMA.Columns WHERE TABLE_SCHEMA = 'dbo' AND Table_Name = '" + Replace(Trim(Convert.ToString(ParamsValue(pParams, New String() {"TableName"}))), "'", "''") + "' AND COLUMN_NAME = '" + Replace(Trim(Convert.ToString(ParamsValue(pParams, New String() {"FieldName"}))), "'", "''") + "'", 0, "")
				If vloTempRSet2.EOF Then
					Execute = False
				Else
					Execute = True
				End If
				vloTempRSet2.Close()

			Case "GetStoredProcText"
				'nothing done here

			Case "EnableActionLog"
				SQLBufferCommit()

			Case "DisableActionLog"
				SQLBufferCommit()
				SQLExecute("EXEC Drop_AllActionLogs", "")

			Case "BalanceMode"
				vloTempRSet2 = NewRecordset("SELECT TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = N'DCurBalanceStore'", 0, "")
				' A DCurBalanceStore base table means "Trigger" and a view means "IndexedView".
				' Otherwise the stored mode is used, or "Default" when none is stored.
				Execute = If(_balanceMode = "", "Default", _balanceMode)
				If Not vloTempRSet2.EOF Then
					If vloTempRSet2.StrField("TABLE_TYPE") = "BASE TABLE" Then
						Execute = "Trigger"
					ElseIf vloTempRSet2.StrField("TABLE_TYPE") = "VIEW" Then
						Execute = "IndexedView"
					End If
				End If
				vloTempRSet2.Close()

			Case "SetBalanceMode"
				' "Default" keeps the current mode. IndexedView builds the views, and any other
				' mode builds the triggers, with Recompute passed as 1 or 0.
				_balanceMode = If(CStr(ParamsValue(pParams, New String() {"Mode"})) <> "Default", CStr(ParamsValue(pParams, "Mode")), _balanceMode)
				If _balanceMode = "IndexedView" Then
					SQLExecute("EXECUTE dbo.SAFCreateBalanceViews", "")
				Else
					SQLExecute("EXECUTE dbo.SAFCreateBalanceTriggers " & If(CBool(ParamsValue(pParams, New String() {"Recompute"})), "1", "0"), "")
				End If

			Case "DropBalanceObjects"
				' The mode is stored before dropping, so a later SetBalanceMode with "Default"
				' reuses it.
				_balanceMode = CStr(Execute("BalanceMode", Nothing))
				SQLExecute("EXECUTE dbo.SAFDropBalanceObjects", "")

			Case "FixSAFPalk"
				Dim IDSAFUser As Long = 0
				Dim UserName As String = ""
				' Without parameters, every user is processed and new parameters are made.
				' Otherwise a nonzero IDSAFUser takes precedence over UserName.
				If IsNothing(pParams) Then
					pParams = _parent.newISAFParams()
				Else
					IDSAFUser = CType(ParamsValue(pParams, New String() {"IDSAFUser"}), Long)
					UserName = CType(ParamsValue(pParams, New String() {"UserName"}), String)
				End If
				Dim rs = NewRecordset("SELECT U.Name, isnull(R.Denied, 0) AS Denied " &
									  "FROM SAFUser U LEFT JOIN SAFURights R ON (R.IDSAFUser = U.ID AND R.Category = 'DOCUMENT' AND R.ObjectName = 'WDAccount') " &
									  $"{If(IDSAFUser = 0, If(UserName = "", "", $"WHERE U.Name = '{Replace(UserName, "'", "''")}'"), $"WHERE U.ID = {IDSAFUser}")}", 0, "")
				With rs
					While Not .EOF
						' False only when Denied has all bits of 1026 set. A user with no rights
						' row reads 0 and gets True.
						If (CType(.FieldValue("Denied"), Integer) And 1026) = 1026 Then
							ParamsValue(pParams, New String() {"IsSAFPalk"}) = False
						Else
							ParamsValue(pParams, New String() {"IsSAFPalk"}) = True
						End If
						ParamsValue(pParams, New String() {"UserName"}) = .StrField("Name")
						' The same pParams, rewritten for each user, is passed to SAFUser.Execute
						' once per row.
						SAFUser.Execute("SetSAFPalk", pParams)
						.MoveNext()
					End While
					.Close()
				End With
		End Select
		If Not vlbCommit Then
			_callback = Nothing
		End If
		Exit Function

	End Function

	Private Shared Function SqlIdValue(ByVal value As Object) As String
		' CLng makes the value numeric before it enters SQL text. Text that cannot convert raises
		' an error.
		Return CStr(CLng(value))
	End Function

	Private Shared Function BracketName(ByVal name As String) As String
		' Closing brackets are doubled, so "a]b" becomes "[a]]b]".
		Return "[" & Replace(name, "]", "]]") & "]"
	End Function

End Class
