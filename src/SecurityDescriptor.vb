' Wraps one instance of the WMI class Win32_SecurityDescriptor in root\CimV2 as a component with
' typed properties, and offers shared helpers to list or create such instances. Every typed
' property reads and writes through curObj. In normal mode curObj is a ManagementObject bound to a
' path. In embedded mode it is a ManagementBaseObject handed in from elsewhere. In normal mode
' each setter calls Put at once while AutoCommit is True; otherwise changes wait for CommitObject,
' and in embedded mode changes land only in the supplied object. Query results come back in
' SecurityDescriptorCollection, whose enumerator wraps each ManagementObject in a new
' SecurityDescriptor, and the nested converter and system-property classes support property-grid
' display.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Management
Imports System.Collections
Imports System.ComponentModel.Design.Serialization
Imports System.CodeDom


''' <summary>
''' Inheriting Component lets instances be placed on and edited through design surfaces, which is
''' what the Browsable and serialization attributes below are aimed at.
''' </summary>
Public Class SecurityDescriptor
    Inherits Component
    
    ''' <summary>
    ''' Reader for the WMI system properties of whichever object the instance was built on; every
    ''' constructor sets it.
    ''' </summary>
    Private PrivateSystemProperties As ManagementSystemProperties
    
    ''' <summary>
    ''' Bound object used by Put, Delete, Scope and Path; it stays Nothing in embedded mode, which
    ''' is why those members check isEmbedded first.
    ''' </summary>
    Private PrivateLateBoundObject As System.Management.ManagementObject
    
    ''' <summary>
    ''' When True, each property setter and each Reset method commits straight away with Put;
    ''' Initialize sets it to True.
    ''' </summary>
    Private AutoCommitProp As Boolean
    
    ''' <summary>
    ''' Set only by the ManagementBaseObject constructor.
    ''' </summary>
    Private embeddedObj As System.Management.ManagementBaseObject
    
    ''' <summary>
    ''' Object that all typed getters and setters index into: it equals PrivateLateBoundObject in
    ''' normal mode and embeddedObj in embedded mode.
    ''' </summary>
    Private curObj As System.Management.ManagementBaseObject
    
    ''' <summary>
    ''' True only after the ManagementBaseObject constructor; it suppresses every Put and makes
    ''' Scope and Path return Nothing.
    ''' </summary>
    Private isEmbedded As Boolean
    
    Private Shared CreatedWmiNamespace As String = "root\CimV2"
    
    ''' <summary>
    ''' Fallback answer of ManagementClassName and the class CreateInstance builds from.
    ''' </summary>
    Private Shared CreatedClassName As String = "Win32_SecurityDescriptor"
    
    ''' <summary>
    ''' Shared by all instances; the shared GetInstances overloads and CreateInstance use it when no
    ''' scope is given, but the constructors ignore it and pass their own scope, possibly Nothing,
    ''' straight to ManagementObject.
    ''' </summary>
    Private Shared statMgmtScope As System.Management.ManagementScope = Nothing
    
    ' Constructors
    
    Public Sub New()
        MyBase.New
        ' With no path the class check is skipped and an unbound ManagementObject is created, so
        ' no WMI instance stands behind it until a Path is assigned.
        Me.InitializeObject(Nothing, Nothing, Nothing)
    End Sub
    
    Public Sub New(ByVal path As System.Management.ManagementPath, ByVal getOptions As System.Management.ObjectGetOptions)
        MyBase.New
        ' Every path-based constructor funnels into InitializeObject, which throws
        ' ArgumentException for a path whose class is neither Win32_SecurityDescriptor nor derived
        ' from it.
        Me.InitializeObject(Nothing, path, getOptions)
    End Sub
    
    Public Sub New(ByVal mgmtScope As System.Management.ManagementScope, ByVal path As System.Management.ManagementPath)
        MyBase.New
        Me.InitializeObject(mgmtScope, path, Nothing)
    End Sub
    
    Public Sub New(ByVal path As System.Management.ManagementPath)
        MyBase.New
        Me.InitializeObject(Nothing, path, Nothing)
    End Sub
    
    Public Sub New(ByVal mgmtScope As System.Management.ManagementScope, ByVal path As System.Management.ManagementPath, ByVal getOptions As System.Management.ObjectGetOptions)
        MyBase.New
        Me.InitializeObject(mgmtScope, path, getOptions)
    End Sub
    
    ''' <summary>
    ''' Overload resolution picks this constructor whenever the argument's static type is
    ''' ManagementObject, including results of GetInstances and CreateInstance, so the wrapper ends
    ''' up in normal mode with AutoCommit True.
    ''' </summary>
    Public Sub New(ByVal theObject As System.Management.ManagementObject)
        MyBase.New
        Me.Initialize
        ' curObj is still Nothing here, so the check compares against Win32_SecurityDescriptor,
        ' and through __DERIVATION it also accepts instances of derived classes.
        If (Me.CheckIfProperClass(theObject)=true) Then
            Me.PrivateLateBoundObject = theObject
            Me.PrivateSystemProperties = New ManagementSystemProperties(Me.PrivateLateBoundObject)
            Me.curObj = Me.PrivateLateBoundObject
        Else
            Throw New System.ArgumentException("Class name does not match.")
        End If
    End Sub
    
    ''' <summary>
    ''' For a descriptor held as a property value of another WMI object; this wrapper never calls
    ''' Put, so changes persist only when the caller saves the containing object.
    ''' </summary>
    Public Sub New(ByVal theObject As System.Management.ManagementBaseObject)
        MyBase.New
        Me.Initialize
        If (Me.CheckIfProperClass(theObject)=true) Then
            Me.embeddedObj = theObject
            Me.PrivateSystemProperties = New ManagementSystemProperties(theObject)
            Me.curObj = Me.embeddedObj
            ' Must come after Initialize, which resets the flag to False.
            Me.isEmbedded = true
        Else
            Throw New System.ArgumentException("Class name does not match.")
        End If
    End Sub
    
    <Browsable(true),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property OriginatingNamespace() As String
        Get
            ' A constant, unlike ManagementClassName, which reads the wrapped object.
            Return "root\CimV2"
        End Get
    End Property
    
    <Browsable(true),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property ManagementClassName() As String
        Get
            ' Falls back to Win32_SecurityDescriptor when there is no object, no class path or no
            ' __CLASS value; for an instance of a derived class it returns that class name, which
            ' later checks from the Path setter then compare against.
            Dim strRet As String = CreatedClassName
            If (Not (Me.curObj) Is Nothing) Then
                If (Not (Me.curObj.ClassPath) Is Nothing) Then
                    strRet = CType(Me.curObj("__CLASS"),String)
                    If ((strRet Is Nothing)  _
                                OrElse (strRet Is String.Empty)) Then
                        strRet = CreatedClassName
                    End If
                End If
            End If
            Return strRet
        End Get
    End Property
    
    <Browsable(true),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property SystemProperties() As ManagementSystemProperties
        Get
            Return Me.PrivateSystemProperties
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property LateBoundObject() As System.Management.ManagementBaseObject
        Get
            ' In embedded mode this is the supplied embedded object, not a bound ManagementObject.
            Return Me.curObj
        End Get
    End Property
    
    <Browsable(true),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public Property Scope() As System.Management.ManagementScope
        Get
            ' Embedded mode has no bound object, so the getter yields Nothing and the setter drops
            ' the value without error.
            If (Me.isEmbedded = false) Then
                Return Me.PrivateLateBoundObject.Scope
            Else
                Return Nothing
            End If
        End Get
        Set
            If (Me.isEmbedded = false) Then
                Me.PrivateLateBoundObject.Scope = value
            End If
        End Set
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public Property AutoCommit() As Boolean
        Get
            ' Defaults to True; set False to batch several property changes and send them with one
            ' CommitObject.
            Return Me.AutoCommitProp
        End Get
        Set
            Me.AutoCommitProp = value
        End Set
    End Property
    
    <Browsable(true)>  _
    Public Property Path() As System.Management.ManagementPath
        Get
            If (Me.isEmbedded = false) Then
                Return Me.PrivateLateBoundObject.Path
            Else
                Return Nothing
            End If
        End Get
        Set
            If (Me.isEmbedded = false) Then
                ' A path naming this class passes by name alone; any other path is resolved with
                ' no scope given and checked through its __CLASS and __DERIVATION, throwing
                ' ArgumentException if neither matches.
                If (Me.CheckIfProperClass(Nothing, value, Nothing)<>true) Then
                    Throw New System.ArgumentException("Class name does not match.")
                End If
                Me.PrivateLateBoundObject.Path = value
            End If
        End Set
    End Property
    
    <Browsable(true),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public Shared Property StaticScope() As System.Management.ManagementScope
        Get
            ' Reads and writes the shared field, so a change affects every later shared query and
            ' CreateInstance call in the process.
            Return SecurityDescriptor.statMgmtScope
        End Get
        Set
            SecurityDescriptor.statMgmtScope = value
        End Set
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property IsControlFlagsNull() As Boolean
        Get
            ' Tells a missing value apart from a stored zero, which the ControlFlags getter
            ' cannot, since both read as 0.
            If (Me.curObj("ControlFlags") Is Nothing) Then
                Return true
            Else
                Return false
            End If
        End Get
    End Property
    
    ''' <summary>
    ''' The component model builds WMIValueTypeConverter with the property type, UInt32 here, so
    ''' ConvertTo takes its general branch for this property.
    ''' </summary>
    <TypeConverter(GetType(WMIValueTypeConverter)),  _
     Browsable(true),  _
     Description("Bit flags that provide information about the descriptor's contents and format"),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public Property ControlFlags() As UInt32
        Get
            If (Me.curObj("ControlFlags") Is Nothing) Then
                Return 0
            Else
                Return CType(Me.curObj("ControlFlags"),UInt32)
            End If
        End Get
        Set
            ' The value is written into curObj first; in normal mode with AutoCommit on, Put then
            ' sends the object, so earlier uncommitted changes to it go along.
            Me.curObj("ControlFlags") = value
            If ((Me.isEmbedded = false)  _
                        AndAlso (Me.AutoCommitProp = true)) Then
                Me.PrivateLateBoundObject.Put
            End If
        End Set
    End Property
    
    ' If the object is embedded in another object, the caller must
    ' specify the context (the containing object and this property name) as the
    ' return value is a array type and dynamic array properties can't be materialized as
    ' an individual ManagementBaseObject.
    
    <Browsable(true),  _
     Description("An array of Win32_ACE entries that specify access to the object"),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public Property DACL() As System.Management.ManagementBaseObject()
        Get
            ' A null DACL comes back as Nothing rather than an empty array.
            Return CType(Me.curObj("DACL"),System.Management.ManagementBaseObject())
        End Get
        Set
            Me.curObj("DACL") = value
            If ((Me.isEmbedded = false)  _
                        AndAlso (Me.AutoCommitProp = true)) Then
                Me.PrivateLateBoundObject.Put
            End If
        End Set
    End Property
    
    <Browsable(true),  _
     Description("The trustee representing the group of the object"),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public Property Group() As System.Management.ManagementBaseObject
        Get
            Return CType(Me.curObj("Group"),System.Management.ManagementBaseObject)
        End Get
        Set
            ' Assigning Nothing clears the trustee, the same as ResetGroup.
            Me.curObj("Group") = value
            If ((Me.isEmbedded = false)  _
                        AndAlso (Me.AutoCommitProp = true)) Then
                Me.PrivateLateBoundObject.Put
            End If
        End Set
    End Property
    
    <Browsable(true),  _
     Description("The trustee representing the owner of the object"),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public Property Owner() As System.Management.ManagementBaseObject
        Get
            Return CType(Me.curObj("Owner"),System.Management.ManagementBaseObject)
        End Get
        Set
            Me.curObj("Owner") = value
            If ((Me.isEmbedded = false)  _
                        AndAlso (Me.AutoCommitProp = true)) Then
                Me.PrivateLateBoundObject.Put
            End If
        End Set
    End Property
    
    ' If the object is embedded in another object, the caller must
    ' specify the context (the containing object and this property name) as the
    ' return value is a array type and dynamic array properties can't be materialized as
    ' an individual ManagementBaseObject.
    
    <Browsable(true),  _
     Description("An array of Win32_ACE entries that specify which users/groups auditing information is gathered for"),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public Property SACL() As System.Management.ManagementBaseObject()
        Get
            Return CType(Me.curObj("SACL"),System.Management.ManagementBaseObject())
        End Get
        Set
            Me.curObj("SACL") = value
            If ((Me.isEmbedded = false)  _
                        AndAlso (Me.AutoCommitProp = true)) Then
                Me.PrivateLateBoundObject.Put
            End If
        End Set
    End Property
    
    ' Helper method to determine if an object is the proper class
    
    Private Overloads Function CheckIfProperClass(ByVal mgmtScope As System.Management.ManagementScope, ByVal path As System.Management.ManagementPath, ByVal OptionsParam As System.Management.ObjectGetOptions) As Boolean
        ' Cheap case first: a path that already names the expected class, compared ignoring case,
        ' needs no WMI call. Example: root\CimV2:Win32_SecurityDescriptor has ClassName
        ' Win32_SecurityDescriptor and returns True at once. Otherwise an object is built from the
        ' same scope, path and options, and its class data decides, which needs WMI to be
        ' reachable.
        If ((Not (path) Is Nothing)  _
                    AndAlso (String.Compare(path.ClassName, Me.ManagementClassName, true, System.Globalization.CultureInfo.InvariantCulture) = 0)) Then
            Return true
        Else
            Return Me.CheckIfProperClass(New System.Management.ManagementObject(mgmtScope, path, OptionsParam))
        End If
    End Function
    
    ''' <summary>
    ''' Accepts the exact class or any class whose __DERIVATION ancestor list contains it, compared
    ''' without regard to case or culture. Example: an instance of a class derived from
    ''' Win32_SecurityDescriptor has that name among its ancestors, so the loop returns True on
    ''' reaching it.
    ''' </summary>
    Private Overloads Function CheckIfProperClass(ByVal theObj As System.Management.ManagementBaseObject) As Boolean
        If ((Not (theObj) Is Nothing)  _
                    AndAlso (String.Compare(CType(theObj("__CLASS"),String), Me.ManagementClassName, true, System.Globalization.CultureInfo.InvariantCulture) = 0)) Then
            Return true
        Else
            Dim parents As System.Array
            parents = CType(theObj("__DERIVATION"),System.Array)
            ' No ancestor list means nothing further to match, so the result is False.
            If (Not (parents) Is Nothing) Then
                Dim i As Integer
                i = 0
                Do While (i < parents.Length)
                    If (String.Compare(CType(parents.GetValue(i),String), Me.ManagementClassName, true, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
                        Return true
                    End If
                    i = (i + 1)
                Loop
            End If
        End If
        Return false
    End Function
    
    ' Property serialization determination function
    'This is not a pure UI property, it requires a subset of value based checking
    
    Private Function ShouldSerializeControlFlags() As Boolean
        ' Found by name through the component model's ShouldSerialize convention; it reports True
        ' only while ControlFlags holds a value, and WMIValueTypeConverter uses that answer to
        ' blank out null values.
        If (Me.IsControlFlagsNull = false) Then
            Return true
        Else
            Return false
        End If
    End Function
    
    ' Property reset and value getter functions
    
    Private Sub ResetControlFlags()
        ' Found by name through the Reset convention, for example by a property grid's Reset
        ' command; assigning Nothing makes the WMI property null, and the same AutoCommit rule as
        ' the setters decides whether Put runs.
        Me.curObj("ControlFlags") = Nothing
        If ((Me.isEmbedded = false)  _
                    AndAlso (Me.AutoCommitProp = true)) Then
            Me.PrivateLateBoundObject.Put
        End If
    End Sub
    
    Private Sub ResetDACL()
        ' ResetDACL, ResetGroup, ResetOwner and ResetSACL follow the same clear-then-maybe-commit
        ' pattern as ResetControlFlags.
        Me.curObj("DACL") = Nothing
        If ((Me.isEmbedded = false)  _
                    AndAlso (Me.AutoCommitProp = true)) Then
            Me.PrivateLateBoundObject.Put
        End If
    End Sub
    
    Private Sub ResetGroup()
        Me.curObj("Group") = Nothing
        If ((Me.isEmbedded = false)  _
                    AndAlso (Me.AutoCommitProp = true)) Then
            Me.PrivateLateBoundObject.Put
        End If
    End Sub
    
    Private Sub ResetOwner()
        Me.curObj("Owner") = Nothing
        If ((Me.isEmbedded = false)  _
                    AndAlso (Me.AutoCommitProp = true)) Then
            Me.PrivateLateBoundObject.Put
        End If
    End Sub
    
    Private Sub ResetSACL()
        Me.curObj("SACL") = Nothing
        If ((Me.isEmbedded = false)  _
                    AndAlso (Me.AutoCommitProp = true)) Then
            Me.PrivateLateBoundObject.Put
        End If
    End Sub
    
    <Browsable(true)>  _
    Public Sub CommitObject()
        ' Manual commit for use with AutoCommit False; it does nothing in embedded mode, where the
        ' containing object has to be saved instead.
        If (Me.isEmbedded = false) Then
            Me.PrivateLateBoundObject.Put
        End If
    End Sub
    
    <Browsable(true)>  _
    Public Sub CommitObject(ByVal putOptions As System.Management.PutOptions)
        If (Me.isEmbedded = false) Then
            ' Same as the parameterless form, but PutOptions can choose, for example, update-only
            ' or create-only semantics.
            Me.PrivateLateBoundObject.Put(putOptions)
        End If
    End Sub
    
    Private Sub Initialize()
        ' Every constructor calls this before choosing the mode, so isEmbedded is True only when
        ' the embedded constructor sets it afterward.
        Me.AutoCommitProp = true
        Me.isEmbedded = false
    End Sub
    
    Private Shared Function ConstructPath() As String
        ' Namespace-qualified class path in the namespace:class form that ManagementPath parses.
        Return "root\CimV2:Win32_SecurityDescriptor"
    End Function
    
    Private Sub InitializeObject(ByVal mgmtScope As System.Management.ManagementScope, ByVal path As System.Management.ManagementPath, ByVal getOptions As System.Management.ObjectGetOptions)
        Me.Initialize
        ' Runs before curObj is set, so ManagementClassName compares against
        ' Win32_SecurityDescriptor; a Nothing path skips the check entirely.
        If ((Not (path) Is Nothing)  _
                    AndAlso (Me.CheckIfProperClass(mgmtScope, path, getOptions) <> true)) Then
            Throw New System.ArgumentException("Class name does not match.")
        End If
        ' A new ManagementObject is built from the same arguments, independent of any object the
        ' class check may have created.
        Me.PrivateLateBoundObject = New System.Management.ManagementObject(mgmtScope, path, getOptions)
        Me.PrivateSystemProperties = New ManagementSystemProperties(Me.PrivateLateBoundObject)
        Me.curObj = Me.PrivateLateBoundObject
    End Sub
    
    ' Different overloads of GetInstances() help in enumerating instances of the WMI class.
    
    Public Overloads Shared Function GetInstances() As SecurityDescriptorCollection
        ' The parameterless, condition-only and properties-only overloads pass a Nothing scope on
        ' to the query overload, so they use StaticScope or a new root\CimV2 scope.
        Return SecurityDescriptor.GetInstances(Nothing, Nothing, Nothing)
    End Function
    
    Public Overloads Shared Function GetInstances(ByVal condition As String) As SecurityDescriptorCollection
        Return SecurityDescriptor.GetInstances(Nothing, condition, Nothing)
    End Function
    
    Public Overloads Shared Function GetInstances(ByVal selectedProperties() As String) As SecurityDescriptorCollection
        Return SecurityDescriptor.GetInstances(Nothing, Nothing, selectedProperties)
    End Function
    
    Public Overloads Shared Function GetInstances(ByVal condition As String, ByVal selectedProperties() As String) As SecurityDescriptorCollection
        Return SecurityDescriptor.GetInstances(Nothing, condition, selectedProperties)
    End Function
    
    Public Overloads Shared Function GetInstances(ByVal mgmtScope As System.Management.ManagementScope, ByVal enumOptions As System.Management.EnumerationOptions) As SecurityDescriptorCollection
        ' Scope resolution: an explicit scope wins, then StaticScope, then a new scope on
        ' root\CimV2; this overload lists every instance through ManagementClass.GetInstances
        ' instead of a query.
        If (mgmtScope Is Nothing) Then
            If (statMgmtScope Is Nothing) Then
                mgmtScope = New System.Management.ManagementScope
                mgmtScope.Path.NamespacePath = "root\CimV2"
            Else
                mgmtScope = statMgmtScope
            End If
        End If
        Dim pathObj As New System.Management.ManagementPath
        pathObj.ClassName = "Win32_SecurityDescriptor"
        pathObj.NamespacePath = "root\CimV2"
        Dim clsObject As New System.Management.ManagementClass(mgmtScope, pathObj, Nothing)
        If (enumOptions Is Nothing) Then
            enumOptions = New System.Management.EnumerationOptions
            ' Default options ask for locatable objects so each result carries the path that later
            ' Put or Delete calls need; caller-supplied options are used as given.
            enumOptions.EnsureLocatable = true
        End If
        Return New SecurityDescriptorCollection(clsObject.GetInstances(enumOptions))
    End Function
    
    Public Overloads Shared Function GetInstances(ByVal mgmtScope As System.Management.ManagementScope, ByVal condition As String) As SecurityDescriptorCollection
        Return SecurityDescriptor.GetInstances(mgmtScope, condition, Nothing)
    End Function
    
    Public Overloads Shared Function GetInstances(ByVal mgmtScope As System.Management.ManagementScope, ByVal selectedProperties() As String) As SecurityDescriptorCollection
        Return SecurityDescriptor.GetInstances(mgmtScope, Nothing, selectedProperties)
    End Function
    
    Public Overloads Shared Function GetInstances(ByVal mgmtScope As System.Management.ManagementScope, ByVal condition As String, ByVal selectedProperties() As String) As SecurityDescriptorCollection
        If (mgmtScope Is Nothing) Then
            If (statMgmtScope Is Nothing) Then
                mgmtScope = New System.Management.ManagementScope
                mgmtScope.Path.NamespacePath = "root\CimV2"
            Else
                mgmtScope = statMgmtScope
            End If
        End If
        ' A Nothing condition gives no WHERE clause and a Nothing list selects all properties.
        ' Example: condition "ControlFlags = 4" yields SELECT * FROM Win32_SecurityDescriptor
        ' WHERE ControlFlags = 4, and a property list limits each result to those properties.
        Dim ObjectSearcher As New System.Management.ManagementObjectSearcher(mgmtScope, New System.Management.SelectQuery("Win32_SecurityDescriptor", condition, selectedProperties))
        Dim enumOptions As New System.Management.EnumerationOptions
        ' Options are always set here, so this overload accepts no EnumerationOptions of its own.
        enumOptions.EnsureLocatable = true
        ObjectSearcher.Options = enumOptions
        Return New SecurityDescriptorCollection(ObjectSearcher.Get)
    End Function
    
    ' Function to create a new WMI object (i.e this object is created in the WMI database)
    ' based on the property values given through Init object.
    'This creates an object with ALL properties. If any keys need to be specified before creating the
    'object, specify them before calling CreateInstance method.
    
    <Browsable(true)>  _
    Public Shared Function CreateInstance() As SecurityDescriptor
        Dim mgmtScope As System.Management.ManagementScope = Nothing
        ' Uses StaticScope when set, else a new scope on root\CimV2.
        ' ManagementClass.CreateInstance makes an unsaved in-memory instance, which the
        ' ManagementObject constructor wraps in normal mode with AutoCommit True. Each later
        ' property set therefore calls Put unless AutoCommit is turned off first.
        If (statMgmtScope Is Nothing) Then
            mgmtScope = New System.Management.ManagementScope
            mgmtScope.Path.NamespacePath = SecurityDescriptor.CreatedWmiNamespace
        Else
            mgmtScope = statMgmtScope
        End If
        Dim mgmtPath As New System.Management.ManagementPath(CreatedClassName)
        Dim tmpMgmtClass As New System.Management.ManagementClass(mgmtScope, mgmtPath, Nothing)
        Return New SecurityDescriptor(tmpMgmtClass.CreateInstance)
    End Function
    
    ' This function deletes the created instance of the WMI object. Deletes only instances created through a call on CreateInstance function.
    
    <Browsable(true)>  _
    Public Sub Delete()
        ' Deletes the bound instance through WMI, so it needs normal mode, where
        ' PrivateLateBoundObject exists.
        Me.PrivateLateBoundObject.Delete
    End Sub
    
    ' Enumerator implementation for enabling foreach
    
    Public Class SecurityDescriptorCollection
        Implements ICollection
        
        ''' <summary>
        ''' Raw query result; wrapping into SecurityDescriptor happens lazily in CopyTo and the
        ''' enumerator, not when the collection is built.
        ''' </summary>
        Private privColObj As System.Management.ManagementObjectCollection
        
        Public Sub New(ByVal objCollection As System.Management.ManagementObjectCollection)
            MyBase.New
            Me.privColObj = objCollection
        End Sub
        
        Public Overridable ReadOnly Property Count() As Integer Implements ICollection.Count
            Get
                Return Me.privColObj.Count
            End Get
        End Property
        
        Public Overridable ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
            Get
                Return Me.privColObj.IsSynchronized
            End Get
        End Property
        
        Public Overridable ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
            Get
                ' The wrapper itself serves as the lock object, not the inner collection.
                Return Me
            End Get
        End Property
        
        Public Overridable Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ICollection.CopyTo
            ' Copies the raw ManagementObjects first, then replaces each copied slot with a
            ' wrapper, so the array must accept both types, as an Object array does. Example:
            ' index 2 with three items fills slots 2, 3 and 4 and then wraps those same three
            ' slots.
            Me.privColObj.CopyTo(array, index)
            Dim nCtr As Integer
            nCtr = index
            Do While (nCtr < (index + Me.privColObj.Count))
                array.SetValue(New SecurityDescriptor(CType(array.GetValue(nCtr),System.Management.ManagementObject)), nCtr)
                nCtr = (nCtr + 1)
            Loop
        End Sub
        
        Public Overridable Function GetEnumerator() As IEnumerator Implements ICollection.GetEnumerator
            ' Wraps the inner enumerator so foreach loops receive SecurityDescriptor objects.
            Return New SecurityDescriptorEnumerator(Me.privColObj.GetEnumerator)
        End Function
        
        Public Class SecurityDescriptorEnumerator
            Implements IEnumerator
            
            Private privObjEnum As System.Management.ManagementObjectCollection.ManagementObjectEnumerator
            
            Public Sub New(ByVal objEnum As System.Management.ManagementObjectCollection.ManagementObjectEnumerator)
                MyBase.New
                Me.privObjEnum = objEnum
            End Sub
            
            Public Overridable ReadOnly Property Current() As Object Implements IEnumerator.Current
                Get
                    ' A new wrapper is built on each read of Current, so two reads of the same
                    ' position return distinct SecurityDescriptor objects.
                    Return New SecurityDescriptor(CType(Me.privObjEnum.Current,System.Management.ManagementObject))
                End Get
            End Property
            
            Public Overridable Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                ' Movement and Reset are passed straight to the inner enumerator, so its behavior
                ' decides them.
                Return Me.privObjEnum.MoveNext
            End Function
            
            Public Overridable Sub Reset() Implements IEnumerator.Reset
                Me.privObjEnum.Reset
            End Sub
        End Class
    End Class
    
    ' TypeConverter to handle null values for ValueType properties
    
    Public Class WMIValueTypeConverter
        Inherits System.ComponentModel.TypeConverter
        
        ''' <summary>
        ''' Default converter for the property type; every member except ConvertTo simply delegates
        ''' to it.
        ''' </summary>
        Private baseConverter As System.ComponentModel.TypeConverter
        
        Private baseType As System.Type
        
        Public Sub New(ByVal inBaseType As System.Type)
            MyBase.New
            Me.baseConverter = System.ComponentModel.TypeDescriptor.GetConverter(inBaseType)
            ' Kept so ConvertTo can choose its branch by the property's type rather than by the
            ' value.
            Me.baseType = inBaseType
        End Sub
        
        Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal srcType As System.Type) As Boolean
            Return Me.baseConverter.CanConvertFrom(context, srcType)
        End Function
        
        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            Return Me.baseConverter.CanConvertTo(context, destinationType)
        End Function
        
        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            Return Me.baseConverter.ConvertFrom(context, culture, value)
        End Function
        
        Public Overrides Function CreateInstance(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal dictionary As System.Collections.IDictionary) As Object
            Return Me.baseConverter.CreateInstance(context, dictionary)
        End Function
        
        Public Overrides Function GetCreateInstanceSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return Me.baseConverter.GetCreateInstanceSupported(context)
        End Function
        
        Public Overrides Function GetProperties(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal value As Object, ByVal attributeVar() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection
            Return Me.baseConverter.GetProperties(context, value, attributeVar)
        End Function
        
        Public Overrides Function GetPropertiesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return Me.baseConverter.GetPropertiesSupported(context)
        End Function
        
        Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Return Me.baseConverter.GetStandardValues(context)
        End Function
        
        Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return Me.baseConverter.GetStandardValuesExclusive(context)
        End Function
        
        Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return Me.baseConverter.GetStandardValuesSupported(context)
        End Function
        
        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
            ' Enum-typed properties: a value already of the target type passes through unchanged,
            ' and a null value that the descriptor says not to serialize becomes the marker string
            ' NULL_ENUM_VALUE.
            If (Me.baseType.BaseType Is GetType([Enum])) Then
                If (value.GetType Is destinationType) Then
                    Return value
                End If
                If ((value = Nothing)  _
                            AndAlso ((Not (context) Is Nothing)  _
                            AndAlso (context.PropertyDescriptor.ShouldSerializeValue(context.Instance) = false))) Then
                    Return "NULL_ENUM_VALUE"
                End If
                Return Me.baseConverter.ConvertTo(context, culture, value, destinationType)
            End If
            ' Boolean derives from ValueType, so this branch is taken exactly when the property
            ' type is Boolean, and a non-serialized null shows as an empty string.
            If ((Me.baseType Is GetType(Boolean))  _
                        AndAlso (Me.baseType.BaseType Is GetType(ValueType))) Then
                If ((value = Nothing)  _
                            AndAlso ((Not (context) Is Nothing)  _
                            AndAlso (context.PropertyDescriptor.ShouldSerializeValue(context.Instance) = false))) Then
                    Return ""
                End If
                Return Me.baseConverter.ConvertTo(context, culture, value, destinationType)
            End If
            ' Every other type, UInt32 of ControlFlags among them, shows an empty string whenever
            ' the descriptor says not to serialize, whatever the value. Example: a null
            ' ControlFlags makes IsControlFlagsNull True and ShouldSerializeControlFlags False, so
            ' the grid shows blank instead of 0.
            If ((Not (context) Is Nothing)  _
                        AndAlso (context.PropertyDescriptor.ShouldSerializeValue(context.Instance) = false)) Then
                Return ""
            End If
            Return Me.baseConverter.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class
    
    ' Embedded class to represent WMI system Properties.
    
    <TypeConverter(GetType(ExpandableObjectConverter))>  _
    Public Class ManagementSystemProperties
        
        ''' <summary>
        ''' Each getter reads live from this object, with no caching, so values follow the object's
        ''' current state.
        ''' </summary>
        Private PrivateLateBoundObject As System.Management.ManagementBaseObject
        
        Public Sub New(ByVal ManagedObject As System.Management.ManagementBaseObject)
            MyBase.New
            Me.PrivateLateBoundObject = ManagedObject
        End Sub
        
        <Browsable(true)>  _
        Public ReadOnly Property GENUS() As Integer
            Get
                Return CType(Me.PrivateLateBoundObject("__GENUS"),Integer)
            End Get
        End Property
        
        <Browsable(true)>  _
        Public ReadOnly Property [CLASS]() As String
            Get
                Return CType(Me.PrivateLateBoundObject("__CLASS"),String)
            End Get
        End Property
        
        <Browsable(true)>  _
        Public ReadOnly Property SUPERCLASS() As String
            Get
                Return CType(Me.PrivateLateBoundObject("__SUPERCLASS"),String)
            End Get
        End Property
        
        <Browsable(true)>  _
        Public ReadOnly Property DYNASTY() As String
            Get
                Return CType(Me.PrivateLateBoundObject("__DYNASTY"),String)
            End Get
        End Property
        
        <Browsable(true)>  _
        Public ReadOnly Property RELPATH() As String
            Get
                ' __RELPATH is the path relative to the namespace, without server and namespace
                ' parts, unlike PATH below.
                Return CType(Me.PrivateLateBoundObject("__RELPATH"),String)
            End Get
        End Property
        
        <Browsable(true)>  _
        Public ReadOnly Property PROPERTY_COUNT() As Integer
            Get
                Return CType(Me.PrivateLateBoundObject("__PROPERTY_COUNT"),Integer)
            End Get
        End Property
        
        <Browsable(true)>  _
        Public ReadOnly Property DERIVATION() As String()
            Get
                ' Ancestor class names, the same list CheckIfProperClass scans to accept derived
                ' classes.
                Return CType(Me.PrivateLateBoundObject("__DERIVATION"),String())
            End Get
        End Property
        
        <Browsable(true)>  _
        Public ReadOnly Property SERVER() As String
            Get
                Return CType(Me.PrivateLateBoundObject("__SERVER"),String)
            End Get
        End Property
        
        <Browsable(true)>  _
        Public ReadOnly Property [NAMESPACE]() As String
            Get
                Return CType(Me.PrivateLateBoundObject("__NAMESPACE"),String)
            End Get
        End Property
        
        <Browsable(true)>  _
        Public ReadOnly Property PATH() As String
            Get
                Return CType(Me.PrivateLateBoundObject("__PATH"),String)
            End Get
        End Property
    End Class
End Class
