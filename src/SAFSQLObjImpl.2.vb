Option Compare Text

Imports System.Collections.Generic
Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.SAFTypeLibNET

Partial Public Class SAFSQLObjImpl
    'attributes

    Public ReadOnly Property Field(ByVal pIndex As String) As Object
        Get
            Dim lIndex As Integer
            Dim lvValue As Object = Nothing
            Dim lField As SAFTypeLibNET.ISAFField

            Dim lTempObj As SAFTypeLibNET.ISAFObject
            Dim lAssObj As SAFTypeLibNET.ISAFObject

            On Error GoTo exitHand

            If Len(pIndex) = 0 Then GoTo exitHand

            ' Names starting with "@" return Nothing without any lookup.
            If AscW(pIndex) = 64 Then Exit Property

            If Me.UseQuickRead Then
                If pIndex = _idField OrElse pIndex = "ID" Then
                    Field = GetID()
                    Exit Property
                End If

                On Error GoTo err1
                lIndex = FieldIndex(pIndex)

                If lIndex = -1 Then Exit Property

                If _fieldsColl(lIndex).IsLink Then
                    lField = _fields(pIndex)
                    GoTo linkObject
                Else
                    ' Fields with this attribute keep their pending values in _updateGDocument,
                    ' all others in _updates.
                    If GetField(pIndex).Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeYLinkChatDoc) Then
                        If _updateGDocument IsNot Nothing Then
                            If _updateGDocument.ContainsKey(pIndex) Then
                                lvValue = _updateGDocument(pIndex)
                                If IsDBNull(lvValue) OrElse lvValue Is Nothing Then
                                    lvValue = DefaultValue(pIndex)
                                End If
                            End If
                        End If
                    Else
                        If _updates IsNot Nothing Then
                            If _updates.ContainsKey(pIndex) Then
                                lvValue = _updates(pIndex)
                                If IsDBNull(lvValue) OrElse lvValue Is Nothing Then
                                    lvValue = DefaultValue(pIndex)
                                End If
                            End If
                        End If
                    End If
' Any error in the pending-value lookup above, or in FieldIndex, lands here with lvValue still
' Nothing, so the read falls back to the record or the default.
err1:
                    On Error GoTo exitHand

                    ' With no pending value, a positioned record continues with the join, link or
                    ' plain read; with no current row, the field default is returned.
                    If IsDBNull(lvValue) OrElse lvValue Is Nothing Then
                        If _rec.BOF OrElse _rec.EOF Then
                            lvValue = DefaultValue(pIndex)
                        Else
                            GoTo nextStep
                        End If
                    End If

                    Field = lvValue
                    Exit Property
                End If
            ElseIf _isISAFObject Then
                GoTo simpleRecordset
            Else
                lIndex = FieldIndex(pIndex)
            End If

nextStep:

            If lIndex < 0 Then Exit Property

            If _fieldsColl(lIndex).IsJoin Then
                Dim recJoin As Mellaria.SAF.SAFSQLClient.IRecordset = Me.JoinRec
                Dim i As Integer
                Dim lID As Integer

                If recJoin Is Nothing Then Return DefaultValue(pIndex)

                'prepare rec
                With recJoin
                    If .BOF AndAlso .EOF Then
                        'no records
                        Return _joinRec.DefaultValue(_fieldsColl(lIndex).NewName)
                    End If

                    lID = GetID()

                    ' Repositioning is skipped when the cursor already sits on this record's ID.
                    If Not (.BOF OrElse .EOF) AndAlso CInt(.Id) = lID Then
                        'this is current record
                    Else
                        .MoveFirst()

                        .Find("ID=" & lID)
                        If .EOF Then
                            'try to get the default record
                            FillJoinRec(10)
                        End If
                    End If

                    'jetzt loesen vom record
                End With

                On Error Resume Next
                i = 0
                ' The read is tried at most four times: i is raised before the test, so attempts
                ' run for i = 1, 2, 3 and 4, and the loop stops when 4 <= 3 fails.
                Do   'problem with SQLODBC... gives Invalid cursor state

                    i = i + 1
                    lvValue = _joinRec.FieldValue(_fieldsColl(lIndex).NewName)

                Loop While Err.Number <> 0 AndAlso i <= 3

                On Error GoTo exitHand

                Field = lvValue
                Exit Property
            ElseIf _fieldsColl(lIndex).IsLink Then
                lField = _fields(pIndex)
            Else
                'Simple Field
                GoTo simpleRecordset
            End If

