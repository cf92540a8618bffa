' Option Compare Text makes every string comparison and Like test in this file ignore case, which
' the version checks, login-mode test and session matching depend on. CreateDatabase connects to
' the server with no database selected and reads its version string. It checks sysadmin rights,
' drops any database of the same name, creates it, and then applies options through ALTER DATABASE
' or sp_dboption depending on the version flags. Failures after setup go to the SysError label,
' where SAFObject_Err chooses how to continue using the Erl line label. The properties expose
' connection state, and Attributes also reads and writes settings by enum or bare negative index.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.SAFServer
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Strings

Partial Public Class SAFSQLConnect
	Implements ISAFConnect

	''' <summary>
	''' Both inputs are trimmed first. An empty path becomes "(local)", and one trailing backslash
	''' is removed, so "SRV\INST\" becomes "SRV\INST". The first connection string names no
	''' database, so the checks below run against the server's default database.
	''' </summary>
	Public Function CreateDatabase(dataPath As String, dataName As String, Optional user As String = "", Optional userInfo As String = "", Optional ByVal databaseType As DBTypeEnum = DBTypeEnum.SAFServerDB) As Boolean

1:		gDBType = databaseType

2:		dataPath = Trim(dataPath)
3:		dataName = Trim(dataName)

4:		If dataPath = "" Then
5:			dataPath = "(local)"
6:		ElseIf Right(dataPath, 1) = "\" Then
7:			dataPath = Left(dataPath, Len(dataPath) - 1)
8:		End If
9:		connStr = Connection.setConnection(_appName, dataPath, "", user, userInfo)
		' Resume Next lets a failed first query be captured in errNumber and errDesc instead of
		' jumping to SysError.
		On Error Resume Next
		' This version string decides whether the sysadmin check runs; an Azure server skips it.
		Dim SQLVersion As String = SQLGetString("SELECT @@VERSION AS SQLVersion")
10:		Dim errNumber As Integer = Err.Number
11:		Dim errDesc As String = Err.Description
		On Error GoTo 0

12:		If errNumber Then
13:			If errNumber = 5 Then
14:				connStr = Connection.setIntegratedConnection(_appName, dataPath, "")
15:				Dim rec As IRecordset = NewRecordset("exec xp_loginconfig 'login mode'", 0, "")
16:				If rec.StrField("Config_Value") <> "Mixed" Then
17:					SQLExecute("exec xp_instance_regwrite 'HKEY_LOCAL_MACHINE', 'SOFTWARE\Microsoft\MSSQLServer\MSSQLServer', 'LoginMode', 'REG_DWORD', 2", "")
18:				End If
19:				rec.Close()
20:				rec = Nothing
				' With error handling reset, the Err.Raise below goes straight to the caller. Any
				' login-mode change already written to the registry stays in place even though
				' creation is reported as failed.
				On Error GoTo 0
21:				Err.Clear()
22:				Err.Source = "SAFServer"
23:				Err.Description = ErrMessage(SAFServerErrorEnum.serverCannotCreateDB)
24:				Err.Raise(SAFServerErrorEnum.serverCannotCreateDB)
25:				Return False
26:			Else
27:				Err.Clear()
28:				Err.Source = "SAFServer"
29:				Err.Description = errDesc
30:				Err.Raise(errNumber)
31:				Return False
32:			End If
33:		End If

34:		If Not SQLVersion Like "*SQL Azure*" Then
35:			Dim rec = NewRecordset("exec sp_helpsrvrolemember 'sysadmin'", 0, "")
36:			If Trim(user) = "" Then
37:				rec.Find("MemberName = '" & Replace(SQLGetString("SELECT SUser_SName() AS Name"), "'", "''") & "'")
38:			Else
39:				rec.Find("MemberName = '" & Replace(user, "'", "''") & "'")
40:			End If
41:			If rec.EOF Then
				' rec.EOF here means Find matched no sysadmin member named like the current login
				' or the given user. Quotes are doubled so the criteria stays quoted, for example
				' O'Neil becomes 'O''Neil'.
				On Error GoTo 0
				rec.Close()
42:				Err.Clear()
43:				Err.Source = "SAFServer"
44:				Err.Description = ErrMessage(SAFServerErrorEnum.serverUserNoDBOAuth)
45:				Err.Raise(SAFServerErrorEnum.serverUserNoDBOAuth)
46:				Return False
47:			End If
48:			rec.Close()
49:			rec = Nothing
50:		End If

		On Error Resume Next
51:		SQLExecute("DROP DATABASE [" & Replace(dataName, "]", "]]") & "]", "")
52:		If Err.Number Then
			' Only error 5 whose text says the database does not exist counts as harmless. Any
			' other failure, such as a database still in use, kills each sp_who session whose
			' dbname matches and then retries the drop.
			If Err.Number <> 5 OrElse Not Err.Description Like "*does not exist*" Then
53:				Dim rec As IRecordset = NewRecordset("exec sp_who", 0, "")
54:				With rec
55:					Do While Not .EOF
56:						If .StrField("dbname") = dataName Then
57:							SQLExecute("KILL " & .StrField("spid"), "")
58:						End If
59:						.MoveNext()
60:					Loop
61:				End With
62:				rec.Close()
63:				rec = Nothing
				' The retry runs under SysError, so a second failed drop goes to the handler
				' rather than being ignored.
				On Error GoTo SysError
64:				SQLExecute("DROP DATABASE [" & Replace(dataName, "]", "]]") & "]", "")
65:			End If
		End If

		' Closing brackets are doubled inside the bracketed name, so a]b becomes [a]]b].
		On Error GoTo SysError
66:		SQLExecute("CREATE DATABASE [" & Replace(dataName, "]", "]]") & "] COLLATE Estonian_CI_AS", "")
        ' The version tests run in order, and only the first match sets its flag. Flags are only
        ' ever set to True here, and _isSQL2000 is not touched, so its existing value drives the
        ' branches below.
        Dim sqlServerVersion As String = SQLGetString("SELECT @@VERSION AS SQLVersion")
67:     If sqlServerVersion Like "*SQL Server 2005*" Then
68:         _isSQL2005 = True
69:     ElseIf sqlServerVersion Like "*SQL Server 2008*" Then
70:         _isSQL2008 = True
71:     ElseIf sqlServerVersion Like "*SQL Server 2012*" Then
72:         _isSQL2012 = True
73:     ElseIf sqlServerVersion Like "*SQL Server 2014*" Then
74:         _isSQL2014 = True
75:     ElseIf sqlServerVersion Like "*SQL Server 2016*" Then
76:         _isSQL2016 = True
77:     ElseIf sqlServerVersion Like "*SQL Azure*" Then
78:         _isSQLAzure = True
79:     ElseIf sqlServerVersion Like "*vNext*" Then
80:         _isSQLvNext = True
81:     End If

82:     If _isSQLAzure Then
83:         SQLExecute("ALTER DATABASE [" & Replace(dataName, "]", "]]") & "] SET AUTO_SHRINK ON", "")
84:         SQLExecute("ALTER DATABASE [" & Replace(dataName, "]", "]]") & "] SET AUTO_CLOSE OFF", "")
85:         SQLExecute("ALTER DATABASE [" & Replace(dataName, "]", "]]") & "] SET ARITHABORT ON", "")
86:         SQLExecute("ALTER DATABASE [" & Replace(dataName, "]", "]]") & "] SET ALLOW_SNAPSHOT_ISOLATION ON", "")
87:         SQLExecute("ALTER DATABASE [" & Replace(dataName, "]", "]]") & "] SET READ_COMMITTED_SNAPSHOT ON", "")
88:         SQLExecute("ALTER DATABASE [" & Replace(dataName, "]", "]]") & "] SET RECURSIVE_TRIGGERS ON", "")

            ' The connection is switched to the new database before the roles are created, so they
            ' are made inside it.
            On Error GoTo SysError
89:         connStr = Connection.setConnection(_appName, dataPath, dataName, user, userInfo)
90:         SQLExecute("CREATE ROLE SAFUser", "")
91:         SQLExecute("GRANT CREATE TABLE TO SAFUser", "")
92:         SQLExecute("CREATE ROLE SAFPalk", "")
93:     Else
94:         If (Not _isSQL2000) AndAlso (Not _isSQL2005) AndAlso (Not _isSQL2008) Then
95:             SQLExecute("ALTER DATABASE [" & Replace(dataName, "]", "]]") & "] SET AUTO_SHRINK ON", "")
96:             SQLExecute("ALTER DATABASE [" & Replace(dataName, "]", "]]") & "] SET RECOVERY BULK_LOGGED", "")
97:             SQLExecute("ALTER DATABASE [" & Replace(dataName, "]", "]]") & "] SET AUTO_CLOSE OFF", "")
98:             SQLExecute("ALTER DATABASE [" & Replace(dataName, "]", "]]") & "] SET ARITHABORT ON", "")
99:         Else
100:            SQLExecute("exec sp_dboption '" & Replace(dataName, "'", "''") & "', 'trunc. log on chkpt.', 'TRUE'", "")
101:            SQLExecute("exec sp_dboption '" & Replace(dataName, "'", "''") & "', 'autoshrink', 'TRUE'", "")
102:            SQLExecute("exec sp_dboption '" & Replace(dataName, "'", "''") & "', 'select into/bulkcopy', 'TRUE'", "")
103:            SQLExecute("exec sp_dboption '" & Replace(dataName, "'", "''") & "', 'autoclose', 'FALSE'", "")
104:        End If

105:        If Not _isSQL2000 Then
106:            SQLExecute("ALTER DATABASE [" & Replace(dataName, "]", "]]") & "] SET ALLOW_SNAPSHOT_ISOLATION ON", "")
107:            SQLExecute("ALTER DATABASE [" & Replace(dataName, "]", "]]") & "] SET READ_COMMITTED_SNAPSHOT ON", "")
108:        End If

109:        connStr = Connection.setConnection(_appName, dataPath, dataName, user, userInfo)
            ' From here each failing statement is skipped. Max degree of parallelism is set to 1
            ' only when it is currently 0. Advanced options are turned on around that change and
            ' back off afterwards, with RECONFIGURE after each step.
            On Error Resume Next
110:        SQLExecute("exec sp_changedbowner 'sa'", "")
111:        SQLExecute("exec sp_configure 'nested triggers', '1'", "")
112:        If (Not _isSQL2000) AndAlso (Not _isSQL2005) AndAlso (Not _isSQL2008) Then
113:            SQLExecute("ALTER DATABASE [" & Replace(dataName, "]", "]]") & "] SET RECURSIVE_TRIGGERS ON", "")
114:        Else
115:            SQLExecute("exec sp_dboption '" & Replace(dataName, "'", "''") & "', 'recursive triggers', 'TRUE'", "")
116:        End If
117:        SQLExecute("exec sp_configure 'show advanced options', '1'", "")
118:        SQLExecute("RECONFIGURE", "")
119:        Dim rec As IRecordset = NewRecordset("exec sp_configure 'max degree of parallelism'", 0, "")
120:        If CInt(rec.FieldValue("config_value")) = 0 Then
121:            SQLExecute("exec sp_configure 'max degree of parallelism', '1'", "")
122:            SQLExecute("RECONFIGURE", "")
123:        End If
124:        rec.Close()
125:        SQLExecute("exec sp_configure 'show advanced options', '0'", "")
126:        SQLExecute("RECONFIGURE", "")

            ' Role creation runs under SysError again, so a failure here reaches the handler.
            On Error GoTo SysError
127:        SQLExecute("exec sp_addrole 'SAFUser'", "")
128:        SQLExecute("GRANT CREATE TABLE TO SAFUser", "")
129:        SQLExecute("exec sp_addrole 'SAFPalk'", "")
130:    End If

131:    _database = Nothing
132:    Return True

' SAFObject_Err receives the connection, the method name and the numeric label of the failing
' line. Resume retries that statement, ResumeNext continues after it, and any other answer breaks
' into the debugger and returns False.
SysError:
133:	Select Case SAFObject_Err(DataConn, "CreateDatabase", Erl())
			Case ErrorResumeEnum.Resume
134:			Resume
			Case ErrorResumeEnum.ResumeNext
135:			Resume Next
			Case Else
136:			Debugger.Break()
138:			Return False
		End Select
	End Function


	Public ReadOnly Property SAFUser() As ISAFUser Implements ISAFConnect.SAFUser
		Get
			Return _safUser
		End Get
	End Property


	Public Property Attributes(index As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
		Get
			' Any index not handled below returns 0.
			Attributes = 0
			Select Case index
				Case ISAFConnectAttributeEnum.connMachine
					' Server and database are joined with a backslash, so "SRV" and "Data" give
					' "SRV\Data".
					Attributes = _dataServer & "\" & _dataSource
				Case ISAFConnectAttributeEnum.connConnectionString
					' Windows authentication builds an SQLOLEDB string with SSPI. Otherwise the
					' string uses the SQL Server ODBC driver, with UID taken from _user and PWD
					' from _info.
					If _windowsAuthentication Then
						Attributes = "Provider=SQLOLEDB.1;SERVER=" & _dataServer & ";DATABASE=" & _dataSource & ";INTEGRATED SECURITY=SSPI"
					Else
						Attributes = "DRIVER={SQL Server};SERVER=" & _dataServer & ";DATABASE=" & _dataSource & ";UID=" & _user & ";PWD=" & _info
					End If
				Case ISAFConnectAttributeEnum.connLanguage
					Attributes = DefaultLang
				Case ISAFConnectAttributeEnum.connNestedTransactionCount
					Attributes = _nestedTransactionCount
				Case ISAFConnectAttributeEnum.connUserLinks
					' The dictionary is created on first read, so callers get a shared non-Nothing
					' instance they can add to.
					If _cachedLinks Is Nothing Then _cachedLinks = New Dictionary(Of String, Object)
					Return _cachedLinks
				Case ISAFConnectAttributeEnum.connCallback
					Attributes = _callback
				Case ISAFConnectAttributeEnum.SAFConnectAttributeDataBase
					Attributes = _dataSource
				' Negative numbers outside the enum return the stored fields directly.
				Case -3
					Attributes = _dataServer
				Case -4
					Attributes = _user
				Case -5
					Attributes = _info
				Case -6
					Attributes = "7"
			End Select
		End Get
		Set(pValue As Object)
			' Objects other than strings are accepted only for connCallback and are ignored for
			' any other index. Strings and plain values fall through to the second Select.
			If IsReference(pValue) AndAlso TypeOf pValue IsNot String Then
				Select Case index
					Case ISAFConnectAttributeEnum.connCallback
						_callback = CType(pValue, ISAFCallback)
				End Select
			Else
				Select Case index
					Case -23
						_errorLogFile = Convert.ToString(pValue)
					Case -24
						_errorLogContext = Convert.ToString(pValue)
					Case -25
						SAFSQLObjImpl.LogOpenObjects = CBool(pValue)
					Case ISAFConnectAttributeEnum.connRefreshCachedLink
						' Outside a transaction the cached object is requeried at once. Inside a
						' nested transaction, the key is only recorded in _needRefresh, and
						' repeated keys are added once.
						If _nestedTransactionCount = 0 Then
							If _cachedLinks IsNot Nothing AndAlso _cachedLinks.ContainsKey(Convert.ToString(pValue)) Then
								Dim connectedSAFObject As ISAFObject = CType(_cachedLinks(Convert.ToString(pValue)), ISAFObject)
								If connectedSAFObject IsNot Nothing Then connectedSAFObject.Requery(True, False, True)
							End If
						Else
							If _needRefresh Is Nothing Then _needRefresh = New Dictionary(Of String, Boolean)
							If Not _needRefresh.ContainsKey(Convert.ToString(pValue)) Then _needRefresh.Add(Convert.ToString(pValue), True)
						End If
					Case ISAFConnectAttributeEnum.connLanguage
						SQLGlobals.DefaultLang = pValue
				End Select
			End If
		End Set
	End Property

	Public Property Parent() As ISAFServer Implements ISAFConnect.Parent
		Get
			Return _parent
		End Get
		Set(pValue As ISAFServer)
			_parent = pValue
			' _parent is dereferenced here, so assigning Nothing fails. A valid server copies its
			' language into DefaultLang.
			DefaultLang = _parent.Attributes(SAFServerAttributeEnum.srvrLanguage)
		End Set
	End Property

	Public ReadOnly Property DBType() As DBTypeEnum Implements ISAFConnect.DBType
		Get
			Return gDBType
		End Get
	End Property

	Private ReadOnly Property ISAFConnect_UserID As Integer Implements ISAFConnect.UserID
		Get
			Return _userID
		End Get
	End Property

	Public ReadOnly Property UserID As Integer
		Get
			' The public property forwards to the private interface implementation, so both return
			' _userID.
			Return ISAFConnect_UserID
		End Get
	End Property

	Friend ReadOnly Property UserLinks As Dictionary(Of String, Object)
		Get
			' SAFOption is read once per open and again after ResetOptions, which clears _options.
			' Later changes to that table are not seen until then.
			Dim linkName As String

			' Keys are "Global@0@USERLINKS@" plus the trimmed, upper-cased name, so " crm "
			' becomes "Global@0@USERLINKS@CRM". Existing keys are kept, so the first row wins, and
			' the whole _options dictionary is returned, not only its links.
			If Not _userLinksRead Then
                Dim rec As IRecordset = NewRecordset("SELECT Name, OptValue FROM SAFOption WHERE Category = 'UserLinks'", 0, "")
                If Not rec.EOF Then
                    Do While Not rec.EOF
                        linkName = "Global@0@USERLINKS@" & UCase(Trim(rec.StrField("Name")))
                        If Not _options.ContainsKey(linkName) Then _options.Add(linkName, Trim(rec.StrField("OptValue")))
                        rec.MoveNext()
                    Loop
                End If
				rec.Close()
				_userLinksRead = True
			End If

			Return _options
		End Get
	End Property

	Friend ReadOnly Property DataBase() As Connection
		Get
			Return _database
		End Get
	End Property

    Friend ReadOnly Property StrucChange() As Boolean
        Get
            Return _strucChange
        End Get
    End Property

    Private ReadOnly Property DataConn() As Connection
		Get
			' This returns the same field as DataBase. It is passed to SAFObject_Err, and
			' CreateDatabase clears that field on success.
			Return _database
		End Get
	End Property


    Friend ReadOnly Property LogActive As Boolean
		Get
			Return _logActive
		End Get
	End Property

    Friend ReadOnly Property ConnectionStr As String
		Get
			Return _connectionStr
		End Get
	End Property

    Friend ReadOnly Property UseConnectionPooling As Boolean
		Get
			Return _useConnectionPooling
		End Get
	End Property

    Friend ReadOnly Property UseReferentialIntegrity As Boolean
		Get
			Return _useReferentialIntegrity
		End Get
	End Property

    Friend ReadOnly Property UseSequentialFind As Boolean
		Get
			Return _useSequentialFind
		End Get
	End Property

    Friend ReadOnly Property IsSQL2005 As Boolean
		Get
			' True for any server not flagged as 2000, that is 2005 or later.
			Return Not _isSQL2000
		End Get
	End Property

    Friend ReadOnly Property IsSQL2008 As Boolean
		Get
			' True unless flagged as 2000 or 2005, so a 2005 match in CreateDatabase makes this
			' False.
			If _isSQL2000 OrElse _isSQL2005 Then Return False
			Return True
		End Get
	End Property

    Friend ReadOnly Property IsSQLAzure As Boolean
		Get
			Return _isSQLAzure
		End Get
	End Property

End Class
