<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Databases for the tests, made through the example host in a data folder of their own.</summary>
Public NotInheritable Class TestDb

    Shared Sub New()
        Environment.SetEnvironmentVariable("SAFSQL_DATA", IO.Path.Combine(IO.Path.GetTempPath(), "saftests-" & Guid.NewGuid().ToString("N")))
    End Sub

    ''' <summary>A new database with the framework's tables; its name.</summary>
    Public Shared Function Create(Optional withUser As Boolean = True) As String
        Dim db = "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim h As New Host()
        If withUser Then
            Assert.True(Program.NewDatabase(h, db))
        Else
            Assert.True(h.Conn.CreateDatabase("", db))
            Dim p = h.newISAFParams()
            SAFServFunctions.ParamsValue(p, "FileName") = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SAFSchema.sql")
            h.Conn.Execute("ExecuteSQLScript", p)
        End If
        Return db
    End Function

    ''' <summary>A host whose connection has opened db as user (empty: the machine's user).</summary>
    Public Shared Function Open(db As String, Optional user As String = "", Optional password As String = "") As Host
        Dim h As New Host()
        Assert.True(h.Conn.SAFInit("(local)\" & db, user, password))
        Return h
    End Function

    ''' <summary>The number and text of the error that action raises; 0 when it raises none.</summary>
    Public Shared Function ErrorOf(action As Action) As (Number As Integer, Text As String)
        Try
            action()
        Catch ex As Exception
            Return (Err.Number, Err.Description)
        End Try
        Return (0, "")
    End Function

    ''' <summary>Runs each statement at once on h's database; each must succeed.</summary>
    Public Shared Sub Sql(h As Host, ParamArray statements() As String)
        For Each s In statements
            Assert.True(h.Conn.ExecuteSQL(s, SQLExecuteEnum.saBatchExecute), s)
        Next
    End Sub

    ''' <summary>Params from key/value pairs; a key "A/B" is the path A, B.</summary>
    Public Shared Function Params(h As Host, ParamArray kv() As Object) As ISAFParams
        Dim x = h.newISAFParams()
        For i = 0 To kv.Length - 1 Step 2
            SAFServFunctions.ParamsValue(x, CStr(kv(i)).Split("/"c)) = kv(i + 1)
        Next
        Return x
    End Function

    ''' <summary>The rows of a query, each as the text of the fields joined by "|".</summary>
    Public Shared Function Rows(h As Host, sql As String, ParamArray fields() As String) As List(Of String)
        Dim o = h.InitObject(sql, "", "", "", SAFRecordSetType.DBCustomRS)
        Dim r As New List(Of String)
        Do While Not o.EOF
            r.Add(String.Join("|", fields.Select(Function(f) Convert.ToString(o(f)))))
            o.Move(1)
        Loop
        Return r
    End Function
End Class
