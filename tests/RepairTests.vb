' Creating a database, exclusive open and RepairDatabase through the example host.
Public Class RepairTests

    Private Shared Function Repair(h As Host, Optional cb As Callback = Nothing) As Boolean
        Dim p = h.newISAFParams()
        SAFServFunctions.ParamsValue(p, "CallBack") = If(cb, New Callback())
        Return CBool(h.Conn.Execute("RepairDatabase", p))
    End Function

    Private Shared Function NewLogin(h As Host) As String
        ' Six hex characters from a new GUID give each call a distinct login name.
        Dim a = "ann" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Assert.True(h.Conn.SAFUser.Add(a, "secret"))
        Return a
    End Function

    <Fact>
    Public Sub CreateDatabaseReplacesADatabaseOfThatNameWithAnEmptyOneWithTheRoles()
        Dim db = TestDb.Create()
        Dim h As New Host()
        ' CreateDatabase on an existing name is expected to leave an empty database, with no
        ' tables in INFORMATION_SCHEMA.
        Assert.True(h.Conn.CreateDatabase("", db))
        Dim p = h.newISAFParams()
        SAFServFunctions.ParamsValue(p, "DataName") = db
        Assert.True(CBool(h.Conn.Execute("Database_Exists", p)))
        Assert.Empty(TestDb.Rows(h, "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES", "TABLE_NAME"))
        ' Adding a login-less user to SAFUser and SAFPalk shows that both roles exist. Only the
        ' first two rows of sp_helprolemember are compared.
        Sql(h, "CREATE USER probe WITHOUT LOGIN; exec sp_addrolemember 'SAFUser', 'probe'; exec sp_addrolemember 'SAFPalk', 'probe'")
        Assert.Equal({"SAFUser|probe", "SAFPalk|probe"}, TestDb.Rows(h, "exec sp_helprolemember", "DbRole", "MemberName").Take(2))
    End Sub

    <Fact>
    Public Sub CreateDatabaseIsRefusedToALoginThatIsNotSysadmin()
        Dim db = TestDb.Create()
        Dim admin = TestDb.Open(db)
        Dim a = NewLogin(admin)
        ' The login made by NewLogin is not sysadmin and is refused with serverUserNoDBOAuth. The
        ' existing database and both of its users are expected to survive.
        Assert.Equal(CInt(SAFServerErrorEnum.serverUserNoDBOAuth), TestDb.ErrorOf(Sub() Call New Host().Conn.CreateDatabase("", db, a, "secret")).Number)
        Assert.Equal({Environment.UserName, a}, TestDb.Rows(TestDb.Open(db), "SELECT Name FROM SAFUser", "Name"))
    End Sub

    <Fact>
    Public Sub ExclusiveOpenAndRepairAreRefusedWhileAnotherConnectionUsesTheDatabase()
        Dim db = TestDb.Create()
        Dim admin = TestDb.Open(db)
        Dim ann = TestDb.Open(db, NewLogin(admin), "secret")
        ' While ann's connection is open, the exclusive check is false, an exclusive SAFInit
        ' (fourth argument True) is refused, and the repair stops with only the not-exclusive
        ' message.
        Assert.False(CBool(admin.Conn.Execute("ExclusiveOpenPossible", Nothing)))
        Assert.Equal(CInt(SAFServerErrorEnum.SAFServer_ExclusiveOpen), TestDb.ErrorOf(Sub() Call New Host().Conn.SAFInit("(local)\" & db, "", "", True)).Number)
        Dim cb As New Callback()
        Assert.False(Repair(admin, cb))
        Assert.Equal({SQLGlobals.ErrMessage(SAFServerErrorEnum.safSErrNotExclusive)}, cb.Messages)

        ' Once ann has closed, the admin's own open connection does not block: the check turns
        ' true and an exclusive open succeeds.
        Assert.True(ann.Conn.SAFClose())
        Assert.True(CBool(admin.Conn.Execute("ExclusiveOpenPossible", Nothing)))
        Assert.True(New Host().Conn.SAFInit("(local)\" & db, "", "", True))
    End Sub

    ''' <summary>
    ''' Of these three tables, a full repair is expected to drop TempA and Tmp1 and keep MyTemp.
    ''' </summary>
    Private Const Temps = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME IN ('TempA', 'Tmp1', 'MyTemp')"

    <Fact>
    Public Sub RepairReportsItsProgressAndStopsWhenTheCallbackSaysNo()
        Dim h = TestDb.Open(TestDb.Create())
        Sql(h, "CREATE TABLE TempA (X int NULL); CREATE TABLE Tmp1 (X int NULL); CREATE TABLE MyTemp (X int NULL)")
        ' With Continue set to False, the repair returns False after the heading and two empty
        ' messages, and none of the three tables is dropped.
        Dim cb As New Callback() With {.[Continue] = False}
        Assert.False(Repair(h, cb))
        Assert.Equal({"Andmebaasi korrastus...", "", ""}, cb.Messages)
        Assert.Equal(3, TestDb.Rows(h, Temps, "TABLE_NAME").Count)

        cb = New Callback()
        Assert.True(Repair(h, cb))
        ' A full run reports 12 messages.
        Assert.Equal(12, cb.Messages.Count)
        Assert.Equal({"MyTemp"}, TestDb.Rows(h, Temps, "TABLE_NAME"))
    End Sub

    <Fact>
    Public Sub RepairRemovesDuplicateUserSettingsAndOrphanRowsAndCopiesDocumentStates()
        Dim h = TestDb.Open(TestDb.Create())
        Sql(h, "INSERT INTO SAFUTrees (IDSAFUser, IDSAFTree, SAFIndex) VALUES (1, 5, 'SAF5a'), (1, 5, 'SAF5b'), (1, 6, 'SAF6a'), (1, 6, 'X'), (1, 6, 'SAF6b')")
        Sql(h, "INSERT INTO SAFShortCut DEFAULT VALUES; INSERT INTO SAFUDefault (IDSAFShortcut, IDSAFUser, IDSAFForms) VALUES (1, 1, NULL), (1, 1, NULL), (NULL, 1, NULL), (99, 1, 2)")
        Sql(h, "INSERT INTO SAFOption (IDSAFUser, Category, Name, OptValue, SAFIndex) VALUES (NULL, 'C', 'N', 'a', NULL), (NULL, 'C', 'N', 'b', 'SAF1'), (NULL, 'C', 'N', 'c', ''), (NULL, 'C', 'M', 'x', NULL), (NULL, 'C', 'M', 'y', NULL)")
        Sql(h, "INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES (1, 'Default_BRAccount', 'Acc', '7'), (NULL, 'Default_GRArticle', 'Art', '3'), (1, 'Default_GRArticle', 'Art', '3'), (1, 'View', 'MaxRowsToShow', '50'), (1, 'C', 'N', 'a'), (1, 'C', 'N', 'b')")
        Sql(h, "CREATE TABLE BQStatement (ID int IDENTITY(1,1) PRIMARY KEY); CREATE TABLE BQStatementRow (ID int IDENTITY(1,1) PRIMARY KEY, IDBQStatement int NULL); CREATE TABLE BQStatmCondition (IDBQStatementRow int NULL)")
        Sql(h, "INSERT INTO BQStatement DEFAULT VALUES; INSERT INTO BQStatementRow (IDBQStatement) VALUES (1), (9); INSERT INTO BQStatmCondition VALUES (1), (2)")
        Sql(h, "CREATE TABLE DDStoreDRow (IDDoc int NULL, DocDate datetime NULL, DealState nvarchar(10) NULL); INSERT INTO DDStoreDRow VALUES (1, '2019-01-01', 'B')")
        Sql(h, "INSERT INTO GDocument (DocDate, DealState) VALUES ('2020-01-02', 'A')")
        Sql(h, "INSERT INTO SAFURights (ObjectName, FCondition) VALUES ('SAFLocks', 'RecID = 5'), ('SAFLocks', 'Customer.Code = 1')")
        Assert.True(Repair(h))

        ' For each tree the row kept is the last one whose SAFIndex starts with SAF: SAF5b and
        ' SAF6b.
        Assert.Equal({"5|SAF5b", "6|SAF6b", "|"}, TestDb.Rows(h, "SELECT IDSAFTree, SAFIndex FROM SAFUTrees ORDER BY ID", "IDSAFTree", "SAFIndex"))
        ' From the SAFUDefault rows, the first duplicate, the row with a NULL shortcut and the row
        ' pointing at the missing shortcut 99 are removed, leaving ID 2.
        Assert.Equal({"2|1|"}, TestDb.Rows(h, "SELECT ID, IDSAFShortcut, IDSAFForms FROM SAFUDefault", "ID", "IDSAFShortcut", "IDSAFForms"))
        ' For C/N, the value whose SAFIndex is SAF1 survives. For C/M, where neither row has an
        ' index, the later row survives.
        Assert.Equal({"N|b", "M|y"}, TestDb.Rows(h, "SELECT Name, OptValue FROM SAFOption WHERE Category = 'C' ORDER BY ID", "Name", "OptValue"))
        ' The Default_ options lose their user and collapse to one row each. MaxRowsToShow is
        ' removed, and the duplicate C/N keeps its later value b.
        Assert.Equal({"|Default_BRAccount|7", "|Default_GRArticle|3", "1|C|b"}, TestDb.Rows(h, "SELECT IDSAFUser, Category, OptValue FROM SAFUserOption ORDER BY ID", "IDSAFUser", "Category", "OptValue"))
        ' Condition 2 points at row 2, whose statement 9 does not exist, so it is deleted.
        Assert.Equal({"1"}, TestDb.Rows(h, "SELECT IDBQStatementRow FROM BQStatmCondition", "IDBQStatementRow"))
        ' The store row for document 1 takes GDocument's date and deal state.
        Assert.Equal({"A"}, TestDb.Rows(h, "SELECT DealState FROM DDStoreDRow WHERE DocDate = '2020-01-02'", "DealState"))
        ' A filter on a known field is compiled into SQL. The Customer.Code path has no link on
        ' SAFLocks and leaves FSQLCondition empty.
        Assert.Equal({"SELECT A23.ID FROM SAFLocks A23 WHERE (A23.RecID=5)", ""}, TestDb.Rows(h, "SELECT FSQLCondition FROM SAFURights ORDER BY ID", "FSQLCondition"))
    End Sub

    <Fact>
    Public Sub RepairWithFixIDClearsDanglingLinksAndFilesAndDeletesOrphans()
        Dim h = TestDb.Open(TestDb.Create())
        Sql(h, "CREATE TABLE Customer (ID int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(50) NULL); CREATE TABLE Invoice (ID int IDENTITY(1,1) PRIMARY KEY, I_Customer int NULL, I_File int NULL)")
        For Each t In {"EREmployee", "WRPerson", "WRPersonDependent", "WRPersonEducation", "WRPersonWork", "WRPersonAuto", "WRPersonDisability", "WRPersonVacation", "ERPersonActivity", "ERPersonDisability",
                       "ERPersonDocument", "ERPersonLanguage", "ERPersonSanction", "ERPersonSupplies", "ERPersonTraining", "GRArticle", "CRCapitalAssets", "GRReport", "GDContract", "GRComment"}
            ' Each of these tables gets an IDSAFFile column for the repair to check.
            Sql(h, "CREATE TABLE " & t & " (IDSAFFile int NULL)")
        Next
        Sql(h, "CREATE TABLE GDTax (IDGDocument int NULL); CREATE TABLE BBooking (ID int IDENTITY(1,1) PRIMARY KEY, DealDate datetime NULL, IDDoc int NULL); CREATE TABLE BBookingRow (IDBBooking int NULL)")
        h.Tables("Customer") = New TableDef With {.Fields = New SAFSQLFields, .IsRegister = True}
        h.Tables("Invoice") = New TableDef With {.Fields = New SAFSQLFields}
        h.Conn.SetOption(0, "UserLinks", "Invoice#I_Customer", "Customer")
        h.Conn.SetOption(0, "UserLinks", "Invoice#I_File", "SAFFile")
        h.Conn.SetOption(0, "Repair_Database", "FixID", 1)
        h.Conn.SetOption(0, "DateFixed", "Booking", #1/1/2020#.ToOADate())
        Sql(h, "INSERT INTO Customer (Name) VALUES ('c1'); INSERT INTO SAFFile (Name, SAFIndex) VALUES ('f1', ''), ('f2', ''), ('f3', 'X'), ('f4', '')")
        ' Invoice 2 points at customer 99 and file 88, neither of which exists. GDocument 2 points
        ' at file 77, and GDTax 999 has no document.
        Sql(h, "INSERT INTO Invoice (I_Customer, I_File) VALUES (1, 4), (99, 88); INSERT INTO GDocument (RefType, IDSAFFile) VALUES ('X', 1), ('X', 77); INSERT INTO GDTax VALUES (1), (999)")
        Sql(h, "INSERT INTO SAFOptionList VALUES ('Customer', 'ID', 'Default', 'Customer'); INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES (1, 'Default', 'Customer', '1'), (2, 'Default', 'Customer', '99'), (3, 'Default', 'Customer', '0'), (4, 'Default', 'Customer', 'abc')")
        Sql(h, "INSERT INTO BBooking (DealDate, IDDoc) VALUES ('2021-01-01', 555), ('2019-01-01', 555), ('2021-06-01', 1); INSERT INTO BBookingRow VALUES (1), (2)")
        ' With FixID set, dangling link values are set to NULL. f2 is deleted because it is
        ' unreferenced and has an empty SAFIndex. f3 is kept because of its X index.
        Assert.True(Repair(h))

        Assert.Equal({"1|4", "|"}, TestDb.Rows(h, "SELECT I_Customer, I_File FROM Invoice ORDER BY ID", "I_Customer", "I_File"))
        Assert.Equal({"f1", "f3", "f4"}, TestDb.Rows(h, "SELECT Name FROM SAFFile ORDER BY ID", "Name"))
        Assert.Equal({"1", ""}, TestDb.Rows(h, "SELECT IDSAFFile FROM GDocument ORDER BY ID", "IDSAFFile"))
        Assert.Equal({"1"}, TestDb.Rows(h, "SELECT IDGDocument FROM GDTax", "IDGDocument"))
        ' Only the Default value 99 names a missing customer. It is deleted and logged as
        ' lgaDelete, while 0 and abc are left alone.
        Assert.Equal({"1", "0", "abc"}, TestDb.Rows(h, "SELECT OptValue FROM SAFUserOption WHERE Category = 'Default' ORDER BY ID", "OptValue"))
        Assert.Contains(TestDb.Rows(h, "SELECT Action, SAFType, Description FROM SAFLog", "Action", "SAFType", "Description"), Function(r) r.StartsWith(CInt(LogActionEnum.lgaDelete) & "|SAFUserOption|") AndAlso r.EndsWith("OptValue: 99"))
        ' Booking 1 (2021, document 555 missing) is deleted together with its row. Booking 2 is
        ' dated before the DateFixed of 2020-01-01 and is kept despite pointing at the same
        ' missing document 555. Booking 3 points at an existing document.
        Assert.Equal({"2", "3"}, TestDb.Rows(h, "SELECT ID FROM BBooking ORDER BY ID", "ID"))
        Assert.Equal({"2"}, TestDb.Rows(h, "SELECT IDBBooking FROM BBookingRow", "IDBBooking"))
    End Sub

    <Fact>
    Public Sub RepairWithDeleteReportContentsEmptiesTheReportTablesAndRestartsTheirIDs()
        Dim h = TestDb.Open(TestDb.Create())
        Sql(h, "CREATE TABLE BPBalanceRow (ID int IDENTITY(1,1) PRIMARY KEY, Amount int NULL); CREATE TABLE BPStatmAmount (ID int IDENTITY(1,1) PRIMARY KEY, Amount int NULL)")
        Sql(h, "INSERT INTO BPBalanceRow (Amount) VALUES (1), (2); INSERT INTO BPStatmAmount (Amount) VALUES (1), (2)")
        h.Conn.SetOption(0, "Repair_Database", "DeleteReportContents", 1)
        Dim cb As New Callback()
        Assert.True(Repair(h, cb))
        ' DeleteReportContents adds 35 messages to the 12 of a plain run.
        Assert.Equal(12 + 35, cb.Messages.Count)
        Assert.Empty(TestDb.Rows(h, "SELECT ID FROM BPBalanceRow UNION ALL SELECT ID FROM BPStatmAmount", "ID"))
        ' The identities are reset, so the first new row in each report table gets ID 1 again.
        Sql(h, "INSERT INTO BPBalanceRow (Amount) VALUES (3); INSERT INTO BPStatmAmount (Amount) VALUES (3)")
        Assert.Equal({"1", "1"}, TestDb.Rows(h, "SELECT ID FROM BPBalanceRow UNION ALL SELECT ID FROM BPStatmAmount", "ID"))
    End Sub

End Class
