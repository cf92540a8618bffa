' Stand-in for the framework's parameter library (Mellaria.SAF.SAFParamsTypeLib): a named tree of
' values. Each node has a Name, a Value and named children, kept in the order they were added;
' names compare case-insensitively.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Inherits IEnumerable
        Property Name As String
        Property Value As Object
        ''' <summary>The value of the child pName; "" gives the node's own value.</summary>
        Default ReadOnly Property Item(pName As String) As Object
        Function Exists(pName As String) As Boolean
    End Interface

    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly _children As New List(Of SAFParams)
        Public Property Name As String = "" Implements ISAFParams.Name
        Public Property Value As Object Implements ISAFParams.Value

        Default Public ReadOnly Property Item(pName As String) As Object Implements ISAFParams.Item
            Get
                If pName = "" Then Return Value
                Dim c = Child(pName, False)
                Return If(c Is Nothing, Nothing, c.Value)
            End Get
        End Property

        Public Function Exists(pName As String) As Boolean Implements ISAFParams.Exists
            Return Child(pName, False) IsNot Nothing
        End Function

        ''' <summary>The child named pName; with create, a new one is added when there is none.</summary>
        Public Function Child(pName As String, create As Boolean) As SAFParams
            For Each c In _children
                If String.Equals(c.Name, pName, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            If Not create Then Return Nothing
            Dim n As New SAFParams With {.Name = pName}
            _children.Add(n)
            Return n
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _children.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _children.GetEnumerator()
        End Function
    End Class

End Namespace