linkObject:

            Do
                On Error GoTo exitHand

                'LinkFeld: LINK-Object or NORMAL Field?
                lTempObj = lField.ISAFObject
                If lTempObj Is Nothing Then
                    ' The linked object is created once and stored on the field, so later reads
                    ' reuse it with its filter and order.
                    lField.ISAFObject = CreateSAFObject(_safSQLConn.LinkOBName(Me, lField.LinkObject, "", ""))

                    lAssObj = lField.ISAFObject
                    lAssObj.Parent = _parent

                    'eigenschaften
                    lAssObj.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeFilter) = lField.LinkProperty

                    With lField
                        Dim linkProp As SAFTypeLibNET.ISAFProperty = .LinkProperty

                        lAssObj.LinkProperty.Name = linkProp.Name
                        lAssObj.LinkProperty.ParentName = linkProp.Value

                        lAssObj.LinkProperty.FType = linkProp.FType
                        ' An empty link value becomes "" for string links and "0" for other types,
                        ' so the filter always gets a value of the right kind.
                        lAssObj.LinkProperty.Value = If(Len(GetPropertyValue(lField.LinkProperty)) = 0, If(linkProp.FType = SAFDataType.SAFdtString, "", "0"), GetPropertyValue(lField.LinkProperty))
                        linkProp = Nothing

                        lAssObj.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeQuery) = .LinkQuery

                        lAssObj.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeSQL) = "SELECT * FROM " & _safSQLConn.LinkOBName(Me, .LinkObject, "", "") & " WHERE " & .LinkQuery
                        lAssObj.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeOrder) = .LinkOrder
                        lAssObj.Init()
                    End With

                    GoTo objectAssigned

                ElseIf lField.LinkObject = "Field->REFTYPE" Then
                    ' A cached object for a "Field->REFTYPE" link is kept only while its SAFType
                    ' matches the link name resolved now; otherwise it is cleared and the next
                    ' pass creates a new one.
                    If _safSQLConn.LinkOBName(Me, lField.LinkObject, "", "") = lTempObj.SAFType Then
                        lAssObj = lField.ISAFObject
                        Exit Do
                    Else
                        lField.ISAFObject = Nothing
                    End If
                Else
                    lAssObj = lField.ISAFObject
                    Exit Do
                End If
            Loop
            ' Reached only through Exit Do, when an existing linked object is reused; a newly
            ' created object jumps past this requery to objectAssigned.
            _parent.Requery(True, False, False)
objectAssigned:
            Field = lAssObj

            Exit Property

simpleRecordset:
            ' Pending edits take precedence here, and unlike the quick read a pending Nothing or
            ' DBNull is returned as it is.
            If _updates IsNot Nothing Then
                If _updates.ContainsKey(pIndex) Then
                    Field = _updates(pIndex)
                Else
                    Field = _rec.FieldValue(pIndex)
                End If
            Else
                Field = _rec.FieldValue(pIndex)
            End If

            Exit Property
exitHand:
            ' The central handler chooses to retry the failing statement or continue after it; any
            ' other answer ends the property with whatever Field holds.
            Select Case _safSQLConn.SAFObject_Err(DataConn(), _safType & " -> Field_Get(" & pIndex & ")", Erl)
                Case SAFSQLConnect.ErrorResumeEnum.Resume
                    Resume
                Case SAFSQLConnect.ErrorResumeEnum.ResumeNext
                    Resume Next
            End Select
        End Get
    End Property
End Class
