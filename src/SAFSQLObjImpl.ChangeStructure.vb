Option Compare Text
#If TARGET_DB <> "INFORMIX" Then
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.ServFunctions
Partial Public Class SAFSQLObjImpl
    Implements ISAFObject

    ''' <summary>
    ''' Checks the live SQL Server table against the field list and, when they differ, rebuilds it.
    ''' It drops schema-bound views and constraints, renames the old table aside, creates the new
    ''' one through MakeTable, copies the shared columns, and moves triggers and grants across
    ''' before restoring the views and their index scripts. It returns True when it completes; after
    ''' a failure past the rename it tries to put the old table back under its real name and raises
    ''' the error again.
    ''' </summary>
    Public Function ChangeStructure(ByVal pFields As ISAFFields) As Boolean

        Dim l_NewFieldSize As Integer
        Dim l_RecCount As Integer
        Dim l_CurrField As ISAFField
        Dim l_Errno As Integer
        Dim l_StrucChange As Boolean
        Dim l_rs As IRecordset = Nothing
        Dim l_RsOldFields As IRecordset
        Dim l_RsNewFields As IRecordset
        Dim l_FieldList As String = ""
        Dim l_OldRowCount As Integer
        Dim l_ConstraintName As String
        Dim l_Table As Object
        Dim l_ErrStr As String
        Dim l_ErrSrc As String
        Dim l_ScriptBuf As String
        Dim l_TableCreated As Boolean
        Dim l_CurTableName As String
        Dim l_rsTemp As IRecordset
        Dim l_rsView As IRecordset
        Dim l_rsIndex As IRecordset
        Dim l_rsTriggertext As IRecordset
        Dim l_Pass As Integer
        Dim l_strText As String
        Dim l_rsConstraint As IRecordset
        Dim l_rsKeyName As IRecordset
        Dim l_rsConstraintInfo As IRecordset
        l_CurTableName = ""
        ' A Nothing argument keeps the fields already held in _fields.
        If Not (pFields Is Nothing) Then
            _fields = pFields
        End If

        Dim l_WasLoaded As Boolean = False

        ' The connection's StrucChange flag can force a rebuild even when every column matches.
        l_StrucChange = _safSQLConn.StrucChange

        Dim l_NewIndexDefined As Boolean = False
        On Error GoTo SAFObject_Err

        ' An open recordset is closed before the schema changes and reopened through Init at the
        ' end, so a caller that had data loaded gets it back.
        If Not _rec Is Nothing Then
            l_WasLoaded = True
            CloseRecordset(_rec)
            _rec = Nothing
        End If

        ' Buffered SQL is sent first so pending statements run against the existing table before
        ' it is renamed.
        _safSQLConn.SQLBufferCommit()

        ' Reads each existing column's type, lengths and default; the same recordset is searched
        ' later with Find to detect fields that have no server column.
        l_rsConstraintInfo = NewRecordset("SELECT COLUMN_NAME, DATA_TYPE, CHARACTER_OCTET_LENGTH AS OCTET_LENGTH, CHARACTER_MAXIMUM_LENGTH AS CHAR_LENGTH, COLUMN_DEFAULT FROM INFORMATION_SCHEMA.COLUMNS WHERE Table_Name = '" + UCase(_realTableName) + "'", 0)

        ' The fields collection carries this mark while server columns are merged into it, and the
        ' mark is removed right after the loop.
        _fields.Attributes(ISAFFieldsAttributeEnum.SAF_FIELDS_CHANGESTRUCTURE) = True

        With l_rsConstraintInfo
            Do While Not .EOF
                Dim l_FieldName As String = .StrField("COLUMN_NAME")
                Dim l_DataType As String = .StrField("DATA_TYPE")
                l_NewFieldSize = .FieldValue("CHAR_LENGTH")
                Dim l_OctetLength As Integer = .FieldValue("OCTET_LENGTH")

                ' A server column missing from the field list is adopted as a field only if its
                ' name starts with U_ or I_, ends with an underscore and three characters, or its
                ' type is uniqueidentifier; any other unknown column forces a rebuild.
                If _fields.Item(l_FieldName) Is Nothing Then
                    If Left(l_FieldName, 2) = "U_" OrElse Left(l_FieldName, 2) = "I_" OrElse l_FieldName Like "*_???" OrElse l_DataType = "uniqueidentifier" Then
                        l_CurrField = New SAFSQLField
                        l_CurrField.Name = l_FieldName
                        ' The server's data type is stored on the field, so later runs compare
                        ' against it.
                        l_CurrField.Attributes(ISAFFieldAttributeEnum.SAF_FIELD_FROMCHANGESTRUCTURE) = l_DataType
                        ' Size takes the smaller of the character and octet lengths, e.g.
                        ' character length 100 with octet length 50 gives 50; ntext and columns
                        ' without a character length get no size.
                        If Not .IsNull("CHAR_LENGTH") AndAlso l_DataType <> "ntext" Then
                            If l_NewFieldSize <= l_OctetLength Then
                                l_CurrField.Size = l_NewFieldSize
                            Else
                                l_CurrField.Size = l_OctetLength
                            End If
                        End If
                        _fields.Add(l_CurrField)
                    Else
                        l_StrucChange = True
                    End If
                Else

                    l_CurrField = _fields.Item(l_FieldName)
                    With l_CurrField
                        ' A user-defined field always forces a rebuild.
                        If .Attributes(ISAFFieldAttributeEnum.SAF_FIELD_USER) Then
                            l_StrucChange = True
                        ElseIf Left(Convert.ToString(.Attributes(ISAFFieldAttributeEnum.SAF_FIELD_FROMCHANGESTRUCTURE)), 3) <> Left(l_DataType, 3) Then
                            ' For a field recorded as ntext, a server type other than nvarchar
                            ' forces a rebuild only when its character length is not -1; every
                            ' other prefix mismatch, ntext against nvarchar included, forces one.
                            If Convert.ToString(.Attributes(ISAFFieldAttributeEnum.SAF_FIELD_FROMCHANGESTRUCTURE)) = "ntext" AndAlso l_DataType <> "nvarchar" Then ' Has to be NVARCHAR not NTEXT
                                If l_NewFieldSize <> -1 Then
                                    l_StrucChange = True
                                End If
                            Else
                                l_StrucChange = True
                            End If
                        ElseIf InStr(Convert.ToString(.Attributes(ISAFFieldAttributeEnum.SAF_FIELD_FROMCHANGESTRUCTURE)), "CHAR") Then
                            If l_NewFieldSize <= l_OctetLength Then
                                l_NewFieldSize = l_NewFieldSize
                            Else
                                l_NewFieldSize = l_OctetLength
                            End If
                            If .Size > l_NewFieldSize Then
                                If .Size <> 0 OrElse l_NewFieldSize <> 127 Then
                                    l_StrucChange = True
                                End If
                            ElseIf l_NewFieldSize > .Size Then
                                .Size = l_NewFieldSize
                            End If
                        End If
                        ' Defaults are compared only while no change has been found; doubled
                        ' parentheses are unwrapped first, e.g. "((0))" becomes "(0)", and a null
                        ' default compares as "<null>".
                        If Not l_StrucChange Then
                            Dim l_SQLField As SAFSQLField = l_CurrField
                            Dim l_DefQ As String
                            l_DefQ = If(l_rsConstraintInfo.IsNull("COLUMN_DEFAULT"), "<null>", l_rsConstraintInfo.StrField("COLUMN_DEFAULT"))
                            If Left(l_DefQ, 2) = "((" Then
                                Do While Left(l_DefQ, 2) = "(("
                                    l_DefQ = Replace(Replace(l_DefQ, "))", ")"), "((", "(")
                                Loop
                            End If
                            ' A differing default forces a rebuild, except that a field whose
                            ' default is the 1899-12-30 literal accepts either of the two
                            ' spellings listed.
                            If l_SQLField.DefaultString <> l_DefQ Then
                                If l_SQLField.DefaultString = "('1899-12-30 00:00:00.000')" Then
                                    If l_DefQ <> "('Dec 30 1899 12:00AM')" AndAlso l_DefQ <> "('1899-12-30 00:00:00.000')" Then
                                        l_StrucChange = True
                                    End If
                                ElseIf l_SQLField.DefaultString <> "('1899-12-30 00:00:00.000')" Then
                                    l_StrucChange = True
                                End If
                            End If
                        End If
                        ' For SAFFile, a FILEGUID server column flagged is_rowguidcol sets
                        ' ROWGUIDCOL on the FILEDATA field and ROWGUID on the FILEGUID field.
                        If _tableName = "SAFFile" AndAlso .Name = "FILEDATA" Then
                            l_rsNewFields = NewRecordset("SELECT name FROM sys.columns WHERE is_rowguidcol = 1 AND OBJECT_NAME(object_id) = N'SAFFile' AND name = N'FILEGUID'", 0)
                            If Not l_rsNewFields.EOF Then
                                .Attributes(ISAFFieldAttributeEnum.SAF_FIELD_ROWGUIDCOL) = True
                            End If
                            CloseRecordset(l_rsNewFields)
                        End If
                        If _tableName = "SAFFile" AndAlso .Name = "FILEGUID" Then
                            l_rsNewFields = NewRecordset("SELECT name FROM sys.columns WHERE is_rowguidcol = 1 AND OBJECT_NAME(object_id) = N'SAFFile' AND name = N'FILEGUID'", 0)
                            If Not l_rsNewFields.EOF Then
                                .Attributes(ISAFFieldAttributeEnum.SAF_FIELD_ROWGUID) = True
                            End If
                            CloseRecordset(l_rsNewFields)
                        End If
                    End With
                End If
                .MoveNext()
            Loop
        End With
        _fields.Attributes(ISAFFieldsAttributeEnum.SAF_FIELDS_CHANGESTRUCTURE) = False

        ' With no change found yet, every field whose FType is below 1000 and that is neither
        ' computed, calculated nor user-defined must exist on the server; the first one missing
        ' forces a rebuild, and errors are ignored during the scan.
        If Not l_StrucChange Then
            On Error Resume Next
            For Each l_CurrField In _fields
                If CInt(l_CurrField.FType) < 1000 AndAlso Not l_CurrField.Attributes(ISAFFieldAttributeEnum.SAF_FIELD_COMPUTED) AndAlso Not l_CurrField.Attributes(ISAFFieldAttributeEnum.SAF_FIELD_CALCULATED) AndAlso Not l_CurrField.Attributes(ISAFFieldAttributeEnum.SAF_FIELD_USER) Then
                    If Not l_rsConstraintInfo.Find("COLUMN_NAME='" + UCase(l_CurrField.Name) + "'") Then
                        l_StrucChange = True
                        Exit For
                    End If
                End If
            Next
            On Error GoTo SAFObject_Err
        End If

        CloseRecordset(l_rsConstraintInfo)

        ' Index information is filled once on demand; a newly defined index leads only to index
        ' creation, while a failed ClusteredOK or PrimaryOK check forces a full rebuild.
        If _indexInfo Is Nothing Then
            Execute("FillIndexInfo", Nothing, 0)
        End If
        If l_StrucChange = False Then
            If ParamsValue(_indexInfo, "NewIndexDefined") Then
                l_NewIndexDefined = True
            End If
            If ParamsValue(_indexInfo, "ClusteredOK") AndAlso ParamsValue(_indexInfo, "PrimaryOK") Then

            Else
                l_StrucChange = True
            End If
        End If

        l_rsIndex = Nothing

        If l_StrucChange = True Then 'Copy the existing table and record to let the user see the table and record at the time the structure changes are made.

            ' The old table is renamed to Upd_ plus the table name, two underscores and a random
            ' number from 1 to 100, e.g. Orders becomes Upd_Orders__42.
            Randomize()

            l_CurTableName = "Upd_" + _realTableName + "__" + Convert.ToString(Int(100 * Rnd() + 1))

            ' Errors are ignored while dependent objects are removed, so a missing view or
            ' constraint does not stop the rebuild.
            On Error Resume Next 'If View is not there flow to next line and if some other error then raise error to prompt the user.

            ' Schema-bound views over the table are dropped; their definitions stay in l_rsView,
            ' and their index scripts from IndexScripts stay in l_rsIndex, and the view recordset
            ' is rewound so both can be replayed after the copy.
            l_rsView = NewRecordset("SELECT * FROM INFORMATION_SCHEMA.VIEWS V INNER JOIN INFORMATION_SCHEMA.VIEW_TABLE_USAGE VTU ON V.TABLE_NAME = VTU.VIEW_NAME WHERE V.VIEW_DEFINITION LIKE '%WITH SCHEMABINDING%' AND VTU.TABLE_NAME = '" + _realTableName + "'", 0)


            With l_rsView
                If Not .EOF Then
                    l_rsIndex = NewRecordset("SELECT S.Script FROM INFORMATION_SCHEMA.VIEWS V INNER JOIN INFORMATION_SCHEMA.VIEW_TABLE_USAGE VTU ON V.TABLE_NAME = VTU.VIEW_NAME INNER JOIN IndexScripts S ON S.TableName = VTU.VIEW_NAME WHERE V.VIEW_DEFINITION LIKE '%WITH SCHEMABINDING%' AND VTU.TABLE_NAME = '" + _realTableName + "'", 0)
                    If Err.Number <> 0 Then
                        l_rsIndex = Nothing
                    End If
                    Do While Not .EOF
                        SQLExecute("DROP VIEW " + .StrField("VIEW_NAME"))
                        .MoveNext()
                    Loop
                    .MoveFirst()

                End If
            End With

            ' Code to get all constraints on the table and delete them before changing the structure. Otherwise it was giving errors if there were constraints on columns.

            l_rsTemp = NewRecordset("exec sp_helpconstraint '" + _realTableName + "'", 3)


            ' Each row's first field is split at the colon; the part before it becomes the table
            ' reference with its first segment bracketed, e.g. "Sales.dbo.Orders:FK_X" gives ALTER
            ' TABLE [Sales].dbo.Orders DROP CONSTRAINT FK_X.
            If Not l_rsTemp.EOF Then
                With l_rsTemp
                    Do While Not .EOF
                        l_ConstraintName = Left(.StrField(0), InStr(.StrField(0), ":", vbTextCompare) - 1)
                        If InStr(l_ConstraintName, ".dbo.", vbTextCompare) Then
                            l_ConstraintName = "[" + Left(l_ConstraintName, InStr(1, l_ConstraintName, ".dbo.", vbTextCompare) - 1) + "]" + Mid(l_ConstraintName, InStr(1, l_ConstraintName, ".dbo.", vbTextCompare))
                        Else
                            l_ConstraintName = "[" + Left(l_ConstraintName, InStr(1, l_ConstraintName, ".", vbTextCompare) - 1) + "]" + Mid(l_ConstraintName, InStr(1, l_ConstraintName, ".", vbTextCompare))
                        End If
                        SQLExecute("ALTER TABLE " + l_ConstraintName + " DROP CONSTRAINT " + Mid(.StrField(0), InStr(.StrField(0), ":", vbTextCompare) + 1))
                        .MoveNext()
                    Loop
                End With
            End If

            ' A leftover table with the chosen backup name is dropped so the rename does not
            ' collide with it.
            If Trim(l_CurTableName) <> "" Then
                SQLExecute("IF OBJECT_ID (N'" + l_CurTableName + "', N'U') IS NOT NULL DROP TABLE " + l_CurTableName)
            End If

            ' The table's remaining dbo constraints, and then the PK_ key found through
            ' sysobjects, are also dropped before the rename.
            l_rsConstraint = NewRecordset("SELECT constraint_name FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS WHERE TABLE_SCHEMA = 'dbo' AND TABLE_NAME = '" + _realTableName + "'", 0)
            With l_rsConstraint
                Do While Not .EOF
                    SQLExecute("ALTER TABLE " + _realTableName + " DROP CONSTRAINT " + .StrField("constraint_name"))
                    .MoveNext()
                Loop
            End With
            CloseRecordset(l_rsConstraint)

            l_rsKeyName = NewRecordset("SELECT A.Name FROM sysobjects A INNER JOIN sysobjects B ON A.id = B.parent_obj WHERE B.Name = 'PK_" + _realTableName + "'", 0)

            If Not l_rsKeyName.EOF Then
                SQLExecute("ALTER TABLE dbo." + l_rsKeyName.StrField("Name") + " DROP CONSTRAINT PK_" + _realTableName)
            End If

            CloseRecordset(l_rsKeyName)

            ' From here an error jumps to the handler, which restores the old table once
            ' l_TableCreated is set.
            On Error GoTo SAFObject_Err

            SQLExecute("EXEC sp_rename '" + _realTableName + "', '" + l_CurTableName + "'")

            ' The flag is set before MakeTable, so a failure while the new table is being created
            ' still triggers the restore.
            l_TableCreated = True
            MakeTable(_fields, True, False, False) ' The new (empty) table.

            ' The copy list keeps only columns present in both new and old tables, bracketed and
            ' comma-joined, e.g. "[ID],[NAME]"; columns dropped from the structure lose their
            ' data.
            l_rsNewFields = NewRecordset("SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE Table_Name = '" + UCase(_realTableName) + "'", 0)

            l_rsOldFields = NewRecordset("SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE Table_Name = '" + UCase(l_CurTableName) + "'", 0)

            With l_rsNewFields
                Do While Not .EOF
                    l_rsOldFields.MoveFirst()
                    l_rsOldFields.Find("COLUMN_NAME='" + UCase(.StrField("COLUMN_NAME")) + "'")
                    If Not l_rsOldFields.EOF Then
                        l_FieldList = l_FieldList & "[" & .StrField("COLUMN_NAME") & "],"
                    End If
                    .MoveNext()
                Loop
            End With

            CloseRecordset(l_rsNewFields)
            CloseRecordset(l_rsOldFields)
            ' With no shared column, no data, triggers or grants are moved, and the old table
            ' stays under its backup name.
            If Len(l_FieldList) > 0 Then
                l_FieldList = Left(l_FieldList, Len(l_FieldList) - 1)
                ' Copy, trigger, grant and backup-drop steps run in one connection transaction
                ' that is committed only if no error occurred.
                Connection.beginTran(_safSQLConn.connStr)
                l_OldRowCount = SQLGetInt("SELECT Count(*) AS C FROM " + l_CurTableName)
                If l_OldRowCount > 0 Then
                    l_ScriptBuf = "SET NOCOUNT ON;" + ControlChars.CrLf
                    ' IDENTITY_INSERT is switched on around the copy so identity values are kept,
                    ' except for tables whose name starts with L_.
                    If Left(_realTableName, 2) <> "L_" Then
                        l_ScriptBuf = l_ScriptBuf + "SET IDENTITY_INSERT " + _realTableName + " ON;" + ControlChars.CrLf
                    End If
                    l_ScriptBuf = l_ScriptBuf + "INSERT INTO " + _realTableName + " (" + l_FieldList + ") SELECT " + l_FieldList + " FROM " + l_CurTableName + ";" + ControlChars.CrLf
                    If Left(_realTableName, 2) <> "L_" Then
                        l_ScriptBuf = l_ScriptBuf + "SET IDENTITY_INSERT " + _realTableName + " OFF;" + ControlChars.CrLf
                    End If
                    ' From here errors are checked through Err; a failed copy, or a row count that
                    ' differs between the new and old table, goes to g_trytable.
                    On Error Resume Next
                    SQLExecute(l_ScriptBuf)

                    If Err.Number <> 0 Then
                        GoTo g_trytable
                    End If

                    l_rsTemp = NewRecordset("SELECT (SELECT Count(*) FROM " + _realTableName + ") AS C_New, (SELECT Count(*) FROM " + l_CurTableName + ") AS C_Old ", 0)
                    If CInt(l_rsTemp.FieldValue("C_New")) <> CInt(l_rsTemp.FieldValue("C_Old")) Then
                        GoTo g_trytable
                    End If
                End If

                ' Triggers not prefixed SAF_ have their text joined from the sp_helptext rows, are
                ' dropped from the backup table and are then executed again from that text.
                l_rsTemp = NewRecordset("exec sp_helptrigger '" + l_CurTableName + "'", 0)

                With l_rsTemp
                    Do While Not .EOF
                        If Left(l_rsTemp.StrField("trigger_name"), 4) <> "SAF_" Then
                            l_rsTriggertext = NewRecordset("exec sp_helptext '" + l_rsTemp.StrField("trigger_owner") + "." + l_rsTemp.StrField("trigger_name") + "'", 0)
                            l_strText = ""
                            Do While Not l_rsTriggertext.EOF
                                l_strText = l_strText + l_rsTriggertext.StrField("Text")
                                l_rsTriggertext.MoveNext()
                            Loop
                            CloseRecordset(l_rsTriggertext)
                            SQLExecute("DROP TRIGGER " + l_rsTemp.StrField("trigger_owner") + "." + l_rsTemp.StrField("trigger_name"))
                            SQLExecute(l_strText)
                        End If
                        .MoveNext()
                    Loop
                End With
                CloseRecordset(l_rsTemp)

                ' Grants on the backup table, except those to SAFUser, are repeated on the new
                ' table; GRANT_WGO becomes GRANT with WITH GRANT OPTION.
                l_rsTemp = _safSQLConn.GetTablePermissions(l_CurTableName)

                With l_rsTemp
                    Do While Not .EOF
                        If l_rsTemp.StrField("Grantee") <> "SAFUser" Then
                            If Trim(l_rsTemp.StrField("ProtectType")) = "GRANT_WGO" Then
                                SQLExecute("GRANT " & l_rsTemp.StrField("Action") & " ON " & _realTableName & " TO " & l_rsTemp.StrField("Grantee") & " WITH GRANT OPTION")
                            Else
                                SQLExecute(l_rsTemp.StrField("ProtectType") & " " & l_rsTemp.StrField("Action") & " ON " & _realTableName & " TO " & l_rsTemp.StrField("Grantee"))
                            End If
                        End If
                        .MoveNext()
                    Loop
                End With

                CloseRecordset(l_rsTemp)

                If Trim(l_CurTableName) <> "" Then
                    SQLExecute("IF OBJECT_ID (N'" + l_CurTableName + "', N'U') IS NOT NULL DROP TABLE " + l_CurTableName)
                End If

                ' Only an error-free run commits; the saved view definitions are then executed
                ' again, followed by their index scripts.
                If Err.Number = 0 Then
                    Connection.commitTran()

                    If Not l_rsView Is Nothing Then
                        With l_rsView
                            Do While Not .EOF
                                SQLExecute(.StrField("VIEW_DEFINITION"))
                                .MoveNext()
                            Loop
                        End With

                        CloseRecordset(l_rsView)

                        If Not l_rsIndex Is Nothing Then
                            With l_rsIndex
                                Do While Not .EOF
                                    SQLExecute(.StrField("Script"))
                                    .MoveNext()
                                Loop
                            End With

                            CloseRecordset(l_rsIndex)

                        End If
                    End If
                Else
