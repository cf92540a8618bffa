' Stand-in for SQL Server's batch execution: runs a T-SQL batch statement by statement on SQLite
' (IF / ELSE / BEGIN..END, DML, DDL, security statements, EXEC of system and user procedures).
Namespace Mellaria.SAF.SAFSQLClient

    Friend Class Executor
        Private ReadOnly S As Session
        Private ReadOnly P As List(Of Parameter)
        Private ReadOnly R As New List(Of ResultSet)
        Private ReadOnly Rw As Rewriter
        Private _stop As Boolean
        ' Set for a procedure's own statements: SQL Server checks no permission on what the procedure's owner owns.
        Public Chained As Boolean
        Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        Public Sub New(s As Session, ps As List(Of Parameter))
            Me.S = s
            P = If(ps Is Nothing, New List(Of Parameter), New List(Of Parameter)(ps))
            Rw = New Rewriter(s)
        End Sub

        Public Function Batch(sql As String) As List(Of ResultSet)
            Dim ts = Lex(sql), p = 0
            Do
                p = SkipSemi(ts, p)
                If p >= ts.Count OrElse _stop Then Exit Do
                One(ts, p, True)
            Loop
            Return R
        End Function

        Private Shared Function SkipSemi(ts As List(Of Tok), p As Integer) As Integer
            p = Skip(ts, p)
            While p < ts.Count AndAlso ts(p).T = ";"
                p = Skip(ts, p + 1)
            End While
            Return p
        End Function

        ' One statement, IF or BEGIN..END block; run = False only steps over it.
        Private Sub One(ts As List(Of Tok), ByRef p As Integer, run As Boolean)
            p = SkipSemi(ts, p)
            If p >= ts.Count Then Return
            Dim t = ts(p), nx = Skip(ts, p + 1)
            If t.Is_("IF") Then
                Dim cond = NextStmt(ts, p)
                Dim c = run AndAlso Not _stop AndAlso CInt(Scalar("SELECT CASE WHEN " & Rw.Run(cond.Skip(cond.IndexOf(t) + 1).ToList()) & " THEN 1 ELSE 0 END")) = 1
                One(ts, p, run AndAlso c)
                Dim q = SkipSemi(ts, p)
                If q < ts.Count AndAlso ts(q).Is_("ELSE") Then
                    p = q + 1
                    One(ts, p, run AndAlso Not c)
                End If
            ElseIf t.Is_("BEGIN") AndAlso Not (nx < ts.Count AndAlso ts(nx).Is_("TRAN", "TRANSACTION", "DISTRIBUTED")) Then
                p += 1
                Do
                    p = SkipSemi(ts, p)
                    If p >= ts.Count Then Exit Do
                    If ts(p).Is_("END") Then p += 1 : Exit Do
                    One(ts, p, run)
                Loop
            Else
                Dim st = NextStmt(ts, p)
                If run AndAlso Not _stop Then Stmt(st)
            End If
        End Sub

        Private Function Sql(text As String) As ResultSet
            Using cm As New SqliteCommand(text, S.Conn)
                For Each prm In P
                    Dim n = prm.Name.ToLowerInvariant()
                    If Not n.StartsWith("@") Then n = "@" & n
                    If Not cm.Parameters.Contains(n) AndAlso Regex.IsMatch(text, Regex.Escape(n) & "(?![\w#$])") Then cm.Parameters.AddWithValue(n, Server.Bind(prm.Typed()))
                Next
                Try
                    Using rd = cm.ExecuteReader()
                        If rd.FieldCount = 0 Then Return Nothing
                        Dim rs = Server.Read(rd)
                        R.Add(rs)
                        Return rs
                    End Using
                Catch e As SqliteException
                    Throw Server.Translate(e, S.Conn)
                End Try
            End Using
        End Function

        Private Function Scalar(text As String) As Object
            Dim rs = Sql(text)
            R.Remove(rs)
            Return If(rs Is Nothing OrElse rs.Rows.Count = 0, Nothing, rs.Rows(0)(0))
        End Function

        Private Sub Stmt(st As List(Of Tok))
            Dim w = Words(st)
            If w.Count = 0 Then Return
            Dim k = w(0).T.ToUpperInvariant(), k2 = If(w.Count > 1, w(1).T.ToUpperInvariant(), "")
            If (k = "SET" OrElse k = "SELECT") AndAlso w.Count > 2 AndAlso w(1).K = "v"c AndAlso w(2).T = "=" Then
                ' SET|SELECT @v = expr [FROM ..]: the procedure's parameter (or a new variable) takes the value
                Dim v = Scalar("SELECT " & Rw.Run(st.Skip(st.IndexOf(w(2)) + 1).ToList()))
                Dim prm = P.FirstOrDefault(Function(x) ("@" & x.Name.TrimStart("@"c)).Equals(w(1).T, StringComparison.OrdinalIgnoreCase))
                If prm Is Nothing Then P.Add(New Parameter(w(1).T, v)) Else prm.Value = v
                Return
            End If
            Select Case k
                Case "SELECT", "INSERT", "DELETE", "WITH"
                    Allowed(w, If(k = "WITH", "SELECT", k))
                    Sql(Rw.Run(st))
                    If k = "INSERT" Then Rw.Inserted = True
                Case "UPDATE"
                    ' UPDATE STATISTICS is accepted and does nothing here, whereas SQL Server
                    ' rebuilds the statistics it names.
                    If k2 <> "STATISTICS" Then Allowed(w, k) : Sql(Rw.Run(st))
                Case "EXEC", "EXECUTE"
                    Exec_(st)
                Case "CREATE", "ALTER", "DROP"
                    Dim m = w.Skip(1).Take(3).FirstOrDefault(Function(x) x.Is_("PROC", "PROCEDURE", "TRIGGER", "FUNCTION", "VIEW"))
                    If m IsNot Nothing AndAlso k <> "DROP" Then
                        CreateModule(st, w.IndexOf(m) + 1, m.T.ToUpperInvariant(), k = "ALTER" OrElse w(1).Is_("OR"))
                    Else
                        Ddl(st, Words(Rw.Names(st)))
                    End If
                Case "GRANT", "REVOKE", "DENY"
                    Perm(Words(Rw.Names(st)))
                Case "TRUNCATE"
                    ' TRUNCATE TABLE runs as a DELETE followed by a reseed to 0, so the next
                    ' IDENTITY value is 1. SQL Server restarts at the column's declared seed, and
                    ' this stub never keeps a declared seed.
                    Sql("DELETE FROM " & Rw.Run(st.Skip(st.IndexOf(w(2))).ToList()))
                    Reseed(NameAt(w, 2).Last(), 0)
                Case "BEGIN"
                    Server.BeginTran(S)
                Case "COMMIT"
                    Server.EndTran(True)
                Case "ROLLBACK"
                    Server.EndTran(False)
                Case "RETURN"
                    _stop = True
                Case "DECLARE"
                    ' Only the first variable gets declared, and it always starts as NULL. An
                    ' initializer such as DECLARE @n int = 5 is ignored, unlike SQL Server, which
                    ' assigns it. Further variables in the same DECLARE list are also skipped.
                    P.Add(New Parameter(w(1).T, DBNull.Value))
                Case "SET"
                    ' A SET option such as SET NOCOUNT ON is accepted and has no effect, whereas
                    ' SQL Server applies it. A compound assignment such as SET @v += 1 fails as
                    ' unsupported.
                    If w.Count > 1 AndAlso w(1).K = "v"c Then Unsupported(st)
                Case "DBCC"
                    Dim a = If(k2 = "CHECKIDENT", Args(st, st.IndexOf(w(1)) + 1), New List(Of String))
                    If a.Count > 2 AndAlso a(1).Equals("RESEED", StringComparison.OrdinalIgnoreCase) Then Reseed(a(0).Split("."c).Last(), CInt(Val(a(2))))
                ' These statements do nothing in this stub. In SQL Server, PRINT sends a message
                ' and USE switches the database. KILL, RECONFIGURE and CHECKPOINT also take effect
                ' there.
                Case "PRINT", "KILL", "RECONFIGURE", "CHECKPOINT", "USE"
                Case Else
                    If SysProcs.Has(k) Then Exec_(Lex("EXEC ").Concat(st).ToList()) Else Unsupported(st)
            End Select
        End Sub

        ' SQL Server's DENY: a user who is neither sysadmin nor the database owner is refused an action on a table
        ' or view that is denied to the user, a role of the user or public; the statement's target takes its
        ' verb, what it reads SELECT. A procedure's own statements are not checked (ownership chaining).
        Private Sub Allowed(w As List(Of Tok), verb As String)
            If S.User = "dbo" OrElse Chained Then Return
            Dim objs As New List(Of KeyValuePair(Of String, String))
            Dim target = If(verb <> "SELECT", If(w.Count > 2 AndAlso w(1).Is_("FROM", "INTO"), 2, 1), -1), from = False
            For k = 1 To w.Count - 1
                Dim x = w(k - 1)
                If x.Is_("WHERE", "ON", "SET", "GROUP", "ORDER", "HAVING", "UNION", "SELECT", "VALUES") Then from = False
                If x.Is_("FROM", "JOIN") Then from = True
                If (k = target OrElse x.Is_("FROM", "JOIN", "INTO") OrElse (from AndAlso x.T = ",")) AndAlso (w(k).K = "i"c OrElse w(k).K = "q"c) Then
                    Dim j = k
                    objs.Add(New KeyValuePair(Of String, String)(NameAt(w, j).Last(), If(k = target, verb, "SELECT")))
                End If
            Next
            For Each o In objs.Distinct()
                ' Only an explicit DENY refuses an action here. A user with no GRANT at all
                ' passes, whereas SQL Server refuses any action that has not been granted.
                If Server.Rows(S.Conn, "SELECT 1 FROM sys$perms WHERE obj=@p0 AND action=@p1 AND state='D' AND (grantee IN (@p2, 'public') OR grantee IN (SELECT role FROM sys$members WHERE member=@p2))", o.Key, o.Value, S.User).Count > 0 Then
                    Server.Fail("The " & o.Value & " permission was denied on the object '" & o.Key & "', database '" & S.Db & "', schema 'dbo'.")
                End If
            Next
        End Sub

        ' The next IDENTITY value of tbl becomes seq + 1.
        Private Sub Reseed(tbl As String, seq As Object)
            If Exists("sqlite_sequence", "table") Then Server.Exec(S.Conn, "UPDATE sqlite_sequence SET seq=@p1 WHERE name=@p0 COLLATE NOCASE", tbl, seq)
        End Sub

        Private Shared Sub Unsupported(st As List(Of Tok))
            Dim t = Text(st)
            Server.Fail("The SQL Server stand-in does not run this T-SQL: " & If(t.Length > 80, t.Substring(0, 80), t))
        End Sub

        ' ---- EXEC ------------------------------------------------------------------------------
        Private Sub Exec_(st As List(Of Tok))
            Dim w = Words(Rw.Names(st))
            If w.Count < 2 Then Return
            If w(1).T = "(" Then
                ' EXEC ( ... ) joins only the string literals in its parentheses. A variable such
                ' as EXEC (@sql) contributes nothing, whereas SQL Server runs the variable's text.
                R.AddRange(New Executor(S, P).Batch(String.Concat(w.Where(Function(t) t.K = "s"c).Select(Function(t) t.Name))))
                Return
            End If
            Dim i = 1
            If w.Count > 3 AndAlso w(1).K = "v"c AndAlso w(2).T = "=" Then i = 3
            Dim name = NameAt(w, i).Last()
            Dim args As New List(Of KeyValuePair(Of String, Object))
            While i < w.Count
                Dim key As String = Nothing
                If w(i).K = "v"c AndAlso i + 1 < w.Count AndAlso w(i + 1).T = "=" Then key = w(i).T : i += 2
                Dim t = w(i), v As Object
                i += 1
                Select Case t.K
                    Case "s"c : v = t.Name
                    Case "n"c : v = Num(t.T)
                    Case "v"c : v = P.Where(Function(x) ("@" & x.Name.TrimStart("@"c)).Equals(t.T, StringComparison.OrdinalIgnoreCase)).Select(Function(x) x.Value).FirstOrDefault()
                    Case Else
                        If t.T = "-" AndAlso i < w.Count Then
                            v = -CDbl(Num(w(i).T)) : i += 1
                        ElseIf t.Is_("NULL") Then
                            v = DBNull.Value
                        Else
                            v = t.Name
                        End If
                End Select
                While i < w.Count AndAlso w(i).T <> ","
                    i += 1
                End While
                i += 1
                If Not t.Is_("DEFAULT") Then args.Add(New KeyValuePair(Of String, Object)(key, v))
            End While
            Call_(name, args)
        End Sub

        Private Shared Function Num(s As String) As Object
            Dim l As Long
            If Long.TryParse(s, l) Then Return If(l >= Integer.MinValue AndAlso l <= Integer.MaxValue, CObj(CInt(l)), l)
            Return Double.Parse(s, Inv)
        End Function

        Public Shared Function NameAt(w As List(Of Tok), ByRef i As Integer) As List(Of String)
            Dim r As New List(Of String) From {w(i).Name}
            i += 1
            While i + 1 < w.Count AndAlso w(i).T = "."
                r.Add(w(i + 1).Name) : i += 2
            End While
            Return r
        End Function

        ' Runs a procedure; its parameters with their values afterwards (Nothing when not run).
        Public Function Call_(name As String, args As List(Of KeyValuePair(Of String, Object))) As List(Of Parameter)
            If SysProcs.Has(name) Then R.AddRange(SysProcs.Run(S, name, args.Select(Function(a) a.Value).ToList())) : Return Nothing
            Dim defs = ProcDef(S, name)
            Dim body = CStr(Server.Rows(S.Conn, "SELECT body FROM sys$modules WHERE name=@p0", name)(0)(0))
            Dim bt = Lex(body)
            For i = 0 To bt.Count - 1
                ' A procedure whose body has any of these keywords is not run at all. Nothing
                ' happens, it returns Nothing, and no error is raised, whereas SQL Server would
                ' run the body.
                If bt(i).Is_("DECLARE", "WHILE", "IF", "GOTO", "CURSOR", "FETCH", "EXEC", "EXECUTE", "RAISERROR", "THROW", "TRY", "WAITFOR") Then Return Nothing
            Next
            Dim ps As New List(Of Parameter)
            For k = 0 To defs.Count - 1
                Dim d = defs(k)
                Dim named = args.Where(Function(a) a.Key IsNot Nothing AndAlso a.Key.Equals(d(0), StringComparison.OrdinalIgnoreCase)).ToList()
                Dim v As Object
                If named.Count > 0 Then
                    v = named(0).Value
                ElseIf k < args.Count AndAlso args(k).Key Is Nothing Then
                    v = args(k).Value
                Else
                    Dim dt = Lex(d(2)).Where(Function(x) x.K <> "w"c).FirstOrDefault()
                    v = If(dt Is Nothing OrElse dt.Is_("NULL"), DBNull.Value, If(dt.K = "s"c, dt.Name, Num(dt.T)))
                End If
                ps.Add(New Parameter(d(0), v))
            Next
            R.AddRange(New Executor(S, ps) With {.Chained = True}.Batch(body))
            Return ps
        End Function

        ' Parameters of a stored procedure: {name, type, default, output "1"/"0"}.
        Public Shared Function ProcDef(s As Session, name As String) As List(Of String())
            Dim m = Server.Rows(s.Conn, "SELECT params FROM sys$modules WHERE name=@p0 AND type='P'", name)
            If m.Count = 0 Then Server.Fail("Could not find stored procedure '" & name & "'.")
            Return Convert.ToString(m(0)(0)).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Split(vbTab(0))).ToList()
        End Function

        ' ---- DDL -------------------------------------------------------------------------------
        Private Sub Ddl(st As List(Of Tok), w As List(Of Tok))
            Dim i = 1
            If w(1).Is_("OR") Then i = 3
            Dim what = w(i).T.ToUpperInvariant()
            If w(i).Is_("SERVER") Then what = "SERVER" : i += 1
            Dim verb = w(0).T.ToUpperInvariant()
            If w(i).Is_("UNIQUE", "CLUSTERED", "NONCLUSTERED") Then what = "INDEX"
            If verb = "DROP" Then DropObjects(w, what) : Return
            Dim j = i + 1
            Dim name = If(j < w.Count, NameAt(w, j).Last(), "")
            Select Case verb & " " & what
                Case "CREATE TABLE" : CreateTable(st)
                Case "CREATE INDEX" : CreateIndex(w)
                Case "CREATE DATABASE" : Cat.CreateDatabase(S, name)
                Case "CREATE LOGIN" : Cat.CreateLogin(name, Opt(w, "PASSWORD"), w.Any(Function(t) t.Is_("WINDOWS")), Opt(w, "DEFAULT_DATABASE"))
                Case "CREATE USER" : Cat.AddUser(S, name, If(Opt(w, "LOGIN"), If(w.Any(Function(t) t.Is_("WITHOUT")), Nothing, name)))
                Case "CREATE ROLE" : Cat.AddRole(S, name)
                Case "ALTER LOGIN"
                    If Opt(w, "PASSWORD") IsNot Nothing Then Cat.SetPassword(name, Opt(w, "PASSWORD"), Opt(w, "OLD_PASSWORD"))
                Case "ALTER ROLE" : Cat.Member(S, name, Opt(w, "MEMBER"), w.Any(Function(t) t.Is_("ADD")))
                Case "ALTER SERVER" : Cat.SrvMember(Opt(w, "ROLE"), Opt(w, "MEMBER"), w.Any(Function(t) t.Is_("ADD")))
                Case "ALTER DATABASE"
                    For Each o In {"ALLOW_SNAPSHOT_ISOLATION:snapshot", "READ_COMMITTED_SNAPSHOT:rcsi", "COMPATIBILITY_LEVEL:compat"}
                        Dim v = Opt(w, o.Split(":"c)(0))
                        If v IsNot Nothing Then Cat.AlterDb(name, o.Split(":"c)(1), If(v.Equals("ON", StringComparison.OrdinalIgnoreCase), 1, If(v.Equals("OFF", StringComparison.OrdinalIgnoreCase), 0, Val(v))))
                    Next
                Case "ALTER TABLE" : AlterTable(w, j, name)
                ' These statements are accepted and do nothing here. SQL Server creates or alters
                ' the schema, ownership or index they name.
                Case "CREATE SCHEMA", "ALTER SCHEMA", "ALTER AUTHORIZATION", "ALTER INDEX"
                Case Else : Unsupported(st)
            End Select
        End Sub

        ' The value after "KEY [=]" in a DDL statement (a name, string or word), or Nothing.
        Private Shared Function Opt(w As List(Of Tok), key As String) As String
            For k = 0 To w.Count - 2
                If w(k).Is_(key) AndAlso Not (key = "LOGIN" AndAlso k > 0 AndAlso Not w(k - 1).Is_("FOR", "FROM")) Then
                    Dim v = If(w(k + 1).T = "=" AndAlso k + 2 < w.Count, w(k + 2), w(k + 1))
                    Return v.Name
                End If
            Next
            Return Nothing
        End Function

        Private Function Exists(name As String, ParamArray types As String()) As Boolean
            Return Server.Rows(S.Conn, "SELECT 1 FROM sqlite_master WHERE name=@p0 COLLATE NOCASE AND type IN ('" & String.Join("','", types) & "')", name).Count > 0
        End Function

        Private Sub DropObjects(w As List(Of Tok), what As String)
            Dim i = 2
            Dim ifExists = w.Count > 3 AndAlso w(2).Is_("IF") AndAlso w(3).Is_("EXISTS")
            If ifExists Then i = 4
            If w(1).Is_("SERVER") Then Return
            Dim noun = what.ToLowerInvariant().Replace("proc", "procedure").Replace("procedureedure", "procedure")
            While i < w.Count
                Dim parts = NameAt(w, i)
                Dim name = parts.Last()
                If what = "INDEX" AndAlso i + 1 < w.Count AndAlso w(i).Is_("ON") Then
                    i += 1
                    parts = New List(Of String) From {NameAt(w, i).Last(), name}
                End If
                i += 1
                Dim found = True
                Select Case what
                    Case "TABLE", "VIEW"
                        found = Exists(name, what.ToLowerInvariant())
                        If found Then
                            Sql("DROP " & what & " " & Q(name))
                            For Each fk In SysViews.Fks(S.Conn).Where(Function(x) CStr(x(1)).Equals(name, StringComparison.OrdinalIgnoreCase))
                                Sql("DROP TRIGGER " & Q("fk$" & CStr(fk(0))))
                            Next
                            Server.Exec(S.Conn, "DELETE FROM sys$modules WHERE name=@p0 OR tbl=@p0; DELETE FROM sys$perms WHERE obj=@p0", name)
                        End If
                    Case "PROC", "PROCEDURE", "TRIGGER", "FUNCTION"
                        found = Server.Rows(S.Conn, "SELECT 1 FROM sys$modules WHERE name=@p0 AND type<>'V'", name).Count > 0
                        Server.Exec(S.Conn, "DELETE FROM sys$modules WHERE name=@p0 AND type<>'V'; DELETE FROM sys$perms WHERE obj=@p0", name)
                    Case "INDEX"
                        Dim ix = parts(parts.Count - 2) & "$" & name
                        found = Exists(ix, "index")
                        If found Then Sql("DROP INDEX " & Q(ix))
                        name = parts(parts.Count - 2) & "." & name
                    Case "DATABASE" : Cat.DropDatabase(S, name)
                    Case "LOGIN" : Cat.DropLogin(name)
                    Case "USER", "ROLE" : Cat.DropUser(S, name, what = "ROLE")
                    Case "SCHEMA"
                    Case Else : Server.Fail("The SQL Server stand-in does not drop " & what)
                End Select
                If Not found AndAlso Not ifExists Then Server.Fail("Cannot drop the " & noun & " '" & name & "', because it does not exist or you do not have permission.")
            End While
        End Sub

        ' CREATE PROCEDURE / TRIGGER / FUNCTION / VIEW: kept in sys$modules; a view is also made in SQLite.
        Private Sub CreateModule(st As List(Of Tok), i As Integer, what As String, replace As Boolean)
            Dim ws = Words(st)
            Dim name = NameAt(ws, i).Last()
            i -= 1
            Dim code = If(what.StartsWith("PROC"), "P", If(what = "TRIGGER", "TR", If(what = "FUNCTION", "FN", "V")))
            If replace Then
                Server.Exec(S.Conn, "DELETE FROM sys$modules WHERE name=@p0", name)
                If code = "V" AndAlso Exists(name, "view") Then Sql("DROP VIEW " & Q(name))
            ElseIf Server.Rows(S.Conn, "SELECT 1 FROM sys$modules WHERE name=@p0", name).Count > 0 OrElse Exists(name, "table", "view") Then
                Server.Fail("There is already an object named '" & name & "' in the database.")
            End If
            ' the body starts after the first AS at top level past the header
            Dim depth = 0, a = -1
            For k = i + 1 To ws.Count - 1
                If ws(k).T = "(" Then depth += 1
                If ws(k).T = ")" Then depth -= 1
                If depth = 0 AndAlso ws(k).Is_("AS") AndAlso Not (code = "P" AndAlso k > 0 AndAlso ws(k - 1).K = "v"c) AndAlso Not (code = "FN" AndAlso Not ws.Take(k).Any(Function(x) x.Is_("RETURNS"))) Then a = k : Exit For
            Next
            If a < 0 Then Server.Fail("Incorrect syntax near '" & name & "'.")
            Dim body = st.Skip(st.IndexOf(ws(a)) + 1).ToList()
            Dim pars As New StringBuilder, tbl = ""
            If code = "P" Then
                Dim head = ws.Skip(i + 1).Take(a - i - 1).ToList()
                Dim k = 0
                While k < head.Count
                    If head(k).K <> "v"c Then k += 1 : Continue While
                    Dim pn = head(k).T, e = k + 1
                    If e < head.Count AndAlso head(e).Is_("AS") Then e += 1
                    Dim typ = head(e).T.ToLowerInvariant()
                    Dim dflt = "", out = "0"
                    depth = 0 : e += 1
                    While e < head.Count AndAlso Not (depth = 0 AndAlso head(e).T = ",")
                        If head(e).T = "(" Then depth += 1
                        If head(e).T = ")" Then depth -= 1
                        If depth < 0 Then Exit While
                        If head(e).T = "=" AndAlso e + 1 < head.Count Then dflt = If(head(e + 1).T = "-", "-" & head(e + 2).T, head(e + 1).T)
                        If head(e).Is_("OUT", "OUTPUT") Then out = "1"
                        e += 1
                    End While
                    pars.Append(pn & vbTab & typ & vbTab & dflt & vbTab & out & vbLf)
                    k = e
                End While
            ElseIf code = "TR" Then
                Dim o = ws.FindIndex(Function(x) x.Is_("ON"))
                tbl = NameAt(ws, o + 1).Last()
            ElseIf code = "V" Then
                Dim sel = body.ToList()
                Dim wsel = Words(sel)
                ' A trailing WITH CHECK OPTION is dropped. Modifications through the view are not
                ' checked against its WHERE, unlike SQL Server.
                If wsel.Count > 2 AndAlso wsel(wsel.Count - 3).Is_("WITH") AndAlso wsel.Last().Is_("OPTION") Then sel = sel.Take(sel.IndexOf(wsel(wsel.Count - 3))).ToList()
                Dim cols = ws.Skip(i + 1).Take(a - i - 1).ToList()
                Dim colText = If(cols.Count > 0 AndAlso cols(0).T = "(", "(" & String.Join(", ", cols.Skip(1).TakeWhile(Function(x) x.T <> ")").Where(Function(x) x.T <> ",").Select(Function(x) Q(x.Name))) & ") ", "")
                Sql("CREATE VIEW " & Q(name) & " " & colText & "AS " & Rw.Run(sel))
                ' SQLite takes a view over what does not exist; SQL Server refuses it
                Try
                    Scalar("SELECT 1 FROM " & Q(name) & " LIMIT 0")
                Catch
                    Sql("DROP VIEW " & Q(name))
                    Throw
                End Try
            End If
            Server.Exec(S.Conn, "INSERT INTO sys$modules VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", name, code, tbl, Text(st), pars.ToString(), Text(body), Server.Stamp())
        End Sub

        ' CREATE TABLE: T-SQL column types kept, IDENTITY as AUTOINCREMENT, text columns COLLATE NOCASE.
        Private Sub CreateTable(st As List(Of Tok))
            Dim ts = Rw.Expr(st)
            Dim o = ts.FindIndex(Function(x) x.T = "(")
            Dim w = Words(ts.Take(o).ToList())
            Dim j = 2
            Dim name = NameAt(w, j).Last()
            Dim items = Split(ts, o)
            Dim ident As String = Nothing
            Dim cols As New List(Of String), cons As New List(Of String)
            For Each it In items
                Dim iw = Words(it)
                If iw.Count = 0 Then Continue For
                ' Of the table-level constraints, only PRIMARY KEY and UNIQUE are kept (see
                ' below). FOREIGN KEY, CHECK and INDEX items in CREATE TABLE are discarded,
                ' whereas SQL Server creates and enforces them.
                If iw(0).Is_("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX") Then cons.Add(String.Join(" ", iw.Select(Function(x) x.T))) : Continue For
                cols.Add(ColDef(it, ident))
            Next
            For Each c In cons
                Dim m = Regex.Match(c, "^(?:CONSTRAINT\s+\S+\s+)?(PRIMARY\s+KEY|UNIQUE)\b[^(]*\((.*?)\)", RegexOptions.IgnoreCase)
                If Not m.Success Then Continue For
                Dim keys = String.Join(", ", m.Groups(2).Value.Split(","c).Select(Function(x) x.Trim().Split(" "c)(0)))
                If ident IsNot Nothing AndAlso keys.Trim(""""c).Equals(ident, StringComparison.OrdinalIgnoreCase) Then Continue For
                cols.Add(If(ident Is Nothing AndAlso m.Groups(1).Value.StartsWith("P", StringComparison.OrdinalIgnoreCase), "PRIMARY KEY", "UNIQUE") & " (" & keys & ")")
            Next
            Sql("CREATE TABLE " & Q(name) & " (" & String.Join(", ", cols) & ")")
        End Sub

        ' The comma-separated items inside the parentheses that open at o.
        Private Shared Function Split(ts As List(Of Tok), o As Integer) As List(Of List(Of Tok))
            Dim r As New List(Of List(Of Tok)) From {New List(Of Tok)}
            Dim depth = 0
            For k = o + 1 To ts.Count - 1
                If ts(k).T = "(" Then depth += 1
                If ts(k).T = ")" Then
                    If depth = 0 Then Exit For
                    depth -= 1
                End If
                If depth = 0 AndAlso ts(k).T = "," Then r.Add(New List(Of Tok)) Else r.Last().Add(ts(k))
            Next
            Return r
        End Function

        Private Shared Function ColDef(it As List(Of Tok), ByRef ident As String) As String
            Dim w = Words(it)
            Dim nm = Q(w(0).Name)
            If w.Count > 1 AndAlso w(1).Is_("AS") Then Return nm & " " & String.Join(" ", w.Skip(1).Select(Function(x) x.T))
            Dim typ = w(1).Name, k = 2
            If k < w.Count AndAlso w(k).T = "(" Then
                Dim e = w.FindIndex(k, Function(x) x.T = ")")
                typ &= "(" & String.Concat(w.Skip(k + 1).Take(e - k - 1).Select(Function(x) If(x.Is_("MAX"), "-1", x.T))) & ")"
                k = e + 1
            End If
            If Regex.IsMatch(typ, "^(timestamp|rowversion)$", RegexOptions.IgnoreCase) Then typ = "binary(8)"
            Dim rest As New List(Of String), isId = False
            While k < w.Count
                Dim x = w(k)
                If x.Is_("IDENTITY") Then
                    isId = True : k += 1
                    ' IDENTITY(seed, increment) arguments are skipped. Values always count up by
                    ' one from 1 as SQLite's AUTOINCREMENT does, rather than from the declared
                    ' seed by the declared step as in SQL Server.
                    If k < w.Count AndAlso w(k).T = "(" Then k = w.FindIndex(k, Function(y) y.T = ")") + 1
                    Continue While
                End If
                If x.Is_("NOT") AndAlso k + 1 < w.Count AndAlso w(k + 1).Is_("FOR") Then k += 3 : Continue While
                If Not x.Is_("CLUSTERED", "NONCLUSTERED", "ROWGUIDCOL", "SPARSE", "FILESTREAM") Then rest.Add(x.T)
                k += 1
            End While
            Dim r = String.Join(" ", rest)
            If isId Then
                ident = w(0).Name
                ' An IDENTITY column always becomes the table's primary key. Any PRIMARY KEY
                ' elsewhere on that column definition is removed. In SQL Server, an IDENTITY
                ' column need not be a key.
                Return nm & " INTEGER PRIMARY KEY AUTOINCREMENT " & Regex.Replace(r, "(\bCONSTRAINT\s+\S+\s+)?\bPRIMARY\s+KEY\b", "", RegexOptions.IgnoreCase)
            End If
            Return nm & " " & typ & If(Engine.Kind(typ.Split("("c)(0)) = "t", " COLLATE NOCASE ", " ") & r
        End Function

        Private Sub CreateIndex(w As List(Of Tok))
            Dim x = w.FindIndex(Function(t) t.Is_("INDEX"))
            Dim on_ = w.FindIndex(Function(t) t.Is_("ON"))
            Dim j = on_ + 1
            Dim tbl = NameAt(w, j).Last()
            Dim e = w.FindIndex(j, Function(t) t.T = ")")
            Dim cols = String.Join(" ", w.Skip(j + 1).Take(e - j - 1).Select(Function(t) If(t.K = "q"c, Q(t.Name), t.T)))
            KeyColumns(tbl, w.Skip(j + 1).Take(e - j - 1).Where(Function(t) t.K = "q"c OrElse (t.K = "i"c AndAlso Not t.Is_("ASC", "DESC"))).Select(Function(t) t.Name))
            Sql("CREATE " & If(w.Take(x).Any(Function(t) t.Is_("UNIQUE")), "UNIQUE ", "") & "INDEX " & Q(tbl & "$" & w(x + 1).Name) & If(w.Take(x).Any(Function(t) t.Is_("CLUSTERED")), " /*clustered*/", "") & " ON " & Q(tbl) & " (" & cols & ")")
        End Sub

        ' SQL Server refuses a key on a column the table does not have (SQLite reads a quoted one as a string).
        Private Sub KeyColumns(tbl As String, cols As IEnumerable(Of String))
            For Each c In cols
                If Server.Rows(S.Conn, "SELECT 1 FROM pragma_table_info(@p0) WHERE name=@p1 COLLATE NOCASE", tbl, c).Count = 0 Then Server.Fail("Column name '" & c & "' does not exist in the target table or view.")
            Next
        End Sub

        Private Sub AlterTable(w As List(Of Tok), j As Integer, tbl As String)
            If j < w.Count AndAlso w(j).Is_("WITH") Then j += 2
            If j >= w.Count Then Return
            If w(j).Is_("ADD") Then
                Dim ts = w.Skip(j + 1).ToList()
                Dim f = ts.FindIndex(Function(t) t.Is_("FOREIGN"))
                If f >= 0 Then
                    ' FOREIGN KEY (c) REFERENCES r (k): a trigger "fk$name" on r that cascades deletes; WITH CHECK tests the rows first
                    Dim name = If(ts(0).Is_("CONSTRAINT"), ts(1).Name, "FK_" & tbl), c = ts(f + 3).Name, rf = ts(f + 6).Name, rc = ts(f + 8).Name
                    If Not w(j - 1).Is_("NOCHECK") AndAlso Scalar("SELECT 1 FROM " & Q(tbl) & " WHERE " & Q(c) & " IS NOT NULL AND " & Q(c) & " NOT IN (SELECT " & Q(rc) & " FROM " & Q(rf) & ") LIMIT 1") IsNot Nothing Then
                        Server.Fail("The ALTER TABLE statement conflicted with the FOREIGN KEY constraint """ & name & """. The conflict occurred in database """ & S.Db & """, table ""dbo." & rf & """, column '" & rc & "'.")
                    End If
                    ' The foreign key is only this delete trigger. Deleting a referenced row
                    ' silently deletes the referencing rows whatever ON DELETE says. SQL Server by
                    ' default refuses such a delete and also checks each insert and update of the
                    ' referencing column, which nothing here does.
                    Sql("CREATE TRIGGER " & Q("fk$" & name) & " AFTER DELETE ON " & Q(rf) & " BEGIN DELETE FROM " & Q(tbl) & " WHERE " & Q(c) & " = old." & Q(rc) & "; END")
                    Return
                End If
                If ts(0).Is_("CONSTRAINT", "PRIMARY", "UNIQUE") Then
                    Dim m = Regex.Match(String.Join(" ", ts.Select(Function(t) t.T)), "^(?:CONSTRAINT\s+(\S+)\s+)?(?:PRIMARY\s+KEY|UNIQUE)[^(]*\(([^)]*)\)", RegexOptions.IgnoreCase)
                    If m.Success Then KeyColumns(tbl, m.Groups(2).Value.Split(","c).Select(Function(x) x.Trim().Split(" "c)(0).Trim(""""c)))
                    If m.Success Then Sql("CREATE UNIQUE INDEX " & Q(tbl & "$" & If(m.Groups(1).Success, m.Groups(1).Value.Trim(""""c), "PK_" & tbl)) & " /*key*/ ON " & Q(tbl) & " (" & m.Groups(2).Value & ")")
                    Return
                End If
                If ts(0).Is_("COLUMN") Then ts.RemoveAt(0)
                ts.Insert(0, New Tok("o"c, "(")) : ts.Add(New Tok("o"c, ")"))
                For Each it In Split(ts, 0)
                    Dim d = ColDef(Rw.Expr(it), Nothing)
                    ' A default that was rewritten into a strftime call is removed, so the added
                    ' column gets no default. SQL Server keeps the default.
                    If d.Contains("strftime") Then d = Regex.Replace(d, "DEFAULT\s*\(+strftime\(.*?\)\)+", "", RegexOptions.IgnoreCase)
                    ' A NOT NULL column added without a DEFAULT is created nullable here. SQL
                    ' Server keeps it NOT NULL.
                    If Not Regex.IsMatch(d, "\bDEFAULT\b", RegexOptions.IgnoreCase) Then d = Regex.Replace(d, "\bNOT\s+NULL\b", "", RegexOptions.IgnoreCase)
                    Sql("ALTER TABLE " & Q(tbl) & " ADD COLUMN " & d)
                Next
            ElseIf w(j).Is_("DROP") AndAlso j + 2 < w.Count Then
                If w(j + 1).Is_("CONSTRAINT") Then
                    Sql("DROP INDEX IF EXISTS " & Q(tbl & "$" & w(j + 2).Name))
                    Sql("DROP TRIGGER IF EXISTS " & Q("fk$" & w(j + 2).Name))
                ElseIf w(j + 1).Is_("COLUMN") Then
                    Sql("ALTER TABLE " & Q(tbl) & " DROP COLUMN " & Q(w(j + 2).Name))
                End If
            End If
        End Sub

        ' ---- GRANT / DENY / REVOKE ---------------------------------------------------------------
        Private Sub Perm(w As List(Of Tok))
            Dim verb = w(0).T.ToUpperInvariant()
            Dim i = 1
            If verb = "REVOKE" AndAlso w(1).Is_("GRANT") Then i = 4
            Dim acts As New List(Of String), cur = ""
            While i < w.Count AndAlso Not w(i).Is_("ON", "TO", "FROM")
                If w(i).T = "," Then
                    acts.Add(cur.Trim()) : cur = ""
                ElseIf Not w(i).Is_("PRIVILEGES") Then
                    cur &= " " & w(i).T.ToUpperInvariant()
                End If
                i += 1
            End While
            acts.Add(cur.Trim())
            Dim obj = ""
            If i < w.Count AndAlso w(i).Is_("ON") Then
                i += 1
                If i + 1 < w.Count AndAlso w(i + 1).T = ":" Then i += 3
                obj = NameAt(w, i).Last()
                If Server.Rows(S.Conn, "SELECT 1 FROM sqlite_master WHERE name=@p0 COLLATE NOCASE UNION SELECT 1 FROM sys$modules WHERE name=@p0", obj).Count = 0 Then
                    Server.Fail("Cannot find the object '" & obj & "', because it does not exist or you do not have permission.")
                End If
                While i < w.Count AndAlso Not w(i).Is_("TO", "FROM")
                    i += 1
                End While
            End If
            If acts.Count = 1 AndAlso acts(0) = "ALL" Then
                acts = If(Server.Rows(S.Conn, "SELECT 1 FROM sys$modules WHERE name=@p0 AND type='P'", obj).Count > 0, New List(Of String) From {"EXECUTE"}, New List(Of String) From {"SELECT", "INSERT", "UPDATE", "DELETE", "REFERENCES"})
            End If
            i += 1
            Dim withGrant = w.Skip(i).Any(Function(t) t.Is_("GRANT")) AndAlso verb = "GRANT"
            While i < w.Count AndAlso Not w(i).Is_("WITH", "CASCADE", "AS")
                If w(i).T <> "," Then Cat.Perm(S, verb, acts.Select(Function(a) If(a = "EXEC", "EXECUTE", a)).ToList(), obj, w(i).Name, withGrant)
                i += 1
            End While
        End Sub
    End Class

End Namespace
