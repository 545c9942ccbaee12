' The repository is shared by the whole run: tests run one at a time, each with values of its own.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class JobTests

    ''' <summary>
    ''' Makes an unsaved Win32_Trustee with only Name set, which the tests then place in ACE and
    ''' descriptor properties as an embedded value.
    ''' </summary>
    Private Shared Function NewTrustee(ByVal name As String) As ManagementBaseObject
        Dim trustee As ManagementObject = New ManagementClass(Nothing, New ManagementPath("Win32_Trustee"), Nothing).CreateInstance()
        trustee("Name") = name
        Return trustee
    End Function

    ''' <summary>
    ''' A new wrapper has AutoCommit on, as the rebinding asserts below show. Setting AccessMask
    ''' therefore saves the instance at once, so the returned ACE already has a path that tests can
    ''' bind to again.
    ''' </summary>
    Private Shared Function SavedAce(ByVal accessMask As UInteger) As ACE
        Dim entry As ACE = ACE.CreateInstance()
        entry.AccessMask = accessMask
        Return entry
    End Function

    ''' <summary>
    ''' Works like SavedAce for a descriptor: the ControlFlags write saves the descriptor and gives
    ''' it a path.
    ''' </summary>
    Private Shared Function SavedDescriptor(ByVal controlFlags As UInteger) As SecurityDescriptor
        Dim descriptor As SecurityDescriptor = SecurityDescriptor.CreateInstance()
        descriptor.ControlFlags = controlFlags
        Return descriptor
    End Function

    <Fact>
    Public Sub BindByPathGivesTheSavedInstance()
        ' All four path constructor overloads, with or without a scope and options, must bind to
        ' the same saved instance and read its stored value.
        Dim scope As New ManagementScope
        Dim options As New ObjectGetOptions
        Dim entry As ACE = SavedAce(1001)
        For Each bound As ACE In {New ACE(entry.Path), New ACE(scope, entry.Path), New ACE(entry.Path, options), New ACE(scope, entry.Path, options)}
            Assert.Equal(1001UI, bound.AccessMask)
        Next
        Dim descriptor As SecurityDescriptor = SavedDescriptor(1002)
        For Each bound As SecurityDescriptor In {New SecurityDescriptor(descriptor.Path), New SecurityDescriptor(scope, descriptor.Path), New SecurityDescriptor(descriptor.Path, options), New SecurityDescriptor(scope, descriptor.Path, options)}
            Assert.Equal(1002UI, bound.ControlFlags)
        Next
    End Sub

    <Fact>
    Public Sub WrapObjectInHandBoundOrEmbedded()
        ' A wrapper over a path-bound ManagementObject writes through to the saved instance. A
        ' wrapper over an embedded copy has no scope or path, and its commits leave the repository
        ' unchanged.
        Dim entry As ACE = SavedAce(2001)
        Dim bound As New ACE(New ManagementObject(Nothing, entry.Path, Nothing))
        bound.AccessMask = 2002
        Assert.Equal(2002UI, New ACE(entry.Path).AccessMask)

        Dim descriptor As SecurityDescriptor = SavedDescriptor(2003)
        descriptor.DACL = New ManagementBaseObject() {entry.LateBoundObject}
        ' DACL(0) is the embedded copy of entry, read back through a fresh descriptor bound by
        ' path.
        Dim embedded As New ACE(New SecurityDescriptor(descriptor.Path).DACL(0))
        Assert.Null(embedded.Scope)
        Assert.Null(embedded.Path)
        Assert.Equal(2001UI, embedded.AccessMask)
        embedded.AccessMask = 2004
        ' The embedded wrapper has no path to save to, so the DACL read afresh below still holds
        ' 2001 rather than 2004.
        embedded.CommitObject()
        Assert.Equal(2001UI, New ACE(New SecurityDescriptor(descriptor.Path).DACL(0)).AccessMask)

        Dim boundDescriptor As New SecurityDescriptor(New ManagementObject(Nothing, descriptor.Path, Nothing))
        boundDescriptor.ControlFlags = 2005
        Assert.Equal(2005UI, New SecurityDescriptor(descriptor.Path).ControlFlags)
        ' The CType to ManagementBaseObject makes overload resolution pick the embedded-object
        ' constructor. Even an object bound to a path is then treated as detached, so ControlFlags
        ' stays 2005 after the commit of 2006.
        Dim embeddedDescriptor As New SecurityDescriptor(CType(New ManagementObject(Nothing, descriptor.Path, Nothing), ManagementBaseObject))
        Assert.Null(embeddedDescriptor.Scope)
        Assert.Null(embeddedDescriptor.Path)
        embeddedDescriptor.ControlFlags = 2006
        embeddedDescriptor.CommitObject()
        Assert.Equal(2005UI, New SecurityDescriptor(descriptor.Path).ControlFlags)
    End Sub

    <Fact>
    Public Sub TypedPropertiesAreSavedAsWritten()
        ' Every typed property of both wrappers, including embedded trustees and ACE arrays, must
        ' come back unchanged when the instance is read afresh by path.
        Dim trustee As ManagementBaseObject = NewTrustee("owner 3")
        Dim entry As ACE = ACE.CreateInstance()
        entry.AccessMask = 3001
        entry.AceFlags = 3
        entry.AceType = ACE.AceTypeValues.Audit
        entry.GuidInheritedObjectType = "{00000000-0000-0000-0000-000000003002}"
        entry.GuidObjectType = "{00000000-0000-0000-0000-000000003003}"
        ' Because AutoCommit is on, each setter has already saved its value by the time readEntry
        ' binds to the path.
        entry.Trustee = trustee
        Dim readEntry As New ACE(entry.Path)
        Assert.Equal(3001UI, readEntry.AccessMask)
        Assert.Equal(3UI, readEntry.AceFlags)
        Assert.Equal(ACE.AceTypeValues.Audit, readEntry.AceType)
        Assert.Equal("{00000000-0000-0000-0000-000000003002}", readEntry.GuidInheritedObjectType)
        Assert.Equal("{00000000-0000-0000-0000-000000003003}", readEntry.GuidObjectType)
        Assert.Equal("owner 3", CStr(readEntry.Trustee("Name")))

        Dim descriptor As SecurityDescriptor = SecurityDescriptor.CreateInstance()
        descriptor.ControlFlags = 3004
        ' DACL and SACL take the LateBoundObject of each wrapper, and a fresh read gives back
        ' elements that must be wrapped in ACE again.
        descriptor.DACL = New ManagementBaseObject() {SavedAce(3005).LateBoundObject}
        descriptor.SACL = New ManagementBaseObject() {entry.LateBoundObject}
        descriptor.Owner = trustee
        descriptor.Group = NewTrustee("group 3")
        Dim readDescriptor As New SecurityDescriptor(descriptor.Path)
        Assert.Equal(3004UI, readDescriptor.ControlFlags)
        Assert.Equal(3005UI, New ACE(readDescriptor.DACL(0)).AccessMask)
        Assert.Equal(3001UI, New ACE(readDescriptor.SACL(0)).AccessMask)
        Assert.Equal("owner 3", CStr(readDescriptor.Owner("Name")))
        Assert.Equal("group 3", CStr(readDescriptor.Group("Name")))
    End Sub

    <Fact>
    Public Sub ChangesWaitForCommitAndDeleteRemoves()
        ' Turning AutoCommit off after the first save keeps later writes local until CommitObject,
        ' whether or not PutOptions are passed.
        Dim entry As ACE = SavedAce(4001)
        entry.AutoCommit = False
        entry.AccessMask = 4002
        Assert.Equal(4001UI, New ACE(entry.Path).AccessMask)
        entry.CommitObject()
        Assert.Equal(4002UI, New ACE(entry.Path).AccessMask)
        entry.AccessMask = 4005
        entry.CommitObject(New PutOptions)
        Assert.Equal(4005UI, New ACE(entry.Path).AccessMask)
        entry.Delete()
        ' The lambda both builds the wrapper and reads it, so the test passes whichever of the two
        ' steps throws for the deleted path.
        Assert.Throws(Of ManagementException)(Function() New ACE(entry.Path).AccessMask)

        Dim descriptor As SecurityDescriptor = SavedDescriptor(4003)
        descriptor.AutoCommit = False
        descriptor.ControlFlags = 4004
        Assert.Equal(4003UI, New SecurityDescriptor(descriptor.Path).ControlFlags)
        descriptor.CommitObject()
        Assert.Equal(4004UI, New SecurityDescriptor(descriptor.Path).ControlFlags)
        descriptor.ControlFlags = 4006
        descriptor.CommitObject(New PutOptions)
        Assert.Equal(4006UI, New SecurityDescriptor(descriptor.Path).ControlFlags)
        descriptor.Delete()
        Assert.Throws(Of ManagementException)(Function() New SecurityDescriptor(descriptor.Path).ControlFlags)
    End Sub

    <Fact>
    Public Sub GetInstancesGivesBoundWrappers()
        ' The repository is shared across tests, so these masks and flags (5001, 5002, 5101, 5102)
        ' are used by no other test, and every count below depends on that.
        Dim scope As New ManagementScope
        ' This AceType write is saved at once because AutoCommit is on, which leaves the 5001
        ' entry stored as Access_Denied.
        SavedAce(5001).AceType = ACE.AceTypeValues.Access_Denied
        SavedAce(5002)
        Dim condition As String = "AccessMask = 5001 OR AccessMask = 5002"
        For Each found As ACE.ACECollection In {ACE.GetInstances(condition), ACE.GetInstances(scope, condition), ACE.GetInstances(condition, {"AccessMask"}), ACE.GetInstances(scope, condition, {"AccessMask"})}
            Assert.Equal(2, found.Count)
        Next
        ' With no condition, every saved ACE comes back, so only the two with this test's masks
        ' are counted.
        For Each found As ACE.ACECollection In {ACE.GetInstances(), ACE.GetInstances(scope, New EnumerationOptions), ACE.GetInstances({"AccessMask"}), ACE.GetInstances(scope, {"AccessMask"})}
            Assert.Equal(2, found.Cast(Of ACE)().Count(Function(a) a.AccessMask = 5001 OrElse a.AccessMask = 5002))
        Next
        ' Selecting only AccessMask leaves AceType unread, so the wrapper reports NULL_ENUM_VALUE
        ' even though the stored entry is Access_Denied.
        Assert.Equal(ACE.AceTypeValues.NULL_ENUM_VALUE, ACE.GetInstances("AccessMask = 5001", {"AccessMask"}).Cast(Of ACE)().Single().AceType)
        ' Slot 0 holds a string to check that CopyTo starts at index 1 and leaves earlier slots
        ' alone. The four slots fit that offset plus the two results, leaving slot 3 empty.
        Dim copied() As Object = {"kept", Nothing, Nothing, Nothing}
        ACE.GetInstances(condition).CopyTo(copied, 1)
        Assert.Equal("kept", CStr(copied(0)))
        ' The copied elements are ACE wrappers bound to saved instances, so an AceFlags write on
        ' each one must reach the repository.
        For Each copy As ACE In copied.Skip(1).Take(2)
            copy.AceFlags = 5003
            Assert.Equal(5003UI, New ACE(copy.Path).AceFlags)
        Next

        SavedDescriptor(5101).Owner = NewTrustee("owner 5")
        SavedDescriptor(5102)
        condition = "ControlFlags >= 5101 AND ControlFlags <= 5102"
        For Each found As SecurityDescriptor.SecurityDescriptorCollection In {SecurityDescriptor.GetInstances(condition), SecurityDescriptor.GetInstances(scope, condition), SecurityDescriptor.GetInstances(condition, {"ControlFlags"}), SecurityDescriptor.GetInstances(scope, condition, {"ControlFlags"})}
            Assert.Equal(2, found.Count)
        Next
        For Each found As SecurityDescriptor.SecurityDescriptorCollection In {SecurityDescriptor.GetInstances(), SecurityDescriptor.GetInstances(scope, New EnumerationOptions), SecurityDescriptor.GetInstances({"ControlFlags"}), SecurityDescriptor.GetInstances(scope, {"ControlFlags"})}
            Assert.Equal(2, found.Cast(Of SecurityDescriptor)().Count(Function(d) d.ControlFlags = 5101 OrElse d.ControlFlags = 5102))
        Next
        ' Owner is not among the selected properties, so it reads Nothing although descriptor 5101
        ' was saved with an owner.
        Assert.Null(SecurityDescriptor.GetInstances("ControlFlags = 5101", {"ControlFlags"}).Cast(Of SecurityDescriptor)().Single().Owner)
        ' The same array is reused, and slots 1 and 2 are overwritten with descriptor wrappers
        ' while slot 0 keeps its string.
        SecurityDescriptor.GetInstances(condition).CopyTo(copied, 1)
        Assert.Equal("kept", CStr(copied(0)))
        For Each copy As SecurityDescriptor In copied.Skip(1).Take(2)
            copy.Group = NewTrustee("group 5")
            Assert.Equal("group 5", CStr(New SecurityDescriptor(copy.Path).Group("Name")))
        Next
    End Sub

    <Fact>
    Public Sub CreateInstanceSavesInStaticScope()
        Dim entry As ACE = ACE.CreateInstance()
        ' With no StaticScope set, a created wrapper still gets a scope on root\CimV2, which is
        ' compared ignoring case.
        Assert.Equal("root\CimV2", entry.Scope.Path.NamespacePath, ignoreCase:=True)
        ' An unsaved instance has no __PATH; the AccessMask write that follows, with AutoCommit
        ' on, saves it and gives it one.
        Assert.Null(entry.SystemProperties.PATH)
        entry.AccessMask = 6001
        Assert.Equal(6001UI, New ACE(New ManagementPath(entry.SystemProperties.PATH)).AccessMask)
        Dim descriptor As SecurityDescriptor = SecurityDescriptor.CreateInstance()
        descriptor.AutoCommit = False
        descriptor.ControlFlags = 6002
        Assert.Null(descriptor.SystemProperties.PATH)
        descriptor.CommitObject()
        Assert.Equal(6002UI, New SecurityDescriptor(New ManagementPath(descriptor.SystemProperties.PATH)).ControlFlags)

        Dim scope As New ManagementScope
        ' StaticScope is shared by every wrapper of its class. The Finally block therefore sets it
        ' back to Nothing, so later tests in the same run do not inherit this scope.
        ACE.StaticScope = scope
        SecurityDescriptor.StaticScope = scope
        Try
            Assert.Same(scope, ACE.CreateInstance().Scope)
            Assert.Same(scope, SecurityDescriptor.CreateInstance().Scope)
            ' Wrappers that come from queries must also carry StaticScope, not only those made by
            ' CreateInstance; masks 6001 and 6002 make Single hold.
            Assert.Same(scope, ACE.GetInstances("AccessMask = 6001").Cast(Of ACE)().Single().Scope)
            Assert.Same(scope, SecurityDescriptor.GetInstances("ControlFlags = 6002").Cast(Of SecurityDescriptor)().Single().Scope)
        Finally
            ACE.StaticScope = Nothing
            SecurityDescriptor.StaticScope = Nothing
        End Try
    End Sub

    ' What a saved wrapper of either class tells of itself, read late bound: the two share no type.
    Private Shared Sub AssertDescribes(ByVal wrapper As Object, ByVal className As String, ByVal superclass As String, ByVal propertyCount As Integer)
        ' Because wrapper is declared As Object, each member access here is late bound, which
        ' Visual Basic allows only with Option Strict Off.
        Assert.Equal("root\CimV2", CStr(wrapper.OriginatingNamespace))
        Assert.Equal(className, CStr(wrapper.ManagementClassName))
        Assert.Equal(className, CStr(wrapper.LateBoundObject("__CLASS")))
        Assert.NotNull(wrapper.Scope)
        Dim system As Object = wrapper.SystemProperties
        ' A __GENUS of 2 marks an instance, where 1 would mark a class.
        Assert.Equal(2, CInt(system.GENUS))
        Assert.Equal(className, CStr(system.CLASS))
        Assert.Equal(superclass, CStr(system.SUPERCLASS))
        ' __SecurityRelatedClass is the last ancestor listed for both classes, so it is the
        ' dynasty of each.
        Assert.Equal("__SecurityRelatedClass", CStr(system.DYNASTY))
        Assert.Equal({superclass, "__SecurityRelatedClass"}, CType(system.DERIVATION, String()))
        Assert.Equal(propertyCount, CInt(system.PROPERTY_COUNT))
        Assert.Equal(Environment.MachineName, CStr(system.SERVER))
        Assert.Equal("root\CimV2", CStr(system.NAMESPACE), ignoreCase:=True)
        ' __PATH must end with a colon followed by __RELPATH, after the server and namespace
        ' prefix.
        Assert.EndsWith(":" & CStr(system.RELPATH), CStr(system.PATH))
    End Sub

    <Fact>
    Public Sub DescribeTheWrappedInstance()
        ' The property counts follow the schema: Win32_ACE has 6 (AccessMask through Trustee), and
        ' Win32_SecurityDescriptor has 5 (ControlFlags, DACL, Group, Owner, SACL).
        Dim entry As ACE = SavedAce(7001)
        AssertDescribes(entry, "Win32_ACE", "__ACE", 6)
        ' Assigning the Path of another saved ACE rebinds this wrapper, so the next read returns
        ' 7002 from that instance.
        entry.Path = SavedAce(7002).Path
        Assert.Equal(7002UI, entry.AccessMask)

        Dim descriptor As SecurityDescriptor = SavedDescriptor(7003)
        AssertDescribes(descriptor, "Win32_SecurityDescriptor", "__SecurityDescriptor", 5)
        descriptor.Path = SavedDescriptor(7004).Path
        Assert.Equal(7004UI, descriptor.ControlFlags)
    End Sub

    ''' <summary>
    ''' A minimal context of the kind a property grid hands to a converter: it gives only the
    ''' component and the property, offers no container or services, and allows every change.
    ''' </summary>
    Private Class GridContext
        Implements ITypeDescriptorContext

        Private ReadOnly _instance As Object
        Private ReadOnly _property As PropertyDescriptor

        Public Sub New(ByVal instance As Object, ByVal [property] As PropertyDescriptor)
            _instance = instance
            _property = [property]
        End Sub

        Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Instance As Object Implements ITypeDescriptorContext.Instance
            Get
                Return _instance
            End Get
        End Property

        Public ReadOnly Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
            Get
                Return _property
            End Get
        End Property

        Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function

        Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
        End Sub

        Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
            Return Nothing
        End Function
    End Class

    ' The text a property grid shows for the property.
    Private Shared Function GridText(ByVal component As Object, ByVal name As String) As String
        ' The property, its converter and its value all come from the component's own type
        ' description, so the text is whatever that converter makes of the current value.
        Dim [property] As PropertyDescriptor = TypeDescriptor.GetProperties(component)(name)
        Return [property].Converter.ConvertToString(New GridContext(component, [property]), [property].GetValue(component))
    End Function

    <Fact>
    Public Sub PropertyGridShowsMissingValuesAndResets()
        Dim entry As ACE = ACE.CreateInstance()
        ' A numeric property that was never set shows as empty text, while an unset AceType shows
        ' the name NULL_ENUM_VALUE.
        Assert.Equal("", GridText(entry, "AccessMask"))
        Assert.Equal("NULL_ENUM_VALUE", GridText(entry, "AceType"))
        entry.AccessMask = 8001
        entry.AceType = ACE.AceTypeValues.Access_Allowed
        Assert.Equal("8001", GridText(entry, "AccessMask"))
        Assert.Equal("Access_Allowed", GridText(entry, "AceType"))
        ' ResetValue through the property descriptor must clear the stored value, and with
        ' AutoCommit on, a fresh read by path then reports AccessMask as null.
        TypeDescriptor.GetProperties(entry)("AccessMask").ResetValue(entry)
        Assert.True(New ACE(entry.Path).IsAccessMaskNull)

        Dim descriptor As SecurityDescriptor = SecurityDescriptor.CreateInstance()
        Assert.Equal("", GridText(descriptor, "ControlFlags"))
        descriptor.ControlFlags = 8002
        descriptor.Owner = NewTrustee("owner 8")
        Assert.Equal("8002", GridText(descriptor, "ControlFlags"))
        ' Resetting Owner the same way must remove the stored trustee, so a fresh read gives
        ' Nothing.
        TypeDescriptor.GetProperties(descriptor)("Owner").ResetValue(descriptor)
        Assert.Null(New SecurityDescriptor(descriptor.Path).Owner)
    End Sub

    <Fact>
    Public Sub ClassCheckRejectsOtherClasses()
        ' Every constructor given a path or object of another class must throw ArgumentException
        ' with this exact message. The trustee covers both the ManagementObject and the
        ' ManagementBaseObject overloads.
        Dim entry As ACE = SavedAce(9001)
        Dim descriptor As SecurityDescriptor = SavedDescriptor(9002)
        Dim trustee As ManagementObject = CType(NewTrustee("trustee 9"), ManagementObject)
        For Each construct As Func(Of Object) In New Func(Of Object)() {
                Function() New ACE(descriptor.Path), Function() New ACE(trustee), Function() New ACE(CType(trustee, ManagementBaseObject)),
                Function() New SecurityDescriptor(entry.Path), Function() New SecurityDescriptor(trustee), Function() New SecurityDescriptor(CType(trustee, ManagementBaseObject))}
            Assert.Equal("Class name does not match.", Assert.Throws(Of ArgumentException)(construct).Message)
        Next

        Dim entryPath As ManagementPath = entry.Path
        ' A rejected Path assignment must keep the same path object and leave the wrapper bound to
        ' its own instance, as the next two asserts check.
        Assert.Equal("Class name does not match.", Assert.Throws(Of ArgumentException)(Sub() entry.Path = descriptor.Path).Message)
        Assert.Same(entryPath, entry.Path)
        Assert.Equal(9001UI, entry.AccessMask)
        Dim descriptorPath As ManagementPath = descriptor.Path
        Assert.Equal("Class name does not match.", Assert.Throws(Of ArgumentException)(Sub() descriptor.Path = entryPath).Message)
        Assert.Same(descriptorPath, descriptor.Path)
        Assert.Equal(9002UI, descriptor.ControlFlags)

        ' A class the repository does not define fails with ManagementException, not with the
        ' ArgumentException raised for a class mismatch.
        Dim missing As New ManagementPath("root\CimV2:Win32_Missing")
        Assert.Throws(Of ManagementException)(Function() New ACE(missing))
        Assert.Throws(Of ManagementException)(Function() New SecurityDescriptor(missing))
    End Sub

    <Fact>
    Public Sub MissingValuesReadAsDefaultsAndNullFlags()
        Dim entry As ACE = ACE.CreateInstance()
        ' Unset numeric properties read as 0, so only the Is...Null flags tell an unset value from
        ' a stored 0.
        Assert.Equal(0UI, entry.AccessMask)
        Assert.True(entry.IsAccessMaskNull)
        Assert.Equal(0UI, entry.AceFlags)
        Assert.True(entry.IsAceFlagsNull)
        Assert.Equal(ACE.AceTypeValues.NULL_ENUM_VALUE, entry.AceType)
        Assert.True(entry.IsAceTypeNull)
        Assert.Null(entry.GuidObjectType)
        ' Writing 0 stores a real value: after the save, the null flag is false even though the
        ' number read is the same.
        entry.AccessMask = 0
        Assert.False(New ACE(entry.Path).IsAccessMaskNull)
        entry.AceType = ACE.AceTypeValues.Access_Denied
        ' Setting NULL_ENUM_VALUE after a real type clears the stored value to Nothing rather than
        ' storing the enum's number.
        entry.AceType = ACE.AceTypeValues.NULL_ENUM_VALUE
        Assert.Null(entry.LateBoundObject("AceType"))
        Assert.True(New ACE(entry.Path).IsAceTypeNull)

        Dim descriptor As SecurityDescriptor = SecurityDescriptor.CreateInstance()
        Assert.Equal(0UI, descriptor.ControlFlags)
        Assert.True(descriptor.IsControlFlagsNull)
        ' An unset array property reads Nothing, not an empty array.
        Assert.Null(descriptor.DACL)
        descriptor.ControlFlags = 0
        Assert.False(New SecurityDescriptor(descriptor.Path).IsControlFlagsNull)
    End Sub

End Class
