Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Runtime.InteropServices

''' <summary>
''' Describes one SQL Server column. Public members form an AutoDual COM interface under a fixed
''' GUID and ProgId, so renaming, removing or reordering them changes what COM clients see. Option
''' Compare Text makes every string comparison in this file case-insensitive.
''' </summary>
<ComVisible(True)> _
<Guid("AFBFCD15-9716-4B0D-805D-9136EA044F0F")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<ProgId("SAFSQLConnect_NET.SAFSQLField")> _
Public Class SAFSQLField
    Implements ISAFField
    Private _name As String = ""
    Private _fType As SAFTypeLibNET.SAFDataType = SAFDataType.SAFDT_MString
    Private _size As Int32
    Private _indexType As SAFTypeLibNET.IndexTypeEnum = IndexTypeEnum.indexNone
    Private _variableField As Boolean
    Private _autoIncrField As Boolean
    Private _systemField As Boolean
    Private _linkField As Boolean
    Private _dataField As Boolean
    Private _inheritanceField As Boolean
    Private _inheritedField As Boolean
    Private _virtualField As Boolean
    Private _multiTypeField As Boolean
    Private _copyLinkField As String = ""
    Private _copyLinkID As String = ""
    Private _readOnlyField As Boolean
    Private _writeOnceField As Boolean
    Private _temporaryWrite As Boolean
    Private _noLinksWithFind As Boolean
    Private _deletedField As Boolean
    ''' <summary>
    ''' New fields start with NewByOld set and FType MString, and Clone carries NewByOld over.
    ''' </summary>
    Private _newByOldField As Boolean = True
    Private _noUpdateField As Boolean
    Private _defaultValue As String = ""
    Private _linkAttributes As SAFTypeLibNET.LinkAttributeEnum
    Private _linkObject As String = ""
    Private _linkQuery As String = ""
    Private _linkOrder As String = ""
    Private _linkProperty As SAFTypeLibNET.ISAFProperty
    Private _linkPropExists As Boolean
    Private _isafObject As SAFTypeLibNET.ISAFObject
    Private _isMaxBLOB As Boolean
    Private _isFilestream As Boolean
    Private _isRowGUIDCol As Boolean

    ''' <summary>
    ''' Copies the column definition into a new SAFSQLField under the given name. Temporary-write,
    ''' deleted, max-BLOB and the owning object are not copied, so the clone starts with their
    ''' defaults.
    ''' </summary>
    Public Function Clone(ByVal pName As String) As SAFTypeLibNET.ISAFField Implements SAFTypeLibNET.ISAFField.Clone
        Dim newField As SAFTypeLibNET.ISAFField

        newField = New SAFSQLField
        With newField
            .Name = pName
            ' FType is set before DefaultValue because the DefaultValue setter reformats dates
            ' only when the type is already Date.
            .FType = _fType
            .Size = _size
            .IndexType = _indexType
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsVariable) = _variableField
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsAutoIncr) = _autoIncrField
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsSystem) = _systemField
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsLink) = _linkField
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsData) = _dataField
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsInheritance) = _inheritanceField
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsInherited) = _inheritedField
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsVirtual) = _virtualField
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsMultiType) = _multiTypeField
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCopyLinkField) = _copyLinkField
            .Attributes(ISAFFieldAttributeEnum.SAFFieldCopyLinkID) = _copyLinkID
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsReadOnly) = _readOnlyField
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsWriteOnce) = _writeOnceField
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoLinksWithFind) = _noLinksWithFind
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNewByOld) = _newByOldField
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoUpdate) = _noUpdateField
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsFilestream) = _isFilestream
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsRowGUIDCol) = _isRowGUIDCol
            .DefaultValue = _defaultValue
            .LinkAttributes = _linkAttributes
            .LinkObject = _linkObject
            .LinkQuery = _linkQuery
            .LinkOrder = _linkOrder
            ' The link property is copied member by member into a new SAFSQLProperty, so clone and
            ' original do not share one object.
            If _linkProperty IsNot Nothing Then
                .LinkProperty = New SAFSQLProperty
                With .LinkProperty
                    .FType = _linkProperty.FType
                    .Name = _linkProperty.Name
                    .Value = _linkProperty.Value
                    .ParentName = _linkProperty.ParentName
                End With
            End If
        End With

        Return newField

    End Function

    Public Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFField.LinkProperty
        Get
            ' The first read creates an empty SAFSQLProperty, so callers can set its members
            ' without assigning one first.
            If Not _linkPropExists Then
                _linkProperty = New SAFSQLProperty
                _linkPropExists = True
            End If
            Return _linkProperty
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFProperty)
            _linkProperty = value
            _linkPropExists = True
        End Set
    End Property

    Public Property Name() As String Implements SAFTypeLibNET.ISAFField.Name
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property FType() As Mellaria.SAF.SAFTypeLibNET.SAFDataType Implements SAFTypeLibNET.ISAFField.FType
        Get
            Return _fType
        End Get
        Set(ByVal value As Mellaria.SAF.SAFTypeLibNET.SAFDataType)
            _fType = value
        End Set
    End Property

    Public Property Size() As Integer Implements SAFTypeLibNET.ISAFField.Size
        Get
            Return _size
        End Get
        Set(ByVal value As Integer)
            _size = value
        End Set
    End Property

    Public Property IndexType() As Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum Implements SAFTypeLibNET.ISAFField.IndexType
        Get
            Return _indexType
        End Get
        Set(ByVal value As Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum)
            _indexType = value
        End Set
    End Property

    Public Property Attributes(ByVal pIndex As SAFTypeLibNET.ISAFFieldAttributeEnum) As Object Implements SAFTypeLibNET.ISAFField.Attributes
        Get
            Select Case pIndex
                Case ISAFFieldAttributeEnum.SAFFieldIsMaxBLOB
                    Return _isMaxBLOB
                Case ISAFFieldAttributeEnum.SAFFieldTemporaryWrite
                    Return _temporaryWrite
                Case ISAFFieldAttributeEnum.SAFFieldIsVariable
                    Return _variableField
                Case ISAFFieldAttributeEnum.SAFFieldIsAutoIncr
                    Return _autoIncrField
                Case ISAFFieldAttributeEnum.SAFFieldIsSystem
                    Return _systemField
                Case ISAFFieldAttributeEnum.SAFFieldIsLink
                    Return _linkField
                Case ISAFFieldAttributeEnum.SAFFieldIsData
                    Return _dataField
                Case ISAFFieldAttributeEnum.SAFFieldIsInheritance
                    Return _inheritanceField
                Case ISAFFieldAttributeEnum.SAFFieldIsInherited
                    Return _inheritedField
                Case ISAFFieldAttributeEnum.SAFFieldIsVirtual
                    Return _virtualField
                Case ISAFFieldAttributeEnum.SAFFieldIsMultiType
                    Return _multiTypeField
                Case ISAFFieldAttributeEnum.SAFFieldCopyLinkField
                    Return _copyLinkField
                Case ISAFFieldAttributeEnum.SAFFieldCopyLinkID
                    Return _copyLinkID
                Case ISAFFieldAttributeEnum.SAFFieldIsReadOnly
                    Return _readOnlyField
                Case ISAFFieldAttributeEnum.SAFFieldIsWriteOnce
                    Return _writeOnceField
                Case ISAFFieldAttributeEnum.SAFFieldNoLinksWithFind
                    Return _noLinksWithFind
                Case ISAFFieldAttributeEnum.SAFFieldIsDeleted
                    Return _deletedField
                Case ISAFFieldAttributeEnum.SAFFieldNewByOld
                    Return _newByOldField
                Case ISAFFieldAttributeEnum.SAFFieldNoUpdate
                    Return _noUpdateField
                Case ISAFFieldAttributeEnum.SAFFieldIsFilestream
                    Return _isFilestream
                Case ISAFFieldAttributeEnum.SAFFieldIsRowGUIDCol
                    Return _isRowGUIDCol
                Case ISAFFieldAttributeEnum.SAFFieldIsFixedLength
                    Select Case _fType
                        ' The fixed-length, zero-length and date-time answers are derived from
                        ' FType on each read. The setter ignores them.
                        Case SAFDataType.SAFDT_UI1, SAFDataType.SAFDT_I2, SAFDataType.SAFDT_I4, SAFDataType.SAFDT_Currency, SAFDataType.SAFDT_Double, SAFDataType.SAFDT_UDecimal, SAFDataType.SAFDT_ObjectId, SAFDataType.SAFDT_UI8, SAFDataType.SAFDT_Decimal, SAFDataType.SAFDT_I8
                            Return True
                        Case Else
                            Return False
                    End Select
                Case ISAFFieldAttributeEnum.SAFFieldAllowsZeroLength
                    Select Case _fType
                        Case SAFDataType.SAFDT_String, SAFDataType.SAFDT_MString, SAFDataType.SAFDT_WString
                            Return True
                        Case Else
                            Return False
                    End Select
                Case ISAFFieldAttributeEnum.SAFFieldIsDateTime
                    Select Case _fType
                        Case SAFDataType.SAFDT_Date, SAFDataType.SAFDT_Time, SAFDataType.SAFDT_TimeStamp
                            Return True
                        Case Else
                            Return False
                    End Select
                Case ISAFFieldAttributeEnum.SAFFieldDatabaseType
                    ' Reading the database type has a side effect. A Size of 0 is stored back as
                    ' 127, so Size reads 127 afterwards and a later Clone copies 127.
                    If _size = 0 Then
                        _size = 127
                    End If
                    Select Case _fType
                        Case SAFDataType.SAFDT_I2, SAFDataType.SAFDT_I4, SAFDataType.SAFDT_ObjectId
                            Return "int"
                        Case SAFDataType.SAFDT_BString
                            Return "binary(" & _size & ")"
                        Case SAFDataType.SAFDT_VarBString
                            Return "varbinary(" & _size & ")"
                        Case SAFDataType.SAFDT_Bit, SAFDataType.SAFDT_UI1
                            Return "tinyint"
                        Case SAFDataType.SAFDT_WString
                            Return "nchar(" & _size & ")"
                        Case SAFDataType.SAFDT_MString
                            ' A Size of -1 selects nvarchar(MAX). Any other value, including the
                            ' 127 substituted above, is written as the length.
                            Return "nvarchar(" & If(_size = -1, "MAX", CStr(_size)) & ")"
                        Case SAFDataType.SAFDT_Currency
                            Return "money"
                        Case SAFDataType.SAFDT_Date, SAFDataType.SAFDT_Time
                            Return "datetime"
                        Case SAFDataType.SAFDT_TimeStamp
                            Return "timestamp"
                        Case SAFDataType.SAFDT_Double
                            Return "float"
                        Case SAFDataType.SAFDT_UDecimal, SAFDataType.SAFDT_UI8, SAFDataType.SAFDT_Decimal, SAFDataType.SAFDT_I8
                            Return "decimal(19, 5)"
                        Case SAFDataType.SAFDT_UID
                            Return "uniqueidentifier" & If(_isRowGUIDCol, " ROWGUIDCOL UNIQUE", "")
                        Case SAFDataType.SAFDT_Array
                            ' Only a max BLOB takes the varbinary(max) form, and FILESTREAM is
                            ' appended only there. An ordinary Array is image whatever the
                            ' filestream flag holds.
                            If _isMaxBLOB = False Then
                                Return "image"
                            Else
                                Return "varbinary(max)" & If(_isFilestream, " FILESTREAM", "")
                            End If
                        Case SAFDataType.SAFDT_String
                            If _isMaxBLOB = False Then
                                Return "ntext"
                            Else
                                Return "nvarchar(max)" & If(_isFilestream, " FILESTREAM", "")
                            End If
                        Case Else
                            Return ""
                    End Select
            End Select
            ' Attributes not handled above read as Nothing (False as a flag, "" as text).
            Return Nothing
        End Get
        Set(ByVal value As Object)
            ' Attributes missing from this Select, including the derived ones, are ignored on
            ' write.
            Select Case pIndex
                Case ISAFFieldAttributeEnum.SAFFieldTemporaryWrite
                    _temporaryWrite = value
                Case ISAFFieldAttributeEnum.SAFFieldIsMaxBLOB
                    _isMaxBLOB = value
                Case ISAFFieldAttributeEnum.SAFFieldIsDeleted
                    _deletedField = value
                Case ISAFFieldAttributeEnum.SAFFieldIsFilestream
                    _isFilestream = value
                Case ISAFFieldAttributeEnum.SAFFieldIsRowGUIDCol
                    _isRowGUIDCol = value
                Case ISAFFieldAttributeEnum.SAFFieldNoLinksWithFind
                    _noLinksWithFind = value
                Case ISAFFieldAttributeEnum.SAFFieldIsVariable
                    _variableField = value
                Case ISAFFieldAttributeEnum.SAFFieldIsAutoIncr
                    _autoIncrField = value
                Case ISAFFieldAttributeEnum.SAFFieldIsSystem
                    _systemField = value
                Case ISAFFieldAttributeEnum.SAFFieldIsLink
                    _linkField = value
                Case ISAFFieldAttributeEnum.SAFFieldIsData
                    _dataField = value
                Case ISAFFieldAttributeEnum.SAFFieldIsInheritance
                    _inheritanceField = value
                Case ISAFFieldAttributeEnum.SAFFieldIsInherited
                    _inheritedField = value
                Case ISAFFieldAttributeEnum.SAFFieldIsVirtual
                    _virtualField = value
                Case ISAFFieldAttributeEnum.SAFFieldIsMultiType
                    _multiTypeField = value
                Case ISAFFieldAttributeEnum.SAFFieldCopyLinkField
                    _copyLinkField = value
                Case ISAFFieldAttributeEnum.SAFFieldCopyLinkID
                    _copyLinkID = value
                Case ISAFFieldAttributeEnum.SAFFieldIsReadOnly
                    _readOnlyField = value
                Case ISAFFieldAttributeEnum.SAFFieldIsWriteOnce
                    _writeOnceField = value
                Case ISAFFieldAttributeEnum.SAFFieldNewByOld
                    _newByOldField = value
                Case ISAFFieldAttributeEnum.SAFFieldNoUpdate
                    _noUpdateField = value
                Case ISAFFieldAttributeEnum.SAFFieldDatabaseType
                    ' Text from the first parenthesis on is cut off unless the value ends in
                    ' "(max)". For example, "nvarchar(50)" becomes "nvarchar" and "decimal(19, 5)"
                    ' becomes "decimal". Under Option Compare Text the "(max)" test and the cases
                    ' below ignore case, so "nvarchar(MAX)" is kept whole. Size is never taken
                    ' from the parentheses.
                    If InStr(1, value, "(", CompareMethod.Binary) > 0 AndAlso Right(value, 5) <> "(max)" Then
                        value = Left(value, InStr(1, value, "(", CompareMethod.Binary) - 1)
                    End If
                    ' Names not listed leave FType unchanged. This mapping does not reverse the
                    ' getter. tinyint becomes Bit, so UI1 is lost; int becomes I4, so I2 and
                    ' ObjectId are lost; datetime becomes Date and decimal becomes Decimal.
                    ' nvarchar(max) becomes String, even when it came from an MString of size -1.
                    Select Case CStr(value)
                        Case "bit", "tinyint"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_Bit
                        Case "smallint"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_I2
                        Case "int"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_I4
                        Case "decimal", "numeric"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_Decimal
                        Case "money", "smallmoney"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_Currency
                        Case "float", "real"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_Double
                        Case "datetime", "smalldatetime"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_Date
                        Case "timestamp"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_TimeStamp
                        Case "uniqueidentifier"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_UID
                        Case "char", "nchar"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_WString
                        Case "varchar", "nvarchar"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_MString
                        Case "text", "ntext", "nvarchar(max)"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_String
                        Case "binary"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_BString
                        Case "varbinary"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_VarBString
                        Case "image", "varbinary(max)"
                            _fType = SAFTypeLibNET.SAFDataType.SAFDT_Array
                    End Select
            End Select
        End Set
    End Property

    Public Property DefaultValue() As String Implements SAFTypeLibNET.ISAFField.DefaultValue
        Get
            Return _defaultValue
        End Get
        Set(ByVal value As String)
            Dim d As Date

            ' Any error jumps to the end. _defaultValue is already assigned by then, so the raw
            ' text stays.
            On Error GoTo lerror
            _defaultValue = value
            ' Only Date fields are reformatted. Text that does not parse as a date, such as
            ' "date()", is kept verbatim, and CreateSQLField and DefaultString test for that exact
            ' text.
            If _fType = SAFTypeLibNET.SAFDataType.SAFDT_Date Then
                If Date.TryParse(_defaultValue, d) Then
                    d = _defaultValue
                    ' Rewrites the parsed value as yyyy-MM-dd HH:mm:ss with a 24-hour clock and no
                    ' fractional seconds, so 2:07:09 PM is stored as 14:07:09.
                    _defaultValue = Format(Year(d), "0000") + "-" + Format(Month(d), "00") + "-" + Format(Day(d), "00") + " " + Format(Hour(d), "00") + ":" + Format(Minute(d), "00") + ":" + Format(Second(d), "00")
                End If
            End If
lerror:
        End Set
    End Property

    Public Property LinkAttributes() As LinkAttributeEnum Implements ISAFField.LinkAttributes
        Get
            Return _linkAttributes
        End Get
        Set(ByVal value As LinkAttributeEnum)
            _linkAttributes = value
        End Set
    End Property

    Public Property LinkObject() As String Implements SAFTypeLibNET.ISAFField.LinkObject
        Get
            Return _linkObject
        End Get
        Set(ByVal value As String)
            _linkObject = value
        End Set
    End Property

    Public Property LinkQuery() As String Implements SAFTypeLibNET.ISAFField.LinkQuery
        Get
            Return _linkQuery
        End Get
        Set(ByVal value As String)
            _linkQuery = value
        End Set
    End Property

    Public Property LinkOrder() As String Implements SAFTypeLibNET.ISAFField.LinkOrder
        Get
            Return _linkOrder
        End Get
        Set(ByVal value As String)
            _linkOrder = value
        End Set
    End Property

    Public Property ISAFObject() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFField.ISAFObject
        Get
            Return _isafObject
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            _isafObject = value
        End Set
    End Property

    ''' <summary>
    ''' Builds one CREATE TABLE column definition: bracketed name, SQL type, default and null
    ''' clause, IDENTITY, then PRIMARY KEY. Every non-empty result ends with a comma for
    ''' concatenation. SAFDT_obj fields return "" and produce no column.
    ''' </summary>
    Friend Function CreateSQLField(Optional ByVal pTableName As String = "") As String
        Dim returnValue As String

        If _fType = SAFDataType.SAFDT_obj Then
            Return ""
        End If

        ' Doubling "]" keeps a name such as a]b valid as [a]]b].
        returnValue = "[" & Replace(_name, "]", "]]") & "] " & CStr(Attributes(ISAFFieldAttributeEnum.SAFFieldDatabaseType))

        ' Date (but "date()", today), string and non-max Array defaults are quoted, with embedded single quotes doubled.
        ' Other types insert the default text unquoted, so it must already be a valid SQL
        ' expression.
        If Len(_defaultValue) > 0 Then
            If _fType = SAFDataType.SAFDT_Date Then
                If _defaultValue = "date()" Then
                    returnValue = returnValue & " DEFAULT convert(datetime,convert(char(10),getdate(),101)) NULL"
                Else
                    returnValue = returnValue & " DEFAULT '" & Replace(_defaultValue, "'", "''") & "' NULL"
                End If
            ElseIf _fType = SAFDataType.SAFDT_Bit Then
                ' Only "0" and "False" (any case, under Option Compare Text) give 0. Every other
                ' non-empty default gives 1.
                If _defaultValue = "0" OrElse _defaultValue = "False" Then
                    returnValue = returnValue & " DEFAULT 0 NULL"
                Else
                    returnValue = returnValue & " DEFAULT 1 NULL"
                End If
            ElseIf _fType = SAFDataType.SAFDT_MString OrElse _fType = SAFDataType.SAFDT_String OrElse _fType = SAFDataType.SAFDT_WString Then
                returnValue = returnValue & " DEFAULT '" & Replace(_defaultValue, "'", "''") & "' NULL"
            ElseIf _fType = SAFDataType.SAFDT_Array AndAlso _isMaxBLOB = False Then
                returnValue = returnValue & " DEFAULT '" & Replace(_defaultValue, "'", "''") & "' NULL"
            ElseIf _fType = SAFDataType.SAFDT_UID AndAlso _isRowGUIDCol = True Then
                ' A ROWGUIDCOL uniqueidentifier is the only column with an explicit default that
                ' is made NOT NULL.
                returnValue = returnValue & " DEFAULT " & _defaultValue & " NOT NULL"
            Else
                returnValue = returnValue & " DEFAULT " & _defaultValue & " NULL"
            End If
        Else    'No Default value has been added
            ' Columns whose name starts with "ID" or "I_" (any case), and sorted-index columns,
            ' get no automatic default, only a null clause.
            If Left(_name, 2) <> "ID" AndAlso Left(_name, 2) <> "I_" AndAlso _indexType <> IndexTypeEnum.indexSorted Then
                Select Case _fType
                    Case SAFDataType.SAFDT_String, SAFDataType.SAFDT_WString, SAFDataType.SAFDT_MString
                        returnValue = returnValue & " DEFAULT '' NULL"
                    Case SAFDataType.SAFDT_Array
                        ' A max BLOB array gets neither a default nor a null clause here.
                        If Not _isMaxBLOB Then
                            returnValue = returnValue & " DEFAULT '' NULL"
                        End If
                    Case SAFDataType.SAFDT_Date, SAFDataType.SAFDT_Time
                        ' The empty-date default is written as an ODBC date escape literal.
                        returnValue = returnValue & " DEFAULT { d '1899-12-30'} NULL"
                    Case SAFDataType.SAFDT_Bit
                        returnValue = returnValue & " DEFAULT 0 NULL"
                    Case SAFDataType.SAFDT_UID
                        'No default needed.
                    Case Else
                        returnValue = returnValue & " DEFAULT 0 NULL"
                End Select
            ElseIf _autoIncrField OrElse _
                _indexType = SAFTypeLibNET.IndexTypeEnum.indexPrimary Then
                ' Without a default, identity and primary key columns are NOT NULL and all others
                ' are NULL.
                returnValue = returnValue & " NOT NULL"
            Else
                returnValue = returnValue & " NULL"
            End If
        End If

        If _autoIncrField Then
            returnValue = returnValue & " IDENTITY(1, 1)"
        End If

        If _indexType = SAFTypeLibNET.IndexTypeEnum.indexPrimary Then
            ' The constraint is named PK_ plus the table name only when one is passed; otherwise
            ' SQL Server names it.
            If Len(pTableName) > 0 Then
                returnValue = returnValue & " CONSTRAINT PK_" & pTableName
            End If
            returnValue = returnValue & " PRIMARY KEY"
        End If

        returnValue = returnValue & ","

        CreateSQLField = returnValue

    End Function

    ''' <summary>
    ''' Returns the default as a parenthesized SQL expression, or the text "&lt;null&gt;" when no
    ''' default applies. For example, a'b becomes ('a''b') and a Bit "False" becomes (0).
    ''' </summary>
    Friend Function DefaultString() As String
        If Len(_defaultValue) > 0 Then
            If _fType = SAFDataType.SAFDT_Date AndAlso _defaultValue = "date()" Then
                Return "(convert(datetime,convert(char(10),getdate(),101)))"
            End If
            Select Case _fType
                Case SAFDataType.SAFDT_Date, SAFDataType.SAFDT_String, SAFDataType.SAFDT_Array, SAFDataType.SAFDT_WString, SAFDataType.SAFDT_MString
                    Return "('" & Replace(_defaultValue, "'", "''") & "')"
                Case SAFDataType.SAFDT_Bit
                    If _defaultValue = "0" OrElse _defaultValue = "False" Then
                        Return "(0)"
                    Else
                        Return "(1)"
                    End If
                Case Else
                    ' Time, UID and numeric defaults are returned unquoted.
                    Return "(" & _defaultValue & ")"
            End Select

        Else    'No Default value has been added
            ' Unlike CreateSQLField, only the "ID" prefix suppresses the default here, and every
            ' Array, max BLOB or not, gets ('').
            If Left(_name, 2) <> "ID" AndAlso _indexType <> IndexTypeEnum.indexSorted Then
                Select Case _fType
                    Case SAFDataType.SAFDT_String, SAFDataType.SAFDT_MString, SAFDataType.SAFDT_WString, SAFDataType.SAFDT_Array
                        Return "('')"
                    Case SAFDataType.SAFDT_Date, SAFDataType.SAFDT_Time
                        Return "('1899-12-30 00:00:00.000')"
                    Case SAFDataType.SAFDT_Bit
                        Return "(0)"
                    ' UID falls out of the Select and returns "<null>".
                    Case SAFDataType.SAFDT_UID
                        'No default needed.
                    Case Else
                        Return "(0)"
                End Select
            End If
        End If
        Return "<null>"
    End Function
End Class
