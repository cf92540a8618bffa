' Helper members of the SAFSQLConnect class: they resolve and cache link targets and object
' instances, open recordsets and run SQL against the class connection or another database, read
' table permissions, and format, log and re-raise errors. LinkOBName relies on CachedISAFObject to
' inspect document objects, and both keep results in dictionaries that live as long as the
' connection. Option Compare Text makes plain string comparisons and Like case-insensitive, so the
' code passes CompareMethod.Binary wherever it needs case to count.
Option Compare Text

Partial Public Class SAFSQLConnect
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFConnect

    'Class variables

    Friend Function LinkOBName(ByRef pISAFObject As SAFTypeLibNET.ISAFObject, ByVal pName As String, Optional ByVal pFName As String = "", Optional ByRef pIDField As String = "") As String  '7.7
        ' The cache key joins name and field name with "@" in upper case, so lookups ignore case;
        ' for example "Order" and "Cust" give "ORDER@CUST".
        Dim sKey As String = UCase(pName & "@" & pFName)
        If _linkOBName.ContainsKey(sKey) Then  'Found in cache
            sKey = _linkOBName.Item(sKey)
            ' Cached values are stored as "target@idfield" and split at the first "@"; for example
            ' "GDocument@ID" returns "GDocument" and sets the ByRef pIDField to "ID".
            Dim p As Integer = InStr(1, sKey, "@", CompareMethod.Binary)
            LinkOBName = Left(sKey, p - 1)
            pIDField = Mid(sKey, p + 1)
        Else    'Nope, let's figure it out the old fashioned way
            ' The binary comparison means only the exact-case marker "Field->REFTYPE" reads the
            ' target from the passed object's RefType field.
            If StrComp(pName, "Field->REFTYPE", CompareMethod.Binary) = 0 Then
                LinkOBName = CStr(pISAFObject.Field("RefType")) 'Field did not exist
            Else
                LinkOBName = pName
            End If
            ' With no field name, pIDField keeps whatever the caller passed, and that value is
            ' what gets cached for this key.
            If Len(pFName) > 0 Then  '7.2.x
                ' For tables flagged isDocument in the parent's TableInfos, the field's
                ' NoERDiagram attribute picks the target: GDocument by ID, or else the object's
                ' IDRefName by IDREF. Other tables link by ID.
                If ServFunctions.SAFServFunctions.ParamsValue(_parent.TableInfos, LinkOBName, "isDocument") Then
                    Dim obj As SAFTypeLibNET.ISAFObject = CachedISAFObject(LinkOBName) '7.2.x
                    If obj.Fields(pFName).Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttribute_NoERDiagram) Then
                        LinkOBName = "GDocument"
                        pIDField = "ID"
                    Else
                        LinkOBName = CStr(obj.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFAttribute_IDRefName))
                        pIDField = "IDREF"
                    End If
                Else
                    pIDField = "ID"
                End If
            End If
            ' Add is reached only when the key is absent, so it cannot hit a duplicate key.
            _linkOBName.Add(sKey, LinkOBName & "@" & pIDField)
        End If
    End Function

    ''' <summary>
    ''' Creates one object per upper-cased name through _parent.NewObject on first request and
    ''' reuses it afterwards. Names that look like SELECT queries, matched without regard to case,
    ''' return Nothing and are not cached.
    ''' </summary>
    Friend Function CachedISAFObject(ByVal pName As String) As SAFTypeLibNET.ISAFObject
        If pName Like "*SELECT * FROM*" Then Return Nothing '7.2.40
        If _cachedISAFObject.ContainsKey(UCase(pName)) Then
            Return _cachedISAFObject.Item(UCase(pName))
        Else
            Dim obj As SAFTypeLibNET.ISAFObject = _parent.NewObject(pName)
            _cachedISAFObject.Add(UCase(pName), obj)
            Return obj
        End If
    End Function

    ''' <summary>
    ''' Hands back the dictionary itself, so callers read and fill the same field cache.
    ''' </summary>
    Friend Function CachedISAFFields() As Generic.Dictionary(Of String, SAFTypeLibNET.ISAFFields)
        Return _cachedISAFFields
    End Function


    Friend Function GetRSet(ByVal vTableName As String, ByVal vFilter As String, ByVal vOrder As String) As SAFSQLClient.IRecordset 'SAF support for caching
        On Error GoTo ErrorHandler
        Return Nothing  '7.7.4 - Cache causes "End Of File" error deleting duplicate records
