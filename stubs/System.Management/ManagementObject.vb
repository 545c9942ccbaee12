' A stand-in for WMI, not WMI itself: the objects of the in-memory repository in Repository.vb.
' A ManagementObject binds on its first read to a copy of what the repository holds at its path,
' and keeps its changes until Put.

Namespace System.Management

    Public Class ManagementBaseObject
        Friend Definition As ClassDefinition
        Friend IsClass As Boolean
        Friend RelPath As String
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New()
        End Sub

        Default Public Property Item(ByVal propertyName As String) As Object
            Get
                Return GetPropertyValue(propertyName)
            End Get
            Set(ByVal value As Object)
                SetPropertyValue(propertyName, value)
            End Set
        End Property

        Public ReadOnly Property ClassPath As ManagementPath
            Get
                Bind()
                If Definition Is Nothing Then Return Nothing
                Return New ManagementPath(NamespaceName & ":" & Definition.Name)
            End Get
        End Property

        Public Function GetPropertyValue(ByVal propertyName As String) As Object
            Bind()
            If Definition Is Nothing Then Return Nothing
            Select Case propertyName.ToUpperInvariant()
                Case "__GENUS" : Return If(IsClass, 1, 2)
                Case "__CLASS" : Return Definition.Name
                Case "__SUPERCLASS" : Return Definition.Derivation.First()
                Case "__DYNASTY" : Return Definition.Derivation.Last()
                Case "__DERIVATION" : Return Definition.Derivation.ToArray()
                Case "__PROPERTY_COUNT" : Return Definition.Properties.Length
                Case "__SERVER" : Return If(RelPath Is Nothing, Nothing, Environment.MachineName)
                Case "__NAMESPACE" : Return If(RelPath Is Nothing, Nothing, NamespaceName)
                Case "__RELPATH" : Return RelPath
                Case "__PATH" : Return FullPath()
            End Select
            CheckProperty(propertyName)
            Dim value As Object = Nothing
            Values.TryGetValue(propertyName, value)
            Return value
        End Function

        Public Sub SetPropertyValue(ByVal propertyName As String, ByVal propertyValue As Object)
            Bind()
            CheckProperty(propertyName)
            Values(propertyName) = propertyValue
        End Sub

        Private Sub CheckProperty(ByVal propertyName As String)
            If Definition Is Nothing OrElse Not Definition.Properties.Contains(propertyName, StringComparer.OrdinalIgnoreCase) Then
                Throw New ManagementException("Not found: " & propertyName)
            End If
        End Sub

        Friend Function FullPath() As String
            If RelPath Is Nothing Then Return Nothing
            Return "\\" & Environment.MachineName & "\" & NamespaceName & ":" & RelPath
        End Function

        Friend Overridable Sub Bind()
        End Sub

        ' Takes a copy of the source's class, path and values (only the selected ones, when
        ' named); embedded objects, and arrays of them, are copied without paths.
        Friend Sub CopyFrom(ByVal source As ManagementBaseObject, ByVal selected As String())
            source.Bind()
            Definition = source.Definition
            IsClass = source.IsClass
            RelPath = source.RelPath
            Values.Clear()
            For Each entry In source.Values
                If selected Is Nothing OrElse selected.Contains(entry.Key, StringComparer.OrdinalIgnoreCase) Then
                    Values(entry.Key) = CopyValue(entry.Value)
                End If
            Next
        End Sub

        Private Shared Function CopyValue(ByVal value As Object) As Object
            If TypeOf value Is ManagementBaseObject Then
                Dim embedded As New ManagementBaseObject
                embedded.CopyFrom(CType(value, ManagementBaseObject), Nothing)
                embedded.RelPath = Nothing
                Return embedded
            ElseIf TypeOf value Is ManagementBaseObject() Then
                Return Array.ConvertAll(CType(value, ManagementBaseObject()), Function(o) CType(CopyValue(o), ManagementBaseObject))
            ElseIf TypeOf value Is Array Then
                Return CType(value, Array).Clone()
            End If
            Return value
        End Function
    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject

        Private _path As ManagementPath
        Private _bound As Boolean

        Public Property Scope As ManagementScope

        ''' <summary>
        ''' The options argument is ignored in this stub, unlike System.Management, where
        ''' ObjectGetOptions such as a timeout apply when the object is fetched.
        ''' </summary>
        Public Sub New(ByVal scope As ManagementScope, ByVal path As ManagementPath, ByVal options As ObjectGetOptions)
            Me.Scope = If(scope, New ManagementScope())
            _path = If(path, New ManagementPath())
        End Sub

        ' An object that holds a copy of source from the start, as queries and CreateInstance give.
        Friend Sub New(ByVal scope As ManagementScope, ByVal source As ManagementBaseObject, ByVal selected As String())
            Me.New(scope, If(source.RelPath Is Nothing, Nothing, New ManagementPath(source.FullPath())), Nothing)
            CopyFrom(source, selected)
            _bound = True
        End Sub

        Public Property Path As ManagementPath
            Get
                Return _path
            End Get
            Set(ByVal value As ManagementPath)
                _path = If(value, New ManagementPath())
                _bound = False
            End Set
        End Property

        ' A path with a key binds to that saved instance, a path with a class alone to the class;
        ' with no path the object stays unbound and reads give Nothing.
        Friend Overrides Sub Bind()
            If _bound Then Return
            Dim source As New ManagementBaseObject
            If Not String.IsNullOrEmpty(_path.ClassName) Then
                Dim space As String = If(String.IsNullOrEmpty(_path.NamespacePath), Scope.Path.NamespacePath, _path.NamespacePath)
                If Not String.Equals(space, NamespaceName, StringComparison.OrdinalIgnoreCase) Then
                    Throw New ManagementException("Invalid namespace: " & space)
                End If
                Dim definition As ClassDefinition = Nothing
                If Not Schema.TryGetValue(_path.ClassName, definition) Then
                    Throw New ManagementException("Invalid class: " & _path.ClassName)
                End If
                If _path.Key Is Nothing Then
                    source.Definition = definition
                    source.IsClass = True
                    source.RelPath = definition.Name
                ElseIf Not Saved.TryGetValue(definition.Name & "=" & _path.Key, source) Then
                    Throw New ManagementException("Not found: " & definition.Name & "=" & _path.Key)
                End If
                _bound = True
            End If
            CopyFrom(source, Nothing)
        End Sub

        Public Sub Put()
            Put(Nothing)
        End Sub

        ' Saves a copy; an instance saved for the first time gets a path of its own.
        Public Sub Put(ByVal options As PutOptions)
            ' The options argument is ignored in this stub, unlike System.Management, where
            ' PutOptions can limit the save to an update or to a create.
            Bind()
            If Definition Is Nothing OrElse IsClass Then
                Throw New ManagementException("Not an instance")
            End If
            If RelPath Is Nothing Then
                LastKey += 1
                RelPath = Definition.Name & "=" & LastKey
                _path = New ManagementPath(FullPath())
            End If
            Dim copy As New ManagementBaseObject
            copy.CopyFrom(Me, Nothing)
            Saved(RelPath) = copy
        End Sub

        Public Sub Delete()
            Bind()
            If RelPath Is Nothing OrElse Not Saved.Remove(RelPath) Then
                Throw New ManagementException("Not found: " & RelPath)
            End If
        End Sub
    End Class

    Public Class ManagementClass
        Inherits ManagementObject

        Public Sub New(ByVal scope As ManagementScope, ByVal path As ManagementPath, ByVal options As ObjectGetOptions)
            MyBase.New(scope, path, options)
        End Sub

        Public Function CreateInstance() As ManagementObject
            Bind()
            Return New ManagementObject(Scope, New ManagementBaseObject With {.Definition = Definition}, Nothing)
        End Function

        Public Function GetInstances(ByVal options As EnumerationOptions) As ManagementObjectCollection
            ' The options argument is ignored in this stub, unlike System.Management, where
            ' EnumerationOptions such as the block size shape the enumeration.
            Return Find(Nothing, Nothing)
        End Function

        ' The saved instances of this class for which the WQL condition holds.
        Friend Function Find(ByVal condition As String, ByVal selected As String()) As ManagementObjectCollection
            Bind()
            Dim holds As Func(Of ManagementBaseObject, Boolean) = New ConditionReader(condition, Me).Read()
            Dim found As New ManagementObjectCollection
            For Each instance In Saved.Values
                If instance.Definition Is Definition AndAlso holds(instance) Then
                    found.Items.Add(New ManagementObject(Scope, instance, selected))
                End If
            Next
            Return found
        End Function
    End Class

End Namespace
