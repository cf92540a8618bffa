' Stand-in for the enums of the framework's type library (Mellaria.SAF.SAFTypeLibNET), which is not available.
' Only the members src/ uses. The values come from how src uses them. Where src sets a value under one name
' and reads it under another, both names share one value.
Namespace Mellaria.SAF.SAFTypeLibNET

    ' Field types. Values under 1000 are stored columns, and the SAFDT_* set is the one SAFSQLField maps to
    ' SQL types. The enF* (FillParameter), saf* (LinkedFieldType), SAF_* (Field set) and ft* names share the
    ' SAFDT_* value of the same SQL type. 1000 marks a link or object field (SAFSQLObjImpl tests "< 1000" for a stored column).
    Public Enum SAFDataType
        SAFDT_UI1 = 1 : enFSet = 1 : safByte = 1
        SAFDT_I2 = 2 : enFShortMemo = 2
        SAFDT_I4 = 3 : enFInteger = 3 : safInteger = 3
        SAFDT_I8 = 4 : enFLLString = 4
        SAFDT_UI8 = 5
        SAFDT_Currency = 6 : enFCurrency = 6
        SAFDT_Double = 7 : enFReal = 7 : safDouble = 7
        SAFDT_UDecimal = 8
        SAFDT_Decimal = 9 : enFLString = 9
        SAFDT_ObjectId = 10 : enFIndexOn = 10
        SAFDT_String = 11 : enFBigText = 11 : SAF_MEMO = 11 : SAFdtString = 11 : StringType = 11
        SAFDT_MString = 12 : enFText = 12 : safMemo = 12 : SAF_TEXT = 12
        SAFDT_WString = 13 : enFPad = 13
        SAFDT_Date = 14 : enFDate = 14 : safDate = 14 : SAF_DATE = 14 : DateTime = 14
        SAFDT_Time = 15 : enFDateTime = 15
        SAFDT_TimeStamp = 16
        SAFDT_BString = 17 : enFHClip = 17
        SAFDT_VarBString = 18 : enFLongMemo = 18
        SAFDT_Bit = 19 : enFBoolean = 19 : SAF_BOOL = 19
        SAFDT_UID = 20 : enFGuid = 20
        SAFDT_Array = 21 : enFPict = 21 : SAF_LONGBINARY = 21
        enFSortArray = 30 : enFTime = 31 : enFUSTime = 32 : ftASCII = 33 : ftBLOB = 34
        [Object] = 1000 : SAF_OBJECT = 1000 : ftLink = 1000 : SAFDT_obj = 1000 : DataTypeUDF = 1000
        SAF_SUBOBJFLD = 1001
    End Enum

    Public Enum FieldTypeEnum
        e_FieldTypeISAFObject = 1000
    End Enum

    Public Enum CDbFieldType
        edfLink = 1000
    End Enum

    ' Error numbers for Err.Raise. They are negative and small (ErrMessage(-3) must be "Exclusive open needed").
    ' Each raised name shares the value of the safSErr* code whose ErrMessage text fits it.
    Public Enum SAFServerErrorEnum
        safSErrWarning = -1
        safSErrLinkAssignment = -2 : SAF_ERR_NOTSETFLD = -2
        safSErrNotExclusive = -3 : SAFServer_ExclusiveOpen = -3
        safSErrUpdateDisallowed = -4 : e_UpdateNotAllowed = -4
        safSErrDeleteDisallowed = -5 : SAFSRV_OBJECT_READ_ONLY = -5
        safSErrUserCanNotAdd = -6 : SAFServerError_NotAllowed = -6
        safSErrUserCanNotDelete = -7 : SAFSRV_OBJECT_DELETE_DISABLED = -7
        safSErrUserCanNotUpdate = -8
        safSErrUserCanNotRead = -9 : serverUserNoDBOAuth = -9
        safSErrFieldWriteOnce = -10 : SAF_ERR_VALUEJUSTMODIFIED = -10
        safSErrFieldReadOnly = -11 : SAF_ERR_RECNEEDWRITELOCK = -11
        safSErrFieldMustBeUnique = -12 : e_UpdateDuplicateKey = -12 : e_InsertDuplicateKey = -12
        safSErrDeleteContainsDependents = -13 : SAFSRV_CANNOT_DELETE_LINKED_RECORD = -13
        safSErrDataAccess = -14 : General_data_access_error = -14
        safSErrUserNotFound = -15 : SAFServer_WrongUser = -15
        safSErrEvaluate = -16
        safSErrUpdateRequired = -17 : SAFServer_StrucUpdate = -17
        safSErrFieldNotExists = -18 : SAF_E_NOFIELD = -18
        safSErrWFNotFound = -19
        safSErrDBNotFound = -20 : SAFServer_WrongDB = -20
        safSErrRestartServer = -21 : serverCannotCreateDB = -21
        safSErrDatabaseFileLocked = -22 : DatabaseLock = -22
        safSErrNotAllowed = -23
        safSErrUserDefineDBCollation = -24
        safSErrAlreadyInUse = -25
        ODBC_Version = -30 : SAF_CANTCONNECT = -31
    End Enum

    ' Written to SAFLog.Action. SAFLogNone must be 0 because an unset variable is tested against it.
    Public Enum LogActionEnum
        SAFLogNone = 0
        saLogAdd = 1 : e_LogAdd = 1
        saLogModify = 2 : e_LogUpdate = 2 : SAFLogUpdate = 2
        saLogDelete = 3 : SAFLog_Delete = 3 : lgaDelete = 3
        Open = 4 : Close = 5 : lgaInform = 6
    End Enum

    ' The SAFField* names are the ones SAFSQLField.Attributes handles. Other spellings share their values:
    ' Field set turns 0 into NULL in ID fields that are links (SAF_ADVO3) and looks up register codes for
    ' numeric fields (SAF_NUMERIC, which SAFSQLField answers from FType as IsFixedLength).
    Public Enum ISAFFieldAttributeEnum
        SAFFieldIsVariable = 1 : SAFFieldIsAutoIncr = 2 : SAFFieldIsSystem = 3
        SAFFieldIsLink = 4 : fiaLink = 4 : SAF_ADVO3 = 4
        SAFFieldIsData = 5 : fialtStored = 5
        SAFFieldIsInheritance = 6
        SAFFieldIsInherited = 7 : fiaCalc = 7 : ISAFFAGDocument = 7 : SAFFieldAttributeYLinkChatDoc = 7 : IsGFolderField = 7
        SAFFieldIsVirtual = 8 : SAF_FIELD_CALCULATED = 8
        SAFFieldIsMultiType = 9 : SAFFieldCopyLinkField = 10 : SAFFieldCopyLinkID = 11
        SAFFieldIsReadOnly = 12 : SAF_WRITE_ENABLE = 12
        SAFFieldIsWriteOnce = 13 : SAF_VERIFYVALUE = 13
        SAFFieldNoLinksWithFind = 14 : SAFFieldIsDeleted = 15
        SAFFieldNewByOld = 16 : fialtNewByOld = 16
        SAFFieldNoUpdate = 17 : sfaDontUpdate = 17
        SAFFieldIsFilestream = 18 : SAF_FIELD_ROWGUIDCOL = 18
        SAFFieldIsRowGUIDCol = 19 : SAF_FIELD_ROWGUID = 19
        SAFFieldIsMaxBLOB = 20 : SAFFieldTemporaryWrite = 21 : SAFFieldIsFixedLength = 22 : SAF_NUMERIC = 22
        SAFFieldAllowsZeroLength = 23 : e_AttributeIsString = 23
        SAFFieldIsDateTime = 24 : e_AttributeIsDateTime = 24
        SAFFieldDatabaseType = 25 : fialtType = 25 : SAF_FIELD_FROMCHANGESTRUCTURE = 25 : SafFALinkType = 25
        fialtNativeType = 40 : e_AttributeIsNested = 41 : SAF_FIELD_USER = 42 : SAF_FIELD_COMPUTED = 43
        SAF_DEFAULT = 44 : SAF_RELFIELD = 45 : SAF_FILE_LOCKED = 48
        SAFFieldAttribute_NoERDiagram = 50
    End Enum

    ' SAFSQLFields.Attributes handles only SAF_FIELDS_NO_FIELD_CHECK; the other "missing field gives Nothing" names share it.
    Public Enum ISAFFieldsAttributeEnum
        SAF_FIELDS_NO_FIELD_CHECK = 1 : fiaVirtual = 1 : SAF_FIELDS_CHANGESTRUCTURE = 1 : oagFieldGetDirectAccess = 1 : IgnoreMissingFields = 1
        IncludeHiddenFields = 2
    End Enum

    ' A linked object gets its LinkQuery ("ID=<?>") as SAFObjectAttributeQuery and reads it as its init filter;
    ' its LinkOrder (SAFObjectAttributeOrder) as its query order.
    Public Enum ISAFObjectAttributeEnum
        sysIsafobjectAttributeFields = 1 : sysIsafobjectAttributeMdlSet = 2 : sysIsafobjectAttributeAllowAllWrites = 3
        sysIsafobjectAttributeRecordsetType = 4 : sysIsafobjectAttributeDeleteAll = 5 : sysIsafobjectAttributeCheckLinks = 6
        sysIsafobjectAttributeReadOnly = 7 : sysIsafobjectAttributeForwardOnly = 8 : SysIsafobjectSysFlag = 9
        sysIsafobjectAttributeNestedUpdate = 10 : sysIsafobjectAttributeAddEnabled = 11 : sysIsafobjectAttributeDeleteEnabled = 12
        sysIsafobjectAttributeUpdateEnabled = 13 : SysIsafobjectTable = 14 : sysIsafobjectAttributeRealTableName = 15
        sysIsafobjectAttributeInheritQuery = 16 : sysIsafobjectAttributeForceLinkRequery = 17 : sysIsafobjectAttributeForceRecordRequery = 18
        sysIsafobjectAttributeFilter_Init = 19 : SAFObjectAttributeWhere = 19 : SAFObjectAttributeQuery = 19
        sysIsafobjectAttributeArchiveFilter = 20 : sysIsafobjectAttributeIsValid = 21 : SYSISafobjectErrorDescription = 22
        sysIsafobjectAttributeQueryOrder = 23 : SAFObjectAttributeOrder = 23 : sysIsafobjectAttributeReferencingField = 24 : sysIsafobjectAttributeAbsolutePosition = 25
        sysIsafobjectAttributeLinks = 26 : ISAFOBJECTATTR_LINKS = 26
        saoAttrParentChild = 27 : SAFObjectAttributeFilter = 28 : SAFObjectAttributeSQL = 30
        SAFAttribute_IDRefName = 32 : soaSQLTables = 33 : safOAMultilang = 34 : safOAViewDefinitionIndex = 35
    End Enum

    ' SAFSQLConnect.Attributes also answers the bare numbers -2..-6 and -23..-25, so named members avoid them,
    ' except SAFConnectAttributeDataBase, which is -2 (the database name).
    Public Enum ISAFConnectAttributeEnum
        connMachine = 1 : connConnectionString = 2 : connLanguage = 3
        connNestedTransactionCount = 4 : SAFConnectAttribute_Transactional = 4
        connUserLinks = 5 : connCallback = 6 : connRefreshCachedLink = 7 : ForwardOnly = 8
        SAFConnectAttributeDataBase = -2
    End Enum

    Public Enum IndexTypeEnum
        indexNone = 0 : itNoIndex = 0
        indexSorted = 1 : SAF_Index_Duplicate_Asc_Nulls = 1
        indexPrimary = 2
        itUnique = 3 : e_FieldIndex = 3
        safITIndexWithoutLink = 4
    End Enum

    ' Bit flags. src tests the raw bit 4096 beside laSharedID (8192, a 1:N link that can be used as a subquery).
    Public Enum LinkAttributeEnum
        laSingleID = 1 : laSharedID = 8192
    End Enum

    Public Enum SAFFieldLinkAttributeEnum
        safFLAFile = 16 : safFLALinkedFile = 32
    End Enum

    Public Enum SAFRecordSetType
        [ReadOnly] = 1 : ForwardOnly = 2 : DBCustomRS = 4
    End Enum

    Public Enum SAFTransactionType
        READ_UNCOMMITTED = 1 : READ_COMMITTED = 2 : REPEATABLE_READ = 3 : SERIALIZABLE = 4 : Trans_Snapshot = 5
        sysLevel1TransOpen = 256
    End Enum

    ' Bit flags. RepairDatabase passes 0, saBatchExecute and sysSQLWithoutTrans, and 4 and 5 must contain saBatchExecute.
    Public Enum SQLExecuteEnum
        saDirect = 1 : saBatchExecute = 4 : sysSQLWithoutTrans = 5
    End Enum

    Public Enum SAFLanguageEnum
        SAFDefaultLang = -1
        SAFSystemLang = 0 : SAF_DB = 0 : SAFLanguage_Server = 0
        SAFEnglish = 1 : AmericanEnglish = 1 : SAF_ENG = 1
        SAFEstonian = 2 : safLngEstonian = 2
        SAFRussian = 3
        SAFLanguage_Client = -1
    End Enum

    Public Enum DBTypeEnum
        SQLServer = 1 : SAFServerDB = 2
    End Enum

    ' Find: the low two bits give the direction (pDirection And 3), and bit 8 is a separate flag.
    Public Enum SAFFindDirectionEnum
        First = 0 : [Next] = 1 : Last = 2 : Previous = 3
    End Enum

    Public Enum SAFAccess
        otDelete = 8
    End Enum

    ' Notify is also called with the bare numbers 2 and 3.
    Public Enum enuSAFNotifies
        saStatus = 1
    End Enum

    Public Enum SAFServerAttributeEnum
        srvrLanguage = 1 : SAFServerAttributeVersion = 2
    End Enum

    ' src names only the type, through an Imports alias. An enum needs at least one member.
    Public Enum SAFPropertyTypeEnum
        ptNone = 0
    End Enum

    ' Bit flags. AccessTypePartialSpecial is what a new user gets on every table: the setter REVOKEs the rights
    ' whose bits are set (so the user relies on the role) and DENYs the rest.
    <System.Flags> Public Enum AccessTypeEnum
        AccessTypeSelect = 1 : AccessTypeUpdate = 2 : AccessTypeDelete = 4 : AccessTypeInsert = 8 : AccessTypeExecute = 16
        AccessTypeReference = 32 : AccessTypeDynamic = 64 : AccessTypeBackup = 128 : AccessTypeCreate = 256
        AccessTypeCreateObject = 512 : AccessTypeCreateProcedure = 1024 : AccessTypeCreateTable = 2048 : AccessTypeCreateView = 4096
        AccessTypeDBo = 8192 : AccessTypeDDL = 16384 : AccessTypeShowPlan = 32768 : AccessTypeStatistics = 65536
        AccessTypeViewDefinition = 131072
        AccessTypePartialSpecial = 47
    End Enum

    ' Tokens of the expression evaluator under three spellings: evop* (CacheEvaluator), *_Operator/_Function/_Constant
    ' (EvalToken) and Op*/*Value (SAFSQLObjImpl.ParseExpression). The same token has one value in every spelling. 0 and -1 are unused.
    Public Enum EvalObjEnum
        evopSymbol = 1 : Complex_Constant = 1 : FieldName = 1
        evopNumber = 2 : Numeric_Constant = 2 : NumericValue = 2
        evopString = 3 : String_Constant = 3 : StringValue = 3
        evopDate = 4 : Date_Constant = 4 : DateValue = 4
        evopAnd = 5 : AND_Operator = 5
        evopOr = 6 : OR_Operator = 6
        evopNot = 7 : NOT_Operator = 7 : OpNot = 7
        evopExclamation = 8 : EXCL_Operator = 8
        evopNe = 9 : NE_Operator = 9 : OpNotEqual = 9
        evopEq = 10 : EQ_Operator = 10 : OpEqual = 10
        evopLt = 11 : LT_Operator = 11
        evopLe = 12 : LE_Operator = 12
        evopGt = 13 : GT_Operator = 13
        evopGe = 14 : GE_Operator = 14
        evopLike = 15 : LK_Operator = 15 : OpLike = 15
        evopOpParen = 16 : Open_Parenthesis = 16
        evopClParen = 17 : Close_Parenthesis = 17 : CloseParenthesis = 17
        evopComma = 18 : Comma_Token = 18 : ListSeparator = 18
        evopNULL = 19 : Null_Keyword = 19 : NullValue = 19
        evopInClause = 20 : IN_Operator = 20 : OpIn = 20
        evopIs = 21 : IS_Operator = 21 : OpIs = 21
        evopBetween = 22 : BETWEEN_Operator = 22 : OpBetween = 22
        evopTrue = 23 : TRUE_Constant = 23
        evopFalse = 24 : FALSE_Constant = 24
        evopAdd = 25 : VBA_ADD_Operator = 25
        evopConcat = 26 : CLIPPER_ADD_Operator = 26
        evopSub = 27 : VBA_SUB_Operator = 27
        evopNeg = 28 : CLIPPER_SUB_Operator = 28
        evopMult = 29 : MULT_Operator = 29
        evopDiv = 30 : DIV_Operator = 30
        evopPwr = 31 : EXP_Operator = 31
        evopAvgFunc = 32 : AVG_Function = 32
        evopABS = 33 : ABS_Function = 33
        evopMinFunc = 34 : MIN_Function = 34
        evopMaxFunc = 35 : MAX_Function = 35
        evopCountFunc = 36 : Count_Function = 36
        evopSumFunc = 37 : SUM_Function = 37
        evopIsNull = 38 : ISNULL_Function = 38
        evopRound = 39 : ROUND_Function = 39
        evopCoalesce = 40 : COALESCE_Function = 40
        evopMonth = 41 : MONTH_Function = 41
        evopYear = 42 : YEAR_Function = 42
        evopDatePart = 43 : DATEPART_Function = 43
        evopDateAdd = 44 : DATEADD_Function = 44
        evopToday = 45 : NOW_Function = 45
        evopDay = 46 : DAY_Function = 46
        evopCStr = 47 : CSTR_Function = 47
        evopCInt = 48 : CLNG_Function = 48
        evopCDate = 49 : CDATE_Function = 49
        evopCCur = 50 : CCUR_Function = 50
        evopCDbl = 51 : CDBL_Function = 51
        evopCDec = 52 : CDEC_Function = 52
        evopInt = 53 : INT_Function = 53
        evopConvert = 54 : CONVERT_Function = 54
        evopCast = 55 : CAST_Function = 55
        evopAsc = 56 : ASC_Function = 56
        evopIsNumeric = 57 : ISNUMERIC_Function = 57
        evopLTrim = 58 : LTRIM_Function = 58
        evopRTrim = 59 : RTRIM_Function = 59
        evopMid = 60 : MID_Function = 60
        evopFORMAT = 61 : FORMAT_Function = 61
        evopLeft = 62 : LEFT_Function = 62
        evopRight = 63 : RIGHT_Function = 63
        evopLEN = 64 : LEN_Function = 64
        evopInList = 65 : FieldIndicator = 66
    End Enum

End Namespace
