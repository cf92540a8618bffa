' Opening and closing a database as a user: SAFSQLConnect.SAFInit and SAFClose.
Public Class OpenCloseTests

    ''' <summary>
    ''' Builds a fresh params object from the host that carries only the SAFType value; the "Lock"
    ''' command reads it to decide which kind of lock to take.
    ''' </summary>
    Private Shared Function LockParams(h As Host, safType As String) As ISAFParams
        Dim p = h.newISAFParams()
        SAFServFunctions.ParamsValue(p, "SAFType") = safType
        Return p
    End Function

    <Fact>
    Public Sub OpenLogsAndCloseDropsTheUsersLocksButDatabaseLocks()
        Dim db = TestDb.Create()
        Dim h = TestDb.Open(db)
        Assert.True(CBool(h.Conn.Execute("Lock", LockParams(h, "Form"))))
        Assert.True(CBool(h.Conn.Execute("Lock", LockParams(h, "Database"))))
        Assert.True(h.Conn.SetOption(0, "Database", "LastUpdate", #2024-03-05 18:00#.ToOADate()))
        Assert.True(h.Conn.SAFClose())

        ' The first session is already closed, so this reopen sees what SAFClose left behind.
        Dim again = TestDb.Open(db)
        ' Both locks belonged to the same user, yet only the Database lock is expected to survive
        ' the close; the Form lock is dropped.
        Assert.Equal({"Database"}, TestDb.Rows(again, "SELECT SAFType FROM SAFLocks", "SAFType"))
        Dim log = TestDb.Rows(again, "SELECT Action, SAFType, IDSAFUser FROM SAFLog", "Action", "SAFType", "IDSAFUser")
        ' Each row reads "Action|SAFType|IDSAFUser". The Open rows carry the database name as
        ' SAFType, and the Close row has an empty SAFType. All three rows are logged for user 1.
        Assert.Equal({CInt(LogActionEnum.Open) & "|" & db & "|1", CInt(LogActionEnum.Close) & "||1", CInt(LogActionEnum.Open) & "|" & db & "|1"}, log)
        Assert.Equal({Convert.ToString(#2024-03-05#)}, TestDb.Rows(again, "SELECT DocDate FROM SAFLog WHERE Action = " & CInt(LogActionEnum.Close), "DocDate"))
    End Sub

    <Fact>
    Public Sub EmptyOrDomainUserOpensAsTheMachinesUser()
        Dim db = TestDb.Create()
        Assert.Equal(Environment.UserName, TestDb.Open(db).Conn.SAFUser.Name)
        ' A name qualified with a backslash is expected to fall back to the machine's user, the
        ' same as an empty name.
        Assert.Equal(Environment.UserName, TestDb.Open(db, "DOMAIN\someone").Conn.SAFUser.Name)
    End Sub

    <Fact>
    Public Sub UserNotInSAFUserOrWithAWrongPasswordIsRefused()
        Dim db = TestDb.Create(withUser:=False)
        ' With withUser:=False the machine's user is never put in SAFUser, so a plain SAFInit is
        ' refused and the error text names that user.
        Dim e = TestDb.ErrorOf(Sub() Call New Host().Conn.SAFInit("(local)\" & db))
        Assert.Equal(CInt(SAFServerErrorEnum.SAFServer_WrongUser), e.Number)
        Assert.Contains(Environment.UserName, e.Text)

        db = TestDb.Create()
        Assert.True(TestDb.Open(db).Conn.SAFUser.Add("ann", "secret"))
        Assert.Equal("ann", TestDb.Open(db, "ann", "secret").Conn.SAFUser.Name)
        ' The same login with a wrong password gets the same WrongUser number, and the text names
        ' the login.
        e = TestDb.ErrorOf(Sub() Call New Host().Conn.SAFInit("(local)\" & db, "ann", "wrong"))
        Assert.Equal(CInt(SAFServerErrorEnum.SAFServer_WrongUser), e.Number)
        Assert.Contains("ann", e.Text)
    End Sub

    <Fact>
    Public Sub MissingDatabaseLockedDatabaseAndNewerStructureAreRefused()
        Assert.Equal(CInt(SAFServerErrorEnum.SAFServer_WrongDB), TestDb.ErrorOf(Sub() Call New Host().Conn.SAFInit("(local)\NoSuchDatabase")).Number)

        Dim db = TestDb.Create()
        Dim admin = TestDb.Open(db)
        Assert.True(admin.Conn.SAFUser.Add("ann", "secret"))
        ' A host whose StructureDate is later than the database's structure date is refused with
        ' StrucUpdate.
        Dim newer As New Host() With {.StructureDate = Now}
        Assert.Equal(CInt(SAFServerErrorEnum.SAFServer_StrucUpdate), TestDb.ErrorOf(Sub() newer.Conn.SAFInit("(local)\" & db)).Number)
        ' LastStrucChange is set to 13:00 today and the host claims 18:00 today, which is still
        ' refused. So the comparison is expected to take the time of day into account, not just
        ' the date.
        Assert.True(admin.Conn.SetOption(0, "Database", "LastStrucChange", Today.AddHours(13).ToOADate()))
        Dim sameDay As New Host() With {.StructureDate = Today.AddHours(18)}
        Assert.Equal(CInt(SAFServerErrorEnum.SAFServer_StrucUpdate), TestDb.ErrorOf(Sub() sameDay.Conn.SAFInit("(local)\" & db)).Number)

        ' While the admin holds a Database lock, a different user with valid credentials is
        ' refused with DatabaseLock.
        Assert.True(CBool(admin.Conn.Execute("Lock", LockParams(admin, "Database"))))
        Assert.Equal(CInt(SAFServerErrorEnum.DatabaseLock), TestDb.ErrorOf(Sub() Call New Host().Conn.SAFInit("(local)\" & db, "ann", "secret")).Number)
    End Sub

End Class
