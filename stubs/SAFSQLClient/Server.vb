' Stand-in for SQL Server on SQLite: the server's folder and catalog (master.db), sign-in, sessions,
' the one shared transaction, and the batch runner.
Namespace Mellaria.SAF.SAFSQLClient

    Friend Class ResultSet
        Public Cols As List(Of String)
        Public Types As List(Of String)
        Public Rows As New List(Of Object())

        Public Sub New(cols As String, Optional rows As IEnumerable(Of Object()) = Nothing)
            Me.Cols = New List(Of String) : Types = New List(Of String)
            For Each c In cols.Split(","c)
                Dim p = c.Trim().Split(" "c)
                Me.Cols.Add(p(0)) : Types.Add(If(p.Length > 1, p(1), "nvarchar"))
            Next
            If rows IsNot Nothing Then Me.Rows.AddRange(rows)
        End Sub

        Public Sub New()
        End Sub
    End Class

    Friend Class Session
        Public Key, Login, Db, File, App, User As String
        Public Sys As Boolean
        Public Spid As Integer
        Public Conn As SqliteConnection
        Public LastBatch As Date = Date.Now
    End Class

    Friend Class Engine
        ' Kind of a SQL type name: n = number, d = date, t = text, b = binary.
        Public Shared Function Kind(t As String) As String
            t = If(t, "").ToLowerInvariant()
            If t.Contains("char") OrElse t.Contains("text") OrElse t = "sysname" OrElse t = "uniqueidentifier" OrElse t = "xml" Then Return "t"
            If t.Contains("date") OrElse t.Contains("time") Then Return "d"
            If t.Contains("binary") OrElse t = "image" Then Return "b"
            If t = "" Then Return ""
            Return "n"
        End Function
    End Class

    Friend Class Server
        ''' <summary>
        ''' A fixed text; a real SQL Server reports its own build and edition here.
        ''' </summary>
        Public Const Version As String = "Microsoft SQL Server 2016 (SP2) - 13.0.5026.0 (X64) - SAF SQL Server stand-in on SQLite" & vbLf & vbTab & "Developer Edition (64-bit)"
        Private Shared ReadOnly Conns As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)
        Friend Shared ReadOnly Sessions As New Dictionary(Of String, Session)
        ''' <summary>
        ''' One transaction for the whole process, on whichever session's connection began it; SQL
        ''' Server keeps a separate transaction for each session.
        ''' </summary>
        Private Shared _tx As SqliteConnection
        Private Shared _spid As Integer = 50
        Friend Shared ReadOnly Sync As New Object

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(ConvertFunction))
            SqliteFunction.RegisterFunction(GetType(IsNumericFn))
            SqliteFunction.RegisterFunction(GetType(TSqlFunction))
        End Sub

        Public Shared ReadOnly Property Folder As String
            Get
                Dim f = Environment.GetEnvironmentVariable("SAFSQL_DATA")
                If String.IsNullOrEmpty(f) Then f = Path.Combine(Path.GetTempPath(), "safsql-data")
                Directory.CreateDirectory(f)
                Return f
            End Get
        End Property

        Public Shared Sub Fail(msg As String)
            Throw New DataException(msg)
        End Sub

        Public Shared Function Stamp() As String
            Return Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
        End Function

        ' ---- SQLite access -------------------------------------------------------------------
        Public Shared Function Bind(v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            If TypeOf v Is Decimal Then Return CDbl(v)
            If TypeOf v Is Guid Then Return v.ToString()
            If v.GetType().IsEnum Then Return CInt(v)
            Return v
        End Function

        Public Shared Function Cmd(c As SqliteConnection, sql As String, a As IEnumerable(Of Object)) As SqliteCommand
            Dim r As New SqliteCommand(sql, c)
            Dim i = 0
            For Each v In a
                r.Parameters.AddWithValue("@p" & i, Bind(v)) : i += 1
            Next
            Return r
        End Function

        Public Shared Function Value(rd As SqliteDataReader, i As Integer) As Object
            If rd.IsDBNull(i) Then Return DBNull.Value
            Dim v As Object
            Try
                v = rd.GetValue(i)
            Catch
                Try
                    v = rd.GetString(i)
                Catch
                    v = rd.GetDouble(i)
                End Try
            End Try
            If TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue Then Return CInt(v)
            Return v
        End Function

        Public Shared Function Read(rd As SqliteDataReader) As ResultSet
            Dim r As New ResultSet With {.Cols = New List(Of String), .Types = New List(Of String)}
            For i = 0 To rd.FieldCount - 1
                r.Cols.Add(rd.GetName(i))
                Dim t = Regex.Replace(If(rd.GetDataTypeName(i), ""), "\(.*", "").Trim().ToLowerInvariant()
                r.Types.Add(If(t = "integer", "int", t))
            Next
            While rd.Read()
                r.Rows.Add(Enumerable.Range(0, rd.FieldCount).Select(Function(i) Value(rd, i)).ToArray())
            End While
            For i = 0 To r.Types.Count - 1
                If r.Types(i) <> "" Then Continue For
                Dim ci = i
                Dim v = r.Rows.Select(Function(x) x(ci)).FirstOrDefault(Function(x) Not IsDBNull(x))
                r.Types(i) = If(TypeOf v Is Integer, "int", If(TypeOf v Is Long, "bigint", If(TypeOf v Is Double, "float", If(TypeOf v Is Byte(), "varbinary", "nvarchar"))))
            Next
            Return r
        End Function

        Public Shared Function Rows(c As SqliteConnection, sql As String, ParamArray a As Object()) As List(Of Object())
            Using cm = Cmd(c, sql, a), rd = cm.ExecuteReader()
                Return Read(rd).Rows
            End Using
        End Function

        Public Shared Sub Exec(c As SqliteConnection, sql As String, ParamArray a As Object())
            Using cm = Cmd(c, sql, a)
                cm.ExecuteNonQuery()
            End Using
        End Sub

        ' SQLite's messages in SQL Server's wording, where the project matches on them; a duplicate names the key of c's table.
        Public Shared Function Translate(e As Exception, c As SqliteConnection) As Exception
            Dim m = e.Message.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Last().Trim()
            Dim g = Regex.Match(m, "^(no such table|no such column|UNIQUE constraint failed|(?:table|index|view) (\S+) already exists|NOT NULL constraint failed): (.*)$")
            If Not g.Success Then Return New DataException(m, e)
            Dim x = g.Groups(3).Value
            Select Case g.Groups(1).Value.Split(" "c)(0)
                Case "no" : m = If(m.Contains("table"), "Invalid object name '", "Invalid column name '") & x.Split("."c).Last() & "'."
                Case "UNIQUE"
                    Dim t = x.Split("."c)(0), cols = x.Split(","c).Select(Function(y) y.Trim().Split("."c).Last()).ToList()
                    Dim k = SysViews.Keys(c, t).FirstOrDefault(Function(y) CType(y(2), List(Of String)).SequenceEqual(cols, StringComparer.OrdinalIgnoreCase))
                    m = If(k Is Nothing OrElse CStr(k(1)) = "", "Cannot insert duplicate key row in object 'dbo." & t & "' with unique index '" & If(k Is Nothing, x, CStr(k(0))) & "'.",
                           "Violation of " & If(CStr(k(1)) = "UNIQUE", "UNIQUE KEY", "PRIMARY KEY") & " constraint '" & CStr(k(0)) & "'. Cannot insert duplicate key in object 'dbo." & t & "'.")
                Case "NOT" : m = "Cannot insert the value NULL into column '" & x.Split("."c).Last() & "', table 'dbo." & x.Split("."c)(0) & "'; column does not allow nulls. INSERT fails."
                Case Else : m = "There is already an object named '" & g.Groups(2).Value.Trim(""""c) & "' in the database."
            End Select
            Return New DataException(m, e)
        End Function

        ' ---- files and catalog ---------------------------------------------------------------
        Public Shared Function DbFile(db As String) As String
            Return Path.Combine(Folder, db & ".db")
        End Function

        Public Shared Function Connect(file As String) As SqliteConnection
            Dim c As SqliteConnection = Nothing
            If Conns.TryGetValue(file, c) Then Return c
            c = New SqliteConnection("Data Source=" & file & ";Pooling=False")
            c.Open()
            Conns(file) = c
            Exec(c, "CREATE TABLE IF NOT EXISTS sys$principals(name TEXT COLLATE NOCASE PRIMARY KEY, login TEXT COLLATE NOCASE, isrole INT);" &
                    "CREATE TABLE IF NOT EXISTS sys$members(role TEXT COLLATE NOCASE, member TEXT COLLATE NOCASE, UNIQUE(role, member));" &
                    "CREATE TABLE IF NOT EXISTS sys$perms(grantee TEXT COLLATE NOCASE, obj TEXT COLLATE NOCASE, action TEXT COLLATE NOCASE, state TEXT, UNIQUE(grantee, obj, action));" &
                    "CREATE TABLE IF NOT EXISTS sys$modules(name TEXT COLLATE NOCASE PRIMARY KEY, type TEXT, tbl TEXT COLLATE NOCASE, def TEXT, params TEXT, body TEXT, created TEXT);" &
                    "INSERT OR IGNORE INTO sys$principals VALUES ('dbo', NULL, 0), ('guest', NULL, 0), ('public', NULL, 1), ('db_owner', NULL, 1), ('db_accessadmin', NULL, 1), ('db_securityadmin', NULL, 1), ('db_ddladmin', NULL, 1), ('db_backupoperator', NULL, 1), ('db_datareader', NULL, 1), ('db_datawriter', NULL, 1), ('db_denydatareader', NULL, 1), ('db_denydatawriter', NULL, 1)")
            Return c
        End Function

        Public Shared Sub Disconnect(file As String)
            Dim c As SqliteConnection = Nothing
            If Not Conns.TryGetValue(file, c) Then Return
            If c Is _tx Then _tx = Nothing
            c.Close() : c.Dispose()
            Conns.Remove(file)
            For Each k In Sessions.Where(Function(s) s.Value.Conn Is c).Select(Function(s) s.Key).ToList()
                Sessions.Remove(k)
            Next
        End Sub

        Public Shared Function Master() As SqliteConnection
            Dim f = DbFile("master")
            Dim isNew = Not Conns.ContainsKey(f)
            Dim c = Connect(f)
            If isNew Then
                Exec(c, "CREATE TABLE IF NOT EXISTS sys$logins(name TEXT COLLATE NOCASE PRIMARY KEY, pwd TEXT, isnt INT, defdb TEXT COLLATE NOCASE, created TEXT);" &
                        "CREATE TABLE IF NOT EXISTS sys$srvroles(role TEXT COLLATE NOCASE, member TEXT COLLATE NOCASE, UNIQUE(role, member));" &
                        "CREATE TABLE IF NOT EXISTS sys$databases(name TEXT COLLATE NOCASE PRIMARY KEY, id INTEGER, compat INT DEFAULT 130, snapshot INT DEFAULT 0, rcsi INT DEFAULT 0, created TEXT, owner TEXT);" &
                        "INSERT OR IGNORE INTO sys$databases(name, id, created, owner) VALUES ('master', 1, @p0, 'sa');" &
                        "INSERT OR IGNORE INTO sys$logins VALUES ('sa', NULL, 0, 'master', @p0);" &
                        "INSERT OR IGNORE INTO sys$srvroles VALUES ('sysadmin', 'sa')", Stamp())
            End If
            Return c
        End Function

        Public Shared Function IsSrvRoleMember(login As String, role As String) As Boolean
            If role.Equals("public", StringComparison.OrdinalIgnoreCase) Then Return True
            ' The operating-system user counts as sysadmin without any row in sys$srvroles,
            ' whereas SQL Server grants server roles to a Windows user only through a login that
            ' exists.
            If role.Equals("sysadmin", StringComparison.OrdinalIgnoreCase) AndAlso login.Equals(Environment.UserName, StringComparison.OrdinalIgnoreCase) Then Return True
            Return Rows(Master(), "SELECT 1 FROM sys$srvroles WHERE role=@p0 AND member=@p1", role, login).Count > 0
        End Function

        Public Shared Function IsRoleMember(s As Session, role As String, user As String) As Boolean
            If role.Equals("public", StringComparison.OrdinalIgnoreCase) OrElse (user.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso role.Equals("db_owner", StringComparison.OrdinalIgnoreCase)) Then Return True
            Return Rows(s.Conn, "SELECT 1 FROM sys$members WHERE role=@p0 AND member=@p1", role, user).Count > 0
        End Function

        ' ---- sign-in and sessions ------------------------------------------------------------
        Public Shared Function Open(connStr As String) As Session
            Dim s As Session = Nothing
            If Sessions.TryGetValue(connStr, s) AndAlso Conns.ContainsValue(s.Conn) Then Return s
            Dim kv As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each part In connStr.Split(";"c)
                Dim i = part.IndexOf("="c)
                If i > 0 Then kv(part.Substring(0, i).Trim()) = part.Substring(i + 1)
            Next
            Dim g = Function(k As String) If(kv.ContainsKey(k), kv(k), "")
            Dim m = Master()
            s = New Session With {.Key = connStr, .App = g("Application Name")}
            Dim defdb = "master"
            ' The mere presence of the Integrated Security key selects Windows sign-in, whatever
            ' its value; with SqlClient, Integrated Security=False means sign-in with User ID and
            ' Password.
            If kv.ContainsKey("Integrated Security") Then
                s.Login = Environment.UserName : s.Sys = True
            Else
                Dim r = Rows(m, "SELECT name, defdb FROM sys$logins WHERE name=@p0 AND isnt=0 AND pwd=@p1", g("User ID"), g("Password"))
                If r.Count = 0 Then Fail("Login failed for user '" & g("User ID") & "'.")
                s.Login = CStr(r(0)(0)) : defdb = Convert.ToString(r(0)(1))
                s.Sys = IsSrvRoleMember(s.Login, "sysadmin")
            End If
            Dim db = If(g("Initial Catalog") <> "", g("Initial Catalog"), defdb)
            Dim d = Rows(m, "SELECT name, owner FROM sys$databases WHERE name=@p0", db)
            ' A login whose default database is missing falls back to master here, while SQL
            ' Server refuses such a sign-in by default with "Cannot open user default database".
            If d.Count = 0 AndAlso g("Initial Catalog") = "" Then d = Rows(m, "SELECT name, owner FROM sys$databases WHERE name='master'")
            If d.Count = 0 Then Fail("Cannot open database """ & db & """ requested by the login. The login failed.")
            s.Db = CStr(d(0)(0))
            s.File = DbFile(s.Db)
            s.Conn = Connect(s.File)
            If s.Sys OrElse s.Login.Equals(Convert.ToString(d(0)(1)), StringComparison.OrdinalIgnoreCase) Then
                s.User = "dbo"
            Else
                Dim u = Rows(s.Conn, "SELECT name FROM sys$principals WHERE login=@p0 AND isrole=0", s.Login)
                If u.Count = 0 AndAlso s.Db <> "master" Then Fail("Cannot open database """ & db & """ requested by the login. The login failed.")
                s.User = If(u.Count = 0, "guest", CStr(u(0)(0)))
            End If
            _spid += 1 : s.Spid = _spid
            ' Sessions are keyed by the connection string, so every opening with the same string
            ' shares one session and one spid, whereas SQL Server gives each connection its own.
            Sessions(connStr) = s
            Return s
        End Function

        Public Shared Function Run(connStr As String, sql As String, ps As List(Of Parameter)) As List(Of ResultSet)
            SyncLock Sync
                Dim s = Open(connStr)
                s.LastBatch = Date.Now
                Return New Executor(s, ps).Batch(sql)
            End SyncLock
        End Function

        ' ---- the shared transaction ----------------------------------------------------------
        Public Shared ReadOnly Property InTran As Boolean
            Get
                Return _tx IsNot Nothing
            End Get
        End Property

        Public Shared Sub BeginTran(connStr As String)
            SyncLock Sync
                BeginTran(Open(connStr))
            End SyncLock
        End Sub

        Public Shared Sub BeginTran(s As Session)
            If _tx IsNot Nothing Then Return
            Exec(s.Conn, "BEGIN")
            _tx = s.Conn
        End Sub

        Public Shared Sub EndTran(commit As Boolean)
            SyncLock Sync
                If _tx Is Nothing Then Return
                Dim c = _tx
                _tx = Nothing
                Exec(c, If(commit, "COMMIT", "ROLLBACK"))
            End SyncLock
        End Sub

        Public Shared Sub ClearPools()
            SyncLock Sync
                ' Only the session table is emptied; the SQLite connections in Conns stay open.
                Sessions.Clear()
            End SyncLock
        End Sub

        ' ---- procedures called through Command -----------------------------------------------
        Public Shared Function ProcParams(connStr As String, proc As String) As List(Of Parameter)
            SyncLock Sync
                Dim s = Open(connStr)
                Dim r As New List(Of Parameter)
                If SysProcs.Has(proc) Then Return r
                ' No return-value parameter is added, while ADO's parameter refresh against SQL
                ' Server lists @RETURN_VALUE first. Numeric types other than those starting with
                ' "int", such as bigint, smallint, bit and decimal, all come back as adDouble
                ' rather than their own ADO types.
                For Each d In Executor.ProcDef(s, proc)
                    Dim k = Engine.Kind(d(1))
                    r.Add(New Parameter(d(0), Nothing) With {
                        .Direction = If(d(3) = "1", DirectionEnum.seInOut, DirectionEnum.seInput),
                        .Type = If(k = "t", TypeEnum.adVarWChar, If(k = "d", TypeEnum.adDBTimeStamp, If(k = "b", TypeEnum.adVarBinary, If(d(1).StartsWith("int"), TypeEnum.adInteger, TypeEnum.adDouble))))})
                Next
                Return r
            End SyncLock
        End Function

        Public Shared Sub ExecProc(connStr As String, proc As String, ps As List(Of Parameter))
            SyncLock Sync
                Dim s = Open(connStr)
                Dim args = ps.Select(Function(p) New KeyValuePair(Of String, Object)(p.Name, p.Typed())).ToList()
                Dim outs = New Executor(s, Nothing).Call_(proc, args)
                For Each p In ps.Where(Function(x) outs IsNot Nothing AndAlso x.Direction <> DirectionEnum.seInput)
                    p.Value = outs.First(Function(o) o.Name.Equals(p.Name, StringComparison.OrdinalIgnoreCase)).Value
                Next
            End SyncLock
        End Sub
    End Class

End Namespace
