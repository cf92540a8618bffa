' Stand-in for the framework's server function library (Mellaria.SAF.ServFunctions): the helpers
' that src/ calls, with their behaviour worked out from the callers.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        ''' <summary>The node at the path below p, created on the way when create is set.</summary>
        Private Function Node(p As ISAFParams, path() As String, create As Boolean) As SAFParams
            Dim n = TryCast(p, SAFParams)
            For Each key In path
                If n Is Nothing Then Return Nothing
                n = n.Child(key, create)
            Next
            Return n
        End Function

        ''' <summary>The value at the path (Nothing when there is none); setting it creates the path.</summary>
        Public Property ParamsValue(p As ISAFParams, ParamArray path() As String) As Object
            Get
                Dim n = Node(p, path, False)
                Return If(n Is Nothing, Nothing, n.Value)
            End Get
            Set(value As Object)
                Node(p, path, True).Value = value
            End Set
        End Property

        ''' <summary>The node at the path, or Nothing.</summary>
        Public Function ParamsObject(p As ISAFParams, ParamArray path() As String) As ISAFParams
            Return Node(p, path, False)
        End Function

        ''' <summary>How many items stand under the path.</summary>
        Public Function ParamsCount(p As ISAFParams, ParamArray path() As String) As Integer
            Dim n = Node(p, path, False)
            Return If(n Is Nothing, 0, n.Count)
        End Function

        ''' <summary>The 1-based position of pFind in pWhere from pStart, outside quoted text, case-insensitive; 0 when it is not there.</summary>
        Public Function InWhereStr(pWhere As String, pFind As String, Optional pStart As Integer = 1) As Integer
            Dim quote As Char = Nothing
            If pWhere Is Nothing OrElse String.IsNullOrEmpty(pFind) Then Return 0
            For i = Math.Max(pStart, 1) - 1 To pWhere.Length - pFind.Length
                Dim c = pWhere(i)
                If quote <> Nothing Then
                    If c = quote Then quote = Nothing
                ElseIf c = "'"c OrElse c = """"c Then
                    quote = c
                ElseIf String.Compare(pWhere, i, pFind, 0, pFind.Length, StringComparison.OrdinalIgnoreCase) = 0 Then
                    Return i + 1
                End If
            Next
            Return 0
        End Function

        ''' <summary>A number as an SQL literal.</summary>
        Public Function SQLDouble(pValue As Object) As String
            Return Convert.ToDouble(pValue).ToString("R", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A date as an SQL literal, with its time when pWithTime, without quotes when pUnquoted.</summary>
        Public Function SQLDate(pDate As Date, pWithTime As Boolean, pUnquoted As Boolean) As String
            Dim s = pDate.ToString(If(pWithTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), Globalization.CultureInfo.InvariantCulture)
            Return If(pUnquoted, s, "'" & s & "'")
        End Function

        Public Function Round(pValue As Double, pDigits As Integer) As Double
            Return Math.Round(pValue, pDigits)
        End Function

        ''' <summary>The folder for the framework's temporary files, ending in a separator.</summary>
        Public Function GetSAFTempPath() As String
            Return IO.Path.GetTempPath()
        End Function

    End Module

End Namespace
