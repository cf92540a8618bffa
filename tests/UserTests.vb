' Users through SAFSQLUser of a connection opened as the machine's user (an administrator):
' accounts, roles, state, passwords, table access and filters.
Public Class UserTests

    ''' <summary>
    ''' Forwards one SAFUser command from the connection that h holds; the trailing arguments are
    ''' given as alternating parameter name and value, such as "UserName", a.
    ''' </summary>
    Private Shared Function Run(h As Host, cmd As String, ParamArray kv() As Object) As Object
        ' Whatever the command returns is passed back as it is, so callers convert it with CBool
        ' where a test needs a flag.
        Return h.Conn.SAFUser.Execute(cmd, Params(h, kv))
    End Function

    ''' <summary>
    ''' Reports True when opening db with these credentials raises an error with a nonzero Number,
    ''' so a login that is refused counts as a pass.
    ''' </summary>
    Private Shared Function Refused(db As String, user As String, password As String) As Boolean
        ' A fresh Host is used for each check, so a refusal never depends on a connection that is
        ' already open.
        Return TestDb.ErrorOf(Sub() Call New Host().Conn.SAFInit("(local)\" & db, user, password)).Number <> 0
    End Function

    ' Logins are server-wide: each test takes names of its own.
    Private Shared Function NewName(name As String) As String
        ' The "N" format writes the GUID as 32 hex digits with no hyphens, so "ann" becomes "ann"
        ' plus six hex digits, nine characters in all. For "DOM\bob" the suffix follows "bob", so
        ' the "DOM" prefix is kept.
        Return name & Guid.NewGuid().ToString("N").Substring(0, 6)
    End Function

    <Fact>
    Public Sub AddedUserOpensTheDatabaseAndDeletedUserCannot()
        Dim a = NewName("ann")
        Dim db = TestDb.Create()
        Dim admin = TestDb.Open(db)
        Dim u = admin.Conn.SAFUser
        Assert.True(u.Add(a, "secret"))
        Dim ann = TestDb.Open(db, a, "secret")
        Assert.Equal(a, ann.Conn.SAFUser.Name)
        ' The ID that ann's own connection sees must match the one that the administrator looks up
        ' by name.
        Assert.Equal(ann.Conn.UserID, u.UserID(a))
        Assert.Equal(a, u.User(a)("Name"))
        ' With no name given, UserID returns the ID of the calling connection's own user.
        Assert.Equal(admin.Conn.UserID, u.UserID())
        ' Rows joins the requested columns with "|". The new user must be the only member of the
        ' SAFUser role.
        Assert.Equal({a & "|SAFUser"}, TestDb.Rows(admin, "exec sp_helprolemember 'SAFUser'", "MemberName", "DbRole"))

        Assert.True(u.Delete(a))
        Assert.True(Refused(db, a, "secret"))
        ' Looking up a deleted name gives 0 rather than an error.
        Assert.Equal(0, u.UserID(a))
        ' Delete removes the server login as well as the database user.
        Assert.Empty(TestDb.Rows(admin, "SELECT name FROM master..syslogins WHERE name = '" & a & "'", "name"))
    End Sub

    <Fact>
    Public Sub SetAdminAndSetSysAdminAreReadBackByIsAdminAndIsSysAdmin()
        Dim a = NewName("ann")
        Dim admin = TestDb.Open(TestDb.Create())
        ' The opening connection belongs to an administrator, so it reads as both admin and
        ' sysadmin.
        Assert.True(CBool(Run(admin, "IsAdmin")))
        Assert.True(CBool(Run(admin, "IsSysAdmin")))
        admin.Conn.SAFUser.Add(a, "secret")
        Assert.False(CBool(Run(admin, "IsAdmin", "UserName", a)))
        Run(admin, "SetAdmin", "UserName", a, "IsAdmin", True)
        Assert.True(CBool(Run(admin, "IsAdmin", "UserName", a)))
        ' SetAdmin alone must not grant sysadmin.
        Assert.False(CBool(Run(admin, "IsSysAdmin", "UserName", a)))
        Run(admin, "SetAdmin", "UserName", a, "IsAdmin", False)
        Assert.False(CBool(Run(admin, "IsAdmin", "UserName", a)))

        ' SetSysAdmin takes its flag under the name "IsAdmin" too. Setting it implies admin, and
        ' clearing it clears both.
        Run(admin, "SetSysAdmin", "UserName", a, "IsAdmin", True)
        Assert.True(CBool(Run(admin, "IsSysAdmin", "UserName", a)))
        Assert.True(CBool(Run(admin, "IsAdmin", "UserName", a)))
        Run(admin, "SetSysAdmin", "UserName", a, "IsAdmin", False)
        Assert.False(CBool(Run(admin, "IsSysAdmin", "UserName", a)))
        Assert.False(CBool(Run(admin, "IsAdmin", "UserName", a)))
    End Sub

    <Fact>
    Public Sub SetSAFPalkAndFixSAFPalkFollowTheDeniedWDAccountRight()
        Dim a = NewName("ann")
        Dim admin = TestDb.Open(TestDb.Create())
        admin.Conn.SAFUser.Add(a, "secret")
        ' A newly added user starts with IsSAFPalk set.
        Assert.True(CBool(Run(admin, "IsSAFPalk", "UserName", a)))
        Run(admin, "SetSAFPalk", "UserName", a, "IsSAFPalk", False)
        Assert.False(CBool(Run(admin, "IsSAFPalk", "UserName", a)))
        ' With no denial stored for the user, FixSAFPalk restores the flag that SetSAFPalk
        ' cleared.
        admin.Conn.Execute("FixSAFPalk", Nothing)
        Assert.True(CBool(Run(admin, "IsSAFPalk", "UserName", a)))

        ' A denial row on DOCUMENT/WDAccount makes FixSAFPalk clear the flag, but making the user
        ' an admin sets it again while the row is still there.
        Sql(admin, "INSERT INTO SAFURights (Category, ObjectName, Denied, IDSAFUser) SELECT 'DOCUMENT', 'WDAccount', 1026, ID FROM SAFUser WHERE Name = '" & a & "'")
        admin.Conn.Execute("FixSAFPalk", Nothing)
        Assert.False(CBool(Run(admin, "IsSAFPalk", "UserName", a)))
        Run(admin, "SetAdmin", "UserName", a, "IsAdmin", True)
        Assert.True(CBool(Run(admin, "IsSAFPalk", "UserName", a)))
    End Sub

    <Fact>
    Public Sub ChangePasswordNeedsTheOldOneAndMakesItStopWorking()
        Dim a = NewName("ann")
        Dim db = TestDb.Create()
        TestDb.Open(db).Conn.SAFUser.Add(a, "secret")
        Dim ann = TestDb.Open(db, a, "secret")
        Dim p = ann.newISAFParams()
        SAFServFunctions.ParamsValue(p, "Password") = "new"
        SAFServFunctions.ParamsValue(p, "OldPassword") = "wrong"
        ' A wrong old password makes ChangePassword return False and leaves the server's error
        ' text in the "Error" parameter.
        Assert.False(CBool(ann.Conn.SAFUser.Execute("ChangePassword", p)))
        Assert.Contains("Cannot alter the login '" & a & "'", CStr(SAFServFunctions.ParamsValue(p, "Error")))
        Assert.True(CBool(Run(ann, "ChangePassword", "Password", "new", "OldPassword", "secret")))
        ' Ann's connection is closed before the old password is checked.
        Assert.True(ann.Conn.SAFClose())
        Assert.True(Refused(db, a, "secret"))
        Assert.Equal(a, TestDb.Open(db, a, "new").Conn.SAFUser.Name)
    End Sub

    <Fact>
    Public Sub InfoSetsAPasswordWithoutTheOldOne()
        Dim a = NewName("ann")
        Dim db = TestDb.Create()
        Dim u = TestDb.Open(db).Conn.SAFUser
        u.Add(a, "secret")
        ' Setting Info replaces the password without the old one.
        u.Info(a) = "other"
        Assert.True(Refused(db, a, "secret"))
        Assert.Equal(a, TestDb.Open(db, a, "other").Conn.SAFUser.Name)
    End Sub

    <Fact>
    Public Sub DisabledUserCannotOpenTheDatabaseUntilEnabled()
        Dim a = NewName("ann")
        Dim db = TestDb.Create()
        Dim admin = TestDb.Open(db)
        admin.Conn.SAFUser.Add(a, "secret")
        Assert.True(CBool(Run(admin, "IsEnabled", "UserName", a)))
        ' The user can open the database while enabled, so the refusal after Disable comes from
        ' Disable.
        Assert.True(TestDb.Open(db, a, "secret").Conn.SAFClose())
        Run(admin, "Disable", "UserName", a)
        Assert.False(CBool(Run(admin, "IsEnabled", "UserName", a)))
        Assert.True(Refused(db, a, "secret"))
        Run(admin, "Enable", "UserName", a)
        Assert.True(CBool(Run(admin, "IsEnabled", "UserName", a)))
        ' Enable also leaves IsSAFPalk set.
        Assert.True(CBool(Run(admin, "IsSAFPalk", "UserName", a)))
        Assert.Equal(a, TestDb.Open(db, a, "secret").Conn.SAFUser.Name)
    End Sub

    <Fact>
    Public Sub EnableMakesAMissingLoginWhosePasswordInfoSets()
        Dim e = NewName("eve")
        Dim db = TestDb.Create()
        Dim admin = TestDb.Open(db)
        ' The row is written straight into SAFUser, so no server login exists for it yet. Because
        ' of that, IsEnabled is False, while "sa", which has a login, reads True.
        Sql(admin, "INSERT INTO SAFUser (Name) VALUES ('" & e & "')")
        Assert.False(CBool(Run(admin, "IsEnabled", "UserName", e)))
        Assert.True(CBool(Run(admin, "IsEnabled", "UserName", "sa")))
        Run(admin, "Enable", "UserName", e)
        Assert.True(CBool(Run(admin, "IsEnabled", "UserName", e)))
        ' Enable creates the login but does not make the user an admin. Its password is not the
        ' user name, so Info has to set one.
        Assert.False(CBool(Run(admin, "IsAdmin", "UserName", e)))
        Assert.True(Refused(db, e, e))
        admin.Conn.SAFUser.Info(e) = "secret"
        Assert.Equal(e, TestDb.Open(db, e, "secret").Conn.SAFUser.Name)
    End Sub

    <Fact>
    Public Sub IsQVUserReadsACachedListThatResetUserListsDrops()
        Dim a = NewName("ann")
        Dim admin = TestDb.Open(TestDb.Create())
        admin.Conn.SAFUser.Add(a, "secret")
        Assert.False(CBool(Run(admin, "IsQVUser", "UserName", a)))
        ' The flag is changed in the table directly, and IsQVUser keeps answering from its cached
        ' list until ResetUserLists drops that list.
        Sql(admin, "UPDATE SAFUser SET IsQVUser = 1 WHERE Name = '" & a & "'")
        Assert.False(CBool(Run(admin, "IsQVUser", "UserName", a)))
        Run(admin, "ResetUserLists")
        Assert.True(CBool(Run(admin, "IsQVUser", "UserName", a)))
        ' Without UserName the check applies to the connection's own user, who is not flagged.
        Assert.False(CBool(Run(admin, "IsQVUser")))
    End Sub

    <Fact>
    Public Sub TableAccessRevokesOrDeniesPerTableAndReadsTheDenialsBack()
        Dim a = NewName("ann")
        Dim db = TestDb.Create()
        Dim admin = TestDb.Open(db)
        Dim u = admin.Conn.SAFUser
        u.Add(a, "secret")
        Dim all = u.TableAccess(a, "SAFLog")
        ' At first the user holds every bit within AccessTypePartialSpecial on SAFLog.
        Assert.Equal(AccessTypeEnum.AccessTypePartialSpecial, all And AccessTypeEnum.AccessTypePartialSpecial)
        Dim readOnly_ = AccessTypeEnum.AccessTypeSelect Or AccessTypeEnum.AccessTypeReference
        u.TableAccess(a, "SAFLog") = readOnly_
        ' Setting Select and Reference removes exactly Update, Delete and Insert. sp_helprotect
        ' shows these as DENY rows rather than revokes, so the user's own UPDATE fails.
        Assert.Equal(all And Not (AccessTypeEnum.AccessTypeUpdate Or AccessTypeEnum.AccessTypeDelete Or AccessTypeEnum.AccessTypeInsert), u.TableAccess(a, "SAFLog"))
        Assert.Equal({"Deny|Delete", "Deny|Insert", "Deny|Update"}, TestDb.Rows(admin, "exec sp_helprotect 'SAFLog', '" & a & "'", "ProtectType", "Action").OrderBy(Function(x) x))
        Dim own = TestDb.Open(db, a, "secret").Conn
        Assert.Contains("The UPDATE permission was denied on the object 'SAFLog'", TestDb.ErrorOf(Sub() own.ExecuteSQL("UPDATE SAFLog SET Action = 0", SQLExecuteEnum.saBatchExecute)).Text)
        ' Each table is set on its own, so SAFUser keeps full access.
        Assert.Equal(all, u.TableAccess(a, "SAFUser"))
        u.TableAccess(a, "SAFLog") = AccessTypeEnum.AccessTypeUpdate
        ' Setting Update alone leaves Update as the only PartialSpecial bit on SAFLog.
        Assert.Equal(AccessTypeEnum.AccessTypeUpdate, u.TableAccess(a, "SAFLog") And AccessTypeEnum.AccessTypePartialSpecial)
        u.TableAccess(a, "SAFLog") = AccessTypeEnum.AccessTypePartialSpecial
        ' Setting all the PartialSpecial bits again returns the earlier access, and the denials no
        ' longer block the user's UPDATE.
        Assert.Equal(all, u.TableAccess(a, "SAFLog"))
        Assert.True(own.ExecuteSQL("UPDATE SAFLog SET Action = 0", SQLExecuteEnum.saBatchExecute))
    End Sub

    <Fact>
    Public Sub TableFilterIsKeptPerUserAndTable()
        Dim a = NewName("ann")
        Dim db = TestDb.Create()
        Dim u = TestDb.Open(db).Conn.SAFUser
        u.Add(a, "secret")
        ' Filters are keyed by user ID and table. An ID of 0 reads the calling connection's own
        ' user, which is why the administrator gets "".
        u.TableFilter(u.UserID(a), "SAFLog") = "Action = 1"
        Assert.Equal("", u.TableFilter(0, "SAFLog"))
        Dim own = TestDb.Open(db, a, "secret").Conn.SAFUser
        ' Ann's own connection reads her filter through 0, and any other table has none.
        Assert.Equal("Action = 1", own.TableFilter(0, "SAFLog"))
        Assert.Equal("", own.TableFilter(0, "SAFUser"))
    End Sub

    <Fact>
    Public Sub WindowsLoginGetsNoPasswordAndGroupsAreNotAdded()
        Dim w = NewName("DOM\bob")
        Dim g = NewName("staff")
        Dim admin = TestDb.Open(TestDb.Create())
        Dim u = admin.Conn.SAFUser
        ' A name with a backslash is added as a Windows login, marked by isntname = 1. The
        ' password argument is not used, and the database user is still created and made admin.
        Assert.True(u.Add(w, "ignored", pAdmin:=True))
        Assert.Equal({"1"}, TestDb.Rows(admin, "SELECT isntname FROM master..syslogins WHERE name = '" & w & "'", "isntname"))
        Assert.Equal({w}, TestDb.Rows(admin, "exec sp_helpuser", "LoginName").Where(Function(x) x.StartsWith("DOM")))
        Assert.True(CBool(Run(admin, "IsAdmin", "UserName", w)))
        ' For the Windows login, ChangePassword reports success and the Info setter completes
        ' without error.
        Assert.True(CBool(Run(admin, "ChangePassword", "UserName", w, "Password", "x")))
        u.Info(w) = "x"
        ' Adding with pGroup returns False and creates no login at all.
        Assert.False(u.Add(g, "x", pGroup:=True))
        Assert.Empty(TestDb.Rows(admin, "SELECT name FROM master..syslogins WHERE name = '" & g & "'", "name"))
    End Sub

    <Fact>
    Public Sub ExistingLoginKeepsItsPasswordAndOutlivesDeleteInOneOfItsDatabases()
        Dim a = NewName("ann")
        Dim db1 = TestDb.Create(), db2 = TestDb.Create()
        Dim u1 = TestDb.Open(db1).Conn.SAFUser, u2 = TestDb.Open(db2).Conn.SAFUser
        u1.Add(a, "secret")
        ' The login already exists from db1, so Add in db2 succeeds but keeps the first password.
        Assert.True(u2.Add(a, "other"))
        Assert.True(Refused(db2, a, "other"))
        Assert.Equal(a, TestDb.Open(db2, a, "secret").Conn.SAFUser.Name)
        ' Deleting in db2 shuts out db2 only, and the login still opens db1 until it is deleted
        ' there too.
        u2.Delete(a)
        Assert.True(Refused(db2, a, "secret"))
        Assert.Equal(a, TestDb.Open(db1, a, "secret").Conn.SAFUser.Name)
        u1.Delete(a)
        Assert.True(Refused(db1, a, "secret"))
    End Sub

    <Fact>
    Public Sub AddingAgainKeepsOneRowAndSetsTheAdminRoleEitherWay()
        Dim a = NewName("ann")
        Dim admin = TestDb.Open(TestDb.Create())
        Dim u = admin.Conn.SAFUser
        Assert.True(u.Add(a, "secret", pAdmin:=True))
        ' Adding the same name again succeeds and leaves a single SAFUser row.
        Assert.True(u.Add(a, "secret", pAdmin:=True))
        Assert.True(CBool(Run(admin, "IsAdmin", "UserName", a)))
        Run(admin, "SetSAFPalk", "UserName", a, "IsSAFPalk", True)
        ' A repeat Add without pAdmin clears the admin role but keeps IsSAFPalk.
        Assert.True(u.Add(a, "secret"))
        Assert.False(CBool(Run(admin, "IsAdmin", "UserName", a)))
        Assert.True(CBool(Run(admin, "IsSAFPalk", "UserName", a)))
        Assert.Equal({a}, TestDb.Rows(admin, "SELECT Name FROM SAFUser WHERE Name = '" & a & "'", "Name"))
    End Sub

    <Fact>
    Public Sub AddCopiesTheRightsOfTheGivenUser()
        Dim a = NewName("ann")
        Dim b = NewName("bob")
        Dim admin = TestDb.Open(TestDb.Create())
        Dim u = admin.Conn.SAFUser
        u.Add(a, "secret")
        Sql(admin, "UPDATE SAFUser SET Granted = 7 WHERE Name = '" & a & "'")
        Sql(admin, "INSERT INTO SAFURights (Category, ObjectName, Denied, IDSAFUser) SELECT 'DOCUMENT', 'WDAccount', 1026, ID FROM SAFUser WHERE Name = '" & a & "'")
        ' The third argument is the ID of a user whose Granted value and SAFURights rows are
        ' copied to the new user under its own ID.
        u.Add(b, "b", u.UserID(a))
        Assert.Equal({"7|" & u.UserID(b)}, TestDb.Rows(admin, "SELECT Granted, ID FROM SAFUser WHERE Name = '" & b & "'", "Granted", "ID"))
        Assert.Equal({"DOCUMENT|WDAccount|1026"}, TestDb.Rows(admin, "SELECT Category, ObjectName, Denied FROM SAFURights WHERE IDSAFUser = " & u.UserID(b), "Category", "ObjectName", "Denied"))
        ' The copied WDAccount denial leaves the new user without IsSAFPalk.
        Assert.False(CBool(Run(admin, "IsSAFPalk", "UserName", b)))
    End Sub

End Class
