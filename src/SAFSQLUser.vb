' Manages SQL Server logins, database users, per-user schemas, role memberships and per-table DENY
' rights for application users, and keeps matching rows in the SAFUser and SAFURights tables. The
' class is exposed over COM through ISAFUser. SAFConnect must be set before any other member,
' because every query goes through _sqlConn. ConnectUser sets the current name and ID, which calls
' with an empty user name fall back to. Most operations branch three ways: older servers use
' system procedures, IsSQL2005 servers use CREATE/DROP LOGIN, USER and SCHEMA, and Azure SQL
' targets master or uses IS_ROLEMEMBER and ALTER ROLE. Option Compare Text makes the = and Select
' Case string tests case-insensitive, including the "sa" checks and the dispatch in Execute.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFSQLClient
Imports System.Runtime.InteropServices

''' <summary>
''' The AutoDual class interface and the ProgId let COM and late-bound clients create this class and
''' call its members by name.
''' </summary>
<ComVisible(True)> <ClassInterfaceAttribute(ClassInterfaceType.AutoDual)> <ProgId("SAFSQLConnect_NET.SAFSQLUser")> <Guid("9EA68C9B-FB44-419C-B950-63707891CE3D")> _
Public Class SAFSQLUser
Implements Mellaria.SAF.SAFTypeLibNET.ISAFUser
    ''' <summary>
    ''' Name of the connected user, set and trimmed by ConnectUser; methods given an empty user name
    ''' act on it.
    ''' </summary>
    Private _name As String = ""
    ''' <summary>
    ''' Lazily built SAFUser object for _name; User fills it on its first call with no name, and
    ''' ConnectUser does not reset it.
    ''' </summary>
    Private _user As ISAFObject
    ''' <summary>
    ''' ID of the SAFUser row for _name, looked up by ConnectUser; TableFilter and UserID use it
    ''' when given 0 or an empty name.
    ''' </summary>
    Private _userID As Integer
    ''' <summary>
    ''' Holds the same object as _sqlConn; the SAFConnect setter assigns both.
    ''' </summary>
    Private _safConnect As ISAFConnect
    Private _sqlConn As SAFSQLConnect
    Private _database As Connection
    Private _rec As IRecordset
    ''' <summary>
    ''' Cached output of sp_helpuser that IsEnabled searches; Enable, Disable, Delete and
    ''' ResetUserLists close it and set it to Nothing so the next IsEnabled reloads it.
    ''' </summary>
    Private _enabledUsers As IRecordset
    ''' <summary>
    ''' Cached SAFUser rows with IsQVUser set, loaded on the first IsQVUser call; only
    ''' ResetUserLists clears it.
    ''' </summary>
    Private _qvUsers As IRecordset


    ''' <summary>
    ''' Returns False at once for groups. Otherwise it creates the login, the database user and, on
    ''' newer servers, a schema named after the user, then adds roles, the SAFUser row and table
    ''' rights, and finally runs FixSAFPalk.
    ''' </summary>
    Public Function Add(ByVal pName As String, ByVal pPass As String, Optional ByVal pTableAccess As Object = Nothing, Optional ByVal pAdmin As Boolean = False, Optional ByVal pGroup As Boolean = False) As Boolean Implements ISAFUser.Add
        On Error GoTo L1:
        'Esta funcion crea una cuenta de ms sql server
        If pGroup Then Return False
        pName = Trim(pName)
        pPass = Trim(pPass)
        ' From here on errors are skipped and execution continues, so the L1 handler only covers
        ' the lines above; the Azure branch tests Err itself and is the only later path that
        ' returns False.
        On Error Resume Next
        If Trim(pName) = "" Then
            ' An empty name falls back to the login of the current connection, as returned by
            ' SUSER_SNAME().
            pName = SQLGetString("SELECT SUser_SName() AS Name")
        End If

        ' A backslash in the name, tested with a binary compare, marks a Windows account; such
        ' logins are created FROM WINDOWS and pPass is ignored.
        If Not InStr(1, pName, "\", CompareMethod.Binary) = 0 Then
            If _sqlConn.IsSQL2005 Then
                ' The login's default database is the connection's database attribute, and the new
                ' user's default schema is a schema of the same name that the user owns.
                SQLExecute("CREATE LOGIN [" & SqlName(pName) & "] FROM WINDOWS WITH DEFAULT_DATABASE = [" & CStr(_safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectAttributeDataBase)) & "], DEFAULT_LANGUAGE = [us_english] ")
                SQLExecute("CREATE USER [" & SqlName(pName) & "] FOR LOGIN [" & SqlName(pName) & "] WITH DEFAULT_SCHEMA = [" & SqlName(pName) & "]")
                SQLExecute("CREATE SCHEMA [" & SqlName(pName) & "] AUTHORIZATION [" & SqlName(pName) & "]")
            Else
                SQLExecute("exec sp_grantlogin '" & SqlText(pName) & "'")
                SQLExecute("exec sp_grantdbaccess '" & SqlText(pName) & "'")
            End If
        Else
            If _sqlConn.IsSQL2005 Then
                If _sqlConn.IsSQLAzure Then
                    ' On Azure the login must be created in master, so the statement is sent there
                    ' and DEFAULT_DATABASE is left out.
                    SQLExecute("CREATE LOGIN [" & SqlName(pName) & "] WITH PASSWORD = '" & SqlText(pPass) & "'", "master")
                    If Err.Number Then Return False
                Else
                    ' CHECK_EXPIRATION and CHECK_POLICY are turned off, so the given password is
                    ' accepted without the server's password policy.
                    SQLExecute("CREATE LOGIN [" & SqlName(pName) & "] WITH PASSWORD = '" & SqlText(pPass) & "', DEFAULT_DATABASE = [" & CStr(_safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectAttributeDataBase)) & "], DEFAULT_LANGUAGE = [us_english] , CHECK_EXPIRATION=OFF , CHECK_POLICY=OFF")
                End If

                SQLExecute("CREATE USER [" & SqlName(pName) & "] FOR LOGIN [" & SqlName(pName) & "] WITH DEFAULT_SCHEMA = [" & SqlName(pName) & "]")
                SQLExecute("CREATE SCHEMA [" & SqlName(pName) & "] AUTHORIZATION [" & SqlName(pName) & "]")
            Else
                ' An empty password is sent as NULL to sp_addlogin.
                SQLExecute("exec sp_addlogin '" & SqlText(pName) & "', " & If(Len(pPass) = 0, "NULL", "'" & SqlText(pPass) & "'") & ", '" & CStr(_safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectAttributeDataBase)) & "', 'us_english'")
                SQLExecute("exec sp_grantdbaccess '" & SqlText(pName) & "'")
            End If
        End If
        ' Every new account joins the SAFUser role. db_owner is added or dropped according to
        ' pAdmin.
        AddRoleMember("SAFUser", pName)
        If pAdmin Then
            AddRoleMember("db_owner", pName)
        Else
            DropRoleMember("db_owner", pName)
        End If
        ' The row is inserted only when no SAFUser row has this name, so repeated calls do not
        ' duplicate it.
        SQLExecute("if not exists (select * from SAFUser where Name = '" & SqlText(pName) & "')" & vbCrLf & "insert into SAFUser (Name) values ('" & SqlText(pName) & "')")

        ' Each dbo table is passed through the TableAccess setter with AccessTypePartialSpecial,
        ' which issues one REVOKE and/or DENY per table.
        Dim r As IRecordset = NewRecordset("SELECT Table_Name FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = 'dbo'")
        With r
            While Not .EOF
                Me.TableAccess(pName, .StrField("Table_Name")) = AccessTypeEnum.AccessTypePartialSpecial
                .MoveNext()
            End While
        End With
        r.Close()

        ' pTableAccess is read as the ID of a SAFUser row to copy; Nothing converts to 0 and skips
        ' the copy. For example, 7 copies Granted and every SAFURights row of user 7 onto the new
        ' user, whose ID is the highest SAFUser ID with this name.
        If CInt(pTableAccess) Then
            SQLExecute("UPDATE A SET Granted = B.Granted FROM SAFUser A, SAFUser B WHERE A.Name = '" & SqlText(pName) & "' AND B.ID = " & CStr(CInt(pTableAccess)))
            SQLExecute("INSERT INTO SAFURights (SYS_FLAGS, Category, ObjectName, FieldName, ObjectID, Granted, Denied, Auditing, FActive, FCondition, SAFVersion, IDSAFUser) SELECT SYS_FLAGS, Category, ObjectName, FieldName, ObjectID, Granted, Denied, Auditing, FActive, FCondition, SAFVersion,(SELECT Max(ID) FROM SAFUser WHERE Name = '" & SqlText(pName) & "') FROM SAFURights WHERE IDSAFUser = " & CStr(CInt(pTableAccess)))
        End If

        Dim p As ISAFParams
        p = _safConnect.Parent.newISAFParams()
        With p
            ParamsValue(p, "UserName") = pName
        End With
        ' FixSAFPalk receives only the UserName parameter.
        _safConnect.Execute("FixSAFPalk", p)
        Add = True
        Exit Function
