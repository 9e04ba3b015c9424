Imports System.Security.AccessControl
Imports System.Security.Principal
Imports MELRADEXStdEnumLib
Imports Xunit

''' <summary>
''' Checks the text that message ToString methods produce: what each part shows, what only a higher
''' detail level adds, and which values are masked.
''' </summary>
Public Class TraceTests
    ''' <summary>
    ''' Builds a descriptor with a fixed owner (built-in Administrators) and group (LocalSystem) and
    ''' the given ACEs in order; Friend Shared so other test classes can reuse it.
    ''' </summary>
    Friend Shared Function NewDescriptor(ParamArray Aces As CommonAce()) As CommonSecurityDescriptor
        Dim Dacl As New RawAcl(2, Aces.Length)
        For Each Ace In Aces
            Dacl.InsertAce(Dacl.Count, Ace)
        Next
        Return New CommonSecurityDescriptor(False, False, New RawSecurityDescriptor(ControlFlags.DiscretionaryAclPresent,
            New SecurityIdentifier("S-1-5-32-544"), New SecurityIdentifier("S-1-5-18"), Nothing, Dacl))
    End Function

    Friend Shared Function Allow(ByVal Sid As String, ByVal Mask As Integer, Optional ByVal Flags As AceFlags = AceFlags.None) As CommonAce
        Return New CommonAce(Flags, AceQualifier.AccessAllowed, Mask, New SecurityIdentifier(Sid), False, Nothing)
    End Function

    <Fact>
    Public Sub RequestTraceShowsItsPartsAndTheDescriptorWhenAsked()
        Dim Request As FileTaskRequest = NewRequest()
        Dim Descriptor = NewDescriptor(Allow("S-1-1-0", &H1200A9))
        ' The buffer is exactly BinaryLength bytes, and GetBinaryForm fills it from offset 0.
        Dim Binary(Descriptor.BinaryLength - 1) As Byte
        Descriptor.GetBinaryForm(Binary, 0)
        ' Both action paths get the same array, so both are traced with the same descriptor.
        For Each Path In Request.ActionPaths
            Path.SuperOpenParams.SecurityDescriptor = Binary
        Next

        ' The default level shows counts and lengths of nested parts, with the descriptor only as
        ' its byte length and the key only as "(Present)". It leaves out the DACL text and the FTP
        ' password.
        Dim Plain As String = Request.ToString
        Assert.Contains("ActionPaths.Length=2", Plain)
        Assert.Contains("RootPath=C:\Data\, FileName=a.txt", Plain)
        Assert.Contains("RootPath=D:\Copy\, FileName=a.txt", Plain)
        Assert.Contains("exdata=MELRADEXExceptionData ErrorCode=32", Plain)
        Assert.Contains("HashValue=01AB", Plain)
        Assert.Contains("FileName=""b.txt""", Plain)
        Assert.Contains("FilePathInfo=MELRADEXPathInfo FullPath=C:\Data\", Plain)
        Assert.Contains("SecurityDescriptor.Length=" & Binary.Length, Plain)
        Assert.Contains("SymKey=(Present)", Plain)
        Assert.DoesNotContain("File Permissions (DACL)", Plain)
        Assert.DoesNotContain("secret", Plain)

        ' At this level the descriptor bytes are decoded and traced as owner, group and each ACE.
        Dim Detailed As String = Request.ToString(MELRADEXEnums.LogDetailLevels.Detailed_Security_Descriptors)
        Assert.Contains("File Permissions (DACL): ", Detailed)
        Assert.Contains("S-1-1-0: Access Allowed", Detailed)
        Assert.Contains("FILE_GENERIC_READ, FILE_GENERIC_EXECUTE, READ_CONTROL, SYNCHRONIZE", Detailed)
        Assert.Contains("Owner=S-1-5-32-544, Group=S-1-5-18", Detailed)
    End Sub

    <Fact>
    Public Sub MessagesTraceTheirCountsListsAndMaskedSecrets()
        ' Sizes are scaled: 1536 is 1.5 × 1024, giving "1.50 KB", and 33554432 is 32 × 1024 ×
        ' 1024, giving "32.00 MB", while 100 stays in bytes. Result is never set, yet the trace is
        ' expected to show Success.
        Dim Journal = New ResponseQueryJournal With {.JournalSize = 1536, .MaximumSize = 33554432, .AllocationDelta = 100}.ToString
        Assert.Contains("JournalSize=1.50 KB", Journal)
        Assert.Contains("MaximumSize=32.00 MB, AllocationDelta=100 bytes", Journal)
        Assert.Contains("Result=Success", Journal)

        ' Blocked users trace as a count followed by the names.
        Assert.Contains("BlockedUsers=2: u2, u3", NewLock("a.txt", "u2", "u3").ToString)
        Assert.DoesNotContain("BlockedUsers", NewLock("b.txt").ToString)

        Dim Key As New Guid("11111111-2222-3333-4444-555555555555")
        Dim Pub = New PublisherInfo With {.RemoteToLocalScheduleId = New Dictionary(Of Guid, Integer) From {{Key, 4}},
            .PermissionsDictionary = New Dictionary(Of String, MELRADEXEnumerations.PermissionGrantedFlags) From {
                {"Admins", MELRADEXEnumerations.PermissionGrantedFlags.FullPermissions}, {"Users", MELRADEXEnumerations.PermissionGrantedFlags.AllowRead}}}.ToString
        ' Dictionaries trace as their entry count followed by key=value pairs.
        Assert.Contains("RemoteToLocalScheduleId: 1: " & Key.ToString & "=4", Pub)
        Assert.Contains("PermissionsDictionary: Admins=FullPermissions, Users=AllowRead", Pub)

        ' The hash traces as upper-case hex with no separators, and as an empty value when no hash
        ' is set; an unset SearchPath also traces empty.
        Assert.Contains("HashValue=0AFF" & Environment.NewLine, New SPIFileUtility With {.HashValue = {10, 255}}.ToString)
        Assert.Contains("HashValue=" & Environment.NewLine, New SPIFileUtility().ToString)
        Assert.StartsWith("SPIFindData SearchPath=" & Environment.NewLine, New SPIFindData().ToString)

        Dim Credentials = New MELRADEXCredentials With {.JobDisplayId = "J", .Credentials = New List(Of MELRADEXCredential) From {
            New MELRADEXCredential With {.AgentReg1 = "agent", .AgentReg2 = "password",
                .PathCredentials = New List(Of PathCredential) From {New PathCredential With {.RootPath = "\\s\x", .PathUserId = "backup", .PathPassword = "pw123"}}},
            New MELRADEXCredential With {.AgentReg1 = "ab", .AgentReg2 = "pw"}}}.ToString
        ' Names keep their first two characters followed by "...", and passwords show only as
        ' "***". The credential whose values are two characters long is expected to show both
        ' fields empty.
        Assert.Contains("AgentReg1=ag..., PathP=***", Credentials)
        Assert.Contains("PathUserId=ba..., PathP=***", Credentials)
        Assert.Contains("AgentReg1=, PathP=,", Credentials)
        ' None of the plain values may appear anywhere in the credentials text.
        For Each Secret In {"agent", "password", "backup", "pw123"}
            Assert.DoesNotContain(Secret, Credentials)
        Next
    End Sub
End Class
