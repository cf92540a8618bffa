' Stand-in for the framework's SQL Server client library (Mellaria.SAF.SAFSQLClient): connections,
' one shared transaction, plain statement helpers, options, stored procedure commands.
Namespace Mellaria.SAF.SAFSQLClient

    Public Enum TypeEnum
        adInteger = 3
        adCurrency = 6
        adDate = 7
        adDouble = 5
        adTinyInt = 16
        adNumeric = 131
        adUniqueIdentifier = 72
        adDBTimeStamp = 135
        adVarWChar = 202
        adLongVarWChar = 203
        adVarBinary = 204
        [Integer] = 3
        [String] = 202
        AnsiString = 200
        DateTime = 135
    End Enum

    Public Enum DirectionEnum
        seInput = 1
        seOutput = 2
        seInOut = 3
        seReturnValue = 4
    End Enum

    Public Class Connection
        Public Shared Function setConnection(appName As String, server As String, database As String, user As String, password As String) As String
            If user = "" OrElse user.Contains("\") Then Return setIntegratedConnection(appName, server, database)
            Return "Application Name=" & appName & ";Data Source=" & server & ";Initial Catalog=" & database & ";User ID=" & user & ";Password=" & password
        End Function

        Public Shared Function setIntegratedConnection(appName As String, server As String, database As String) As String
            Return "Application Name=" & appName & ";Data Source=" & server & ";Initial Catalog=" & database & ";Integrated Security=SSPI"
        End Function

        Public Shared Sub beginTran(connStr As String)
            Server.BeginTran(connStr)
        End Sub

        Public Shared Sub commitTran()
            Server.EndTran(True)
        End Sub

        Public Shared Sub rollbackTran()
            Server.EndTran(False)
        End Sub

        Public Shared Sub clearAllPools()
            Server.ClearPools()
        End Sub
    End Class

    Public Class SQLFunctions
        Public Shared Sub Execute(connStr As String, sql As String)
            Server.Run(connStr, sql, Nothing)
        End Sub

        Private Shared Function First(connStr As String, sql As String, Optional ps As List(Of Parameter) = Nothing) As Object
            For Each r In Server.Run(connStr, sql, ps)
                If r.Rows.Count > 0 AndAlso r.Cols.Count > 0 Then Return r.Rows(0)(0)
                If r.Cols.Count > 0 Then Return Nothing
            Next
            Return Nothing
        End Function

        Public Shared Function GetInt(connStr As String, sql As String) As Integer
            Dim v = First(connStr, sql)
            Return If(v Is Nothing OrElse IsDBNull(v), 0, CInt(v))
        End Function

        Public Shared Function GetString(connStr As String, sql As String) As String
            Dim v = First(connStr, sql)
            Return If(v Is Nothing OrElse IsDBNull(v), "", CStr(v))
        End Function

        ' Options: a row of the user when there is one (unless userID is 0), else the global row (IDSAFUser NULL).
        Private Shared Function ReadOpt(table As String, connStr As String, userID As Integer, category As String, name As String, defValue As Object, userOnly As Boolean) As Object
            Dim ps As New List(Of Parameter) From {New Parameter("@c", category), New Parameter("@n", name), New Parameter("@u", userID)}
            Dim sql = "SELECT OptValue FROM " & table & " WHERE Category=@c AND Name=@n AND "
            Dim v As Object = Nothing
            If userID <> 0 Then v = First(connStr, sql & "IDSAFUser=@u", ps)
            If v Is Nothing AndAlso Not (userOnly AndAlso userID <> 0) Then v = First(connStr, sql & "IDSAFUser IS NULL", ps)
            If v Is Nothing OrElse IsDBNull(v) Then Return defValue
            If defValue Is Nothing OrElse TypeOf defValue Is String Then Return CStr(v)
            Try
                Return Convert.ChangeType(v, defValue.GetType(), Globalization.CultureInfo.InvariantCulture)
            Catch
                Return CStr(v)
            End Try
        End Function

        Private Shared Sub WriteOpt(table As String, connStr As String, userID As Integer, category As String, name As String, value As Object)
            Dim u = If(userID = 0, "IDSAFUser IS NULL", "IDSAFUser=@u")
            Dim s = If(value Is Nothing OrElse IsDBNull(value), "", Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
            Dim ps As New List(Of Parameter) From {New Parameter("@c", category), New Parameter("@n", name), New Parameter("@u", If(userID = 0, CObj(DBNull.Value), userID)), New Parameter("@v", s)}
            Server.Run(connStr, "DELETE FROM " & table & " WHERE Category=@c AND Name=@n AND " & u & "; INSERT INTO " & table & " (IDSAFUser, Category, Name, OptValue) VALUES (@u, @c, @n, @v)", ps)
        End Sub

        Public Shared Function ReadOption(connStr As String, userID As Integer, category As String, name As String, Optional defValue As Object = "", Optional userOnly As Boolean = False) As Object
            Return ReadOpt("SAFOption", connStr, userID, category, name, defValue, userOnly)
        End Function

        Public Shared Function WriteOption(connStr As String, userID As Integer, category As String, name As String, value As Object, Optional userOnly As Boolean = False) As Boolean
            WriteOpt("SAFOption", connStr, userID, category, name, value)
            Return True
        End Function

        Public Shared Function ReadUserOption(connStr As String, userID As Integer, category As String, name As String, Optional defValue As Object = "", Optional userOnly As Boolean = False) As Object
            Return ReadOpt("SAFUserOption", connStr, userID, category, name, defValue, userOnly)
        End Function

        Public Shared Function WriteUserOption(connStr As String, userID As Integer, category As String, name As String, value As Object, Optional userOnly As Boolean = False) As Boolean
            WriteOpt("SAFUserOption", connStr, userID, category, name, value)
            Return True
        End Function
    End Class

    Public Class Parameter
        Public Property Name As String
        Public Property Type As TypeEnum
        Public Property Size As Integer
        Public Property Value As Object
        Public Property Direction As DirectionEnum = DirectionEnum.seInput

        Public Sub New()
        End Sub

        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub

        ' The value as the client sends it: converted to the parameter's Type, or the conversion's error.
        Friend Function Typed() As Object
            Dim t As Type = Nothing
            Select Case Type
                Case TypeEnum.adInteger : t = GetType(Integer)
                Case TypeEnum.adTinyInt : t = GetType(Byte)
                Case TypeEnum.adDouble : t = GetType(Double)
                Case TypeEnum.adCurrency, TypeEnum.adNumeric : t = GetType(Decimal)
                Case TypeEnum.adDate, TypeEnum.adDBTimeStamp : t = GetType(Date)
                Case TypeEnum.adVarWChar, TypeEnum.adLongVarWChar, TypeEnum.AnsiString : t = GetType(String)
            End Select
            If t Is Nothing OrElse Value Is Nothing OrElse IsDBNull(Value) OrElse t.IsInstanceOfType(Value) Then Return Value
            Try
                Return Convert.ChangeType(Value, t)
            Catch e As Exception
                Throw New InvalidCastException("Failed to convert parameter value from a " & Value.GetType().Name & " to a " & t.Name & ".", e)
            End Try
        End Function
    End Class

    ' A stored procedure call (procName) or, with procName "", parameterised ad-hoc SQL (ExecuteSQL).
    Public Class Command
        Private ReadOnly _conn As String
        Private ReadOnly _proc As String
        Private ReadOnly _params As New List(Of Parameter)

        Public Sub New(connStr As String, procName As String)
            _conn = connStr
            _proc = procName
        End Sub

        Public Sub DeriveParameters()
            _params.Clear()
            For Each p In Server.ProcParams(_conn, _proc)
                _params.Add(p)
            Next
        End Sub

        Public Function ParameterByOrdinal(i As Integer) As Parameter
            Return _params(i)
        End Function

        Public Sub AddParameter(p As Parameter)
            If p IsNot Nothing Then _params.Add(p)
        End Sub

        Public Sub AddParameter(name As String, type As TypeEnum, value As Object)
            _params.Add(New Parameter(name, value) With {.Type = type})
        End Sub

        Public Sub AddParameter(name As String, type As TypeEnum, size As Integer, value As Object)
            _params.Add(New Parameter(name, value) With {.Type = type, .Size = size})
        End Sub

        Public Sub Execute()
            Server.ExecProc(_conn, _proc, _params)
        End Sub

        Public Sub ExecuteSQL(sql As String)
            Server.Run(_conn, sql, _params)
        End Sub

        Public Sub Close()
            _params.Clear()
        End Sub
    End Class

End Namespace
