Imports System.Data.SqlClient
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFSQLClient
Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Runtime.InteropServices

Partial Class SAFSQLConnect
    Implements ISAFConnect

#Region "Begin/ Commit/ Rollback Trans"
    Public Overloads Function BeginTrans(Optional ByVal pTransactionIsolation As SAFTransactionType = SAFTransactionType.READ_COMMITTED) As Boolean Implements ISAFConnect.BeginTrans
        On Error Resume Next
        ' Only the outermost call flushes the buffered SQL and sets the isolation level; nested
        ' calls only raise the count.
        If _nestedTransactionCount = 0 Then

            SQLBufferCommit()
            ' A buffered batch that fails here is reported by returning False before anything
            ' begins.
            If Err.Number Then Return False

            Select Case pTransactionIsolation

                Case SAFTransactionType.REPEATABLE_READ

                    ' REPEATABLE_READ becomes SNAPSHOT only when serializable transactions are on
                    ' and the server is not SQL 2000; otherwise the session keeps its current
                    ' level.
                    If _useSerializableTransactions Then

                        If Not _isSQL2000 Then
                            '       snapshot
                            SQLExecute("SET TRANSACTION ISOLATION LEVEL SNAPSHOT", "")
                        End If
                        '   else use READ_COMMITTED
                    Else
                        SQLExecute("SET TRANSACTION ISOLATION LEVEL READ COMMITTED", "")
                    End If

                Case SAFTransactionType.READ_COMMITTED
                    SQLExecute("SET TRANSACTION ISOLATION LEVEL READ COMMITTED", "")

                Case SAFTransactionType.SERIALIZABLE
                    SQLExecute("SET TRANSACTION ISOLATION LEVEL SERIALIZABLE", "")

                Case SAFTransactionType.READ_UNCOMMITTED
                    SQLExecute("SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED", "")

                Case SAFTransactionType.Trans_Snapshot
                    SQLExecute("SET TRANSACTION ISOLATION LEVEL SNAPSHOT", "")

            End Select

            Err.Clear()
            Connection.beginTran(connStr)
        End If

        ' Errors of the isolation level are ignored above; a server transaction that does not
        ' begin adds no level and returns False, and a nested call always adds one.
        If Err.Number = 0 Then
            _nestedTransactionCount += 1
        End If
        _rec = Nothing
        Return Err.Number = 0

    End Function

    Public Overloads Function CommitTrans(Optional ByVal flushOsCacheWrites As Boolean = False) As Boolean Implements ISAFConnect.CommitTrans
        ' The count drops before the test, so only the commit that brings it to zero flushes the
        ' buffer, commits the connection and commits the enlisted objects.
        If _nestedTransactionCount > 0 Then _nestedTransactionCount -= 1

        On Error Resume Next
        If _nestedTransactionCount = 0 Then

            SQLBufferCommit()

            If Err.Number = 0 Then Connection.commitTran()
            ' A failed flush or commit rolls the whole transaction back and returns False.
            If Err.Number Then
                _nestedTransactionCount = 1
                Rollback()
                Return False
            End If

            For Each a As SAFSQLObjImpl In _rSetTransaction.Values
                a.CommitTrans()
            Next

            _rSetTransaction.Clear()

        End If

        On Error GoTo errHandler

        If _nestedTransactionCount = 0 Then
            If _needRefresh IsNot Nothing Then   '   if requery disconnected objects
                If _cachedLinks IsNot Nothing Then
                    ' A failed requery on one cached object does not stop the others.
                    On Error Resume Next
                    For Each link As ISAFObject In _cachedLinks.Values
                        If _needRefresh.ContainsKey(link.SAFType) Then
                            Dim refresh As Boolean = _needRefresh.Item(link.SAFType)
                            If refresh Then
                                link.Requery(True, False, True)
                            End If
                        End If
                    Next
                End If
                ' The stale marks are cleared so each outermost commit requeries them once.
                _needRefresh = Nothing
            End If


        End If
        ' Only the outermost commit resets the session to READ COMMITTED; a nested one keeps the
        ' level of the transaction that is still open.
        If _nestedTransactionCount = 0 Then SQLExecute("SET TRANSACTION ISOLATION LEVEL READ COMMITTED", "")

        Return True
errHandler:
        Select Case SAFObject_Err(DataConn, "CommitTrans", Erl())

            Case ErrorResumeEnum.Resume
                Resume

            Case ErrorResumeEnum.ResumeNext
                Resume Next

            Case Else
                Debugger.Break()
                Return False

        End Select

    End Function

    Public Function Rollback() As Boolean Implements ISAFConnect.Rollback
        On Error Resume Next

        If _nestedTransactionCount > 0 Then
            ' Rollback drops the buffered SQL instead of sending it.
            _sqlBuffer = ""
            Connection.rollbackTran()

            ' The server transaction is rolled back at every level, so no level stays open.
            _nestedTransactionCount = 0

            For Each a As SAFSQLObjImpl In _rSetTransaction.Values
                a.RollBack()
            Next
            _rSetTransaction.Clear()
        End If

        SQLExecute("SET TRANSACTION ISOLATION LEVEL READ COMMITTED", "")
        Return True

    End Function



#End Region
End Class
