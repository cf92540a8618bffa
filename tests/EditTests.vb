' Records changed through the example host's objects: add, change, delete, documents, linked
' fields, object commands, DeleteAll, transactions; then the rules they rest on.
Public Class EditTests

    ''' <summary>
    ''' Builds a bare field definition; a size of 0 is left for types that take no length.
    ''' </summary>
    Private Shared Function Fld(name As String, t As SAFDataType, Optional size As Integer = 0) As ISAFField
        Return New SAFSQLField With {.Name = name, .FType = t, .Size = size}
    End Function

    ''' <summary>
    ''' A SAF_OBJECT field pointing at a table, with a query that finds the linked record by ID and
    ''' a LinkProperty whose value names the local column holding that ID.
    ''' </summary>
    Private Shared Function Link(name As String, table As String, idField As String) As ISAFField
        Dim f = Fld(name, SAFDataType.SAF_OBJECT)
        f.LinkObject = table : f.LinkQuery = "ID=<?>"
        f.LinkProperty.Name = "ID" : f.LinkProperty.Value = idField : f.LinkProperty.FType = SAFDataType.SAF_OBJECT
        Return f
    End Function

    ''' <summary>
    ''' Collects the fields, in the order given, into a table definition for the host.
    ''' </summary>
    Private Shared Function Def(ParamArray fs() As ISAFField) As TableDef
        Dim c As New SAFSQLFields()
        For Each f In fs
            c.Add(f)
        Next
        Return New TableDef With {.Fields = c}
    End Function

    ''' <summary>A database with the tables Item, Grp (groups Item links to) and Ord (orders of items),
    ''' known to the host.</summary>
    Private Shared Function Db() As Host
        Dim h = TestDb.Open(TestDb.Create())
        ' Item has a plain int I_Group and an IDGrp that the field list below marks as a link; Grp
        ' gets the IDs 1 and 2.
        Sql(h, "CREATE TABLE Item (ID int IDENTITY(1,1) PRIMARY KEY, SYS_FLAGS int NULL, Code nvarchar(5) NULL, Name nvarchar(50) NULL, Born datetime NULL, Active tinyint NULL, Price float NULL, I_Group int NULL, IDGrp int NULL, IDSAFFile int NULL, Pic varbinary(max) NULL)",
            "CREATE TABLE Grp (ID int IDENTITY(1,1) PRIMARY KEY, Code nvarchar(5) NULL, Name nvarchar(50) NULL)",
            "CREATE TABLE Ord (ID int IDENTITY(1,1) PRIMARY KEY, IDItem int NULL)",
            "INSERT INTO Grp (Code, Name) VALUES ('G1', 'Group 1')", "INSERT INTO Grp (Code, Name) VALUES ('G2', 'Group 2')")
        Dim idFile = Fld("IDSAFFile", SAFDataType.SAFDT_I4)
        ' IDSAFFile is indexed allowing duplicates and NULLs.
        idFile.IndexType = IndexTypeEnum.SAF_Index_Duplicate_Asc_Nulls
        Dim idGrp = Fld("IDGrp", SAFDataType.SAFDT_I4)
        idGrp.Attributes(ISAFFieldAttributeEnum.SAFFieldIsLink) = True
        Dim file = Link("SAFFile", "SAFFile", "IDSAFFile")
        ' safFLAFile marks the SAFFile link as a file link, through which WriteField stores data
        ' in SAFFile.
        file.LinkAttributes = SAFFieldLinkAttributeEnum.safFLAFile
        h.Tables("Item") = Def(Fld("ID", SAFDataType.SAFDT_I4), Fld("SYS_FLAGS", SAFDataType.SAFDT_I4), Fld("Code", SAFDataType.SAF_TEXT, 5), Fld("Name", SAFDataType.SAF_TEXT, 50),
                               Fld("Born", SAFDataType.SAF_DATE), Fld("Active", SAFDataType.SAF_BOOL), Fld("Price", SAFDataType.SAFDT_Double), Fld("I_Group", SAFDataType.SAFDT_I4),
                               idGrp, Link("Grp", "Grp", "IDGrp"), idFile, file, Fld("Pic", SAFDataType.SAFDT_Array))
        h.Tables("Grp") = Def(Fld("ID", SAFDataType.SAFDT_I4), Fld("Code", SAFDataType.SAF_TEXT, 5), Fld("Name", SAFDataType.SAF_TEXT, 50))
        h.Tables("Grp").IsRegister = True
        h.Tables("SAFFile") = Def(Fld("ID", SAFDataType.SAFDT_I4), Fld("Name", SAFDataType.SAF_TEXT, 255), Fld("FILEDATA", SAFDataType.SAFDT_Array))
        Return h
    End Function

    Private Shared Function Open(h As Host, table As String) As ISAFObject
        Dim o = h.NewObject(table)
        Assert.True(o.Init())
        Return o
    End Function

    ''' <summary>Item records with these codes (and group 1), the object on the last one.</summary>
    Private Shared Function Items(h As Host, ParamArray codes() As String) As ISAFObject
        ' Each AddNew with Update inserts one row, so on a fresh database the codes get IDs 1, 2
        ' and on in order.
        Dim o = Open(h, "Item")
        For Each c In codes
            Assert.True(o.AddNew())
            o("Code") = c : o("Name") = "Name " & c : o("IDGrp") = 1
            Assert.True(o.Update())
        Next
        Return o
    End Function

    Private Shared Function Log(h As Host, action As Action, Optional type As String = "Item") As String
        h.Conn.Execute("BeginLog", Params(h, "SAFType", type))
        action()
        h.Conn.Execute("CommitLog", h.newISAFParams())
        ' Returns every description logged under the type, joined with "|", so earlier rows of the
        ' type join in too.
        Return String.Join("|", TestDb.Rows(h, "SELECT Description FROM SAFLog WHERE SAFType = '" & type & "'", "Description"))
    End Function

    ' ---- jobs ---------------------------------------------------------------------------------

    <Fact>
    Public Sub AddNewInsertsAndUpdateWritesTheChangedFields()
        Dim h = Db()
        Dim o = Items(h, "A")
        o("Name") = "Changed"
        Assert.True(o.Update())
        Assert.Equal(1, o.Count)
        Assert.Equal("Changed", o("Name"))
        ' Update after AddNew leaves the object on the record, so the next Update changes that row
        ' instead of adding one.
        Assert.Equal({"1|A|Changed"}, TestDb.Rows(h, "SELECT * FROM Item", "ID", "Code", "Name"))
        Sql(h, "CREATE UNIQUE INDEX UX_Item_Code ON Item (Code)")
        Assert.True(o.AddNew())
        o("Code") = "A"
        Assert.False(o.Update())
        ' The server's duplicate key error comes back as False from Update, with this text in the
        ' error description attribute.
        Assert.Equal("Field value must be unique", o.Attributes(ISAFObjectAttributeEnum.SYSISafobjectErrorDescription))
    End Sub

    <Fact>
    Public Sub GenericObjectAddsARecordWithOrWithoutFields()
        Dim h = Db()
        Dim o = h.InitObject("SELECT * FROM Item", "", "", "", SAFRecordSetType.DBCustomRS)
        Assert.True(o.AddNew())
        ' With no field set the Update still inserts a row, ID 1, whose Name stays NULL.
        Assert.True(o.Update())
        Assert.True(o.AddNew())
        o("Name") = "Generic"
        Assert.True(o.Update())
        Assert.Equal({"1|", "2|Generic"}, TestDb.Rows(h, "SELECT * FROM Item", "ID", "Name"))
        ' Naming the table and a filter reads the second record back.
        Assert.Equal("Generic", h.InitObject("SELECT * FROM Item", "ID = 2", "", "Item", SAFRecordSetType.DBCustomRS)("Name"))
    End Sub

    <Fact>
    Public Sub DocumentGetsItsGDocumentRowThenItsLRowAndReadsAndLogsBoth()
        Dim h = Db()
        Sql(h, "CREATE TABLE L_Invoice (IDREF int PRIMARY KEY, Amount float NULL)",
            "CREATE VIEW Invoice AS SELECT G.*, L.Amount FROM GDocument G JOIN L_Invoice L ON L.IDREF = G.ID")
        ' Marked ISAFFAGDocument, these two fields are written to the GDocument row rather than to
        ' L_Invoice.
        Dim docNo = Fld("SourceDocNo", SAFDataType.SAF_TEXT, 50), docDate = Fld("DocDate", SAFDataType.SAF_DATE)
        docNo.Attributes(ISAFFieldAttributeEnum.ISAFFAGDocument) = True
        docDate.Attributes(ISAFFieldAttributeEnum.ISAFFAGDocument) = True
        h.Tables("Invoice") = Def(Fld("ID", SAFDataType.SAFDT_I4), Fld("Amount", SAFDataType.SAFDT_Double), docNo, docDate)
        h.Tables("Invoice").IsDocument = True
        ' The OTHER row takes GDocument ID 1, so the invoice's ID 2 shows that L_Invoice.IDREF
        ' follows the new GDocument row.
        Sql(h, "INSERT INTO GDocument (SourceDocNo) VALUES ('OTHER')")
        Dim d = Open(h, "Invoice")
        Assert.True(d.AddNew())
        d("Amount") = 12.5 : d("SourceDocNo") = "INV-1" : d("DocDate") = #2024-03-05#
        Assert.True(d.Update())
        Assert.Equal({"1|OTHER", "2|INV-1"}, TestDb.Rows(h, "SELECT * FROM GDocument", "ID", "SourceDocNo"))
        Assert.Equal({"2|12.5"}, TestDb.Rows(h, "SELECT * FROM L_Invoice", "IDREF", "Amount"))
        ' Reopened, the record is read through the Invoice view joining both tables.
        d = Open(h, "Invoice")
        Assert.Equal("INV-1|" & #2024-03-05#, d("SourceDocNo") & "|" & d("DocDate"))
        ' The log header names the document by its new number, and each changed field is listed as
        ' old -> new.
        Assert.Equal("Invoice (SourceDocNo 'INV-2') updated:" & vbCrLf & "Amount: 12.5 -> 20" & vbCrLf & "SourceDocNo: INV-1 -> INV-2" & vbCrLf,
                     Log(h, Sub()
                                d("Amount") = 20 : d("SourceDocNo") = "INV-2" : d.Update()
                            End Sub, "Invoice"))
    End Sub

    <Fact>
    Public Sub CancelUpdateDropsTheAddedRecord()
        Dim h = Db()
        Dim o = Items(h, "A")
        Assert.True(o.AddNew())
        o("Code") = "B"
        ' CancelUpdate drops the unsaved new record and leaves the object on A.
        Assert.True(o.CancelUpdate())
        Assert.Equal(1, o.Count)
        Assert.Equal("A", o("Code"))
        Assert.Equal({"A"}, TestDb.Rows(h, "SELECT * FROM Item", "Code"))
    End Sub

    <Fact>
    Public Sub DeleteIsRefusedWhileAnOrderPointsAtTheItemThenDeletes()
        Dim h = Db()
        ' Links lists tables whose column points at Item: here Ord.IDItem.
        h.Tables("Item").Links = New Object(,) {{"Ord", "IDItem", True}}
        Dim o = Items(h, "A", "B")
        Sql(h, "INSERT INTO Ord (IDItem) VALUES (2)")
        ' The object stands on B, ID 2, which the order references.
        Dim e = TestDb.ErrorOf(Sub() o.Delete())
        Assert.Equal(CInt(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD), e.Number)
        Assert.EndsWith("Cannot delete, dependent records exist: Ord", e.Text)
        Sql(h, "DELETE FROM Ord")
        Assert.True(o.Delete())
        Assert.Equal(1, o.Count)
        Assert.Equal({"A"}, TestDb.Rows(h, "SELECT * FROM Item", "Code"))
    End Sub

    <Fact>
    Public Sub ChangesAreLoggedToSAFLogWhileLoggingIsOnAndEnabled()
        Dim h = Db()
        Dim o = Items(h, "A")
        ' The link change appears as the Grp code, G1 -> G2, not the raw ID, and the change made
        ' while logging was disabled is missing.
        Assert.Equal("Item updated:" & vbCrLf & "Name: Name A -> First" & vbCrLf & "Grp.Code: G1 -> G2" & vbCrLf,
                     Log(h, Sub()
                                o("Name") = "First" : o("IDGrp") = 2 : o.Update()
                                o.Execute("DisableLogging")
                                o("Name") = "Second" : o.Update()
                                o.Execute("EnableLogging")
                            End Sub))
    End Sub

    <Fact>
    Public Sub AddUpdateAndDeleteSwitchesAndReadOnlyRecordsRaiseTheirTexts()
        Dim h = Db()
        Dim o = Items(h, "A")
        o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeAddEnabled) = False
        ' Each switch turned off makes the matching call raise an error with its own number and a
        ' text led by the type name.
        Assert.Equal((CInt(SAFServerErrorEnum.SAFServerError_NotAllowed), "Item: Insufficient user rights to add"), TestDb.ErrorOf(Sub() o.AddNew()))
        o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeUpdateEnabled) = False
        o("Name") = "X"
        Assert.Equal((CInt(SAFServerErrorEnum.e_UpdateNotAllowed), "Item: (SYS_FLAGS) Record update is not allowed"), TestDb.ErrorOf(Sub() o.Update()))
        o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeDeleteEnabled) = False
        Assert.Equal((CInt(SAFServerErrorEnum.SAFSRV_OBJECT_DELETE_DISABLED), "Item: Insufficient user rights to delete"), TestDb.ErrorOf(Sub() o.Delete()))
        ' SYS_FLAGS set to 2 in the table makes the reopened record refuse deletion as read only.
        Sql(h, "UPDATE Item SET SYS_FLAGS = 2")
        o = Open(h, "Item")
        Assert.Equal((CInt(SAFServerErrorEnum.SAFSRV_OBJECT_READ_ONLY), "Item: (SYS_FLAGS) Record deletion is not allowed"), TestDb.ErrorOf(Sub() o.Delete()))
        ' None of the refused calls changed the row.
        Assert.Equal({"A|Name A"}, TestDb.Rows(h, "SELECT * FROM Item", "Code", "Name"))
    End Sub

    <Fact>
    Public Sub LinkFieldGivesTheLinkedObjectOnItsRecord()
        Dim h = Db()
        Dim o = Items(h, "A")
        Sql(h, "UPDATE Item SET IDGrp = 2")
        o = Open(h, "Item")
        ' Reading a link field gives an object on the linked record, here Grp ID 2.
        Dim g As ISAFObject = o("Grp")
        Assert.Equal(1, g.Count)
        Assert.Equal("G2", g("Code"))
    End Sub

    <Fact>
    Public Sub ObjectSetIntoALinkFieldWritesItsKey()
        Dim h = Db()
        Dim o = Items(h, "A")
        Dim g = Open(h, "Grp")
        Assert.True(g.Find("ID=2"))
        ' Assigning an object writes its ID into IDGrp at once, with no Update call.
        o("Grp") = g
        Assert.Equal({"2"}, TestDb.Rows(h, "SELECT * FROM Item", "IDGrp"))
    End Sub

    <Fact>
    Public Sub GetLinkValueReadsTheLinkedFieldForAnotherID()
        Dim h = Db()
        ' ID names a record of the linked table: item A is in group 1, yet ID 2 gives Group 2.
        Assert.Equal("Group 2", Items(h, "A").Execute("GetLinkValue", Params(h, "Index", "Grp.Name", "ID", 2)))
    End Sub

    <Fact>
    Public Sub LinkedTableNameAndLinkedFieldTypeFollowTheLink()
        Dim h = Db()
        Dim o = Items(h, "A")
        ' Both commands follow the dotted path to the linked table and to its field's type.
        Assert.Equal("Grp", o.Execute("LinkedTableName", Params(h, "Field", "Grp.Name")))
        Assert.Equal(SAFDataType.SAF_TEXT, o.Execute("LinkedFieldType", Params(h, "Field", "Grp.Name")))
    End Sub

    <Fact>
    Public Sub GetLinkedTableHandsOnTheLinkedObject()
        Dim h = Db()
        Dim q = Params(h, "FieldName", "Grp")
        ' The command returns Nothing and puts an object on item A's group, G1, into LinkedTable.
        Assert.Null(Items(h, "A").Execute("GetLinkedTable", q))
        Assert.Equal("G1", CType(q("LinkedTable"), ISAFObject)("Code"))
    End Sub

    <Fact>
    Public Sub LastLinkIDGivesTheLinkColumnAndTable()
        Dim h = Db()
        Dim q = Params(h, "Field", "Grp.Name")
        ' The result is the local link column, and LastLinkTable gets the table it points to.
        Assert.Equal("IDGrp", Items(h, "A").Execute("LastLinkID", q))
        Assert.Equal("Grp", q("LastLinkTable"))
    End Sub

    <Fact>
    Public Sub PreparedFieldsAreLoggedWithADeletedRecord()
        Dim h = Db()
        Items(h, "A")
        Dim o = Open(h, "Item")
        ' The fields listed here are the ones written out with the later delete.
        o.Execute("PrepareFields", Params(h, "FieldList", New Object() {"Code", "Name"}))
        ' GetFields returns the host's field collection itself, not a copy.
        Assert.Same(h.Tables("Item").Fields, o.Execute("GetFields"))
        ' Prepared field names are upper-cased in the log.
        Assert.Equal("Item deleted" & vbCrLf & "CODE: A" & vbCrLf & "NAME: Name A" & vbCrLf, Log(h, Sub() o.Delete()))
    End Sub

    <Fact>
    Public Sub ParseFieldsAndGetFilterSelectJoinTheLinkedTable()
        Dim h = Db()
        Dim o = Items(h, "A", "B")
        Sql(h, "UPDATE Item SET IDGrp = 2 WHERE Code = 'B'")
        Dim q = Params(h, "SelectQuery", "Grp.Name")
        ' Item gets alias A and the linked table B, with From and Where joining them on IDGrp.
        Assert.Equal("B.NAME", o.Execute("ParseFields", q))
        Assert.Equal("Item A,Grp B|A.IDGrp=B.ID", q("From") & "|" & q("Where"))
        ' GetFilterSelect turns a filter on a linked field into a full SELECT; only item 2 is in
        ' group G2.
        Dim s = CStr(o.Execute("GetFilterSelect", Params(h, "Filter", "Grp.Code = 'G2'")))
        Assert.Equal({"2"}, TestDb.Rows(h, s, "ID"))
        ' A date compared with LIKE at the end of a 1:N subquery path.
        Dim orders = Fld("Orders", SAFDataType.SAF_OBJECT)
        ' laSharedID links Item to its orders through Ord.IDItem = Item.ID, one item to many
        ' orders.
        orders.LinkObject = "Ord" : orders.LinkAttributes = LinkAttributeEnum.laSharedID
        orders.LinkProperty.Name = "IDItem" : orders.LinkProperty.Value = "ID"
        h.Tables("Item").Fields.Add(orders)
        h.Tables("Ord") = Def(Fld("ID", SAFDataType.SAFDT_I4), Fld("IDItem", SAFDataType.SAFDT_I4), Fld("OrdDate", SAFDataType.SAF_DATE))
        Sql(h, "ALTER TABLE Ord ADD OrdDate datetime NULL", "INSERT INTO Ord (IDItem, OrdDate) VALUES (2, '2024-05-06 00:00:00.000')")
        ' The LIKE pattern is matched against the date in day.month form, so '06.05.*' catches
        ' 2024-05-06 of item 2's order; LeftJoin and Use1NSubQueries shape the joins on the 1:N
        ' path.
        q = Params(h, "SelectQuery", "Filter(ID;Orders.OrdDate LIKE '06.05.*')", "LeftJoin", True, "Use1NSubQueries", True)
        o.Execute("ParseFields", q)
        Assert.Equal({"2"}, TestDb.Rows(h, "SELECT A.ID FROM " & CStr(q("From")) & " WHERE " & CStr(q("Where")), "ID"))
    End Sub

    <Fact>
    Public Sub FillIndexInfoComparesTheHostsIndexesWithTheDatabase()
        Dim h = Db()
        ' Expected indexes: clustered and primary on ID, and I_Item_Code with Code as its first
        ' field.
        Dim ix = Params(h, "Clustered", "ID", "Primary", "ID", "I_Item_Code/Field_1", "Code")
        h.Tables("Item").Indexes = ix
        Open(h, "Item").Execute("FillIndexInfo")
        ' Clustered and primary match the table, an entry PK_Item is flagged as only in the
        ' database, and NewIndexDefined shows I_Item_Code is not in the database yet.
        Assert.Equal("True|True|True|True", String.Join("|", ix("ClusteredOK"), ix("PrimaryOK"), SAFServFunctions.ParamsValue(ix, "PK_Item", "InDatabaseOnly"), ix("NewIndexDefined")))
    End Sub

    <Fact>
    Public Sub WriteFieldStoresAFileInSAFFileAndLinksIt()
        Dim h = Db()
        Dim o = Items(h, "A")
        ' Writing through the file link's fields fills a new SAFFile record; Update stores it and
        ' puts its ID, 1, into IDSAFFile.
        o.Execute("WriteField", Params(h, "Field", "SAFFile.Name", "Value", "a.txt"))
        o.Execute("WriteField", Params(h, "Field", "SAFFile.FILEDATA", "Value", New Byte() {1, 2, 3}))
        Assert.True(o.Update())
        Assert.Equal({"1|a.txt|3"}, TestDb.Rows(h, "SELECT ID, Name, LEN(FILEDATA) AS L FROM SAFFile", "ID", "Name", "L"))
        Assert.Equal({"1"}, TestDb.Rows(h, "SELECT * FROM Item", "IDSAFFile"))
    End Sub

    <Fact>
    Public Sub DeleteAllMovesEveryReferenceToTheGivenRecord()
        Dim h = Db()
        h.Tables("Item").Links = New Object(,) {{"Ord", "IDItem", True}}
        Dim o = Items(h, "A", "B")
        Sql(h, "INSERT INTO Ord (IDItem) VALUES (2)", "INSERT INTO Ord (IDItem) VALUES (2)", "INSERT INTO Ord (IDItem) VALUES (3)")
        ' Assigning DeleteAll moves references to the current record, B with ID 2, onto record 1:
        ' orders 2, 2, 3 become 1, 1, 3, and the error description stays empty.
        o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeDeleteAll) = 1
        Assert.Equal("", o.Attributes(ISAFObjectAttributeEnum.SYSISafobjectErrorDescription))
        Assert.Equal({"1", "1", "3"}, TestDb.Rows(h, "SELECT * FROM Ord", "IDItem"))
    End Sub

    <Fact>
    Public Sub RecordsAddedInATransactionLeaveOnRollbackAndStayOnCommit()
        Dim h = Db()
        Dim o = Items(h, "A")
        Assert.True(h.Conn.BeginTrans())
        Assert.True(o.AddNew())
        o("Code") = "B"
        Assert.True(o.Update())
        ' Rollback removes B from the object as well as from the table.
        Assert.True(h.Conn.Rollback())
        Assert.Equal(1, o.Count)
        Assert.True(h.Conn.BeginTrans())
        Assert.True(o.AddNew())
        o("Code") = "D"
        Assert.True(o.Update())
        Assert.True(h.Conn.CommitTrans())
        Assert.Equal(2, o.Count)
        Assert.Equal({"A", "D"}, TestDb.Rows(h, "SELECT * FROM Item", "Code"))
    End Sub

    ' ---- rules --------------------------------------------------------------------------------

    <Fact>
    Public Sub FieldSetCoercesValuesByFieldTypeAndWritesAWriteOnceFieldOnce()
        Dim h = Db()
        ' With SAF_VERIFYVALUE on Code, a second set of the field before Update is refused.
        h.Tables("Item").Fields("Code").Attributes(ISAFFieldAttributeEnum.SAF_VERIFYVALUE) = True
        Dim o = Open(h, "Item")
        Assert.True(o.AddNew())
        ' 0224-05-06 is read as 2024 and 0195-05-06 as 1905, while year 1500 gives 1899-12-30,
        ' keeping any time.
        For Each c In {("0224-05-06", #2024-05-06#), ("0195-05-06", #1905-05-06#), ("1500-01-02 10:30", #1899-12-30 10:30#), ("1500-01-02", #1899-12-30#)}
            o("Born") = c.Item1
            Assert.Equal(c.Item2, o("Born"))
        Next
        ' A number is taken as an OLE date.
        o("Born") = 45000.5
        Assert.Equal(Date.FromOADate(45000.5), o("Born"))
        o("Code") = "ABCDEFG" : o("Active") = "True" : o("IDSAFFile") = ""
        o("I_Group") = 0 : o("IDGrp") = 0 : o("Price") = 0 : o("Pic") = ""
        ' Text is cut to the field size of 5, and "True" in a bool field gives 1.
        Assert.Equal("ABCDE|1", o("Code") & "|" & o("Active"))
        Assert.True(o.Update())
        ' Empty text leaves IDSAFFile NULL, 0 leaves I_Group and IDGrp NULL, Price keeps 0, and
        ' the empty Pic is stored as zero bytes.
        Assert.Equal({"ABCDE|1|-1|-1|-1|0|0"}, TestDb.Rows(h, "SELECT Code, Active, ISNULL(IDSAFFile, -1) AS F, ISNULL(I_Group, -1) AS G, ISNULL(IDGrp, -1) AS L, Price, LEN(Pic) AS P FROM Item", "Code", "Active", "F", "G", "L", "Price", "P"))
        o("Name") = New SAFParams With {.Value = "From params"}
        ' A SAFParams writes its Value; 0 into IDSAFFile is stored as 0 here.
        o("IDSAFFile") = 0
        Assert.True(o.Update())
        Assert.Equal({"From params|0"}, TestDb.Rows(h, "SELECT * FROM Item", "Name", "IDSAFFile"))
        o("Code") = "ABCDE"
        ' Code was set once since the last Update, so a second set raises
        ' SAF_ERR_VALUEJUSTMODIFIED.
        Assert.Equal(CInt(SAFServerErrorEnum.SAF_ERR_VALUEJUSTMODIFIED), TestDb.ErrorOf(Sub() o("Code") = "OTHER").Number)
        o("Price") = "heavy"
        ' An unconvertible text is accepted on set and fails only at Update, with error 13.
        Dim e = TestDb.ErrorOf(Sub() o.Update())
        Assert.Equal(13, e.Number)
        Assert.EndsWith("Failed to convert parameter value from a String to a Double.", e.Text)
    End Sub

    <Fact>
    Public Sub RegisterIsRefusedDeletionOnlyWhileAListUsesIt()
        Dim h = Db()
        Sql(h, "CREATE TABLE BQListRow (Field nvarchar(50) NULL, Condition nvarchar(10) NULL, Argument nvarchar(50) NULL)",
            "INSERT INTO BQListRow VALUES ('Item.Code', 'In', '5,1')")
        h.Tables("BBookingRow") = Def(Link("Item", "Item", "IDItem"))
        h.Tables("Item").IsRegister = True
        Dim o = Items(h, "A", "B")
        ' Item B, ID 2, is not in the list's argument 5,1 and is deleted.
        Assert.True(o.Delete())
        Assert.True(o.Find("ID=1"))
        ' Item A, ID 1, is in the list's argument, so deletion is refused and the text names the
        ' check.
        Dim e = TestDb.ErrorOf(Sub() o.Delete())
        Assert.Equal(CInt(SAFServerErrorEnum.SAFSRV_CANNOT_DELETE_LINKED_RECORD), e.Number)
        Assert.EndsWith("dependent records exist: ITEMMes_DeleteBQList", e.Text)
        Assert.Equal({"A"}, TestDb.Rows(h, "SELECT * FROM Item", "Code"))
    End Sub

    <Fact>
    Public Sub FailedDeleteAllIsRolledBackAndTellsWhy()
        Dim h = Db()
        ' The second entry names a table that does not exist, so moving the references fails
        ' there.
        h.Tables("Item").Links = New Object(,) {{"Ord", "IDItem", True}, {"NoTable", "IDItem", True}}
        Dim o = Items(h, "A", "B")
        Sql(h, "INSERT INTO Ord (IDItem) VALUES (2)")
        o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeDeleteAll) = 1
        ' The error description carries the server's message, and the order still points at 2, so
        ' the move in Ord was undone too.
        Assert.Contains("Invalid object name 'NoTable'", CStr(o.Attributes(ISAFObjectAttributeEnum.SYSISafobjectErrorDescription)))
        Assert.Equal({"2"}, TestDb.Rows(h, "SELECT * FROM Ord", "IDItem"))
    End Sub

End Class
