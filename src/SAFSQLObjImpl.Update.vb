Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFSQLClient
Imports System.Text.RegularExpressions

Partial Public Class SAFSQLObjImpl
    Implements ISAFObject, IDisposable

    Public Function Update() As Boolean Implements ISAFObject.Update
        ' Any runtime error jumps to err_, which turns a duplicate-key failure into a False result
        ' with _errorDescription set and hands every other error to the connection's error
        ' routine.
        On Error GoTo err_

        ' _isAdding is cleared before the early exits, so it is also False after a refused or
        ' failed update.
        _isAdding = False
        ' With no current row there is nothing to write, so the pending GDocument and table
        ' updates are discarded, and a later call will not apply them to another row.
        If _rec.EOF Then
            _updateGDocument = Nothing
            _updates = Nothing
            Return False
        End If

        ' Option Compare Text makes StrComp case-insensitive here; an object opened with the
        ' filter "1=0" is refused the same way as an empty one, and its pending updates are
        ' dropped.
        If StrComp(_initFilter, "1=0") = 0 Then
            _updateGDocument = Nothing
            _updates = Nothing
            Return False
        End If

        ' The connection's buffered SQL is committed before this method issues its own statements,
        ' even when the update is refused just below.
        _safSQLConn.SQLBufferCommit()

        ' On Error GoTo 0 turns off the local handler, so the raised e_UpdateNotAllowed error goes
        ' to the caller instead of to err_.
        If Not _updateEnabled Then
            On Error GoTo 0
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = _safConnect.Parent.Translate(_tableName) & ": " & SQLGlobals.ErrMessage(SAFServerErrorEnum.e_UpdateNotAllowed)
            Err.Raise(SAFServerErrorEnum.e_UpdateNotAllowed)
            Return False
        End If

        Dim re As System.Text.RegularExpressions.Match
        ' _isValid stays True unless the duplicate-key branch of the handler clears it.
        _isValid = True
        Dim myID As Integer
        Dim realTableNameToUpdate As String
        Dim bInsert As Boolean
        Dim sfieldnames, sfieldvalues As String
        ' This picks the table that receives the row. A document with an inherit query writes to
        ' "L_" plus the fourth space-separated token, so "SELECT * FROM Foo WHERE ..." gives
        ' L_Foo. Double spaces make empty tokens and shift the index, and fewer than four tokens
        ' raises an error that goes to err_.
        If _realTableName = _tableName AndAlso Len(_inheritQuery) > 0 AndAlso _isDocument Then
            Dim settokens() As String = Split(_inheritQuery, " ")
            realTableNameToUpdate = "L_" & settokens(3)
        ElseIf _realTableName = "ISAFObject" Then
            ' The first word after a FROM that has whitespace before it, with an optional "(", is
            ' taken, so "SELECT * FROM (Bar x)" gives Bar. With no match the method returns False
            ' and leaves _updates and _updateGDocument in place.
            re = Regex.Match(_query, "\sFROM\s\(?(\w+)\s?", RegexOptions.IgnoreCase)
            If re.Success Then
                realTableNameToUpdate = re.Groups(1).Value.Trim
            Else
                Return False
            End If
        Else
            realTableNameToUpdate = _realTableName
        End If

        ' Whether the row is new is read before the recordset is written and updated below, and
        ' the insert and logging branches later in the method rely on it.
        bInsert = _rec.IsAdded


        ' The link property's value is copied into its field unless it is empty, equals "0", or
        ' the property is ID or IDREF.
        If _linkPropExists Then
            With _linkProperty
                If Len(.Value) > 0 Then
                    ' StrComp returns -1, 0 or 1, and any nonzero result counts as True, so this
                    ' test passes for every value other than "0".
                    If StrComp(.Value, "0") Then
                        If Not (.Name = "ID" OrElse .Name = "IDREF") Then
                            Field(.Name) = .Value
                        End If
                    End If
                End If
            End With
        End If

        _safSQLConn.UpdateRSet(_tableName)

        If bInsert Then
            ' For inherited or document objects, the GDocument row is created first. Its identity
            ' goes into the child table's IDREF and is also the new ID. @tempID is captured right
            ' after the GDocument insert, so an identity produced by the child insert does not
            ' replace it. SET NOCOUNT ON suppresses the inserts' row-count messages.
            If _realTableName <> _tableName OrElse (Len(_inheritQuery) > 0 AndAlso _isDocument) Then
                myID = SQLGetInt("SET NOCOUNT ON;" & ControlChars.NewLine _
                            & "DECLARE @tempID INT;" & ControlChars.NewLine _
                            & "INSERT INTO GDocument DEFAULT VALUES;" & ControlChars.NewLine _
                            & "SET @tempID = SCOPE_IDENTITY();" & ControlChars.NewLine _
                            & "INSERT INTO " & realTableNameToUpdate & " (IDREF) VALUES (@tempID);" & ControlChars.NewLine _
                             & "SELECT @tempID AS ID;")

            Else
                ' Only fields whose IndexType is e_FieldIndex go into the INSERT. The names and
                ' values are built as comma-terminated lists.
                sfieldnames = ""
                sfieldvalues = ""
                Dim fi As ISAFField
                For Each fi In Fields
                    If fi.IndexType = IndexTypeEnum.e_FieldIndex Then
                        sfieldnames = sfieldnames & fi.Name & ","
                        If CBool(fi.Attributes(ISAFFieldAttributeEnum.e_AttributeIsDateTime)) Then
                            ' Dates are written as ODBC date escapes, with the year padded to four
                            ' digits and the month and day to two. Any time part is dropped.
                            sfieldvalues = sfieldvalues & "{ d '" & Format(Year(CDate(Me(fi.Name))), "0000") & "-" & Format(Month(CDate(Me(fi.Name))), "00") & "-" & Format(Day(CDate(Me(fi.Name))), "00") & "'},"
                        Else
                            ' String values are wrapped in single quotes with inner quotes
                            ' doubled, so it's becomes 'it''s'. Other values go in as
                            ' Convert.ToString gives them, without quotes.
                            sfieldvalues = sfieldvalues & System.Convert.ToString(If(CBool(fi.Attributes(ISAFFieldAttributeEnum.e_AttributeIsString)), "'" & Replace(System.Convert.ToString(Me(fi.Name)), "'", "''") & "'", Me(fi.Name))) & ","
                        End If
                    End If
                Next fi
                ' With no index fields the statement becomes INSERT INTO T DEFAULT VALUES.
                ' Otherwise the trailing commas are cut, so "A,B," and "1,'x'," become " (A,B) "
                ' and "VALUES (1,'x')".
                If Len(sfieldnames) = 0 Then
                    sfieldnames = " DEFAULT VALUES"
                Else
                    sfieldnames = " (" & Left(sfieldnames, Len(sfieldnames) - 1) & ") "
                    sfieldvalues = "VALUES (" & Left(sfieldvalues, Len(sfieldvalues) - 1) & ")"
                End If
                ' A generic ISAFObject inserts into the table parsed from its query, and every
                ' other object into _tableName. SCOPE_IDENTITY returns the identity of this insert
                ' as the new ID.
                myID = SQLGetInt("SET NOCOUNT ON;INSERT INTO " & If(_tableName = "ISAFObject", realTableNameToUpdate, _tableName) & sfieldnames & sfieldvalues & ";SELECT SCOPE_IDENTITY() AS ID;")

            End If
            ' The new identity is written into the recordset's ID field before the UPDATE
            ' statements below, which filter on GetID.
            _rec.FieldValue(_idField) = myID
            _rec.Update()
        End If
        Dim sSetString, sKeyField As String
        sSetString = ""
        ' Each key of _updateGDocument becomes a parameterised assignment. Keys DocDate and Note
        ' give "UPDATE GDocument SET DocDate=@DocDate,Note=@Note WHERE ID=@ID". An empty or
        ' missing dictionary skips this step.
        If Not _updateGDocument Is Nothing AndAlso _updateGDocument.Count > 0 Then
            'Clausola Update per tabella padre
            Dim cmd As New Command(_safSQLConn.connStr, "")
            cmd.AddParameter(GetParameter("ID", GetID))
            Dim gd As String
            For Each gd In _updateGDocument.Keys
                cmd.AddParameter(GetParameter(gd, _updateGDocument.Item(gd)))
                sSetString = sSetString & gd & "=@" & gd & ","
            Next
            ' This removes the comma left by the last assignment.
            sSetString = Left(sSetString, Len(sSetString) - 1)
            cmd.ExecuteSQL("UPDATE GDocument SET " & sSetString & " WHERE ID=@ID")
            cmd.Close()
        End If

        If Not _updates Is Nothing AndAlso _updates.Count > 0 Then
            sSetString = ""
            'Clausola Update per tabella figlio
            Dim cmd As New Command(_safSQLConn.connStr, "")
            cmd.AddParameter(GetParameter("ID", GetID))
            Dim s As String
            For Each s In _updates.Keys
                cmd.AddParameter(GetParameter(s, _updates.Item(s)))
                sSetString = sSetString & s & "=@" & s & ","
            Next
            sSetString = Left(sSetString, Len(sSetString) - 1)
            ' L_ tables hold rows keyed by their GDocument id in IDREF, so they are matched on
            ' IDREF. Every other table is matched on ID. For example, L_Foo gives "WHERE
            ' IDREF=@ID".
            sKeyField = If(Left(realTableNameToUpdate, 2) = "L_", "IDREF", "ID")
            cmd.ExecuteSQL("UPDATE " & realTableNameToUpdate & " SET " & sSetString & " WHERE " & sKeyField & "=@ID")
            cmd.Close()
        End If

        If bInsert Then
            If Not UseQuickRead Then
                If _tableName <> _realTableName OrElse _isDocument Then
                    ' After an insert, and unless quick read is on, inherited or document objects
                    ' also get the new ID in the recordset's IDREF.
                    _rec.FieldValue("IDREF") = GetID
                    _rec.Update()
                End If
            End If
            ' Add entries are written only when both the connection's log and this object's log
            ' are enabled.
            If _safSQLConn.LogActive AndAlso _logEnabled Then

                If _isDocument Then
                    ' DateDiff against the OLE Automation base date gives DocDate as a whole day
                    ' count, which is passed with SourceDocNo as the entry's document reference.
                    _safConnect.WriteLog(LogActionEnum.e_LogAdd, _safType, GetID, _tableName & " added" & LogFieldValues() & ControlChars.NewLine, System.Convert.ToString(Me("SourceDocNo")), DateDiff(DateInterval.Day, #12/30/1899#, CDate(Me("DocDate"))))
                ElseIf _isRegister Then
                    _safConnect.WriteLog(LogActionEnum.e_LogAdd, _safType, GetID, _tableName & " (Code '" & System.Convert.ToString(Me("Code")) & "') added" & LogFieldValues() & ControlChars.NewLine, System.Convert.ToString(Me("Code")), 0)
                ElseIf _safType = "GDocument" Then
                    ' GDocument rows are logged under their RefType instead of _safType.
                    _safConnect.WriteLog(LogActionEnum.e_LogAdd, System.Convert.ToString(Me("RefType")), GetID, _tableName & " added" & LogFieldValues() & ControlChars.NewLine, System.Convert.ToString(Me("SourceDocNo")), DateDiff(DateInterval.Day, #12/30/1899#, CDate(Me("DocDate"))))
                ElseIf _safType Like "*Row" AndAlso _safType Like "?P*" = False AndAlso _safType <> "GRTermPaymentRow" AndAlso _safType Like "WR*" = False AndAlso _safType Like "CA*" = False AndAlso _safType Like "WQ*" = False AndAlso _safType Like "BQ*" = False AndAlso _safType Like "F*" = False AndAlso _safType <> "GROBJECTCATROW" AndAlso _safType <> "SAFMacroRow" Then
                    'quando è una tabella figlio inserisco il codice padre se c'è
                    _safConnect.WriteLog(LogActionEnum.e_LogAdd, _safType, GetID, _tableName & " (GRArticle.Code '" & System.Convert.ToString(Me("GRArticle.Code")) & "') added" & LogFieldValues() & ControlChars.NewLine, System.Convert.ToString(Me("GRArticle.Code")), 0)
                ElseIf _safType = "GRPriceListRel" Then
                    'quando è una tabella figlio inserisco il codice padre se c'è
                    _safConnect.WriteLog(LogActionEnum.e_LogAdd, _safType, GetID, _tableName & " (GRArticle.Code '" & System.Convert.ToString(Me("GRArticle.Code")) & "', GRPriceList.Code '" & System.Convert.ToString(Me("GRPriceList.Code")) & "') added" & LogFieldValues() & ControlChars.NewLine, System.Convert.ToString(Me("GRArticle.Code")), 0)
                ElseIf _safType = "GRComment" Then
                    ' Only GRComment adds the pending _log text to its add entry.
                    _safConnect.WriteLog(LogActionEnum.e_LogAdd, _safType, GetID, _tableName & " added" & LogFieldValues() & ControlChars.NewLine & _log, "", 0)
                Else
                    _safConnect.WriteLog(LogActionEnum.e_LogAdd, _safType, GetID, _tableName & " added" & LogFieldValues() & ControlChars.NewLine, "", 0)
                End If

            End If
        Else
            If _safSQLConn.LogActive AndAlso _logEnabled Then
                ' An update entry is written only when _log holds change text, so an update that
                ' recorded no changes leaves no entry.
                If Len(_log) > 0 Then
                    If _isDocument Then
                        _safConnect.WriteLog(LogActionEnum.e_LogUpdate, _safType, GetID, _tableName & " (SourceDocNo '" & System.Convert.ToString(Me("SourceDocNo")) & "') updated:" & _log & ControlChars.NewLine, System.Convert.ToString(Me("SourceDocNo")), DateDiff(DateInterval.Day, #12/30/1899#, CDate(Me("DocDate"))))
                    ElseIf _isRegister Then
                        _safConnect.WriteLog(LogActionEnum.e_LogUpdate, _safType, GetID, _tableName & " (Code '" & System.Convert.ToString(Me("Code")) & "') updated:" & _log & ControlChars.NewLine, System.Convert.ToString(Me("Code")), 0)
                    ElseIf _safType = "GRComment" AndAlso CBool(Me("GRCommentType.IsFile")) Then
                        'Log File
                        _safConnect.WriteLog(LogActionEnum.e_LogUpdate, _safType, GetID, _tableName & " (SAFFile.Name '" & System.Convert.ToString(Me("SAFFile.Name")) & "') updated:" & _log & ControlChars.NewLine, System.Convert.ToString(Me("SAFFile.Name")), 0)
                    ElseIf _safType = "GDocument" Then
                        _safConnect.WriteLog(LogActionEnum.e_LogUpdate, System.Convert.ToString(Me("RefType")), GetID, _tableName & " (SourceDocNo '" & System.Convert.ToString(Me("SourceDocNo")) & "') updated:" & _log & ControlChars.NewLine, System.Convert.ToString(Me("SourceDocNo")), DateDiff(DateInterval.Day, #12/30/1899#, CDate(Me("DocDate"))))
                    ElseIf _safType Like "*Row" AndAlso _safType Like "?P*" = False AndAlso _safType <> "GRTermPaymentRow" AndAlso _safType Like "WR*" = False AndAlso _safType Like "CA*" = False AndAlso _safType Like "WQ*" = False AndAlso _safType Like "BQ*" = False AndAlso _safType Like "F*" = False AndAlso _safType <> "GROBJECTCATROW" AndAlso _safType <> "SAFMacroRow" AndAlso _safType <> "SAFNoteRow" Then
                        'quando è una tabella figlio inserisco il codice padre se c'è
                        _safConnect.WriteLog(LogActionEnum.e_LogUpdate, _safType, GetID, _tableName & " (GRArticle.Code '" & System.Convert.ToString(Me("GRArticle.Code")) & "') updated:" & _log & ControlChars.NewLine, System.Convert.ToString(Me("GRArticle.Code")), 0)
                    ElseIf _safType = "GRPriceListRel" Then
                        ' Option Compare Text makes the Like patterns and <> tests above
                        ' case-insensitive, so a type written GRObjectCatRow is excluded too.
                        ' GRPriceListRel does not end in Row, so it reaches this branch and not
                        ' the one above.
                        _safConnect.WriteLog(LogActionEnum.e_LogUpdate, _safType, GetID, _tableName & " (GRArticle.Code '" & System.Convert.ToString(Me("GRArticle.Code")) & "', GRPriceList.Code '" & System.Convert.ToString(Me("GRPriceList.Code")) & "') updated:" & _log & ControlChars.NewLine, System.Convert.ToString(Me("GRArticle.Code")), 0)
                    Else
                        _safConnect.WriteLog(LogActionEnum.e_LogUpdate, _safType, GetID, _tableName & " updated:" & _log & ControlChars.NewLine, "", 0)
                    End If
                End If
            End If
        End If

        ' _log is cleared whether or not anything was logged, so the next Update starts with no
        ' change text.
        _log = ""


        ' The flag is reset before the children run, so a nested update applies to this one call.
        ' Only ISAFObject fields that hold an object and are not marked nested are updated, and
        ' their return values are ignored.
        If _nestedUpdate Then
            _nestedUpdate = False
            For Each fi As ISAFField In _fields
                With fi
                    If .FType = FieldTypeEnum.e_FieldTypeISAFObject AndAlso Not .ISAFObject Is Nothing AndAlso Not CBool(.Attributes(ISAFFieldAttributeEnum.e_AttributeIsNested)) Then
                        fi.ISAFObject.Update()
                    End If
                End With
            Next fi
        End If

        ' The join recordset is closed and released only on the success path.
        CloseRecordset(_joinRec)
        _joinRec = Nothing
        Return True

err_:
        ' For error 5 with a duplicate-key message, the method does not raise. It stores a
        ' readable description, marks the object invalid and returns False.
        If Err.Number = 5 AndAlso Err.Description Like "*Cannot insert duplicate key*" Then
            Dim sErrText, sConstraint As String 'gestione errore chiave duplicata
            sErrText = Err.Description
            ' For a message that starts with "Invalid column name", the description keeps
            ' everything from its first quote onward.
            If Left(sErrText, 19) = "Invalid column name" Then
                'entra qua solo se è stato cambiato il primo campo che non è chiave e quindi che porta a un update.
                'it can only enter here if the first field which is not the key field has been changed, so it generates an update.
                _errorDescription = SQLGlobals.ErrMessage(SAFServerErrorEnum.e_UpdateDuplicateKey) & ": " & Mid(sErrText, InStr(sErrText, "'"))
            ElseIf InStr(1, sErrText, "'") > 0 Then
                ' The constraint name is the text between the first two single quotes, so "...
                ' constraint 'UQ_Code'. Cannot insert duplicate key ..." gives UQ_Code. The
                ' constraint's first column is then looked up to name the field.
                sConstraint = Mid(sErrText, InStr(1, sErrText, "'") + 1, InStr(InStr(1, sErrText, "'") + 1, sErrText, "'") - InStr(1, sErrText, "'") - 1)
                Dim rs1 As IRecordset = NewRecordset("select COLUMN_NAME from INFORMATION_SCHEMA.CONSTRAINT_COLUMN_USAGE WHERE CONSTRAINT_NAME='" & sConstraint & "'", 0)
                If rs1.EOF Then
                    _errorDescription = SQLGlobals.ErrMessage(SAFServerErrorEnum.e_InsertDuplicateKey)
                Else
                    ' The result reads "(Table->Column): message", with both names passed through
                    ' Translate.
                    _errorDescription = "(" & _safConnect.Parent.Translate(_tableName) & "->" & _safConnect.Parent.Translate(rs1.StrField("COLUMN_NAME")) & "): " & SQLGlobals.ErrMessage(SAFServerErrorEnum.e_InsertDuplicateKey)
                End If
                CloseRecordset(rs1)
            Else
                _errorDescription = sErrText
            End If
            _isValid = False
            Return False
        End If
        ' Every other error goes to the connection's handler. Its Resume answer reruns the failing
        ' statement, ResumeNext continues after it, and any other answer falls through to return
        ' False.
        Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Update", Erl)
            Case SAFSQLConnect.ErrorResumeEnum.Resume
                Resume
            Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
                Resume Next
        End Select
        Return False
    End Function

End Class