' Error details are saved before rollback and restore can change Err, then raised again with both
' table names, e.g. "Converting Upd_Orders__42 -> Orders: " followed by the message.
g_trytable:
                    l_Errno = Err.Number
                    l_ErrStr = Err.Description
                    l_ErrSrc = Err.Source

                    Connection.rollbackTran()

                    ' The restore drops the new table and renames the backup back in a separate
                    ' transaction.
                    If l_TableCreated Then
                        Connection.beginTran(_safSQLConn.connStr)
                        SQLExecute("DROP TABLE " + _realTableName)
                        SQLExecute("EXEC sp_rename '" + l_CurTableName + "', '" + _realTableName + "'")
                        Connection.commitTran()
                    End If
                    On Error GoTo 0
                    Err.Raise(l_Errno, l_ErrSrc, "Converting " & l_CurTableName & " -> " & _realTableName & ": " & l_ErrStr)
                    Exit Function
                End If
            End If
            ' Cleared so that a later error no longer makes the handler restore the backup.
            l_TableCreated = False
        End If
        ' Indexes and views are built after the data copy, and ResetFieldInfo then runs on the
        ' connection.
        If l_StrucChange OrElse l_NewIndexDefined Then
            MakeTable(_fields, False, True, False) ' The Index and View on the new (empty) table is created without FILL so that no data is recieved from Parameter server

            _safConnect.Execute("ResetFieldInfo", Nothing)

            ' For GDocument and tables starting with L_, each document table is asked twice to
            ' update its views and then its indexes, with errors ignored.
            If _tableName = "GDocument" OrElse Left(_realTableName, 2) = "L_" Then

                ' Remove for View called AND Child of Parent View cause of error
                On Error Resume Next
                Dim l_view As ISAFParams = _safConnect.Parent.NewISAFParams
                Dim l_tableObject As ISAFObject
                For l_Pass = 1 To 2
                    For Each l_Table In _safConnect.Parent.TableInfos
                        If ParamsValue(CType(l_Table, ISAFParams), "isDocument") Then
                            l_tableObject = _safConnect.Parent.NewObject(CType(l_Table, ISAFParams).Name)
                            ParamsValue(l_view, "Action") = "Update_View"
                            l_tableObject.Execute("UpdateTableStruc", l_view, 0)
                            ParamsValue(l_view, "Action") = "Update_Index"
                            l_tableObject.Execute("UpdateTableStruc", l_view, 0)

                        End If
                    Next
                Next
                On Error GoTo SAFObject_Err
            End If
        End If


        If Not l_rs Is Nothing Then CloseRecordset(l_rs)



        ' If a recordset was open at the start, Init reopens the data and l_RecCount reads its
        ' RecordCount.
        If l_WasLoaded Then

            Init()

            l_RecCount = _rec.RecordCount

        End If

        Return True

' The handler keeps the error details and ignores errors during cleanup; if the new table was
' created, it drops that table when it exists and renames the backup back before raising the error
' again.
SAFObject_Err:
        l_Errno = Err.Number
        l_ErrStr = Err.Description
        l_ErrSrc = Err.Source

        On Error Resume Next

        If l_TableCreated Then
            l_rsTemp = NewRecordset("SELECT object_id('dbo." + _realTableName + "') AS ID", 0)

            If Not l_rsTemp.IsNull("ID") Then
                SQLExecute("DROP TABLE " + _realTableName)

            End If

            CloseRecordset(l_rsTemp)
            SQLExecute("EXEC sp_rename '" + l_CurTableName + "', '" + _realTableName + "'")
        End If


        Err.Raise(l_Errno, l_ErrSrc, l_ErrStr)
        Select Case _safSQLConn.SAFObject_Err(DataConn, _safType + " -> ChangeStructure", Erl)

            Case SAFSQLConnect.ErrorResumeEnum.Resume

                Resume

            Case SAFSQLConnect.ErrorResumeEnum.ResumeNext

                Resume Next

        End Select

        Return False

    End Function

End Class
#End If
