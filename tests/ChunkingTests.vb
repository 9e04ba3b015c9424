Imports Xunit
Imports Flags = ZendaTec.PublisherInfo.StatusChangeFlags

''' <summary>
''' Checks how MoveStatus splits a package under a byte budget measured by ClassSize: the result
''' holds what fits, the source keeps the rest and loses the flag of each section moved in full;
''' also checks LockList.MoveLockStatus.
''' </summary>
Public Class ChunkingTests
    ''' <summary>
    ''' Source package with four flags set, three locks, one file action and two object changes.
    ''' </summary>
    Private Shared Function Package() As StatusPackage
        Return New StatusPackage With {.PublisherMachine = "HOST1", .StatusChange = Flags.Basic Or Flags.LockStatuses Or Flags.FileActionStatuses Or Flags.ObjectChange,
            .LockStatuses = {NewLock("1.txt"), NewLock("2.txt"), NewLock("3.txt")}, .FileActionStatuses = {NewFileAction("a")},
            .ObjectChangeList = New List(Of ObjectChange) From {New ObjectChange With {.JobName = "one"}, New ObjectChange With {.JobName = "two"}}}
    End Function

    <Fact>
    Public Sub StatusPackageMovesWhatFitsAndKeepsTheRest()
        ' The fixed size of a package holding only the machine name, before any section is
        ' counted.
        Dim Header As Integer = New StatusPackage With {.PublisherMachine = "HOST1"}.ClassSize
        Assert.Equal(231, Header)
        Dim Source As StatusPackage = Package()
        Dim LockSize As Integer = Source.LockStatuses(0).ClassSize
        Dim ActionSize As Integer = Source.FileActionStatuses(0).ClassSize
        ' Each object change is charged its ClassSize plus 8, while locks and file actions are
        ' charged their ClassSize alone.
        Assert.Equal(Header + 3 * LockSize + ActionSize + Source.ObjectChangeList.Sum(Function(O) O.ClassSize + 8), Source.ClassSize)

        ' One byte more than the header, two locks and the action need, so the third lock cannot
        ' fit: locks 1 and 2 and the action move, lock 3 and both object changes stay.
        Dim First As StatusPackage = Source.MoveStatus(Header + 2 * LockSize + ActionSize + 1)
        Assert.Equal(Flags.Basic Or Flags.LockStatuses Or Flags.FileActionStatuses, First.StatusChange)
        Assert.Equal({"1.txt", "2.txt"}, First.LockStatuses.Select(Function(L) L.FileName))
        Assert.Equal(Header + 2 * LockSize + ActionSize, First.ClassSize)
        Assert.Single(First.FileActionStatuses)
        Assert.Empty(First.ObjectChangeList)
        Assert.True(Source.ChangesPending)
        Assert.Equal(Flags.LockStatuses Or Flags.ObjectChange, Source.StatusChange)
        Assert.Equal({"3.txt"}, Source.LockStatuses.Select(Function(L) L.FileName))
        ' A section moved in full is set to Nothing in the source, while a partly moved one keeps
        ' its remainder.
        Assert.Null(Source.FileActionStatuses)
        ' The summary lists, in alphabetical order, the sections that are not Nothing, so First's
        ' empty ObjectChangeList still appears.
        Assert.Contains("Classes present: LockStatuses, ObjectChangeList", Source.StatusPackageSummary)
        Assert.Contains("Classes present: FileActionStatuses, LockStatuses, ObjectChangeList", First.StatusPackageSummary)

        ' Room for one lock plus the first object change and its 8, with 1 to spare: lock 3 and
        ' "one" move, "two" stays; Basic is not repeated.
        Dim Second As StatusPackage = Source.MoveStatus(Header + LockSize + 1 + Source.ObjectChangeList(0).ClassSize + 8)
        Assert.Equal(Flags.LockStatuses Or Flags.ObjectChange, Second.StatusChange)
        Assert.Equal("3.txt", Second.LockStatuses.Single.FileName)
        Assert.Equal("one", Second.ObjectChangeList.Single.JobName)
        Assert.Equal(Flags.ObjectChange, Source.StatusChange)

        ' 10000 exceeds what is left, so the source is drained: no flags, list set to Nothing, and
        ' nothing after "Classes present" in the summary.
        Dim Last As StatusPackage = Source.MoveStatus(10000)
        Assert.Equal("two", Last.ObjectChangeList.Single.JobName)
        Assert.False(Source.ChangesPending)
        Assert.Equal(Flags.None, Source.StatusChange)
        Assert.Null(Source.ObjectChangeList)
        Assert.EndsWith("Classes present", Source.StatusPackageSummary)
    End Sub

    <Fact>
    Public Sub EmptiedListsAreReportedWithTheirFlag()
        Dim Source As New StatusPackage With {.PublisherMachine = "HOST1", .StatusChange = Flags.LockStatuses Or Flags.ClientMachines, .JobStatistics = New JobStatistics}
        Dim Moved As StatusPackage = Source.MoveStatus(300)
        ' Flags of empty sections still move: ClientMachines arrives as an empty array,
        ' LockStatuses stays Nothing, and JobStatistics, set without its flag, stays in the
        ' source.
        Assert.Equal(Flags.LockStatuses Or Flags.ClientMachines, Moved.StatusChange)
        Assert.Null(Moved.LockStatuses)
        Assert.Empty(Moved.ClientMachines)
        Assert.Null(Moved.JobStatistics)
        Assert.NotNull(Source.JobStatistics)
        Assert.Equal(Flags.None, Source.StatusChange)
    End Sub

    <Fact>
    Public Sub RetryQueueIsChargedAsClassSizeCountsIt()
        Dim Source As New StatusPackage With {.PublisherMachine = "HOST1", .StatusChange = Flags.QueuedForRetry,
            .QueuedForRetry = Enumerable.Range(1, 10).Select(Function(I) I & ".txt").ToArray}
        ' One byte short of the whole package, yet none of the ten names moves, so the queue is
        ' not split by name; its flag stays for a later call.
        Assert.Null(Source.MoveStatus(Source.ClassSize - 1).QueuedForRetry)
        Assert.Equal(Flags.QueuedForRetry, Source.StatusChange)
        Dim Pub As New PublisherInfo With {.StatusChange = Flags.QueuedForRetry, .QueuedForRetry = Source.QueuedForRetry}
        Assert.Null(Pub.MoveStatus(Pub.ClassSize - 1, New Dictionary(Of Guid, LockStatus), False).QueuedForRetry)
    End Sub

    <Fact>
    Public Sub PublisherKeepsTheObjectChangeFlagWhileChangesRemain()
        Dim Source As New PublisherInfo With {.StatusChange = Flags.ObjectChange, .ObjectChange = New ObjectChange With {.JobName = "c"},
            .ObjectChangeList = New List(Of ObjectChange) From {New ObjectChange With {.JobName = "one"}, New ObjectChange With {.JobName = "two"}}}
        Dim Sent As New Dictionary(Of Guid, LockStatus)
        ' One byte short of everything: the single change and "one" move, "two" stays, and the
        ' flag stays because a change remains.
        Assert.NotNull(Source.MoveStatus(Source.ClassSize - 1, Sent, False).ObjectChange)
        Assert.Equal({"two"}, Source.ObjectChangeList.Select(Function(O) O.JobName))
        Assert.Equal(Flags.ObjectChange, Source.StatusChange)

        ' The 500-character name makes the single change too big for the budget below, which fits
        ' only "two" with its 8 and 1 byte spare.
        Source.ObjectChange = New ObjectChange With {.JobName = New String("x"c, 500)}
        Dim Budget As Integer = New PublisherInfo().ClassSize + Source.ObjectChangeList(0).ClassSize + 8 + 1
        Assert.Equal({"two"}, Source.MoveStatus(Budget, Sent, False).ObjectChangeList.Select(Function(O) O.JobName))
        Assert.Null(Source.ObjectChangeList)
        ' The list is now Nothing, yet the flag stays because the single change is still waiting.
        Assert.Equal(Flags.ObjectChange, Source.StatusChange)
    End Sub

    ''' <summary>
    ''' Builds a publisher whose LockStatusList is keyed by LockId, with one schedule-id mapping and
    ''' the Basic, LockStatuses and Refresh flags.
    ''' </summary>
    Private Shared Function Publisher(ParamArray Locks As LockStatus()) As PublisherInfo
        Return New PublisherInfo With {.PublisherMachine = "PC", .StatusChange = Flags.Basic Or Flags.LockStatuses Or Flags.Refresh,
            .LockStatusList = Locks.ToDictionary(Function(L) L.LockId),
            .RemoteToLocalScheduleId = New Dictionary(Of Guid, Integer) From {{Guid.NewGuid, 1}}}
    End Function

    <Fact>
    Public Sub PublisherSendsLocksAsChangesAgainstWhatWasSent()
        Dim Blocked As LockStatus = NewLock("blocked", "u2"), Quiet As LockStatus = NewLock("quiet")
        Dim Multiple As LockStatus = NewLock("multiple")
        Multiple.Flags = LockStatus.LockStatus_Flags.MultipleLocks
        Dim Source As PublisherInfo = Publisher(Blocked, Quiet, Multiple)
        Dim Sent As New Dictionary(Of Guid, LockStatus) From {{Guid.NewGuid, NewLock("stale")}}

        Dim First As PublisherInfo = Source.MoveStatus(100000, Sent, False)
        ' The expected list leads with an entry whose LockId is Guid.Empty, then Blocked and
        ' Multiple; Quiet is not sent, and the sent locks are copies.
        Assert.Equal({Guid.Empty, Blocked.LockId, Multiple.LockId}, First.LockStatuses.Select(Function(L) L.LockId))
        Assert.NotSame(Blocked, First.LockStatuses(1))
        Assert.Equal({Blocked.LockId, Multiple.LockId}, Sent.Keys)
        ' Sent now matches the reported locks without the stale entry; Refresh is not carried, and
        ' RemoteToLocalScheduleId leaves the source whole.
        Assert.Equal(Flags.Basic Or Flags.LockStatuses, First.StatusChange)
        Assert.Equal(Flags.None, Source.StatusChange)
        Assert.Null(Source.RemoteToLocalScheduleId)
        Assert.Equal(1, First.RemoteToLocalScheduleId.Count)

        Source.LockStatusList.Remove(Blocked.LockId)
        Multiple.NextLockTestTime = Multiple.NextLockTestTime.AddMinutes(1)
        Source.StatusChange = Flags.LockStatuses
        ' After Blocked is removed and Multiple's NextLockTestTime changes, both are expected,
        ' Blocked by id alone with no FileName; Sent then holds only Multiple.
        Dim Second As PublisherInfo = Source.MoveStatus(100000, Sent, False)
        Assert.Equal({Blocked.LockId, Multiple.LockId}, Second.LockStatuses.Select(Function(L) L.LockId))
        Assert.Null(Second.LockStatuses(0).FileName)
        Assert.Equal({Multiple.LockId}, Sent.Keys)

        Source.StatusChange = Flags.LockStatuses
        ' With True the call is expected to return Quiet, left out of the earlier calls, and a
        ' repeat of it returns no LockStatuses at all.
        Assert.Equal({Quiet.LockId}, Source.MoveStatus(100000, Sent, True).LockStatuses.Select(Function(L) L.LockId))
        Source.StatusChange = Flags.LockStatuses
        Assert.Null(Source.MoveStatus(100000, Sent, True).LockStatuses)
    End Sub

    <Fact>
    Public Sub PublisherResumesLocksAfterOverflow()
        Dim Locks = {NewLock("1", "u"), NewLock("2", "u"), NewLock("3", "u")}
        Dim Source As PublisherInfo = Publisher(Locks)
        Source.StatusChange = Flags.LockStatuses
        Dim Header As Integer = Source.ClassSize
        Dim Sent As New Dictionary(Of Guid, LockStatus)

        ' A budget fitting two of the three locks, each charged ClassSize plus 8; the flag stays
        ' set and Sent records only the two moved.
        Dim First As PublisherInfo = Source.MoveStatus(Header + 28 + 2 * (Locks(0).ClassSize + 8), Sent, False)
        Assert.Equal(2, First.LockStatuses.Length)
        Assert.Equal(Flags.LockStatuses, Source.StatusChange)
        Assert.Equal(2, Sent.Count)
        ' The next call resumes with the third lock alone, then clears the flag.
        Dim Second As PublisherInfo = Source.MoveStatus(100000, Sent, False)
        Assert.Equal({Locks(2).LockId}, Second.LockStatuses.Select(Function(L) L.LockId))
        Assert.Equal(Flags.None, Source.StatusChange)

        ' LockStatuses is set directly with no LockStatuses flag; JobStatus and Basic move, and
        ' the source ends with no JobStatus and no flags.
        Dim Whole As New PublisherInfo With {.StatusChange = Flags.JobStatus Or Flags.Basic, .JobStatus = New JobStatus, .LockStatuses = Locks}
        Dim All As PublisherInfo = Whole.MoveStatus(100000, Sent, False)
        Assert.NotNull(All.JobStatus)
        Assert.Equal(Flags.JobStatus Or Flags.Basic, All.StatusChange)
        Assert.Null(Whole.JobStatus)
        Assert.Equal(Flags.None, Whole.StatusChange)
    End Sub

    <Fact>
    Public Sub PublisherCloneHoldsOnlyTheSectionsAskedFor()
        Dim Source As New PublisherInfo With {.RequestId = Guid.NewGuid, .JobStatus = New JobStatus With {.JobName = "j"}, .JobStatistics = New JobStatistics,
            .FileActionStatuses = {NewFileAction("a")}, .LockStatuses = {NewLock("l")}, .QueuedForRetry = {"q"},
            .ObjectChangeList = New List(Of ObjectChange) From {New ObjectChange}, .LockStatusList = New Dictionary(Of Guid, LockStatus),
            .RemoteToLocalExecId = New Dictionary(Of Guid, Integer) From {{Guid.NewGuid, 2}}}
        ' Clone copies only the sections whose flags are given; Refresh is dropped from the copy's
        ' flags and the copy gets a new RequestId.
        Dim Copy As PublisherInfo = Source.Clone(Flags.JobStatus Or Flags.LockStatuses Or Flags.ObjectChange Or Flags.Refresh)
        Assert.NotEqual(Source.RequestId, Copy.RequestId)
        Assert.Equal(Flags.JobStatus Or Flags.LockStatuses Or Flags.ObjectChange, Copy.StatusChange)
        Assert.Equal("j", Copy.JobStatus.JobName)
        ' Copied sections are new instances, RemoteToLocalExecId is copied though no flag names
        ' it, and unrequested sections and LockStatusList are Nothing.
        Assert.NotSame(Source.JobStatus, Copy.JobStatus)
        Assert.NotSame(Source.LockStatuses(0), Copy.LockStatuses(0))
        Assert.NotSame(Source.ObjectChangeList(0), Copy.ObjectChangeList(0))
        Assert.NotSame(Source.RemoteToLocalExecId, Copy.RemoteToLocalExecId)
        Assert.Null(Copy.JobStatistics)
        Assert.Null(Copy.FileActionStatuses)
        Assert.Null(Copy.QueuedForRetry)
        Assert.Null(Copy.LockStatusList)
    End Sub

    <Fact>
    Public Sub LockListMovesLocksUpToMaxBytes()
        Dim Source As New LockList, Block As New LockList
        Source.Locks.AddRange({NewLock("1"), NewLock("2"), NewLock("3")})
        Dim Size As Integer = Source.Locks(0).ClassSize

        ' One byte short of three locks moves two and returns their bytes, marks each
        ' LockWasReportedToJob, and leaves EndOfCompleteList unset while a lock remains.
        Assert.Equal(2 * Size, Source.MoveLockStatus(Block, 3 * Size - 1))
        Assert.Equal({"1", "2"}, Block.Locks.Select(Function(L) L.FileName))
        Assert.True(Block.Locks.All(Function(L) L.Flags.HasFlag(LockStatus.LockStatus_Flags.LockWasReportedToJob)))
        Assert.False(Block.Flags.HasFlag(LockList.LockList_Flags.EndOfCompleteList))
        Assert.Equal({"3"}, Source.Locks.Select(Function(L) L.FileName))

        ' Too small for one lock: nothing moves, and Block is emptied of the last call's locks.
        Assert.Equal(0, Source.MoveLockStatus(Block, Size - 1))
        Assert.Empty(Block.Locks)
        Assert.Single(Source.Locks)
        Assert.False(Block.Flags.HasFlag(LockList.LockList_Flags.EndOfCompleteList))

        Assert.Equal(Size, Source.MoveLockStatus(Block, Size))
        ' Moving the last lock sets EndOfCompleteList; an empty source keeps reporting it with an
        ' empty Block.
        Assert.True(Block.Flags.HasFlag(LockList.LockList_Flags.EndOfCompleteList))
        Assert.Empty(Source.Locks)
        Assert.Equal(0, Source.MoveLockStatus(Block, Size))
        Assert.Empty(Block.Locks)
        Assert.True(Block.Flags.HasFlag(LockList.LockList_Flags.EndOfCompleteList))
        Assert.Equal(84, Block.ClassSize)
    End Sub
End Class
