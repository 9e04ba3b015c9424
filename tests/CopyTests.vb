Imports MELRADEXStdBaseLib
Imports Xunit

''' <summary>
''' Pins down how a file task request copies itself, and how the other message types clone. Each
''' test builds populated objects and compares original and copy by reference identity, by value and
''' by serialized text. Plain Clone starts a new request whose ParentRequestId points back; it
''' resets results and counters unless told to keep them, and it shares heavier parts. CloneExact
''' and CloneReferences give the copy its own instances of those parts, and MergeUnSerializedMembers
''' restores fields a serializer round trip loses. The second class runs the same identity checks
''' over the remaining message types, where each Clone copies some members deep and shares others.
''' </summary>
Public Class CopyTests
    ''' <summary>
    ''' Builds a request with every kind of result filled in, so each Clone variant can be checked
    ''' for what it resets and what it keeps. Path 1 carries the retry state, FTP mark, rename and
    ''' delete count that later asserts look for.
    ''' </summary>
    Private Shared Function RequestWithResults() As FileTaskRequest
        Dim Request As FileTaskRequest = NewRequest()
        Request.RequestId = Guid.NewGuid
        Request.ForwardedFileAction = FileTaskRequest.ActionRequests.Move
        Request.BytesCopied = 10
        Request.ex = New MELRADEXException("open failed")
        Request.FileActionsRow = New Object
        With Request.ActionPaths(1)
            .ActionResult = ActionPath.ActionResults.NeedsRetry
            .IsFTP = True
            .NewFileName = "new.txt"
            .BytesDeleted = 5
            .ResultEx = New MELRADEXException("retry")
        End With
        Return Request
    End Function

    <Fact>
    Public Sub CloneStartsAFreshRequestThatSharesItsParts()
        Dim Original As FileTaskRequest = RequestWithResults()
        Dim Copy As FileTaskRequest = Original.Clone()

        ' A clone is a new request: it draws its own RequestId and records the source in
        ' ParentRequestId.
        Assert.NotEqual(Original.RequestId, Copy.RequestId)
        Assert.Equal(Original.RequestId, Copy.ParentRequestId)
        ' Cloning the clone still yields the first request's id, so ParentRequestId names the root
        ' of a chain of copies, not the immediate source.
        Assert.Equal(Original.RequestId, Copy.Clone().ParentRequestId)
        ' The forwarded action, row reference, exception data and byte count are all reset, so the
        ' copy starts as if it had never run.
        Assert.Equal(FileTaskRequest.ActionRequests.None, Copy.ForwardedFileAction)
        Assert.Null(Copy.FileActionsRow)
        Assert.Null(Copy.exData)
        Assert.Null(Copy.ex)
        Assert.Equal(0, Copy.BytesCopied)
        ' FindData and Buffer are shared by reference, so a change made through either request
        ' shows in both; CloneExact or CloneReferences are needed to separate them.
        Assert.Same(Original.FindData, Copy.FindData)
        Assert.Same(Original.Buffer, Copy.Buffer)
        For Idx As Integer = 0 To 1
            ' Action paths are new objects, with their results cleared to NoAction and no
            ' CopyStats.
            Assert.NotSame(Original.ActionPaths(Idx), Copy.ActionPaths(Idx))
            Assert.Equal(ActionPath.ActionResults.NoAction, Copy.ActionPaths(Idx).ActionResult)
            Assert.Null(Copy.ActionPaths(Idx).CopyStats)
        Next
        ' Path 1's rename and delete count are cleared too, and the FTP mark set on it does not
        ' carry over, so HasFtpActionPath reads false.
        Assert.Equal("", Copy.ActionPaths(1).NewFileName)
        Assert.Equal(0, Copy.ActionPaths(1).BytesDeleted)
        Assert.False(Copy.HasFtpActionPath)
        ' Cloning leaves the source's results and byte count untouched.
        Assert.Equal(ActionPath.ActionResults.NeedsRetry, Original.ActionPaths(1).ActionResult)
        Assert.Equal(10, Original.BytesCopied)
    End Sub

    <Fact>
    Public Sub CloneOptionsKeepWhatTheyName()
        Dim Original As FileTaskRequest = RequestWithResults()
        ' Both paths are marked non-source and path 0 gets a Failure, so the retry rule can be
        ' seen per path.
        Original.ActionPaths(1).IsSourcePath = False
        Original.ActionPaths(0).ActionResult = ActionPath.ActionResults.Failure
        Original.ActionPaths(0).IsSourcePath = False

        ' With ForRetry, a non-source path keeps Failure but turns NeedsRetry into Busy; its
        ' ResultEx is dropped and the FTP mark survives.
        Dim Retry As FileTaskRequest = Original.Clone(ForRetry:=True)
        Assert.Equal(ActionPath.ActionResults.Failure, Retry.ActionPaths(0).ActionResult)
        Assert.Equal(ActionPath.ActionResults.Busy, Retry.ActionPaths(1).ActionResult)
        Assert.Null(Retry.ActionPaths(1).ResultEx)
        Assert.True(Retry.HasFtpActionPath)
        Original.ActionPaths(0).IsSourcePath = True
        ' Once path 0 is a source path, its Failure also becomes Busy, so Failure survived the
        ' retry clone above only because that path was non-source.
        Assert.Equal(ActionPath.ActionResults.Busy, Original.Clone(ForRetry:=True).ActionPaths(0).ActionResult)

        ' KeepActionResults with KeepStats keeps the exception objects by reference and keeps the
        ' result, rename, delete count, path CopyStats and request byte count, yet ResultEx is
        ' still cleared.
        Dim Kept As FileTaskRequest = Original.Clone(KeepActionResults:=True, KeepStats:=True)
        Assert.Same(Original.exData, Kept.exData)
        Assert.Same(Original.ex, Kept.ex)
        Assert.Equal(ActionPath.ActionResults.NeedsRetry, Kept.ActionPaths(1).ActionResult)
        Assert.Null(Kept.ActionPaths(1).ResultEx)
        Assert.Equal("new.txt", Kept.ActionPaths(1).NewFileName)
        Assert.Equal(5, Kept.ActionPaths(1).BytesDeleted)
        ' The path's CopyStats count is separate from the request-level BytesCopied of 10, and
        ' both are kept.
        Assert.Equal(100, Kept.ActionPaths(1).CopyStats.BytesCopied)
        Assert.Equal(10, Kept.BytesCopied)
    End Sub

    <Fact>
    Public Sub CloneExactAndCloneReferencesGiveOwnParts()
        Dim Original As FileTaskRequest = RequestWithResults()
        ' CloneExact keeps the identity: same RequestId, forwarded action and results, but
        ' FileActionsRow is still left empty.
        Dim Exact As FileTaskRequest = Original.CloneExact()
        Assert.Equal(Original.RequestId, Exact.RequestId)
        Assert.Equal(FileTaskRequest.ActionRequests.Move, Exact.ForwardedFileAction)
        Assert.Null(Exact.FileActionsRow)
        Assert.Equal(ActionPath.ActionResults.NeedsRetry, Exact.ActionPaths(1).ActionResult)
        ' Each lambda reads one part, so the loop checks that every reference-typed part is
        ' present on the exact copy and is a different instance from the original's.
        Dim Parts As Func(Of FileTaskRequest, Object)() = {Function(R) R.FindData, Function(R) R.FileUtility, Function(R) R.ServerInfo, Function(R) R.PathRequest,
                                                            Function(R) R.VolumeInfo, Function(R) R.Buffer, Function(R) R.DeltaRequest, Function(R) R.exData, Function(R) R.ex,
                                                            Function(R) R.ActionPaths(0), Function(R) R.FileBuffers(0)}
        For Each Part In Parts
            Assert.NotNull(Part(Exact))
            Assert.NotSame(Part(Original), Part(Exact))
        Next

        ' CloneReferences writes into an existing target, here a plain clone that began with a
        ' fresh id and shared parts. Afterwards the target carries the source's RequestId and its
        ' own copies of each part.
        Dim Target As FileTaskRequest = Original.Clone()
        Original.CloneReferences(Target)
        Assert.Equal(Original.RequestId, Target.RequestId)
        Assert.NotSame(Original.Buffer, Target.Buffer)
        ' The buffer is a new instance holding the same leading bytes; only the first three are
        ' compared.
        Assert.Equal(New Byte() {9, 8, 7}, Target.Buffer.Buffer.Take(3))
        Assert.Equal(New Byte() {1, 2}, Target.FileBuffers(0).Buffer)
        ' Needs is a separate array with equal contents, so editing one request's delta needs
        ' cannot change the other.
        Assert.NotSame(Original.DeltaRequest.Needs, Target.DeltaRequest.Needs)
        Assert.Equal(Original.DeltaRequest.Needs, Target.DeltaRequest.Needs)
        Assert.NotSame(Original.FindData, Target.FindData)
        Assert.NotSame(Original.exData, Target.exData)
    End Sub

    <Fact>
    Public Sub MergeRestoresWhatTheSerializerDrops()
        ' Sets fields that the data-contract round trip does not carry, on the request and on path
        ' 1.
        Dim Sent As FileTaskRequest = NewRequest()
        Sent.IdxRel = 4
        Sent.EventTime = New Date(2025, 6, 7)
        Sent.NodeInUseConflicts = New List(Of String) From {"C:\x"}
        Sent.FileActionsRow = "row"
        Sent.ActionPaths(1).VolumeKey = "vol1"
        Sent.ActionPaths(1).USN = 99
        Sent.ActionPaths(1).FileHistoryRow = "hist"
        Sent.ActionPaths(1).DestinationTypeFlag = ActionPath.DestinationTypeFlags.IsCompressed

        Dim Got As FileTaskRequest = ViaDataContract(Sent)
        ' IdxRel arrives as 0, which shows it was dropped; the merge then copies it back from the
        ' sent object.
        Assert.Equal(0, Got.IdxRel)
        Got.MergeUnSerializedMembers(Sent)
        Assert.Equal(4, Got.IdxRel)
        Assert.Equal(New Date(2025, 6, 7), Got.EventTime)
        ' The merge assigns the conflict list by reference rather than copying it.
        Assert.Same(Sent.NodeInUseConflicts, Got.NodeInUseConflicts)
        Assert.Equal("row", Got.FileActionsRow)
        ' A second merge leaves a row the receiver already set, here "own", in place instead of
        ' taking the sender's "row".
        Got.FileActionsRow = "own"
        Got.MergeUnSerializedMembers(Sent)
        Assert.Equal("own", Got.FileActionsRow)

        Dim GotPath As ActionPath = Got.ActionPaths(1)
        GotPath.FileHistoryRow = "own"
        GotPath.MergeUnSerializedMembers(Sent.ActionPaths(1))
        ' The path merge upper-cases the volume key, so "vol1" becomes "VOL1", and copies the USN
        ' and destination flags without adding other flag bits.
        Assert.Equal("VOL1", GotPath.VolumeKey)
        Assert.Equal(99, GotPath.USN)
        Assert.Equal(ActionPath.DestinationTypeFlags.IsCompressed, GotPath.DestinationTypeFlag)
        Assert.False(GotPath.DestinationTypeFlag.HasFlag(ActionPath.DestinationTypeFlags.IsEFS))
        ' As on the request, the history row the receiver already held survives the merge.
        Assert.Equal("own", GotPath.FileHistoryRow)

        ' ActionPath.Clone drops FileHistoryRow and gives the copy its own hash array, security
        ' descriptor and relocation entries.
        Dim PathCopy As ActionPath = Sent.ActionPaths(1).Clone()
        Assert.Null(PathCopy.FileHistoryRow)
        Assert.NotSame(Sent.ActionPaths(1).CopyStats.HashValue, PathCopy.CopyStats.HashValue)
        Assert.NotSame(Sent.ActionPaths(1).SuperOpenParams.SecurityDescriptor, PathCopy.SuperOpenParams.SecurityDescriptor)
        Assert.NotSame(Sent.ActionPaths(1).SQLRelocationFiles(0), PathCopy.SQLRelocationFiles(0))
        ' The server name and the relocation file name still match after the deep copy.
        Assert.Equal("SRV8", PathCopy.ComServerNameUpper)
        Assert.Equal("db.mdf", PathCopy.SQLRelocationFiles(0).FileName)
    End Sub
