Imports MELRADEXLicenseLib
Imports MELRADEXStdEnumLib
Imports Xunit

''' <summary>
''' Sends each message type through DataContractSerializer and checks that it comes back with the
''' same serialized content.
''' </summary>
Public Class TransportTests
    ''' <summary>
    ''' Equal XML text before and after the round trip means every serialized member came back. The
    ''' listed values must also appear in the sent text, so the check fails when a part is not
    ''' written at all, rather than passing because both sides are empty. T is the argument's static
    ''' type.
    ''' </summary>
    Private Shared Sub AssertDataContractKeeps(Of T)(ByVal Item As T, ParamArray Values As String())
        Dim Sent As String = Xml(Item)
        Assert.Equal(Sent, Xml(ViaDataContract(Item)))
        For Each Value In Values
            Assert.Contains(Value, Sent)
        Next
    End Sub

    <Fact>
    Public Sub FileTaskRequestCrossesDataContractSerializerWithItsParts()
        Dim Sent As FileTaskRequest = NewRequest()
        ' The values come from nested parts: action paths, find data, FTP properties, exception
        ' data and server info.
        AssertDataContractKeeps(Sent, "C:\Data\", "D:\Copy\", "a.txt", "b.txt", "ftp.local", "in use", "65536", "C:\Data\Docs\*")

        Dim Got As FileTaskRequest = ViaDataContract(Sent)
        ' The upper-case names follow ComServerName, so "host1" reads back as "HOST1" and the
        ' second path's "srv8" as "SRV8".
        Assert.Equal("HOST1", Got.ComServerNameUpper)
        Assert.Equal("SRV8", Got.ActionPaths(1).ComServerNameUpper)
        ' A UTC time comes back with Unspecified kind but the same clock values, and a Local time
        ' also loses its kind, so receivers cannot rely on Kind.
        Assert.Equal(DateTimeKind.Unspecified, Got.WhenToProcess.Kind)
        Assert.Equal(New Date(2025, 1, 2, 3, 4, 5), Got.WhenToProcess)
        Assert.Equal(DateTimeKind.Unspecified, Got.TaskQueueTime.Kind)
        ' NewRequest never sets WhenCreated, yet the copy must hold the same value as the sent
        ' request.
        Assert.Equal(Sent.WhenCreated, Got.WhenCreated)
        Assert.Equal(New Byte() {1, 171}, Got.FileUtility.HashValue)
        Assert.Equal(2, Got.FindData.FindDataMembers.Length)
        Assert.Equal(New Byte() {9, 8, 7, 6}, Got.Buffer.Buffer)
        Assert.Equal("a.txt", Got.PrimaryFileName)
        Assert.True(Got.ActionPaths(0).IsSourcePath)
    End Sub

    <Fact>
    Public Sub StatusAndCommandMessagesCrossDataContractSerializer()
        Dim Package As StatusPackage = NewPackage()
        ' The list holds two packages with different JobIds, plus a service Guid.
        AssertDataContractKeeps(New StatusPackages With {.Packages = {Package, NewPackage()}, .ComServiceId = Guid.NewGuid}, "HOST1", "a.txt", "u3", "PC-02", "two", "Admins")

        Dim Pub As New PublisherInfo With {
            .JobDisplayId = "Job7", .LockStatuses = Package.LockStatuses, .FileActionStatuses = Package.FileActionStatuses,
            .RemoteToLocalScheduleId = New Dictionary(Of Guid, Integer) From {{Guid.NewGuid, 4}, {Guid.NewGuid, 5}},
            .RemoteToLocalExecId = New Dictionary(Of Guid, Integer) From {{Guid.NewGuid, 6}},
            .PermissionsDictionary = New Dictionary(Of String, MELRADEXEnumerations.PermissionGrantedFlags) From {
                {"Admins", MELRADEXEnumerations.PermissionGrantedFlags.FullPermissions}, {"Users", MELRADEXEnumerations.PermissionGrantedFlags.AllowRead}},
            .JobStatisticsL = New JobStatistics With {.BytesCopied = 99}, .ObjectChange = New ObjectChange With {.JobName = "oc"}}
        ' ">6<" matches the value 6 only as a whole element's text, where a bare "6" could also
        ' match inside a Guid.
        AssertDataContractKeeps(Pub, "Job7", "Users", "AllowRead", ">6<", "oc")

        ' Flag enums are written as member names, so "DenyStopJob" must appear in the text;
        ' FileVerisons is the member's own name.
        AssertDataContractKeeps(New CommandRequest With {
            .CommandType = CommandRequest.CommandTypes.StartJob, .RequesterUserId = "user1", .CommandText = "go",
            .PermissionsGranted = MELRADEXEnumerations.PermissionGrantedFlags.AllowRead Or MELRADEXEnumerations.PermissionGrantedFlags.DenyStopJob,
            .RequestTrace = New RequestTrace With {.TraceTitle = "t1", .LogDetailLevel = MELRADEXEnums.LogDetailLevels.Detailed_Security_Descriptors},
            .FileVerisons = {New FileVersion With {.FileName = "v1.txt", .FileAttributes = WinAPIs.FileAttributes.Archive Or WinAPIs.FileAttributes.Hidden}},
            .LogRecords = {New LogRecord With {.EventDesc = "copied", .EventSeverity = MELRADEXStdBaseLib.MELRADEXBase.EventSeverity.Warning}},
            .StatusAlertQuery = New StatusAlertQuery With {.AlertTypes = New List(Of MFTEnums.AlertFilter_FilterTypes) From {MFTEnums.AlertFilter_FilterTypes.None}},
            .StatusAlerts = New List(Of StatusAlert) From {New StatusAlert With {.Message = "m1"}, New StatusAlert With {.Message = "m2"}},
            .ExData = New MELRADEXExceptionData With {.Message = "bad"}}, "user1", "DenyStopJob", "t1", "v1.txt", "copied", "m2", "bad")

        AssertDataContractKeeps(New SubscribeRequest With {.RequesterUserId = "u9", .DetailsNeeded = SubscribeRequest.StatusDetailFlags.Summary Or SubscribeRequest.StatusDetailFlags.LockStatus}, "u9", "LockStatus")
        AssertDataContractKeeps(New ConnectionStatus With {.ClientMachineName = "pc", .ConnectionStatus = ConnectionStatus.ConnectionStatuses.Connected, .exData = New MELRADEXExceptionData With {.Message = "lost"}}, "pc", "lost")
        AssertDataContractKeeps(New FileIOConnectData With {.ComputerName = "pc2", .VersionInt = &H1020304}, "pc2")
        AssertDataContractKeeps(New LicenseUpdate With {.ServersAvailable = 3, .Activations = New List(Of MELRADEXLicense.MELRADEX_ActiveMachine) From {
            New MELRADEXLicense.MELRADEX_ActiveMachine With {.MachineName = "m1"}, New MELRADEXLicense.MELRADEX_ActiveMachine With {.MachineName = "m2"}}}, "m2")
        ' Over the wire the credentials are not masked: "agent" must be in the XML even though
        ' ToString hides it.
        AssertDataContractKeeps(New MELRADEXCredentials With {.JobDisplayId = "J", .Credentials = New List(Of MELRADEXCredential) From {
            New MELRADEXCredential With {.AgentReg1 = "agent", .PathCredentials = New List(Of PathCredential) From {New PathCredential With {.RootPath = "\\s\x", .PathPassword = "pw"}}}}}, "agent", "\\s\x")
        AssertDataContractKeeps(New RequestMonitor With {.RootPath = "C:\", .Rules = {New MonitorRule With {.FileMasks = {New MonitorRule.TFileMask With {.Mask = "*.doc"}}}}}, "*.doc")
        ' The combined reason code is written by name, so "USN_REASON_CLOSE" must appear.
        AssertDataContractKeeps(New ResponseMonitorEvents With {.Events = {New MonitorEvent With {.FileName = "e1", .USN_ReasonCode = MELRADEXEnums.USN_ReasonCodes.USN_REASON_FILE_CREATE Or MELRADEXEnums.USN_ReasonCodes.USN_REASON_CLOSE,
            .MELRADEXEx = New MELRADEXExceptionData With {.Message = "x"}}, New MonitorEvent With {.FileName = "e2"}}}, "e1", "e2", "USN_REASON_CLOSE")
        AssertDataContractKeeps(New JrnlServiceStatus With {.StatusMessage = "ok", .Jobs = New List(Of JrnlJobStatistics) From {New JrnlJobStatistics With {.JobDisplayId = "jj"}},
            .Volumes = New List(Of JrnlVolumeStatistics) From {New JrnlVolumeStatistics With {.DriveLetter = "C:"}}}, "jj", "C:")
        ' Locks is created along with the LockList, since AddRange is called on it right after
        ' construction.
        Dim Locks As New LockList
        Locks.Locks.AddRange({NewLock("l1.txt", "u5"), NewLock("l2.txt")})
        AssertDataContractKeeps(Locks, "l1.txt", "u5", "l2.txt")
    End Sub
End Class