ErrorHandler:
        Return Nothing
    End Function

    Private Sub CloseRSetCache()
        For Each rs As SAFSQLClient.IRecordset In _rSetCache.Values
        Next
        _rSetCache.Clear()
    End Sub

    ''' <summary>
    ''' Holds granted, denied and auditing values as three integers, all set together by the
    ''' constructor.
    ''' </summary>
    Private Structure Rights
        Public Granted As Integer
        Public Denied As Integer
        Public Auditing As Integer

        Public Sub New(ByVal g As Integer, ByVal d As Integer, ByVal a As Integer)
            Granted = g
            Denied = d
            Auditing = a
        End Sub
    End Structure

    ''' <summary>
    ''' The Static variable keeps the built string after the first call. The format is
    ''' "7.&lt;minor&gt;.&lt;build&gt;.&lt;private&gt; (&lt;compile date&gt;)", and any error
    ''' returns "".
    ''' </summary>
    Private Function GetVerInfo() As String
        Static sVer As String = ""
        On Error GoTo ErrorHandler
        If Len(sVer) = 0 Then
            sVer = "7." & CStr(My.Application.Info.Version.Minor) & "." & SAFShared.ApplicationInformation.ExecutingAssemblyFileVersion.FileBuildPart.ToString & "." & SAFShared.ApplicationInformation.ExecutingAssemblyFileVersion.FilePrivatePart.ToString
            sVer &= " (" & SAFShared.ApplicationInformation.CompileDate.Date & ")"
        End If
        Return sVer
ErrorHandler:
        Return ""
    End Function

    Private Function GetVerDate() As Date
        On Error GoTo ErrorHandler
        ' LastUpdate is stored as an OLE Automation date number. A missing or unconvertible value
        ' falls back to 1 January 1900.
        Return Date.FromOADate(CDbl(GetOption(0, "Database", "LastUpdate", 0, False)))
ErrorHandler:
        Return #1/1/1900#
    End Function

    Private Function QuickReconnect() As Boolean
        'Called when logger learns client connection was killed
        On Error Resume Next
        Err.Clear()
        _logger = Nothing
        Return Err.Number = 0
    End Function

    Friend Function NewRecordset(ByVal sql As String, Optional ByVal level As Integer = 0, Optional ByVal database As String = "") As SAFSQLClient.IRecordset
        Dim conn As String = connStr
        ' An empty database keeps the class connection string; otherwise a new one is built with
        ' the same application, server, user and info.
        If database <> "" Then
            conn = SAFSQLClient.Connection.setConnection(_appName, _dataServer, database, _user, _info)
        End If

        '7.8.46 speeds up the huge resultset retrieved by our PROD OpenFile query by 35% to 60%; in this use case we avoid an InnerJoin to the generic table and we don't need the PK of the parent; storing the parent PK in the IDREF field does not conflict with the read-only states of the IDREF field that we provide in SAFDocument (e.g. during a NewDocument) because we bypass SAFDocument...
        If sql.StartsWith("SELECT ID FROM") OrElse sql.StartsWith("SELECT A.ID FROM") OrElse sql.StartsWith("SELECT IDREF AS ID FROM") Then
            ' Only SQL that begins exactly with one of the three ID-only prefixes reaches here,
            ' because StartsWith is case-sensitive even under Option Compare Text.
            Return New SAFSQLClient.IDRecordset(conn, sql, level)
        Else
            Return New SAFSQLClient.Recordset(conn, sql, level)
        End If
    End Function

    Friend Sub SQLExecute(ByVal s As String, Optional ByVal database As String = "")
        Dim conn As String = connStr
        If database <> "" Then
            conn = SAFSQLClient.Connection.setConnection(_appName, _dataServer, database, _user, _info)
        End If
        SAFSQLClient.SQLFunctions.Execute(conn, s)
    End Sub

    Private Function SQLGetInt(ByVal s As String) As Integer
        Return SAFSQLClient.SQLFunctions.GetInt(connStr, s)
    End Function

    Private Function SQLGetString(s As String) As String
        Return SAFSQLClient.SQLFunctions.GetString(connStr, s)
    End Function

    ''' <summary>
    ''' On Azure the permissions come from sys.database_permissions joined to users and objects. A
    ''' leading "dbo." is dropped (matched without case) because sysobjects names carry no schema.
    ''' Both branches double single quotes in the table name before embedding it.
    ''' </summary>
    Friend Function GetTablePermissions(table As String) As SAFSQLClient.IRecordset
        If _isSQLAzure Then
            If Left(table, 4) = "dbo." Then table = Mid(table, 5)
            Return (NewRecordset("SELECT O.name, U.name AS Grantee, CASE WHEN P.state_desc = 'GRANT_WITH_GRANT_OPTION' THEN 'GRANT_WGO' ELSE P.state_desc END AS ProtectType, P.permission_name AS Action FROM sys.database_permissions P INNER JOIN sys.sysusers U ON P.grantee_principal_id = U.uid INNER JOIN sys.sysobjects O on P.major_id = O.id WHERE O.name = '" & Replace(table, "'", "''") & "'"))
        Else
            Return (NewRecordset("exec sp_helprotect '" & Replace(table, "'", "''") & "', NULL, NULL, 'o'"))
        End If
    End Function

    Public Enum ErrorResumeEnum
        [Resume]
        ResumeNext
    End Enum
    ''' <summary>
    ''' Formats the pending error, appends it to the log file when one is set, then raises it again
    ''' with the original number.
    ''' </summary>
    Friend Function SAFObject_Err(Optional ByVal pConn As Object = Nothing, Optional ByVal pErrInfo As String = "", Optional ByVal pErrLine As Integer = 0) As ErrorResumeEnum '7.7

        ' Err is copied first because the On Error statement below clears it.
        Dim errNumber As Integer = Err.Number
        Dim errText As String = Err.Description
        Dim errSource As String = Err.Source
        Dim errTextTemp As String

        'Form error message...
        errTextTemp = errText
        On Error GoTo ErrorHandler
        If pConn Is Nothing Then
            ' Without a connection the message gets a hex prefix; for example number -2147217900
            ' gives "80040E14:  text".
            errTextTemp = Hex(errNumber) & ":  " & errText
        End If
