' Stand-in for the framework's client-side record set (ADO-like): rows held in memory, bookmarks,
' Find/Filter with ADO criteria, client-side AddNew/Update/Delete, field access by case-insensitive name.
Namespace Mellaria.SAF.SAFSQLClient

    Public Interface IRecordset
        ReadOnly Property EOF As Boolean
        ReadOnly Property BOF As Boolean
        Property Bookmark As Integer
        Property AbsolutePosition As Integer
        ReadOnly Property RecordCount As Integer
        ReadOnly Property FieldCount As Integer
        ReadOnly Property IsAdded As Boolean
        ReadOnly Property Id As Integer
        ReadOnly Property Query As String
        Property FieldValue(name As String) As Object
        Property FieldValue(index As Integer) As Object
        Function StrField(name As String) As String
        Function StrField(index As Integer) As String
        Function IsNull(name As String) As Boolean
        Function DefaultValue(name As String) As Object
        Function FieldName(index As Integer) As String
        Function FieldType(index As Integer) As String
        Function FieldIndex(name As String) As Integer
        Sub MoveFirst()
        Sub MoveLast()
        Sub MoveNext()
        Sub MovePrevious()
        Sub Move(offset As Integer, Optional start As Integer = -1)
        Function Find(criteria As String) As Boolean
        Function FindNext(criteria As String) As Boolean
        Function Filter(criteria As String) As Boolean
        Function GetFilter() As String
        Function GetRows(rows As Integer, fields As String()) As Object(,)
        Function GetKeyValues() As IDictionary(Of String, Object)
        Sub AddNew()
        Sub Update()
        Sub CancelUpdate()
        Sub Delete()
        Sub Close()
    End Interface

    Public Class Recordset
        Implements IRecordset

        Private Class Row
            Public Bm As Integer
            Public V As Object()
            Public Old As Object()
            Public Added As Boolean
        End Class

        Private ReadOnly _sql As String
        Private _cols As New List(Of String)
        Private _types As New List(Of String)
        Private ReadOnly _all As New List(Of Row)
        Private _view As New List(Of Row)
        Private _pos As Integer
        Private _before As Integer
        Private _filter As String = ""
        Private _closed As Boolean

        Public Sub New(connStr As String, sql As String, Optional level As Integer = 0)
            _sql = sql
            Dim n = 0
            For Each r In Server.Run(connStr, sql, Nothing)
                If r.Cols Is Nothing Then Continue For
                n += 1
                If n >= Math.Max(level, 1) Then
                    _cols = r.Cols : _types = r.Types
                    For Each v In r.Rows
                        _all.Add(New Row With {.Bm = _all.Count + 1, .V = v})
                    Next
                    Exit For
                End If
            Next
            _view = _all.ToList()
        End Sub

        Private ReadOnly Property Cur As Row
            Get
                If _closed OrElse _pos < 0 OrElse _pos >= _view.Count Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
                Return _view(_pos)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements IRecordset.EOF
            Get
                Return _closed OrElse _pos >= _view.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements IRecordset.BOF
            Get
                Return _closed OrElse _pos < 0 OrElse _view.Count = 0
            End Get
        End Property

        Public Property Bookmark As Integer Implements IRecordset.Bookmark
            Get
                Return Cur.Bm
            End Get
            Set(value As Integer)
                Dim i = _view.FindIndex(Function(r) r.Bm = value)
                If i < 0 Then Throw New ArgumentException("Bookmark is invalid.")
                _pos = i
            End Set
        End Property

        Public Property AbsolutePosition As Integer Implements IRecordset.AbsolutePosition
            Get
                Return If(EOF OrElse BOF, -1, _pos + 1)
            End Get
            Set(value As Integer)
                _pos = Math.Min(Math.Max(value - 1, -1), _view.Count)
            End Set
        End Property

        Public ReadOnly Property RecordCount As Integer Implements IRecordset.RecordCount
            Get
                Return If(_closed, 0, _view.Count)
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer Implements IRecordset.FieldCount
            Get
                Return _cols.Count
            End Get
        End Property

        Public ReadOnly Property IsAdded As Boolean Implements IRecordset.IsAdded
            Get
                Return Not (EOF OrElse BOF) AndAlso _view(_pos).Added
            End Get
        End Property

        Public ReadOnly Property Id As Integer Implements IRecordset.Id
            Get
                Dim v = FieldValue("ID")
                Return If(v Is Nothing, 0, CInt(v))
            End Get
        End Property

        Public ReadOnly Property Query As String Implements IRecordset.Query
            Get
                Return _sql
            End Get
        End Property

        Public Function FieldIndex(name As String) As Integer Implements IRecordset.FieldIndex
            Return _cols.FindIndex(Function(c) String.Equals(c, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function Idx(name As String) As Integer
            Dim i = FieldIndex(name)
            If i < 0 Then Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & name)
            Return i
        End Function

        Public Property FieldValue(name As String) As Object Implements IRecordset.FieldValue
            Get
                Return FieldValue(Idx(name))
            End Get
            Set(value As Object)
                FieldValue(Idx(name)) = value
            End Set
        End Property

        Public Property FieldValue(index As Integer) As Object Implements IRecordset.FieldValue
            Get
                Dim v = Cur.V(index)
                Return If(IsDBNull(v), Nothing, v)
            End Get
            Set(value As Object)
                Dim r = Cur
                If r.Old Is Nothing Then r.Old = CType(r.V.Clone(), Object())
                r.V(index) = If(value, DBNull.Value)
            End Set
        End Property

        Public Function StrField(name As String) As String Implements IRecordset.StrField
            Return StrField(Idx(name))
        End Function

        Public Function StrField(index As Integer) As String Implements IRecordset.StrField
            Dim v = FieldValue(index)
            Return If(v Is Nothing, "", Convert.ToString(v))
        End Function

        Public Function IsNull(name As String) As Boolean Implements IRecordset.IsNull
            Return IsDBNull(Cur.V(Idx(name)))
        End Function

        Public Function DefaultValue(name As String) As Object Implements IRecordset.DefaultValue
            Select Case Engine.Kind(_types(Idx(name)))
                Case "n" : Return 0
                Case "d" : Return New Date(1899, 12, 30)
                Case "t" : Return ""
            End Select
            Return Nothing
        End Function

        Public Function FieldName(index As Integer) As String Implements IRecordset.FieldName
            Return _cols(index)
        End Function

        Public Function FieldType(index As Integer) As String Implements IRecordset.FieldType
            Return _types(index)
        End Function

        Private Sub Go(p As Integer)
            Dim r = If(_pos >= 0 AndAlso _pos < _view.Count, _view(_pos), Nothing)
            If r IsNot Nothing Then r.Old = Nothing
            _pos = Math.Min(Math.Max(p, -1), _view.Count)
        End Sub

        Public Sub MoveFirst() Implements IRecordset.MoveFirst
            Go(0)
        End Sub

        Public Sub MoveLast() Implements IRecordset.MoveLast
            Go(_view.Count - 1)
        End Sub

        Public Sub MoveNext() Implements IRecordset.MoveNext
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True.")
            Go(_pos + 1)
        End Sub

        Public Sub MovePrevious() Implements IRecordset.MovePrevious
            If BOF AndAlso _pos < 0 Then Throw New InvalidOperationException("Either BOF or EOF is True.")
            Go(_pos - 1)
        End Sub

        Public Sub Move(offset As Integer, Optional start As Integer = -1) Implements IRecordset.Move
            Dim p = _pos
            If start <> -1 Then
                p = _view.FindIndex(Function(r) r.Bm = start)
                If p < 0 Then Throw New ArgumentException("Bookmark is invalid.")
            End If
            Go(p + offset)
        End Sub

        Private Function Seek(criteria As String, from As Integer) As Boolean
            Dim test = New Criteria(criteria, AddressOf FieldIndex).Test
            For i = Math.Max(from, 0) To _view.Count - 1
                If test(_view(i).V) Then Go(i) : Return True
            Next
            Go(_view.Count)
            Return False
        End Function

        Public Function Find(criteria As String) As Boolean Implements IRecordset.Find
            Return Seek(criteria, 0)
        End Function

        Public Function FindNext(criteria As String) As Boolean Implements IRecordset.FindNext
            Return Seek(criteria, _pos + 1)
        End Function

        Public Function Filter(criteria As String) As Boolean Implements IRecordset.Filter
            Try
                If String.IsNullOrWhiteSpace(criteria) Then
                    _view = _all.ToList()
                Else
                    Dim test = New Criteria(criteria, AddressOf FieldIndex).Test
                    _view = _all.Where(Function(r) test(r.V)).ToList()
                End If
                _filter = If(criteria, "")
                _pos = 0 : _closed = False
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function GetFilter() As String Implements IRecordset.GetFilter
            Return _filter
        End Function

        Public Function GetRows(rows As Integer, fields As String()) As Object(,) Implements IRecordset.GetRows
            Dim ix = fields.Select(Function(f) Idx(f)).ToArray()
            If _pos < 0 Then _pos = 0
            Dim n = Math.Max(0, Math.Min(If(rows < 0, Integer.MaxValue, rows), _view.Count - Math.Max(_pos, 0)))
            If EOF Then n = 0
            Dim a(n - 1, ix.Length - 1) As Object
            For i = 0 To n - 1
                For j = 0 To ix.Length - 1
                    a(i, j) = _view(_pos).V(ix(j))
                Next
                Go(_pos + 1)
            Next
            Return a
        End Function

        Public Function GetKeyValues() As IDictionary(Of String, Object) Implements IRecordset.GetKeyValues
            Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each r In _view
                Dim k = Convert.ToString(r.V(0)).ToUpperInvariant()
                If Not d.ContainsKey(k) Then d(k) = If(IsDBNull(r.V(1)), Nothing, r.V(1))
            Next
            Return d
        End Function

        Public Sub AddNew() Implements IRecordset.AddNew
            _before = _pos
            Dim r As New Row With {.Bm = If(_all.Count = 0, 1, _all.Max(Function(x) x.Bm) + 1), .V = Enumerable.Repeat(CObj(DBNull.Value), _cols.Count).ToArray(), .Added = True}
            _all.Add(r) : _view.Add(r)
            _pos = _view.Count - 1
        End Sub

        ' An added row stays "added" until Update; CancelUpdate drops it and goes back to the row
        ' that was current before AddNew.
        Public Sub Update() Implements IRecordset.Update
            Dim r = Cur
            r.Old = Nothing : r.Added = False
        End Sub

        Public Sub CancelUpdate() Implements IRecordset.CancelUpdate
            Dim r = Cur
            If r.Added Then
                _all.Remove(r) : _view.RemoveAt(_pos) : _pos = Math.Min(_before, _view.Count)
            ElseIf r.Old IsNot Nothing Then
                r.V = r.Old : r.Old = Nothing
            End If
        End Sub

        Public Sub Delete() Implements IRecordset.Delete
            Dim r = Cur
            _all.Remove(r) : _view.RemoveAt(_pos)
            ' The row leaves both lists at once and the position steps back one, so MoveNext lands
            ' on the row after it; in ADO the deleted record stays current until the cursor moves.
            _pos -= 1
        End Sub

        Public Sub Close() Implements IRecordset.Close
            ' Close only sets a flag: EOF and BOF then read True, RecordCount reads 0, and a later
            ' Filter clears the flag again, whereas ADO throws on these members once a record set
            ' is closed.
            _closed = True
        End Sub
    End Class

    ' A record set of a query "SELECT ID FROM ...": Id is its first column.
    Public Class IDRecordset
        Inherits Recordset

        Public Sub New(connStr As String, sql As String, Optional level As Integer = 0)
            MyBase.New(connStr, sql, level)
        End Sub
    End Class

    ' An ADO filter / find criteria: col op value joined with AND / OR, parentheses; op is = <> < > <= >= LIKE (* or % wildcards).
    Friend Class Criteria
        Private ReadOnly _t As List(Of String)
        Private _i As Integer
        Private ReadOnly _col As Func(Of String, Integer)
        Public ReadOnly Test As Func(Of Object(), Boolean)

        Public Sub New(s As String, col As Func(Of String, Integer))
            _t = Regex.Matches(s, "'(?:[^']|'')*'|#[^#]*#|\[[^\]]*\]|<>|<=|>=|!=|[=<>()]|[^\s=<>()!']+").Cast(Of Match)().Select(Function(m) m.Value).ToList()
            _col = col
            Test = OrExpr()
            If _i < _t.Count Then Throw New ArgumentException("Bad filter criteria: " & s)
        End Sub

        Private Function Peek() As String
            Return If(_i < _t.Count, _t(_i), "")
        End Function

        ''' <summary>
        ''' AND binds tighter than OR here, and any parenthesised group is accepted, while ADO gives
        ''' AND and OR no precedence and rejects an OR group joined to another clause by AND.
        ''' </summary>
        Private Function OrExpr() As Func(Of Object(), Boolean)
            Dim a = AndExpr()
            While Peek().Equals("OR", StringComparison.OrdinalIgnoreCase)
                _i += 1
                Dim l = a, r = AndExpr()
                a = Function(v) l(v) OrElse r(v)
            End While
            Return a
        End Function

        Private Function AndExpr() As Func(Of Object(), Boolean)
            Dim a = Term()
            While Peek().Equals("AND", StringComparison.OrdinalIgnoreCase)
                _i += 1
                Dim l = a, r = Term()
                a = Function(v) l(v) AndAlso r(v)
            End While
            Return a
        End Function

        Private Function Term() As Func(Of Object(), Boolean)
            If Peek() = "(" Then
                _i += 1
                Dim e = OrExpr()
                _i += 1
                Return e
            End If
            Dim name = Peek().Trim("["c, "]"c, "'"c) : _i += 1
            Dim op = Peek().ToUpperInvariant() : _i += 1
            If op = "NOT" Then op = "NOT " & Peek().ToUpperInvariant() : _i += 1
            Dim lit = Peek() : _i += 1
            Dim c = _col(name)
            If c < 0 Then Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & name)
            If lit.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then
                Return Function(v) IsDBNull(v(c)) = (op = "=" OrElse op = "IS")
            End If
            Dim val As Object = lit
            If lit.StartsWith("'") Then
                val = lit.Substring(1, lit.Length - 2).Replace("''", "'")
            ElseIf lit.StartsWith("#") Then
                val = Date.Parse(lit.Trim("#"c), Globalization.CultureInfo.InvariantCulture)
            Else
                Dim d As Double
                If Double.TryParse(lit, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then val = d
            End If
            If op.EndsWith("LIKE") Then
                ' The pattern may put * or % anywhere and matches case-insensitively, while an ADO
                ' Filter accepts these wildcards only at the end or at both ends of the value.
                Dim re = New Regex("^" & Regex.Escape(CStr(val)).Replace("\*", ".*").Replace("%", ".*") & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Dim neg = op.StartsWith("NOT")
                Return Function(v) Not IsDBNull(v(c)) AndAlso re.IsMatch(Convert.ToString(v(c))) <> neg
            End If
            Return Function(v)
                       If IsDBNull(v(c)) Then Return False
                       Dim k = Cmp(v(c), val)
                       Select Case op
                           Case "=" : Return k = 0
                           Case "<>", "!=" : Return k <> 0
                           Case "<" : Return k < 0
                           Case ">" : Return k > 0
                           Case "<=" : Return k <= 0
                           Case ">=" : Return k >= 0
                       End Select
                       Throw New ArgumentException("Bad filter operator: " & op)
                   End Function
        End Function

        Friend Shared Function Cmp(a As Object, b As Object) As Integer
            Dim inv = Globalization.CultureInfo.InvariantCulture
            If TypeOf b Is Double Then
                Dim d As Double
                If TypeOf a Is String Then
                    If Double.TryParse(CStr(a), Globalization.NumberStyles.Float, inv, d) Then Return d.CompareTo(b)
                ElseIf Not TypeOf a Is Date Then
                    Return Convert.ToDouble(a, inv).CompareTo(b)
                End If
            ElseIf TypeOf b Is Date AndAlso TypeOf a Is Date Then
                Return CDate(a).CompareTo(b)
            End If
            Return String.Compare(Convert.ToString(a, inv), Convert.ToString(b, inv), StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

End Namespace
