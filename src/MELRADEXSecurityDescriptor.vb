Option Explicit On
#If DEBUG Then
Option Strict On
#Else
Option Strict Off
#End If

Imports MELRADEXStdEnumLib.WinAPIs
Imports System.Security.AccessControl
Imports System.Text

''' <summary>
''' Holds a source security descriptor and, in SecInfo, the parts requested for the destination.
''' CompareSecurity clears each requested part that already matches, so afterwards SecInfo holds
''' only what still has to be written.
''' </summary>
Public Class MELRADEXSecurityDescriptor
    Private Const ModuleName As String = "MELRADEXSecurityDescriptor"

    <Flags()>
    Public Enum MELRADEX_SecurityDescriptor_Flags
        None = &H0
        MELRADEXSecurFlag_Compare = &H1
        MELRADEXSecurFlag_SimStream = &H2
        MELRADEXSecurFlag_Backup = &H4
        MELRADEXSecurFlag_MELRADEX_SIDNames = &H10
        MELRADEXSecurFlag_MELRADEX_DestSD = &H20
        MELRADEXSecurFlag_Trace = &H40
    End Enum

    Private _ErrorCode As Integer ' Error encountered from Win32 call.

    Public Property ErrorCode As Integer
        Get
            ErrorCode = _ErrorCode
        End Get
        Set(value As Integer)
            _ErrorCode = value
        End Set
    End Property

    Private _Flags As MELRADEX_SecurityDescriptor_Flags

    Public Property Flags As MELRADEX_SecurityDescriptor_Flags
        Get
            Flags = _Flags
        End Get
        Set(value As MELRADEX_SecurityDescriptor_Flags)
            _Flags = value
        End Set
    End Property

    Private _SecInfo As SECURITY_INFORMATION

    Public Property SecInfo As SECURITY_INFORMATION
        Get
            SecInfo = _SecInfo
        End Get
        Set(value As SECURITY_INFORMATION)
            _SecInfo = value
        End Set
    End Property

    Private _NetType As Integer

    ''' <summary>
    ''' Network Type of destination volume
    ''' </summary>
    Public Property NetType As Integer
        Get
            NetType = _NetType
        End Get
        Set(value As Integer)
            _NetType = value
        End Set
    End Property

    Private _FilePath As MELRADEXPathInfo

    Public Property FilePath As MELRADEXPathInfo
        Get
            FilePath = _FilePath
        End Get
        Set(value As MELRADEXPathInfo)
            _FilePath = value
        End Set
    End Property

    Private _SecurityDescriptor As CommonSecurityDescriptor

    Public Property SecurityDescriptor As CommonSecurityDescriptor
        Get
            SecurityDescriptor = _SecurityDescriptor
        End Get
        Set(value As CommonSecurityDescriptor)
            _SecurityDescriptor = value
        End Set
    End Property

    ''' <summary>
    ''' The error code, flags and path come first. The descriptor dump follows through
    ''' TraceSecurityDescriptor with no indent, or a fixed message when no descriptor is set.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Trace out the security descriptor to the viewer.

        ToString = String.Format("Error code={0}, Flags={1}, SecInfo={2}, NetType={3}, FilePath={4}",
                                 ErrorCode, Flags, SecInfo, NetType, FilePath) & "Security Descriptor: " & Environment.NewLine

        If SecurityDescriptor Is Nothing Then
            ToString &= "No SecurityDescriptor present. "
        Else
            ' Trace Security Descriptor.
            ToString &= TraceSecurityDescriptor(SecurityDescriptor)
        End If

    End Function

    ''' <summary>
    ''' Preconditions: SecurityDescriptor is set and SDToCompare is not Nothing, because both
    ''' are read without checks. Owner, DACL and SACL bits that need no change are removed from
    ''' SecInfo, so a second call only rechecks what was left. The group bit is never examined:
    ''' it neither blocks a True result nor gets cleared.
    ''' </summary>
    Public Function CompareSecurity(ByVal SDToCompare As CommonSecurityDescriptor) As Boolean
        ' Compare this security descriptor with the one passed in. 
        ' Note: This routine should only be called when the MELRADEXSecurFlag_Compare flag is passed in, when
        '       the backup APIs are used.  It is assumed the destination SD was obtained with the SeBackup and
        '       SeRestore privilege enabled.
        '   (1)	Assume we can always READ the current SD however, the security compare will NOT be
        '           equal if we have any problem reading the SD on the dest file/folder.
        '           Therefore, we can only assume that the comparison is equal (i.e. No need to change the SD)
        '           when we can actually compare ALL entries.
        '   (2)	Don’t compare permissions on Owner and Group (these are set by the default user that makes the
        '           changes and do not compare owner or group during compare.
        '   (3)	Don’t compare inherited permissions on DACL and SACL.  Inherited permissions are part of the SD
        '           at the same level as the container. For example, SD on container C:\Directory1\folder1
        '           contains two access rights entries; one for folder1 (non-inherited) and one for ‘directory1’
        '           (inherited).  SD on parent folder ‘C:\Directory1’ only shows access rights for ‘|directory1’
        '           (non-inherited).  Also, inherited access rights on child Objects are propagated when the 
        '           SD on the Parent object is changed.

        CompareSecurity = False     ' Assume false.  Set TRUE if we can actually compare the entire SD.

        ' SourceSD is this instance's own descriptor. Only SDToCompare describes the
        ' destination.
        Dim SourceSD As CommonSecurityDescriptor = Me.SecurityDescriptor

        ' Compare Owner and Groups if requested.
        If (Me.SecInfo And SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION) <> 0 Then
            ' The owner bit is dropped when the source has no owner, whether or not the
            ' destination has one, or when both SID strings are equal. A source owner with no
            ' destination owner, or with a different one, keeps the bit set.
            If (SourceSD.Owner Is Nothing) AndAlso (SDToCompare.Owner Is Nothing) Then
                Me.SecInfo = Me.SecInfo And Not SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
            ElseIf (SourceSD.Owner Is Nothing) Then
                ' if Source Owner is Nothing, don’t compare owner.
                Me.SecInfo = Me.SecInfo And Not SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
            ElseIf (SourceSD.Owner IsNot Nothing) AndAlso (SDToCompare.Owner IsNot Nothing) AndAlso (SourceSD.Owner.Value = SDToCompare.Owner.Value) Then
                ' Owners are the same, don’t need to set owner.
                Me.SecInfo = Me.SecInfo And Not SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
            Else
                ' Owners do NOT match, set the owner(don’t clear the owner bit so we can set it during RESTORE).
            End If
        End If

        ' Compare DACLs if requested.
        If (Me.SecInfo And SECURITY_INFORMATION.DACL_SECURITY_INFORMATION) <> 0 Then
            ' CompareACL returns False when only one side has an ACL, so a DACL present on
            ' just one side keeps the bit set.
            If CompareACL(pACL1:=SourceSD.DiscretionaryAcl, pACL2:=SDToCompare.DiscretionaryAcl) Then
                ' Same, clear the flag so we don’t bother setting it.
                Me.SecInfo = Me.SecInfo And Not SECURITY_INFORMATION.DACL_SECURITY_INFORMATION
            Else
                ' Not the same, don’t turn off the flag, we will need to set this.
            End If
        End If

        ' Compare SACLs if requested.
        If (Me.SecInfo And SECURITY_INFORMATION.SACL_SECURITY_INFORMATION) <> 0 Then
            ' Same rule as the DACL: both missing counts as equal, one missing does not.
            If CompareACL(pACL1:=SourceSD.SystemAcl, pACL2:=SDToCompare.SystemAcl) Then
                ' Same, clear the flag so we don’t bother setting it.
                Me.SecInfo = Me.SecInfo And Not SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
            Else
                ' Not the same, don’t turn off the flag, we will need to set this.
            End If
        End If

        ' Return True if no more SD information is to be set on the destination object.
        CompareSecurity = ((Me.SecInfo And (SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or
                                            SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or
                                            SECURITY_INFORMATION.SACL_SECURITY_INFORMATION)) = 0)

        ' The result is already set here. It is True only when the owner, DACL and SACL bits
        ' are all clear.
        Exit Function

    End Function

    ''' <summary>
    ''' The result defaults to False, so every Exit Function without an assignment reports a
    ''' difference. Matching is two-way membership: each non-inherited ACE of one list must have
    ''' a partner in the other with equal AceFlags, AceType, AccessMask, PropagationFlags,
    ''' AuditFlags and SID. Order and counts are not compared, so source [A, A] against
    ''' destination [A] is equal, and so is [A, B] against [B, A].
    ''' </summary>
    Private Function CompareACL(ByVal pACL1 As CommonAcl, ByVal pACL2 As CommonAcl) As Boolean
        ' Compare two ACLs (Dacl or Sacl).  Return True if they are the same, False if we detect any differences.

        ' Code mimics the MELRADEX 8.5 code.
        '    		(1)	Ignore inherited access entries on both SDs
        '		    (2)	Any user or access entry on source and NOT on dest: return false (not equal)
        '		    (3)	Any user or access entry on dest and NOT on source: return false (not equal)
        '		    (4)	Any user or access entry on both but different access: __ NOT NEEDED (see step 5)
        '		    (5)	Any user or access entry on both  that is different: return FALSE (not equal)

        'In any case there is a discrepancy, return FALSE. If we make it all the way through the comparison, return TRUE

        If (pACL1 Is Nothing) AndAlso (pACL2 Is Nothing) Then
            ' Both DACLs are missing - so they must be the same.
            CompareACL = True
            Exit Function
        End If

        ' This block runs only when both ACLs are present. If just one is Nothing it is
        ' skipped and the default False is returned.
        If (pACL1 IsNot Nothing) AndAlso (pACL2 IsNot Nothing) Then
            ' Compare all DACL entries and see if they are exactly the same.
            '   (1)	Ignore inherited access entries on both SDs
            Dim ace1 As CommonAce
            Dim ace2 As CommonAce
            Dim bFound As Boolean

            '   (2)	Any user or access entry on source and NOT on dest: return false (not equal)
            ' Compares all ACEs in pACL1 being in the second ACL.
            For Each ace1 In pACL1
                ' Inherited ACEs are left out on both sides and only explicit entries decide
                ' equality. An ACL holding only inherited entries therefore equals an empty
                ' one.
                bFound = False

                '! LOOK, skip INHERITED ACEs (ACEs at the same level as the container are INHERITED).
                If (ace1.AceFlags And AceFlags.Inherited) = AceFlags.Inherited Then Continue For
                For Each ace2 In pACL2
                    '! LOOK, skip INHERITED ACEs (ACEs at the same level as the container are INHERITED).
                    If (ace2.AceFlags And AceFlags.Inherited) = AceFlags.Inherited Then Continue For
                    ' AceFlags is compared whole. The same SID and type with different
                    ' inheritance flags, such as ObjectInherit versus ObjectInherit plus
                    ' ContainerInherit, counts as a different entry.
                    If (ace1.AceFlags = ace2.AceFlags) AndAlso
                       (ace1.AceType = ace2.AceType) AndAlso
                       (ace1.AccessMask = ace2.AccessMask) AndAlso
                       (ace1.PropagationFlags = ace2.PropagationFlags) AndAlso
                       (ace1.AuditFlags = ace2.AuditFlags) AndAlso
                       (ace1.SecurityIdentifier.Value = ace2.SecurityIdentifier.Value) Then

                        bFound = True
                        Exit For
                    End If
                Next
                ' No partner was found for this source ACE, so False is returned and the
                ' destination ACL must be written.
                If bFound = False Then Exit Function  ' Need to perform Set SD on Dest.
            Next

            '   (3)	Any user or access entry on dest and NOT on source: return false (not equal)
            For Each ace2 In pACL2
                ' The second pass catches entries present only on the destination, which the
                ' first pass cannot see.
                bFound = False
                '! LOOK, skip INHERITED ACEs (ACEs at the same level as the container are INHERITED).
                If (ace2.AceFlags And AceFlags.Inherited) = AceFlags.Inherited Then Continue For
                For Each ace1 In pACL1

                    '! LOOK, skip INHERITED ACEs (ACEs at the same level as the container are INHERITED).
                    If (ace1.AceFlags And AceFlags.Inherited) = AceFlags.Inherited Then Continue For

                    If (ace2.AceFlags = ace1.AceFlags) AndAlso
                       (ace2.AceType = ace1.AceType) AndAlso
                       (ace2.AccessMask = ace1.AccessMask) AndAlso
                       (ace2.PropagationFlags = ace1.PropagationFlags) AndAlso
                       (ace2.AuditFlags = ace1.AuditFlags) AndAlso
                       (ace2.SecurityIdentifier.Value = ace1.SecurityIdentifier.Value) Then

                        bFound = True
                        Exit For
                    End If
                Next
                ' An extra destination ACE also forces a write.
                If bFound = False Then Exit Function  ' Need to perform Set SD on Dest.
            Next

            '   (4)	Any user or access entry on both but different access: __ NOT NEEDED
            '   (5)	Any user or access entry on both  that is different: return FALSE (not equal)

            ' Same DACLs.
            CompareACL = True
        End If
    End Function

    ''' <summary>
    ''' Overload with no indent after line breaks.
    ''' </summary>
    Public Shared Function TraceSecurityDescriptor(ByVal SecurityDescriptor As CommonSecurityDescriptor) As String
        Return TraceSecurityDescriptor(SecurityDescriptor, 0)
    End Function

    ''' <summary>
    ''' Builds a multi-line dump in this order: a summary line, defaulted control flags, ACL
    ''' control flags, owner and group, then DACL and SACL entries, with a blank line between
    ''' sections. Indent only affects lines started through Prefix; ACE lines from TraceACL
    ''' start at column zero. For example, Indent 4 makes Prefix a newline plus four spaces,
    ''' while Indent 0 or a negative value adds no spaces.
    ''' </summary>
    Public Shared Function TraceSecurityDescriptor(ByVal SecurityDescriptor As CommonSecurityDescriptor, ByVal Indent As Integer) As String
        ' Note !!! This routine may come in handy for debug, so keep it around.

        ' Trace/Dump the information in the security descriptor.
        ' Return a string with the contents of the SD.

        Dim Prefix As String = Environment.NewLine
        If Indent > 0 Then
            Prefix += New String(" "c, Indent)
        End If

        Dim s As New StringBuilder(2048)
        Try
            With s
                If SecurityDescriptor Is Nothing Then
                    .Append("No security descriptor set.")
                    ' Exit Try still runs Finally, so a Nothing descriptor returns just this
                    ' message.
                    Exit Try
                End If

                .AppendFormat("MELRADEXSecurityDescriptor BinaryLength={0:n0}, ControlFlags={1}, IsContainer={2}, IsDS={3}",
                              SecurityDescriptor.BinaryLength, SecurityDescriptor.ControlFlags.ToString, SecurityDescriptor.IsContainer,
                              SecurityDescriptor.IsDS)

                ' bFirst puts the first matching flag after Prefix and separates the rest with
                ' commas. When no defaulted flag is set, nothing is written for this group.
                Dim bFirst As Boolean = True
                If (SecurityDescriptor.ControlFlags And ControlFlags.OwnerDefaulted) <> ControlFlags.None Then
                    If bFirst Then
                        .Append(Prefix)
                        bFirst = False
                    Else
                        .Append(", ")
                    End If
                    .Append("SE_OWNER_DEFAULTED")
                End If

                If (SecurityDescriptor.ControlFlags And ControlFlags.GroupDefaulted) <> ControlFlags.None Then
                    If bFirst Then
                        .Append(Prefix)
                        bFirst = False
                    Else
                        .Append(", ")
                    End If
                    .Append("SE_GROUP_DEFAULTED")
                End If

                If (SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclDefaulted) <> ControlFlags.None Then
                    If bFirst Then
                        .Append(Prefix)
                        bFirst = False
                    Else
                        .Append(", ")
                    End If
                    .Append("SE_DACL_DEFAULTED")
                End If

                If (SecurityDescriptor.ControlFlags And ControlFlags.SystemAclDefaulted) <> ControlFlags.None Then
                    If bFirst Then
                        .Append(Prefix)
                        bFirst = False
                    Else
                        .Append(", ")
                    End If
                    .Append("SE_SACL_DEFAULTED")
                End If

                ' Trace general ACL information
                bFirst = True
                ' bFirst was reset just above, so the ACL-related flags start their own line
                ' instead of continuing the defaulted list.
                If (SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclPresent) <> ControlFlags.None Then
                    If bFirst Then
                        .Append(Prefix)
                        bFirst = False
                    Else
                        .Append(", ")
                    End If
                    .Append("SE_DACL_PRESENT")
                End If

                If (SecurityDescriptor.ControlFlags And ControlFlags.SystemAclPresent) <> ControlFlags.None Then
                    If bFirst Then
                        .Append(Prefix)
                        bFirst = False
                    Else
                        .Append(", ")
                    End If
                    .Append("SE_SACL_PRESENT")
                End If

                If (SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclAutoInheritRequired) <> ControlFlags.None Then
                    If bFirst Then
                        .Append(Prefix)
                        bFirst = False
                    Else
                        .Append(", ")
                    End If
                    .Append("SE_DACL_AUTO_INHERIT_REQ")
                End If

                If (SecurityDescriptor.ControlFlags And ControlFlags.SystemAclAutoInheritRequired) <> ControlFlags.None Then
                    If bFirst Then
                        .Append(Prefix)
                        bFirst = False
                    Else
                        .Append(", ")
                    End If
                    .Append("SE_SACL_AUTO_INHERIT_REQ")
                End If

                If (SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclAutoInherited) <> ControlFlags.None Then
                    If bFirst Then
                        .Append(Prefix)
                        bFirst = False
                    Else
                        .Append(", ")
                    End If
                    .Append("SE_DACL_AUTO_INHERITED")
                End If

                If (SecurityDescriptor.ControlFlags And ControlFlags.SystemAclAutoInherited) <> ControlFlags.None Then
                    If bFirst Then
                        .Append(Prefix)
                        bFirst = False
                    Else
                        .Append(", ")
                    End If
                    .Append("SE_SACL_AUTO_INHERITED")
                End If

                If (SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclProtected) <> ControlFlags.None Then
                    If bFirst Then
                        .Append(Prefix)
                        bFirst = False
                    Else
                        .Append(", ")
                    End If
                    .Append("SE_DACL_PROTECTED")
                End If

                If (SecurityDescriptor.ControlFlags And ControlFlags.SystemAclProtected) <> ControlFlags.None Then
                    If bFirst Then
                        .Append(Prefix)
                        bFirst = False
                    Else
                        .Append(", ")
                    End If
                    .Append("SE_SACL_PROTECTED")
                End If

                If (SecurityDescriptor.ControlFlags And ControlFlags.RMControlValid) <> ControlFlags.None Then
                    If bFirst Then
                        .Append(Prefix)
                        bFirst = False
                    Else
                        .Append(", ")
                    End If
                    .Append("SE_RM_CONTROL_VALID")
                End If

                If (SecurityDescriptor.ControlFlags And ControlFlags.SelfRelative) <> ControlFlags.None Then
                    If bFirst Then
                        .Append(Prefix)
                        bFirst = False
                    Else
                        .Append(", ")
                    End If
                    .Append("SE_SELF_RELATIVE")
                End If

                ' This ends the control-flag section. Together with the next Prefix it leaves
                ' a blank line before owner and group.
                .Append(Prefix)

                ' OWNER and Group
                .Append(Prefix)
                If SecurityDescriptor.Owner Is Nothing Then
                    .Append("No Owner information present.")
                Else
                    If (SecurityDescriptor.ControlFlags And ControlFlags.OwnerDefaulted) <> ControlFlags.None Then
                        .Append("Owner value obtained from default.")
                    End If
                    .AppendFormat("Owner={0}", SecurityDescriptor.Owner.Value)
                End If

                If SecurityDescriptor.Group Is Nothing Then
                    .Append(", No Group information present.")
                Else
                    If (SecurityDescriptor.ControlFlags And ControlFlags.GroupDefaulted) <> ControlFlags.None Then
                        .Append(", Group value obtained from default.")
                    End If
                    .AppendFormat(", Group={0}", SecurityDescriptor.Group.Value)
                End If
                .Append(Prefix)

                .Append(Prefix)
                If SecurityDescriptor.DiscretionaryAcl Is Nothing Then
                    .Append("No file permissions (DACL) present.")
                Else
                    .Append("File Permissions (DACL): ")
                    If (SecurityDescriptor.ControlFlags And ControlFlags.DiscretionaryAclDefaulted) <> ControlFlags.None Then
                        .Append("DACL values obtained from defaults. ")
                    End If
                    .Append(TraceACL(SecurityDescriptor.DiscretionaryAcl))
                End If
                .Append(Prefix)

                .Append(Prefix)
                If SecurityDescriptor.SystemAcl Is Nothing Then
                    .Append("No auditing (SACL) values present.")
                Else
                    .Append("Auditing (SACL) Values:")
                    If (SecurityDescriptor.ControlFlags And ControlFlags.SystemAclDefaulted) <> ControlFlags.None Then
                        .Append("SACL values obtained from defaults. ")
                    End If
                    .Append(TraceACL(SecurityDescriptor.SystemAcl))
                End If

            End With
        Catch ex As Exception
            ' Set break point HERE to check out any exceptions.
            ' Very first item to look at is s.ToString to see how far we got.
            Throw    ' rethrow exception.
        Finally
            ' This runs on every exit, including Exit Try and the rethrow. When an exception
            ' escapes, the caller gets the exception and this partial text is not returned.
            TraceSecurityDescriptor = s.ToString
        End Try

    End Function

    ''' <summary>
    ''' Pairs an access-mask value with the text printed when all of its bits are set in an
    ''' ACE's AccessMask.
    ''' </summary>
    Private Class ACEFlagName

        Private _ACEFlag As Integer
        Public Property ACEFlag As Integer
            Get
                ACEFlag = _ACEFlag
            End Get
            Set(value As Integer)
                _ACEFlag = value
            End Set
        End Property

        Private _FlagName As String
        Public Property FlagName As String
            Get
                FlagName = _FlagName
            End Get
            Set(value As String)
                _FlagName = value
            End Set
        End Property

        Public Sub New(ByVal flags As Integer, ByVal description As String)
            Me.ACEFlag = flags
            Me.FlagName = description
        End Sub
    End Class

    ''' <summary>
    ''' Lists each ACE as SID and type, then its propagation and audit flags, then the hex mask
    ''' and the names of every table entry fully contained in it. Every entry is cast to
    ''' CommonAce with CType, so the ACL is expected to hold only CommonAce entries.
    ''' </summary>
    Private Shared Function TraceACL(ByVal Acl As CommonAcl) As String
        ' Trace out Dacl or Sacl
        ' See site http://www.4guysfromrolla.com/webtech/111401-1.shtml for additional information.

        Dim s As New StringBuilder(1024)

        ' Define the specific flags related to File or Folder access - these are defined in file: ntseapi.h
        ' Partial listing of access entries from ntseapi.h header file:
        ' //
        ' // Define the standard rights flags.
        ' //

        Dim ACEFlagNames() As ACEFlagName = New ACEFlagName() {
            New ACEFlagName(flags:=1, description:="file: FILE_READ_DATA, dir: FILE_LIST_DIRECTORY"),
            New ACEFlagName(flags:=2, description:="file: FILE_WRITE_DATA, dir: FILE_ADD_FILE"),
            New ACEFlagName(flags:=4, description:="file: FILE_APPEND_DATA, dir: FILE_ADD_SUBDIRECTORY"),
            New ACEFlagName(flags:=8, description:="FILE_READ_EA"),
            New ACEFlagName(flags:=16, description:="FILE_WRITE_EA"),
            New ACEFlagName(flags:=32, description:="file: FILE_EXECUTE, dir: FILE_TRAVERSE"),
            New ACEFlagName(flags:=64, description:="FILE_DELETE_CHILD"),
            New ACEFlagName(flags:=128, description:="FILE_READ_ATTRIBUTES"),
            New ACEFlagName(flags:=256, description:="FILE_WRITE_ATTRIBUTES"),
            New ACEFlagName(flags:=512, description:="unknown 0200"),
            New ACEFlagName(flags:=1024, description:="unknown 0400"),
            New ACEFlagName(flags:=2048, description:="unknown 0800"),
            New ACEFlagName(flags:=4096, description:="unknown 1000"),
            New ACEFlagName(flags:=8192, description:="unknown 2000"),
            New ACEFlagName(flags:=16384, description:="unknown 4000"),
            New ACEFlagName(flags:=32768, description:="unknown 8000"),
            New ACEFlagName(flags:=&H1F01FF, description:="FILE_ALL_ACCESS"),
            New ACEFlagName(flags:=&H120089, description:="FILE_GENERIC_READ"),
            New ACEFlagName(flags:=&H120116, description:="FILE_GENERIC_WRITE"),
            New ACEFlagName(flags:=&H1200A0, description:="FILE_GENERIC_EXECUTE"),
            New ACEFlagName(flags:=&H10000, description:="DELETE"),
            New ACEFlagName(flags:=&H20000, description:="READ_CONTROL"),
            New ACEFlagName(flags:=&H40000, description:="WRITE_DAC"),
            New ACEFlagName(flags:=&H80000, description:="WRITE_OWNER"),
            New ACEFlagName(flags:=&H100000, description:="SYNCHRONIZE"),
            New ACEFlagName(flags:=&H200000, description:="unknown 00200000"),
            New ACEFlagName(flags:=&H400000, description:="unknown 00400000"),
            New ACEFlagName(flags:=&H800000, description:="unknown 00800000"),
            New ACEFlagName(flags:=&H1000000, description:="ACCESS_SYSTEM_SECURITY"),
            New ACEFlagName(flags:=&H2000000, description:="MAXIMUM_ALLOWED"),
            New ACEFlagName(flags:=&H4000000, description:="unknown 04000000"),
            New ACEFlagName(flags:=&H8000000, description:="unknown 08000000"),
            New ACEFlagName(flags:=&H10000000, description:="GENERIC_ALL"),
            New ACEFlagName(flags:=&H20000000, description:="GENERIC_EXECUTE"),
            New ACEFlagName(flags:=&H40000000, description:="GENERIC_WRITE"),
            New ACEFlagName(flags:=&H80000000, description:="GENERIC_READ"),
            New ACEFlagName(flags:=&HFFFF, description:="SPECIFIC_RIGHTS_ALL"),
            New ACEFlagName(flags:=&HF0000, description:="STANDARD_RIGHTS_REQUIRED"),
            New ACEFlagName(flags:=&H1F0000, description:="STANDARD_RIGHTS_ALL")
        }

        With s
            Dim i As Integer

            ' An empty ACL produces an empty string.
            For i = 0 To Acl.Count - 1
                Dim ace As CommonAce = CType(Acl.Item(i), CommonAce)
                Dim sType As String = String.Empty
                Dim sSID As String = ace.SecurityIdentifier.Value

                Select Case ace.AceType
                    Case AceType.AccessAllowed
                        sType = "Access Allowed"
                    Case AceType.AccessDenied
                        sType = "Access Denied"
                    Case AceType.SystemAudit
                        sType = "Auditing"
                    Case AceType.SystemAlarm
                        sType = "SYSTEM_ALARM_ACE_TYPE"
                    Case AceType.AccessAllowedCompound
                        sType = "ACCESS_ALLOWED_COMPOUND_ACE_TYPE"
                    Case AceType.AccessAllowedObject
                        sType = "Object Access Allowed"
                    Case AceType.AccessDeniedObject
                        sType = "Object Access Denied"
                    Case AceType.SystemAuditObject
                        sType = "Object Auditing"
                    Case AceType.SystemAlarmObject
                        sType = "SYSTEM_ALARM_OBJECT_ACE_TYPE"
                    Case Else
                        sType = "Unrecognized ACE Type"
                End Select

                .Append(Environment.NewLine)
                .AppendFormat("{0}: {1}", sSID, sType)
                .AppendFormat(", PropagationFlags={0}, AuditFlags={1}", ace.PropagationFlags.ToString, ace.AuditFlags.ToString)
                .Append(Environment.NewLine)
                ' {0:x} prints lowercase hex without leading zeros. A mask with the top bit
                ' set is a negative Integer and prints as its full 32-bit pattern.
                .AppendFormat("AccessMask=0x{0:x}, AceFlags={1}", ace.AccessMask, ace.AceFlags)
                .Append(Environment.NewLine)
                .Append("    ")

                ' An entry matches when all of its bits are in the mask, so composite names
                ' print beside their single bits. For example, 0x1200A0 lists
                ' FILE_EXECUTE/FILE_TRAVERSE, FILE_READ_ATTRIBUTES, FILE_GENERIC_EXECUTE,
                ' READ_CONTROL and SYNCHRONIZE, in table order. A zero mask is skipped,
                ' leaving only the four-space indent on that line.
                If ace.AccessMask <> 0 Then
                    For index As Integer = 0 To ACEFlagNames.Count - 1
                        ' &H80000000 is the negative Integer -2147483648 here, so the And test
                        ' still checks only the top bit.
                        If ACEFlagNames(index).ACEFlag = (ACEFlagNames(index).ACEFlag And ace.AccessMask) Then
                            .Append(ACEFlagNames(index).FlagName)
                            .Append(", ")
                        End If
                    Next
                    ' Each of the 32 mask bits has its own table entry, so a non-zero mask
                    ' always matched at least once and there is always a trailing ", " to cut.
                    .Length -= 2
                End If
            Next
        End With
        TraceACL = s.ToString

    End Function

End Class
