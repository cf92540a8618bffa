' Resolves field names used against the object to slots in the `_fieldsColl` array, and turns
' dotted or function field names into extra columns of a separate join query. `FieldIndex` finds a
' name or adds it through `AddPreparedField`. `AddPreparedField` checks the name and calls
' `AddFieldDescription`, which appends to the shared `_joinList` and `_joinFrom` strings, then
' `CreateJoinQuery` rebuilds `_joinQuerySQL` ending in an "=0" placeholder. `FillJoinRec` later
' swaps that placeholder for an IN list of record IDs and opens `_joinRec` on it. `RollBack`
' deletes rows added since `_addNewBkm`, and `LogFieldValues` formats the slot values as text.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class SAFSQLObjImpl


	''' <summary>
	''' Returns True only for a slot whose `OrigName` equals the name in exact case. Because
	''' `pIndex` is passed ByRef, the caller's variable is upper-cased too.
	''' </summary>
	Private Function FieldExists(ByRef pIndex As String) As Boolean
		On Error Resume Next
		Dim i As Integer
		i = If(_fieldsColl Is Nothing, -1, UBound(_fieldsColl))

		If i = -1 Then
			FieldExists = False
			Exit Function
		End If

		' Stored `OrigName` values are upper case, so the probe must be too before the binary
		' compare.
		pIndex = UCase(pIndex)

		' test fields in collection
		For i = 0 To UBound(_fieldsColl)
			If StrComp(_fieldsColl(i).OrigName, pIndex, CompareMethod.Binary) = 0 Then
				FieldExists = True
				Exit Function
			End If
		Next i
		FieldExists = False
	End Function

	''' <summary>
	''' Also upper-cases the caller's `pIndex` through ByRef. A first miss triggers one
	''' `AddPreparedField`, then a second scan. For example, "CUST.NAME" misses, gets appended, and
	''' is then found at the new last index; a second miss returns -1.
	''' </summary>
	Private Function FieldIndex(ByRef pIndex As String) As Integer
		On Error Resume Next
		' FieldIndex returns the index of the field name. If the field name is not in the list,
		' it will add the name to the list if it is a valid field name. If the name is invalid
		' it will return -1

		Dim getName As Boolean
		Dim i As Integer

		FieldIndex = -1
		pIndex = pIndex.ToUpper

		i = If(_fieldsColl Is Nothing, -1, UBound(_fieldsColl))
		If i = -1 Then
			' Reading the `Fields` property is enough to make it initialize the fields collection
			' before the first slot is added.
			If Not UseQuickRead AndAlso Not _fieldInitDone Then
				' Force an initialization of the fields collection
				With Fields
				End With
			End If
			AddPreparedField(pIndex)
			If _fieldsColl Is Nothing Then
				FieldIndex = -1
				Exit Function
			End If
		End If

		Do
			' test fields in collection
			For i = 0 To UBound(_fieldsColl)
				If StrComp(_fieldsColl(i).OrigName, pIndex, CompareMethod.Binary) = 0 Then
					FieldIndex = i
					Exit Function
				End If
			Next

			' A `For` loop that runs to its end leaves `i` one past `UBound`, so this branch means
			' the name was not found in this pass.
			If i > UBound(_fieldsColl) Then
				If getName = False Then
					getName = True
					If AddPreparedField(pIndex) Then
					Else
						Exit Do
					End If
				Else
					Exit Do
				End If
			Else
				Exit Do
			End If
		Loop

		FieldIndex = -1
	End Function

	''' <summary>
	''' Builds the join recordset for up to `cnt` records starting at the current one, then
	''' positions it on the current record's ID. The Static locals keep, between calls, the last IN
	''' list, the last executed query and the query before it. Those values decide whether
	''' `_joinRec` can be reused.
	''' </summary>
	Private Sub FillJoinRec(Optional ByVal cnt As Integer = 10)
		Static SaveJoinSQL As String = ""
		Static LastJoinSQL As String = ""
		Static WhereStr As String
		Dim i As Integer
		Dim SQLStr As String = ""
		Dim CopyQuery As String
		Dim value As Integer
		Dim nID As Integer
		Dim nInStr As Integer
		Dim nRetry As Integer
		Dim newJRec As Boolean
		Dim addJRec As Boolean

		On Error GoTo ErrHandler
		' With no current record, the join recordset is dropped rather than kept pointing at stale
		' IDs.
		If _rec.BOF OrElse _rec.EOF Then
			CloseRecordset(_joinRec)
			_joinRec = Nothing
			Exit Sub
		End If

		On Error Resume Next
		If _joinRec Is Nothing Then
			newJRec = True
		ElseIf _joinRec.BOF AndAlso _joinRec.EOF Then
			newJRec = True
		End If
		If Err.Number <> 0 Then
			CloseRecordset(_joinRec)
			_joinRec = Nothing
			newJRec = True
		End If

		On Error GoTo ErrHandler

		' On an added record, nothing is joined unless quick read is on and other rows exist.
		If _rec.IsAdded Then
			' must be an added record
			If _rec.RecordCount = 1 OrElse UseQuickRead = False Then
				Exit Sub
			End If
			addJRec = True
		End If

		value = GetID()

		_safSQLConn.SQLBufferCommit()

		' The bookmark is saved because the ID walk below moves `_rec` forward.
		i = _rec.Bookmark

		CopyQuery = " IN ("
		For nInStr = 1 To cnt
			If _rec.EOF = True Then
				Exit For
			End If
			nID = GetID()
			CopyQuery = CopyQuery & Convert.ToString(nID) & ","

			_rec.MoveNext()
		Next

		' Drops the trailing comma and closes the list. For records with IDs 5, 7 and 9 before
		' EOF, this gives " IN (5,7,9)".
		CopyQuery = Left(CopyQuery, Len(CopyQuery) - 1) & ")"

		If StrComp(CopyQuery, WhereStr, CompareMethod.Binary) <> 0 Then
			newJRec = True
			WhereStr = CopyQuery
		End If

		_rec.Bookmark = i
		' The walk moved off the new record; if the restored bookmark is not an added row,
		' `AddNew` is called again.
		If addJRec AndAlso Not _rec.IsAdded Then
			_rec.AddNew()
		End If

		If newJRec OrElse StrComp(SaveJoinSQL, _joinQuerySQL, CompareMethod.Binary) <> 0 Then
			SaveJoinSQL = _joinQuerySQL

			' The query from `CreateJoinQuery` ends "A.ID=0" on the first call and " IN (...)"
			' afterwards. Either ending is cut so the new list can be appended.
			SQLStr = _joinQuerySQL
			' SQLStr will contain the Query without the "IN" parameters
			If Right(SQLStr, 2) = "=0" Then
				SQLStr = Left(SQLStr, Len(SQLStr) - 2)
			End If

			If Right(SQLStr, 1) = ")" AndAlso InStrRev(SQLStr, " IN (", , CompareMethod.Text) > 0 Then
				SQLStr = Left(SQLStr, InStrRev(SQLStr, " IN (", , CompareMethod.Text) - 1)
			End If

			_joinQuerySQL = SQLStr & CopyQuery
		Else
			GoTo create_table
		End If
error_invalidcolumn:
		' get to here when a field name was changed or deleted
		CloseRecordset(_joinRec)
		_joinRec = NewRecordset(_joinQuerySQL, 0)

		' Keeps the previously executed query as the fallback for the invalid-column retry.
		LastJoinSQL = SaveJoinSQL
		SaveJoinSQL = _joinQuerySQL
		_joinQuerySQL = SQLStr & If(Right(SQLStr, 1) = ")", "", CopyQuery)

create_table:
		If _joinRec.BOF AndAlso _joinRec.EOF Then
			Exit Sub
		End If

		' Leaves `_joinRec` on the row of the record that was current when the call began.
		_joinRec.Find("ID=" & value)
		Exit Sub

ErrHandler:
		' Error 3705 is skipped by resuming at the next statement.
		If Err.Number = 3705 Then
			Resume Next
		ElseIf Err.Number = 5 AndAlso Err.Description Like "Invalid column *" Then
			' Query refers to a database column that no longer exists
			' Retry once with the previous join query

			If LastJoinSQL <> "" AndAlso nRetry = 0 Then
				nRetry = 1
				_joinQuerySQL = LastJoinSQL
				GoTo error_invalidcolumn
			End If
		End If

		' The connection's error handler decides whether to retry the failing line or skip it. Any
		' other answer leaves the sub.
		Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> FillJoinRec", Erl())
			Case SAFSQLConnect.ErrorResumeEnum.Resume
				Resume
			Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
				Resume Next
		End Select
	End Sub

	''' <summary>
	''' Returns True when a new slot was appended for `pIndex`. Rejected names are recorded in
	''' `_missingFields`, so later lookups fail fast instead of repeating the checks.
	''' </summary>
	Private Function AddPreparedField(ByRef pIndex As String) As Boolean
		Dim caFields As ISAFField ' "Current Application" Fields (separate from this SAFSQLObjImpl fields object)
		Dim linkFldType As SAFDataType
		Dim i As Integer
		If Len(pIndex) = 0 Then
			Return False
		End If
		If AscW(pIndex) = Asc("@") Then
			Return False
		End If

		' was field checked before?
		If FieldExists(pIndex) Then
			Return False
		End If
		If _missingFields.Contains(pIndex) Then
			Return False
		End If

		' Check to see if the Fields object contains a field like this
		On Error Resume Next 'The caller will handle this error
		' Hidden fields are included only for this one lookup and switched off again right after.
		_fields.Attributes(ISAFFieldsAttributeEnum.IncludeHiddenFields) = True
		caFields = _fields.Item(pIndex)
		_fields.Attributes(ISAFFieldsAttributeEnum.IncludeHiddenFields) = False


		If caFields Is Nothing Then
			caFields = Fields.Item(pIndex)
		End If

		If caFields Is Nothing Then
			' Field is not in this table's Fields collection
			If InStr(1, pIndex, ".", CompareMethod.Binary) + InStr(1, pIndex, "(", CompareMethod.Binary) = 0 Then
				' field has no dot or function. We do not add it.
				_missingFields.Add(pIndex)
				Return False
			ElseIf InStr(1, pIndex, "(", CompareMethod.Binary) = 0 Then
				Dim cParams As ISAFParams

				cParams = _safConnect.Parent.newISAFParams()
				SAFServFunctions.ParamsValue(cParams, "Field") = pIndex
				linkFldType = CType(Execute("LinkedFieldType", cParams, 0), SAFDataType)
				If Err.Number <> 0 OrElse CInt(linkFldType) = -1 Then
					' add field not found!
					_missingFields.Add(pIndex)
					Return False
				End If
			End If
		End If
		i = -1
		i = If(_fieldsColl Is Nothing, -1, UBound(_fieldsColl))

		If i = -1 Then
			ReDim _fieldsColl(0)
		Else
			ReDim Preserve _fieldsColl(UBound(_fieldsColl) + 1)
		End If

		' Object-typed fields get a slot marked as a link with no join column, so no join SQL is
		' built for them.
		If caFields IsNot Nothing Then
			If caFields.FType = SAFDataType.[Object] Then
				' cannot join objects of same type
				With _fieldsColl(UBound(_fieldsColl))
					.IsLink = True
					.NewName = pIndex
					.OrigName = UCase(pIndex)
				End With
				Return True
			End If
		End If
		If linkFldType = SAFDataType.[Object] Then
			' cannot join objects of same type
			With _fieldsColl(UBound(_fieldsColl))
				.IsLink = True
				.NewName = pIndex
				.OrigName = UCase(pIndex)
			End With
			Return True
		End If
		On Error GoTo FeedBackError
		i = UBound(_fieldsColl)
		AddFieldDescription(i, pIndex)
		CreateJoinQuery()

		Return True
FeedBackError:
		' A name whose description failed leaves no empty slot and is kept as missing, so it is
		' not added again at each lookup.
		If Len(_fieldsColl(i).OrigName) = 0 Then ReDim Preserve _fieldsColl(i - 1)
		_missingFields.Add(pIndex)
		Return False
	End Function

	''' <summary>
	''' Fills slot `pOff` and extends the join SQL. Each joined column is aliased "FFFF" plus the
	''' slot number; for slot 2 that is FFFF2, and the parse marker is &lt;&lt;&lt;12&gt;&gt;&gt;
	''' with table alias A12.
	''' </summary>
	Private Sub AddFieldDescription(pOff As Integer, pIndex As String)
		Dim i As Integer
		Dim FromStr As String
		Dim popParams As ISAFParams
		Dim SelStr As String
		Dim WhereStr As String

		popParams = _safConnect.Parent.newISAFParams()

		With _fieldsColl(pOff)

			If InStr(1, pIndex, ".", CompareMethod.Binary) <> 0 OrElse InStr(1, pIndex, "(", CompareMethod.Binary) <> 0 Then
				SAFServFunctions.ParamsValue(popParams, "SelectQuery") = "<<<" & Convert.ToString(10 + pOff) & ">>>" & pIndex
				SelStr = Convert.ToString(Execute("ParseFields", popParams, 0))
				FromStr = Convert.ToString(SAFServFunctions.ParamsValue(popParams, "From"))
				WhereStr = Convert.ToString(SAFServFunctions.ParamsValue(popParams, "Where"))

				' With no Where clause from the parse, the value is a column of the base row,
				' selected through alias A.
				If Len(WhereStr) = 0 Then
					SelStr = Mid(SelStr, InStr(1, SelStr, ".", CompareMethod.Binary) + 1) ' take out the alias
					_joinList &= ",A." & SelStr & " As " & "FFFF" & pOff
					.Link1Part = SelStr
					.NewName = "FFFF" & pOff
					.IsJoin = True
					.OrigName = pIndex

					CloseRecordset(_joinRec)
					_joinRec = Nothing
					Exit Sub

				Else
					' Removing the alias number lets From strings produced for different slots
					' compare equal in the reuse check below.
					.LinkFrom = Replace(FromStr, Convert.ToString(10 + pOff), "", , , CompareMethod.Text)
					.LinkQuery = "(Select TOP 1 " &
					Replace(SelStr, "A" & Convert.ToString(10 + pOff) & ".", "A.", , , CompareMethod.Text) &
					" FROM " &
					Mid(FromStr, InStr(1, FromStr, ",", CompareMethod.Binary) + 1) &
					If((_useNoLock AndAlso InStr(FromStr, " JOIN ", CompareMethod.Text) = 0 AndAlso InStr(FromStr, " FROM ", CompareMethod.Text) = 0 AndAlso InStr(1, FromStr, " With (NOLOCK", CompareMethod.Binary) = 0 AndAlso
					InStr(FromStr, " FROM ", CompareMethod.Text) = InStrRev(FromStr, " FROM ", , CompareMethod.Text)), " With (NOLOCK) ", "") &
					" WHERE A" & Mid(WhereStr, InStr(1, WhereStr, ".", CompareMethod.Binary)) & ")"

					' `Link1Part` is the text between the first dot and the "=" of the Where. For
					' a Where of "A.CUSTID=A12.ID" it is "CUSTID", and `Link2Part` below is "ID".
					.Link1Part = Mid(WhereStr, InStr(1, WhereStr, ".", CompareMethod.Binary) + 1, InStr(1, WhereStr, "=", CompareMethod.Binary) - InStr(1, WhereStr, ".", CompareMethod.Binary) - 1)
					If InStr(1, pIndex, ".", CompareMethod.Binary) = InStrRev(pIndex, ".", , CompareMethod.Binary) AndAlso InStr(1, SelStr, "(", CompareMethod.Binary) = 0 Then
						' field is only one dot and has no parenthesis in it
						.Link2Part = Mid(WhereStr, InStr(InStr(1, WhereStr, "=", CompareMethod.Binary), WhereStr, ".", CompareMethod.Binary) + 1) ' ID field name
						.LinkAlias = Mid(FromStr, InStrRev(FromStr, " ", , CompareMethod.Binary) + 1) 'Provides a placeholder for matching
						' Check to make sure this table has not already been joined
						If pOff > 0 Then
							For i = 0 To pOff - 1
								If _fieldsColl(i).Link1Part = .Link1Part AndAlso
									_fieldsColl(i).Link2Part = .Link2Part AndAlso
									_fieldsColl(i).LinkFrom = .LinkFrom Then
									.LinkAlias = _fieldsColl(i).LinkAlias
									.LinkBase = _fieldsColl(i).LinkBase
									SelStr = .LinkAlias & Mid(SelStr, InStr(1, SelStr, ".", CompareMethod.Binary))
									GoTo AlreadyJoined
								End If
							Next
						End If
						.LinkBase = Mid(FromStr, InStr(1, FromStr, ",", CompareMethod.Binary) + 1)
						.LinkBase = Left(.LinkBase, InStr(1, .LinkBase, " ", CompareMethod.Binary) - 1)
						_joinFrom &= " LEFT JOIN " &
						Mid(FromStr, InStr(1, FromStr, ",", CompareMethod.Binary) + 1) &
						If(_useNoLock AndAlso
						InStr(FromStr, " FROM ", CompareMethod.Text) = 0 AndAlso InStr(FromStr, " FROM ", CompareMethod.Text) = InStrRev(FromStr, " FROM ", , CompareMethod.Text), " With (NOLOCK) ", "") &
						" On A" & Mid(WhereStr, InStr(1, WhereStr, ".", CompareMethod.Binary))
