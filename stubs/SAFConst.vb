' Stand-in for the framework's constant table SAFConst, which src/ names without importing it: each
' member carries the value of the type library's member it stands for.
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.ServFunctions
    Public NotInheritable Class SAFConst
        Public Enum SAFDataType
            adNText = SAFTypeLibNET.SAFDataType.SAFDT_String
            adSAFUnknown = SAFTypeLibNET.SAFDataType.SAF_OBJECT
        End Enum
        ''' <summary>Field kinds that no table column stands for; nothing in the plug-in sets them.</summary>
        Public Enum SAFFieldAttribute
            acIsBirthDayString = 9001
            acIsTelephoneAreaCodesString = 9002
            acIsAggregate = 9003
        End Enum
        Public Enum SAFFieldLinkAttribute
            acLinkIntegrity = 16384
        End Enum
        Public Enum SAFObjectAttribute
            acInheritQuery = ISAFObjectAttributeEnum.sysIsafobjectAttributeInheritQuery
            acRealTableName = ISAFObjectAttributeEnum.sysIsafobjectAttributeRealTableName
            acVirtualAddress = ISAFObjectAttributeEnum.SysIsafobjectTable
        End Enum
    End Class
End Namespace

