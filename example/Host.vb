' The host's part of the example: what the framework's server program gives the plug-in. It knows
' its tables (fields, kinds, links), hands out objects whose work the plug-in does, and takes the
' plug-in's progress and messages.

''' <summary>What the host knows of one table.</summary>
Public Class TableDef
    ''' <summary>
    ''' Each HostObject built for this table gets these fields as its Impl's field list. A table
    ''' whose Fields is Nothing leaves Impl with whatever fields it has of its own.
    ''' </summary>
    Public Fields As ISAFFields
    ''' <summary>
    ''' TableInfos publishes this as "isDocument". HostObject.New then points the real table name at
    ''' "L_" plus the type. CommitLog in SAFSQLConnect reads the flag to take DocDate and
    ''' SourceDocNo from the document row.
    ''' </summary>
    Public IsDocument As Boolean
    ''' <summary>
    ''' TableInfos publishes this as "isRegister". CommitLog uses it to take the Code field as the
    ''' logged document number when no entry supplied one.
    ''' </summary>
    Public IsRegister As Boolean
    ''' <summary>The tables and fields that link to this table: (n, 0) table, (n, 1) field, (n, 2)
    ''' True where a link keeps the record from being deleted.</summary>
    Public Links As Object(,)
    ''' <summary>The indexes the host defines for the table (index name, then Field_1, ...).</summary>
    Public Indexes As ISAFParams
    ''' <summary>The table that holds the rows when it is not the type's own name, and the query the type's view shows.</summary>
    Public RealTable, InheritQuery As String
End Class

