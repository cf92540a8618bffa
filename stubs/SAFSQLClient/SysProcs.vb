' Stand-in for SQL Server's security catalog, system procedures (sp_*, xp_*) and system views
' (sys.databases, INFORMATION_SCHEMA, sysobjects, ...), computed from the stand-in's real state.
Namespace Mellaria.SAF.SAFSQLClient

    ' Logins, databases, users, roles and permissions.
    Friend Class Cat
        Private Shared Function M() As SqliteConnection
            Return Server.Master()
        End Function

        Public Shared Sub CreateDatabase(s As Session, name As String)
            If Server.Rows(M, "SELECT 1 FROM sys$databases WHERE name=@p0", name).Count > 0 Then Server.Fail("Database '" & name & "' already exists. Choose a different database name.")
            Dim f = Server.DbFile(name)
            ' An existing data file with the new name is deleted and created again without error,
            ' whereas SQL Server's CREATE DATABASE fails when the file already exists.
            Server.Disconnect(f)
            If File.Exists(f) Then File.Delete(f)
            Server.Connect(f)
            Server.Exec(M, "INSERT INTO sys$databases(name, id, created, owner) VALUES (@p0, (SELECT MAX(id) + 1 FROM sys$databases), @p1, @p2)", name, Server.Stamp(), s.Login)
        End Sub

        Public Shared Sub DropDatabase(s As Session, name As String)
            Dim d = Server.Rows(M, "SELECT name, owner FROM sys$databases WHERE name=@p0 AND name<>'master'", name)
            If d.Count = 0 OrElse Not (s.Sys OrElse s.Login.Equals(CStr(d(0)(1)), StringComparison.OrdinalIgnoreCase)) Then
                Server.Fail("Cannot drop the database '" & name & "', because it does not exist or you do not have permission.")
            End If
            Dim f = Server.DbFile(CStr(d(0)(0)))
            ' The database's connection is closed and its file deleted even while sessions use it,
            ' whereas SQL Server refuses to drop a database that is in use.
            Server.Disconnect(f)
            If File.Exists(f) Then File.Delete(f)
            Server.Exec(M, "DELETE FROM sys$databases WHERE name=@p0", name)
        End Sub

        Public Shared Sub AlterDb(name As String, field As String, v As Object)
            If Server.Rows(M, "SELECT 1 FROM sys$databases WHERE name=@p0", name).Count = 0 Then Server.Fail("Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
            Server.Exec(M, "UPDATE sys$databases SET " & field & "=@p1 WHERE name=@p0", name, v)
        End Sub

        Public Shared Sub CreateLogin(name As String, pwd As String, windows As Boolean, defdb As String)
            If Server.Rows(M, "SELECT 1 FROM sys$logins WHERE name=@p0", name).Count > 0 Then Server.Fail("The server principal '" & name & "' already exists.")
            Server.Exec(M, "INSERT INTO sys$logins VALUES (@p0, @p1, @p2, @p3, @p4)", name, If(windows, Nothing, If(pwd, "")), If(windows, 1, 0), If(defdb, "master"), Server.Stamp())
        End Sub

        Public Shared Sub DropLogin(name As String)
            If Server.Rows(M, "SELECT 1 FROM sys$logins WHERE name=@p0", name).Count = 0 Then Server.Fail("Cannot drop the login '" & name & "', because it does not exist or you do not have permission.")
            Server.Exec(M, "DELETE FROM sys$logins WHERE name=@p0; DELETE FROM sys$srvroles WHERE member=@p0", name)
            ' Sessions of the dropped login are removed, whereas SQL Server refuses to drop a
            ' login that is currently logged in.
            For Each k In Server.Sessions.Where(Function(x) x.Value.Login.Equals(name, StringComparison.OrdinalIgnoreCase)).Select(Function(x) x.Key).ToList()
                Server.Sessions.Remove(k)
            Next
        End Sub

        Public Shared Sub SetPassword(name As String, pwd As String, old As String)
            Dim r = Server.Rows(M, "SELECT pwd FROM sys$logins WHERE name=@p0 AND isnt=0", name)
            If r.Count = 0 OrElse (old IsNot Nothing AndAlso Convert.ToString(r(0)(0)) <> old) Then Server.Fail("Cannot alter the login '" & name & "', because it does not exist or you do not have permission.")
            Server.Exec(M, "UPDATE sys$logins SET pwd=@p1 WHERE name=@p0", name, If(pwd, ""))
        End Sub

        Public Shared Sub AddUser(s As Session, name As String, login As String)
            If Server.Rows(s.Conn, "SELECT 1 FROM sys$principals WHERE name=@p0", name).Count > 0 Then Server.Fail("User, group, or role '" & name & "' already exists in the current database.")
            If login IsNot Nothing Then
                If Server.Rows(M, "SELECT 1 FROM sys$logins WHERE name=@p0", login).Count = 0 AndAlso Not login.Equals(Environment.UserName, StringComparison.OrdinalIgnoreCase) Then
                    Server.Fail("'" & login & "' is not a valid login or you do not have permission.")
                End If
                If Server.Rows(s.Conn, "SELECT 1 FROM sys$principals WHERE login=@p0", login).Count > 0 Then Server.Fail("The login already has an account under a different user name.")
            End If
            Server.Exec(s.Conn, "INSERT INTO sys$principals VALUES (@p0, @p1, 0)", name, login)
        End Sub

        Public Shared Sub AddRole(s As Session, name As String)
            If Server.Rows(s.Conn, "SELECT 1 FROM sys$principals WHERE name=@p0", name).Count > 0 Then Server.Fail("User, group, or role '" & name & "' already exists in the current database.")
            Server.Exec(s.Conn, "INSERT INTO sys$principals VALUES (@p0, NULL, 1)", name)
        End Sub

        Public Shared Sub DropUser(s As Session, name As String, role As Boolean)
            If Server.Rows(s.Conn, "SELECT 1 FROM sys$principals WHERE name=@p0 AND isrole=@p1", name, If(role, 1, 0)).Count = 0 Then
                Server.Fail("Cannot drop the " & If(role, "role", "user") & " '" & name & "', because it does not exist or you do not have permission.")
            End If
            Server.Exec(s.Conn, "DELETE FROM sys$principals WHERE name=@p0; DELETE FROM sys$members WHERE member=@p0 OR role=@p0; DELETE FROM sys$perms WHERE grantee=@p0", name)
        End Sub

        ' A user for a login name, when the user is named otherwise.
        Public Shared Function UserOf(s As Session, name As String) As String
            Dim r = Server.Rows(s.Conn, "SELECT name FROM sys$principals WHERE name=@p0 UNION ALL SELECT name FROM sys$principals WHERE login=@p0", name)
            Return If(r.Count = 0, Nothing, CStr(r(0)(0)))
        End Function

        Public Shared Sub Member(s As Session, role As String, user As String, add As Boolean)
            If Server.Rows(s.Conn, "SELECT 1 FROM sys$principals WHERE name=@p0 AND isrole=1", role).Count = 0 Then Server.Fail("Cannot alter the role '" & role & "', because it does not exist or you do not have permission.")
            Dim u = UserOf(s, user)
            If u Is Nothing Then Server.Fail("Cannot add the principal '" & user & "', because it does not exist or you do not have permission.")
            Server.Exec(s.Conn, If(add, "INSERT OR IGNORE INTO sys$members VALUES (@p0, @p1)", "DELETE FROM sys$members WHERE role=@p0 AND member=@p1"), role, u)
        End Sub

        Public Shared Sub SrvMember(role As String, login As String, add As Boolean)
            If Server.Rows(M, "SELECT 1 FROM sys$logins WHERE name=@p0", login).Count = 0 AndAlso Not login.Equals(Environment.UserName, StringComparison.OrdinalIgnoreCase) Then
                Server.Fail("Cannot add the principal '" & login & "', because it does not exist or you do not have permission.")
            End If
            Server.Exec(M, If(add, "INSERT OR IGNORE INTO sys$srvroles VALUES (@p0, @p1)", "DELETE FROM sys$srvroles WHERE role=@p0 AND member=@p1"), role, login)
        End Sub

        Public Shared Sub Perm(s As Session, verb As String, acts As List(Of String), obj As String, grantee As String, withGrant As Boolean)
            Dim g = UserOf(s, grantee)
            If g Is Nothing Then Server.Fail("Cannot find the user '" & grantee & "', because it does not exist or you do not have permission.")
            For Each a In acts
                If verb = "REVOKE" Then
                    Server.Exec(s.Conn, "DELETE FROM sys$perms WHERE grantee=@p0 AND obj=@p1 AND action=@p2", g, obj, a)
                Else
                    Server.Exec(s.Conn, "INSERT OR REPLACE INTO sys$perms VALUES (@p0, @p1, @p2, @p3)", g, obj, a, If(verb = "DENY", "D", If(withGrant, "W", "G")))
                End If
            Next
        End Sub
    End Class

    ' The system procedures this project calls.
    Friend Class SysProcs
        Private Shared ReadOnly Config As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        Public Shared Function Has(name As String) As Boolean
            Return name.StartsWith("sp_", StringComparison.OrdinalIgnoreCase) OrElse name.StartsWith("xp_", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function Run(s As Session, name As String, a As List(Of Object)) As List(Of ResultSet)
            Dim r As New List(Of ResultSet)
            Dim arg = Function(i As Integer) If(i < a.Count AndAlso a(i) IsNot Nothing AndAlso Not IsDBNull(a(i)), Convert.ToString(a(i), Globalization.CultureInfo.InvariantCulture), Nothing)
            Dim c = s.Conn
            Select Case name.ToLowerInvariant()
                Case "sp_who", "sp_who2"
                    ' Every session reports this machine's name as its host, whereas SQL Server
                    ' shows each client's own host name.
                    Dim rows = Server.Sessions.Values.Distinct().Select(Function(x) New Object() {x.Spid, If(x Is s, "runnable", "sleeping"), x.Login, Environment.MachineName, x.Db, If(x Is s, "SELECT", "AWAITING COMMAND"), x.App, x.LastBatch.ToString("MM/dd HH:mm:ss")})
                    If name.Length = 6 Then
                        r.Add(New ResultSet("spid int,ecid int,status,loginame,hostname,blk,dbname,cmd,request_id int", rows.Select(Function(x) New Object() {x(0), 0, x(1), x(2), x(3), "0", x(4), x(5), 0})))
                    Else
                        r.Add(New ResultSet("SPID,Status,Login,HostName,BlkBy,DBName,Command,CPUTime int,DiskIO int,LastBatch,ProgramName,SPID,REQUESTID int", rows.Select(Function(x) New Object() {CStr(x(0)), x(1), x(2), x(3), "  .", x(4), x(5), 0, 0, x(7), x(6), CStr(x(0)), 0})))
                    End If
                Case "sp_helpsrvrolemember"
                    Dim rows = Server.Rows(Server.Master(), "SELECT role, member, NULL FROM sys$srvroles WHERE role=@p0 OR @p0 IS NULL", arg(0))
                    ' The current operating-system user is always listed as a sysadmin member,
                    ' whether or not a stored login or role row exists, whereas SQL Server lists
                    ' only actual members.
                    If arg(0) Is Nothing OrElse arg(0).Equals("sysadmin", StringComparison.OrdinalIgnoreCase) Then rows.Add(New Object() {"sysadmin", Environment.UserName, DBNull.Value})
                    r.Add(New ResultSet("ServerRole,MemberName,MemberSID varbinary", rows))
                Case "sp_helprolemember"
                    Dim rows = Server.Rows(c, "SELECT role, member, NULL FROM sys$members WHERE role=@p0 OR @p0 IS NULL", arg(0))
                    If arg(0) Is Nothing OrElse arg(0).Equals("db_owner", StringComparison.OrdinalIgnoreCase) Then rows.Add(New Object() {"db_owner", "dbo", DBNull.Value})
                    r.Add(New ResultSet("DbRole,MemberName,MemberSID varbinary", rows))
                Case "sp_helpuser"
                    r.Add(New ResultSet("UserName,RoleName,LoginName,DefDBName,DefSchemaName,UserID int,SID varbinary", Server.Rows(c,
                        "SELECT p.name, IFNULL((SELECT MIN(role) FROM sys$members WHERE member=p.name), 'public'), CASE WHEN p.name='dbo' THEN @p1 ELSE p.login END, @p0, 'dbo', p.rowid, NULL FROM sys$principals p WHERE isrole=0 AND (login IS NOT NULL OR name='dbo')", s.Db,
                        Server.Rows(Server.Master(), "SELECT owner FROM sys$databases WHERE name=@p0", s.Db)(0)(0))))
                Case "sp_helplogins"
                    Dim logins = Server.Rows(Server.Master(), "SELECT name, NULL, defdb, 'us_english', 'yes', 'no' FROM sys$logins WHERE name=@p0 OR @p0 IS NULL", arg(0))
                    r.Add(New ResultSet("LoginName,SID varbinary,DefDBName,DefLangName,AUser,ARemote", logins))
                    Dim set2 As New ResultSet("LoginName,DBName,UserName,UserOrAlias")
                    For Each d In Server.Rows(Server.Master(), "SELECT name FROM sys$databases")
                        Dim dc = Server.Connect(Server.DbFile(CStr(d(0))))
                        For Each l In logins
                            For Each u In Server.Rows(dc, "SELECT name FROM sys$principals WHERE login=@p0", l(0))
                                set2.Rows.Add(New Object() {l(0), d(0), u(0), "User"})
                            Next
                        Next
                    Next
                    r.Add(set2)
                Case "sp_helpdb"
                    Dim dbs = Server.Rows(Server.Master(), "SELECT name, owner, id, created, compat FROM sys$databases WHERE name=@p0 OR @p0 IS NULL", arg(0))
                    If arg(0) IsNot Nothing AndAlso dbs.Count = 0 Then Server.Fail("The database '" & arg(0) & "' does not exist. Supply a valid database name. To see available databases, use sys.databases.")
                    Dim kb = Function(n As Object) CStr(If(File.Exists(Server.DbFile(CStr(n))), New FileInfo(Server.DbFile(CStr(n))).Length \ 1024, 0)) & " KB"
                    r.Add(New ResultSet("name,db_size,owner,dbid int,created,status,compatibility_level int", dbs.Select(Function(d) New Object() {d(0), kb(d(0)), d(1), d(2), d(3), "Status=ONLINE", d(4)})))
                    If arg(0) IsNot Nothing Then
                        Dim f = Server.DbFile(CStr(dbs(0)(0)))
                        ' The log row reuses the data file's path and has fixed size figures,
                        ' whereas SQL Server reports a separate log file with its real size.
                        r.Add(New ResultSet("name,fileid int,filename,filegroup,size,maxsize,growth,usage", {
                            New Object() {dbs(0)(0), 1, f, "PRIMARY", kb(dbs(0)(0)), "Unlimited", "1024 KB", "data only"},
                            New Object() {dbs(0)(0) & "_log", 2, f, DBNull.Value, "0 KB", "2147483648 KB", "10%", "log only"}}))
                    End If
                Case "sp_helpconstraint"
                    Dim t = arg(0).Split("."c).Last()
                    If Server.Rows(c, "SELECT 1 FROM sqlite_master WHERE type='table' AND name=@p0 COLLATE NOCASE", t).Count = 0 Then Server.Fail("The object '" & arg(0) & "' does not exist in database '" & s.Db & "' or is invalid for this operation.")
                    r.Add(New ResultSet("Object Name", {New Object() {t}}))
                    Dim rows As New List(Of Object())
                    Dim keys = SysViews.Keys(c, t)
                    Dim key = Function(k As Object(), type As String) New Object() {type, k(0), "(n/a)", "(n/a)", "(n/a)", "(n/a)", String.Join(", ", CType(k(2), List(Of String)))}
                    rows.AddRange(keys.Where(Function(k) CStr(k(1)) = "PRIMARY KEY").Select(Function(k) key(k, "PRIMARY KEY (clustered)")))
                    For Each d In Server.Rows(c, "SELECT name, dflt_value FROM pragma_table_info(@p0) WHERE dflt_value IS NOT NULL", t)
                        rows.Add(New Object() {"DEFAULT on column " & CStr(d(0)), "DF_" & t & "_" & CStr(d(0)), "(n/a)", "(n/a)", "(n/a)", "(n/a)", SysViews.Dflt(d(1))})
                    Next
                    rows.AddRange(keys.Where(Function(k) CStr(k(1)) <> "PRIMARY KEY").Select(Function(k) key(k, "UNIQUE (non-clustered)")))
                    Dim fks = SysViews.Fks(c)
                    ' Every foreign key is reported with delete action Cascade and update action
                    ' No Action, whereas SQL Server reports each key's own actions.
                    rows.AddRange(fks.Where(Function(f) CStr(f(1)).Equals(t, StringComparison.OrdinalIgnoreCase)).Select(Function(f) New Object() {"FOREIGN KEY", f(0), "Cascade", "No Action", "Enabled", "Is_Not_For_Replication", f(2)}))
                    Dim refs = fks.Where(Function(f) CStr(f(3)).Equals(t, StringComparison.OrdinalIgnoreCase)).Select(Function(f) New Object() {s.Db & ".dbo." & CStr(f(1)) & ": " & CStr(f(0))}).ToList()
                    If rows.Count > 0 OrElse refs.Count > 0 Then r.Add(New ResultSet("constraint_type,constraint_name,delete_action,update_action,status_enabled,status_for_replication,constraint_keys", rows))
                    If refs.Count > 0 Then r.Add(New ResultSet("Table is referenced by foreign key", refs))
                Case "sp_helpindex"
                    Dim t = arg(0).Split("."c).Last()
                    Dim ix = Server.Rows(c, "SELECT l.name, l.""unique"", IFNULL(m.sql, '') FROM pragma_index_list(@p0) l LEFT JOIN sqlite_master m ON m.name = l.name WHERE l.origin <> 'pk'", t)
                    Dim cl = ix.Any(Function(x) CStr(x(2)).Contains("/*clustered*/"))
                    Dim pk = Server.Rows(c, "SELECT name FROM pragma_table_info(@p0) WHERE pk > 0 ORDER BY pk", t).Select(Function(x) CStr(x(0))).ToList()
                    Dim rows As New List(Of Object())
                    If pk.Count > 0 Then rows.Add(New Object() {"PK_" & t, If(cl, "nonclustered", "clustered") & ", unique, primary key located on PRIMARY", String.Join(", ", pk)})
                    For Each x In ix
                        Dim keys = Server.Rows(c, "SELECT name, ""desc"" FROM pragma_index_xinfo(@p0) WHERE key = 1", x(0)).Select(Function(k) CStr(k(0)) & If(CInt(k(1)) = 1, "(-)", ""))
                        rows.Add(New Object() {SysViews.IxName(x(0)), If(CStr(x(2)).Contains("/*clustered*/"), "clustered", "nonclustered") & If(CInt(x(1)) = 1, ", unique" & If(CStr(x(2)).Contains("/*key*/"), ", unique key", ""), "") & " located on PRIMARY", String.Join(", ", keys)})
                    Next
                    r.Add(New ResultSet("index_name,index_description,index_keys", rows))
                Case "sp_helptrigger"
                    r.Add(New ResultSet("trigger_name,trigger_owner,isupdate int,isdelete int,isinsert int,isafter int,isinsteadof int,trigger_schema", Server.Rows(c, "SELECT name, def FROM sys$modules WHERE type='TR' AND tbl=@p0", arg(0).Split("."c).Last()).Select(Function(x)
                        Dim h = Regex.Match(CStr(x(1)), "\bON\b[\s\S]*?\bAS\b", RegexOptions.IgnoreCase).Value.ToUpperInvariant()
                        Return New Object() {x(0), "dbo", If(h.Contains("UPDATE"), 1, 0), If(h.Contains("DELETE"), 1, 0), If(h.Contains("INSERT"), 1, 0), If(h.Contains("INSTEAD"), 0, 1), If(h.Contains("INSTEAD"), 1, 0), "dbo"}
                    End Function)))
                Case "sp_helptext"
                    Dim d = Server.Rows(c, "SELECT def FROM sys$modules WHERE name=@p0", arg(0).Split("."c).Last())
                    If d.Count = 0 Then Server.Fail("The object '" & arg(0) & "' does not exist in database '" & s.Db & "' or is invalid for this operation.")
                    r.Add(New ResultSet("Text", Regex.Matches(CStr(d(0)(0)), "[^\n]*\n|[^\n]+").Cast(Of Match)().Select(Function(m) New Object() {m.Value})))
                Case "sp_helprotect"
                    Dim o = If(arg(0), "").Split("."c).Last()
                    Dim rows = Server.Rows(c, "SELECT CASE WHEN obj='' THEN '.' ELSE 'dbo' END, CASE WHEN obj='' THEN '.' ELSE obj END, grantee, 'dbo', CASE state WHEN 'D' THEN 'Deny' WHEN 'W' THEN 'Grant_WGO' ELSE 'Grant' END, action, CASE WHEN obj='' THEN '.' ELSE '(All+New)' END FROM sys$perms " &
                                           "WHERE (@p0='' OR obj=@p0) AND (@p1 IS NULL OR grantee=@p1) AND (@p2 IS NULL OR (@p2='o' AND obj<>'') OR (@p2='s' AND obj=''))", o, arg(1), arg(3))
                    For Each x In rows
                        x(5) = StrConv(CStr(x(5)), VbStrConv.ProperCase)
                    Next
                    r.Add(New ResultSet("Owner,Object,Grantee,Grantor,ProtectType,Action,Column", rows))
                Case "sp_configure"
                    ' Any option name is stored, and its value shows at once as both config_value
                    ' and run_value, whereas SQL Server rejects unknown option names and changes
                    ' run_value only after RECONFIGURE.
                    If a.Count > 1 Then Config(arg(0)) = CInt(Val(arg(1))) : Exit Select
                    ' Every option gets the same range of 0 to 2147483647, and an unknown name is
                    ' listed with zeros, whereas SQL Server reports each option's own range and
                    ' fails on unknown names.
                    r.Add(New ResultSet("name,minimum int,maximum int,config_value int,run_value int", Config.Where(Function(x) arg(0) Is Nothing OrElse x.Key.Equals(arg(0), StringComparison.OrdinalIgnoreCase)).Select(Function(x) New Object() {x.Key, 0, 2147483647, x.Value, x.Value}).
                        Concat(If(arg(0) Is Nothing OrElse Config.ContainsKey(arg(0)), {}, {New Object() {arg(0), 0, 2147483647, 0, 0}}))))
                Case "xp_loginconfig"
                    ' A single fixed row reports Mixed mode, whereas SQL Server returns several
                    ' configuration rows and reports the server's actual authentication mode.
                    r.Add(New ResultSet("name,config_value", {New Object() {"login mode", "Mixed"}}))
                Case "sp_addlogin" : Cat.CreateLogin(arg(0), arg(1), False, arg(2))
                Case "sp_grantlogin" : Cat.CreateLogin(arg(0), Nothing, True, Nothing)
                Case "sp_droplogin", "sp_revokelogin" : Cat.DropLogin(arg(0))
                Case "sp_password" : Cat.SetPassword(arg(2), arg(1), If(s.Sys, Nothing, arg(0)))
                Case "sp_grantdbaccess", "sp_adduser" : Cat.AddUser(s, If(arg(1), arg(0)), arg(0))
                Case "sp_revokedbaccess", "sp_dropuser" : Cat.DropUser(s, arg(0), False)
                Case "sp_addrole" : Cat.AddRole(s, arg(0))
                Case "sp_droprole" : Cat.DropUser(s, arg(0), True)
                Case "sp_addrolemember", "sp_droprolemember" : Cat.Member(s, arg(0), arg(1), name.ToLowerInvariant() = "sp_addrolemember")
                Case "sp_addsrvrolemember", "sp_dropsrvrolemember" : Cat.SrvMember(arg(1), arg(0), name.ToLowerInvariant() = "sp_addsrvrolemember")
                Case "sp_dbcmptlevel" : If a.Count > 1 Then Cat.AlterDb(arg(0), "compat", CInt(Val(arg(1))))
                Case "sp_rename"
                    Dim parts = arg(0).Split("."c)
                    If If(arg(2), "").Equals("COLUMN", StringComparison.OrdinalIgnoreCase) Then
                        Server.Exec(c, "ALTER TABLE " & Q(parts(parts.Length - 2)) & " RENAME COLUMN " & Q(parts.Last()) & " TO " & Q(arg(1)))
                    Else
                        ' views and other code keep naming the old table, as on SQL Server
                        Server.Exec(c, "PRAGMA legacy_alter_table=ON; ALTER TABLE " & Q(parts.Last()) & " RENAME TO " & Q(arg(1)) & "; PRAGMA legacy_alter_table=OFF")
                        Server.Exec(c, "UPDATE sys$perms SET obj=@p1 WHERE obj=@p0; UPDATE sys$modules SET tbl=@p1 WHERE tbl=@p0", parts.Last(), arg(1))
                    End If
                Case Else
                    ' sp_dboption, sp_changedbowner, sp_change_users_login, xp_instance_regwrite, ...: accepted, no effect
                    If Not (name.StartsWith("xp_", StringComparison.OrdinalIgnoreCase) OrElse {"sp_dboption", "sp_changedbowner", "sp_change_users_login", "sp_updatestats", "sp_recompile", "sp_refreshview", "sp_tableoption"}.Contains(name.ToLowerInvariant())) Then
                        Server.Fail("Could not find stored procedure '" & name & "'.")
                    End If
            End Select
            Return r
        End Function
    End Class

    ' System views, built on demand as TEMP tables of the session's SQLite connection.
    Friend Class SysViews
        Private Shared ReadOnly Cols As New Dictionary(Of String, String) From {
            {"sys.databases", "name,database_id int,compatibility_level int,snapshot_isolation_state int,snapshot_isolation_state_desc,is_read_committed_snapshot_on int,collation_name,create_date datetime,state_desc"},
            {"sysdatabases", "name,dbid int,crdate datetime,cmptlevel int,filename"},
            {"syslogins", "name,loginname,dbname,sysadmin int,isntname int,hasaccess int"},
            {"sys.syslogins", ""}, {"information_schema.tables", "TABLE_CATALOG,TABLE_SCHEMA,TABLE_NAME,TABLE_TYPE"},
            {"information_schema.views", "TABLE_CATALOG,TABLE_SCHEMA,TABLE_NAME,VIEW_DEFINITION,CHECK_OPTION,IS_UPDATABLE"},
            {"information_schema.columns", "TABLE_CATALOG,TABLE_SCHEMA,TABLE_NAME,COLUMN_NAME,ORDINAL_POSITION int,COLUMN_DEFAULT,IS_NULLABLE,DATA_TYPE,CHARACTER_MAXIMUM_LENGTH int,CHARACTER_OCTET_LENGTH int,NUMERIC_PRECISION int,NUMERIC_SCALE int,COLLATION_NAME"},
            {"sysobjects", "name,id int,xtype,type,uid int,parent_obj int,crdate datetime"},
            {"information_schema.table_constraints", "CONSTRAINT_CATALOG,CONSTRAINT_SCHEMA,CONSTRAINT_NAME,TABLE_CATALOG,TABLE_SCHEMA,TABLE_NAME,CONSTRAINT_TYPE"},
            {"information_schema.constraint_column_usage", "TABLE_CATALOG,TABLE_SCHEMA,TABLE_NAME,COLUMN_NAME,CONSTRAINT_CATALOG,CONSTRAINT_SCHEMA,CONSTRAINT_NAME"},
            {"information_schema.view_table_usage", "VIEW_CATALOG,VIEW_SCHEMA,VIEW_NAME,TABLE_CATALOG,TABLE_SCHEMA,TABLE_NAME"},
            {"sys.sysobjects", ""}, {"syscomments", "id int,colid int,text"}, {"sys.syscomments", ""}}

        Public Shared Function Has(name As String) As Boolean
            Return Cols.ContainsKey(name)
        End Function

        Public Shared Function Oid(name As String) As Integer
            ' Object ids are a hash of the lower-cased name, so renaming an object changes its id,
            ' whereas SQL Server assigns an id when the object is created and keeps it across
            ' renames.
            Return CInt(name.ToLowerInvariant().Aggregate(17L, Function(h, ch) (h * 31 + AscW(ch)) Mod 2147483647L))
        End Function

        Public Shared Function ObjectId(s As Session, name As String) As Object
            name = name.Split("."c).Last().Trim("["c, "]"c)
            Dim n = Server.Rows(s.Conn, "SELECT 1 FROM sqlite_master WHERE name=@p0 COLLATE NOCASE AND type IN ('table','view') UNION ALL SELECT 1 FROM sys$modules WHERE name=@p0", name).Count
            Return If(n = 0, Nothing, CObj(Oid(name)))
        End Function

        ' An index "table$name" under its SQL Server name.
        Public Shared Function IxName(n As Object) As String
            Dim t = CStr(n)
            Return If(t.Contains("$"), t.Substring(t.IndexOf("$"c) + 1), t)
        End Function

        ' Foreign keys, kept as SQLite triggers "fk$name" that cascade deletes: {name, table, column, referenced table, referenced column}.
        Public Shared Function Fks(c As SqliteConnection) As List(Of Object())
            Return Server.Rows(c, "SELECT name, tbl_name, sql FROM sqlite_master WHERE type='trigger' AND name LIKE 'fk$%'").Select(Function(x)
                Dim m = Regex.Match(CStr(x(2)), "DELETE FROM ""(.*?)"" WHERE ""(.*?)"" = old\.""(.*?)""")
                Return New Object() {CStr(x(0)).Substring(3), m.Groups(1).Value, m.Groups(2).Value, x(1), m.Groups(3).Value}
            End Function).ToList()
        End Function

        ' A table's keys and unique indexes: {name, "PRIMARY KEY", "UNIQUE" (a constraint) or "" (an index), columns}.
        Public Shared Function Keys(c As SqliteConnection, t As Object) As List(Of Object())
            Dim r As New List(Of Object())
            Dim pk = Server.Rows(c, "SELECT name FROM pragma_table_info(@p0) WHERE pk > 0 ORDER BY pk", t).Select(Function(x) CStr(x(0))).ToList()
            If pk.Count > 0 Then r.Add(New Object() {"PK_" & CStr(t), "PRIMARY KEY", pk})
            For Each u In Server.Rows(c, "SELECT l.name, IFNULL(m.sql, '') FROM pragma_index_list(@p0) l LEFT JOIN sqlite_master m ON m.name = l.name WHERE l.""unique"" = 1 AND l.origin <> 'pk'", t)
                r.Add(New Object() {IxName(u(0)), If(CStr(u(1)).Contains("/*key*/"), "UNIQUE", ""), Server.Rows(c, "SELECT name FROM pragma_index_info(@p0)", u(0)).Select(Function(x) CStr(x(0))).ToList()})
            Next
            Return r
        End Function

        ' A SQLite column default in SQL Server's form: ((0)), ('x'), (getdate()).
        Public Shared Function Dflt(v As Object) As Object
            If IsDBNull(v) Then Return v
            Dim t = CStr(v)
            While t.StartsWith("(") AndAlso t.EndsWith(")")
                t = t.Substring(1, t.Length - 2).Trim()
            End While
            If t.Contains("strftime") Then Return "(getdate())"
            If t.StartsWith("'") Then Return "(" & t & ")"
            Return "((" & t & "))"
        End Function

        Private Shared Function Tables(c As SqliteConnection) As List(Of Object())
            Return Server.Rows(c, "SELECT name, type FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sys$%' AND name NOT LIKE 'sqlite%' ORDER BY name")
        End Function

        Public Shared Function Build(s As Session, name As String) As String
            Dim c = s.Conn, m = Server.Master()
            Dim key = If(Cols(name) = "", name.Replace("sys.", ""), name)
            Dim rows As New List(Of Object())
            Select Case key
                Case "sys.databases", "sysdatabases"
                    For Each d In Server.Rows(m, "SELECT name, id, compat, snapshot, rcsi, created FROM sys$databases")
                        ' collation_name is the same fixed value for every database, whereas SQL
                        ' Server reports each database's own collation.
                        rows.Add(If(key = "sysdatabases", New Object() {d(0), d(1), d(5), d(2), Server.DbFile(CStr(d(0)))},
                                 New Object() {d(0), d(1), d(2), d(3), If(CInt(d(3)) = 1, "ON", "OFF"), d(4), "Estonian_CI_AS", d(5), "ONLINE"}))
                    Next
                Case "syslogins"
                    rows = Server.Rows(m, "SELECT name, name, defdb, (SELECT COUNT(*) FROM sys$srvroles WHERE role='sysadmin' AND member=l.name), isnt, 1 FROM sys$logins l")
                Case "information_schema.tables", "information_schema.views"
                    For Each t In Tables(c)
                        If key.EndsWith("tables") Then
                            rows.Add(New Object() {s.Db, "dbo", t(0), If(CStr(t(1)) = "view", "VIEW", "BASE TABLE")})
                        ElseIf CStr(t(1)) = "view" Then
                            Dim d = Server.Rows(c, "SELECT def FROM sys$modules WHERE name=@p0", t(0))
                            rows.Add(New Object() {s.Db, "dbo", t(0), If(d.Count = 0, DBNull.Value, d(0)(0)), "NONE", "NO"})
                        End If
                    Next
                Case "information_schema.columns"
                    For Each t In Tables(c)
                        For Each col In Server.Rows(c, "SELECT cid, name, type, ""notnull"", dflt_value, pk FROM pragma_table_info(@p0)", t(0))
                            Dim ty = CStr(col(2)).ToLowerInvariant()
                            Dim g = Regex.Match(ty, "^([a-z_ ]+?)\s*(?:\((-?\d+)(?:,\s*(\d+))?\))?$")
                            Dim dt = If(ty = "integer", "int", g.Groups(1).Value.Trim())
                            Dim len As Object = DBNull.Value, oct As Object = DBNull.Value
                            If Engine.Kind(dt) = "t" OrElse Engine.Kind(dt) = "b" Then
                                len = If(g.Groups(2).Success, CInt(g.Groups(2).Value), If(dt.EndsWith("text") OrElse dt = "image", 1073741823, 1))
                                oct = If(CInt(len) > 0 AndAlso dt.StartsWith("n"), CInt(len) * 2, len)
                            End If
                            ' NUMERIC_PRECISION is 10 for any type whose name contains int and 18
                            ' for every other numeric type, and a declared precision is ignored,
                            ' whereas SQL Server reports 19 for bigint, 5 for smallint and the
                            ' declared precision for decimal.
                            rows.Add(New Object() {s.Db, "dbo", t(0), col(1), CInt(col(0)) + 1, Dflt(col(4)), If(CInt(col(3)) = 1 OrElse CInt(col(5)) > 0, "NO", "YES"), dt, len, oct,
                                     If(Engine.Kind(dt) = "n", CObj(If(dt.Contains("int"), 10, 18)), DBNull.Value), If(Engine.Kind(dt) = "n", CObj(If(g.Groups(3).Success, CInt(g.Groups(3).Value), 0)), DBNull.Value),
                                     If(Engine.Kind(dt) = "t", CObj("Estonian_CI_AS"), DBNull.Value)})
                        Next
                    Next
                Case "sysobjects"
                    For Each t In Tables(c)
                        rows.Add(New Object() {t(0), Oid(CStr(t(0))), If(CStr(t(1)) = "view", "V", "U"), If(CStr(t(1)) = "view", "V", "U"), 1, 0, DBNull.Value})
                    Next
                    For Each o In Server.Rows(c, "SELECT name, type, tbl, created FROM sys$modules WHERE type<>'V'")
                        rows.Add(New Object() {o(0), Oid(CStr(o(0))), o(1), o(1), 1, If(CStr(o(2)) = "", 0, Oid(CStr(o(2)))), o(3)})
                    Next
                    For Each t In Tables(c).Where(Function(x) CStr(x(1)) = "table")
                        If Server.Rows(c, "SELECT 1 FROM pragma_table_info(@p0) WHERE pk > 0", t(0)).Count > 0 Then rows.Add(New Object() {"PK_" & CStr(t(0)), Oid("PK_" & CStr(t(0))), "PK", "K", 1, Oid(CStr(t(0))), DBNull.Value})
                    Next
                Case "information_schema.table_constraints", "information_schema.constraint_column_usage"
                    For Each t In Tables(c).Where(Function(x) CStr(x(1)) = "table")
                        For Each k In Keys(c, t(0)).Where(Function(x) CStr(x(1)) <> "")
                            If key.EndsWith("usage") Then
                                rows.AddRange(CType(k(2), List(Of String)).Select(Function(col) New Object() {s.Db, "dbo", t(0), col, s.Db, "dbo", k(0)}))
                            Else
                                rows.Add(New Object() {s.Db, "dbo", k(0), s.Db, "dbo", t(0), k(1)})
                            End If
                        Next
                    Next
                    If key.EndsWith("constraints") Then rows.AddRange(Fks(c).Select(Function(f) New Object() {s.Db, "dbo", f(0), s.Db, "dbo", f(1), "FOREIGN KEY"}))
                Case "information_schema.view_table_usage"
                    Dim tbls = Tables(c).Select(Function(x) CStr(x(0))).ToList()
                    For Each v In Server.Rows(c, "SELECT name, def FROM sys$modules WHERE type='V'")
                        For Each t In tbls.Where(Function(x) Not x.Equals(CStr(v(0)), StringComparison.OrdinalIgnoreCase) AndAlso Lex(CStr(v(1))).Any(Function(k) (k.K = "i"c OrElse k.K = "q"c) AndAlso k.Name.Equals(x, StringComparison.OrdinalIgnoreCase)))
                            rows.Add(New Object() {s.Db, "dbo", v(0), s.Db, "dbo", t})
                        Next
                    Next
                Case "syscomments"
                    For Each o In Server.Rows(c, "SELECT name, def FROM sys$modules")
                        Dim d = CStr(o(1))
                        For k = 0 To (d.Length - 1) \ 4000
                            rows.Add(New Object() {Oid(CStr(o(0))), k + 1, d.Substring(k * 4000, Math.Min(4000, d.Length - k * 4000))})
                        Next
                    Next
            End Select
            Dim tn = "sv$" & key.Replace(".", "_")
            Dim spec = New ResultSet(Cols(key))
            Server.Exec(c, "DROP TABLE IF EXISTS temp." & Q(tn))
            Server.Exec(c, "CREATE TEMP TABLE " & Q(tn) & " (" & String.Join(", ", spec.Cols.Select(Function(x, i) Q(x) & " " & spec.Types(i) & If(Engine.Kind(spec.Types(i)) = "t", " COLLATE NOCASE", ""))) & ")")
            Dim ins = "INSERT INTO " & Q(tn) & " VALUES (" & String.Join(", ", spec.Cols.Select(Function(x, i) "@p" & i)) & ")"
            For Each r In rows
                Server.Exec(c, ins, r)
            Next
            Return tn
        End Function
    End Class

End Namespace
