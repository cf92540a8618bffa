' Stand-in for SQL Server's T-SQL parser: tokens, statement boundaries and the rewrite of the
' T-SQL forms this project sends into SQLite's dialect.
Namespace Mellaria.SAF.SAFSQLClient

    Friend Class Tok
        Public K As Char ' w space/comment, s string, q quoted name, i word, n number, v @var, o operator
        Public T As String

        Public Sub New(k As Char, t As String)
            Me.K = k : Me.T = t
        End Sub

        Public Function Is_(ParamArray words As String()) As Boolean
            Return K = "i"c AndAlso words.Any(Function(w) String.Equals(w, T, StringComparison.OrdinalIgnoreCase))
        End Function

        ' The name a word or quoted name stands for; the text of a string literal.
        Public ReadOnly Property Name As String
            Get
                Select Case K
                    Case "q"c : Return T.Substring(1, T.Length - 2).Replace("]]", "]").Replace("""""", """")
                    Case "s"c : Return T.Substring(T.IndexOf("'"c) + 1, T.Length - T.IndexOf("'"c) - 2).Replace("''", "'")
                End Select
                Return T
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return T
        End Function
    End Class

    Friend Module TSql
        Private ReadOnly LexRe As New Regex("(?<w>\s+|--[^\n]*|/\*[\s\S]*?\*/)|(?<s>[Nn]?'(?:[^']|'')*')|(?<q>\[(?:[^\]]|\]\])*\]|""(?:[^""]|"""")*"")|(?<n>\d+(?:\.\d+)?(?:[eE][-+]?\d+)?)|(?<v>@@?[\w#$]+)|(?<i>[\w#$]+)|(?<o><>|<=|>=|!=|\.\.|[\s\S])")
        Private ReadOnly Starters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER", "EXEC", "EXECUTE", "SET", "IF", "DECLARE", "GRANT", "REVOKE", "DENY",
            "BEGIN", "COMMIT", "ROLLBACK", "PRINT", "TRUNCATE", "USE", "DBCC", "KILL", "RECONFIGURE", "RETURN", "WHILE", "CHECKPOINT", "ELSE", "END"}

        Public Function Lex(sql As String) As List(Of Tok)
            Dim r As New List(Of Tok)
            For Each m As Match In LexRe.Matches(sql)
                For Each g In {"w", "s", "q", "n", "v", "i", "o"}
                    If m.Groups(g).Success Then r.Add(New Tok(g(0), m.Value)) : Exit For
                Next
            Next
            Return r
        End Function

        Public Function Text(ts As IEnumerable(Of Tok)) As String
            Return String.Concat(ts.Select(Function(t) t.T)).Trim()
        End Function

        ' Index of the next token that is not space, from i on (Count when none).
        Public Function Skip(ts As List(Of Tok), i As Integer) As Integer
            While i < ts.Count AndAlso ts(i).K = "w"c
                i += 1
            End While
            Return i
        End Function

        ' The next token that is not space from i on; an empty token past the end.
        Public Function At(ts As List(Of Tok), i As Integer) As Tok
            i = Skip(ts, i)
            Return If(i < ts.Count, ts(i), New Tok("w"c, ""))
        End Function

        Public Function Words(ts As List(Of Tok)) As List(Of Tok)
            Return ts.Where(Function(t) t.K <> "w"c).ToList()
        End Function

        ' The next simple statement from position p: up to ";" or to a word that begins another
        ' statement. CREATE PROCEDURE/TRIGGER/FUNCTION/VIEW take the rest of the batch.
        Public Function NextStmt(ts As List(Of Tok), ByRef p As Integer) As List(Of Tok)
            Dim r As New List(Of Tok)
            p = Skip(ts, p)
            If p >= ts.Count Then Return r
            Dim w = Words(ts.Skip(p).Take(4).ToList())
            Dim first = w(0).T.ToUpperInvariant()
            If (first = "CREATE" OrElse first = "ALTER") AndAlso ts.Skip(p + 1).Where(Function(t) t.K <> "w"c).Take(3).Any(Function(t) t.Is_("PROC", "PROCEDURE", "TRIGGER", "FUNCTION", "VIEW")) Then
                r.AddRange(ts.Skip(p)) : p = ts.Count : Return r
            End If
            Dim depth = 0, cases = 0, seenSet = False, seenTo = False, seenSel = False
            Dim prev As Tok = Nothing
            While p < ts.Count
                Dim t = ts(p)
                If t.K = "w"c Then r.Add(t) : p += 1 : Continue While
                If t.T = "(" Then depth += 1
                If t.T = ")" Then depth -= 1
                If depth = 0 AndAlso t.T = ";" Then p += 1 : Exit While
                If depth = 0 AndAlso t.K = "i"c AndAlso r.Count > 0 Then
                    If t.Is_("CASE") Then cases += 1
                    If t.Is_("END") AndAlso cases > 0 Then
                        cases -= 1
                    ElseIf Not (t.Is_("ELSE") AndAlso cases > 0) AndAlso Starters.Contains(t.T) AndAlso Not Continues(first, t, prev, ts, p, seenSet, seenTo, seenSel) Then
                        Exit While
                    End If
                    If t.Is_("SET") Then seenSet = True
                    If t.Is_("TO", "FROM") Then seenTo = True
                    If t.Is_("SELECT", "VALUES") Then seenSel = True
                End If
                r.Add(t) : prev = t : p += 1
            End While
            Return r
        End Function

        Private Function Continues(first As String, t As Tok, prev As Tok, ts As List(Of Tok), p As Integer, seenSet As Boolean, seenTo As Boolean, seenSel As Boolean) As Boolean
            Dim nx = Skip(ts, p + 1)
            Dim nextT = If(nx < ts.Count, ts(nx), New Tok("w"c, ""))
            If (first = "GRANT" OrElse first = "REVOKE" OrElse first = "DENY") AndAlso Not seenTo Then Return True
            If first = "WITH" AndAlso Not seenSel Then Return True
            If (first = "CREATE" OrElse first = "ALTER") AndAlso prev IsNot Nothing AndAlso prev.Is_("ON") Then Return True
            Select Case t.T.ToUpperInvariant()
                Case "SELECT"
                    Return (prev IsNot Nothing AndAlso prev.Is_("UNION", "ALL", "EXCEPT", "INTERSECT")) OrElse (first = "INSERT" AndAlso Not seenSel)
                Case "SET"
                    Return (first = "UPDATE" AndAlso Not seenSet) OrElse first = "ALTER" OrElse (prev IsNot Nothing AndAlso prev.Is_("DELETE", "UPDATE"))
                Case "DROP", "ALTER"
                    Return first = "ALTER" AndAlso (t.Is_("DROP") OrElse nextT.Is_("COLUMN"))
                Case "IF"
                    Return nextT.Is_("EXISTS") AndAlso prev IsNot Nothing AndAlso prev.Is_("TABLE", "VIEW", "PROC", "PROCEDURE", "TRIGGER", "INDEX", "FUNCTION", "DATABASE", "ROLE", "USER", "SCHEMA", "LOGIN")
                Case "EXEC", "EXECUTE"
                    Return first = "INSERT" AndAlso Not seenSel
            End Select
            Return False
        End Function

        ' Reads the arguments of a call "( a, b )" starting at the "(": the literal values, p past ")".
        Public Function Args(ts As List(Of Tok), ByRef p As Integer) As List(Of String)
            Dim r As New List(Of String)
            p = Skip(ts, p)
            If p >= ts.Count OrElse ts(p).T <> "(" Then Return r
            p += 1
            Dim cur As New StringBuilder, depth = 0
            While p < ts.Count
                Dim t = ts(p) : p += 1
                If t.T = "(" Then depth += 1
                If t.T = ")" Then
                    If depth = 0 Then Exit While
                    depth -= 1
                End If
                If t.T = "," AndAlso depth = 0 Then
                    r.Add(cur.ToString().Trim()) : cur.Clear()
                ElseIf t.K <> "w"c OrElse cur.Length > 0 Then
                    cur.Append(If(t.K = "s"c OrElse t.K = "q"c, t.Name, t.T))
                End If
            End While
            If cur.Length > 0 OrElse r.Count > 0 Then r.Add(cur.ToString().Trim())
            Return r
        End Function

        Public Function Lit(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return "NULL"
            If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
            If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
            Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function Q(name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function
    End Module

    ' CONVERT(type, value[, style]) on SQLite: a date as the stand-in keeps dates, a date as text in the style's format.
    <SqliteFunction(Name:="convert", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Friend Class ConvertFunction
        Inherits SqliteFunction
        Private Shared ReadOnly Styles As New Dictionary(Of Integer, String) From {{101, "MM/dd/yyyy"}, {103, "dd/MM/yyyy"}, {104, "dd.MM.yyyy"}, {112, "yyyyMMdd"}, {120, "yyyy-MM-dd HH:mm:ss"}}

        Public Overrides Function Invoke(a() As Object) As Object
            Dim inv = Globalization.CultureInfo.InvariantCulture, t = CStr(a(0)), s = Convert.ToString(a(1), inv), d As Date
            If Not TypeOf a(1) Is String OrElse Not Date.TryParse(s, inv, Globalization.DateTimeStyles.None, d) Then Return If(Engine.Kind(t) = "t" AndAlso Not IsDBNull(a(1)), s, a(1))
            If Engine.Kind(t) = "d" Then Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", inv)
            ' Only the five styles in Styles are applied. Any other style, or a target that is
            ' neither a date nor text, returns the value unchanged, while SQL Server supports many
            ' more conversion styles.
            If Engine.Kind(t) <> "t" OrElse a.Length < 3 OrElse Not Styles.ContainsKey(CInt(a(2))) Then Return a(1)
            s = d.ToString(Styles(CInt(a(2))), inv)
            Dim n = Regex.Match(t, "\((\d+)\)")
            Return If(n.Success, s.Substring(0, Math.Min(s.Length, CInt(n.Groups(1).Value))), s)
        End Function
    End Class

    ' T-SQL's DATEPART (YEAR, MONTH, DAY), DATEADD, LEFT and RIGHT on SQLite: tsql(name, date part, arguments);
    ' a date as the stand-in keeps dates.
    <SqliteFunction(Name:="tsql", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Friend Class TSqlFunction
        Inherits SqliteFunction
        ' T-SQL's date parts under Visual Basic's interval names ("yyyy:year,yy,yyyy" gives three of them).
        Private Shared ReadOnly Parts As Dictionary(Of String, String) = "yyyy:year,yy,yyyy q:quarter,qq,q m:month,mm,m y:dayofyear,dy,y d:day,dd,d ww:week,wk,ww w:weekday,dw,w h:hour,hh n:minute,mi,n s:second,ss,s".Split(" "c).
            SelectMany(Function(g) g.Split(":"c)(1).Split(","c).Select(Function(n) New KeyValuePair(Of String, String)(n, g.Split(":"c)(0)))).ToDictionary(Function(x) x.Key, Function(x) x.Value, StringComparer.OrdinalIgnoreCase)

        Public Overrides Function Invoke(a() As Object) As Object
            Dim inv = Globalization.CultureInfo.InvariantCulture
            If a.Skip(2).Any(Function(x) IsDBNull(x)) Then Return DBNull.Value
            Dim s = Convert.ToString(a(2), inv)
            Select Case CStr(a(0))
                Case "LEFT", "RIGHT"
                    Dim n = Math.Min(CInt(a(3)), s.Length)
                    Return If(CStr(a(0)) = "LEFT", s.Substring(0, n), s.Substring(s.Length - n))
                Case "DATEADD"
                    Return DateAdd(Parts(CStr(a(1))), CDbl(a(2)), Date.Parse(Convert.ToString(a(3), inv), inv)).ToString("yyyy-MM-dd HH:mm:ss.fff", inv)
            End Select
            Return DatePart(Parts(CStr(a(1))), Date.Parse(s, inv))
        End Function
    End Class

    ' ISNUMERIC(x): 1 when x reads as a number.
    <SqliteFunction(Name:="ISNUMERIC", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class IsNumericFn
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim d As Double
            Return If(Double.TryParse(Convert.ToString(args(0), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d), 1, 0)
        End Function
    End Class

    ' T-SQL to SQLite for one statement. Each rule is a small step over the tokens; add new forms here.
    Friend Class Rewriter
        Private ReadOnly S As Session
        ' SCOPE_IDENTITY() is the last identity inserted in this batch, NULL before any INSERT.
        Public Inserted As Boolean
        Public Sub New(s As Session)
            Me.S = s
        End Sub

        Public Const Now As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"

        Public Function Run(ts As List(Of Tok)) As String
            ts = Names(ts)
            ts = Functions(ts)
            ts = Top(ts)
            Dim w = Words(ts)
            If w.Count > 1 AndAlso w(0).Is_("DELETE") Then Return Delete(ts)
            If w.Count > 1 AndAlso w(0).Is_("UPDATE") Then Return Update(ts)
            If w.Count > 1 AndAlso w(0).Is_("INSERT") AndAlso Not w(1).Is_("INTO") Then ts.Insert(ts.IndexOf(w(0)) + 1, New Tok("i"c, " INTO"))
            Return Text(ts)
        End Function

        Public Function Expr(ts As List(Of Tok)) As List(Of Tok)
            Return Functions(Names(ts))
        End Function

        ' Names: [x] and "x" become "x"; dbo. and database prefixes go; system views become temp tables.
        Public Function Names(ts As List(Of Tok)) As List(Of Tok)
            Dim r As New List(Of Tok)
            Dim i = 0
            While i < ts.Count
                Dim t = ts(i)
                If t.K = "s"c AndAlso (t.T(0) = "N"c OrElse t.T(0) = "n"c) Then
                    r.Add(New Tok("s"c, t.T.Substring(1))) : i += 1 : Continue While
                End If
                If t.K = "v"c AndAlso Not t.T.StartsWith("@@") Then t = New Tok("v"c, t.T.ToLowerInvariant())
                If t.K <> "i"c AndAlso t.K <> "q"c Then r.Add(t) : i += 1 : Continue While
                Dim parts As New List(Of Tok) From {t}
                Dim j = i + 1
                While j + 1 < ts.Count AndAlso (ts(j).T = "." OrElse ts(j).T = "..") AndAlso (ts(j + 1).K = "i"c OrElse ts(j + 1).K = "q"c OrElse ts(j + 1).T = "*")
                    If ts(j).T = ".." Then parts.Add(New Tok("i"c, "dbo"))
                    parts.Add(ts(j + 1)) : j += 2
                End While
                Dim nm = parts.Select(Function(x) x.Name).ToList()
                If nm.Count = 3 Then nm.RemoveAt(0)
                If nm.Count = 2 AndAlso nm(0).Equals("dbo", StringComparison.OrdinalIgnoreCase) Then nm.RemoveAt(0)
                Dim sysName = String.Join(".", nm).ToLowerInvariant()
                Dim prevT = r.LastOrDefault(Function(x) x.K <> "w"c)
                If SysViews.Has(sysName) AndAlso (nm.Count > 1 OrElse At(ts, j).T <> "(") AndAlso Not (prevT IsNot Nothing AndAlso prevT.T = ".") Then
                    r.Add(New Tok("q"c, Q(SysViews.Build(S, sysName))))
                Else
                    For k = 0 To nm.Count - 1
                        If k > 0 Then r.Add(New Tok("o"c, "."))
                        Dim p = parts(parts.Count - nm.Count + k)
                        r.Add(If(p.K = "q"c OrElse p.T.StartsWith("#"), New Tok("q"c, Q(p.Name)), p))
                    Next
                End If
                i = j
            End While
            Return r
        End Function

        ' Built-in functions and server facts, table hints and collations.
        Private Function Functions(ts As List(Of Tok)) As List(Of Tok)
            Dim r As New List(Of Tok)
            Dim i = 0
            While i < ts.Count
                Dim t = ts(i)
                Dim nx = Skip(ts, i + 1)
                Dim call_ = nx < ts.Count AndAlso ts(nx).T = "("
                Dim rep As String = Nothing
                If t.K = "v"c Then
                    Select Case t.T.ToUpperInvariant()
                        Case "@@VERSION" : rep = Lit(Server.Version)
                        ' SQLite's changes() counts only the rows changed by the last INSERT,
                        ' UPDATE or DELETE. After a SELECT it does not give the rows read, as SQL
                        ' Server's @@ROWCOUNT does.
                        Case "@@ROWCOUNT" : rep = "changes()"
                        Case "@@IDENTITY" : rep = "last_insert_rowid()"
                        Case "@@SPID" : rep = CStr(S.Spid)
                        Case "@@SERVERNAME" : rep = Lit(Environment.MachineName)
                        ' This gives at most 1, whereas SQL Server's @@TRANCOUNT counts each
                        ' nested BEGIN TRANSACTION.
                        Case "@@TRANCOUNT" : rep = If(Server.InTran, "1", "0")
                        ' @@ERROR is fixed at 0 here, whereas SQL Server gives the error number
                        ' raised by the previous statement.
                        Case "@@ERROR" : rep = "0"
                    End Select
                ElseIf t.K = "i"c AndAlso call_ AndAlso Not t.Is_("WITH") Then
                    Dim p = nx
                    Dim a As List(Of String)
                    Select Case t.T.ToUpperInvariant()
                        Case "ISNULL" : rep = "IFNULL"
                        ' Both map to SQLite's length(), which for text counts characters and
                        ' keeps trailing spaces. SQL Server's LEN drops trailing spaces, and its
                        ' DATALENGTH counts bytes.
                        Case "LEN", "DATALENGTH" : rep = "LENGTH"
                        Case "SUBSTRING" : rep = "SUBSTR"
                        Case "GETDATE", "CURRENT_TIMESTAMP", "SYSDATETIME" : Args(ts, p) : rep = "(" & Now & ")"
                        Case "SCOPE_IDENTITY" : Args(ts, p) : rep = If(Inserted, "last_insert_rowid()", "NULL")
                        ' The query hints in OPTION(...) are dropped only when that clause ends
                        ' the statement, and they are never applied; anywhere else the OPTION word
                        ' passes through unchanged. SQL Server honours these hints.
                        Case "OPTION" : Args(ts, p) : If Skip(ts, p) = ts.Count Then rep = ""
                        ' This yields 32 lower-case hex digits with no hyphens. SQL Server's NEWID
                        ' returns a uniqueidentifier in hyphenated form.
                        Case "NEWID" : Args(ts, p) : rep = "(lower(hex(randomblob(16))))"
                        Case "SUSER_SNAME", "SUSER_NAME", "ORIGINAL_LOGIN" : Args(ts, p) : rep = Lit(S.Login)
                        Case "USER_NAME" : Args(ts, p) : rep = Lit(S.User)
                        Case "DB_NAME" : Args(ts, p) : rep = Lit(S.Db)
                        Case "HOST_NAME" : Args(ts, p) : rep = Lit(Environment.MachineName)
                        Case "APP_NAME" : Args(ts, p) : rep = Lit(S.App)
                        Case "OBJECT_ID"
                            a = Args(ts, p)
                            If a.Count > 0 AndAlso a.All(Function(x) Not x.StartsWith("@")) Then rep = Lit(SysViews.ObjectId(S, a(0))) Else p = nx
                        Case "IS_SRVROLEMEMBER"
                            a = Args(ts, p) : rep = If(Server.IsSrvRoleMember(If(a.Count > 1, a(1), S.Login), a(0)), "1", "0")
                        Case "IS_MEMBER", "IS_ROLEMEMBER"
                            a = Args(ts, p) : rep = If(S.Sys OrElse Server.IsRoleMember(S, a(0), If(a.Count > 1, a(1), S.User)), "1", "0")
                        Case "CONVERT"
                            ' (convert('type', x[, style])): SQLite's function below; parenthesised to serve as a DEFAULT
                            Dim e = p, depth = 0, comma = -1
                            Do
                                If ts(e).T = "(" Then depth += 1
                                If ts(e).T = ")" Then depth -= 1
                                If depth = 1 AndAlso ts(e).T = "," AndAlso comma < 0 Then comma = e
                                e += 1
                            Loop Until depth = 0
                            r.AddRange({New Tok("o"c, "("), New Tok("i"c, "convert"), New Tok("o"c, "(")}) : r.Add(New Tok("s"c, Lit(Text(ts.GetRange(p + 1, comma - p - 1)))))
                            r.AddRange(Functions(ts.GetRange(comma, e - comma))) : r.Add(New Tok("o"c, ")"))
                            i = e : Continue While
                        Case "YEAR", "MONTH", "DAY", "DATEPART", "DATEADD", "LEFT", "RIGHT"
                            ' the function tsql: YEAR(x) is tsql('DATEPART', 'YEAR', x), DATEADD(day, n, x) tsql('DATEADD', 'day', n, x)
                            Dim fn = t.T.ToUpperInvariant(), part = fn
                            p = nx + 1
                            If fn.StartsWith("DATE") Then
                                p = Skip(ts, p) : part = ts(p).Name : p = Skip(ts, p + 1) + 1
                            ElseIf fn <> "LEFT" AndAlso fn <> "RIGHT" Then
                                fn = "DATEPART"
                            End If
                            r.AddRange({New Tok("i"c, "tsql"), New Tok("o"c, "("), New Tok("s"c, Lit(fn)), New Tok("o"c, ","), New Tok("s"c, Lit(part)), New Tok("o"c, ",")})
                            i = p : Continue While
                        Case "SERVERPROPERTY"
                            ' Only Edition and property names starting with Product get a value,
                            ' and every Product name gets the same fixed text. All other
                            ' properties give NULL, whereas SQL Server returns a distinct value
                            ' for each property.
                            a = Args(ts, p) : rep = Lit(If(a(0).Equals("Edition", StringComparison.OrdinalIgnoreCase), "Developer Edition (64-bit)", If(a(0).StartsWith("Product", StringComparison.OrdinalIgnoreCase), "13.0.1601.5", Nothing)))
                    End Select
                    If rep IsNot Nothing AndAlso rep <> "IFNULL" AndAlso rep <> "LENGTH" AndAlso rep <> "SUBSTR" Then
                        r.Add(New Tok("n"c, rep)) : i = p : Continue While
                    End If
                ElseIf t.T = "+" AndAlso (At(ts, i + 1).K = "s"c OrElse r.LastOrDefault(Function(x) x.K <> "w"c)?.K = "s"c) Then
                    rep = "||"
                ElseIf t.T = "{" AndAlso At(ts, i + 1).Is_("d", "t", "ts") AndAlso At(ts, Skip(ts, i + 1) + 1).K = "s"c Then
                    ' ODBC escapes { d '..' } / { ts '..' } are their literal
                    Dim p = Skip(ts, Skip(ts, i + 1) + 1)
                    r.Add(ts(p)) : i = Skip(ts, p + 1) + 1 : Continue While
                ElseIf t.Is_("SYSTEM_USER") Then
                    rep = Lit(S.Login)
                ElseIf t.Is_("CURRENT_USER") Then
                    rep = Lit(S.User)
                ElseIf t.Is_("CURRENT_TIMESTAMP") Then
                    rep = "(" & Now & ")"
                ElseIf t.Is_("COLLATE") AndAlso nx < ts.Count Then
                    ' COLLATE and the collation name after it are dropped. Comparisons therefore
                    ' keep the column's or SQLite's default collation instead of the one SQL
                    ' Server would apply.
                    i = nx + 1 : Continue While
                ElseIf (t.Is_("WITH") AndAlso call_) OrElse (t.T = "(" AndAlso nx < ts.Count AndAlso ts(nx).Is_("NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "TABLOCK", "TABLOCKX", "PAGLOCK", "READPAST", "XLOCK", "NOWAIT")) Then
                    Dim p = If(t.T = "(", i, nx)
                    Dim a = Args(ts, p)
                    If a.Count > 0 AndAlso a.All(Function(x) Regex.IsMatch(x, "^(NOLOCK|READUNCOMMITTED|READCOMMITTED|ROWLOCK|UPDLOCK|HOLDLOCK|TABLOCKX?|PAGLOCK|READPAST|XLOCK|NOWAIT|SERIALIZABLE|REPEATABLEREAD)$", RegexOptions.IgnoreCase)) Then
                        ' Locking and isolation hints are removed and take no effect here, whereas
                        ' SQL Server applies them. A WITH(...) list that holds anything other than
                        ' these hints is kept as written.
                        i = p : Continue While
                    End If
                End If
                r.Add(If(rep Is Nothing, t, New Tok("n"c, rep)))
                i += 1
            End While
            Return r
        End Function

        ' SELECT [DISTINCT] TOP n ... becomes SELECT ... LIMIT n at the end of that SELECT.
        Private Function Top(ts As List(Of Tok)) As List(Of Tok)
            For i = 0 To ts.Count - 1
                If Not ts(i).Is_("TOP") Then Continue For
                Dim pv = i - 1
                While pv >= 0 AndAlso ts(pv).K = "w"c : pv -= 1 : End While
                If pv < 0 OrElse Not ts(pv).Is_("SELECT", "DISTINCT") Then Continue For
                Dim p = Skip(ts, i + 1)
                Dim n As String
                If p >= ts.Count Then Continue For
                If ts(p).T = "(" Then
                    n = Args(ts, p)(0)
                Else
                    n = ts(p).T : p += 1
                End If
                Dim pct = At(ts, p).Is_("PERCENT")
                If pct Then p = Skip(ts, p) + 1
                If At(ts, p).Is_("WITH") AndAlso At(ts, Skip(ts, p) + 1).Is_("TIES") Then p = Skip(ts, Skip(ts, p) + 1) + 1
                ts.RemoveRange(i, p - i)
                Dim depth = 0, e = i
                While e < ts.Count
                    If ts(e).T = "(" Then depth += 1
                    If ts(e).T = ")" Then depth -= 1
                    If depth < 0 OrElse (depth = 0 AndAlso ts(e).Is_("UNION", "EXCEPT", "INTERSECT")) Then Exit While
                    e += 1
                End While
                ' With PERCENT the TOP clause is removed and no LIMIT is added, so every row comes
                ' back; WITH TIES is dropped as well. SQL Server returns only that share of the
                ' rows and includes the tied ones.
                If Not pct Then ts.Insert(e, New Tok("i"c, " LIMIT " & n & " "))
                Return Top(ts)
            Next
            Return ts
        End Function

        ' Splits a T-SQL "FROM ..." list at its top-level WHERE; finds the table behind an alias.
        Private Shared Function TableOf(from As List(Of Tok), alias_ As String) As String
            Dim w = Words(from)
            For k = 0 To w.Count - 1
                If w(k).Is_(alias_) OrElse (w(k).K = "q"c AndAlso w(k).Name.Equals(alias_, StringComparison.OrdinalIgnoreCase)) Then
                    If k > 0 AndAlso w(k - 1).Is_("AS") Then Return w(k - 2).T
                    If k > 0 AndAlso (w(k - 1).K = "i"c OrElse w(k - 1).K = "q"c) AndAlso Not w(k - 1).Is_("FROM", "JOIN", "ON", "AND", "OR", "WHERE") Then Return w(k - 1).T
                    If k + 1 < w.Count AndAlso w(k + 1).T = "." Then Continue For
                    Return w(k).T
                End If
            Next
            Return alias_
        End Function

        Private Shared Function IndexAtTop(ts As List(Of Tok), from As Integer, ParamArray words As String()) As Integer
            Dim depth = 0
            For k = from To ts.Count - 1
                If ts(k).T = "(" Then depth += 1
                If ts(k).T = ")" Then depth -= 1
                If depth = 0 AndAlso ts(k).Is_(words) Then Return k
            Next
            Return -1
        End Function

        ' DELETE [FROM] t ... ; DELETE a FROM t a JOIN .. WHERE .. -> DELETE FROM t WHERE rowid IN (SELECT a.rowid FROM ..).
        Private Function Delete(ts As List(Of Tok)) As String
            Dim w = Words(ts)
            If w(1).Is_("FROM") Then
                If IndexAtTop(ts, ts.IndexOf(w(1)) + 1, "FROM") < 0 Then Return Text(ts)
                ts.Remove(w(1))
                Return Delete(ts)
            End If
            Dim tgt = w(1)
            Dim fi = IndexAtTop(ts, ts.IndexOf(tgt) + 1, "FROM")
            If fi < 0 Then Return "DELETE FROM " & Text(ts.Skip(ts.IndexOf(tgt)))
            Dim from = ts.Skip(fi + 1).ToList()
            Dim wi = IndexAtTop(from, 0, "WHERE")
            Dim tbl = TableOf(If(wi < 0, from, from.Take(wi).ToList()), tgt.Name)
            Return "DELETE FROM " & tbl & " WHERE rowid IN (SELECT " & tgt.T & ".rowid FROM " & Text(from) & ")"
        End Function

        ' UPDATE t SET a.x = .. [FROM ..] [WHERE ..] -> SQLite UPDATE .. FROM.
        Private Function Update(ts As List(Of Tok)) As String
            Dim w = Words(ts)
            Dim tgt = w(1)
            Dim si = IndexAtTop(ts, ts.IndexOf(tgt) + 1, "SET")
            If si < 0 Then Return Text(ts)
            ' "x.col =" on the left of SET loses its qualifier
            Dim depth = 0, k = si + 1, startItem = True
            While k < ts.Count
                Dim t = ts(k)
                If t.T = "(" Then depth += 1
                If t.T = ")" Then depth -= 1
                If depth = 0 AndAlso t.Is_("FROM", "WHERE") Then Exit While
                If depth = 0 AndAlso t.T = "," Then startItem = True
                If startItem AndAlso t.K <> "w"c AndAlso t.T <> "," Then
                    startItem = False
                    If k + 2 < ts.Count AndAlso ts(k + 1).T = "." Then ts.RemoveRange(k, 2)
                End If
                k += 1
            End While
            Dim fi = IndexAtTop(ts, si, "FROM")
            If fi < 0 Then Return Text(ts)
            Dim from = ts.Skip(fi + 1).ToList()
            Dim wi = IndexAtTop(from, 0, "WHERE")
            Dim fromList = If(wi < 0, from, from.Take(wi).ToList())
            Dim where = If(wi < 0, "", Text(from.Skip(wi + 1)))
            Dim sets = Text(ts.Skip(si + 1).Take(fi - si - 1))
            Dim tbl = TableOf(fromList, tgt.Name)
            Dim head = "UPDATE " & tbl & " AS " & tgt.T & " SET " & sets
            ' the target as a plain item of a comma list leaves the list; else it is matched by rowid
            Dim items As New List(Of List(Of Tok)) From {New List(Of Tok)}
            depth = 0
            For Each t In fromList
                If t.T = "(" Then depth += 1
                If t.T = ")" Then depth -= 1
                If depth = 0 AndAlso t.T = "," Then items.Add(New List(Of Tok)) Else items.Last().Add(t)
            Next
            Dim own = items.FirstOrDefault(Function(it)
                                               Dim iw = Words(it).Where(Function(x) Not x.Is_("AS")).ToList()
                                               Return iw.Count <= 2 AndAlso (iw.Last().Is_(tgt.Name) OrElse iw.Last().Name.Equals(tgt.Name, StringComparison.OrdinalIgnoreCase))
                                           End Function)
            If own IsNot Nothing Then
                items.Remove(own)
                Return head & If(items.Count = 0, "", " FROM " & String.Join(", ", items.Select(Function(it) Text(it)))) & If(where = "", "", " WHERE " & where)
            End If
            ' SET reads another alias o of the join: o becomes a subquery of the join that carries the target's rowid
            Dim st = ts.Skip(si + 1).Take(fi - si - 1).ToList()
            Dim o = st.Where(Function(t, j) (t.K = "i"c OrElse t.K = "q"c) AndAlso At(st, j + 1).T = "." AndAlso Not t.Name.Equals(tgt.Name, StringComparison.OrdinalIgnoreCase)).FirstOrDefault()
            If o Is Nothing Then Return head & " WHERE " & tgt.T & ".rowid IN (SELECT " & tgt.T & ".rowid FROM " & Text(from) & ")"
            Return head & " FROM (SELECT " & tgt.T & ".rowid AS ""rid$"", " & o.T & ".* FROM " & Text(from) & ") AS " & o.T & " WHERE " & o.T & ".""rid$"" = " & tgt.T & ".rowid"
        End Function
    End Class

End Namespace
