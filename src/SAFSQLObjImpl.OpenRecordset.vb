' Builds the SQL text for this object's data read, opens it as a new recordset and makes it the
' current one. OpenRSet copies the link value into the filter's "<?>" markers and applies
' MakeFilter. It then calls MakeQuery, which turns "SELECT *" templates into ID-only queries, adds
' the filter, order and hints, and reports that rewrite through UseQuickRead. OpenRSet resets
' UseQuickRead before the call and reads it after the call to choose the ID column and the join
' aliases. Both routines change _query, _activeFilter or _order only for the build and put the
' saved templates back afterwards. Option Compare Text makes the plain = and Like comparisons
' below case-insensitive.
Option Compare Text

Imports System.Collections.Generic
Imports Mellaria.SAF.ServFunctions

Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFShared

Partial Public Class SAFSQLObjImpl
    Implements SAFTypeLibNET.ISAFObject

    Private Sub OpenRSet()

        Dim i As Integer
        Dim sTmp As String
        Dim iPos As Integer
        Dim iFieldPos As Integer
        Dim iPosFrom As Integer
        Dim sTmpActive As String
        Dim sTmpOrder As String
        Dim sTmpQuery As String
        Dim sQuery As String

        sTmp = ""

        On Error GoTo ErrorHandler

        If Not _initDone Then Exit Sub

        _isValid = True
        _safSQLConn.SQLBufferCommit()
        _actualCount = -1

        _updateGDocument = Nothing
        _updates = Nothing

        ' On Error Resume Next keeps i at -1 when _fieldsColl was never allocated, so the loop is
        ' skipped. Each non-ID, non-link field is then marked as a join.
        If _isCacheRec Then
            On Error Resume Next
            i = -1
            i = UBound(_fieldsColl)
            If i <> -1 Then
                For i = 0 To UBound(_fieldsColl) 'parcours tous les champs
                    With _fieldsColl(i)
                        If .OrigName <> _idField Then
                            If Not .IsLink Then
                                CloseRecordset(_joinRec)
                                _joinRec = Nothing
                                .IsJoin = True
                            End If
                        End If
                    End With
                Next i
            End If
        End If

        On Error GoTo ErrorHandler

        ' The templates are saved here and restored after the read, or in the handler when it
        ' fails. Substituted values, MakeFilter output and MakeQuery rewrites therefore never
        ' carry over to the next open.
        sTmpActive = _activeFilter
        sTmpOrder = _order
        sTmpQuery = _query
		
        ' Every "<?>" gets the same link value. A numeric value goes in as is, and any other value
        ' is quoted with its inner quotes doubled. For example, "P=<?>" with 12 gives "P=12", and
        ' with O'Neil it gives "P='O''Neil'".
        If InStr(1, _activeFilter, "<?>", CompareMethod.Binary) <> 0 Then

            iPos = 1
            i = 1
			
            Do While InStr(iPos, _activeFilter, "<?>", CompareMethod.Binary) > 0
                iPosFrom = InStr(iPos, _activeFilter, "<?>", CompareMethod.Binary)
                sTmp = sTmp & Mid(_activeFilter, iPos, (iPosFrom - iPos)) & Convert.ToString(If(IsNumeric(_linkProperty.Value), _linkProperty.Value, "'" & Replace(CStr(_linkProperty.Value), "'", "''") & "'"))
                ' Skips the three-character marker so the next search starts after it.
                iPos = iPosFrom + 3
                i = i + 1
            Loop

            ' Adds the text after the last marker, which the loop never copies.
            _activeFilter = sTmp & Mid(_activeFilter, iPos)

        End If

        _activeFilter = MakeFilter(_activeFilter)

        ' Cleared here, so the join marking above runs only on the first open after the cache flag
        ' is set.
        _isCacheRec = False

        ' MakeQuery sets this to True when it rewrites a select-star template. It is reset here so
        ' that a value from an earlier call cannot leak in.
        UseQuickRead = False
        sQuery = MakeQuery()
        ' Applies only to the plain "SELECT ID FROM " form with no ORDER BY. "SELECT ID FROM T
        ' OPTION (FAST 50)" becomes "SELECT ID FROM T ORDER BY ID OPTION (FAST 50)", and without
        ' the hint the query just gets " ORDER BY ID".
        If UseQuickRead AndAlso Not InStr(sQuery, " ORDER BY ", CompareMethod.Text) > 0 AndAlso Left(sQuery, 15) = "SELECT ID FROM " Then
            sQuery = Replace(sQuery & " ORDER BY ID", " OPTION (FAST 50) ORDER BY ID", " ORDER BY ID OPTION (FAST 50)")
        End If

        ' _activeQuery keeps the text from before ConvertAccessFunctions.
        _activeQuery = sQuery
        sQuery = ConvertAccessFunctions(sQuery)

        ' The new recordset opens before the old one closes. If the open fails and the handler
        ' exits, _rec stays the previous recordset.
        Dim myNewRec As IRecordset = NewRecordset(sQuery, 0)

        CloseRecordset(_rec)
        _rec = Nothing

        _rec = myNewRec

        _activeFilter = sTmpActive
        _order = sTmpOrder
        _query = sTmpQuery

        Dim sTmpIdField As String
        sTmpIdField = _idField
		
        ' After an ID-only read or for an ISAFObject, the ID column is the recordset's first
        ' column. Otherwise it is "ID".
        If UseQuickRead OrElse _isISAFObject Then
            _idField = _rec.FieldName(0)
        Else
            _idField = "ID"
        End If

        ' When the ID column name changes from a non-empty one, the new ID field stops being a
        ' join. Under a quick read, the old ID field is exposed again through the join list. For
        ' example, old field Code at index 3 adds ",A.Code AS FFFF3" once, because the InStr check
        ' keeps reopens from duplicating it.
        If sTmpIdField <> _idField AndAlso Len(sTmpIdField) > 0 Then
            iFieldPos = FieldIndex(_idField)
            _fieldsColl(iFieldPos).IsJoin = False
            If UseQuickRead Then
                CloseRecordset(_joinRec)
                _joinRec = Nothing
                i = FieldIndex(sTmpIdField)
                With _fieldsColl(i)
                    If Not InStr(_joinList, ",A." & sTmpIdField & " AS FFFF" & CStr(i), CompareMethod.Text) > 0 Then
                        _joinList = _joinList & ",A." & sTmpIdField & " AS FFFF" & CStr(i)
                    End If
                    .Link1Part = sTmpIdField
                    .NewName = "FFFF" & CStr(i)
                    .IsJoin = True
                End With
            End If
        End If

        ' Clears any error left by the Resume Next path so callers do not see it.
        Err.Clear()
        Exit Sub

