Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Xunit
Imports Info = MELRADEXStdEnumLib.WinAPIs.SECURITY_INFORMATION

''' <summary>
''' Checks how MELRADEXSecurityDescriptor compares two descriptors part by part and how it traces
''' one, using descriptors built in memory from well-known SIDs.
''' </summary>
Public Class SecurityTests
    ''' <summary>
    ''' Well-known SIDs in string form: Everyone, built-in Users and built-in Administrators.
    ''' </summary>
    Private Const Everyone As String = "S-1-1-0", Users As String = "S-1-5-32-545", Admins As String = "S-1-5-32-544"

    ''' <summary>
    ''' Builds a revision-2 raw ACL sized to the ACE count and inserts each ACE at the end, so order
    ''' is kept. It then wraps the ACL in a descriptor that is neither a container nor a directory
    ''' object, with no SACL. A Nothing owner yields a descriptor with no owner, while the group is
    ''' always set.
    ''' </summary>
    Private Shared Function Descriptor(ByVal Owner As String, ByVal Group As String, ParamArray Aces As CommonAce()) As CommonSecurityDescriptor
        Dim Dacl As New RawAcl(2, Aces.Length)
        For Each Ace In Aces
            Dacl.InsertAce(Dacl.Count, Ace)
        Next
        Return New CommonSecurityDescriptor(False, False, New RawSecurityDescriptor(ControlFlags.DiscretionaryAclPresent,
            If(Owner Is Nothing, Nothing, New SecurityIdentifier(Owner)), New SecurityIdentifier(Group), Nothing, Dacl))
    End Function

    ''' <summary>
    ''' An access-allowed ACE that is not a callback and has no opaque data; Flags lets a caller
    ''' mark the ACE Inherited.
    ''' </summary>
    Private Shared Function Allow(ByVal Sid As String, ByVal Mask As Integer, Optional ByVal Flags As AceFlags = AceFlags.None) As CommonAce
        Return New CommonAce(Flags, AceQualifier.AccessAllowed, Mask, New SecurityIdentifier(Sid), False, Nothing)
    End Function

    ''' <summary>
    ''' Asks for all four parts, runs CompareSecurity against Dest, and hands back through Left the
    ''' SecInfo left on the holder. Across these tests the group flag always remains, and the owner,
    ''' DACL or SACL flag remains only when that part differs.
    ''' </summary>
    Private Shared Function Compare(ByVal Source As CommonSecurityDescriptor, ByVal Dest As CommonSecurityDescriptor, ByRef Left As Info) As Boolean
        Dim SD As New MELRADEXSecurityDescriptor With {.SecurityDescriptor = Source,
            .SecInfo = Info.OWNER_SECURITY_INFORMATION Or Info.GROUP_SECURITY_INFORMATION Or Info.DACL_SECURITY_INFORMATION Or Info.SACL_SECURITY_INFORMATION}
        Compare = SD.CompareSecurity(Dest)
        Left = SD.SecInfo
    End Function

    <Fact>
    Public Sub CompareSecurityIgnoresInheritedAcesAndTheGroup()
        Dim Left As Info
        ' Source and Dest differ only in their group and in their inherited ACE; the explicit ACEs
        ' match, so the result is True and only the group flag is left.
        Dim Source = Descriptor(Admins, Users, Allow(Everyone, &H1200A9), Allow(Users, &H1F01FF, AceFlags.Inherited))
        Dim Dest = Descriptor(Admins, Everyone, Allow(Everyone, &H1200A9), Allow(Admins, &H1F01FF, AceFlags.Inherited))
        Assert.True(Compare(Source, Dest, Left))
        Assert.Equal(Info.GROUP_SECURITY_INFORMATION, Left)
        ' A source with no owner still compares equal to a destination owned by Admins.
        Assert.True(Compare(Descriptor(Nothing, Users, Allow(Everyone, &H1200A9)), Dest, Left))
    End Sub

    <Fact>
    Public Sub CompareSecurityKeepsWhatDiffers()
        Dim Left As Info
        Dim Source = Descriptor(Admins, Users, Allow(Everyone, &H1200A9))
        ' One extra explicit ACE in the destination makes the DACLs differ; the next call checks
        ' the same case in the other direction.
        Assert.False(Compare(Source, Descriptor(Admins, Users, Allow(Everyone, &H1200A9), Allow(Users, &H1200A9)), Left))
        Assert.Equal(Info.GROUP_SECURITY_INFORMATION Or Info.DACL_SECURITY_INFORMATION, Left)
        Assert.False(Compare(Descriptor(Admins, Users, Allow(Everyone, &H1200A9), Allow(Users, &H1200A9)), Descriptor(Admins, Users, Allow(Everyone, &H1200A9)), Left))
        Assert.Equal(Info.GROUP_SECURITY_INFORMATION Or Info.DACL_SECURITY_INFORMATION, Left)
        ' Same SID but a different access mask also counts as a DACL difference.
        Assert.False(Compare(Source, Descriptor(Admins, Users, Allow(Everyone, &H1F01FF)), Left))
        Assert.Equal(Info.GROUP_SECURITY_INFORMATION Or Info.DACL_SECURITY_INFORMATION, Left)
        Assert.False(Compare(Source, Descriptor(Users, Users, Allow(Everyone, &H1200A9)), Left))
        Assert.Equal(Info.GROUP_SECURITY_INFORMATION Or Info.OWNER_SECURITY_INFORMATION, Left)

        Dim Audited = Descriptor(Admins, Users, Allow(Everyone, &H1200A9))
        ' A SACL holding one failure audit for Everyone is the only difference here, so the SACL
        ' flag is kept.
        Audited.SystemAcl = New SystemAcl(False, False, 1)
        Audited.SystemAcl.AddAudit(AuditFlags.Failure, New SecurityIdentifier(Everyone), &H10000, InheritanceFlags.None, PropagationFlags.None)
        Assert.False(Compare(Source, Audited, Left))
        Assert.Equal(Info.GROUP_SECURITY_INFORMATION Or Info.SACL_SECURITY_INFORMATION, Left)
    End Sub

    <Fact>
    Public Sub TraceListsControlFlagsOwnerAndEachAce()
        ' The descriptor carries an explicit and an inherited ACE in the DACL plus one audit ACE
        ' in a SACL, so every section of the trace is filled.
        Dim SD = Descriptor(Admins, Users, Allow(Everyone, &H1200A9), Allow(Users, &H10000000, AceFlags.Inherited))
        SD.SystemAcl = New SystemAcl(False, False, 1)
        SD.SystemAcl.AddAudit(AuditFlags.Failure, New SecurityIdentifier(Everyone), &H10000, InheritanceFlags.None, PropagationFlags.None)
        Dim Trace As String = MELRADEXSecurityDescriptor.TraceSecurityDescriptor(SD, 4)
        Dim NL As String = Environment.NewLine
        ' The header, flag, owner and mask-name lines are expected with four leading spaces, while
        ' each ACE's SID line and AccessMask line start at column zero.
        Assert.StartsWith("MELRADEXSecurityDescriptor BinaryLength=" & SD.BinaryLength, Trace)
        Assert.Contains(NL & "    SE_DACL_PRESENT, SE_SACL_PRESENT", Trace)
        Assert.Contains(NL & "    Owner=" & Admins & ", Group=" & Users, Trace)
        ' The 0x1200a9 mask is listed bit by bit, naming both the file and the directory meaning
        ' where a bit has two, followed by the generic and standard rights it covers.
        Assert.Contains(NL & "    File Permissions (DACL): " & NL & Everyone & ": Access Allowed, PropagationFlags=None, AuditFlags=None" & NL &
                        "AccessMask=0x1200a9, AceFlags=None" & NL & "    file: FILE_READ_DATA, dir: FILE_LIST_DIRECTORY, FILE_READ_EA, file: FILE_EXECUTE, dir: FILE_TRAVERSE, FILE_READ_ATTRIBUTES, FILE_GENERIC_READ, FILE_GENERIC_EXECUTE, READ_CONTROL, SYNCHRONIZE" & NL, Trace)
        ' The inherited ACE's mask 0x10000000 is expected to trace as GENERIC_ALL.
        Assert.Contains("AccessMask=0x10000000, AceFlags=Inherited" & NL & "    GENERIC_ALL" & NL, Trace)
        Assert.Contains(NL & "    Auditing (SACL) Values:" & NL & Everyone & ": Auditing, PropagationFlags=None, AuditFlags=Failure", Trace)
        ' The audit ACE comes last, so the trace is expected to end with its mask traced as
        ' DELETE.
        Assert.EndsWith("    DELETE", Trace)
        ' A Nothing descriptor gives a fixed message, and the call here passes no second argument.
        Assert.Equal("No security descriptor set.", MELRADEXSecurityDescriptor.TraceSecurityDescriptor(Nothing))
        Dim Holder As New MELRADEXSecurityDescriptor With {.SecurityDescriptor = SD, .FilePath = New MELRADEXPathInfo With {.FullPath = "C:\a"}}
        Assert.Contains("FilePath=MELRADEXPathInfo FullPath=C:\a", Holder.ToString)
        ' The holder's ToString ends with the same trace the one-argument call produces.
        Assert.EndsWith(MELRADEXSecurityDescriptor.TraceSecurityDescriptor(SD), Holder.ToString)
    End Sub
End Class
