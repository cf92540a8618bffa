' SAFSQLConnect's jobs on an open database: options, rights, log, locks, transactions, SQL,
' translation, server facts; then the rules they rest on.
Public Class ConnectionTests

    ''' <summary>
    ''' Adds the user ann through the admin host's connection and opens a second host on the same
    ''' database as her, so a test can compare what two users see; the Add must succeed, so calling
    ''' this twice on one database fails the assertion.
    ''' </summary>
    Private Shared Function OpenAnn(db As String, admin As Host) As Host
        Assert.True(admin.Conn.SAFUser.Add("ann", "secret"))
        Return TestDb.Open(db, "ann", "secret")
    End Function

    <Fact>
    Public Sub OptionsGlobalPerUserAndUserOnly()
        Dim c = TestDb.Open(TestDb.Create()).Conn
        Dim uid = c.UserID
        ' Nothing is stored yet, so the default passed last comes back unchanged.
        Assert.Equal("none", c.GetOption(uid, "Print", "Copies", "none"))
        Assert.True(c.SetOption(0, "Print", "Copies", "2"))
        ' The user has no row of his own, so GetOption falls back to the global value stored under
        ' user 0.
        Assert.Equal("2", c.GetOption(uid, "Print", "Copies", "none"))
        ' The trailing True reads only the user's own row, so the global 2 does not show through
        ' and the default is returned.
        Assert.Equal("none", c.GetOption(uid, "Print", "Copies", "none", True))
        Assert.True(c.SetOption(uid, "Print", "Copies", "5"))
        Assert.Equal("5", c.GetOption(uid, "Print", "Copies", "none", True))
        ' Writing the user's 5 leaves the global value under 0 at 2.
        Assert.Equal("2", c.GetOption(0, "Print", "Copies", "none"))
        Assert.True(c.SetOption(0, "Print", "Language", SAFLanguageEnum.SAFRussian))
        ' An enum value is stored and read back; with a numeric default the result equals 3.
        Assert.Equal(3, c.GetOption(0, "Print", "Language", 0))
        Assert.True(c.SetUserOption(uid, "Print", "Copies", "7"))
        ' User options are a store apart: 7 is read here rather than the 5 written by SetOption,
        ' and user 0 has nothing in it even though SetOption wrote a global row.
        Assert.Equal("7", c.GetUserOption(uid, "Print", "Copies", "none"))
        Assert.Equal("none", c.GetUserOption(0, "Print", "Copies", "none"))
    End Sub

    <Fact>
    Public Sub RightsFromSAFURightsAndSAFUserAreReadAgainAfterResetAuditInfo()
        Dim h = TestDb.Open(TestDb.Create())
        Dim c = h.Conn
        Sql(h, "INSERT INTO SAFURights (Category, ObjectName, ObjectID, FieldName, IDSAFUser, Granted, Denied, Auditing) VALUES ('TABLE', 'GDocument', 0, '', 0, 15, 0, 5)",
            "INSERT INTO SAFURights (Category, ObjectName, ObjectID, FieldName, IDSAFUser, Granted, Denied, Auditing) VALUES ('Privileges', '', 0, '', 0, 3, 0, 0)",
            "UPDATE SAFUser SET Granted = 12")
        ' A full mask of 15 against Granted 15 gives 15.
        Assert.Equal(15, c.GetAccess(c.UserID, "TABLE", "GDocument", 0, 15))
        ' Auditing 5 masked with 3 gives 5 And 3 = 1.
        Assert.Equal(1, c.GetAudit(c.UserID, "TABLE", "GDocument", 0, 3))
        ' Privileges combine the Privileges row of SAFURights with SAFUser.Granted: 3 Or 12 = 15.
        Assert.Equal(15, c.GetPrivileges(c.UserID, 255))
        Sql(h, "UPDATE SAFURights SET Granted = 1, Auditing = 2", "UPDATE SAFUser SET Granted = 0")
        ' The rights were read once and kept, so the changed rows do not show yet.
        Assert.Equal(15, c.GetAccess(c.UserID, "TABLE", "GDocument", 0, 15))
        Assert.True(CBool(c.Execute("ResetAuditInfo", Nothing)))
        ' ResetAuditInfo drops the kept rights and reads both tables again: access 1, audit 2 And
        ' 3 = 2, privileges 1 Or 0 = 1.
        Assert.Equal(1, c.GetAccess(c.UserID, "TABLE", "GDocument", 0, 15))
        Assert.Equal(2, c.GetAudit(c.UserID, "TABLE", "GDocument", 0, 3))
        Assert.Equal(1, c.GetPrivileges(c.UserID, 255))
    End Sub

    <Fact>
    Public Sub WriteLogAddsASAFLogRowThroughSAF_Log()
        Dim h = TestDb.Open(TestDb.Create())
        ' The spaces around the description are trimmed, and the integer OLE date is stored as a
        ' date in DocDate.
        Assert.True(h.Conn.WriteLog(LogActionEnum.lgaInform, "GDocument", 5, " checked ", "No1", CInt(#2024-03-01#.ToOADate())))
        ' This call returns True, yet the query below yields a single row, so the type ISAFObject
        ' adds no row with action 6.
        Assert.True(h.Conn.WriteLog(LogActionEnum.lgaInform, "ISAFObject", 6))
        Assert.Equal({h.Conn.UserID & "|6|GDocument|5|checked|No1|" & Convert.ToString(#2024-03-01#)},
                     TestDb.Rows(h, "SELECT * FROM SAFLog WHERE Action = 6", "IDSAFUser", "Action", "SAFType", "RecID", "Description", "Name", "DocDate"))
    End Sub

    <Fact>
    Public Sub LockLockInfoAndUnLock()
        Dim h = TestDb.Open(TestDb.Create())
        ' "ID/1" puts the record ID 5 under the nested name ID with index 1; the lock is taken for
        ' the current user.
        Assert.True(CBool(h.Conn.Execute("Lock", Params(h, "SAFType", "GDocument", "ID/1", 5, "LockType", "Edit"))))
        Dim info = Params(h, "SAFType", "GDocument")
        ' LockInfo, given only the type, fills the same params object with the record ID, the lock
        ' type and the holder.
        Assert.True(CBool(h.Conn.Execute("LockInfo", info)))
        Assert.Equal("5|Edit|" & h.Conn.UserID, String.Join("|", SAFServFunctions.ParamsValue(info, "ID", "1"), info("LockType"), info("IDSAFUSER")))
        Assert.True(CBool(h.Conn.Execute("UnLock", Params(h, "SAFType", "GDocument", "ID/1", 5))))
        ' After UnLock no lock is left on the type, so LockInfo returns False.
        Assert.False(CBool(h.Conn.Execute("LockInfo", Params(h, "SAFType", "GDocument"))))
    End Sub

    <Fact>
    Public Sub NestedTransactionCommitsAtTheOutermostCommit()
        Dim db = TestDb.Create()
        Dim h = TestDb.Open(db)
        Dim c = h.Conn
        ' Closing and initialising again with the server and database string brings the same
        ' connection back up; the rest of the test runs on it.
        Assert.True(c.SAFClose())
        Assert.True(c.SAFInit("(local)\" & db))
        c.Attributes(ISAFConnectAttributeEnum.connRefreshCachedLink) = "SAFLocks"
        Dim o = h.NewObject("SAFLocks")
        Assert.True(o.Init())
        Dim link = h.InitObject("SELECT * FROM SAFLocks", "", "", "SAFLocks", SAFRecordSetType.DBCustomRS)
        ' The custom record set is registered under SAFLocks in the connection's user links, the
        ' name that connRefreshCachedLink is set to before and after the changes.
        CType(c.Attributes(ISAFConnectAttributeEnum.connUserLinks), Dictionary(Of String, Object))("SAFLocks") = link
        Assert.True(c.BeginTrans())
        Assert.True(o.AddNew())
        o("SAFType") = "Added"
        Assert.True(o.Update())
        Assert.True(c.BeginTrans(SAFTransactionType.SERIALIZABLE))
        ' The second BeginTrans nests, so the transactional attribute counts two levels.
        Assert.Equal(2, c.Attributes(ISAFConnectAttributeEnum.SAFConnectAttribute_Transactional))
        ' Without a flag ExecuteSQL buffers the statement instead of sending it.
        c.ExecuteSQL("INSERT INTO SAFLocks (SAFType) VALUES ('Buffered')")
        c.Attributes(ISAFConnectAttributeEnum.connRefreshCachedLink) = "SAFLocks"
        Assert.True(c.CommitTrans())
        ' The inner commit ends only one level: the registered link still holds no rows.
        Assert.Equal(0, link.Count)
        Assert.True(c.CommitTrans())
        ' At the outermost commit the link sees both the record added through o and the buffered
        ' insert.
        Assert.Equal(2, link.Count)
        Assert.True(c.BeginTrans())
        Assert.True(c.Rollback())
        ' Rolling back an empty transaction leaves the committed record in the object.
        Assert.Equal(1, o.Count)
        ' Two rows in all, one of them from the buffered statement.
        Assert.Equal({"2|1"}, TestDb.Rows(h, "SELECT COUNT(*) AS N, SUM(CASE WHEN SAFType = 'Buffered' THEN 1 ELSE 0 END) AS B FROM SAFLocks", "N", "B"))
    End Sub

    <Fact>
    Public Sub ExecuteSQLBuffersUntilAFlushAndAFailingBatchReachesTheCallerOnce()
        Dim db = TestDb.Create()
        Dim h = TestDb.Open(db)
        Dim other = TestDb.Open(db)
        ' A buffered statement is not sent yet, so a second connection sees an empty table.
        Assert.True(h.Conn.ExecuteSQL("INSERT INTO SAFLocks (SAFType) VALUES ('Later')"))
        Assert.Empty(TestDb.Rows(other, "SELECT SAFType FROM SAFLocks", "SAFType"))
        ' saBatchExecute sends the buffer and then the new statement, in that order, as the ID
        ' order below shows.
        Assert.True(h.Conn.ExecuteSQL("INSERT INTO SAFLocks (SAFType) VALUES ('Now')", SQLExecuteEnum.saBatchExecute))
        Assert.Equal({"Later", "Now"}, TestDb.Rows(other, "SELECT SAFType FROM SAFLocks ORDER BY ID", "SAFType"))
        ' A failing batch raises the server's own message to the caller.
        Dim e = TestDb.ErrorOf(Sub() h.Conn.ExecuteSQL("INSERT INTO NoTable (x) VALUES (1)", SQLExecuteEnum.saBatchExecute))
        Assert.Contains("Invalid object name 'NoTable'", e.Text)
        ' Buffered, the same bad statement returns True because nothing has been sent.
        Assert.True(h.Conn.ExecuteSQL("INSERT INTO NoTable (x) VALUES (1)"))
        ' The next write sends the buffer, meets the bad statement and returns False; the second
        ' SetOption succeeds, so the failed statement is not kept for later calls.
        Assert.False(h.Conn.SetOption(0, "Print", "Copies", "1"))
        Assert.True(h.Conn.SetOption(0, "Print", "Copies", "1"))
    End Sub

    <Fact>
    Public Sub TranslateFromSAFLanguage()
        Dim h = TestDb.Open(TestDb.Create())
        Sql(h, "INSERT INTO SAFLanguage (SYSTEM, ENGLISH, ESTONIAN, RUSSIAN) VALUES ('Save', 'Save it', 'Salvesta', '')")
        ' The row holds one text per language column; translation finds the row by the text in the
        ' source column and returns the target column.
        Assert.Equal("Salvesta", h.Translate("Save", SAFLanguageEnum.SAFSystemLang, SAFLanguageEnum.SAFEstonian))
        ' The default language gives the ENGLISH column here.
        Assert.Equal("Save it", h.Translate("Salvesta", SAFLanguageEnum.SAFEstonian, SAFLanguageEnum.SAFDefaultLang))
        ' The RUSSIAN column is empty, so the result falls back to the SYSTEM text.
        Assert.Equal("Save", h.Translate("Save it", SAFLanguageEnum.SAFEnglish, SAFLanguageEnum.SAFRussian))
        ' A text with no row comes back unchanged.
        Assert.Equal("Unknown", h.Translate("Unknown", SAFLanguageEnum.SAFEnglish, SAFLanguageEnum.SAFEstonian))
    End Sub

    <Fact>
    Public Sub ServerFactsAndAttributes()
        Dim db = TestDb.Create()
        Dim h = TestDb.Open(db)
        Dim c = h.Conn
        Assert.Equal("SQL Server 2016", c.Execute("DBVersion", Nothing))
        Assert.Equal(False, c.Execute("IsMSDE", Nothing))
        Assert.Equal(False, c.Execute("IsEvaluation", Nothing))
        Assert.Equal(0, c.Execute("MaxSize", Nothing))
        ' ActualSize is the data file in whole megabytes: a file of 8,388,608 bytes is 8192 KB,
        ' and 8192 / 1024 rounds to 8.
        Dim kb = New IO.FileInfo(IO.Path.Combine(Environment.GetEnvironmentVariable("SAFSQL_DATA"), db & ".db")).Length \ 1024
        Assert.Equal(Of Object)(Math.Round(kb / 1024), c.Execute("ActualSize", Nothing))
        ' Database_Exists gives True for an existing database but Nothing, not False, for a
        ' missing one.
        Assert.Equal(True, c.Execute("Database_Exists", Params(h, "DataPath", "(local)\", "DataName", db)))
        Assert.Null(c.Execute("Database_Exists", Params(h, "DataName", "NoSuchDatabase")))
        Assert.Equal(True, c.Execute("FieldExists", Params(h, "TableName", "SAFLocks", "FieldName", "RecID")))
        Assert.Equal(False, c.Execute("FieldExists", Params(h, "TableName", "SAFLocks", "FieldName", "Nope")))
        ' BalanceMode reads Default until a table DCurBalanceStore exists, then Trigger.
        Assert.Equal("Default", c.Execute("BalanceMode", Nothing))
        Sql(h, "CREATE TABLE DCurBalanceStore (ID int)")
        Assert.Equal("Trigger", c.Execute("BalanceMode", Nothing))
        Assert.Null(c.Execute("Update_DCurPosBalance", Nothing))

        ' connMachine keeps the server and database string given at open, and the connection
        ' string and database attribute carry the database name.
        Assert.Equal("(local)\" & db, c.Attributes(ISAFConnectAttributeEnum.connMachine))
        Assert.Contains("DATABASE=" & db & ";", CStr(c.Attributes(ISAFConnectAttributeEnum.connConnectionString)))
        Assert.Equal(db, c.Attributes(ISAFConnectAttributeEnum.SAFConnectAttributeDataBase))
        ' Attributes with negative numbers give server facts here: -3 yields (local), -4 the
        ' Windows user name, -6 the string 7.
        Assert.Equal("(local)", c.Attributes(CType(-3, ISAFConnectAttributeEnum)))
        Assert.Equal(Environment.UserName, c.Attributes(CType(-4, ISAFConnectAttributeEnum)))
        Assert.Equal("7", c.Attributes(CType(-6, ISAFConnectAttributeEnum)))
        Dim errorLog = IO.Path.GetTempFileName()
        ' -23 names a file and -24 a text; the failing batch below writes that text into the file.
        c.Attributes(CType(-23, ISAFConnectAttributeEnum)) = errorLog
        c.Attributes(CType(-24, ISAFConnectAttributeEnum)) = "while testing"
        TestDb.ErrorOf(Sub() c.ExecuteSQL("DELETE FROM NoTable", SQLExecuteEnum.saBatchExecute))
        Assert.Contains("while testing", IO.File.ReadAllText(errorLog))
        Assert.Equal(0, c.Attributes(ISAFConnectAttributeEnum.connNestedTransactionCount))
        Assert.Equal(SAFLanguageEnum.SAFEnglish, c.Attributes(ISAFConnectAttributeEnum.connLanguage))
        Assert.IsType(Of Dictionary(Of String, Object))(c.Attributes(ISAFConnectAttributeEnum.connUserLinks))
        Dim cb As New Callback()
        ' A callback object set as an attribute is returned as the same instance.
        c.Attributes(ISAFConnectAttributeEnum.connCallback) = cb
        Assert.Same(cb, c.Attributes(ISAFConnectAttributeEnum.connCallback))
        Assert.Equal(DBTypeEnum.SQLServer, c.DBType)
        ' The user who opened the database is the Windows user, with ID 1.
        Assert.Equal(1, CType(c, ISAFConnect).UserID)
        Assert.Equal(Environment.UserName, c.SAFUser.Name)

        ' A new connection takes its language from its parent host, so the error on opening a
        ' missing database comes in Estonian; the host is then set back to English and made c's
        ' parent again.
        h.Language = SAFLanguageEnum.SAFEstonian
        Dim est As New SAFSQLConnect() With {.Parent = h}
        Dim e = TestDb.ErrorOf(Sub() est.SAFInit("(local)\NoSuchDatabase"))
        h.Language = SAFLanguageEnum.SAFEnglish
        c.Parent = h
        Assert.Contains("Andmebaasi ei leidu", e.Text)
    End Sub

    <Fact>
    Public Sub RightsPrecedence()
        Dim db = TestDb.Create()
        Dim h = TestDb.Open(db)
        Dim ann = OpenAnn(db, h)
        Dim annID = ann.Conn.UserID
        Dim uid = h.Conn.UserID
        ' Field row of the user; object-ID row of all users (a bit both granted and denied stays
        ' denied); object row of all users; category row with NULLs, of which only the low 16 bits count.
        Sql(h, "INSERT INTO SAFURights (Category, ObjectName, ObjectID, FieldName, IDSAFUser, Granted, Denied, Auditing) VALUES ('DOCUMENT', 'Invoice', 7, 'Amount', " & uid & ", 0, 1, 0)",
            "INSERT INTO SAFURights (Category, ObjectName, ObjectID, FieldName, IDSAFUser, Granted, Denied, Auditing) VALUES ('DOCUMENT', 'Invoice', 7, '', 0, 6, 4, 0)",
            "INSERT INTO SAFURights (Category, ObjectName, ObjectID, FieldName, IDSAFUser, Granted, Denied, Auditing) VALUES ('DOCUMENT', 'Invoice', 0, '', 0, 15, 0, 0)",
            "INSERT INTO SAFURights (Category, ObjectName, ObjectID, FieldName, IDSAFUser, Granted, Denied, Auditing) VALUES ('DOCUMENT', '', NULL, NULL, NULL, 65537, NULL, NULL)",
            "INSERT INTO SAFURights (Category, ObjectName, ObjectID, FieldName, IDSAFUser, Granted, Denied, Auditing) VALUES ('DOCUMENT', 'WDPayOut', 0, '', 0, 15, 0, 0)",
            "INSERT INTO SAFURights (Category, ObjectName, ObjectID, FieldName, IDSAFUser, Granted, Denied, Auditing) VALUES ('DOCUMENT', 'WDAccount', 0, '', " & annID & ", 0, 1026, 0)")
        ' For the user: object row 15, the object-ID row clears bit 4, which it both grants and
        ' denies, and his field row denies 1: 15 And Not 4 And Not 1 = 10.
        Assert.Equal(10, h.Conn.GetAccess(uid, "DOCUMENT", "Invoice", 7, 15, "Amount"))
        ' ann has no field row, so only bit 4 goes: 15 And Not 4 = 11.
        Assert.Equal(11, h.Conn.GetAccess(annID, "DOCUMENT", "Invoice", 7, 15, "Amount"))
        ' ID 8 has no row of its own, so the object row's 15 stands.
        Assert.Equal(15, h.Conn.GetAccess(uid, "DOCUMENT", "Invoice", 8, 15))
        ' Order has no object row and falls to the category row: 65537 keeps its low 16 bits, 1,
        ' so the result is 1.
        Assert.Equal(1, h.Conn.GetAccess(uid, "DOCUMENT", "Order", 0, 65537))
        ' Delete on WDPayOut only for a member of SAFPalk (or an admin), asked by the user himself.
        h.Conn.Execute("FixSAFPalk", Params(h, "IDSAFUser", annID))
        ' ann asking about herself loses bit 8: 15 And Not 8 = 7; asked about another user, or by
        ' the admin's connection, 15 stays.
        Assert.Equal(7, ann.Conn.GetAccess(annID, "DOCUMENT", "WDPayOut", 0, 15))
        Assert.Equal(15, ann.Conn.GetAccess(uid, "DOCUMENT", "WDPayOut", 0, 15))
        Assert.Equal(15, h.Conn.GetAccess(uid, "DOCUMENT", "WDPayOut", 0, 15))
    End Sub

    <Fact>
    Public Sub OptionCacheIsDroppedByAWriteAndByResetOptions()
        Dim h = TestDb.Open(TestDb.Create())
        Dim c = h.Conn
        Assert.True(c.SetOption(0, "Print", "Copies", "1"))
        Assert.Equal("1", c.GetOption(0, "Print", "Copies", ""))
        Sql(h, "UPDATE SAFOption SET OptValue = '2'")
        ' The direct update is not seen: the value is served from a cache.
        Assert.Equal("1", c.GetOption(0, "Print", "Copies", ""))
        ' A different default misses that cache entry and reads the database, giving 2.
        Assert.Equal("2", c.GetOption(0, "Print", "Copies", "other default"))
        Assert.True(c.SetOption(c.UserID, "Print", "Copies", "3"))
        ' A SetOption, even for the user, drops the cache, so the global read goes to the
        ' database.
        Assert.Equal("2", c.GetOption(0, "Print", "Copies", ""))
        ' Global options are rows with IDSAFUser NULL, as the 4 read at the end shows.
        Sql(h, "UPDATE SAFOption SET OptValue = '4' WHERE IDSAFUser IS NULL")
        Assert.Equal("2", c.GetOption(0, "Print", "Copies", ""))
        Assert.True(CBool(c.Execute("ResetOptions", Nothing)))
        ' ResetOptions drops the cache, so the 4 written directly shows.
        Assert.Equal("4", c.GetOption(0, "Print", "Copies", ""))
    End Sub

    <Fact>
    Public Sub LockOnATakenTypeAndRecordIsRefusedWithTheHolder()
        Dim db = TestDb.Create()
        Dim h = TestDb.Open(db)
        Dim ann = OpenAnn(db, h)
        Assert.True(CBool(h.Conn.Execute("Lock", Params(h, "SAFType", "GDocument", "ID/1", 5, "LockType", "Edit"))))
        Dim refused = Params(ann, "SAFType", "GDocument", "ID/1", 5, "LockType", "View")
        ' ann's View lock on a record held for Edit is refused, and her params are filled with the
        ' holder's ID, lock type and a time stamp.
        Assert.False(CBool(ann.Conn.Execute("Lock", refused)))
        Assert.Equal(h.Conn.UserID & "|Edit", refused("IDSAFUSER") & "|" & refused("LockType"))
        Assert.IsType(Of Date)(refused("TS"))
        ' The holder asking again for the same record is refused too.
        Assert.False(CBool(h.Conn.Execute("Lock", Params(h, "SAFType", "GDocument", "ID/1", 5))))
        ' Another record of the same type is free.
        Assert.True(CBool(ann.Conn.Execute("Lock", Params(ann, "SAFType", "GDocument", "ID/1", 6))))
        ' UnlockAll with IDSAFUSER releases that other user's locks, so ann can take record 5.
        Assert.True(CBool(ann.Conn.Execute("UnLock", Params(ann, "SAFType", "UnlockAll", "IDSAFUSER", h.Conn.UserID))))
        Assert.True(CBool(ann.Conn.Execute("Lock", Params(ann, "SAFType", "GDocument", "ID/1", 5))))
        ' Now ann holds record 6, so the first user is refused.
        Assert.False(CBool(h.Conn.Execute("Lock", Params(h, "SAFType", "GDocument", "ID/1", 6))))
    End Sub

    <Fact>
    Public Sub BeginCommitLogGatherOneRowAndRollbackLogDropsThem()
        Dim h = TestDb.Open(TestDb.Create())
        Dim c = h.Conn
        ' Marks GDocument as a document in the host's table list before the record set passed to
        ' CommitLog is built.
        h.Tables("GDocument") = New TableDef With {.IsDocument = True}
        Sql(h, "INSERT INTO GDocument (SourceDocNo, DocDate) VALUES ('A-1', '2024-03-05 18:00')")
        Dim doc = h.InitObject("SELECT * FROM GDocument", "", "", "", SAFRecordSetType.DBCustomRS)
        ' Between BeginLog and CommitLog each WriteLog adds to a gathered text instead of writing
        ' a row.
        c.Execute("BeginLog", Params(h, "SAFType", "GDocument"))
        Assert.True(c.WriteLog(LogActionEnum.saLogModify, "GDocument", 0, "Date changed"))
        ' The type is matched regardless of case.
        Assert.True(c.WriteLog(LogActionEnum.saLogAdd, "gdocument", 0, "Created"))
        Assert.True(c.WriteLog(LogActionEnum.saLogModify, "GDocRow", 3, "Row 3"))
        ' ", again" ends up on the first line, joined to "Date changed", while each other text
        ' takes a line of its own.
        Assert.True(c.WriteLog(LogActionEnum.saLogModify, "GDocument", 0, ", again"))
        ' CommitLog writes a single row: the Description param comes last, RecID, Name and DocDate
        ' come from the document record, SAFType is upper-cased and the 18:00 time is dropped.
        c.Execute("CommitLog", Params(h, "DocData", doc, "Description", "by hand"))
        c.Execute("BeginLog", Params(h, "SAFType", "GDocument"))
        Assert.True(c.WriteLog(LogActionEnum.saLogDelete, "GDocument", 1, "Deleted"))
        ' RollbackLog discards the gathered delete; the query, which skips Open rows, finds only
        ' the committed row.
        c.Execute("RollbackLog", Nothing)
        Assert.Equal({"1|GDOCUMENT|1|Date changed, again" & vbCrLf & "Created" & vbCrLf & "Row 3" & vbCrLf & "by hand|A-1|" & Convert.ToString(#2024-03-05#)},
                     TestDb.Rows(h, "SELECT * FROM SAFLog WHERE Action <> " & CInt(LogActionEnum.Open), "Action", "SAFType", "RecID", "Description", "Name", "DocDate"))
    End Sub

    <Fact>
    Public Sub RollbackDropsBufferedSQLDatabaseChangesAndEnlistedRecords()
        Dim h = TestDb.Open(TestDb.Create())
        Dim c = h.Conn
        Dim o = h.NewObject("SAFLocks")
        Assert.True(o.Init())
        Assert.True(c.BeginTrans())
        ' This insert, made while the transaction is open, is gone at the end like every other row
        ' before 'After'.
        Sql(h, "INSERT INTO SAFLocks (SAFType) VALUES ('Sent')")
        Assert.True(o.AddNew())
        o("SAFType") = "Added"
        Assert.True(o.Update())
        Assert.True(c.BeginTrans())
        c.ExecuteSQL("INSERT INTO SAFLocks (SAFType) VALUES ('Buffered')")
        ' A rollback at the inner level unwinds both levels at once: the count drops to 0 and the
        ' record added through o leaves the object.
        Assert.True(c.Rollback())
        Assert.Equal(0, c.Attributes(ISAFConnectAttributeEnum.connNestedTransactionCount))
        Assert.Equal(0, o.Count)
        ' A Rollback with no transaction open still returns True.
        Assert.True(c.Rollback())
        Assert.Equal(0, c.Attributes(ISAFConnectAttributeEnum.connNestedTransactionCount))
        Sql(h, "INSERT INTO SAFLocks (SAFType) VALUES ('After')")
        Assert.True(c.BeginTrans())
        Sql(h, "INSERT INTO SAFLocks (SAFType) VALUES ('Undone')")
        ' The bad statement is buffered; CommitTrans sends it, fails, returns False, and the
        ' 'Undone' row is rolled back.
        c.ExecuteSQL("INSERT INTO NoTable (x) VALUES (1)")
        Assert.False(c.CommitTrans())
        Assert.Equal({"After"}, TestDb.Rows(h, "SELECT SAFType FROM SAFLocks", "SAFType"))
    End Sub

    <Fact>
    Public Sub BeginTransThatBeginsNothingReturnsFalseAndCountsNoLevel()
        Dim db = TestDb.Create()
        Dim h = TestDb.Open(db)
        ' A six-character GUID suffix gives the user a name not used before in this database.
        Dim a = "ann" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Assert.True(h.Conn.SAFUser.Add(a, "secret"))
        Dim c = TestDb.Open(db, a, "secret").Conn
        c.ExecuteSQL("INSERT INTO NoTable (x) VALUES (1)")
        ' The buffered bad statement is sent as BeginTrans starts and fails, so no transaction
        ' begins.
        Assert.False(c.BeginTrans())
        h.Conn.SAFUser.Info(a) = "other"
        Assert.True(h.Conn.SAFClose())
        ' After the user's Info is changed and the other connection closes, BeginTrans on this
        ' connection fails again.
        Assert.False(c.BeginTrans())
        ' Neither failed BeginTrans counted a level.
        Assert.Equal(0, c.Attributes(ISAFConnectAttributeEnum.connNestedTransactionCount))
    End Sub

End Class
