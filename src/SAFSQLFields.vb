' Keeps a COM-visible collection of SQL field objects keyed by upper-cased field name, so lookups,
' deletes and existence checks ignore case. Add replaces any field already stored under the same
' name. Item raises SAF_E_NOFIELD for an unknown name unless the no-field-check attribute has been
' set through Attributes. Clone builds a new collection holding a clone of each field.
Option Compare Text
Option Explicit On
#Disable Warning BC42016 ' Conversion from 'Integer' to 'Single' may lose precision.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
<ProgId("SAFSQLConnect_NET.SAFSQLField"),
GuidAttribute("068FEA2F-652A-4FB1-BE92-65056049DF99"),
ClassInterfaceAttribute(ClassInterfaceType.AutoDual),
ComVisibleAttribute(True)>
Public Class SAFSQLFields
    Implements ISAFFields
    ''' <summary>
    ''' Every method here upper-cases the key before using it, and the comparer also ignores case,
    ''' so "id" and "ID" name the same entry.
    ''' </summary>
    Private _colFields As Dictionary(Of String, ISAFField) = New Dictionary(Of String, ISAFField)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Set only through Attributes with SAF_FIELDS_NO_FIELD_CHECK; when True, Item returns Nothing
    ''' for an unknown name instead of raising an error.
    ''' </summary>
    Private _noFieldCheck As Boolean

    Public Function Add(ByRef vField As ISAFField) As ISAFField Implements ISAFFields.Add

        ' A field with the same name replaces the earlier one, so adding "Qty" then "QTY" leaves
        ' one entry holding the second field.
        If _colFields.ContainsKey(UCase(vField.Name)) Then
            _colFields.Remove(UCase(vField.Name))
        End If
        _colFields.Add(UCase(vField.Name), vField)

        Add = vField

    End Function

    Function Count() As Integer Implements ISAFFields.Count

        Return _colFields.Count

    End Function

    Function Clone() As ISAFFields Implements ISAFFields.Clone

        Dim vFieldNew As ISAFField
        Dim vField As ISAFField

        Clone = New SAFSQLFields

        With Clone
            For Each vField In _colFields.Values
                ' Each field's Clone result, made under the field's own name, is added to the new
                ' collection.
                vFieldNew = vField.Clone(vField.Name)
                .Add(vFieldNew)
            Next
        End With

    End Function

    Function Delete(ByVal pIndex As Object) As Boolean Implements ISAFFields.Delete

        ' Removing a name that is not present does nothing, and Delete still returns True.
        _colFields.Remove(UCase(pIndex))

        Delete = True
    End Function

    Function Exists(ByVal pName As String) As Boolean Implements ISAFFields.Exists

        Exists = _colFields.ContainsKey(UCase(pName))

    End Function

    Public Function getByValue(ByVal pIndex As Object) As Object Implements ISAFFields.getByValue
        Return Item(pIndex)
    End Function

    <ComVisible(False)>
    Public ReadOnly Property Item(ByVal pIndex As Object) As ISAFField Implements ISAFFields.Item

        Get
            Dim vPrimary As String

            vPrimary = UCase(pIndex)

            If _colFields.ContainsKey(vPrimary) Then
                Return _colFields.Item(vPrimary)
            Else
                ' With the check off, control falls through to the Return Nothing below.
                If Not _noFieldCheck Then
                    Err.Clear()
                    Err.Source = "SAFServer"
                    Err.Description = pIndex & ": " & ErrMessage(SAFServerErrorEnum.SAF_E_NOFIELD)
                    Err.Raise(SAFServerErrorEnum.SAF_E_NOFIELD)
                End If
            End If
            Return Nothing
        End Get
    End Property

    Function GetEnumerator() As System.Collections.IEnumerator Implements ISAFFields.GetEnumerator

        Return _colFields.Values.GetEnumerator
    End Function

    Public Function Clear() As Boolean Implements ISAFFields.Clear

        ' The dictionary is replaced rather than emptied, so collections obtained earlier from
        ' Items keep the old entries.
        _colFields = New Dictionary(Of String, ISAFField)
        Return True

    End Function

    Public Property Attributes(ByVal index As ISAFFieldsAttributeEnum) As Object Implements ISAFFields.Attributes
        Get
            Return Nothing
        End Get
        Set(ByVal value As Object)
            ' Only the no-field-check attribute is stored; other attribute values are ignored, and
            ' the getter returns Nothing for every index.
            Select Case index
                Case ISAFFieldsAttributeEnum.SAF_FIELDS_NO_FIELD_CHECK
                    _noFieldCheck = value
                Case Else

            End Select
        End Set
    End Property

    Public Function newField() As ISAFField Implements ISAFFields.newField
        Return New SAFSQLField
    End Function

    Friend Function Items() As Dictionary(Of String, ISAFField).ValueCollection
        Return _colFields.Values
    End Function
End Class
