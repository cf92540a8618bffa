Option Compare Text

#Region "Imported Namespaces"

'data access
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFSQLClient


#End Region

Imports System.Reflection
Imports System.Globalization


Partial Public Class SAFSQLObjImpl
    Implements ISAFObject
    Implements IDisposable



#Region "Data Methods"

#Region "Property Let"
#End Region

#End Region

End Class
