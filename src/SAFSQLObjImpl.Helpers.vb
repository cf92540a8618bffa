' Provides shared helpers for SAFSQLObjImpl: finding aggregate-function names and matching
' parentheses in SQL text, rewriting conversion functions into T-SQL CAST/CONVERT syntax, and
' looking up fields, table infos and dictionary entries. Recordsets opened through NewRecordset
' are recorded in the shared OpenObjects map under their hash code, and CloseRecordset removes
' them again, so recordsets should be closed through that helper to keep the map accurate. Because
' Option Compare Text is on, string equality in this file ignores case, including the type
' comparison in CheckRegisterUsage.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Class SAFSQLObjImpl
    Implements ISAFObject
    Implements IDisposable
    Private Shared _loggedAt65 As Boolean

    Private Shared _loggedAt200 As Boolean

    ''' <summary>
    ''' Returns the earliest start position, searched with InWhereStr from pStart, of any of Sum(,
    ''' Avg(, Min(, Max(, Count(, Filter( or Abs(, or 0 if none is found. A candidate replaces Pos
    ''' only when it was found and lies before the current best. For example, Sum( at 10 and Avg( at
    ''' 4 gives 4, while an Avg( that is not found (0) leaves 10.
    ''' </summary>
    Private Shared Function InAggrStr(pString As String, Optional pStart As Integer = 1) As Integer

        Dim Pos, Pos1 As Integer

        Pos = InWhereStr(pString, "Sum(", pStart)
        Pos1 = InWhereStr(pString, "Avg(", pStart)
        If Pos = 0 Or Pos1 < Pos Then
            If Pos1 > 0 Then Pos = Pos1
        End If
        Pos1 = InWhereStr(pString, "Min(", pStart)
        If Pos = 0 Or Pos1 < Pos Then
            If Pos1 > 0 Then Pos = Pos1
        End If
        Pos1 = InWhereStr(pString, "Max(", pStart)
        If Pos = 0 Or Pos1 < Pos Then
            If Pos1 > 0 Then Pos = Pos1
        End If
        Pos1 = InWhereStr(pString, "Count(", pStart)
        If Pos = 0 Or Pos1 < Pos Then
            If Pos1 > 0 Then Pos = Pos1
        End If
        Pos1 = InWhereStr(pString, "Filter(", pStart)
        If Pos = 0 Or Pos1 < Pos Then
            If Pos1 > 0 Then Pos = Pos1
        End If
        Pos1 = InWhereStr(pString, "Abs(", pStart)
        If Pos = 0 Or Pos1 < Pos Then
            If Pos1 > 0 Then Pos = Pos1
        End If

        InAggrStr = Pos
    End Function

    ''' <summary>
    ''' Uses the same earliest-position logic as InAggrStr, but with case-insensitive InStr, and
    ''' looks for each name prefixed by the literal '&lt;&lt;&lt;. The result is the position of the
    ''' leading quote, or 0.
    ''' </summary>
    Private Shared Function InParseAggrStr(pString As String, Optional pStart As Integer = 1) As Integer
        Dim Pos, Pos1 As Integer

        Pos = InStr(pStart, pString, "'<<<Sum(", CompareMethod.Text)
        Pos1 = InStr(pStart, pString, "'<<<Avg(", CompareMethod.Text)
        If Pos = 0 Or Pos1 < Pos Then
            If Pos1 > 0 Then Pos = Pos1
        End If
        Pos1 = InStr(pStart, pString, "'<<<Min(", CompareMethod.Text)
        If Pos = 0 Or Pos1 < Pos Then
            If Pos1 > 0 Then Pos = Pos1
        End If
        Pos1 = InStr(pStart, pString, "'<<<Max(", CompareMethod.Text)
        If Pos = 0 Or Pos1 < Pos Then
            If Pos1 > 0 Then Pos = Pos1
        End If
        Pos1 = InStr(pStart, pString, "'<<<Count(", CompareMethod.Text)
        If Pos = 0 Or Pos1 < Pos Then
            If Pos1 > 0 Then Pos = Pos1
        End If
        Pos1 = InStr(pStart, pString, "'<<<Filter(", CompareMethod.Text)
        If Pos = 0 Or Pos1 < Pos Then
            If Pos1 > 0 Then Pos = Pos1
        End If
        Pos1 = InStr(pStart, pString, "'<<<Abs(", CompareMethod.Text)
        If Pos = 0 Or Pos1 < Pos Then
            If Pos1 > 0 Then Pos = Pos1
        End If

        Return Pos
    End Function

    ''' <summary>
    ''' Removes the recordset from OpenObjects before closing it. On Error Resume Next swallows any
    ''' error from the removal or from Close; a Nothing argument does nothing.
    ''' </summary>
    Private Shared Sub CloseRecordset(pRec As IRecordset)
        On Error Resume Next
        If Not pRec Is Nothing Then
            If OpenObjects.ContainsKey(pRec.GetHashCode) Then
                OpenObjects.Remove(pRec.GetHashCode)
            End If
            pRec.Close()
        End If
    End Sub

    ''' <summary>
    ''' Loaded by FillJoinRec on the first read; later reads return the same recordset while
    ''' _joinRec stays set.
    ''' </summary>
    Private ReadOnly Property JoinRec As SAFSQLClient.IRecordset
        Get
            If _joinRec Is Nothing Then
                FillJoinRec(10)
            End If
            Return _joinRec
        End Get
    End Property

    ''' <summary>
    ''' Returns True when a row of pTableName lists pID in its comma-separated Argument, and the
    ''' field that row names links to this object's _safType according to the row object's
    ''' LinkedTableName. The row must also have a Field ending in .Code or .DXCode and an equality
    ''' or In condition. The four LIKE patterns cover pID in the middle, at the start, at the end or
    ''' alone, so for 7 they match "3,7,9", "7,9", "3,7" and "7" but not "17". Any error trapped to
    ''' Ex yields False.
    ''' </summary>
    Private Function CheckRegisterUsage(pID As Integer, pTableName As String, pRowTable As String) As Boolean
        Dim s As String
        Dim aRowObj As ISAFObject
        Dim recApps As IRecordset
        Dim aTestParams As ISAFParams

        On Error GoTo Ex

        aRowObj = _safConnect.Parent.NewObject(pRowTable)
        recApps = NewRecordset("SELECT Field, Argument FROM " & pTableName _
                                & " WHERE (Field Like '%.Code' OR Field Like '%.DXCode')" _
                                & " AND Condition In ('=', '<>', 'In', 'Not In') AND (Argument LIKE '%," & pID & ",%'" _
                                & " OR Argument LIKE '" & pID & ",%' OR Argument LIKE '%," & pID & "'" _
                                & " OR Argument LIKE '" & pID & "')", 0)
        With recApps
            Do While Not .EOF
                ' Errors while building params or calling LinkedTableName are ignored for this
                ' row; trapping to Ex is restored before the comparison.
                On Error Resume Next
                aTestParams = _safConnect.Parent.newISAFParams

                ParamsValue(aTestParams, "Field") = .FieldValue("Field")
                s = aRowObj.Execute("LinkedTableName", aTestParams, 0)
                On Error GoTo Ex
                If s = _safType Then
                    CheckRegisterUsage = True
                    ' Closing before the early exit also removes the recordset from OpenObjects.
                    CloseRecordset(recApps)
                    Exit Function
                End If
                .MoveNext()
            Loop
        End With
        CloseRecordset(recApps)
        Exit Function
Ex:
        CheckRegisterUsage = False
    End Function

    ''' <summary>
    ''' start is the 1-based position of an opening parenthesis; because str(...) indexes from 0,
    ''' str(start - 1) is that character and x = start is the 0-based index after it. Returns the
    ''' 1-based position of the matching ), or 0 if there is no ( there or no match is found. A
    ''' nested ( recurses, and its 1-based result is also the 0-based index just past the inner ).
    ''' For "CStr(a)" with start 5 it returns 7.
    ''' </summary>
    Private Function MatchParenthesis(str As String, start As Integer) As Integer
        If str(start - 1) = "(" Then
            Dim x As Integer = start
            While x < str.Length
                If str(x) = ")" Then
                    Return x + 1
                Else If str(x) = "(" Then
                    x = MatchParenthesis(str, x + 1)
                    If x = 0 Then Return 0
                Else
                    x += 1
                End If
            End While
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Trims the text, then counts ( minus ) at the positions InWhereStr finds. It appends one )
    ''' for each surplus (, or strips one trailing ) for each surplus ). Only a ) at the very end is
    ''' stripped, so "(a))" becomes "(a)", but a surplus that is not at the end stays.
    ''' </summary>
    Private Shared Function BalanceParenthesis(pStr As String) As String
        Dim i, NParen As Integer

        pStr = Trim(pStr)
        NParen = 0
        i = InWhereStr(pStr, "(", 1)
        Do While i > 0
            NParen = NParen + 1
            i = InWhereStr(pStr, "(", i + 1)
        Loop
        i = InWhereStr(pStr, ")", 1)
        Do While i > 0
            NParen = NParen - 1
            i = InWhereStr(pStr, ")", i + 1)
        Loop
        If NParen > 0 Then
            i = NParen - 1
            Do While i >= 0
                pStr = pStr & ")"
                i = i - 1
            Loop
        Else If NParen < 0 Then
            i = NParen + 1
            Do While i <= 0
                If Right(pStr, 1) = ")" Then
                    pStr = Left(pStr, Len(pStr) - 1)
                End If
                i = i + 1
            Loop
        End If
        BalanceParenthesis = pStr
    End Function

    ''' <summary>
    ''' Returns Nothing when FieldIndex gives -1. Otherwise the _fields entry is looked up by the
    ''' field's Link1Part, or by NewName when Link1Part is empty.
    ''' </summary>
    Private Function GetField(index As String) As ISAFField
        Dim i As Integer = FieldIndex(index)
        If i = -1 Then
            Return Nothing
        End If

        Return _fields.Item(If(String.IsNullOrEmpty(_fieldsColl(i).Link1Part), _fieldsColl(i).NewName, _fieldsColl(i).Link1Part))
    End Function

    ''' <summary>
    ''' Rewrites CStr, CDec, CCur and Date_To_Str calls into CAST/CONVERT expressions, one function
    ''' name at a time. MatchParenthesis receives the position of each call's (, and the text up to
    ''' the matching ) becomes the argument, so "CStr(a)" becomes "CAST(a AS NVARCHAR(4000))". The
    ''' next search resumes at the old closing position within the rewritten string; an unmatched
    ''' call ends the loop for that name.
    ''' </summary>
    Private Function ConvertAccessFunctions(pSQL As String) As String
        Dim Pos, i As Integer
        Dim Condition As String

        Pos = InStr(1, pSQL, "CStr(", CompareMethod.Text)
        Do While Pos > 0
            i = MatchParenthesis(pSQL, Pos + 4)
            If i > 0 Then
                Condition = Mid(pSQL, Pos + 5, i - Pos - 5)
                pSQL = Left(pSQL, Pos - 1) & "CAST(" & Condition & " AS NVARCHAR(4000))" & Mid(pSQL, i + 1)
                Pos = InStr(i, pSQL, "CStr(", CompareMethod.Text)
            Else
                Pos = 0
            End If
        Loop
        Pos = InStr(1, pSQL, "CDec(", CompareMethod.Text)
        Do While Pos > 0
            i = MatchParenthesis(pSQL, Pos + 4)
            If i > 0 Then
                Condition = Mid(pSQL, Pos + 5, i - Pos - 5)
                pSQL = Left(pSQL, Pos - 1) & "CAST(" & Condition & " AS DECIMAL(19, 5))" & Mid(pSQL, i + 1)
                Pos = InStr(i, pSQL, "CDec(", CompareMethod.Text)
            Else
                Pos = 0
            End If
        Loop
        Pos = InStr(1, pSQL, "CCur(", CompareMethod.Text)
        Do While Pos > 0
            i = MatchParenthesis(pSQL, Pos + 4)
            If i > 0 Then
                Condition = Mid(pSQL, Pos + 5, i - Pos - 5)
                pSQL = Left(pSQL, Pos - 1) & "CAST(" & Condition & " AS MONEY)" & Mid(pSQL, i + 1)
                Pos = InStr(i, pSQL, "CCur(", CompareMethod.Text)
            Else
                Pos = 0
            End If
        Loop
        Pos = InStr(1, pSQL, "Date_To_Str(", CompareMethod.Text)
        Do While Pos > 0
            i = MatchParenthesis(pSQL, Pos + 11)
            If i > 0 Then
                Condition = Mid(pSQL, Pos + 12, i - Pos - 12)
                ' The offsets 11 and 12 follow from the 12-character prefix Date_To_Str( ; the
                ' argument is passed to CONVERT with style code 104.
                pSQL = Left(pSQL, Pos - 1) & "CONVERT(NVARCHAR(4000), " & Condition & ", 104)" & Mid(pSQL, i + 1)
                Pos = InStr(i, pSQL, "Date_To_Str(", CompareMethod.Text)
            Else
                Pos = 0
            End If
        Loop

        Return pSQL
    End Function

    ''' <summary>
    ''' Does nothing unless LogOpenObjects is set. It then stores the first 100 characters of the
    ''' query under the recordset's hash code, and leaves an existing entry unchanged. At a
    ''' threshold, all stored queries are written one per line to a randomly named file under
    ''' GetSAFTempPath; errors while writing are swallowed.
    ''' </summary>
    Public Shared Sub RegisterRecordset(pRec As IRecordset)
        Dim l As Integer = 1
        Dim Log As Boolean
        If LogOpenObjects Then
            l = 2
            If Not OpenObjects.ContainsKey(pRec.GetHashCode) Then
                l = 3
                OpenObjects.Add(pRec.GetHashCode, Left(pRec.Query, 100))
                l = 4
            Else
                l = 5
            End If
            l = 6
            Dim count As Integer = OpenObjects.Count
            l = 7
            ' Each threshold is dumped at most once per process: _loggedAt65 marks 65 and _loggedAt200
            ' marks 200, and neither is reset here. The count must equal the threshold when a
            ' recordset is registered.
            If count = 65 OrElse count = 200 Then
                l = 8
                If count = 65 AndAlso Not _loggedAt65 Then
                    l = 9
                    Log = True
                    l = 10
                    _loggedAt65 = True
                    l = 11
                End If
                l = 12
                If count = 200 AndAlso Not _loggedAt200 Then
                    l = 13
                    Log = True
                    l = 14
                    _loggedAt200 = True
                    l = 15
                End If
                l = 16
                If Log Then
                    l = 17
                    Try
                        Dim LogFile = IO.File.CreateText(GetSAFTempPath() & "saf_open_objects_" & count & "_" & IO.Path.GetRandomFileName() & ".txt")
                        l = 18
                        For Each o In OpenObjects.Values
                            l = 19
                            LogFile.WriteLine(o)
                            l = 20
                        Next
                        l = 21
                        LogFile.Close()
                        l = 22
                    Catch
                        l = 23
                    Finally
                        l = 24
                    End Try
                    l = 25
                End If
                l = 26
            End If
            l = 27
        End If
    End Sub

    ''' <summary>
    ''' A table name that contains a space skips the lookup and gives False; otherwise the
    ''' TableInfos value for table and condition is converted with CBool.
    ''' </summary>
    Private Function CheckTableInfos(table As String, condition As String) As Boolean
        If InStr(table, " ", CompareMethod.Text) = 0 Then
            If CBool(ParamsValue(_safConnect.Parent.TableInfos, table, condition)) Then
                CheckTableInfos = True
                Exit Function
            End If
        End If
        CheckTableInfos = False
    End Function

    ''' <summary>
    ''' Every recordset opened here is registered for open-object tracking; closing it with
    ''' CloseRecordset unregisters it.
    ''' </summary>
    Private Function NewRecordset(s As String, Optional l As Integer = 0) As IRecordset
        NewRecordset = _safSQLConn.NewRecordset(s, l, "")
        RegisterRecordset(NewRecordset)
    End Function

    Private Sub SQLExecute(s As String)
        SQLFunctions.Execute(_safSQLConn.connStr, s)
    End Sub

    Private Function SQLGetInt(s As String) As Integer
        Return SQLFunctions.GetInt(_safSQLConn.connStr, s)
    End Function

    ''' <summary>
    ''' Holds naming and link data for one field; GetField picks its lookup key from NewName and
    ''' Link1Part.
    ''' </summary>
    Private Structure FieldInfoType
        Dim OrigName As String
        Dim NewName As String
        Dim LinkQuery As String
        Dim LinkFrom As String
        Dim LinkAlias As String
        Dim LinkBase As String
        Dim Link1Part As String
        Dim Link2Part As String
        Dim IsLink As Boolean
        Dim IsJoin As Boolean
    End Structure

    ''' <summary>
    ''' Looks up the key in upper case, so stored keys must be upper case to match. A found value is
    ''' returned as a string via Convert.ToString, while def comes back unconverted; a Nothing
    ''' dictionary also yields def.
    ''' </summary>
    Private Function GetDictionaryItem(dict As IDictionary(Of String, Object), key As String, def As Object) As Object
        If Not dict Is Nothing AndAlso dict.ContainsKey(key.ToUpperInvariant) Then
            Return Convert.ToString(dict(key.ToUpperInvariant))
        Else
            Return def
        End If
    End Function
End Class
