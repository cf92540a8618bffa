' Opens and closes one session against a SQL Server database. Option Compare Text makes every Like
' and InStr test below case-insensitive, which the version and error-message matching rely on.
' SAFInit splits the data source into server and database, builds the connection strings, probes
' the server, connects the SAF user and loads that user's database options into fields. It also
' applies session settings and refuses the open on a structure change or another user's database
' lock. SAFClose flushes buffered SQL, removes this user's locks, closes cached recordsets and
' drops the collections SAFInit created, so SAFInit must have succeeded first. Failures surface as
' raised Err objects with source "SAFServer"; the method's False return is not reached after a
' raise.
Option Compare Text

Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFServerFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

<ClassInterface(ClassInterfaceType.None), Guid("F7A0F409-EA36-4366-BEF3-F63053CB7339"), ComVisible(True), ProgId("SAFSQLConnect_NET.SAFSQLConnect")>
Partial Public Class SAFSQLConnect
    Implements ISAFConnect

    ''' <summary>
    ''' Built by Connection.setConnection in SAFInit and kept apart from _connectionStr, which holds
    ''' the OLE DB form of the same target.
    ''' </summary>
    Friend connStr As String
    Private _database As Connection

    Private _dataServer As String = ""
    Private _dataSource As String = ""
    Private _connectionStr As String = ""
    Private _useConnectionPooling As Boolean
    Private _useReferentialIntegrity As Boolean
    Private _useSequentialFind As Boolean
    Private _rec As IRecordset
    Private _safUserTable As IRecordset
    Private _fieldInfo As IRecordset
    Private _language As IRecordset
    Private _appName As String = "SAF"
    Private _logger As Command
    Private _parent As ISAFServer
    Private _safUser As ISAFUser
    Private _nestedTransactionCount As Integer = 0
    Private _userID As Integer
    ''' <summary>
    ''' True from the start of SAFInit until the user has been connected, and reset to False on
    ''' every exit through the error handler.
    ''' </summary>
    Private _initActive As Boolean = False
    Private _exclusiveOpen As Boolean 'True, if SAF must open database in exclusive mode
    Private _user As String = ""
    Private _info As String = ""
    Private _windowsAuthentication As Boolean
    ''' <summary>
    ''' Unlike the other caches, this one is created in the constructor rather than in SAFInit, and
    ''' SAFClose sets it to Nothing.
    ''' </summary>
    Private _cachedLinks As Dictionary(Of String, Object)
    Private _userLinksRead As Boolean
    Private _needRefresh As Dictionary(Of String, Boolean)
    Private _callback As ISAFCallback
    Private _strucChange As Boolean
    Private _rSetCache As Dictionary(Of String, IRecordset)
    Private _rSetUpdates As Dictionary(Of String, Boolean)
    Private _rSetExclude As Dictionary(Of String, Boolean)
    Private _rSetLastUpdate As Dictionary(Of String, Date)
    Private _rSetTransaction As Dictionary(Of String, SAFSQLObjImpl)
    Private _linkOBName As Dictionary(Of String, String)
    Private _cachedISAFObject As Dictionary(Of String, ISAFObject)
    Private _cachedISAFFields As Dictionary(Of String, ISAFFields)
    ''' <summary>
    ''' Set to "NONE" by SAFInit; the two fields below come from the RecordCacheMax (default 500)
    ''' and CacheRefresh (default 10) options.
    ''' </summary>
    Private _rSetCType As String = ""
    Private _rSetMax As Integer
    Private _updInterval As Integer
    Private _options As Dictionary(Of String, Object)
    Private _rights As Dictionary(Of String, Rights)
    Private _sqlBuffer As String = ""
    Private _errorLogFile As String = ""
    Private _errorLogContext As String = ""
    ''' <summary>
    ''' SAFInit sets at most one of the 2000 to Azure flags, because its version tests form a single
    ''' ElseIf chain where the first match wins.
    ''' </summary>
    Private _isSQL2000 As Boolean
    Private _isSQL2005 As Boolean
    Private _isSQL2008 As Boolean
    Private _isSQL2012 As Boolean
    Private _isSQL2014 As Boolean
    Private _isSQL2016 As Boolean
    Private _isSQLAzure As Boolean
    Private _isSQLvNext As Boolean
    Private _asynchronous As Boolean
    Private _useSerializableTransactions As Boolean
    Private _logSAFType As String = ""
    Private _logActive As Boolean
    Private _balanceMode As String = "Default"
    Private _logInfo() As LogInfoType

    Private Const MaxSQLLen As Integer = 8192 'buffer stop sending to SQL Server when length is over this value

    ''' <summary>
    ''' Defaults the language to American English before any session exists.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DefaultLang = SAFLanguageEnum.AmericanEnglish
        _cachedLinks = New Dictionary(Of String, Object)
    End Sub

    ''' <summary>
    ''' Runs the open sequence in a fixed order: the first queries, in order, check the version, the
    ''' compatibility level and exclusive access. User lookup, option loading, session settings,
    ''' structure and lock checks and the open log entry follow. Any unexpected error jumps to
    ''' SysError, which converts it into one of three SAFServer errors.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Public Function SAFInit(ByVal dataSource As String, Optional ByVal user As String = "", Optional ByVal info As String = "", Optional ByVal exclusiveOpen As Boolean = False, Optional ByVal databaseType As DBTypeEnum = DBTypeEnum.SQLServer) As Boolean
        'Initialize recordset object and connection to database
        On Error GoTo SysError
        Dim ERR_Description As String
        _initActive = True
        _exclusiveOpen = exclusiveOpen
        _info = info
        _user = user
        ' Stored globally before any query runs.
        gDBType = databaseType


        ' Option and rights keys are matched case-insensitively; the other dictionaries use the
        ' default ordinal, case-sensitive comparer.
        _options = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        _userLinksRead = False
        _rights = New Dictionary(Of String, Rights)(StringComparer.OrdinalIgnoreCase)
        _rSetCache = New Dictionary(Of String, IRecordset)

        _rSetUpdates = New Dictionary(Of String, Boolean)
        _rSetExclude = New Dictionary(Of String, Boolean)
        _rSetLastUpdate = New Dictionary(Of String, Date)
        _rSetTransaction = New Dictionary(Of String, SAFSQLObjImpl)
        _linkOBName = New Dictionary(Of String, String)
        _cachedISAFObject = New Dictionary(Of String, ISAFObject)
        _cachedISAFFields = New Dictionary(Of String, ISAFFields)


        'Get server and database, in case client provides them
        If Trim(dataSource) = "" Then
            ' On Error GoTo 0 is needed before each deliberate Err.Raise, so that it reaches the
            ' caller instead of being caught by SysError and rewritten.
            On Error GoTo 0
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = ErrMessage(SAFServerErrorEnum.SAFServer_WrongDB)
            Err.Raise(SAFServerErrorEnum.SAFServer_WrongDB)
            Return False
        End If

        ' Splits at the last backslash: "SRV\INST\Sales" gives server "SRV\INST" and database
        ' "Sales". A plain "Sales" leaves the server empty, which the next step turns into
        ' "(local)".
        If InStr(dataSource, "\") Then
            _dataServer = Trim(Left(dataSource, InStrRev(dataSource, "\") - 1))
            _dataSource = Trim(Mid(dataSource, InStrRev(dataSource, "\") + 1))
        Else
            _dataSource = Trim(dataSource)
        End If

        If _dataServer = "" Then _dataServer = "(local)"

        connStr = Connection.setConnection(_appName, _dataServer, _dataSource, user, info)

        _connectionStr = "PROVIDER=SQLOLEDB; APPLICATION NAME=" & _appName & "; DATA SOURCE=" & _dataServer & "; DATABASE=" & _dataSource

        ' A blank user or a domain-style name such as "DOMAIN\jdoe" selects integrated security;
        ' any other name is sent as a SQL login with info as its password.
        If Trim(user) = "" OrElse InStr(1, user, "\") > 0 Then
            _connectionStr &= "; INTEGRATED SECURITY=SSPI"
            _windowsAuthentication = True
        Else
            _connectionStr &= "; USER ID=" & user & "; PASSWORD=" & info
        End If

        ' An OLE DB Services value of -1 keeps all provider services enabled, including session
        ' pooling.
        _connectionStr &= "; OLE DB Services= -1"
        _connectionStr &= "; CURRENT LANGUAGE=us_english" 'Set SQL Server message language to us_english

        _connectionStr &= "; Use Encryption For Data=True"

        On Error GoTo SysError
        ' Under Windows authentication the login name is taken from the server, so ConnectUser
        ' below looks up the real account. This is also the first round trip, so a failed
        ' connection lands in SysError here.
        If Trim(user) = "" OrElse InStr(1, user, "\") > 0 Then
            _user = SQLGetString("SELECT SUser_SName() AS Name")
        End If

        Dim sqlVer = SQLGetString("SELECT @@VERSION AS SQLVersion")
        ' Version 7.0 and 6.5 servers are rejected with the ODBC_Version text, but under the
        ' General_data_access_error number.
        If sqlVer Like "*7.00.*" OrElse sqlVer Like "*6.50.*" Then
            On Error GoTo 0
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = ErrMessage(SAFServerErrorEnum.ODBC_Version)
            Err.Raise(SAFServerErrorEnum.General_data_access_error)
            Return False
        Else
            If sqlVer Like "*SQL Server 2000*" OrElse sqlVer Like "*SQL Server  2000*" Then
                _isSQL2000 = True
            ElseIf sqlVer Like "*SQL Server 2005*" Then
                _isSQL2005 = True
            ElseIf sqlVer Like "*SQL Server 2008*" Then
                _isSQL2008 = True
            ElseIf sqlVer Like "*SQL Server 2012*" Then
                _isSQL2012 = True
            ElseIf sqlVer Like "*SQL Server 2014*" Then
                _isSQL2014 = True
            ElseIf sqlVer Like "*SQL Server 2016*" Then
                _isSQL2016 = True
            ElseIf sqlVer Like "*SQL Azure*" Then
                _isSQLAzure = True
            End If
        End If

        If Not _isSQL2000 Then
            'not SQL Server 2000
            On Error Resume Next
            ' Databases below compatibility level 90 are raised to 90. Resume Next means a failure
            ' of either statement does not stop the open.
            Dim lvl = SQLGetInt("SELECT COMPATIBILITY_LEVEL FROM sys.databases WHERE name = '" & Replace(_dataSource, "'", "''") & "'")
            If lvl < 90 Then SQLExecute("exec sp_dbcmptlevel '" & Replace(_dataSource, "'", "''") & "', 90", "")
            On Error GoTo SysError
        End If

        'Verify if we can open the database in exclusive mode
        If _exclusiveOpen Then
            ' Only checked when the caller asked for exclusive mode; a False answer aborts with
            ' SAFServer_ExclusiveOpen.
            If Execute("ExclusiveOpenPossible", Nothing) = False Then
                On Error GoTo 0
                Err.Clear()
                'requested exclusive open is not possible
                Err.Source = "SAFServer"
                Err.Description = ErrMessage(SAFServerErrorEnum.SAFServer_ExclusiveOpen)
                Err.Raise(SAFServerErrorEnum.SAFServer_ExclusiveOpen)
                Return False
            End If
        End If

        ' Held True while the user is connected, then replaced by the user's
        ' UseReferentialIntegrity option (default 1).
        _useReferentialIntegrity = True

        ' The user object gets a back-reference to this connection before ConnectUser runs; a
        ' resulting UserID of 0 means the name is unknown.
        _safUser = New SAFSQLUser()
        _safUser.SAFConnect = Me
        _safUser.ConnectUser(_user)
        _userID = _safUser.UserID
        _initActive = False

        If _userID = 0 Then
            'Non existing user
            On Error GoTo 0
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = Trim(_user) & ": " & ErrMessage(SAFServerErrorEnum.SAFServer_WrongUser)
            Err.Raise(SAFServerErrorEnum.SAFServer_WrongUser)
            Return False
        End If

        _useReferentialIntegrity = GetOption(_userID, "Database", "UseReferentialIntegrity", 1, False)

        If Not _isSQL2000 Then
            ' In sys.databases a snapshot_isolation_state of 1 is ON and 3 is in transition to ON;
            ' either enables serializable transactions. On SQL Server 2000 the setting comes from
            ' a user option instead.
            Dim iso = SQLGetInt("SELECT snapshot_isolation_state FROM sys.databases WHERE name = '" & Replace(_dataSource, "'", "''") & "'")
            If iso = 1 OrElse iso = 3 Then _useSerializableTransactions = True
        Else
            _useSerializableTransactions = GetOption(_userID, "Database", "UseSerializableTransactions", 0, False)
        End If

        _useConnectionPooling = GetOption(_userID, "Database", "UseConnectionPooling", 0, False)
        _useSequentialFind = GetOption(_userID, "Database", "UseSequentialFind", 1, False)

        _rSetCType = "NONE"
        _rSetMax = GetOption(_userID, "Database", "RecordCacheMax", 500, False)
        _updInterval = GetOption(_userID, "Database", "CacheRefresh", 10, False)
        _asynchronous = GetOption(_userID, "Database", "AsyncFetch", 0, False)

        ' SET LOCK_TIMEOUT takes milliseconds, so the default 300000 waits five minutes for a
        ' lock. NOCOUNT ON suppresses row-count messages for later statements.
        SQLExecute("SET LOCK_TIMEOUT " & CInt(GetOption(_userID, "Database", "LockTimeout", 300000, False)), "")
        SQLExecute("SET NOCOUNT ON", "")

        ' Read for user 0 and stored as an OLE Automation day number; Fix drops any time part.
        ' With the default 0, a parent reporting any later modification date blocks the open.
        Dim lastSDate As Date = Date.FromOADate(Fix(GetOption(0, "Database", "LastStrucChange", 0, False)))

        _initActive = False
        ' Only checked when a parent server object is set; its structure date must not be later
        ' than the stored day number.
        If _parent IsNot Nothing AndAlso _parent.StructureModificationDate > lastSDate Then
            On Error GoTo 0
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = ErrMessage(SAFServerErrorEnum.SAFServer_StrucUpdate)
            Err.Raise(SAFServerErrorEnum.SAFServer_StrucUpdate)
            Return False
        End If

        ' The returned ID is used as a Boolean: any Database lock held by another user blocks the
        ' open, while this user's own lock does not.
        If SQLGetInt("SELECT TOP 1 ID FROM SAFLocks WHERE IDSAFUser <> " & _
                      _userID & " AND SAFType = 'Database'") Then
            On Error GoTo 0
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = ErrMessage(SAFServerErrorEnum.DatabaseLock)
            Err.Raise(SAFServerErrorEnum.DatabaseLock)
            Return False
        End If

        ' The version date is logged as a whole OLE Automation day number, with Fix dropping the
        ' time part.
        WriteLog(LogActionEnum.Open, _dataSource, 0, _appName & " version: " & GetVerInfo(), "", Fix(GetVerDate.ToOADate()))
        Return True

SysError:
        ' Number and text are copied first because Err.Clear and the new Raise overwrite them.
        Dim errNumber As Integer = Err.Number
        ERR_Description = Err.Description

        _initActive = False
        ' Error 5 is mapped by message text: "Login failed for user" gives SAFServer_WrongUser.
        ' Server not found, cannot open database or timeout give SAFServer_WrongDB. Anything else
        ' is re-raised as SAF_CANTCONNECT with "Error connecting database: " prefixed.
        If errNumber = 5 AndAlso (ERR_Description Like "*login failed for user*") Then
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = Trim(_user) & ": " & ErrMessage(SAFServerErrorEnum.SAFServer_WrongUser)
            Err.Raise(SAFServerErrorEnum.SAFServer_WrongUser)
            Return False
        ElseIf errNumber = 5 AndAlso (ERR_Description Like "*Server was not found*" OrElse _
                              ERR_Description Like "*Cannot open database*" OrElse _
                              ERR_Description Like "*timeout expired*") Then
            Err.Clear()
            Err.Source = "SAFServer"
            Err.Description = ErrMessage(SAFServerErrorEnum.SAFServer_WrongDB)
            Err.Raise(SAFServerErrorEnum.SAFServer_WrongDB)
            Return False
        Else
            If errNumber <> 0 Then
                ERR_Description = Err.Description
                Err.Clear()
                Err.Source = "SAFServer"
                Err.Description = "Error connecting database: " & ERR_Description
                Err.Raise(SAFServerErrorEnum.SAF_CANTCONNECT)
                Return False
            End If
        End If
        ' Reached only when the handler is entered with no error number set.
        Return False

    End Function

    ''' <summary>
    ''' SQLBufferCommit is the one step guarded by SysError; every later cleanup step runs under
    ''' Resume Next, so a failing close or Clear does not stop the rest of the teardown.
    ''' </summary>
    Public Function SAFClose() As Boolean
        On Error GoTo SysError

        SQLBufferCommit()

        On Error Resume Next

        'Delete all locks with SAFType <> 'Database'
        '(type 'Database' will be deleted by the calling dll after privilege's verification)
        SQLExecute("DELETE FROM SAFLocks WHERE IDSAFUser = " & _userID & " AND SAFType <> 'Database'", "")

        ' The close entry carries the same version text and day number as the open entry written
        ' by SAFInit.
        WriteLog(LogActionEnum.Close, "", 0, _appName & " version: " & GetVerInfo(), "", Fix(GetVerDate.ToOADate()))

        If _safUserTable IsNot Nothing Then
            _safUserTable.Close()
            _safUserTable = Nothing
        End If

        If _fieldInfo IsNot Nothing Then
            _fieldInfo.Close()
            _fieldInfo = Nothing
        End If

        If _language IsNot Nothing Then
            _language.Close()
            _language = Nothing
        End If

        If _rec IsNot Nothing Then
            _rec.Close()
            _rec = Nothing
        End If

        _cachedLinks = Nothing
        _needRefresh = Nothing

        If _options IsNot Nothing Then
            _options.Clear()
            _options = Nothing
        End If

        If _rights IsNot Nothing Then
            _rights.Clear()
            _rights = Nothing
        End If

        ' Cached recordsets are closed before the dictionary reference is dropped, so none stay
        ' open behind it.
        CloseRSetCache()
        _rSetCache = Nothing

        _rSetUpdates.Clear()
        _rSetUpdates = Nothing

        _rSetExclude.Clear()
        _rSetExclude = Nothing

        _rSetLastUpdate.Clear()
        _rSetLastUpdate = Nothing

        _rSetTransaction.Clear()
        _rSetTransaction = Nothing

        _linkOBName.Clear()
        _linkOBName = Nothing

        _cachedISAFObject.Clear()
        _cachedISAFObject = Nothing

        _cachedISAFFields.Clear()
        _cachedISAFFields = Nothing

        _logger = Nothing
        _initActive = False
        _database = Nothing
        _safUser = Nothing
        _callback = Nothing

        ' Pools are cleared last, after every object that might still use a connection has been
        ' released.
        Connection.clearAllPools()

        Return True

SysError:

        ' SAFObject_Err decides how to continue: Resume retries the failed statement, ResumeNext
        ' skips it, and any other answer hits Stop and returns False.
        Select Case SAFObject_Err(_database, "SAFClose", Erl())
            Case ErrorResumeEnum.Resume
                Resume
            Case ErrorResumeEnum.ResumeNext
                Resume Next
            Case Else
                Stop
                Return False
        End Select

    End Function


End Class
