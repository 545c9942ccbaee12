' Builds a security descriptor from two access entries, reads it back through its path, queries
' the entries and deletes one. Off Windows it runs on the WMI stand-in in stubs/System.Management.
Module Program

    ''' <summary>
    ''' Builds a Win32_Trustee that this module never saves; its callers use it only as an embedded
    ''' value inside an ACE or a descriptor.
    ''' </summary>
    Function NewTrustee(ByVal domain As String, ByVal name As String) As ManagementBaseObject
        Dim trustee As ManagementObject = New ManagementClass(Nothing, New ManagementPath("Win32_Trustee"), Nothing).CreateInstance()
        trustee("Domain") = domain
        trustee("Name") = name
        Return trustee
    End Function

    Function NewAce(ByVal accessMask As UInteger, ByVal aceType As ACE.AceTypeValues, ByVal trustee As ManagementBaseObject) As ACE
        Dim entry As ACE = ACE.CreateInstance()
        ' With AutoCommit off, the three writes below stay on this object until CommitObject saves
        ' them in one step, and that save is also what gives the entry a path.
        entry.AutoCommit = False
        entry.AccessMask = accessMask
        entry.AceType = aceType
        entry.Trustee = trustee
        entry.CommitObject()
        Return entry
    End Function

    Sub Main()
        Dim alice As ManagementBaseObject = NewTrustee("EXAMPLE", "alice")
        Dim bob As ManagementBaseObject = NewTrustee("EXAMPLE", "bob")
        Dim allowAlice As ACE = NewAce(2032127, ACE.AceTypeValues.Access_Allowed, alice)
        Dim denyBob As ACE = NewAce(65536, ACE.AceTypeValues.Access_Denied, bob)

        Dim created As SecurityDescriptor = SecurityDescriptor.CreateInstance()
        created.AutoCommit = False
        created.ControlFlags = 4
        ' The DACL holds the underlying management objects of the two entries, not the ACE
        ' wrappers themselves.
        created.DACL = New ManagementBaseObject() {allowAlice.LateBoundObject, denyBob.LateBoundObject}
        created.Owner = alice
        created.CommitObject()

        Dim descriptor As New SecurityDescriptor(created.Path)
        Console.WriteLine("ControlFlags: {0}", descriptor.ControlFlags)
        Console.WriteLine("Owner: {0}", descriptor.Owner("Name"))
        For Each entry As ManagementBaseObject In descriptor.DACL
            ' Each DACL element comes back as a plain ManagementBaseObject, and wrapping it in ACE
            ' gives typed access to its values.
            Dim embedded As New ACE(entry)
            Console.WriteLine("DACL entry: {0} {1} for {2}", embedded.AceType, embedded.AccessMask, embedded.Trustee("Name"))
        Next

        For Each found As ACE In ACE.GetInstances("AceType = 1")
            Console.WriteLine("Denied: {0} for {1}", found.AccessMask, found.Trustee("Name"))
        Next

        denyBob.Delete()
        ' With no condition, GetInstances returns every saved ACE instance, and this count is
        ' taken after the deletion above.
        Console.WriteLine("ACE entries left: {0}", ACE.GetInstances().Count)
    End Sub

End Module
