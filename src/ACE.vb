' Wraps one WMI Win32_ACE object (an access-control entry with access mask, flags, type,
' object-type GUIDs and trustee) as a component whose properties can be shown and edited in a
' property grid. Each instance works through curObj, which is either a path-bound ManagementObject
' or an embedded ManagementBaseObject handed in by the caller. Property setters write into curObj
' and, only for the path-bound case with AutoCommit on, write the whole object back with Put.
' Shared GetInstances and CreateInstance choose a scope from their argument, then the shared
' StaticScope, then a new scope on root\CimV2, and return results wrapped in ACE or ACECollection.
' WMIValueTypeConverter and ManagementSystemProperties serve grid display: the first shows null
' values as blank or NULL_ENUM_VALUE, the second exposes the double-underscore system properties.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Management
Imports System.Collections
Imports System.ComponentModel.Design.Serialization
Imports System.CodeDom

'<summary>
'The Win32_ACE WMI class represents a ACE entry in the DACL or SACL of a Win32_LogicalFileSecuritySetting instance.
'</summary>
Public Class  ACE
	Inherits System.ComponentModel.Component
    ''' <summary>
    ''' NULL_ENUM_VALUE marks a missing AceType: the AceType getter returns it when the WMI value is
    ''' null, and the setter turns it back into null, so 0 to 2 are the only values ever stored.
    ''' </summary>
    Public Enum AceTypeValues
        Access_Allowed = 0
        Access_Denied = 1
        Audit = 2
        NULL_ENUM_VALUE = 3
    End Enum
	'Private variables to hold the properties
	Private PrivateSystemProperties As ManagementSystemProperties
	''' <summary>
	''' Set only in the path-bound case; Put, Delete, Scope and Path all go through this field and
	''' never through curObj.
	''' </summary>
	Private PrivateLateBoundObject As System.Management.ManagementObject
	''' <summary>
	''' When True, every property setter and Reset method writes the object back at once; when
	''' False, changes stay local until CommitObject.
	''' </summary>
	Private AutoCommitProp As Boolean
	Private embeddedObj As System.Management.ManagementBaseObject
	''' <summary>
	''' The object that every property reads and writes; it points to either PrivateLateBoundObject
	''' or embeddedObj, depending on the constructor used.
	''' </summary>
	Private curObj As System.Management.ManagementBaseObject
	''' <summary>
	''' True means there is no path-bound object, so Put, Scope and Path are skipped and changes
	''' reach WMI only through whatever object contains this one.
	''' </summary>
	Private isEmbedded As Boolean

	'Static variables to hold WMI class path information (for GetInstances() and CreateInstance() methods) 
	Private Shared CreatedWmiNamespace As String = "root\CimV2"
	''' <summary>
	''' Fallback class name for ManagementClassName and the class path that CreateInstance builds
	''' its ManagementClass from.
	''' </summary>
	Private Shared CreatedClassName As String = "Win32_ACE"

	'Private field to hold the scope of the WMI namespace in which the class resides.
	Private Shared statMgmtScope As System.Management.ManagementScope = Nothing

	'<summary>
	'Creates a new instance
	'</summary>
	Public Sub New()
		MyBase.New()
		' With a null path, InitializeObject skips the class check and binds an unbound
		' ManagementObject.
		InitializeObject(Nothing, Nothing, Nothing)
	End Sub

	'<summary>
	'Creates a new instance
	'</summary>
	Public Sub New(ByVal path As System.Management.ManagementPath, ByVal getOptions As System.Management.ObjectGetOptions)
		MyBase.New()
		InitializeObject(Nothing, path, getOptions)
	End Sub

	'<summary>
	'Creates a new instance
	'</summary>
	Public Sub New(ByVal mgmtScope As System.Management.ManagementScope, ByVal path As System.Management.ManagementPath)
		MyBase.New()
		InitializeObject(mgmtScope, path, Nothing)
	End Sub

	'<summary>
	'Creates a new instance
	'</summary>
	Public Sub New(ByVal path As System.Management.ManagementPath)
		MyBase.New()
		InitializeObject(Nothing, path, Nothing)
	End Sub

	'<summary>
	'Creates a new instance
	'</summary>
	Public Sub New(ByVal mgmtScope As System.Management.ManagementScope, ByVal path As System.Management.ManagementPath, ByVal getOptions As System.Management.ObjectGetOptions)
		MyBase.New()
		InitializeObject(mgmtScope, path, getOptions)
	End Sub

	'<summary>
	'Creates a new instance
	'</summary>
	Public Sub New(ByVal theObject As System.Management.ManagementObject)
		MyBase.New()
		' Initialize runs first so AutoCommit is True and isEmbedded False before the object is
		' stored.
		Initialize()
		' The check accepts the exact class or any class that lists Win32_ACE in its __DERIVATION,
		' compared case-insensitively.
		If CheckIfProperClass(theObject) = True Then
			PrivateLateBoundObject = theObject
			PrivateSystemProperties = New ManagementSystemProperties(PrivateLateBoundObject)
			curObj = PrivateLateBoundObject
		Else
			Throw New ArgumentException("Class name does not match.")
		End If
	End Sub

	'<summary>
	'Creates a new instance
	'</summary>
	Public Sub New(ByVal theObject As System.Management.ManagementBaseObject)
		MyBase.New()
		Initialize()
		If CheckIfProperClass(theObject) = True Then
			' PrivateLateBoundObject stays Nothing here, which is why every write-back below is
			' guarded by isEmbedded.
			embeddedObj = theObject
			PrivateSystemProperties = New ManagementSystemProperties(theObject)
			curObj = embeddedObj
			isEmbedded = True
		Else
			Throw New ArgumentException("Class name does not match.")
		End If
	End Sub

	'<summary>
	'Property returns the namespace of the WMI class.
	'</summary>
	<browsable(true), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
	Public ReadOnly Property OriginatingNamespace() As String
		Get
			' Fixed text; it is not read from the wrapped object, so it does not follow a scope
			' that points elsewhere.
			OriginatingNamespace = "root\CimV2"
		End Get
	End Property

	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),  _
	browsable(true)>  _
	Public ReadOnly Property ManagementClassName() As String
		Get
			' Starts from the constant and switches to the object's __CLASS only when an object
			' with a class path is present. During construction curObj is still Nothing, so
			' CheckIfProperClass compares against the constant Win32_ACE.
			Dim strRet As String = CreatedClassName
			If curObj Is Nothing = False Then
				If curObj.ClassPath Is Nothing = False Then
					strRet = CStr(curObj("__CLASS"))
					' An empty or missing __CLASS falls back to the constant, so the result is
					' never null.
					If (strRet Is Nothing) OrElse (strRet Is System.String.Empty) Then
						strRet = CreatedClassName
					End If
				End If
			End If
			Return strRet
		End Get
	End Property

	'<summary>
	'Property pointing to an instance of WMI system properties
	'</summary>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),  _
	browsable(true)>  _
	Public ReadOnly Property SystemProperties() As ManagementSystemProperties
		Get
			Return PrivateSystemProperties
		End Get
	End Property

	'<summary>
	'Property returning the underlying lateBound object
	'</summary>
	<browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
	Public ReadOnly Property LateBoundObject() As System.Management.ManagementBaseObject
		Get
			Return curObj
		End Get
	End Property

	'<summary>
	'Property returning the scope of this object
	'</summary>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),  _
	browsable(true)>  _
	Public Property Scope() As System.Management.ManagementScope
		Get
			' Embedded objects have no scope of their own, so the getter gives Nothing and the
			' setter below does nothing.
			If Not isEmbedded Then
				Return PrivateLateBoundObject.Scope
			End If
			Return Nothing
		End Get
		Set(ByVal Value As System.Management.ManagementScope)
			If Not isEmbedded Then
				PrivateLateBoundObject.Scope = Value
			End If
		End Set
	End Property

	'<summary>
	'Property indicating if the object is committed immediately to the WMI cimom
	'</summary>
	<browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
	Public Property AutoCommit() As Boolean
		Get
			Return AutoCommitProp
		End Get
		Set(ByVal Value As Boolean)
			AutoCommitProp = Value
		End Set
	End Property

	'<summary>
	'Property returning the path for this object
	'</summary>
	<browsable(true)>  _
	Public Property Path() As System.Management.ManagementPath
		Get
			' Embedded objects report no path; setting one on them is silently ignored.
			If Not isEmbedded Then
				Return PrivateLateBoundObject.Path
			End If
			Return Nothing
		End Get
		Set(ByVal Value As System.Management.ManagementPath)
			If Not isEmbedded Then
				' A path whose ClassName already matches passes at once; otherwise the object at
				' that path is fetched and its __CLASS and derivation are checked.
				If Not CheckIfProperClass(Nothing, Value, Nothing) Then
					Throw New ArgumentException("Class name does not match.")
				Else
					PrivateLateBoundObject.Path = Value
				End If
			End If
		End Set
	End Property

	'<summary>
	'Property pointing to the WMI namespace in which the class resides.
	'</summary>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),  _
	browsable(true)>  _
	Public Shared Property StaticScope() As System.Management.ManagementScope
		Get
			' One value shared by every ACE and every shared method; setting it changes the
			' default scope of later GetInstances and CreateInstance calls.
			Return statMgmtScope
		End Get
		Set(ByVal Value As System.Management.ManagementScope)
			statMgmtScope = Value
		End Set
	End Property

	'<summary>
	'Property to indicate if the value is NULL
	'</summary>
	<browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
	Public ReadOnly Property IsAccessMaskNull() As Boolean
		Get
			' Backs ShouldSerializeAccessMask, which lets a designer tell a real 0 from a missing
			' value.
			If (curObj.GetPropertyValue("AccessMask") Is Nothing) Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property

	'<summary>
	'Property for Win32_ACE.AccessMask
	'</summary>
	<TypeConverter(GetType(WMIValueTypeConverter)),  _
	Description("Bit flags representing rights granted/denied to the trustee"),  _
	browsable(true), _
	DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
	Public Property AccessMask() As UInteger
		Get
			' A null mask reads as 0, so only IsAccessMaskNull can tell the two apart.
			If (curObj.GetPropertyValue("AccessMask") Is Nothing) Then
				Return 0
			Else
				Return CType(curObj.GetPropertyValue("AccessMask"),UInteger)
			End If
		End Get
		Set(ByVal Value As UInteger)
			' The value goes into curObj first; Put then writes the whole object, not just this
			' property.
			curObj("AccessMask") = Value
			If (isEmbedded = False) Then
				If AutoCommitProp = True Then
					PrivateLateBoundObject.Put
				End If
			End If
		End Set
	End Property

	'<summary>
	'Property to indicate if the value is NULL
	'</summary>
	<browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
	Public ReadOnly Property IsAceFlagsNull() As Boolean
		Get
			' Backs ShouldSerializeAceFlags.
			If (curObj.GetPropertyValue("AceFlags") Is Nothing) Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property

	'<summary>
	'Property for Win32_ACE.AceFlags
	'</summary>
	<TypeConverter(GetType(WMIValueTypeConverter)),  _
	Description("Bit flags specifying inheritance of the ACE"),  _
	browsable(true), _
	DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
	Public Property AceFlags() As UInteger
		Get
			' Null flags read as 0, the same as a stored 0.
			If (curObj.GetPropertyValue("AceFlags") Is Nothing) Then
				Return 0
			Else
				Return CType(curObj.GetPropertyValue("AceFlags"),UInteger)
			End If
		End Get
		Set(ByVal Value As UInteger)
			' Same write rule as AccessMask: local change, then Put only when path-bound with
			' AutoCommit on.
			curObj("AceFlags") = Value
			If (isEmbedded = False) Then
				If AutoCommitProp = True Then
					PrivateLateBoundObject.Put
				End If
			End If
		End Set
	End Property

	'<summary>
	'Property to indicate if the value is NULL
	'</summary>
	<browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
	Public ReadOnly Property IsAceTypeNull() As Boolean
		Get
			' Backs ShouldSerializeAceType.
			If (curObj.GetPropertyValue("AceType") Is Nothing) Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property

	'<summary>
	'Property for Win32_ACE.AceType
	'</summary>
	<TypeConverter(GetType(WMIValueTypeConverter)),  _
	Description("The type of ACE entry this is"),  _
	browsable(true), _
	DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public Property AceType() As AceTypeValues
        Get
            ' A null type maps to NULL_ENUM_VALUE instead of 0, because 0 already means
            ' Access_Allowed.
            If (curObj.GetPropertyValue("AceType") Is Nothing) Then
                Return AceTypeValues.NULL_ENUM_VALUE
            Else
                ' Convert.ToInt32 accepts whatever integer type WMI hands back; for example a
                ' stored 1 becomes Access_Denied. CType to an enum does not range-check, so a
                ' number outside 0 to 3 comes back as an unnamed enum value.
                Return CType(System.Convert.ToInt32(curObj.GetPropertyValue("AceType")), AceTypeValues)
            End If
        End Get
        Set(ByVal Value As AceTypeValues)
            ' Choosing NULL_ENUM_VALUE clears the property, so IsAceTypeNull then reads True.
            If AceTypeValues.NULL_ENUM_VALUE = Value Then
                curObj.SetPropertyValue("AceType", Nothing)
            Else
                curObj.SetPropertyValue("AceType", Value)
            End If
            If (isEmbedded = False) Then
                If AutoCommitProp = True Then
                    PrivateLateBoundObject.Put()
                End If
            End If
        End Set
    End Property

	'<summary>
	'Property for Win32_ACE.GuidInheritedObjectType
	'</summary>
	<Description("The guid associated with the parent of the object these rights apply to"),  _
	browsable(true), _
	DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
	Public Property GuidInheritedObjectType() As String
		Get
			' Text is returned as stored; there is no null flag or default for the GUID
			' properties.
			Return CStr(curObj.GetPropertyValue("GuidInheritedObjectType"))
		End Get
		Set(ByVal Value As String)
			' Follows the same write rule as the other setters.
			curObj("GuidInheritedObjectType") = Value
			If (isEmbedded = False) Then
				If AutoCommitProp = True Then
					PrivateLateBoundObject.Put
				End If
			End If
		End Set
	End Property

	'<summary>
	'Property for Win32_ACE.GuidObjectType
	'</summary>
	<Description("The guid associated with the type of object these rights apply to"),  _
	browsable(true), _
	DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
	Public Property GuidObjectType() As String
		Get
			Return CStr(curObj.GetPropertyValue("GuidObjectType"))
		End Get
		Set(ByVal Value As String)
			' Follows the same write rule as the other setters.
			curObj("GuidObjectType") = Value
			If (isEmbedded = False) Then
				If AutoCommitProp = True Then
					PrivateLateBoundObject.Put
				End If
			End If
		End Set
	End Property

	'<summary>
	'Property for Win32_ACE.Trustee
	'</summary>
	<Description("The trustee of this ACE entry"),  _
	browsable(true), _
	DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
	Public Property Trustee() As System.Management.ManagementBaseObject
		Get
			' The trustee is itself an embedded WMI object and is returned untyped.
			Return CType(curObj.GetPropertyValue("Trustee"),System.Management.ManagementBaseObject)
		End Get
		Set(ByVal Value As System.Management.ManagementBaseObject)
			' Replaces the whole embedded trustee; the write rule matches the other setters.
			curObj("Trustee") = Value
			If (isEmbedded = False) Then
				If AutoCommitProp = True Then
					PrivateLateBoundObject.Put
				End If
			End If
		End Set
	End Property

	'<summary>
	'Helper method for enforcing the runtime type of embedded properties.
	'</summary>
	Private Function CheckIfProperClass(ByVal mgmtScope As System.Management.ManagementScope, ByVal path As System.Management.ManagementPath, ByVal OptionsParam As System.Management.ObjectGetOptions) As Boolean
		' Fast path: decide from the class name in the path, without contacting WMI.
		If ((path Is Nothing) = False) Then
			If (String.Compare(path.ClassName, Me.ManagementClassName, true, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
				Return true
			End If
		End If
		' Builds an object for the path and checks its class; reading its properties binds it to
		' WMI, so a path that cannot be resolved fails here.
		Return CheckIfProperClass(New System.Management.ManagementObject(mgmtScope, path, OptionsParam))
	End Function

	'<summary>
	'Helper method for enforcing the runtime type of embedded properties.
	'</summary>
	Private Function CheckIfProperClass(ByVal theObj As System.Management.ManagementBaseObject) As Boolean
		' Exact match on __CLASS, ignoring case with the invariant culture.
		If ((theObj Is Nothing) = False) AndAlso (String.Compare(CStr(theObj("__CLASS")), Me.ManagementClassName, true, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
			Return true
		Else
			' __DERIVATION lists the ancestor class names; a match on any of them accepts a
			' subclass of Win32_ACE.
			Dim parents As System.Array = CType(theObj("__DERIVATION"),System.Array)
			If (parents Is Nothing = False) Then
				Dim i As Integer = 0
				For i =0 To parents.Length - 1
					If (String.Compare(CStr(parents.GetValue(i)), Me.ManagementClassName, true, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
						Return true
					End If
				Next i
			End If
		End If
		Return false
	End Function

	'<summary>
	'Function to check if Property AccessMask value is NULL 
	'</summary>
	Private Function ShouldSerializeAccessMask() As Boolean
		' ShouldSerialize and Reset methods are found by name by the component model; the grid
		' uses them to bold or reset a property, and WMIValueTypeConverter calls
		' ShouldSerializeValue to blank out nulls.
		If (IsAccessMaskNull = false) Then
			Return true
		End If
		Return false
	End Function

	'<summary>
	'Function to reset Property AccessMask value to NULL 
	'</summary>
	Private Sub ResetAccessMask()
		' Clears the value to null, after which IsAccessMaskNull is True and the getter returns 0;
		' the write rule matches the setters.
		curObj("AccessMask") = Nothing
		If (isEmbedded = False) Then
			If AutoCommitProp = True Then
				PrivateLateBoundObject.Put
			End If
		End If
	End Sub

	'<summary>
	'Function to check if Property AceFlags value is NULL 
	'</summary>
	Private Function ShouldSerializeAceFlags() As Boolean
		If (IsAceFlagsNull = false) Then
			Return true
		End If
		Return false
	End Function

	'<summary>
	'Function to reset Property AceFlags value to NULL 
	'</summary>
	Private Sub ResetAceFlags()
		' Clears the flags to null under the same write rule.
		curObj("AceFlags") = Nothing
		If (isEmbedded = False) Then
			If AutoCommitProp = True Then
				PrivateLateBoundObject.Put
			End If
		End If
	End Sub

	'<summary>
	'Function to check if Property AceType value is NULL 
	'</summary>
	Private Function ShouldSerializeAceType() As Boolean
		If (IsAceTypeNull = false) Then
			Return true
		End If
		Return false
	End Function

	'<summary>
	'Function to reset Property AceType value to NULL 
	'</summary>
	Private Sub ResetAceType()
		' Clears the type to null, so the getter then returns NULL_ENUM_VALUE.
		curObj("AceType") = Nothing
		If (isEmbedded = False) Then
			If AutoCommitProp = True Then
				PrivateLateBoundObject.Put
			End If
		End If
	End Sub

	'<summary>
	'Function to reset Property GuidInheritedObjectType value to NULL 
	'</summary>
	Private Sub ResetGuidInheritedObjectType()
		' The GUID properties have Reset methods but no ShouldSerialize method.
		curObj("GuidInheritedObjectType") = Nothing
		If (isEmbedded = False) Then
			If AutoCommitProp = True Then
				PrivateLateBoundObject.Put
			End If
		End If
	End Sub

	'<summary>
	'Function to reset Property GuidObjectType value to NULL 
	'</summary>
	Private Sub ResetGuidObjectType()
		curObj("GuidObjectType") = Nothing
		If (isEmbedded = False) Then
			If AutoCommitProp = True Then
				PrivateLateBoundObject.Put
			End If
		End If
	End Sub

	'<summary>
	'Function to reset Property Trustee value to NULL 
	'</summary>
	Private Sub ResetTrustee()
		' Removes the trustee object under the same write rule.
		curObj("Trustee") = Nothing
		If (isEmbedded = False) Then
			If AutoCommitProp = True Then
				PrivateLateBoundObject.Put
			End If
		End If
	End Sub

	'<summary>
	'Commits the object to the WMI repository
	'</summary>
	<browsable(true)>  _
	Public Sub CommitObject()
		' Writes all pending local changes in one Put, whatever AutoCommit is; for an embedded
		' object it does nothing.
		If (isEmbedded = False) Then
			PrivateLateBoundObject.Put
		End If
	End Sub

	'<summary>
	'Commits the object to the WMI repository
	'</summary>
	<browsable(true)>  _
	Public Sub CommitObject(ByVal putOptions As System.Management.PutOptions)
		If (isEmbedded = False) Then
			' Same as above but passes the caller's PutOptions to Put.
			PrivateLateBoundObject.Put(putOptions)
		End If
	End Sub

	'++++++  Initializes Member Variables ++++++
    Private Sub Initialize()
		' Defaults used by every constructor: write-back on, path-bound.
		AutoCommitProp = True
		isEmbedded = False
	End Sub

	'++++++  Helper Method to extract Path ++++++
    Private Shared Function ConstructPath() As String
		' Returns the namespace and class joined as one path string.
		Return "root\CimV2:Win32_ACE"
	End Function

	'++++++ Initializes the object - Called from the constructors + ++++++
	Private Sub InitializeObject(ByVal mgmtScope As System.Management.ManagementScope, ByVal path As System.Management.ManagementPath, ByVal getOptions As System.Management.ObjectGetOptions)
		Initialize
		' Only a non-null path is checked; a null path leaves an unbound object to fill in and Put
		' later.
		If (path Is Nothing) = False Then
			' The scope and options given are reused for this check, so a path that fails here
			' never becomes the bound object.
			If  (CheckIfProperClass(mgmtScope, path, getOptions) <> true) Then
				Throw  New ArgumentException("Class name does not match.")
			End If
		End If
		' Scope, path and options pass straight to the ManagementObject, and the system properties
		' read from the same object.
		PrivateLateBoundObject = New System.Management.ManagementObject(mgmtScope, path, getOptions)
		PrivateSystemProperties = New ManagementSystemProperties(PrivateLateBoundObject)
		' curObj is set last, so ManagementClassName used the constant during the check above.
		curObj = PrivateLateBoundObject
	End Sub

	'++++++ Static methods for getting references to all instances ++++++
	Public Shared Function GetInstances() As  ACECollection
		' The parameterless and single-argument overloads pass Nothing for the missing arguments
		' and end in the three-argument search form.
		Return  GetInstances(Nothing, Nothing, Nothing)
	End Function

	Public Shared Function GetInstances(ByVal [condition] As String) As  ACECollection
		Return  GetInstances(Nothing, condition, Nothing)
	End Function

	Public Shared Function GetInstances(ByVal selectedProperties() As String) As  ACECollection
		Return  GetInstances(Nothing, Nothing, selectedProperties)
	End Function

	Public Shared Function GetInstances(ByVal [condition] As String, ByVal selectedProperties() As String) As  ACECollection
		Return  GetInstances(Nothing, [condition], selectedProperties)
	End Function

	''' <summary>
	''' Enumerates every instance of the class through ManagementClass, with no condition or
	''' property list.
	''' </summary>
	Public Shared Function GetInstances(ByVal mgmtScope As System.Management.ManagementScope, ByVal enumOptions As System.Management.EnumerationOptions) As  ACECollection
		' Scope order: the argument, then StaticScope, then a new scope on root\CimV2.
		If (mgmtScope Is Nothing) Then
			If (statMgmtScope Is Nothing) Then
				mgmtScope = New System.Management.ManagementScope
				mgmtScope.Path.NamespacePath = CreatedWmiNamespace
			Else
				mgmtScope = statMgmtScope
			End If
		End If
		Dim pathObj As System.Management.ManagementPath = New System.Management.ManagementPath
		pathObj.ClassName = "Win32_ACE"
		' The class path always names root\CimV2, whatever namespace the chosen scope points at.
		pathObj.NamespacePath = CreatedWmiNamespace
		Dim clsObject As System.Management.ManagementClass = New System.Management.ManagementClass(mgmtScope, pathObj, Nothing)
		' Default options ask for locatable results so each returned object carries a path and can
		' be Put or deleted.
		If enumOptions Is Nothing = True Then
			enumOptions = New System.Management.EnumerationOptions
			enumOptions.EnsureLocatable = True
		End If
		' The collection is wrapped, not copied; each item becomes an ACE only when read.
		Return  New ACECollection(clsObject.GetInstances(enumOptions))
	End Function

	''' <summary>
	''' A null condition in the query means no filter.
	''' </summary>
	Public Shared Function GetInstances(ByVal mgmtScope As System.Management.ManagementScope, ByVal [condition] As String) As  ACECollection
		Return  GetInstances(mgmtScope, [condition], Nothing)
	End Function

	Public Shared Function GetInstances(ByVal mgmtScope As System.Management.ManagementScope, ByVal selectedProperties() As String) As  ACECollection
		Return  GetInstances(mgmtScope, Nothing, selectedProperties)
	End Function

	''' <summary>
	''' Runs a WQL select on Win32_ACE: the condition becomes the WHERE text, for example "AceType =
	''' 1", and selectedProperties limits the columns, with null meaning all.
	''' </summary>
	Public Shared Function GetInstances(ByVal mgmtScope As System.Management.ManagementScope, ByVal [condition] As String, ByVal selectedProperties() As String) As  ACECollection
		If (mgmtScope Is Nothing) Then
			If (statMgmtScope Is Nothing) Then
				mgmtScope = New System.Management.ManagementScope
				mgmtScope.Path.NamespacePath = CreatedWmiNamespace
			Else
				mgmtScope = statMgmtScope
			End If
		End If
		' The search uses the chosen scope; the class name alone names the query target.
		Dim ObjectSearcher As System.Management.ManagementObjectSearcher = New System.Management.ManagementObjectSearcher(mgmtScope, New System.Management.SelectQuery("Win32_ACE", [condition], selectedProperties))
		Dim enumOptions As System.Management.EnumerationOptions = New System.Management.EnumerationOptions
		' Locatable results, as in the enumeration overload, so returned objects can be written
		' back.
		enumOptions.EnsureLocatable = True
		ObjectSearcher.Options = enumOptions
		Return  New ACECollection(ObjectSearcher.Get)
	End Function

	'<summary>
	'Factory Method that creates a new instance and return the object to the caller
	'</summary>
	<browsable(true)>  _
	Public Shared Function CreateInstance() As ACE
		' Same scope order as GetInstances, but with no argument to take first.
		Dim mgmtScope As System.Management.ManagementScope = Nothing
		If (statMgmtScope Is Nothing) Then
			mgmtScope = New System.Management.ManagementScope
			mgmtScope.Path.NamespacePath = CreatedWmiNamespace
		Else
			mgmtScope = statMgmtScope
		End If
		Dim mgmtPath As System.Management.ManagementPath = New System.Management.ManagementPath(CreatedClassName)
		Dim tmpMgmtClass As System.Management.ManagementClass = New System.Management.ManagementClass(mgmtScope, mgmtPath, Nothing)
		' CreateInstance on the class returns a ManagementObject, so the path-bound constructor
		' runs: the new object is not embedded, AutoCommit is on, and it is written to WMI by a
		' setter or CommitObject.
		Return New ACE(tmpMgmtClass.CreateInstance)
	End Function

	'<summary>
	'Delete the WMI object from the database
	'</summary>
	<browsable(true)>  _
	Public Sub Delete()
		' Removes the object that the path-bound field points at.
		PrivateLateBoundObject.Delete
	End Sub

	''' <summary>
	''' A read-only view over a WMI result set that presents each item as an ACE.
	''' </summary>
	Public Class  ACECollection
		Implements System.Collections.ICollection
		Private privColObj As System.Management.ManagementObjectCollection

		Public Sub New(ByVal objCollection As System.Management.ManagementObjectCollection)
			privColObj = objCollection
		End Sub

		Public Overridable ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
			Get
				Return privColObj.Count
			End Get
		End Property

		Public Overridable ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
			Get
				Return privColObj.IsSynchronized
			End Get
		End Property

		Public Overridable ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
			Get
				' Locks on the wrapper itself rather than on the wrapped collection.
				Return Me
			End Get
		End Property

		Public Overridable Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
			' Copies the raw ManagementObjects first, then replaces each one in place with an ACE
			' wrapping it. For index 2 and three results, slots 2, 3 and 4 end up holding ACE
			' objects, so the target array must accept ACE values.
			privColObj.CopyTo(array, index)
			Dim nCtr As Integer
			For nCtr = index To index + privColObj.Count - 1
                array.SetValue(New ACE(CType(array.GetValue(nCtr), System.Management.ManagementObject)), nCtr)
			Next nCtr
		End Sub

		Public Overridable Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
			' The enumerator wraps lazily; nothing is converted until Current is read.
			Return New ACEEnumerator(privColObj.GetEnumerator)
		End Function

		''' <summary>
		''' Adapts the WMI enumerator so that callers receive ACE objects.
		''' </summary>
		Public Class  ACEEnumerator
			Implements System.Collections.IEnumerator
			Private privObjEnum As System.Management.ManagementObjectCollection.ManagementObjectEnumerator

			Public Sub New(ByVal objEnum As System.Management.ManagementObjectCollection.ManagementObjectEnumerator)
				privObjEnum = objEnum
			End Sub

			Public Overridable ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
				Get
                    ' Each read of Current builds a new ACE, so two reads give two distinct
                    ' wrappers and reference comparisons between them fail.
                    Return New ACE(CType(privObjEnum.Current, System.Management.ManagementObject))
				End Get
			End Property

			Public Overridable Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
				' Moving and resetting go straight to the WMI enumerator.
				Return privObjEnum.MoveNext
			End Function

			Public Overridable Sub Reset() Implements System.Collections.IEnumerator.Reset
				privObjEnum.Reset
			End Sub
		End Class
	End Class

	'<summary>
	'TypeConverter to handle null values for ValueType properties
	'</summary>
	Public Class WMIValueTypeConverter
		Inherits System.ComponentModel.TypeConverter
		''' <summary>
		''' Converter for the property's own type; every method except ConvertTo hands off to it
		''' unchanged.
		''' </summary>
		Private baseConverter As System.ComponentModel.TypeConverter
		Private baseType As System.Type

		''' <summary>
		''' Through the TypeConverter attribute, the component model passes the type of the
		''' decorated property, such as UInteger or AceTypeValues, into this constructor.
		''' </summary>
		Public Sub New(ByVal inBaseType As System.Type)
			MyBase.New()
			baseConverter = System.ComponentModel.TypeDescriptor.GetConverter(inBaseType)
			baseType = inBaseType
		End Sub

		''' <summary>
		''' Parsing, standard values and sub-properties behave exactly like the base converter for
		''' the property's type.
		''' </summary>
		Public Overloads Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal srcType As System.Type) As Boolean
			Return baseConverter.CanConvertFrom(context, srcType)
		End Function

		Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
			Return baseConverter.CanConvertTo(context, destinationType)
		End Function

		Public Overloads Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
			Return baseConverter.ConvertFrom(context, culture, value)
		End Function

		Public Overloads Overrides Function CreateInstance(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal dictionary As System.Collections.IDictionary) As Object
			Return baseConverter.CreateInstance(context, dictionary)
		End Function

		Public Overloads Overrides Function GetCreateInstanceSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
			Return baseConverter.GetCreateInstanceSupported(context)
		End Function

		Public Overloads Overrides Function GetProperties(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal value As Object, ByVal attributeVar() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection
			Return baseConverter.GetProperties(context, value, attributeVar)
		End Function

		Public Overloads Overrides Function GetPropertiesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
			Return baseConverter.GetPropertiesSupported(context)
		End Function

		Public Overloads Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
			Return baseConverter.GetStandardValues(context)
		End Function

		Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
			Return baseConverter.GetStandardValuesExclusive(context)
		End Function

		Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
			Return baseConverter.GetStandardValuesSupported(context)
		End Function

		Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
			' Enum properties: a value already of the target type is returned unchanged.
			If (baseType.BaseType Is GetType(System.Enum)) Then
				If (value.GetType Is destinationType) Then
					Return value
				End If
				' A null enum property, which ShouldSerializeValue reports as not set, shows as
				' the text NULL_ENUM_VALUE; for example a null AceType reads as NULL_ENUM_VALUE
				' and displays that way.
				If ((value = Nothing) AndAlso (context Is Nothing = False) AndAlso (context.PropertyDescriptor.ShouldSerializeValue(context.Instance) = False)) Then
					Return "NULL_ENUM_VALUE"
				End If
				Return baseConverter.ConvertTo(context, culture, value, destinationType)
			End If
			' Boolean properties show blank when their value is not set.
			If ((baseType Is GetType(Boolean)) AndAlso (baseType.BaseType Is GetType(System.ValueType))) Then
				If ((value = Nothing) AndAlso (context Is Nothing = False) AndAlso (context.PropertyDescriptor.ShouldSerializeValue(context.Instance) = False)) Then
					Return ""
				End If
				Return baseConverter.ConvertTo(context, culture, value, destinationType)
			End If
			' Any other value type shows blank when not set; for example a null AccessMask reads
			' as 0, but the grid shows an empty cell instead of 0.
			If ((context Is Nothing = False) AndAlso (context.PropertyDescriptor.ShouldSerializeValue(context.Instance) = False)) Then
				Return ""
			End If
			Return baseConverter.ConvertTo(context, culture, value, destinationType)
		End Function
	End Class

	'<summary>
	'ManagementSystemProperties class to provide access to WMI system properties
	'</summary>
	<TypeConverter(GetType(ExpandableObjectConverter))>  _
     Public Class ManagementSystemProperties
		''' <summary>
		''' Keeps the object it was given and reads each system property from it on every call, so
		''' the values follow later changes to that object.
		''' </summary>
		Private PrivateLateBoundObject As System.Management.ManagementBaseObject
		Public Sub New(ByVal ManagedObject As System.Management.ManagementBaseObject)
			PrivateLateBoundObject = ManagedObject
		End Sub

		<browsable(true)>  _
		Public ReadOnly Property GENUS() As Integer
			Get
				' Each getter indexes the named double-underscore property and casts it to the
				' declared type.
				Return CType(PrivateLateBoundObject("__GENUS"),System.Int32)
			End Get
		End Property

		<browsable(true)>  _
		Public ReadOnly Property [CLASS]() As String
			Get
				Return CType(PrivateLateBoundObject("__CLASS"),System.String)
			End Get
		End Property

		<browsable(true)>  _
		Public ReadOnly Property SUPERCLASS() As String
			Get
				Return CType(PrivateLateBoundObject("__SUPERCLASS"),System.String)
			End Get
		End Property

		<browsable(true)>  _
		Public ReadOnly Property DYNASTY() As String
			Get
				Return CType(PrivateLateBoundObject("__DYNASTY"),System.String)
			End Get
		End Property

		<browsable(true)>  _
		Public ReadOnly Property RELPATH() As String
			Get
				Return CType(PrivateLateBoundObject("__RELPATH"),System.String)
			End Get
		End Property

		<browsable(true)>  _
		Public ReadOnly Property PROPERTY_COUNT() As Integer
			Get
				Return CType(PrivateLateBoundObject("__PROPERTY_COUNT"),System.Int32)
			End Get
		End Property

		<browsable(true)>  _
		Public ReadOnly Property DERIVATION() As String()
			Get
				' __DERIVATION holds the ancestor class names, the same list CheckIfProperClass
				' searches.
				Return CType(PrivateLateBoundObject("__DERIVATION"),System.String())
			End Get
		End Property

		<browsable(true)>  _
		Public ReadOnly Property SERVER() As String
			Get
				Return CType(PrivateLateBoundObject("__SERVER"),System.String)
			End Get
		End Property

		<browsable(true)>  _
		Public ReadOnly Property [NAMESPACE]() As String
			Get
				Return CType(PrivateLateBoundObject("__NAMESPACE"),System.String)
			End Get
		End Property

		<browsable(true)>  _
		Public ReadOnly Property PATH() As String
			Get
				' __PATH is the full object path; for an object that is not yet locatable it may
				' be empty.
				Return CType(PrivateLateBoundObject("__PATH"),System.String)
			End Get
		End Property
	End Class
End Class
