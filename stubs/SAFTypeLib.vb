' Stand-in for the framework's type library (Mellaria.SAF.SAFTypeLibNET): the interfaces that the
' plug-in implements or calls, with just the members src/ uses. The enums are in SAFTypeLibEnums.vb.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Interface ISAFConnect
        ReadOnly Property SAFUser As ISAFUser
        Property Attributes(index As ISAFConnectAttributeEnum) As Object
        Property Parent As ISAFServer
        ReadOnly Property DBType As DBTypeEnum
        ReadOnly Property UserID As Integer
        Function Execute(pName As String, pParams As ISAFParams) As Object
        Function BeginTrans(Optional pTransactionIsolation As SAFTransactionType = SAFTransactionType.READ_COMMITTED) As Boolean
        Function CommitTrans(Optional flushOsCacheWrites As Boolean = False) As Boolean
        Function Rollback() As Boolean
        Function GetISAFObjectImpl() As ISAFObject
        Function ExecuteSQL(pSQLString As String, Optional pOptions As SQLExecuteEnum = 0) As Boolean
        Function SetOption(optionUserID As Integer, category As String, name As String, optValue As Object, Optional userOnly As Boolean = False) As Boolean
        Function GetOption(optionUserID As Integer, category As String, name As String, Optional defValue As Object = "", Optional userOnly As Boolean = False) As Object
        Function SetUserOption(optionUserID As Integer, category As String, name As String, optValue As Object, Optional userOnly As Boolean = False) As Boolean
        Function GetUserOption(optionUserID As Integer, category As String, name As String, Optional defValue As Object = "", Optional userOnly As Boolean = False) As Object
        Function GetAccess(pUserID As Integer, pCategory As String, pObjectName As String, pObjectID As Integer, pAccessMask As Integer, Optional pFieldName As String = "") As Integer
        Function GetAudit(pUserID As Integer, pCategory As String, pObjectName As String, pObjectID As Integer, pAuditMask As Integer) As Integer
        Function GetPrivileges(pUserID As Integer, pPrivilegesMask As Integer) As Integer
        Function WriteLog(pAction As LogActionEnum, pSAFType As String, pRecID As Integer, Optional pDescription As String = "", Optional pName As String = "", Optional pDocDate As Integer = 0) As Boolean
    End Interface

    Public Interface ISAFObject
        Default Property Field(pIndex As String) As Object
        Sub let_Field(pIndex As String, pValue As Object)
        Property Attributes(pIndex As ISAFObjectAttributeEnum) As Object
        Sub let_Attributes(pIndex As ISAFObjectAttributeEnum, pValue As Object)
        ReadOnly Property Fields As ISAFFields
        Property SAFConnect As ISAFConnect
        Property Parent As ISAFObject
        ReadOnly Property LinkProperty As ISAFProperty
        ReadOnly Property SAFType As String
        ReadOnly Property IsValid As Boolean
        Property Tag As Object
        Property Bookmark As Object
        ReadOnly Property BOF As Boolean
        ReadOnly Property EOF As Boolean
        Property Order As String
        Property Filter As String
        Property Query As String
        ReadOnly Property Count As Integer
        Function Init() As Boolean
        Function Execute(pName As String, Optional ByRef pParams As ISAFParams = Nothing, Optional pID As Integer = 0) As Object
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(pOff As Integer, Optional pStart As Object = Nothing) As Boolean
        Function Find(pFind As String, Optional pDirection As SAFFindDirectionEnum = SAFFindDirectionEnum.First) As Boolean
        Function Requery(Optional pMemberQuery As Boolean = True, Optional pDeep As Boolean = False, Optional pLocalQuery As Boolean = False) As Boolean
        Function GetRows(Optional pRows As Integer = -1, Optional pStart As Object = Nothing, Optional pFields As Object = Nothing, Optional pIncludeBookmarks As Boolean = True) As Object
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable
        Default ReadOnly Property Item(pIndex As Object) As ISAFField
        Property Attributes(index As ISAFFieldsAttributeEnum) As Object
        Function Add(ByRef vField As ISAFField) As ISAFField
        Function Count() As Integer
        Function Clone() As ISAFFields
        Function Delete(pIndex As Object) As Boolean
        Function Exists(pName As String) As Boolean
        Function getByValue(pIndex As Object) As Object
        Function Clear() As Boolean
        Function newField() As ISAFField
    End Interface

    Public Interface ISAFField
        Property Name As String
        Property FType As SAFDataType
        Property Size As Integer
        Property IndexType As IndexTypeEnum
        Property Attributes(pIndex As ISAFFieldAttributeEnum) As Object
        Property DefaultValue As String
        Property LinkAttributes As LinkAttributeEnum
        Property LinkObject As String
        Property LinkQuery As String
        Property LinkOrder As String
        Property LinkProperty As ISAFProperty
        Property ISAFObject As ISAFObject
        Function Clone(pName As String) As ISAFField
    End Interface

    Public Interface ISAFProperty
        Property Name As String
        Property ParentName As String
        Property Value As String
        Property FType As SAFDataType
    End Interface

    Public Interface ISAFUser
        WriteOnly Property SAFConnect As ISAFConnect
        ReadOnly Property Name As String
        WriteOnly Property Info(userName As String) As String
        Property Groups(userName As String) As Object
        Property TableAccess(pUserName As String, pTableName As String) As AccessTypeEnum
        Property TableFilter(optionUserID As Integer, tableType As String) As String
        ReadOnly Property User(Optional userName As String = "") As ISAFObject
        ReadOnly Property UserID(Optional userName As String = "") As Integer
        Function Add(pName As String, pPass As String, Optional pTableAccess As Object = Nothing, Optional pAdmin As Boolean = False, Optional pGroup As Boolean = False) As Boolean
        Function Delete(pName As String) As Boolean
        Function Execute(pName As String, pParams As ISAFParams) As Object
        Function ConnectUser(userName As String) As Boolean
    End Interface

    ''' <summary>The host program that loads the plug-in.</summary>
    Public Interface ISAFServer
        ReadOnly Property StructureModificationDate As Date
        ReadOnly Property Attributes(index As SAFServerAttributeEnum) As Object
        ReadOnly Property TableInfos As ISAFParams
        Function newISAFParams() As ISAFParams
        Function NewObject(pName As String) As ISAFObject
        Function InitObject(pQuery As String, pFilter As String, pOrder As String, pSAFType As String, pType As SAFRecordSetType) As ISAFObject
        Function Translate(pText As String, Optional pFrom As SAFLanguageEnum = SAFLanguageEnum.SAFLanguage_Server, Optional pTo As SAFLanguageEnum = SAFLanguageEnum.SAFLanguage_Client) As String
    End Interface

    ''' <summary>The host's progress and message sink.</summary>
    Public Interface ISAFCallback
        Function Notify(pID As Integer, pType As Integer, pMessage As String, pValue As Object) As Boolean
        Function MsgBox(pID As Integer, pMessage As String, pButtons As Integer, pTitle As String, pHelp As String, pContext As Integer) As Integer
    End Interface

End Namespace
