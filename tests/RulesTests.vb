Imports Mellaria.SAF.SAFSQLServer

' Rules that need no database: column types, error texts.
Public Class RulesTests

    Private Shared Function Column(dbType As String, size As Integer) As SAFSQLField
        Dim f As New SAFSQLField With {.Name = "Col", .Size = size}
        f.Attributes(ISAFFieldAttributeEnum.SAFFieldDatabaseType) = dbType
        Return f
    End Function

    <Fact>
    Public Sub DatabaseTypesMapToFTypeAndBackIntoCreateTable()
        Dim f = Column("nvarchar(20)", 20)
        Assert.Equal(SAFDataType.SAFDT_MString, f.FType)
        Assert.Equal("[Col] nvarchar(20) DEFAULT '' NULL,", f.CreateSQLField())
        f = Column("int", 0)
        Assert.Equal(SAFDataType.SAFDT_I4, f.FType)
        Assert.Equal("[Col] int DEFAULT 0 NULL,", f.CreateSQLField())
        f = Column("datetime", 0)
        Assert.Equal(SAFDataType.SAFDT_Date, f.FType)
        Assert.Equal("[Col] datetime DEFAULT { d '1899-12-30'} NULL,", f.CreateSQLField())
        f = Column("ntext", 0)
        Assert.Equal(SAFDataType.SAFDT_String, f.FType)
        Assert.Equal("[Col] ntext DEFAULT '' NULL,", f.CreateSQLField())
    End Sub

    <Fact>
    Public Sub PrimaryKeyIdentityColumnIsNotNull()
        Dim f = Column("int", 0)
        f.Name = "ID"
        f.IndexType = IndexTypeEnum.indexPrimary
        f.Attributes(ISAFFieldAttributeEnum.SAFFieldIsAutoIncr) = True
        Assert.Equal("[ID] int NOT NULL IDENTITY(1, 1) CONSTRAINT PK_T PRIMARY KEY,", f.CreateSQLField("T"))
    End Sub

    <Fact>
    Public Sub ErrMessageFollowsTheConnectionLanguage()
        Dim conn As New SAFSQLConnect()
        conn.Attributes(ISAFConnectAttributeEnum.connLanguage) = SAFLanguageEnum.SAFEnglish
        Assert.Equal("User not found", SQLGlobals.ErrMessage(SAFServerErrorEnum.SAFServer_WrongUser))
        conn.Attributes(ISAFConnectAttributeEnum.connLanguage) = SAFLanguageEnum.SAFEstonian
        Assert.Equal("Kasutajat ei ole kasutajate loetelus", SQLGlobals.ErrMessage(SAFServerErrorEnum.SAFServer_WrongUser))
        conn.Attributes(ISAFConnectAttributeEnum.connLanguage) = SAFLanguageEnum.SAFEnglish
    End Sub

End Class