''' <summary>
''' The server object the plug-in's connection sees as its parent. It owns Conn and the table
''' definitions, and every HostObject it creates looks its type up in Tables.
''' </summary>
Public Class Host
    Implements ISAFServer

    ''' <summary>
    ''' Created once in the constructor. Every HostObject takes its Impl from Conn.GetISAFObjectImpl
    ''' and uses Conn as that Impl's SAFConnect.
    ''' </summary>
    Public Conn As SAFSQLConnect
    ''' <summary>
    ''' Answered through Attributes(srvrLanguage). The connection's Parent setter copies it into
    ''' DefaultLang only at that moment, so a later change here does not reach the connection by
    ''' itself.
    ''' </summary>
    Public Language As SAFLanguageEnum = SAFLanguageEnum.SAFEnglish
    Public StructureDate As Date
    ''' <summary>
    ''' Keys compare case-insensitively, so "safuser" finds the "SAFUser" entry. TableInfos,
    ''' NewObject and HostObject.Attributes all read this one dictionary.
    ''' </summary>
    Public ReadOnly Tables As New Dictionary(Of String, TableDef)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
        Conn = New SAFSQLConnect()
        ' Setting Parent makes Conn read Attributes(srvrLanguage) at once. The Language field's
        ' initializer has already run, so English is what it gets.
        Conn.Parent = Me
        ' The framework's own table of users (src/SAFSchema.sql), which its server knows.
        Dim users As New SAFSQLFields()
        ' Four columns are defined: ID, Name (128 characters), Granted and IsQVUser. They must
        ' match the SAFUser columns the schema script creates.
        For Each f In {New SAFSQLField With {.Name = "ID", .FType = SAFDataType.SAFDT_I4}, New SAFSQLField With {.Name = "Name", .FType = SAFDataType.SAFDT_MString, .Size = 128},
                       New SAFSQLField With {.Name = "Granted", .FType = SAFDataType.SAFDT_I4}, New SAFSQLField With {.Name = "IsQVUser", .FType = SAFDataType.SAFDT_I4}}
            users.Add(f)
        Next
        ' Only Fields is set, so SAFUser is neither a document nor a register and has no links,
        ' indexes, real table or inherit query.
        Tables("SAFUser") = New TableDef With {.Fields = users}
    End Sub

    Public ReadOnly Property StructureModificationDate As Date Implements ISAFServer.StructureModificationDate
        Get
            ' Date.MinValue until a caller sets StructureDate.
            Return StructureDate
        End Get
    End Property

    Public ReadOnly Property Attributes(index As SAFServerAttributeEnum) As Object Implements ISAFServer.Attributes
        Get
            If index = SAFServerAttributeEnum.srvrLanguage Then Return Language
            ' Every attribute other than the language is answered with Nothing.
            Return Nothing
        End Get
    End Property

    ''' <summary>Per table: isDocument and isRegister.</summary>
    Public ReadOnly Property TableInfos As ISAFParams Implements ISAFServer.TableInfos
        Get
            ' A fresh two-level parameter set is built on each read, keyed table name first and
            ' flag second. Changes made to the result do not reach Tables.
            Dim p = newISAFParams()
            For Each t In Tables
                ' For a table "Sale" with IsDocument True, ParamsValue(p, "Sale", "isDocument")
                ' reads True. This is the path CommitLog queries.
                SAFServFunctions.ParamsValue(p, t.Key, "isDocument") = t.Value.IsDocument
                SAFServFunctions.ParamsValue(p, t.Key, "isRegister") = t.Value.IsRegister
            Next
            Return p
        End Get
    End Property

    Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
        Return New SAFParams()
    End Function

    ''' <summary>An object of the table pName, not opened yet ("ISAFObject": one with no table).</summary>
    Public Function NewObject(pName As String) As ISAFObject Implements ISAFServer.NewObject
        ' The object is built but Init is not called, so it holds no rows until the caller opens
        ' it.
        Return New HostObject(Me, pName)
    End Function

    ''' <summary>An object opened on a query of the host's own.</summary>
    Public Function InitObject(pQuery As String, pFilter As String, pOrder As String, pSAFType As String, pType As SAFRecordSetType) As ISAFObject Implements ISAFServer.InitObject
        ' An empty type becomes "ISAFObject", for which the constructor sets no default query.
        Dim o As New HostObject(Me, If(pSAFType = "", "ISAFObject", pSAFType))
        ' Assigned after the constructor, so this replaces the "SELECT * FROM type" the
        ' constructor put in for a named type.
        o.Query = pQuery
        ' The recordset type must be in place before Init opens the object.
        o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeRecordsetType) = pType
        ' An empty filter or order leaves Impl's own value untouched.
        If pFilter <> "" Then o.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeFilter_Init) = pFilter
        If pOrder <> "" Then o.Order = pOrder
        ' Init's Boolean result is not returned. Callers learn the outcome from EOF or IsValid.
        o.Init()
        Return o
    End Function

    ''' <summary>The host translates through the plug-in's language table.</summary>
    Public Function Translate(pText As String, Optional pFrom As SAFLanguageEnum = SAFLanguageEnum.SAFLanguage_Server, Optional pTo As SAFLanguageEnum = SAFLanguageEnum.SAFLanguage_Client) As String Implements ISAFServer.Translate
        ' From and To are passed on unchanged. Connection-side Translate maps any language its
        ' Select does not list to the SYSTEM column.
        Dim p = newISAFParams()
        SAFServFunctions.ParamsValue(p, "From") = pFrom
        SAFServFunctions.ParamsValue(p, "To") = pTo
        SAFServFunctions.ParamsValue(p, "Text") = pText
        ' The connection answers "" for blank text. For text missing from the table it hands the
        ' input text back.
        Return CStr(Conn.Execute("Translate", p))
    End Function
End Class

''' <summary>The host's object for a table: the plug-in's object does the work, the host answers
''' what only it knows (its type, its links).</summary>
Public Class HostObject
    Implements ISAFObject

    Private ReadOnly _host As Host
    Private ReadOnly _type As String
    ''' <summary>
    ''' Public, so host code can reach the plug-in's object directly. Every data member below simply
    ''' forwards to it.
    ''' </summary>
    Public ReadOnly Impl As ISAFObject

    Public Sub New(host As Host, safType As String)
        _host = host
        _type = safType
        Impl = host.Conn.GetISAFObjectImpl()
        ' Parent points back at this wrapper, so the plug-in object asks the host for its links
        ' and indexes through Attributes below.
        Impl.Parent = Me
        Impl.SAFConnect = host.Conn
        Dim def As TableDef = Nothing
        ' If the type is unknown, def stays Nothing and only the default query step below applies.
        If host.Tables.TryGetValue(safType, def) AndAlso def.Fields IsNot Nothing Then
            Impl.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeFields) = def.Fields
        End If
        ' A document's own fields are in its L_ table; its GDocument row is the document.
        If def IsNot Nothing AndAlso def.IsDocument Then Impl.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeRealTableName) = "L_" & safType
        ' This runs after the "L_" step, so a RealTable wins. A document "Sale" with RealTable "X"
        ' ends with X. When def is Nothing, the null-propagating comparison is not True, so
        ' nothing is set.
        If def?.RealTable <> "" Then Impl.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeRealTableName) = def.RealTable
        If def?.InheritQuery <> "" Then Impl.Attributes(ISAFObjectAttributeEnum.sysIsafobjectAttributeInheritQuery) = def.InheritQuery
        ' Only a named type gets a default query over its own name. InitObject replaces it
        ' afterwards with the caller's query.
        If safType <> "ISAFObject" Then Impl.Query = "SELECT * FROM " & safType
    End Sub

    Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            Return _type
        End Get
    End Property

    ''' <summary>
    ''' Reads of three attributes are answered from the host's TableDef, and every other read goes
    ''' to Impl. Writes always go to Impl, so writing Links changes Impl only, and reads still
    ''' return the host's value.
    ''' </summary>
    Public Property Attributes(pIndex As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim def As TableDef = Nothing
            _host.Tables.TryGetValue(_type, def)
            Select Case pIndex
                Case ISAFObjectAttributeEnum.saoAttrParentChild
                    ' Always False, whatever Impl holds.
                    Return False
                Case ISAFObjectAttributeEnum.sysIsafobjectAttributeLinks
                    ' Nothing when the type has no entry in Tables.
                    Return def?.Links
                Case ISAFObjectAttributeEnum.safOAViewDefinitionIndex
                    Return def?.Indexes
            End Select
            Return Impl.Attributes(pIndex)
        End Get
        Set(value As Object)
            Impl.Attributes(pIndex) = value
        End Set
    End Property

    Public Sub let_Attributes(pIndex As ISAFObjectAttributeEnum, pValue As Object) Implements ISAFObject.let_Attributes
        Impl.let_Attributes(pIndex, pValue)
    End Sub

    Default Public Property Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return Impl.Field(pIndex)
        End Get
        Set(value As Object)
            Impl.Field(pIndex) = value
        End Set
    End Property

    Public Sub let_Field(pIndex As String, pValue As Object) Implements ISAFObject.let_Field
        Impl.let_Field(pIndex, pValue)
    End Sub

    Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Return Impl.Fields
        End Get
    End Property

    Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return Impl.SAFConnect
        End Get
        Set(value As ISAFConnect)
            Impl.SAFConnect = value
        End Set
    End Property

    ''' <summary>
    ''' Always Nothing, and any value set is dropped, so a HostObject never reports a parent.
    ''' </summary>
    Public Property Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Return Nothing
        End Get
        Set(value As ISAFObject)
        End Set
    End Property

    Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return Impl.LinkProperty
        End Get
    End Property

    Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
        Get
            Return Impl.IsValid
        End Get
    End Property

    ''' <summary>
    ''' Kept on the wrapper itself, not passed to Impl.
    ''' </summary>
    Public Property Tag As Object Implements ISAFObject.Tag

    Public Property Bookmark As Object Implements ISAFObject.Bookmark
        Get
            Return Impl.Bookmark
        End Get
        Set(value As Object)
            Impl.Bookmark = value
        End Set
    End Property

    Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
        Get
            Return Impl.BOF
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
        Get
            Return Impl.EOF
        End Get
    End Property

    Public Property Order As String Implements ISAFObject.Order
        Get
            Return Impl.Order
        End Get
        Set(value As String)
            Impl.Order = value
        End Set
    End Property

    Public Property Filter As String Implements ISAFObject.Filter
        Get
            Return Impl.Filter
        End Get
        Set(value As String)
            Impl.Filter = value
        End Set
    End Property

    Public Property Query As String Implements ISAFObject.Query
        Get
            Return Impl.Query
        End Get
        Set(value As String)
            Impl.Query = value
        End Set
    End Property

    Public ReadOnly Property Count As Integer Implements ISAFObject.Count
        Get
            Return Impl.Count
        End Get
    End Property

    Public Function Init() As Boolean Implements ISAFObject.Init
        Return Impl.Init()
    End Function

    ''' <summary>
    ''' pParams is passed ByRef, so values Impl writes into it reach this method's caller.
    ''' </summary>
    Public Function Execute(pName As String, Optional ByRef pParams As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        Return Impl.Execute(pName, pParams, pID)
    End Function

    Public Function AddNew() As Boolean Implements ISAFObject.AddNew
        Return Impl.AddNew()
    End Function

    Public Function Update() As Boolean Implements ISAFObject.Update
        Return Impl.Update()
    End Function

    Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return Impl.CancelUpdate()
    End Function

    Public Function Delete() As Boolean Implements ISAFObject.Delete
        Return Impl.Delete()
    End Function

    Public Function Move(pOff As Integer, Optional pStart As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return Impl.Move(pOff, pStart)
    End Function

    Public Function Find(pFind As String, Optional pDirection As SAFFindDirectionEnum = SAFFindDirectionEnum.First) As Boolean Implements ISAFObject.Find
        Return Impl.Find(pFind, pDirection)
    End Function

    Public Function Requery(Optional pMemberQuery As Boolean = True, Optional pDeep As Boolean = False, Optional pLocalQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return Impl.Requery(pMemberQuery, pDeep, pLocalQuery)
    End Function

    Public Function GetRows(Optional pRows As Integer = -1, Optional pStart As Object = Nothing, Optional pFields As Object = Nothing, Optional pIncludeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return Impl.GetRows(pRows, pStart, pFields, pIncludeBookmarks)
    End Function
End Class

''' <summary>The host's progress and message sink: it prints what it gets, keeps it, and answers
''' Continue to Notify.</summary>
Public Class Callback
    Implements ISAFCallback

    ''' <summary>
    ''' Setting this to False makes the next Notify return False.
    ''' </summary>
    Public [Continue] As Boolean = True
    Public ReadOnly Messages As New List(Of String)

    Public Function Notify(pID As Integer, pType As Integer, pMessage As String, pValue As Object) As Boolean Implements ISAFCallback.Notify
        ' Every message is kept, empty ones included, but only non-empty ones are printed.
        Messages.Add(pMessage)
        If pMessage <> "" Then Console.WriteLine("  progress: " & pMessage)
        Return [Continue]
    End Function

    Public Function MsgBox(pID As Integer, pMessage As String, pButtons As Integer, pTitle As String, pHelp As String, pContext As Integer) As Integer Implements ISAFCallback.MsgBox
        Messages.Add(pMessage)
        Console.WriteLine("  message: " & pMessage)
        ' Always answers 0 without asking anyone.
        Return 0
    End Function
End Class
