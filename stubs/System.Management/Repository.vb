' A stand-in for WMI, not WMI itself: the in-memory repository of namespace root\CimV2 that the
' other files of stubs/System.Management read and write. It lives in the process, shared, and
' starts empty.
Imports System.Text.RegularExpressions

Namespace System.Management

    Friend Class ClassDefinition
        Friend ReadOnly Name As String
        Friend ReadOnly Derivation As String()
        Friend ReadOnly Properties As String()

        Friend Sub New(ByVal name As String, ByVal derivation As String, ByVal properties As String)
            Me.Name = name
            Me.Derivation = derivation.Split(" "c)
            Me.Properties = properties.Split(" "c)
        End Sub
    End Class

    Friend Module Repository
        Friend Const NamespaceName As String = "root\CimV2"

        ' The classes of root\CimV2: ancestors nearest first, then properties.
        Friend ReadOnly Schema As Dictionary(Of String, ClassDefinition) = {
            New ClassDefinition("Win32_ACE", "__ACE __SecurityRelatedClass", "AccessMask AceFlags AceType GuidInheritedObjectType GuidObjectType Trustee"),
            New ClassDefinition("Win32_SecurityDescriptor", "__SecurityDescriptor __SecurityRelatedClass", "ControlFlags DACL Group Owner SACL"),
            New ClassDefinition("Win32_Trustee", "__Trustee __SecurityRelatedClass", "Domain Name SID SidLength SIDString")
        }.ToDictionary(Function(c) c.Name, StringComparer.OrdinalIgnoreCase)

        ' Saved instances by relative path; these classes have no key, so Put numbers them.
        Friend ReadOnly Saved As New Dictionary(Of String, ManagementBaseObject)(StringComparer.OrdinalIgnoreCase)
        Friend LastKey As Integer
    End Module

    Public Class ManagementException
        Inherits SystemException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ManagementPath
        Public Property ClassName As String
        Public Property NamespacePath As String
        Friend Key As String

        Public Sub New()
        End Sub

        ' Reads \\server\namespace:Class=key as __PATH shows it, Class=key as __RELPATH shows
        ' it, namespace:Class and Class.
        Public Sub New(ByVal path As String)
            Dim parts As Match = Regex.Match(path, "^(?:\\\\[^\\]+\\)?(?:([^:]+):)?([^=]*)(?:=(.*))?$")
            NamespacePath = parts.Groups(1).Value
            ClassName = parts.Groups(2).Value
            If parts.Groups(3).Success Then Key = parts.Groups(3).Value
        End Sub
    End Class

    Public Class ManagementScope
        Public Property Path As New ManagementPath With {.NamespacePath = NamespaceName}
    End Class

    Public Class ObjectGetOptions
    End Class

    Public Class PutOptions
    End Class

    Public Class EnumerationOptions
        Public Property EnsureLocatable As Boolean
    End Class

End Namespace