ErrorHandler:

        ' This error resumes straight away, without restoring the templates or reporting.
        If Err.Number = 3705 Then
            Resume Next
        End If
        ' Once saved, the templates are put back before the handler decides, so a failed read
        ' leaves no substituted or rewritten filter, order or query behind.
        If Not sTmpQuery Is Nothing Then
            _activeFilter = sTmpActive
            _order = sTmpOrder
            _query = sTmpQuery
        End If
        ' SAFObject_Err decides the outcome. Resume retries the failing statement, ResumeNext
        ' continues after it, and any other answer leaves the sub.
        Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> OpenRSet <" & sQuery & ">", Erl)
            Case SAFSQLConnect.ErrorResumeEnum.Resume
                Resume
            Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
                Resume Next
            Case Else
                Exit Sub
        End Select

    End Sub

    ' Make The Query For Data Access
    Private Function MakeQuery() As String

        Dim i As Integer
        Dim sTmpQuery As String
        Dim sFrom As String = ""
        Dim sTmp As String = ""
        Dim sQueryTmp As String = ""
		
        Dim sQueryToReturn As String
        Dim sFilter As String

        On Error GoTo ErrorHandler

        ' Stays False unless a select-star template is rewritten below.
        UseQuickRead = False

        If Not _isISAFObject Then
            ' Only select-star templates on non-ISAFObject instances are rewritten. The original
            ' is kept in sQueryTmp and restored before return.
            If Left(_query, 9) = "SELECT * " OrElse Left(_query, 11) = "SELECT A.* " Then
                sQueryTmp = _query
                If Left(_query, 11) = "SELECT A.* " Then
                    ' Tokens from index 4 on follow "SELECT A.* FROM table". For example, "SELECT
                    ' A.* FROM T A INNER JOIN L B ON ..." becomes "SELECT A.ID FROM " + _tableName
                    ' + " A INNER JOIN L B ON ...".
                    Dim p_sSplit() As String = Split(_query, " ")
                    For i = 4 To UBound(p_sSplit)
                        sFrom = sFrom & " " & p_sSplit(i)
                        If _useNoLock Then
                            ' With NOLOCK, each single-letter token is taken as a table alias and
                            ' gets WITH (NOLOCK) after it, unless the token before it contains
                            ' ")".
                            If Len(Trim(p_sSplit(i))) = 1 Then
                                If (AscW(Trim(p_sSplit(i))) >= 97 AndAlso AscW(Trim(p_sSplit(i))) <= 122) OrElse (AscW(Trim(p_sSplit(i))) >= 65 AndAlso AscW(Trim(p_sSplit(i))) <= 90) Then
                                    If Trim(p_sSplit(i)) <> "*" AndAlso InStr(1, p_sSplit(i - 1), ")", CompareMethod.Binary) = 0 Then
                                        sFrom = sFrom & " WITH (NOLOCK) "
                                    End If
                                End If
                            End If
                        End If
                    Next i
                    _query = "SELECT A.ID FROM " & _tableName & sFrom
                ElseIf _realTableName = _tableName AndAlso Len(_inheritQuery) > 0 AndAlso _isDocument Then
                    ' Tokens 1 and 3 of "SELECT x FROM y ..." are replaced, which gives "SELECT ID
                    ' FROM GDocument ...".
                    Dim p_sSplit() As String = Split(_inheritQuery, " ")
                    p_sSplit(1) = "ID"
                    p_sSplit(3) = "GDocument"
                    _query = Join(p_sSplit, " ")
                ElseIf _realTableName <> _tableName Then
                    _query = "SELECT IDREF AS ID FROM " & _realTableName & If(_useNoLock, " WITH (NOLOCK)", "")
                Else
                    _query = "SELECT ID FROM " & _realTableName & If(_useNoLock, " WITH (NOLOCK)", "")
                End If
                UseQuickRead = True
            End If
        End If

        sTmp = _order
		
        ' Picks the filter connector. A query with no WHERE, or one matching "*) ?" such as a
        ' trailing subquery alias "...) A", opens a new WHERE. Otherwise the filter is ANDed on.
        If Left(_query, 18) = "SELECT QB.DealDate" Then
            sFilter = " AND ("
        ElseIf Left(_query, 17) = "SELECT UT.* FROM " Then
            sFilter = " WHERE ("
        ElseIf InStr(_query, " WHERE ", CompareMethod.Text) = 0 OrElse _query Like "*) ?" Then
            sFilter = " WHERE ("
        Else
            sFilter = " AND ("
        End If

        ' The filter is wrapped in parentheses. When the initial filter is "ID=<?>" and the query
        ' reads IDREF, ID=<?> is rewritten as IDREF=<?>.
        sTmpQuery = _query & If(Len(_activeFilter) > 0, sFilter & If(_initFilter = "ID=<?>" AndAlso Left(_query, 24) = "SELECT IDREF AS ID FROM ", Replace(_activeFilter, "ID=<?>", "IDREF=<?>", , , CompareMethod.Text), _activeFilter) & ")", "") & If(Len(sTmp) = 0, "", " ORDER BY " & sTmp)

        ' A second pass fills any markers still left anywhere in the query, order included, using
        ' the same quoting rule.
        If InStr(1, sTmpQuery, "<?>", CompareMethod.Binary) <> 0 Then
            Dim s_Tmp As String = ""
            Dim l_iPos As Integer = 1
            Dim l_iPos2 As Integer
            i = 1
            Do While InStr(l_iPos, sTmpQuery, "<?>", CompareMethod.Binary) > 0
                l_iPos2 = InStr(l_iPos, sTmpQuery, "<?>", CompareMethod.Binary)
                s_Tmp = s_Tmp & Mid(sTmpQuery, l_iPos, (l_iPos2 - l_iPos)) & If(IsNumeric(_linkProperty.Value), _linkProperty.Value, "'" & Replace(CStr(_linkProperty.Value), "'", "''") & "'")
                l_iPos = l_iPos2 + 3
                i = i + 1
            Loop
            sQueryToReturn = String.Concat(s_Tmp, Mid(sTmpQuery, l_iPos))
        Else
            sQueryToReturn = sTmpQuery
        End If

        ' OpenRSet moves this hint after a later-added " ORDER BY ID".
        If _asynchronous Then sQueryToReturn = sQueryToReturn & " OPTION (FAST 50)"

        ' Restores the template only when it was rewritten, so the rewrite affects just this
        ' build.
        If Len(sQueryTmp) > 0 Then
            _query = sQueryTmp
        End If

        Return sQueryToReturn

ErrorHandler:

        Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> MakeQuery", Erl)
            Case SAFSQLConnect.ErrorResumeEnum.Resume
                Resume
            Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
                Resume Next
        End Select
        ' Any other handler answer yields an empty query.
        Return ""
    End Function
End Class