L1:
        Add = False
    End Function

    ''' <summary>
    ''' Dispatches on the command name. The UserName parameter selects the user and falls back to
    ''' _name. Query commands return a Boolean; the Set and Enable commands leave the result unset.
    ''' </summary>
    Public Function Execute(ByVal pName As String, ByVal pParams As SAFParamsTypeLib.ISAFParams) As Object Implements ISAFUser.Execute
        Dim r As IRecordset

        Dim userName As String = Trim(CStr(ParamsValue(pParams, "UserName")))
        If userName = "" Then userName = _name

        Select Case pName
            ' A user counts as admin when it is in db_owner or, failing that, in the sysadmin
            ' server role.
            Case "IsAdmin"
                If Not IsRoleMember("db_owner", userName) Then
                    Execute = IsSrvRoleMember("sysadmin", userName)
                Else
                    Execute = True
                End If
            Case "IsSysAdmin"
                If _sqlConn.IsSQLAzure Then
                    ' On Azure SQL, a login listed in master's sys.sql_logins counts here when it
                    ' is a member of sysadmin.
                    r = NewRecordset("SELECT name FROM sys.sql_logins WHERE name = '" & SqlText(userName) & "' AND IS_SRVROLEMEMBER('sysadmin', name) = 1", , "master")
                    Execute = Not r.EOF
                    r.Close()
                Else
                    Execute = IsSrvRoleMember("sysadmin", userName)
                End If
            ' Users outside the SAFPalk role are checked again as IsAdmin with the same
            ' parameters, so admins count as SAFPalk too.
            Case "IsSAFPalk"
                If IsRoleMember("SAFPalk", userName) Then
                    Execute = True
                Else
                    Execute = Execute("IsAdmin", pParams)
                End If
            Case "SetAdmin"
                ' SetAdmin and SetSysAdmin both read the IsAdmin flag; SetSAFPalk reads IsSAFPalk
                ' instead.
                If CBool(ParamsValue(pParams, "IsAdmin")) Then
                    AddRoleMember("db_owner", userName)
                Else
                    DropRoleMember("db_owner", userName)
                End If
            Case "SetSysAdmin"
                If CBool(ParamsValue(pParams, "IsAdmin")) Then
                    AddSrvRoleMember("sysadmin", userName)
                Else
                    DropSrvRoleMember("sysadmin", userName)
                End If
            Case "SetSAFPalk"
                If CBool(ParamsValue(pParams, "IsSAFPalk")) Then
                    AddRoleMember("SAFPalk", userName)
                Else
                    DropRoleMember("SAFPalk", userName)
                End If

            Case "ChangePassword"
                On Error Resume Next
                ' Windows accounts report success without any change, because their password is
                ' not held by SQL Server.
                If Not InStr(1, userName, "\", CompareMethod.Binary) = 0 Then Return True '<--- Es un grupo
                ChangePassword(userName, ParamsValue(pParams, "Password"), ParamsValue(pParams, "OldPassword"))
                If Err.Number = 0 Then
                    Return True
                Else
                    ' On failure the error text is written back into the caller's parameters under
                    ' Error.
                    ParamsValue(pParams, "Error") = Err.Description
                    Return False
                End If

            ' sa always counts as enabled. On Azure each call queries master's sys.sql_logins.
            ' Elsewhere the cached sp_helpuser rows are rewound and searched by LoginName, and
            ' being at EOF after Find means no match.
            Case "IsEnabled"
                On Error Resume Next
                If Trim(userName) = "sa" Then Return True
                If _sqlConn.IsSQLAzure Then
                    r = NewRecordset("SELECT name FROM sys.sql_logins WHERE name = '" & SqlText(userName) & "'", , "master")
                    Execute = Not r.EOF
                    r.Close()
                Else
                    If _enabledUsers Is Nothing Then
                        _enabledUsers = NewRecordset("exec sp_helpuser")
                    End If
                    With _enabledUsers
                        .MoveFirst()
                        .Find("LoginName = '" & SqlText(userName) & "'")

                        ' An error from MoveFirst or Find, such as on an empty cache, reports the
                        ' user as not enabled.
                        If Err.Number Then
                            Return False
                        Else
                            Return Not .EOF
                        End If
                    End With
                End If

            Case "Enable"
                On Error Resume Next
                If userName <> "sa" Then
                    ' A login is created only when master has none with this name; sa is never
                    ' touched. Its password is random: Info or ChangePassword gives the user one.
                    Dim pass As String = Guid.NewGuid().ToString("N")
                    ' The login count comes from master..syslogins, so a login is only created
                    ' when none exists for the name.
                    r = NewRecordset("SELECT Count(*) AS LoginCount FROM master..syslogins WHERE name = '" & SqlText(userName) & "'")
                    If CInt(r.FieldValue("LoginCount")) = 0 Then
                        ' On older servers a Windows name gets no login here.
                        If Not InStr(1, userName, "\", CompareMethod.Binary) = 0 Then
                            If _sqlConn.IsSQL2005 Then
                                SQLExecute("CREATE LOGIN [" & SqlName(userName) & "] FROM WINDOWS WITH DEFAULT_DATABASE = [" & CStr(_safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectAttributeDataBase)) & "], DEFAULT_LANGUAGE = [us_english] ")
                            End If
                        Else
                            If _sqlConn.IsSQL2005 Then
                                SQLExecute("CREATE LOGIN [" & SqlName(userName) & "] WITH PASSWORD = '" & pass & "', DEFAULT_DATABASE = [" & CStr(_safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectAttributeDataBase)) & "], DEFAULT_LANGUAGE = [us_english] , CHECK_EXPIRATION = OFF , CHECK_POLICY = OFF")
                            Else
                                SQLExecute("exec sp_addlogin '" & SqlText(userName) & "', '" & pass & "', '" & CStr(_safConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectAttributeDataBase)) & "', 'us_english'")
                            End If
                        End If
                    End If

                    r.Close()
                    ' Auto_Fix links the database user to the login of the same name, and the
                    ' random password is used if sp_change_users_login has to create that login.
                    SQLExecute("exec sp_change_users_login '" & "Auto_Fix" & "', '" & SqlText(userName) & "', NULL, '" & pass & "'")
                End If

                ' Running Disable first removes any previous user and schema, so the CREATE USER
                ' and CREATE SCHEMA below do not clash with them. Errors are ignored throughout
                ' this branch.
                Execute("Disable", pParams)
                If _sqlConn.IsSQL2005 Then
                    SQLExecute("CREATE USER [" & SqlName(userName) & "] FOR LOGIN [" & SqlName(userName) & "] WITH DEFAULT_SCHEMA = [" & SqlName(userName) & "]")
                    SQLExecute("CREATE SCHEMA [" & SqlName(userName) & "] AUTHORIZATION [" & SqlName(userName) & "]")
                Else
                    SQLExecute("exec sp_grantdbaccess '" & SqlText(userName) & "'")
                End If
                AddRoleMember("SAFUser", userName)
                ' Logins in the sysadmin server role are also made db_owner of this database.
                If CBool(Execute("IsSysAdmin", pParams)) Then
                    AddRoleMember("db_owner", userName)
                End If
                ' Table rights are reset for every dbo table in the same way as in Add.
                r = NewRecordset("SELECT Table_Name FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = 'dbo'")
                With r
                    While Not .EOF
                        Me.TableAccess(userName, .StrField("Table_Name")) = AccessTypeEnum.AccessTypePartialSpecial
                        .MoveNext()
                    End While
                End With
                r.Close()
                ' The cache is closed and released, as in ResetUserLists.
                If Not _enabledUsers Is Nothing Then
                    _enabledUsers.Close()
                    _enabledUsers = Nothing
                End If
                ' The caller's whole parameter set is passed on to FixSAFPalk.
                _safConnect.Execute("FixSAFPalk", pParams)
            Case "Disable"
                On Error Resume Next
                If _sqlConn.IsSQL2005 Then
                    ' DROP SCHEMA fails while the schema still holds objects. In that case the
                    ' user tables named tmp% or thvvlog are dropped and the drop is tried again.
                    ' Any other objects keep the schema in place, and the errors that follow are
                    ' skipped.
                    SQLExecute("DROP SCHEMA [" & SqlName(userName) & "]")
                    If Err.Number Then
                        r = NewRecordset("SELECT B.name FROM sys.schemas A INNER JOIN sys.objects B ON A.schema_id = B.schema_id WHERE A.name = '" & SqlText(userName) & "' AND B.type_desc = 'USER_TABLE' AND (B.name LIKE 'tmp%' OR B.name = 'thvvlog')")
                        While Not r.EOF
                            SQLExecute("DROP TABLE [" & SqlName(userName) & "].[" & SqlName(r.StrField("Name")) & "]")
                            r.MoveNext()
                        End While
                        r.Close()
                        SQLExecute("DROP SCHEMA [" & SqlName(userName) & "]")
                    End If
                    SQLExecute("DROP USER [" & SqlName(userName) & "]")
                Else
                    ' Older servers have no per-user schema, so only database access is revoked.
                    SQLExecute("exec sp_revokedbaccess '" & SqlText(userName) & "'")
                End If

                If Not _enabledUsers Is Nothing Then
                    _enabledUsers.Close()
                    _enabledUsers = Nothing
                End If


            Case "IsQVUser"
                On Error Resume Next
                ' When the server's version attribute equals 9999, every user counts as a QV user.
                If CInt(_safConnect.Parent.Attributes(SAFServerAttributeEnum.SAFServerAttributeVersion)) = 9999 Then Return True
                If _qvUsers Is Nothing Then
                    _qvUsers = NewRecordset("SELECT Name, IsQVUser FROM SAFUser WHERE IsQVUser <> 0")
                End If
                With _qvUsers
                    .MoveFirst()
                    ' The search is by Name within the cached rows; an error or EOF returns False.
                    .Find("Name = '" & SqlText(userName) & "'")
                    If Err.Number Then
                        Return False
                    Else
                        Return Not .EOF
                    End If
                End With
            ' Closes both caches so that the next IsEnabled or IsQVUser call queries the server
            ' again.
            Case "ResetUserLists"
                If Not _qvUsers Is Nothing Then
                    _qvUsers.Close()
                    _qvUsers = Nothing
                End If
                If Not _enabledUsers Is Nothing Then
                    _enabledUsers.Close()
                    _enabledUsers = Nothing
                End If
        End Select

    End Function

    ''' <summary>
    ''' Setting a value changes the login's password without an old password, and an empty value
    ''' becomes NULL. Windows names are ignored.
    ''' </summary>
    Public WriteOnly Property Info(ByVal userName As String) As String Implements ISAFUser.Info
        Set(ByVal Value As String)
            If InStr(1, userName, "\", CompareMethod.Binary) = 0 Then
                ChangePassword(userName, Value)
            End If
        End Set
    End Property

    Public Property Groups(ByVal userName As String) As Object Implements ISAFUser.Groups
        Get

        End Get
        Set(ByVal Value As Object)

        End Set
    End Property


    Public ReadOnly Property Name() As String Implements ISAFUser.Name
        Get
            Name = _name
        End Get
    End Property

    ''' <summary>
    ''' The object passed in must also convert to SAFSQLConnect, since the same reference is stored
    ''' in _sqlConn and its DataBase is read at once.
    ''' </summary>
    Public WriteOnly Property SAFConnect() As ISAFConnect Implements ISAFUser.SAFConnect
        Set(ByVal Value As ISAFConnect)
            _safConnect = Value
            _sqlConn = Value
            _database = _sqlConn.DataBase
        End Set
    End Property

    ''' <summary>
    ''' Starts from every access bit and clears only the bits for which sp_helprotect lists an
    ''' object-level Deny on this table for this user. Grant rows add nothing. For example, Deny
    ''' rows for SELECT and UPDATE leave every bit except Select, Reference and Update. On an error
    ''' it returns the bits built so far.
    ''' </summary>
    Public Property TableAccess(ByVal pUserName As String, ByVal pTableName As String) As AccessTypeEnum Implements Mellaria.SAF.SAFTypeLibNET.ISAFUser.TableAccess
        Get
            On Error GoTo L0:
            Dim i As AccessTypeEnum

            'Todos los permisos
            i = AccessTypeEnum.AccessTypeSelect Or AccessTypeEnum.AccessTypeUpdate Or AccessTypeEnum.AccessTypeDelete Or AccessTypeEnum.AccessTypeInsert Or AccessTypeEnum.AccessTypeExecute Or AccessTypeEnum.AccessTypeReference Or AccessTypeEnum.AccessTypeDynamic Or AccessTypeEnum.AccessTypeBackup _
                Or AccessTypeEnum.AccessTypeCreate Or AccessTypeEnum.AccessTypeCreateObject Or AccessTypeEnum.AccessTypeCreateProcedure Or AccessTypeEnum.AccessTypeCreateTable Or AccessTypeEnum.AccessTypeCreateView _
                Or AccessTypeEnum.AccessTypeDBo Or AccessTypeEnum.AccessTypeDDL Or AccessTypeEnum.AccessTypeShowPlan Or AccessTypeEnum.AccessTypeStatistics Or AccessTypeEnum.AccessTypeViewDefinition

            If pUserName = "" Then pUserName = _name
            'Recuperamos todos los permisos denegados
            Dim p As IRecordset = NewRecordset("exec sp_helprotect '" & SqlText(pTableName) & "','" & SqlText(pUserName) & "',NULL,'o'")
            With p
                While Not .EOF
                    If Trim(.StrField("ProtectType")) = "Deny" Then
                        Select Case .StrField("Action")
                            Case "SELECT"
                                ' A denied SELECT clears Reference as well, matching the setter,
                                ' which treats the two as one pair.
                                i = i And Not (AccessTypeEnum.AccessTypeSelect Or AccessTypeEnum.AccessTypeReference)
                            Case "UPDATE"
                                i = i And Not AccessTypeEnum.AccessTypeUpdate
                            Case "INSERT"
                                i = i And Not AccessTypeEnum.AccessTypeInsert
                            Case "DELETE"
                                i = i And Not AccessTypeEnum.AccessTypeDelete
                        End Select
                    End If
                    .MoveNext()
                End While
            End With
            p.Close()
L0:
            Return i

        End Get
        Set(ByVal Value As AccessTypeEnum)
            ' s1 collects the rights to REVOKE and s2 the rights to DENY, so each of the four
            ' rights ends up in exactly one list.
            Dim s1 As String = ""
            Dim s2 As String = ""
            On Error GoTo L0
            If pUserName = "" Then pUserName = _name
            ' SELECT counts as allowed only when Select and Reference are both set. For example,
            ' Select|Reference|Insert gives REVOKE SELECT,INSERT and DENY UPDATE,DELETE, while
            ' Select without Reference denies SELECT.
            If (Value And (AccessTypeEnum.AccessTypeSelect Or AccessTypeEnum.AccessTypeReference)) = _
                (AccessTypeEnum.AccessTypeSelect Or AccessTypeEnum.AccessTypeReference) Then
                s1 = s1 & "SELECT,"
            Else
                s2 = s2 & "SELECT,"
            End If
            If Value And AccessTypeEnum.AccessTypeUpdate Then
                s1 = s1 & "UPDATE,"
            Else
                s2 = s2 & "UPDATE,"
            End If
            If Value And AccessTypeEnum.AccessTypeDelete Then
                s1 = s1 & "DELETE,"
            Else
                s2 = s2 & "DELETE,"
            End If
            If Value And AccessTypeEnum.AccessTypeInsert Then
                s1 = s1 & "INSERT,"
            Else
                s2 = s2 & "INSERT,"
            End If

            If Len(s1) > 0 Then
                ' Drops the trailing comma. Revoking removes any earlier deny, so an allowed right
                ' falls back to whatever the roles grant.
                s1 = Left(s1, Len(s1) - 1)
                SQLExecute("REVOKE " & s1 & " ON [" & SqlName(pTableName) & "] TO [" & SqlName(pUserName) & "]")
            End If

            If Len(s2) > 0 Then
                s2 = Left(s2, Len(s2) - 1)
                ' If the REVOKE above failed, the error handler jumps past this DENY.
                SQLExecute("DENY " & s2 & " ON [" & SqlName(pTableName) & "] TO [" & SqlName(pUserName) & "]")
            End If

L0:
        End Set
    End Property

    ''' <summary>
    ''' An option user ID of 0 means the connected user. Filters are stored per table type under
    ''' TABLE_FILTERS and are read through _sqlConn and written through _safConnect, which hold the
    ''' same object.
    ''' </summary>
    Public Property TableFilter(ByVal optionUserID As Integer, ByVal tableType As String) As String Implements ISAFUser.TableFilter
        Get
            Return _sqlConn.GetOption(If(optionUserID = 0, _userID, optionUserID), "TABLE_FILTERS", tableType, "", False)
        End Get
        Set(ByVal Value As String)
            _safConnect.SetOption(If(optionUserID = 0, _userID, optionUserID), "TABLE_FILTERS", tableType, Value, False)
        End Set
    End Property

    ''' <summary>
    ''' With no name, returns the cached object for _name, built and filtered on its first use. Any
    ''' other name gets a new object filtered by the trimmed name on each call.
    ''' </summary>
    Public ReadOnly Property User(Optional ByVal userName As String = "") As ISAFObject Implements ISAFUser.User
        Get
            If Len(userName) = 0 Then
                If _user Is Nothing Then
                    _user = _safConnect.Parent.NewObject("SAFUser")
                    _user.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeWhere) = "Name = '" & SqlText(Trim(_name)) & "'"
                    _user.Init()
                End If
                Return _user
            Else
                Dim o As ISAFObject
                o = _safConnect.Parent.NewObject("SAFUser")
                o.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeWhere) = "Name = '" & SqlText(Trim(userName)) & "'"
                o.Init()
                Return o
            End If
        End Get
    End Property

    Public ReadOnly Property UserID(Optional ByVal userName As String = "") As Integer Implements ISAFUser.UserID
        Get
            ' With no name, returns the ID found by ConnectUser; otherwise it queries SAFUser with
            ' the trimmed, upper-cased name.
            If Len(userName) = 0 Then
                Return _userID
            Else
                Return SQLGetInt("SELECT ID FROM SAFUser WHERE Name='" & SqlText(Trim(UCase(userName))) & "'")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Both sides are upper-cased, so the lookup ignores case. The name is stored trimmed, and the
    ''' result is True whether or not a row was found.
    ''' </summary>
    Public Function ConnectUser(ByVal userName As String) As Boolean Implements ISAFUser.ConnectUser
        _userID = SQLGetInt("SELECT ID FROM SAFUser WHERE UPPER(Name)='" & SqlText(UCase(Trim(userName))) & "'")
        _name = Trim(userName)
        ConnectUser = True
    End Function

    ''' <summary>
    ''' On Azure, IS_ROLEMEMBER is called without a user name for the connected user and with the
    ''' name for anyone else. Elsewhere the members listed by sp_helprolemember are searched by
    ''' MemberName.
    ''' </summary>
    Private Function IsRoleMember(ByVal role As String, ByVal username As String) As Boolean
        If _sqlConn.IsSQLAzure Then
            If username = _name Then
                Return SQLGetInt("SELECT IS_ROLEMEMBER('" & role & "')") <> 0
            Else
                Return SQLGetInt("SELECT IS_ROLEMEMBER('" & role & "', '" & SqlText(username) & "')") <> 0
            End If
        Else
            Dim r As IRecordset = NewRecordset("exec sp_helprolemember '" & role & "'")
            If r.Find("MemberName = '" & SqlText(username) & "'") Then IsRoleMember = True
            r.Close()
        End If
    End Function

    ''' <summary>
    ''' Same pattern as IsRoleMember, using server roles and sp_helpsrvrolemember.
    ''' </summary>
    Private Function IsSrvRoleMember(ByVal role As String, ByVal username As String) As Boolean
        If _sqlConn.IsSQLAzure Then
            If username = _name Then
                Return SQLGetInt("SELECT IS_SRVROLEMEMBER('" & role & "')") <> 0
            Else
                Return SQLGetInt("SELECT IS_SRVROLEMEMBER('" & role & "', '" & SqlText(username) & "')") <> 0
            End If
        Else
            Dim r As IRecordset = NewRecordset("exec sp_helpsrvrolemember '" & role & "'")
            If r.Find("MemberName = '" & SqlText(username) & "'") Then IsSrvRoleMember = True
            r.Close()
        End If
    End Function

    ''' <summary>
    ''' Azure uses ALTER ROLE with a bracketed name; other servers use sp_addrolemember with the
    ''' role first.
    ''' </summary>
    Private Sub AddRoleMember(ByVal role As String, ByVal username As String)
        If _sqlConn.IsSQLAzure Then
            SQLExecute("ALTER ROLE " & role & " ADD MEMBER [" & SqlName(username) & "]")
        Else
            SQLExecute("exec sp_addrolemember '" & role & "', '" & SqlText(username) & "'")
        End If
    End Sub

    Private Sub DropRoleMember(ByVal role As String, ByVal username As String)
        If _sqlConn.IsSQLAzure Then
            SQLExecute("ALTER ROLE " & role & " DROP MEMBER [" & SqlName(username) & "]")
        Else
            SQLExecute("exec sp_droprolemember '" & role & "', '" & SqlText(username) & "'")
        End If
    End Sub

    ''' <summary>
    ''' sp_addsrvrolemember takes the login first and the role second, the reverse of
    ''' sp_addrolemember.
    ''' </summary>
    Private Sub AddSrvRoleMember(ByVal role As String, ByVal username As String)
        If _sqlConn.IsSQLAzure Then
            SQLExecute("ALTER SERVER ROLE " & role & " ADD MEMBER [" & SqlName(username) & "]")
        Else
            SQLExecute("exec sp_addsrvrolemember '" & SqlText(username) & "', '" & role & "'")
        End If
    End Sub

    ''' <summary>
    ''' Argument order mirrors AddSrvRoleMember.
    ''' </summary>
    Private Sub DropSrvRoleMember(ByVal role As String, ByVal username As String)
        If _sqlConn.IsSQLAzure Then
            SQLExecute("ALTER SERVER ROLE " & role & " DROP MEMBER [" & SqlName(username) & "]")
        Else
            SQLExecute("exec sp_dropsrvrolemember '" & SqlText(username) & "', '" & role & "'")
        End If
    End Sub

    Private Sub ChangePassword(ByVal username As String, ByVal newpass As String, Optional ByVal oldpass As String = "")
        ' An empty password becomes the literal NULL, and any other value becomes a quoted string.
        ' For example, new "a'b" with no old password gives sp_password NULL, 'a''b', 'user'.
        newpass = IIf(newpass = "", "NULL", "'" & SqlText(newpass) & "'")
        oldpass = IIf(oldpass = "", "NULL", "'" & SqlText(oldpass) & "'")
        If _sqlConn.IsSQLAzure Then
            ' Without an old password, Azure sets the new one directly; with it, OLD_PASSWORD is
            ' sent as well.
            If oldpass = "NULL" Then
                SQLExecute("ALTER LOGIN [" & SqlName(username) & "] WITH PASSWORD = " & newpass)
            Else
                SQLExecute("ALTER LOGIN [" & SqlName(username) & "] WITH PASSWORD = " & newpass & " OLD_PASSWORD = " & oldpass)
            End If
        Else
            SQLExecute("exec sp_password " & oldpass & ", " & newpass & ", '" & SqlText(username) & "'")
        End If
    End Sub

    ''' <summary>
    ''' Errors are skipped throughout and True is always returned. The user, its schema and its
    ''' SAFUser row are removed, and the login is dropped only when it is mapped to no database but
    ''' the current one.
    ''' </summary>
    Public Function Delete(ByVal pName As String) As Boolean Implements ISAFUser.Delete
        Dim db As String
        Dim deleteLogin As Boolean = False
        On Error Resume Next
        db = SQLGetString("SELECT DB_NAME() AS N")
        'Eliminate the login only if no other databases are allowed for it 
        Dim rec As IRecordset = NewRecordset("exec sp_helplogins '" & SqlText(pName) & "'", 2)
        With rec
            If Not .EOF Then
                deleteLogin = True
                While Not .EOF
                    If .StrField("DBName") <> db Then
                        deleteLogin = False
                        Exit While
                    End If
                    .MoveNext()
                End While
            End If
        End With
        rec.Close()

        If _sqlConn.IsSQL2005 Then
            SQLExecute("DROP SCHEMA [" & SqlName(pName) & "]")
            SQLExecute("DROP USER [" & SqlName(pName) & "]")
        Else
            SQLExecute("exec sp_revokedbaccess '" & SqlText(pName) & "'")
        End If

        ' The SAFUser row is deleted even if the DROP statements above failed.
        SQLExecute("DELETE FROM SAFUser WHERE Name = '" & SqlText(Trim(pName)) & "'")

        If deleteLogin Then
            If _sqlConn.IsSQL2005 Then
                SQLExecute("DROP LOGIN [" & SqlName(pName) & "]")
            Else
                SQLExecute("exec sp_droplogin '" & SqlText(pName) & "'")
            End If
        End If
        ' The sp_helpuser cache is cleared so that IsEnabled sees the removal.
        If Not _enabledUsers Is Nothing Then
            _enabledUsers.Close()
            _enabledUsers = Nothing
        End If
        Return True
    End Function

#Region "Class Utilities"

    ''' <summary>
    ''' Passes straight through to the connection; the database argument lets callers aim a query at
    ''' master.
    ''' </summary>
    Private Function NewRecordset(ByVal sql As String, Optional ByVal level As Integer = 0, Optional ByVal database As String = "") As IRecordset
        Return _sqlConn.NewRecordset(sql, level, database)
    End Function

    Private Sub SQLExecute(ByVal sql As String, Optional ByVal database As String = "")
        _sqlConn.SQLExecute(sql, database)
    End Sub

    ''' <summary>
    ''' The scalar helpers query through the connection string of _sqlConn.
    ''' </summary>
    Private Function SQLGetInt(ByVal s As String) As Integer
        Return SQLFunctions.GetInt(_sqlConn.connStr, s)
    End Function

    Private Function SQLGetString(ByVal s As String) As String
        Return SQLFunctions.GetString(_sqlConn.connStr, s)
    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a '...' literal, for example O'Brien
    ''' becomes O''Brien.
    ''' </summary>
    Private Function SqlText(ByVal s As String) As String
        Return Replace(s, "'", "''")
    End Function

    ''' <summary>
    ''' Doubles closing brackets so the value can sit inside a [...] identifier, for example a]b
    ''' becomes a]]b.
    ''' </summary>
    Private Function SqlName(ByVal s As String) As String
        Return Replace(s, "]", "]]")
    End Function

#End Region

End Class
