Imports System.IO
Imports System.Runtime.Serialization
Imports MELRADEXStdEnumLib
Imports Xunit

' SharedHelper.TraceSerializedSizes is process-wide and one test switches it on, so tests that
' read ToString must not run beside it.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Messages filled the way a service fills them, and the two ways they travel.
''' </summary>
Public Module Samples
    ''' <summary>
    ''' Writes Item with a DataContractSerializer built for the static type T and reads it back from
    ''' the same memory stream, so the caller gets a new instance holding only what the contract
    ''' carries.
    ''' </summary>
    Public Function ViaDataContract(Of T)(ByVal Item As T) As T
        Dim Ser As New DataContractSerializer(GetType(T))
        Using ms As New MemoryStream
            Ser.WriteObject(ms, Item)
            ' WriteObject leaves the stream at its end, so without this rewind ReadObject would
            ' find no data to read.
            ms.Position = 0
            Return DirectCast(Ser.ReadObject(ms), T)
        End Using
    End Function

    ''' <summary>
    ''' The DataContractSerializer text of Item, to compare what two messages carry.
    ''' </summary>
    Public Function Xml(Of T)(ByVal Item As T) As String
        ' Uses the same serializer setup as ViaDataContract but returns the written bytes as UTF-8
        ' text. ToArray copies the whole buffer whatever the position, so no rewind is needed
        ' here; TransportTests compares this text for a message and for its round-tripped copy.
        Dim Ser As New DataContractSerializer(GetType(T))
        Using ms As New MemoryStream
            Ser.WriteObject(ms, Item)
            Return System.Text.Encoding.UTF8.GetString(ms.ToArray)
        End Using
    End Function

    ''' <summary>
    ''' The second way across: the item is packed into a MELRADEXSerialized envelope with protobuf
    ''' and unpacked from that same envelope as T.
    ''' </summary>
    Public Function ViaProtoBuf(Of T)(ByVal Item As T) As T
        Dim Envelope As New MELRADEXSerialized
        Envelope.SerializeObjectWithProtoBuf(Item)
        Return Envelope.Deserialize(Of T)()
    End Function

    ''' <summary>
    ''' Sets at least one value in each nested part of an ActionPath, so a round trip or trace that
    ''' drops a part shows up. ComServerName is "srv" plus the root's length: "D:\Copy\" has 8
    ''' characters, giving "srv8", which TransportTests reads back upper-cased as "SRV8".
    ''' </summary>
    Public Function NewActionPath(ByVal Root As String, ByVal IsSource As Boolean) As ActionPath
        Return New ActionPath With {
            .RootPath = Root, .IsSourcePath = IsSource, .ComServerName = "srv" & Root.Length,
            .ActionResult = ActionPath.ActionResults.Success, .FRN = New FRN With {.FRN1 = 7, .FRN2 = 9},
            .FileRecoveryLastWriteTime = New Date(2024, 5, 6, 7, 8, 9, DateTimeKind.Utc),
            .ResultExData = New MELRADEXExceptionData With {.ErrorCode = 5, .Message = "denied"},
            .SuperOpenParams = New MELRADEXFileRequest2 With {.CurFileSize = 42, .SecurityDescriptor = {1, 2, 3},
                .SecInfo = WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION},
            .FtpProperties = New MELRADEXFtpProperties With {.HostName = "ftp.local", .UserPassword = "secret"},
            .CopyStats = New CopyStats With {.BytesCopied = 100, .HashValue = {10, 255}},
            .SQLRelocationFiles = {New SqlFileItem With {.LogicalName = "db", .FileName = "db.mdf"}},
            .RequiredPrivileges = MELRADEXEnums.TokenPrivileges.SeBackupPrivilege Or MELRADEXEnums.TokenPrivileges.SeRestorePrivilege}
    End Function

    ''' <summary>
    ''' Builds a request whose source path is "C:\Data\" and destination "D:\Copy\", with every
    ''' optional part filled; both ActionPaths slots are assigned, and the trace is expected to
    ''' report ActionPaths.Length=2.
    ''' </summary>
    Public Function NewRequest() As FileTaskRequest
        Dim Request As New FileTaskRequest(2)
        Request.ActionPaths(0) = NewActionPath("C:\Data\", True)
        Request.ActionPaths(1) = NewActionPath("D:\Copy\", False)
        Request.FileAction = FileTaskRequest.ActionRequests.Copy
        Request.Subfolder = "Docs\"
        Request.PrimaryFileName = "a.txt"
        Request.ComServerName = "host1"
        Request.JobDisplayId = "Job 7"
        ' WhenToProcess is UTC and TaskQueueTime is Local; TransportTests expects both to come
        ' back with Unspecified kind, and WhenToProcess with its clock values unchanged.
        Request.WhenToProcess = New Date(2025, 1, 2, 3, 4, 5, DateTimeKind.Utc)
        Request.TaskQueueTime = New Date(2025, 1, 2, 3, 0, 0, DateTimeKind.Local)
        ' The trace is expected to show this key only as "(Present)".
        Request.SymKey = "key"
        Request.exData = New MELRADEXExceptionData With {.ErrorCode = 32, .Message = "in use", .Source = "open"}
        Request.FindData = New SPIFindData With {
            .SearchPath = New MELRADEXPathInfo With {.FullPath = "C:\Data\Docs\*"},
            .FtpProperties = New MELRADEXFtpProperties With {.HostName = "ftp.local"},
            .FindDataMembers = {New MELRADEXFindDataMember With {.FileName = "a.txt", .FileSize = 5, .Security = {1, 2}},
                                New MELRADEXFindDataMember With {.FileName = "b.txt", .FileSize = 6}}}
        ' The hash bytes 1 and 171 are expected to trace as the hex text "01AB".
        Request.FileUtility = New SPIFileUtility With {.ErrorCode = 2, .HashValue = {1, 171}, .EventCategory = MELRADEXStdBaseLib.MELRADEXBase.EventCategory.FileIO}
        Request.PathRequest = New MELRADEXPathRequest With {.FilePath = "C:\Data", .FilePathInfo = New MELRADEXPathInfo With {.FullPath = "C:\Data\"}}
        Request.ServerInfo = New ServerInfo With {.Version = 3, .ChunkSize = 65536}
        Request.VolumeInfo = New MELRADEXVolumeInfoData With {.CurrentUSN = 77, .FreeSpace = 1000}
        ' The array holds four bytes while DataInBuffer is 3 and BufferOffset is 1; TransportTests
        ' expects all four bytes back, not just the counted ones.
        Request.Buffer = New FileBuffer With {.Buffer = {9, 8, 7, 6}, .DataInBuffer = 3, .BufferOffset = 1, .StreamName = "data"}
        ' Needs is the two 8-byte values 16 and 4 laid end to end in the machine's byte order, 16
        ' bytes in all.
        Request.DeltaRequest = New DeltaRequest With {.NeedsCount = 1, .Needs = BitConverter.GetBytes(16L).Concat(BitConverter.GetBytes(4L)).ToArray, .SignatureLevel = 2}
        Request.FileBuffers = New List(Of FileBuffer) From {New FileBuffer With {.Buffer = {1, 2}, .DataInBuffer = 2}}
        Return Request
    End Function

    ''' <summary>
    ''' LockId is a fresh Guid on each call, so two locks with the same name still differ. With no
    ''' blocked names BlockedUsers stays Nothing rather than an empty array, and TraceTests expects
    ''' the lock trace then to leave BlockedUsers out entirely.
    ''' </summary>
    Public Function NewLock(ByVal Name As String, ParamArray Blocked As String()) As LockStatus
        Return New LockStatus With {.LockId = Guid.NewGuid, .FileName = Name, .Folder = "C:\Data", .LockOwner = "u1",
            .BlockedUsers = If(Blocked.Length > 0, Blocked, Nothing), .LockStartTime = New Date(2025, 3, 4, 5, 6, 7)}
    End Function

    ''' <summary>
    ''' One copy action from a single source root to two destination roots.
    ''' </summary>
    Public Function NewFileAction(ByVal Name As String) As FileActionStatus
        Return New FileActionStatus With {.FileAction = FileTaskRequest.ActionRequests.Copy, .FileName = Name, .SourceRoot = "C:\", .DestRoots = {"D:\", "E:\"}}
    End Function

    ''' <summary>
    ''' The StatusChange flags mark Basic, LockStatuses, FileActionStatuses and ObjectChange, and
    ''' the package fills the matching lists. JobId is a new Guid each call, so two packages in one
    ''' StatusPackages are not identical.
    ''' </summary>
    Public Function NewPackage() As StatusPackage
        Return New StatusPackage With {
            .JobId = Guid.NewGuid, .PublisherMachine = "HOST1",
            .PublisherType = MELRADEXStdBaseLib.MELRADEXBase.MELRADEXProgramIds.MELRADEXMaster,
            .StatusChange = PublisherInfo.StatusChangeFlags.Basic Or PublisherInfo.StatusChangeFlags.LockStatuses Or PublisherInfo.StatusChangeFlags.FileActionStatuses Or PublisherInfo.StatusChangeFlags.ObjectChange,
            .JobStatus = New JobStatus With {.JobName = "Copy", .JobDisplayId = "J1", .ParentFolderIds = New List(Of Integer) From {1}, .ParentFolderNames = New List(Of String) From {"Top"}},
            .JobStatistics = New JobStatistics With {.FilesAdded = 3},
            .DBConnectInfo = New DBConnectInfo With {.JetPath = "C:\a.mdb", .PermissionsGroups = {"Admins"}, .PermissionsGranted = {MELRADEXEnumerations.PermissionGrantedFlags.FullPermissions}},
            .LockStatuses = {NewLock("a.txt", "u2", "u3"), NewLock("b.txt")},
            .FileActionStatuses = {NewFileAction("a.txt"), NewFileAction("b.txt")},
            .ObjectChangeList = New List(Of ObjectChange) From {New ObjectChange With {.JobName = "one"}, New ObjectChange With {.JobName = "two"}},
            .ClientMachines = New List(Of String) From {"PC-01", "PC-02"}}
    End Function
End Module