End Class

''' <summary>
''' Covers the message types other than the file task request, separating members each Clone copies
''' deep from those it shares by reference.
''' </summary>
Public Class MessageCopyTests
    ''' <summary>
    ''' A different instance with identical serialized XML means every member value carried over, as
    ''' far as the serializer sees.
    ''' </summary>
    Private Shared Sub AssertCopied(Of T As Class)(ByVal Original As T, ByVal Copy As T)
        Assert.NotSame(Original, Copy)
        Assert.Equal(Xml(Original), Xml(Copy))
    End Sub

    ''' <summary>
    ''' Arguments alternate original and copy, so the count must be even; each copy must exist and
    ''' must not be the original's instance.
    ''' </summary>
    Private Shared Sub AssertOwn(ParamArray Pairs As Object())
        For I As Integer = 0 To Pairs.Length - 1 Step 2
            Assert.NotNull(Pairs(I + 1))
            Assert.NotSame(Pairs(I), Pairs(I + 1))
        Next
    End Sub

    <Fact>
    Public Sub MessageClonesCopyDeepWhereTheyCopyAndShareWhereTheyShare()
        Dim Cmd As New CommandRequest With {.RequestTrace = New RequestTrace With {.TraceTitle = "t"}, .FileVerisons = {New FileVersion With {.FileName = "v"}},
            .ExData = New MELRADEXExceptionData With {.Message = "x"}, .LogRecords = {New LogRecord With {.EventDesc = "d"}},
            .StatusAlertQuery = New StatusAlertQuery With {.AlertTypes = New List(Of MELRADEXStdEnumLib.MFTEnums.AlertFilter_FilterTypes)},
            .StatusAlerts = New List(Of StatusAlert) From {New StatusAlert With {.Message = "m"}}, .JobStatistics = New JobStatistics With {.FilesAdded = 1},
            .RuleSetIds = New List(Of Guid) From {Guid.NewGuid}}
        ' The command clone draws a new trace RequestId, which is set back before the XML compare
        ' so that only this intended difference is excused.
        Dim CmdCopy As CommandRequest = Cmd.Clone
        Assert.NotEqual(Cmd.RequestTrace.RequestId, CmdCopy.RequestTrace.RequestId)
        CmdCopy.RequestTrace.RequestId = Cmd.RequestTrace.RequestId
        AssertCopied(Cmd, CmdCopy)
        AssertOwn(Cmd.RequestTrace, CmdCopy.RequestTrace, Cmd.FileVerisons(0), CmdCopy.FileVerisons(0), Cmd.ExData, CmdCopy.ExData, Cmd.LogRecords(0), CmdCopy.LogRecords(0),
                  Cmd.StatusAlertQuery.AlertTypes, CmdCopy.StatusAlertQuery.AlertTypes, Cmd.StatusAlerts(0), CmdCopy.StatusAlerts(0), Cmd.JobStatistics, CmdCopy.JobStatistics,
                  Cmd.RuleSetIds, CmdCopy.RuleSetIds)

        Dim Package As StatusPackage = NewPackage()
        ' Several publisher fields point at objects of one shared package, so each must come out
        ' of the clone as its own instance.
        Dim Pub As New PublisherInfo With {.RequestId = Guid.NewGuid, .DBConnectInfo = Package.DBConnectInfo, .JobStatus = Package.JobStatus, .JobStatistics = Package.JobStatistics,
            .JobStatisticsL = New JobStatistics, .RelationStatistics = New JobStatistics, .FileActionStatuses = Package.FileActionStatuses, .PendingActions = Package.FileActionStatuses,
            .QueuedForRetry = {"q"}, .LockStatuses = Package.LockStatuses, .ObjectChange = New ObjectChange, .ObjectChangeList = Package.ObjectChangeList,
            .PermissionsDictionary = New Dictionary(Of String, MELRADEXEnumerations.PermissionGrantedFlags) From {{"a", MELRADEXEnumerations.PermissionGrantedFlags.AllowRead}},
            .RemoteToLocalScheduleId = New Dictionary(Of Guid, Integer) From {{Guid.NewGuid, 1}}, .RemoteToLocalExecId = New Dictionary(Of Guid, Integer),
            .LockStatusList = Package.LockStatuses.ToDictionary(Function(L) L.LockId)}
        Dim PubCopy As PublisherInfo = Pub.Clone
        ' Like the command, the publisher clone gets a new RequestId.
        Assert.NotEqual(Pub.RequestId, PubCopy.RequestId)
        AssertOwn(Pub.DBConnectInfo, PubCopy.DBConnectInfo, Pub.JobStatus, PubCopy.JobStatus, Pub.JobStatistics, PubCopy.JobStatistics, Pub.JobStatisticsL, PubCopy.JobStatisticsL,
                  Pub.RelationStatistics, PubCopy.RelationStatistics, Pub.FileActionStatuses(1), PubCopy.FileActionStatuses(1), Pub.PendingActions, PubCopy.PendingActions,
                  Pub.QueuedForRetry, PubCopy.QueuedForRetry, Pub.LockStatuses(1), PubCopy.LockStatuses(1), Pub.ObjectChange, PubCopy.ObjectChange,
                  Pub.ObjectChangeList(1), PubCopy.ObjectChangeList(1), Pub.PermissionsDictionary, PubCopy.PermissionsDictionary,
                  Pub.RemoteToLocalScheduleId, PubCopy.RemoteToLocalScheduleId, Pub.RemoteToLocalExecId, PubCopy.RemoteToLocalExecId, Pub.LockStatusList, PubCopy.LockStatusList)
        ' LockStatusList is a new dictionary, but its values are the original lock objects, not
        ' the copies held in PubCopy.LockStatuses.
        Assert.Same(Pub.LockStatuses(0), PubCopy.LockStatusList(Pub.LockStatuses(0).LockId))
        PubCopy.RequestId = Pub.RequestId
        AssertCopied(Pub, PubCopy)

        Dim Locks As New LockList
        Locks.Locks.Add(NewLock("a", "u"))
        Dim LocksCopy As LockList = Locks.Clone
        ' LockList copies the list and each lock but shares each lock's BlockedUsers array, and it
        ' gets a new RequestId.
        AssertOwn(Locks.Locks, LocksCopy.Locks, Locks.Locks(0), LocksCopy.Locks(0))
        Assert.Same(Locks.Locks(0).BlockedUsers, LocksCopy.Locks(0).BlockedUsers)
        Assert.NotEqual(Locks.RequestId, LocksCopy.RequestId)

        Dim Events As New ResponseMonitorEvents With {.Events = {New MonitorEvent With {.Security = {1}, .ArchiveSecurity = {2}, .MELRADEXEx = New MELRADEXExceptionData, .FileName = "f"}}}
        Dim EventsCopy As ResponseMonitorEvents = Events.Clone
        ' On a monitor event, Security and exception data are copied while ArchiveSecurity is
        ' shared.
        AssertOwn(Events.Events(0), EventsCopy.Events(0), Events.Events(0).Security, EventsCopy.Events(0).Security, Events.Events(0).MELRADEXEx, EventsCopy.Events(0).MELRADEXEx)
        Assert.Same(Events.Events(0).ArchiveSecurity, EventsCopy.Events(0).ArchiveSecurity)
        ' The four-argument Clone puts in new relation, root and rule indexes while the file name
        ' carries over; the "sub" argument is not asserted.
        Dim Moved As MonitorEvent = Events.Events(0).Clone(3, 4, "sub", 5)
        Assert.Equal({3, 4, 5}, {Moved.RelationId, Moved.RootIndex, Moved.RuleIndex})
        Assert.Equal("f", Moved.FileName)

        Dim Monitor As New RequestMonitor With {.RequestId = Guid.NewGuid, .Rules = {New MonitorRule With {.FileMasks = {New MonitorRule.TFileMask With {.Mask = "*"}}, .Subfolders = {New MonitorRule.TSubfolder}}}}
        Dim MonitorCopy As RequestMonitor = Monitor.Clone
        AssertCopied(Monitor, MonitorCopy)
        ' Rules, their masks and their subfolder entries are copied down to each element.
        AssertOwn(Monitor.Rules(0), MonitorCopy.Rules(0), Monitor.Rules(0).FileMasks(0), MonitorCopy.Rules(0).FileMasks(0), Monitor.Rules(0).Subfolders(0), MonitorCopy.Rules(0).Subfolders(0))

        Dim Find As SPIFindData = NewRequest().FindData
        Find.FindDataMembers(1).ArchiveSecurity = {}
        Dim FindCopy As SPIFindData = Find.Clone
        AssertOwn(Find.FindDataMembers(0), FindCopy.FindDataMembers(0), Find.FindDataMembers(0).Security, FindCopy.FindDataMembers(0).Security,
                  Find.SearchPath, FindCopy.SearchPath, Find.FtpProperties, FindCopy.FtpProperties)
        ' An empty ArchiveSecurity array comes back as Nothing in the copy, so emptiness is not
        ' preserved.
        Assert.Null(FindCopy.FindDataMembers(1).ArchiveSecurity)

        Dim Change As New ObjectChange With {.EndpointClients = New List(Of String) From {"c"}, .JobGroup = New JobGroupStatus}
        Dim ChangeCopy As ObjectChange = Change.Clone
        AssertCopied(Change, ChangeCopy)
        AssertOwn(Change.EndpointClients, ChangeCopy.EndpointClients)
        ' ObjectChange copies its client list but shares JobGroup.
        Assert.Same(Change.JobGroup, ChangeCopy.JobGroup)

        Dim Journal As New ResponseQueryJournal With {.ExData = New MELRADEXExceptionData}
        ' Exception data is shared by the journal response but copied by ResponseToRequest and
        ' ConnectionStatus, so whether a clone's exception data can be changed independently
        ' differs per type.
        Assert.Same(Journal.ExData, Journal.Clone.ExData)
        Dim Response As New ResponseToRequest With {.ExData = New MELRADEXExceptionData With {.Message = "r"}}
        AssertOwn(Response.ExData, Response.Clone.ExData)
        Dim Status As New ConnectionStatus With {.exData = New MELRADEXExceptionData}
        AssertOwn(Status.exData, Status.Clone.exData)
        Dim Action As FileActionStatus = NewFileAction("a")
        ' The file action clone shares DestRoots.
        Assert.Same(Action.DestRoots, Action.Clone.DestRoots)
        Dim Query As New StatusAlertQuery With {.AlertTypes = New List(Of MELRADEXStdEnumLib.MFTEnums.AlertFilter_FilterTypes)}
        AssertOwn(Query.AlertTypes, Query.Clone.AlertTypes)
        AssertOwn(Package.DBConnectInfo.PermissionsGroups, Package.DBConnectInfo.Clone.PermissionsGroups, Package.DBConnectInfo.PermissionsGranted, Package.DBConnectInfo.Clone.PermissionsGranted,
                  Package.JobStatus.ParentFolderNames, Package.JobStatus.Clone.ParentFolderNames)
        Package.DBConnectInfo.PermissionsGranted = {MELRADEXEnumerations.PermissionGrantedFlags.AllowRead, MELRADEXEnumerations.PermissionGrantedFlags.AllowRead}
        ' The connect-info clone collapses duplicate permission flags: two AllowRead entries come
        ' back as one.
        Assert.Equal({MELRADEXEnumerations.PermissionGrantedFlags.AllowRead}, Package.DBConnectInfo.Clone.PermissionsGranted)
        Dim Request As FileTaskRequest = NewRequest()
        AssertOwn(Request.PathRequest.FilePathInfo, Request.PathRequest.Clone.FilePathInfo, Request.FileUtility.HashValue, Request.FileUtility.Clone.HashValue,
                  Request.DeltaRequest.Needs, Request.DeltaRequest.Clone.Needs)
        ' A buffer clone does not carry the bytes at all; its Buffer is Nothing.
        Assert.Null(Request.Buffer.Clone.Buffer)

        Dim Subscribe As New SubscribeRequest With {.RequestId = Guid.NewGuid, .RequesterUserId = "u"}
        Dim SubscribeCopy As SubscribeRequest = Subscribe.Clone
        Assert.NotEqual(Subscribe.RequestId, SubscribeCopy.RequestId)
        ' The value set as RequesterUserId is read back on the copy under RequestorUserId.
        Assert.Equal("u", SubscribeCopy.RequestorUserId)
        For Each Item In New Object() {New LogRecord With {.EventDesc = "e"}, New SqlFileItem With {.FileName = "f"}, New StatusAlert With {.Message = "s"},
                                       New FileVersion With {.FileName = "v"}, New JobGroupStatus With {.GroupName = "g"}, New JobStatistics With {.NumLocks = 2},
                                       New MELRADEXFtpProperties With {.HostName = "h"}}
            ' CallByName calls each object's own Clone late-bound, so one loop covers unrelated
            ' classes; equal ToString text is the check that values carried over.
            Dim Copy As Object = CallByName(Item, "Clone", CallType.Method)
            Assert.NotSame(Item, Copy)
            Assert.Equal(Item.ToString, Copy.ToString)
        Next
    End Sub
End Class
