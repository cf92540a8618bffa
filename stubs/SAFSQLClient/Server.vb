' Stand-in for SQL Server: sessions, logins and the batch runner, on SQLite.
Namespace Mellaria.SAF.SAFSQLClient

    Friend Class ResultSet
        Public Cols As List(Of String)
        Public Types As List(Of String)
        Public Rows As New List(Of Object())
    End Class

    Friend Class Engine
        ' Kind of a SQL type name: n = number, d = date, t = text, b = binary.
        Public Shared Function Kind(t As String) As String
            t = If(t, "").ToLowerInvariant()
            If t.Contains("char") OrElse t.Contains("text") OrElse t = "sysname" OrElse t = "uniqueidentifier" Then Return "t"
            If t.Contains("date") OrElse t.Contains("time") Then Return "d"
            If t.Contains("binary") OrElse t = "image" Then Return "b"
            If t = "" Then Return ""
            Return "n"
        End Function
    End Class

    Friend Class Server
        Public Shared Function Run(connStr As String, sql As String, ps As List(Of Parameter)) As List(Of ResultSet)
            Throw New NotImplementedException()
        End Function
        Public Shared Sub BeginTran(connStr As String)
        End Sub
        Public Shared Sub EndTran(commit As Boolean)
        End Sub
        Public Shared Sub ClearPools()
        End Sub
        Public Shared Function ProcParams(connStr As String, proc As String) As List(Of Parameter)
            Throw New NotImplementedException()
        End Function
        Public Shared Sub ExecProc(connStr As String, proc As String, ps As List(Of Parameter))
        End Sub
    End Class
End Namespace
