Option Compare Text
Option Strict Off
Option Explicit On

Imports SAFTypeLibNET = Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFSQLClient
Imports SAFServFunctions = Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class SAFSQLObjImpl
    Implements SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Runs a named operation chosen by pName and reads its inputs from pParams, where most
    ''' branches also write their outputs. With Option Compare Text, both the Select Case match and
    ''' the string tests below ignore case. A name that matches no branch returns Nothing.
    ''' </summary>
    Public Overloads Function Execute(ByVal pName As String, Optional ByRef pParams As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute

        Dim c As Integer
        Dim d As Integer
        Dim evaluator As CacheEvaluator
        Dim i As Integer
        Dim fld As SAFTypeLibNET.ISAFField
        Dim retVal As Object
        Dim fieldList As Object
        Dim lnkOBName As String
        Dim fields As String()
        Dim query As String
        Dim table As String
        Dim fldname As String
        Dim newValue As Object
        Dim lnkType As SAFTypeLibNET.SAFDataType
        Dim sql As String
        Dim leftSide As String
        Dim rightSide As String
        Dim searchPrefix As String
        Dim tmpStr As String
        Dim tbl As SAFTypeLibNET.ISAFObject
        Dim filter As String
        Dim linkedTb As SAFTypeLibNET.ISAFObject
        Dim parent As SAFTypeLibNET.ISAFObject
        Dim rec As IRecordset
        Dim indexDet As ISAFParams
        Dim parseTokens As List(Of EvalToken)
        Dim filterW As String = ""
        Dim filterWFromField As String

        ' Any error without a more local handler goes to ExitError. There the connection's handler
        ' decides whether to retry the failing statement, skip past it, or return Nothing.
        On Error GoTo ExitError

        filter = ""
        rightSide = ""
        filterWFromField = ""
        ' Every branch that does not Return directly hands back retVal, so Nothing is the result
        ' unless a branch sets it.
        retVal = Nothing

        Select Case pName
            Case "GetLinkValue"
                ' The "Index" parameter is a field name resolved against _fieldsColl. An unknown
                ' name gives a negative index, and the branch then returns Nothing.
                c = FieldIndex(Convert.ToString(SAFServFunctions.ParamsValue(pParams, "Index")))
                If c >= 0 Then
                    With _fieldsColl(c)
                        ' A lookup runs only for link fields, or for join fields that have a
                        ' LinkQuery. Any other field returns the "ID" parameter unchanged.
                        If Len(.LinkBase) > 0 OrElse (.IsJoin AndAlso Len(.LinkQuery) > 0) Then
                            ' Drops the first and last character of LinkQuery, which are taken as
                            ' the enclosing brackets of the stored subquery.
                            tmpStr = Mid(.LinkQuery, 2, Len(.LinkQuery) - 2)
                            ' The search for " WHERE " is case-sensitive. The rewrite below relies
                            ' on that marker and on an "=" after it.
                            d = InStr(1, tmpStr, " WHERE ", vbBinaryCompare)
                            Dim linkId As Object = SAFServFunctions.ParamsValue(pParams, "ID")
                            Dim linkIdNum As Long
                            Dim linkIdSql As String
                            ' An ID that parses as a whole number is written as a bare numeric
                            ' literal. Anything else becomes an N'...' Unicode string with
                            ' embedded quotes doubled.
                            If Long.TryParse(Trim(Convert.ToString(linkId, System.Globalization.CultureInfo.InvariantCulture)), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, linkIdNum) Then
                                linkIdSql = linkIdNum.ToString(System.Globalization.CultureInfo.InvariantCulture)
                            Else
                                linkIdSql = "N'" & Replace(Convert.ToString(linkId), "'", "''") & "'"
                            End If
                            ' Replaces the text between " WHERE " and the next "=" with the ID.
                            ' For "SELECT Code FROM T WHERE xx=ID" and ID 42: d is 19, Left keeps
                            ' 25 characters up to "WHERE ", and Mid resumes at the "=" in position
                            ' 28. The result is "SELECT Code FROM T WHERE 42=ID".
                            tmpStr = Left(tmpStr, (d + 6)) & linkIdSql & Mid(tmpStr, InStr(d, tmpStr, "=", vbBinaryCompare))
                            _safSQLConn.SQLBufferCommit()
                            If _useNoLock Then
                                ' if no join and all frae to is the final from clause, add WITH(NOLOCK)
                                If InStr(tmpStr, " JOIN ", vbTextCompare) = 0 AndAlso InStr(1, tmpStr, " WITH (NOLOCK", vbTextCompare) = 0 AndAlso InStr(tmpStr, " FROM ", vbTextCompare) = InStrRev(tmpStr, " FROM ", , vbTextCompare) Then
                                    ' The hint is added only for a single-table query, one that
                                    ' has exactly one FROM, no JOIN and no existing NOLOCK. Every
                                    ' case-sensitive " WHERE " receives it.
                                    tmpStr = Replace(tmpStr, " WHERE ", " WITH (NOLOCK) WHERE ", , , vbBinaryCompare)
                                End If
                            End If
                            ' The linked value is the first column of the first row returned. The
                            ' recordset is closed again straight after the read.
                            rec = NewRecordset(tmpStr, 0)
                            retVal = rec.FieldValue(0)
                            CloseRecordset(rec)
                        Else
                            retVal = SAFServFunctions.ParamsValue(pParams, "ID")
                        End If
                    End With
                End If
            Case "PrepareFields"
                ' Any failure in this branch is skipped statement by statement, so a partly built
                ' field list can remain.
                On Error Resume Next
                ' USE 1N QUEURY FOR SPEED
                If Not _isISAFObject AndAlso Not UseQuickRead Then
                    ' Quick read is switched on only before a recordset exists and only for
                    ' queries starting "SELECT * ". Field reads then take the quick-read path.
                    If _rec Is Nothing AndAlso Left(_query, 9) = "SELECT * " Then
                        UseQuickRead = True
                    End If
                End If
                ' Loads the field definitions on first use, because the "*" expansion below
                ' iterates _fields.
                If Not _fieldInitDone Then _fields = Me.Fields
                fieldList = SAFServFunctions.ParamsValue(pParams, "FieldList")
                c = -1
                ' c becomes the upper bound of the existing collection, or -1 when none exists
                ' yet. This decides between building fresh and appending.
                c = If(_fieldsColl Is Nothing, -1, UBound(_fieldsColl))
                If c = -1 Then
                    ' On a first call the collection is sized to the request and the join text is
                    ' reset. d is the next free slot in both cases.
                    ReDim _fieldsColl(UBound(fieldList))
                    d = 0
                    _joinFrom = ""
                    _joinList = ""
                Else
                    ' Appending grows the array by the number of requested names. For example, 3
                    ' existing entries (upper bound 2) plus 2 names gives ReDim to 4 and d = 3.
                    ReDim Preserve _fieldsColl(c + UBound(fieldList) + 1)
                    d = c + 1
                End If

                For c = 0 To UBound(fieldList)
                    fldname = Convert.ToString(fieldList(c))
                    If Len(fldname) = 0 Then
                        Continue For
                    End If
                    ' Names starting with "@" are return parameters and take no slot.
                    If AscW(fldname) = AscW("@") Then
                        Continue For ' return paramters
                    End If

                    If AscW(fldname) = AscW("*") Then
                        ' "*" adds room for every defined field first. Only fields with a type
                        ' code below 1000 that are not safByte are then added.
                        ReDim Preserve _fieldsColl(UBound(_fieldsColl) + _fields.Count)
                        For Each fld In _fields
                            If CInt(fld.FType) < 1000 AndAlso fld.FType <> SAFTypeLibNET.SAFDataType.safByte Then
                                ' FieldExists keeps each name to a single entry, even when it is
                                ' both listed and matched by "*".
                                If Not FieldExists(fld.Name) Then
                                    AddFieldDescription(d, fld.Name)
                                    d += 1
                                End If
                            End If
                        Next
                    Else
                        If Not FieldExists(fldname) Then
                            AddFieldDescription(d, fldname)
                            d += 1
                        End If
                    End If
                Next
                ' Trims the array to the d slots actually filled, because skipped and duplicate
                ' names leave unused room. The join query is then built from the final collection.
                ReDim Preserve _fieldsColl(d - 1)
                CreateJoinQuery()
            Case "ParseFields"
                ' break the select query in basic information and  access filters
                parent = _parent
                ' searchPrefix becomes part of the table alias "A" & prefix. This lets the same
                ' table appear under different aliases in nested queries.
                searchPrefix = ""
                query = Convert.ToString(SAFServFunctions.ParamsValue(pParams, "SelectQuery"))
                If Len(query) > 8 Then
                    ' Recognises a leading "<<<xx>>>" tag (two characters) or "<<<xxx>>>" tag
                    ' (three characters). For example, "<<<23>>>Filter(ID;X=1)" gives the prefix
                    ' "23" and the query "Filter(ID;X=1)". Queries of 8 characters or fewer are
                    ' never checked for a tag.
                    If StrComp(Left(query, 3), "<<<", vbBinaryCompare) = 0 AndAlso StrComp(Mid(query, 6, 3), ">>>", vbBinaryCompare) = 0 Then
                        searchPrefix = Trim(Mid(query, 4, 2))
                        query = Mid(query, 9)
                    End If
                    If StrComp(Left(query, 3), "<<<", vbBinaryCompare) = 0 AndAlso StrComp(Mid(query, 7, 3), ">>>", vbBinaryCompare) = 0 Then
                        searchPrefix = Trim(Mid(query, 4, 3))
                        query = Mid(query, 10)
                    End If
                End If
                ' The base table always comes first in the FROM list, aliased and followed by a
                ' comma, and the expression parser appends to it.
                table = parent.SAFType & " A" & searchPrefix & ","
                ' extract filter and fields only
                If Left(query, 7) = "Filter(" Then
                    ' In "Filter(fields;filter)", the filter is everything after the first ";"
                    ' without the closing bracket. For "Filter(ID;X=1)", InStr finds ";" at 10 and
                    ' the filter is Mid(query, 11, 3) = "X=1".
                    filter = Trim(Mid(query, InStr(query, ";", vbTextCompare) + 1, Len(query) - InStr(query, ";", vbTextCompare) - 1))
                    ' The marker strings '@@@' and '###' enclose the field part so that it can be
                    ' cut out again after parsing. The example above becomes "'@@@',ID,'###',X=1".
                    query = "'@@@'," & Trim(Mid(query, 8, InStr(query, ";", vbTextCompare) - 8)) & ",'###'," & filter
                    If InStr(filter, "EXCL ", vbTextCompare) <> 0 OrElse InStr(filter, "{", vbTextCompare) <> 0 Then
                        ' Filters using "EXCL " or "{" are converted by MakeFilter. One enclosing
                        ' pair of brackets is then removed before the ID column is qualified.
                        leftSide = Trim(MakeFilter(filter))
                        If Left(leftSide, 1) = "(" AndAlso Right(leftSide, 1) = ")" Then leftSide = Mid(leftSide, 2, Len(leftSide) - 2)
                        Dim idField As String = If(Left(leftSide, 5) = "IDREF", "IDREF", "ID")
                        ' Qualifies the leading column and every " ID " or " IDREF " token with
                        ' the alias. The chosen key depends on whether the filter begins with
                        ' IDREF.
                        rightSide = "A" & searchPrefix & "." & Replace(leftSide, " " & idField & " ", " A" & searchPrefix & "." & idField & " ", , , vbBinaryCompare)
                        ' Cuts the query just after "'###',", because this filter is now carried
                        ' in rightSide and must not be parsed as a select expression.
                        query = Left(query, InStr(query, "'###',", vbTextCompare) + 5)
                    End If
                ElseIf InStr(query, "EXCL ", vbTextCompare) <> 0 OrElse InStr(query, "{", vbTextCompare) <> 0 Then
                    ' Without Filter(...), an EXCL or "{" query is used entirely as a WHERE
                    ' condition and leaves an empty select list.
                    rightSide = "A" & searchPrefix & "." & Replace(Trim(MakeFilter(query)), " ID ", " A" & searchPrefix & ".ID ", , , vbBinaryCompare)
                    query = ""
                End If

                evaluator = New CacheEvaluator
                ' The query is tokenised, the tokens go through this class's ParseExpression
                ' together with table and filterW, and MakeExpression then rebuilds the select
                ' text from the tokens. table and filterW are returned as the FROM and WHERE
                ' parts.
                evaluator.ParseExpression(query, False, False)

                parseTokens = evaluator.ParseResult

                Call ParseExpression(parseTokens, table, filterW, CBool(SAFServFunctions.ParamsValue(pParams, "LeftJoin")), searchPrefix, "", CBool(SAFServFunctions.ParamsValue(pParams, "Use1NSubQueries")))

                query = evaluator.MakeExpression()

                If CBool(SAFServFunctions.ParamsValue(pParams, "LeftJoin")) Then
                    ' For left joins, one "(" is prefixed for each ")" already in the FROM text,
                    ' so that nested joins balance. Two closing brackets give a "((" prefix.
                    table = New String("("c, Len(table) - Len(Replace(table, ")", "", 1, -1, vbTextCompare))) & table
                End If

                ' delete filter expressions from select

                If Len(filter) > 0 Then
                    If InStr(query, "'@@@',", vbTextCompare) > 0 Then
                        ' With both markers present, the text outside the markers is the filter
                        ' expression as rewritten by the parser. The text between the markers is
                        ' the select list.
                        filterWFromField = Trim(Left(query, InStr(query, "'@@@',", vbTextCompare) - 1) & Mid(query, InStrRev(query, ",'###',", -1, vbTextCompare) + 7))
                        query = Mid(query, InStr(query, "'@@@',", vbTextCompare) + 6, InStrRev(query, ",'###',", -1, vbTextCompare) - InStr(query, "'@@@',", vbTextCompare) - 6)
                    ElseIf InStr(query, ",'###',", vbTextCompare) > 0 Then ' UPPER CASED FILTER-ID IS SEPERATED BY ";"
                        ' When only '###' remains, everything after its last occurrence is the
                        ' filter and everything before it is the select list.
                        filterWFromField = Trim(Mid(query, InStrRev(query, ",'###',", , vbTextCompare) + 7))
                        query = Left(query, InStrRev(query, ",'###',", , vbTextCompare) - 1)
                    End If
                    'don't add SAFFilter if no field value is used
                    If Len(filterWFromField) > 0 Then filterW &= (If(Len(filterW) > 0, " AND ", "") & "(" & filterWFromField & ")")
                    ' Each extra condition is enclosed in brackets and joined with AND. The
                    ' condition from MakeFilter always comes last.
                    If Len(rightSide) > 0 Then filterW &= (If(Len(filterW) > 0, " AND ", "") & "(" & rightSide & ")")
                ElseIf Len(rightSide) > 0 Then
                    filterW &= (If(Len(filterW) > 0, " AND ", "") & "(" & rightSide & ")")
                End If

                ' The FROM and WHERE parts go back through pParams, and the select list is the
                ' return value.
                SAFServFunctions.ParamsValue(pParams, "From") = table
                SAFServFunctions.ParamsValue(pParams, "Where") = filterW

                Return query
            Case "GetLinkedTable"
                ' A failure in resolving or reading the linked object ends this branch with
                ' Nothing instead of reaching the general handler.
                On Error GoTo NO_LOOKUP_TABLE
                ' Reading a link field through Field returns its linked object. The object is also
                ' written into "LinkedTable" for the caller.
                linkedTb = Field(Convert.ToString(SAFServFunctions.ParamsValue(pParams, "FieldName")))
                SAFServFunctions.ParamsValue(pParams, "LinkedTable") = linkedTb
                Return linkedTb.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safOAMultilang)
NO_LOOKUP_TABLE:
                Return Nothing
            Case "GetFilterSelect"
                ' Removes every "#." prefix without regard to case and wraps the condition as
                ' Filter(ID;...) for ParseFields.
                sql = "Filter(ID;" & Replace(Trim(Convert.ToString(SAFServFunctions.ParamsValue(pParams, "Filter"))), "#.", "", , , vbTextCompare) & ")"
                Dim fParams As ISAFParams
                fParams = _safConnect.Parent.newISAFParams()
                ' The "23" tag makes ParseFields use the alias A23, which the SELECT A23.ID built
                ' below depends on.
                SAFServFunctions.ParamsValue(fParams, "SelectQuery") = "<<<23>>>" & sql
                SAFServFunctions.ParamsValue(fParams, "LeftJoin") = True
                ' Runs ParseFields on a separate parameter set, so the caller's pParams is left
                ' unchanged. Its From and Where outputs become a subquery that returns matching
                ' IDs.
                Call Execute("ParseFields", fParams, 0)
                sql = "SELECT A23.ID FROM " & Convert.ToString(SAFServFunctions.ParamsValue(fParams, "From")) & " WHERE " & Convert.ToString(SAFServFunctions.ParamsValue(fParams, "Where"))
                Return sql
            Case "LinkedFieldType"
                parent = _parent
                fldname = Convert.ToString(SAFServFunctions.ParamsValue(pParams, "Field"))
                ' A name without a dot is a field of the parent. A missing field gives -1. When an
                ' "SQLType" parameter is present, the field's link-type attribute is returned
                ' instead of its SAF type.
                If InStr(1, fldname, ".", vbBinaryCompare) = 0 Then
                    If Not parent.Fields.Exists(fldname) Then
                        Return -1
                    ElseIf Not SAFServFunctions.ParamsValue(pParams, "SQLType") Is Nothing Then
                        Return parent.Fields.Item(fldname).Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SafFALinkType)
                    End If
                    Return parent.Fields.Item(fldname).FType
                ElseIf Left(fldname, 4) = "Sum(" OrElse Left(fldname, 4) = "Avg(" Then
                    Return SAFTypeLibNET.SAFDataType.safDouble
                End If
                tbl = parent
                ' For a path such as "A.B.C", the loop follows the links of A and B, and C is
                ' looked up in the last object reached.
                fields = Split(fldname, ".", , vbBinaryCompare)
                For c = 0 To UBound(fields) - 1
                    lnkOBName = _safSQLConn.LinkOBName(Me, tbl.Fields.Item(fields(c)).LinkObject, "", "")
                    tbl = _safSQLConn.CachedISAFObject(lnkOBName)
                    If tbl Is Nothing Then
                        ' When the link target is not a cached object but a SELECT statement, the
                        ' column type is read from the first row of that query. A target that is
                        ' neither returns Nothing.
                        If lnkOBName Like "*SELECT * FROM*" Then
                            On Error Resume Next
                            rec = NewRecordset(Replace(lnkOBName, "SELECT ", "SELECT TOP 1 ", 1, -1, vbTextCompare), 0)
                            If Err.Number Then Return Nothing
                            ' The type name from the recordset is matched case-insensitively. With
                            ' "SQLType" the result is the SQL type name; otherwise it is the SAF
                            ' type. Text columns map to safMemo.
                            Select Case rec.FieldType(rec.FieldIndex(fields(UBound(fields))))
                                Case "date", "datetime"
                                    If Not SAFServFunctions.ParamsValue(pParams, "SQLType") Is Nothing Then
                                        retVal = "datetime"
                                    Else
                                        retVal = SAFTypeLibNET.SAFDataType.safDate
                                    End If
                                Case "integer", "int"
                                    If Not SAFServFunctions.ParamsValue(pParams, "SQLType") Is Nothing Then
                                        retVal = "int"
                                    Else
                                        retVal = SAFTypeLibNET.SAFDataType.safInteger
                                    End If
                                Case "nvarchar", "varchar"
                                    If Not SAFServFunctions.ParamsValue(pParams, "SQLType") Is Nothing Then
                                        retVal = "nvarchar"
                                    Else
                                        retVal = SAFTypeLibNET.SAFDataType.safMemo
                                    End If
                                Case Else
                                    If Not SAFServFunctions.ParamsValue(pParams, "SQLType") Is Nothing Then
                                        retVal = rec.FieldType(rec.FieldIndex(fields(UBound(fields))))
                                    End If
                            End Select
                            CloseRecordset(rec)
                            ' An unmatched column type without "SQLType" leaves retVal empty, and
                            ' it is reported as -1, the same as a missing field.
                            If retVal Is Nothing Then
                                retVal = -1
                            End If
                        End If
                        Return retVal
                    End If
                Next c
                If Not tbl.Fields.Exists(fields(UBound(fields))) Then
                    Return -1
                ElseIf Not SAFServFunctions.ParamsValue(pParams, "SQLType") Is Nothing Then
                    Return tbl.Fields.Item(fields(UBound(fields))).Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SafFALinkType)
                End If
                Return tbl.Fields.Item(fields(UBound(fields))).FType
            Case "LinkedTableName"
                parent = _parent
                fldname = Convert.ToString(SAFServFunctions.ParamsValue(pParams, "Field"))
                If InStr(1, fldname, ".", vbBinaryCompare) = 0 Then
                    Return parent.SAFType
                End If
                tbl = parent
                fields = Split(fldname, ".", , vbBinaryCompare)
                For i = 0 To UBound(fields) - 1
                    ' Each link segment is resolved through the cache in the same way as in
                    ' LinkedFieldType, and the final object's type name is the result.
                    tbl = _safSQLConn.CachedISAFObject(_safSQLConn.LinkOBName(Me, tbl.Fields.Item(fields(i)).LinkObject, "", ""))
                Next i
                Return tbl.SAFType
            Case "GetFields"
                Return _fields
            Case "LastLinkID"
                Return LastLinkID(pParams)
            Case "EnableLogging"
                _logEnabled = True
            Case "DisableLogging"
                _logEnabled = False
            Case "UpdateTableStruc"
                UpdateTableStruc(Convert.ToString(SAFServFunctions.ParamsValue(pParams, "Action")))
            Case "FillIndexInfo"
                ' Errors while collecting the defined indexes are skipped.
                On Error Resume Next
                ' FOR NOW ONLY SEARCH INDEXES
                parent = _parent
                ' Starts from the index definitions stored on the parent view, or from an empty
                ' set, and adds to them.
                _indexInfo = parent.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.safOAViewDefinitionIndex)
                If _indexInfo Is Nothing Then
                    _indexInfo = _safConnect.Parent.newISAFParams()
                End If
                For Each fld In _fields
                    ' Fields named U_ or I_ whose index is not tied to a link get a one-column
                    ' index named "I_<table>_<field>". A definition that already exists keeps
                    ' priority.
                    If (Left(fld.Name, 2) = "U_" OrElse Left(fld.Name, 2) = "I_") AndAlso fld.IndexType = SAFTypeLibNET.IndexTypeEnum.safITIndexWithoutLink Then
                        If Not _indexInfo.Exists("I_" & _tableName & "_" & fld.Name) Then
                            SAFServFunctions.ParamsValue(_indexInfo, "I_" & _tableName & "_" & fld.Name, "Field_1") = fld.Name
                        End If
                    End If
                Next
                ' From this point any error abandons the database comparison and ends the branch
                ' with Nothing.
                On Error GoTo SKIP_INDEXES
                If Trim(Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "Clustered"))) = "" Then
                        ' Tables whose names start with "L_" default both the clustered and the
                        ' primary key to IDREF. All other tables default them to ID.
                        If Left(_realTableName, 2) = "L_" Then
                            SAFServFunctions.ParamsValue(_indexInfo, "Clustered") = "IDREF"
                        Else
                            SAFServFunctions.ParamsValue(_indexInfo, "Clustered") = "ID"
                        End If
                    End If
                    If Trim(Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "Primary"))) = "" Then
                        If Left(_realTableName, 2) = "L_" Then
                            SAFServFunctions.ParamsValue(_indexInfo, "Primary") = "IDREF"
                        Else
                            SAFServFunctions.ParamsValue(_indexInfo, "Primary") = "ID"
                        End If
                    End If
                ' sp_helpindex returns one row per index, giving its name, a text description and
                ' a comma-separated key list.
                rec = NewRecordset("exec sp_helpindex N'" & Replace(_realTableName, "'", "''") & "'", 0)
                Do While Not rec.EOF
                    ' Index names starting "_WA_" are ignored altogether.
                    If Not Left(rec.StrField("Index_Name"), 4) = "_WA_" Then
                        ' Marks each database index as matching a definition (InDatabase) or as
                        ' existing only in the database (InDatabaseOnly).
                        If _indexInfo.Exists(rec.StrField("Index_Name")) Then
                            SAFServFunctions.ParamsValue(_indexInfo, rec.StrField("Index_Name"), "InDatabase") = True
                        Else
                            SAFServFunctions.ParamsValue(_indexInfo, rec.StrField("Index_Name"), "InDatabaseOnly") = True
                        End If
                        fields = Split(rec.StrField("Index_keys"), ",", , vbTextCompare)

                        Dim indexDef As ISAFParams = SAFServFunctions.ParamsObject(_indexInfo, rec.StrField("Index_Name"))

                        ' "nonclustered" contains "clustered", so both tests are needed to select
                        ' only the clustered index.
                        If InStr(rec.StrField("Index_description"), "clustered", vbTextCompare) <> 0 _
                         AndAlso InStr(rec.StrField("Index_description"), "nonclustered", vbTextCompare) = 0 Then
                            ' The clustered index counts as correct when its keys equal the
                            ' configured ones, or when its name carries none of the prefixes I_,
                            ' U_, C_ or PK_.
                            If Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "Clustered")) = Trim(rec.StrField("Index_keys")) _
                             OrElse (Left(rec.StrField("Index_Name"), 2) <> "I_" _
                                 AndAlso Left(rec.StrField("Index_Name"), 2) <> "U_" _
                                 AndAlso Left(rec.StrField("Index_Name"), 2) <> "C_" _
                                 AndAlso Left(rec.StrField("Index_Name"), 3) <> "PK_") Then
                                SAFServFunctions.ParamsValue(_indexInfo, "ClusteredOK") = True
                            End If
                            SAFServFunctions.ParamsValue(_indexInfo, "DatabaseClustered") = Trim(rec.StrField("Index_keys"))
                            SAFServFunctions.ParamsValue(_indexInfo, "ClusteredName") = Trim(rec.StrField("Index_Name"))
                            SAFServFunctions.ParamsValue(indexDef, "Clustered") = True
                        End If

                        If InStr(rec.StrField("Index_description"), "primary key", vbTextCompare) <> 0 Then
                            If Convert.ToString(SAFServFunctions.ParamsValue(_indexInfo, "Primary")) = Trim(rec.StrField("Index_keys")) Then
                                SAFServFunctions.ParamsValue(_indexInfo, "PrimaryOK") = True
                            End If
                            SAFServFunctions.ParamsValue(_indexInfo, "DatabasePrimary") = Trim(rec.StrField("Index_keys"))
                            SAFServFunctions.ParamsValue(_indexInfo, "PrimaryName") = Trim(rec.StrField("Index_Name"))
                            SAFServFunctions.ParamsValue(indexDef, "Primary") = True
                        End If

                        If InStr(rec.StrField("Index_description"), "unique key", vbTextCompare) <> 0 Then
                            SAFServFunctions.ParamsValue(indexDef, "Unique") = True
                        End If

                        For c = 0 To UBound(fields)
                            ' sp_helpindex marks descending key columns with "(-)". For example,
                            ' "Code(-)" is stored as Field_1 "Code" with Field_1_desc True.
                            If Right(Trim(fields(c)), 3) = "(-)" Then
                                SAFServFunctions.ParamsValue(indexDef, "Field_" & (c + 1)) = Left(Trim(fields(c)), Len(Trim(fields(c))) - 3)
                                SAFServFunctions.ParamsValue(indexDef, "Field_" & (c + 1) & "_desc") = True
                            Else
                                SAFServFunctions.ParamsValue(indexDef, "Field_" & (c + 1)) = Trim(fields(c))
                            End If
                        Next c
                    End If
                    rec.MoveNext()
                Loop
                CloseRecordset(rec)

                ' ADD FIELD NOT IN SAF
                For Each indexDet In _indexInfo
                    ' Flags whether at least one defined index with columns matches no database
                    ' index at all.
                    If Convert.ToString(SAFServFunctions.ParamsValue(indexDet, "Field_1")) <> "" _
                     AndAlso Not CBool(SAFServFunctions.ParamsValue(indexDet, "InDatabase")) _
                     AndAlso Not CBool(SAFServFunctions.ParamsValue(indexDet, "InDatabaseOnly")) Then
                        SAFServFunctions.ParamsValue(_indexInfo, "NewIndexDefined") = True
                        Exit For
                    End If
                Next indexDet

' Errors after the On Error GoTo above resume here, and the branch returns Nothing.
SKIP_INDEXES:
            Case "WriteField"
                ' THIS IS FOR WRITING FILES TO THE DATABASE
                On Error Resume Next
                fldname = Convert.ToString(SAFServFunctions.ParamsValue(pParams, "Field"))
                ' Accepts only names with exactly one dot, in the form LinkField.Column, where the
                ' column belongs to the object linked by that field.
                If InStr(1, fldname, ".", vbBinaryCompare) > 0 AndAlso InStr(1, fldname, ".", vbBinaryCompare) = InStrRev(fldname, ".", , vbBinaryCompare) Then
                    If Not _fieldInitDone Then _fields = Me.Fields
                    fld = _fields.Item(Left(fldname, InStr(1, fldname, ".", vbBinaryCompare) - 1))
                    If fld.LinkAttributes = SAFTypeLibNET.SAFFieldLinkAttributeEnum.safFLALinkedFile _
                     OrElse fld.LinkAttributes = SAFTypeLibNET.SAFFieldLinkAttributeEnum.safFLAFile Then
                        If fld.LinkObject = "SAFFile" Then
                            newValue = SAFServFunctions.ParamsValue(pParams, "Value")
                            ' i is the ID of the file record currently linked by this field, and 0
                            ' means no file is linked.
                            i = CInt(Field(fld.LinkProperty.Value))
                            ' A new SAFFile row is created only when none is linked and the value
                            ' is not empty. The empty cases are a zero-length FILEDATA array or an
                            ' empty name, path or file name. The comparisons ignore case.
                            If i = 0 AndAlso fld.LinkObject = "SAFFile" AndAlso Not (
                             (TypeName(newValue) = "Byte()" AndAlso fldname = "SAFFILE.FILEDATA" AndAlso CType(newValue, Byte()).Length = 0) _
                             OrElse ((fldname = "SAFFile.Name" OrElse fldname = "SAFFile.FILEPATH" OrElse fldname = "SAFFile.FILENAME") AndAlso Convert.ToString(newValue) = "")
                            ) Then
                                ' Inserts an all-default row and reads its new identity in the
                                ' same batch. If no row comes back, the write is abandoned with
                                ' Nothing.
                                rec = NewRecordset("INSERT INTO SAFFile DEFAULT VALUES;SELECT scope_identity() AS ID", 0)
                                If rec.EOF Then
                                    CloseRecordset(rec)
                                    Return Nothing
                                Else
                                    i = rec.Id
                                    ' Stores the new file ID in this record's link field so that
                                    ' later writes update the same row.
                                    Field(fld.LinkProperty.Value) = i
                                    CloseRecordset(rec)
                                End If
                            End If
                            ' The column type comes from LinkedFieldType, which reuses pParams;
                            ' its "Field" entry already holds the dotted name.
                            lnkType = CInt(Execute("LinkedFieldType", pParams, 0))
                            tmpStr = Mid(fldname, InStr(1, fldname, ".", vbBinaryCompare) + 1)
                            Dim tmpCommand As Command = New Command(_safSQLConn.connStr, "")
                            tmpCommand.AddParameter(FillParameter("ID", SAFTypeLibNET.SAFDataType.safInteger, i))
                            tmpCommand.AddParameter(FillParameter(tmpStr, lnkType, newValue))
                            tmpStr = tmpStr & "=@" & tmpStr
                            ' The column and ID are sent as parameters. For example, writing
                            ' "SAFFile.FILEDATA" runs "UPDATE SAFFile SET FILEDATA=@FILEDATA WHERE
                            ' ID=@ID".
                            tmpCommand.ExecuteSQL("UPDATE " & fld.LinkObject & " SET " & tmpStr & " WHERE ID=@ID")
                            tmpCommand.Close()
                            If _safSQLConn.LogActive AndAlso _logEnabled Then
                                ' Only the path and the name are logged; file data is never
                                ' written to the log.
                                If fldname = "SAFFILE.FILEPATH" OrElse fldname = "SAFFILE.NAME" Then
                                    _log = _log & vbNewLine & fldname & ": " & CStr(newValue)
                                End If
                            End If
                        End If
                    End If
                End If
        End Select
        Return retVal
ExitError:
        ' The handler receives the object type, the operation name and Erl for reporting.
        Select Case _safSQLConn.SAFObject_Err(DataConn, _safType & " -> Execute(" & pName & ")", Erl())
            Case SAFSQLConnect.ErrorResumeEnum.Resume
                ' Resume runs the failing statement again, and Resume Next continues after it.
                Resume
            Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
                Resume Next
        End Select
        ' Any other decision from the handler ends the call with Nothing.
        Return Nothing
    End Function
End Class
