' A stand-in for WMI, not WMI itself: WQL queries over the in-memory repository in Repository.vb.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace System.Management

    Public Class SelectQuery
        Friend ReadOnly ClassName As String
        Friend ReadOnly Condition As String
        Friend ReadOnly SelectedProperties As String()

        Public Sub New(ByVal className As String, ByVal condition As String, ByVal selectedProperties As String())
            Me.ClassName = className
            Me.Condition = condition
            Me.SelectedProperties = selectedProperties
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly _scope As ManagementScope
        Private ReadOnly _query As SelectQuery

        Public Property Options As EnumerationOptions

        Public Sub New(ByVal scope As ManagementScope, ByVal query As SelectQuery)
            _scope = scope
            _query = query
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            ' Options is ignored in this stub, unlike System.Management. The condition also goes
            ' through ConditionReader, which, unlike WQL, accepts no parentheses, NOT, LIKE, ISA,
            ' TRUE or FALSE, so such a query throws a ManagementException here.
            Return New ManagementClass(_scope, New ManagementPath(_query.ClassName), Nothing).Find(_query.Condition, _query.SelectedProperties)
        End Function
    End Class

    ''' <summary>
    ''' This stub implements no interfaces, unlike System.Management, whose collection is an
    ''' ICollection and IDisposable; For Each works here only through the GetEnumerator pattern.
    ''' </summary>
    Public Class ManagementObjectCollection
        Friend ReadOnly Items As New List(Of ManagementObject)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property IsSynchronized As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub CopyTo(ByVal array As Array, ByVal index As Integer)
            CType(Items, ICollection).CopyTo(array, index)
        End Sub

        Public Function GetEnumerator() As ManagementObjectEnumerator
            Return New ManagementObjectEnumerator(Items.GetEnumerator())
        End Function

        Public Class ManagementObjectEnumerator
            Private ReadOnly _items As IEnumerator

            Friend Sub New(ByVal items As IEnumerator)
                _items = items
            End Sub

            Public ReadOnly Property Current As ManagementBaseObject
                Get
                    Return CType(_items.Current, ManagementBaseObject)
                End Get
            End Property

            Public Function MoveNext() As Boolean
                Return _items.MoveNext()
            End Function

            Public Sub Reset()
                _items.Reset()
            End Sub
        End Class
    End Class

    ' Reads the WHERE text of a WQL query: a property compared with a number or a quoted string,
    ' IS NULL and IS NOT NULL, joined by AND and OR (AND first). Nothing selects all.
    Friend Class ConditionReader
        Private ReadOnly _tokens As New List(Of String)
        Private ReadOnly _class As ManagementBaseObject
        Private _at As Integer

        Friend Sub New(ByVal condition As String, ByVal definingClass As ManagementBaseObject)
            _class = definingClass
            If condition Is Nothing Then Return
            Dim length As Integer = 0
            For Each token As Match In Regex.Matches(condition, "\G\s*('[^']*'|""[^""]*""|<>|!=|<=|>=|[=<>]|[\w.+-]+)\s*")
                _tokens.Add(token.Groups(1).Value)
                length += token.Length
            Next
            If length <> condition.Length OrElse _tokens.Count = 0 Then Throw Invalid()
        End Sub

        Friend Function Read() As Func(Of ManagementBaseObject, Boolean)
            If _tokens.Count = 0 Then Return Function(o) True
            Dim holds As Func(Of ManagementBaseObject, Boolean) = ReadOr()
            If _at < _tokens.Count Then Throw Invalid()
            Return holds
        End Function

        Private Function ReadOr() As Func(Of ManagementBaseObject, Boolean)
            Dim holds As Func(Of ManagementBaseObject, Boolean) = ReadAnd()
            Do While Accept("OR")
                Dim left As Func(Of ManagementBaseObject, Boolean) = holds
                Dim right As Func(Of ManagementBaseObject, Boolean) = ReadAnd()
                holds = Function(o) left(o) OrElse right(o)
            Loop
            Return holds
        End Function

        Private Function ReadAnd() As Func(Of ManagementBaseObject, Boolean)
            Dim holds As Func(Of ManagementBaseObject, Boolean) = ReadComparison()
            Do While Accept("AND")
                Dim left As Func(Of ManagementBaseObject, Boolean) = holds
                Dim right As Func(Of ManagementBaseObject, Boolean) = ReadComparison()
                holds = Function(o) left(o) AndAlso right(o)
            Loop
            Return holds
        End Function

        Private Function ReadComparison() As Func(Of ManagementBaseObject, Boolean)
            Dim name As String = Take()
            _class.GetPropertyValue(name)
            If Accept("IS") Then
                Dim negated As Boolean = Accept("NOT")
                If Not Accept("NULL") Then Throw Invalid()
                Return Function(o) (o(name) Is Nothing) <> negated
            End If
            Dim test As Func(Of Integer, Boolean)
            Select Case Take()
                Case "=" : test = Function(order) order = 0
                Case "<>", "!=" : test = Function(order) order <> 0
                Case "<" : test = Function(order) order < 0
                Case ">" : test = Function(order) order > 0
                Case "<=" : test = Function(order) order <= 0
                Case ">=" : test = Function(order) order >= 0
                Case Else : Throw Invalid()
            End Select
            Dim literal As String = Take()
            Dim number As Decimal
            If literal.StartsWith("'") OrElse literal.StartsWith("""") Then
                Dim text As String = literal.Substring(1, literal.Length - 2)
                Return Function(o) o(name) IsNot Nothing AndAlso test(String.Compare(CStr(o(name)), text, StringComparison.OrdinalIgnoreCase))
            ElseIf Decimal.TryParse(literal, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
                Return Function(o) o(name) IsNot Nothing AndAlso test(Convert.ToDecimal(o(name), CultureInfo.InvariantCulture).CompareTo(number))
            End If
            Throw Invalid()
        End Function

        Private Function Take() As String
            If _at >= _tokens.Count Then Throw Invalid()
            _at += 1
            Return _tokens(_at - 1)
        End Function

        Private Function Accept(ByVal word As String) As Boolean
            If _at >= _tokens.Count OrElse Not String.Equals(_tokens(_at), word, StringComparison.OrdinalIgnoreCase) Then Return False
            _at += 1
            Return True
        End Function

        Private Shared Function Invalid() As ManagementException
            Return New ManagementException("Invalid query")
        End Function
    End Class

End Namespace
