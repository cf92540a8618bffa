' Turns field values into typed command parameters, supplies a default value for each field type,
' and resolves dotted link paths to the last linked table. FillParameter picks the parameter type
' and the null or empty substitute from the field's data type. DefaultValue looks up a field's
' type, either directly or through the "LinkedFieldType" command when the field is not local, and
' hands it to TypeDefault. LastLinkID walks linked objects one path segment at a time and writes
' the final link table back into the caller's parameters. Option Compare Text makes the plain
' string comparisons below case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports sPar = Mellaria.SAF.SAFParamsTypeLib
Imports prop = Mellaria.SAF.SAFTypeLibNET.SAFPropertyTypeEnum
Imports Mellaria.SAF.SAFShared
Imports Mellaria.SAF.SAFSQLClient
Imports System.Data.SqlClient

Partial Public Class SAFSQLObjImpl
    Implements ISAFObject, IDisposable

    ''' <summary>
    ''' The parameter name is the index prefixed with "@"; a data type not listed below leaves Type
    ''' and Value unset.
    ''' </summary>
    Private Function FillParameter(ByVal index As String, ByVal t As SAFDataType, ByVal value As Object) As Parameter
        Dim pa As New Parameter
        pa.Name = "@" & index
        Select Case t
            Case SAFDataType.enFInteger, SAFDataType.enFIndexOn, SAFDataType.enFShortMemo
                pa.Type = TypeEnum.adInteger
                ' Because of Option Compare Text, "id" and "i_" prefixes match too; for these
                ' names Nothing becomes DBNull so the column can stay null, while DBNull is passed
                ' on unchanged.
                If Left(index, 2) = "ID" OrElse Left(index, 2) = "I_" Then 'A changement du type interger vers autre chose
                    pa.Value = If(value Is Nothing, DBNull.Value, value)
                Else
                    ' Other integer-like names never receive null: DBNull, Nothing or an empty
                    ' string all become 0.
                    pa.Value = If(IsDBNull(value) OrElse value Is Nothing OrElse String.IsNullOrEmpty(CStr(value)), 0, value)
                End If
            Case SAFDataType.enFLongMemo, SAFDataType.enFPict, SAFDataType.enFHClip
                pa.Type = TypeEnum.adVarBinary
                ' An empty value ("", Nothing, DBNull) becomes an empty byte array.
                If Convert.ToString(value) = "" Then value = New Byte() {}
                pa.Size = CType(value, Byte()).Length
                pa.Value = value
            Case SAFDataType.enFBoolean, SAFDataType.enFSet
                pa.Type = TypeEnum.adTinyInt
                pa.Value = If(IsDBNull(value) Or value Is Nothing, 0, value)
            Case SAFDataType.enFText, SAFDataType.enFBigText
                ' Text given as a byte array is sent as binary with its own length, so byte
                ' content goes through without conversion to a string.
                If TypeOf value Is Byte() Then
                    pa.Type = TypeEnum.adVarBinary
                    pa.Size = CType(value, Byte()).Length
                    pa.Value = value
                Else
                    pa.Type = TypeEnum.adVarWChar
                    pa.Value = If(IsDBNull(value) Or value Is Nothing, "", value)
                    ' Size is the character count of the final string, so an empty or null value
                    ' gives size 0.
                    pa.Size = CType(pa.Value, String).Length
                End If
            Case SAFDataType.enFCurrency
                pa.Type = TypeEnum.adCurrency
                pa.Value = If(IsDBNull(value) Or value Is Nothing, 0, value)
            Case SAFDataType.enFDate, SAFDataType.enFSortArray
                pa.Type = TypeEnum.adDate
                ' Missing dates fall back to the same fixed date that TypeDefault returns for date
                ' types.
                pa.Value = If(IsDBNull(value) Or value Is Nothing, DateSerial(1899, 12, 30), value)
            Case SAFDataType.enFDateTime
                pa.Type = TypeEnum.adDBTimeStamp
                pa.Value = If(IsDBNull(value) Or value Is Nothing, DateSerial(1899, 12, 30), value)
            Case SAFDataType.enFTime, SAFDataType.enFUSTime
                pa.Type = TypeEnum.adNumeric
                pa.Value = If(IsDBNull(value) Or value Is Nothing, 0, value)
            Case SAFDataType.enFReal, SAFDataType.enFLString, SAFDataType.enFLLString
                pa.Type = TypeEnum.adDouble
                pa.Value = If(IsDBNull(value) Or value Is Nothing, 0, value)
            Case SAFDataType.enFGuid
                pa.Type = TypeEnum.adUniqueIdentifier
                pa.Value = DBNull.Value
                ' A string that does not parse as a Guid leaves the value as DBNull rather than
                ' failing.
                If TypeOf value Is String Then
                    Dim parsedGuid As Guid
                    If Guid.TryParse(CStr(value), parsedGuid) Then pa.Value = parsedGuid
                Else
                    pa.Value = value
                End If
            Case SAFDataType.enFPad
                pa.Type = TypeEnum.adLongVarWChar
                pa.Value = If(IsDBNull(value) Or value Is Nothing, "", value)
        End Select
        Return pa
    End Function

    Private Shared Function TypeDefault(ByVal ftype As SAFDataType) As Object
        Select Case ftype
            ' These numeric-like types default to 0, in line with the 0 substitutes used in
            ' FillParameter.
            Case SAFDataType.enFSet, SAFDataType.enFInteger, SAFDataType.enFIndexOn, SAFDataType.enFCurrency, SAFDataType.enFReal, SAFDataType.enFLString, _
                    SAFDataType.enFShortMemo, SAFDataType.enFTime, SAFDataType.enFUSTime, SAFDataType.enFLLString
                Return 0
            Case SAFDataType.enFLongMemo, SAFDataType.enFText, SAFDataType.enFPict, SAFDataType.enFPad, SAFDataType.enFGuid, _
                    SAFDataType.enFHClip, SAFDataType.enFBigText
                Return ""
            Case SAFDataType.enFDate, SAFDataType.enFSortArray, SAFDataType.enFDateTime
                Return New Date(1899, 12, 30)
            Case SAFDataType.enFBoolean
                Return False
            Case Else

        End Select
        ' Types handled by no case, including Case Else, also get an empty string.
        Return ""
    End Function

    Private Function DefaultValue(ByVal index As String) As Object
        Dim f As ISAFField
        Dim ft As SAFDataType
        ' Direct field access is switched on only for this lookup and switched back off at the
        ' end.
        _fields.Attributes(ISAFFieldsAttributeEnum.oagFieldGetDirectAccess) = True
        f = _fields(index)
        ' When the field is not local, its type comes from the "LinkedFieldType" command, which is
        ' given the index under "Field".
        If f Is Nothing Then
            Dim Param As ISAFParams
            Param = _safConnect.Parent.newISAFParams
            SAFServFunctions.ParamsValue(Param, "Field") = index
            ft = CInt(Execute("LinkedFieldType", Param, 0))
            DefaultValue = TypeDefault(ft)
        Else
            DefaultValue = TypeDefault(f.FType)
        End If
        _fields.Attributes(ISAFFieldsAttributeEnum.oagFieldGetDirectAccess) = False
    End Function

    Private Function LastLinkID(ByRef pParams As ISAFParams) As String
        Dim i As Integer
        Dim O As ISAFObject
        Dim F As ISAFField = Nothing 'champ contenant l'ID 
        Dim r() As String
        Dim toReturn As String = ""
        Dim s As String = Convert.ToString(SAFServFunctions.ParamsValue(pParams, "Field"))
        ' A path without a dot has no link to follow, so "" is returned and "LastLinkTable" is
        ' left unset.
        If InStr(1, s, ".", CompareMethod.Binary) = 0 Then Return ""
        r = Split(s, ".") 'séparation du lien
        'parcours des dépendances
        O = _parent
        ' Each segment before the last selects a field on the current object, and that field's
        ' link object becomes the next object. For "A.B.C", F ends as field B of A's linked
        ' object.
        For i = 0 To UBound(r) - 1
            F = O.Fields(r(i))
            If i = UBound(r) - 1 Then Exit For
            O = _safSQLConn.CachedISAFObject(_safSQLConn.LinkOBName(Me, F.LinkObject, "", ""))
        Next i
        'calcul du chemin complet
        For i = 0 To UBound(r) - 2
            ' Every segment except the last two is kept as a prefix, so "A.B.C" gives "A." and
            ' "A.B" gives no prefix.
            toReturn = toReturn & r(i) & "."
        Next i
        ' The last segment is replaced by the link property of the last field found, so "A.B.C"
        ' returns "A." followed by B's link property.
        toReturn = toReturn & F.LinkProperty.Value
        SAFServFunctions.ParamsValue(pParams, "LastLinkTable") = F.LinkObject
        Return toReturn
    End Function

End Class