AlreadyJoined:
						_joinList &= "," & SelStr & " As " & "FFFF" & pOff
					Else
						' Names with more than one dot, or a function in the select, become a
						' correlated TOP 1 subquery in the select list instead of a LEFT JOIN.
						_joinList &= "," & .LinkQuery & " As " & "FFFF" & pOff
					End If
					.NewName = "FFFF" & pOff
					.IsJoin = True
					CloseRecordset(_joinRec)
					_joinRec = Nothing
				End If
			Else
				' In quick-read or cache mode, a plain column other than the ID field is read
				' through the join query as well. It is marked as a join only when not caching.
				If UseQuickRead OrElse _isCacheRec Then
					If pIndex <> _idField Then
						_joinList &= ",A." & pIndex & " As " & "FFFF" & pOff
						.Link1Part = pIndex
						.NewName = "FFFF" & pOff
						If Not _isCacheRec Then
							.IsJoin = True
							CloseRecordset(_joinRec)
							_joinRec = Nothing
						End If
						GoTo StoreField
					End If
				End If
				.NewName = pIndex
			End If

StoreField:
			.OrigName = UCase(pIndex)
		End With
	End Sub

	''' <summary>
	''' Leaves `_joinQuerySQL` unchanged when no join columns exist. The trailing "=0" is the
	''' placeholder that `FillJoinRec` replaces with its IN list.
	''' </summary>
	Private Sub CreateJoinQuery()
		CloseRecordset(_joinRec)
		_joinRec = Nothing
		Dim i As Integer
		Dim getGDoc As Boolean
		Dim getTable As Boolean

		If Len(_joinList) <= 0 Then
			Exit Sub
		End If

		Dim joinTable As String = _tableName
		Dim joinKey As String = "ID"

		' The join reads from GDocument when every linked field is a GFolder field. It reads from
		' the real table keyed by IDREF when none is. A mix keeps the current table keyed by ID.
		If _realTableName <> _tableName OrElse _isDocument Then
			' see if we can create join with real table instead
			For i = 0 To UBound(_fieldsColl)
				With _fieldsColl(i)
					If Len(.Link1Part) > 0 Then
						If CBool(_fields.Item(.Link1Part).Attributes(ISAFFieldAttributeEnum.IsGFolderField)) Then
							getGDoc = True
						Else
							getTable = True
						End If
					End If
				End With
				If getGDoc AndAlso getTable Then
					Exit For
				End If
			Next
			If getGDoc AndAlso Not getTable Then
				joinTable = "GDocument"
			ElseIf Not getGDoc Then
				If getTable Then
					joinTable = _realTableName
					joinKey = "IDREF"
				End If
			End If
		End If

		' Either get the data from the GDocument or _realTableName.
		_joinQuerySQL = "Select A." & joinKey & " As ID" &
		_joinList &
		" FROM " & joinTable & " A " &
		If(_useNoLock, "With (NOLOCK) ", "") &
		_joinFrom &
		" WHERE A." & joinKey & "=0"
	End Sub

	''' <summary>
	''' Clearing the bookmark makes a later `RollBack` keep the added rows.
	''' </summary>
	Friend Sub CommitTrans()
		_addNewBkm = 0
	End Sub

	Friend Sub RollBack()
		On Error GoTo Finish
		If UseQuickRead Then
			_updateGDocument = Nothing
			_updates = Nothing
		End If
		' Deletes every row from the first added record to EOF. An error anywhere ends the
		' rollback silently.
		If _addNewBkm Then
			With _rec
				.Bookmark = _addNewBkm
				While Not .EOF
					.Delete()
					.MoveNext()
				End While
			End With
			_addNewBkm = 0
		End If
		Exit Sub
Finish:
	End Sub

	''' <summary>
	''' Returns one "NAME: value" line per logged slot. A null slot array makes `UBound` throw, and
	''' the outer Catch turns that into an empty result.
	''' </summary>
	Private Function LogFieldValues() As String
		Dim Start As Integer
		Dim i As Integer
		Dim fname As String
		Dim result As String = ""
		Dim value As String
		Dim ex, e As Exception
		Start = 1
		Try
			Start = 2
			i = -1
			Start = 3
			i = UBound(_fieldsColl)
			Start = 4
			If i = -1 Then
				Start = 5
				Return ""
			End If
			Start = 7
			For i = 0 To UBound(_fieldsColl)
				Start = 8
				fname = _fieldsColl(i).OrigName
				Start = 9
				' ID-like names, dotted ".ID" references and function expressions are left out of
				' the log.
				If StrComp(Left(fname, 2), "ID", CompareMethod.Binary) <> 0 AndAlso InStr(1, fname, ".ID", CompareMethod.Binary) = 0 AndAlso InStr(1, fname, "(", CompareMethod.Binary) = 0 Then
					Start = 10
					Try
						Start = 11
						If Fields.Exists(fname) Then
							If Fields.Item(fname).FType <> SAFDataType.[Object] Then
								Start = 12
								value = Convert.ToString(Field(fname))
								Start = 13
								' The pattern needs at least one character other than 0, comma,
								' period or colon, so values such as "0", "0.00" or "00:00" are
								' not logged.
								If Len(value) > 0 AndAlso System.Text.RegularExpressions.Regex.IsMatch(value, "[^0,.:]+") Then
									Start = 14
									result = result & vbCrLf & fname & ": " & Trim(value)
									Start = 15
								End If
								Start = 16
							End If
						End If
						Start = 17
					Catch ex
						Start = 18
					End Try
					Start = 19
				End If
				Start = 20
			Next
			Start = 21
		Catch e
			Start = 22
		End Try
		Start = 23
		Return result
	End Function

End Class
