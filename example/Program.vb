' The example host's start: creates a database, gives it the framework's tables and procedures,
' makes the machine's user known, opens the database as that user, shows what it reads back and
' closes it. The stand-in server keeps its files in the folder SAFSQL_DATA names.
Public Module Program

    Public Function Main(args As String()) As Integer
        Dim db = If(args.Length > 0, args(0), "SAFDemo")
        Dim host As New Host()
        Dim conn = host.Conn

        Console.WriteLine("create database " & db & ": " & NewDatabase(host, db))
        Console.WriteLine("open: " & conn.SAFInit("(local)\" & db))
        Console.WriteLine("user: " & conn.SAFUser.Name & " (ID " & conn.UserID & ")")
        Console.WriteLine("server: " & CStr(conn.Execute("DBVersion", Nothing)))
        Dim log = host.InitObject("SELECT Action, SAFType, Description FROM SAFLog", "", "", "", SAFRecordSetType.DBCustomRS)
        Do While Not log.EOF
            Console.WriteLine("log: " & CStr(log("Action")) & " " & CStr(log("SAFType")) & " " & CStr(log("Description")))
            log.Move(1)
        Loop
        Console.WriteLine("close: " & conn.SAFClose())
        Return 0
    End Function

    ''' <summary>Creates the database db with the framework's tables and procedures, and makes the
    ''' machine's user (integrated security) its first user.</summary>
    Public Function NewDatabase(host As Host, db As String) As Boolean
        Dim conn = host.Conn
        If Not conn.CreateDatabase("", db) Then Return False
        Dim p = host.newISAFParams()
        SAFServFunctions.ParamsValue(p, "FileName") = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SAFSchema.sql")
        conn.Execute("ExecuteSQLScript", p)
        conn.Execute("CreateStoredProcs", Nothing)
        Return conn.ExecuteSQL("INSERT INTO SAFUser (Name) VALUES (SUSER_SNAME())", SQLExecuteEnum.saBatchExecute)
    End Function

End Module
