' Holds one named property as a COM-visible ISAFProperty: its name, parent name, string value and
' data type, each stored in a plain backing field.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' AutoDual exposes the class interface to COM clients for both early and late binding, and the
''' ProgId lets them create the object by name.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), Guid("F1B2111F-736E-438B-B373-FAC4E22ABD62"),
 ComVisible(True), ProgId("SAFSQLConnect_NET.SAFSQLProperty")>
Public Class SAFSQLProperty
    Implements ISAFProperty

    ''' <summary>
    ''' The string fields start as empty strings, so they read as "" rather than Nothing until
    ''' assigned.
    ''' </summary>
    Private _name As String = ""
    Public Property Name As String Implements ISAFProperty.Name
        Get
            Return _name
        End Get
        Set(newValue As String)
            _name = newValue
        End Set
    End Property

    Private _parentName As String = ""

    Public Property ParentName As String Implements ISAFProperty.ParentName
        Get
            Return _parentName
        End Get
        Set(value As String)
            _parentName = value
        End Set
    End Property

    Private _value As String = ""
    Public Property Value As String Implements ISAFProperty.Value
        Get
            Return _value
        End Get
        Set(newValue As String)
            _value = newValue
        End Set
    End Property

    ''' <summary>
    ''' FType is DataTypeUDF until set.
    ''' </summary>
    Private _type As SAFDataType = SAFDataType.DataTypeUDF
    Public Property FType As SAFDataType Implements ISAFProperty.FType
        Get
            Return _type
        End Get
        Set(newValue As SAFDataType)
            _type = newValue
        End Set
    End Property
End Class
