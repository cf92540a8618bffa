' Records through the example host's objects: open a table or a query, read, move, GetRows,
' Filter and Order in the framework's filter language, Find, Requery.
Public Class RecordTests

    ''' <summary>
    ''' Three customers with amounts 10, 20 and 30. C3 has no town and no sales, and Bob has no
    ''' U_Note. Ann's sales are 5+7=12 and Bob's are 100. The SAFOption row declares a user link
    ''' from Cust#I_Town to Town, which turns the catalog-only I_Town column into a link. Ann's
    ''' I_Town is 2, which is Rome.
    ''' </summary>
    Private Const Data As String =
        "CREATE TABLE Country (ID int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(30));" &
        "CREATE TABLE Town (ID int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(30), IDCountry int);" &
        "CREATE TABLE Cust (ID int IDENTITY(1,1) PRIMARY KEY, Code nvarchar(10), Name nvarchar(30), Amount float, Born datetime, Active int, IDTown int, NullCount int, U_Note nvarchar(20), I_Town int);" &
        "CREATE TABLE Sale (ID int IDENTITY(1,1) PRIMARY KEY, IDCust int, Amount float);" &
        "INSERT INTO Country (Name) VALUES ('Estonia'); INSERT INTO Country (Name) VALUES ('Italy');" &
        "INSERT INTO Town (Name, IDCountry) VALUES ('Tartu', 1); INSERT INTO Town (Name, IDCountry) VALUES ('Rome', 2);" &
        "INSERT INTO Cust (Code, Name, Amount, Born, Active, IDTown, NullCount, U_Note, I_Town) VALUES ('C1', 'Ann', 10, '2001-05-01 00:00:00.000', 1, 1, 2, 'x', 2);" &
        "INSERT INTO Cust (Code, Name, Amount, Born, Active, IDTown, NullCount, U_Note, I_Town) VALUES ('C2', 'Bob', 20, '1990-01-01 00:00:00.000', 0, 2, 0, NULL, NULL);" &
        "INSERT INTO Cust (Code, Name, Amount, Born, Active, IDTown, NullCount, U_Note, I_Town) VALUES ('C3', 'O''Neil', 30, '2010-12-31 00:00:00.000', 1, NULL, 2, 'y', NULL);" &
        "INSERT INTO Sale (IDCust, Amount) VALUES (1, 5); INSERT INTO Sale (IDCust, Amount) VALUES (1, 7); INSERT INTO Sale (IDCust, Amount) VALUES (2, 100);" &
        "INSERT INTO SAFOption (Category, Name, OptValue) VALUES ('UserLinks', 'Cust#I_Town', 'Town');"

    ''' <summary>A database with the tables above (and the extra SQL), opened by a new host that
    ''' knows their fields and links.</summary>
    Private Shared Function Fixture(Optional extra As String = "") As Host
        ' The data batch runs in one saBatchExecute call on a throwaway host. The host that is
        ' returned is a separate Open made after the batch.
        Dim db = TestDb.Create()
        Assert.True(TestDb.Open(db).Conn.ExecuteSQL(Data & extra, SQLExecuteEnum.saBatchExecute))
        Dim h = TestDb.Open(db)
        ' Tables holds the field definitions the host supplies for each table. Columns not listed
        ' here, such as U_Note and I_Town, are expected to come from the catalog instead.
        h.Tables("Country") = Table(Fld("ID"), Fld("Name", SAFDataType.SAFDT_MString))
        h.Tables("Town") = Table(Fld("ID"), Fld("Name", SAFDataType.SAFDT_MString), Fld("IDCountry"), Link("Country", "Country", "ID", "IDCountry"))
        h.Tables("Cust") = Table(Fld("ID"), Fld("Code", SAFDataType.SAFDT_MString), Fld("Name", SAFDataType.SAFDT_MString), Fld("Amount", SAFDataType.SAFDT_Double),
                                 Fld("Born", SAFDataType.SAFDT_Date), Fld("Active"), Fld("IDTown"), Fld("NullCount"), Link("Town", "Town", "ID", "IDTown"), Link("Sales", "Sale", "IDCust", "ID"))
        h.Tables("Sale") = Table(Fld("ID"), Fld("IDCust"), Fld("Amount", SAFDataType.SAFDT_Double))
        Return h
    End Function

    Private Shared Function Table(ParamArray fields() As ISAFField) As TableDef
        Dim c As New SAFSQLFields
        For Each f In fields
            c.Add(f)
        Next
        Return New TableDef With {.Fields = c}
    End Function

    Private Shared Function Fld(name As String, Optional type As SAFDataType = SAFDataType.SAFDT_I4) As ISAFField
        Return New SAFSQLField With {.Name = name, .FType = type}
    End Function

    Private Shared Function Link(name As String, target As String, key As String, value As String) As ISAFField
        Dim f As New SAFSQLField With {.Name = name, .FType = SAFDataType.ftLink, .LinkObject = target}
        f.LinkProperty.Name = key
        f.LinkProperty.Value = value
        Return f
    End Function

    Private Shared Function Cust(h As Host) As ISAFObject
        Dim o = h.NewObject("Cust")
        ' Init has to succeed before any field or cursor call. The object starts on its first row,
        ' which Rows relies on.
        Assert.True(o.Init())
        Return o
    End Function

    ''' <summary>The rows from the current one to the end, fields joined by "|", rows by ",".</summary>
    Private Shared Function Rows(o As ISAFObject, ParamArray fields() As String) As String
        ' Reading starts from the current row and leaves the object at EOF, so each later call
        ' only sees rows again after a Filter, Order or new object repositions it. Null values
        ' show as empty text.
        Dim r As New List(Of String)
        Do While Not o.EOF
            r.Add(String.Join("|", fields.Select(Function(f) Convert.ToString(o(f)))))
            o.Move(1)
        Loop
        Return String.Join(",", r)
    End Function

    Private Shared Function Grid(a As Object) As String
        ' The first dimension of the GetRows array is the row and the second is the field. For
        ' example, two rows of three fields come out as "a|b|c,d|e|f".
        Dim g = CType(a, Object(,))
        Return String.Join(",", Enumerable.Range(0, g.GetLength(0)).Select(Function(i) String.Join("|", Enumerable.Range(0, g.GetLength(1)).Select(Function(j) Convert.ToString(g(i, j))))))
    End Function

    ''' <summary>Each case is "filter => codes" on a new Cust object.</summary>
    Private Shared Sub AssertFilters(h As Host, ParamArray cases() As String)
        ' Each case gets a new Cust object, so the filters never stack. Comparing the whole case
        ' string makes a failure show the filter next to the codes it actually gave.
        For Each c In cases
            Dim p = c.Split({" => "}, StringSplitOptions.None)
            Dim o = Cust(h)
            o.Filter = p(0)
            Assert.Equal(c, p(0) & " => " & Rows(o, "Code"))
        Next
    End Sub

    <Fact>
    Public Sub OpenTableReadsPlainCustomJoinedAndComputedFields()
        Dim h = Fixture()
        ' O'Neil has no town and no sales, so the paths and the aggregate come out empty rather
        ' than 0.
        Assert.Equal("Ann|x|Tartu|Estonia|12,Bob||Rome|Italy|100,O'Neil|y|||", Rows(Cust(h), "Name", "U_Note", "Town.Name", "Town.Country.Name", "Sum(Sales.Amount)"))
        ' "ISAFObject" has no entry in h.Tables, and Init is expected to fail for it.
        Assert.False(h.NewObject("ISAFObject").Init())
        Dim town As New SAFSQLField With {.Name = "Town", .FType = SAFDataType.ftLink, .LinkObject = "Town", .LinkProperty = New SAFSQLProperty With {.Name = "ID", .Value = "IDTown"}}
        h.Tables("Cust") = Table(Fld("ID"), Fld("Code", SAFDataType.SAFDT_MString), Fld("IDTown"), town)
        Assert.Equal("C1|Tartu,C2|Rome,C3|", Rows(Cust(h), "Code", "Town.Name"))
    End Sub

    <Fact>
    Public Sub FieldsComeFromTheHostTheCatalogAndTheResultSet()
        Dim h = Fixture("ALTER TABLE GDocument ADD I_Town int NULL; CREATE TABLE L_Doc (IDREF int PRIMARY KEY);" &
                        "CREATE VIEW Doc AS SELECT G.* FROM GDocument G JOIN L_Doc L ON L.IDREF = G.ID; INSERT INTO SAFOption (Category, Name, OptValue) VALUES ('UserLinks', 'GDocument#I_Town', 'Town');")
        Dim o = Cust(h)
        Dim names = o.Fields.Cast(Of ISAFField)().Select(Function(f) f.Name).ToList()
        Assert.Equal({"ID", "Code", "Name", "Amount", "Born", "Active", "IDTown", "NullCount", "Town", "Sales", "U_Note", "I_Town", "Link_I_Town"}, names)
        ' Town's fields are first built after ResetOptions: the global user links are read again.
        Assert.True(CBool(h.Conn.Execute("ResetOptions", Nothing)))
        ' The Town object is first built after ResetOptions, and its reverse link Link_Cust_I_Town
        ' is expected to point back at Cust.
        Assert.Equal("Cust", h.NewObject("Town").Fields("Link_Cust_I_Town")?.LinkObject, ignoreCase:=True)
        Assert.True(CBool(o.Fields("I_Town").Attributes(ISAFFieldAttributeEnum.fiaLink)))
        Dim companion = o.Fields("Link_I_Town")
        ' The companion link queries Town with "ID=<?>" and maps Town.ID to this object's I_Town.
        Assert.Equal("Town|ID=<?>|ID=I_Town", companion.LinkObject & "|" & companion.LinkQuery & "|" & companion.LinkProperty.Name & "=" & companion.LinkProperty.Value)
        ' Only Ann has an I_Town value (2, Rome), so the other two rows give empty text.
        Assert.Equal("Rome,,", Rows(o, "Link_I_Town.Name"))
        Dim linked = h.NewObject("Town").Fields("Link_Cust_I_Town")
        Assert.Equal("Cust|I_Town=<?>", linked.LinkObject & "|" & linked.LinkQuery, ignoreCase:=True)
        Dim g = h.InitObject("SELECT ID, Name, Amount FROM Cust", "", "", "", SAFRecordSetType.DBCustomRS)
        ' A custom query's field types come from its result columns: int becomes I4, nvarchar
        ' becomes MString and float becomes Double.
        Assert.Equal({"ID:" & SAFDataType.SAFDT_I4, "Name:" & SAFDataType.SAFDT_MString, "Amount:" & SAFDataType.SAFDT_Double}, g.Fields.Cast(Of ISAFField)().Select(Function(f) f.Name & ":" & f.FType))
        ' Doc is a view over GDocument. Once it is marked IsDocument, the user link declared on
        ' GDocument#I_Town is expected to apply to it too, including its Link_I_Town companion.
        h.Tables("Doc") = Table(Fld("ID"))
        h.Tables("Doc").IsDocument = True
        Dim doc = h.NewObject("Doc")
        Assert.True(doc.Init())
        Assert.True(CBool(doc.Fields("I_Town").Attributes(ISAFFieldAttributeEnum.fiaLink)))
        Assert.Equal("Town", doc.Fields("Link_I_Town")?.LinkObject)
    End Sub

    <Fact>
    Public Sub CustomQueryOpensWithItsFilterAndOrder()
        ' The query's own WHERE (Amount > 5) combines with the filter Amount < 25. C1 (10) and C2
        ' (20) pass and C3 (30) fails. The query's ORDER BY is reported back as Order.
        Dim g = Fixture().InitObject("SELECT ID, Code, Amount FROM Cust WHERE Amount > 5 ORDER BY Code DESC", "Amount < 25", "", "", SAFRecordSetType.DBCustomRS)
        Assert.Equal("Code DESC", g.Order)
        Assert.Equal("C2|20,C1|10", Rows(g, "Code", "Amount"))
    End Sub

    <Fact>
    Public Sub MovesByBookmarkAndPositionAndCounts()
        Dim o = Cust(Fixture())
        Assert.Equal(3, o.Count)
        Assert.False(o.BOF)
        ' Bookmarks match the row IDs here. Setting the unknown bookmark 99 is expected to leave
        ' the position on C2.
        o.Bookmark = 2
        Assert.Equal("C2", o("Code"))
        Assert.Equal(2, o.Bookmark)
        o.Bookmark = 99
        Assert.Equal("C2", o("Code"))
        ' The absolute position counts from 1, so 3 lands on C3. Moving past the end makes
        ' Bookmark Nothing.
        o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeAbsolutePosition) = 3
        Assert.Equal("C3", o("Code"))
        o.Move(1)
        Assert.True(o.EOF)
        Assert.Null(o.Bookmark)
        ' A filter that matches nothing gives BOF and EOF together and a Count of 0.
        o.Filter = "Amount > 1000"
        Assert.True(o.BOF AndAlso o.EOF)
        Assert.Equal(0, o.Count)
    End Sub

    <Fact>
    Public Sub GetRowsReadsRowsFromAStartWithFieldsAndBookmarks()
        Dim o = Cust(Fixture())
        ' With no arguments, GetRows returns only the bookmark column for every row. With 2 and 2
        ' it returns two rows starting at bookmark 2, with the bookmark first and then the fields
        ' asked for.
        Assert.Equal("1,2,3", Grid(o.GetRows()))
        Assert.Equal("2|Bob|20,3|O'Neil|30", Grid(o.GetRows(2, 2, New Object() {"Name", "Amount"})))
        Assert.Equal(",", Grid(o.GetRows(2)))
        ' Here -1 with start 1 reads every row from the first one. False drops the bookmark
        ' column. Paths and aggregates are computed per row, and C3 gives empty values.
        Assert.Equal("Tartu|12,Rome|100,|", Grid(o.GetRows(-1, 1, New Object() {"Town.Name", "Sum(Sales.Amount)"}, False)))
    End Sub

    <Fact>
    Public Sub GetRowsWithoutBookmarksFillsOneFieldAndFieldsReadThroughField()
        Dim h = Fixture()
        Dim o = Cust(h)
        ' A single field name given as a plain string works the same as a one-element array.
        Assert.Equal("Ann,Bob,O'Neil", Grid(o.GetRows(-1, 1, "Name", False)))
        Assert.Equal("10,20,30", Grid(o.GetRows(-1, 1, New Object() {"Amount"}, False)))
        Dim g = h.InitObject("SELECT C.ID, C.Code, T.Name AS [Town.Name] FROM Cust C LEFT JOIN Town T ON T.ID = C.IDTown", "", "", "", SAFRecordSetType.DBCustomRS)
        ' In this query "Town.Name" is an aliased result column, so it is read directly rather
        ' than followed as a link. Nothing is passed as the start.
        Assert.Equal("Tartu|C1,Rome|C2,|C3", Grid(g.GetRows(-1, Nothing, New Object() {"Town.Name", "Code"}, False)))
    End Sub

    <Fact>
    Public Sub FilterAndOrderReopenTheTable()
        Dim o = Cust(Fixture())
        o.Filter = "Amount > 15"
        o.Order = "Name DESC"
        Assert.Equal("C3,C2", Rows(o, "Code"))
        ' An unknown field makes the filter fail, and the previous filter stays in place.
        o.Filter = "NoSuchField = 1"
        Assert.Equal("Amount > 15", o.Filter)
        o.Order = "Town.Name DESC"
        ' Within Amount > 15, ordering by Town.Name DESC puts Bob (Rome) before O'Neil, whose town
        ' is empty.
        Assert.Equal("C2,C3", Rows(o, "Code"))
        ' An aggregate is not accepted as an order, so the previous order is kept.
        o.Order = "Sum(Amount)"
        Assert.Equal("Town.Name DESC", o.Order)
        o.Order = ""
        Assert.Equal("C2,C3", Rows(o, "Code"))
    End Sub

    <Fact>
    Public Sub FilterLanguageOperatorsAndLiterals()
        Dim h = Fixture()
        ' The * and ? wildcards match in LIKE. Dates may be written ISO or as month/day/year
        ' between # signs. TRUE and FALSE compare against the 0/1 Active column. A doubled quote
        ' escapes a quote. An IN list may hold a field: C1's 10 and C3's 30 are in the list, while
        ' C2's 20 is not and its NullCount is 0. DATEADD moves C3's 2010-12-31 a day forward, past
        ' the literal.
        AssertFilters(h, "Amount > 15 AND Active = 1 => C3", "Amount < 15 OR Code = 'C3' => C1,C3", "NOT Amount > 15 => C1", "Amount <> 20 => C1,C3",
                      "Name LIKE 'A*' => C1", "Name LIKE '?ob' => C2", "U_Note IS NULL => C2", "U_Note IS NOT NULL => C1,C3", "Code IN ('C1', 'C3') => C1,C3",
                      "Born > #2000-01-01# => C1,C3", "Born < #01/01/2000# => C2", "Active = TRUE => C1,C3", "Active = FALSE => C2",
                      "Name = 'O''Neil' => C3", "NullCount = 2 => C1,C3", "Born > NOW() => ",
                      "YEAR(Born) = 1990 => C2", "MONTH(Born) = 12 => C3",
                      "Amount IN (NullCount,10,30) => C1,C3", "DATEADD(day, 1, Born) > #2010-12-31# => C3")
        Dim o = Cust(h)
        ' The date literal here has no closing #. The filter still has to finish within 20 seconds
        ' on a separate task and is expected to select C3.
        Assert.True(Threading.Tasks.Task.Run(Sub() o.Filter = "Born > #2005-01-01").Wait(20000))
        Assert.Equal("C3", Rows(o, "Code"))
        Dim ev As New CacheEvaluator
        ' The & operator joins the two strings, giving "AB".
        ev.ParseExpression("'A' & 'B'")
        Assert.Equal("AB", ev.DoEvaluate(Nothing))
    End Sub

    <Fact>
    Public Sub FilterLanguagePathsExclusionsAggregatesAndRawSql()
        ' EXCL drops only rows matching Rome, so C3 with no town stays. Sales sums are 12, 100 and
        ' nothing, so C1 and C2 exceed 10, and only Ann has two sales. Text in braces is raw SQL
        ' that names the table.
        AssertFilters(Fixture(), "Town.Name = 'Rome' => C2", "Town.Country.Name = 'Estonia' => C1", "Name LIKE 'A*' AND Town.Name = 'Tartu' => C1",
                      "EXCL(Town.Name = 'Rome') => C1,C3", "Sum(Sales.Amount) > 10 => C1,C2", "Count(Sales.ID) = 2 => C1", "{Cust.Amount > 25} => C3")
    End Sub

    <Fact>
    Public Sub InitArchiveFilterAndQueryOrderCombineWithTheFilter()
        Dim h = Fixture()
        Dim o = h.NewObject("Cust")
        ' The Filter_Init (Amount > 5) and the archive filter (Amount < 25) combine to C1 and C2,
        ' ordered by the query order Name DESC as Bob then Ann. A later Filter narrows further on
        ' top of both.
        o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeFilter_Init) = "Amount > 5"
        o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeArchiveFilter) = "Amount < 25"
        o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeQueryOrder) = "Name DESC"
        Assert.True(o.Init())
        Assert.Equal("C2,C1", Rows(o, "Code"))
        o.Filter = "Code <> 'C2'"
        Assert.Equal("C1", Rows(o, "Code"))
        ' Clearing the archive filter reopens the table, and C2 stays out through the Filter.
        ' Raising Filter_Init to 15 then leaves only C3.
        o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeArchiveFilter) = ""
        Assert.Equal("C3,C1", Rows(o, "Code"))
        o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeFilter_Init) = "Amount > 15"
        Assert.Equal("C3", Rows(o, "Code"))
        ' The user's table filter Active = 1 also combines with the init filter, which removes the
        ' inactive C2.
        h.Conn.SAFUser.TableFilter(0, "Cust") = "Active = 1"
        o = h.NewObject("Cust")
        o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeFilter_Init) = "Code = 'C2' OR Code = 'C3'"
        Assert.True(o.Init())
        Assert.Equal("C3", Rows(o, "Code"))
    End Sub

    <Fact>
    Public Sub FilterTheRecordSetCanApplyNeedsNoNewQuery()
        Dim h = Fixture()
        Dim g = h.InitObject("SELECT ID, Code, Amount, Born FROM Cust", "", "", "", SAFRecordSetType.DBCustomRS)
        ' C4 is inserted after the recordset was fetched. The Amount filter does not show C4 even
        ' though 40 > 15, so it is applied to the fetched rows. The date filter does show C4, so
        ' it runs a new query.
        h.Conn.ExecuteSQL("INSERT INTO Cust (Code, Amount, Born) VALUES ('C4', 40, '2020-01-01 00:00:00.000')", SQLExecuteEnum.saBatchExecute)
        g.Filter = "Amount > 15"
        Assert.Equal("C2,C3", Rows(g, "Code"))
        g.Filter = "Born > #2000-01-01#"
        Assert.Equal("C1,C3,C4", Rows(g, "Code"))
    End Sub

    <Fact>
    Public Sub FindFirstNextPreviousLastInSequentialAndQueryMode()
        ' The same expectations hold with the default find mode and with UseSequentialFind set to
        ' 0.
        For Each h In {Fixture(), Fixture("INSERT INTO SAFOption (Category, Name, OptValue) VALUES ('Database', 'UseSequentialFind', '0')")}
            Dim o = Cust(h)
            Dim found As New List(Of String)
            For Each d In {SAFFindDirectionEnum.First, SAFFindDirectionEnum.Next, SAFFindDirectionEnum.Previous, SAFFindDirectionEnum.Last, SAFFindDirectionEnum.Previous}
                ' Finds among the active rows: First gives C1, Next C3, Previous C1, Last C3 and
                ' Previous C1.
                found.Add(o.Find("Active = 1", d) & " " & Convert.ToString(o("Code")))
            Next
            Assert.Equal({"True C1", "True C3", "True C1", "True C3", "True C1"}, found)
            ' A failed find leaves the position where it was.
            Assert.False(o.Find("Amount > 500"))
            Assert.Equal("C1", o("Code"))
            Assert.True(o.Find("Town.Name = 'Rome'"))
            Assert.Equal("C2", o("Code"))
            ' The order Active, Code DESC puts the active rows as C3 then C1, so Last now finds
            ' C1.
            o.Order = "Active, Code DESC"
            Assert.Equal("True C1", o.Find("Active = 1", SAFFindDirectionEnum.Last) & " " & Convert.ToString(o("Code")))
        Next
    End Sub

    <Fact>
    Public Sub RequeryKeepsThePositionOrStartsOver()
        Dim h = Fixture()
        Dim o = Cust(h)
        o.Bookmark = 2
        h.Conn.ExecuteSQL("UPDATE Cust SET Name = 'Bobby' WHERE Code = 'C2'; INSERT INTO Cust (Code) VALUES ('C4')", SQLExecuteEnum.saBatchExecute)
        ' With ForceRecordRequery set, a plain Requery stays on bookmark 2 and shows the new name.
        ' Count stays at 3 even though C4 was inserted.
        o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeForceRecordRequery) = True
        Assert.True(o.Requery())
        Assert.Equal("C2 Bobby 3", o("Code") & " " & o("Name") & " " & o.Count)
        ' The third argument True makes the requery start over at C1, and the count now includes
        ' C4.
        Assert.True(o.Requery(False, False, True))
        Assert.Equal("C1 4", o("Code") & " " & o.Count)
        Dim g = h.InitObject("SELECT ID, Code FROM Cust", "", "", "", SAFRecordSetType.DBCustomRS)
        g.Bookmark = 2
        Assert.True(g.Requery())
        Assert.Equal("C2", g("Code"))
    End Sub

    <Fact>
    Public Sub AsyncFetchPutsTheHintAfterTheOrder()
        ' With the AsyncFetch option on, rows still come back in table order and then in the
        ' requested order.
        Dim o = Cust(Fixture("INSERT INTO SAFOption (Category, Name, OptValue) VALUES ('Database', 'AsyncFetch', '1')"))
        Assert.Equal("C1,C2,C3", Rows(o, "Code"))
        o.Order = "Name DESC"
        Assert.Equal("C3,C2,C1", Rows(o, "Code"))
    End Sub

End Class