ErrorHandler:
        On Error GoTo 0
        'Got info that might be useful?
        If Len(pErrInfo) > 0 AndAlso errNumber <> &H8004020D Then '7.2.15 (also don't need the info in 0x8004020D, connection killed)
            errTextTemp = "[" & pErrInfo & "] " & If(pErrLine = 0, "", "(" & pErrLine & ") ") & errTextTemp
        End If

        If errNumber = &H80040E31 Then
        End If

        ' Each entry holds a timestamp with server\source, the optional context line and the
        ' message, followed by a blank line.
        If Len(_errorLogFile) > 0 Then
            Using errLogFile As System.IO.StreamWriter = System.IO.File.AppendText(_errorLogFile)
                errLogFile.Write(DateTime.Now.ToString & " (" & _dataServer & "\" & _dataSource & ")" & vbCrLf & If(Len(_errorLogContext) > 0, _errorLogContext & vbCrLf, "") & errTextTemp & vbCrLf & vbCrLf)
                errLogFile.Close()
            End Using
        End If

        Err.Raise(errNumber, , errTextTemp)
        Return ErrorResumeEnum.ResumeNext
    End Function


    Private Structure LogInfoType
        Public Action As SAFTypeLibNET.LogActionEnum
        Public SAFType As String
        Public RecID As Integer
        Public Desc As String
        Public DocDate As Date
        Public Name As String
    End Structure

End Class
