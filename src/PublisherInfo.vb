' Carries one publisher status update as a data contract: identity fields plus optional job, lock,
' file-action, statistics and permission sections, with StatusChange bits marking which sections
' are present or still pending. Clone(StatusNeeded) builds a copy that holds only the requested
' sections, deep-copied, while Clone() deep-copies every section. MoveStatus splits a pending
' update into size-bounded packets. Each call moves the sections that fit BytesAvail out of Me
' into the returned packet and clears them and their flags on Me, leaving the rest for a later
' call. Byte costs come from ClassSize and per-section formulas that match it, not from measured
' serialized sizes.
Imports System.Runtime.Serialization
Imports System.Text
Imports MELRADEXStdBaseLib.MELRADEXBase
Imports System.Threading


''' <summary>
''' Only members marked DataMember are serialized, written in their Order values, so LockStatusList
''' at the end of the class stays local and never travels.
''' </summary>
<DataContract>
Public Class PublisherInfo
    ''' <summary>
    ''' Leaves every section Nothing, every Guid empty and StatusChange at None until callers fill
    ''' them.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Order numbers fix the serialized member sequence, so an existing member's number must not
    ''' change, and a new member takes the next free number.
    ''' </summary>
    <DataMember(Order:=1)>
    Public Property PublisherType As MELRADEXProgramIds
    <DataMember(Order:=2)>
    Public Property PublisherDetailLevel As SubscribeRequest.StatusDetailFlags
    <DataMember(Order:=3)>
    Public Property SendImmediately As Boolean
    ' Info used to identify who sent the update
    '======================================================================================
    <DataMember(Order:=4)>
    Public Property JobId As Guid
    <DataMember(Order:=5)>
    Public Property ComServiceId As Guid 'If jobid is empty this gives the comservice that's running it
    <DataMember(Order:=6)>
    Public Property JobDisplayId As String
    <DataMember(Order:=7)>
    Public Property PublisherUserId As String
    <DataMember(Order:=8)>
    Public Property PublisherMachine As String
    <DataMember(Order:=9)>
    Public Property ScheduleId As Integer
    <DataMember(Order:=10)>
    Public Property DBGuid As Guid
    '======================================================================================

    '========================= Job ========================================================
    <DataMember(Order:=11)>
    Public Property DBConnectInfo As DBConnectInfo
    ''' <summary>
    ''' Each reference section from here on may be Nothing. Clone(StatusNeeded) keeps a section only
    ''' when it is present and its StatusChangeFlags bit is requested. MoveStatus moves it only when
    ''' its estimated size fits the remaining budget.
    ''' </summary>
    <DataMember(Order:=12)>
    Public Property JobStatus As JobStatus
    <DataMember(Order:=13)>
    Public Property ObjectChange As ObjectChange
    <DataMember(Order:=14)>
    Public Property JobStatistics As JobStatistics
    <DataMember(Order:=15)>
    Public Property RelationStatistics As JobStatistics
    ''' <summary>
    ''' An array section moves as a whole in MoveStatus. An empty array differs from Nothing,
    ''' because MoveStatus builds an empty array when the flag is set but the array is Nothing, so
    ''' the change still gets sent.
    ''' </summary>
    <DataMember(Order:=16)>
    Public Property FileActionStatuses As FileActionStatus()
    <DataMember(Order:=17)>
    Public Property PendingActions As FileActionStatus()
    <DataMember(Order:=18)>
    Public Property QueuedForRetry As String()
    ''' <summary>
    ''' Outgoing lock entries that MoveStatus builds by diffing LockStatusList against the caller's
    ''' LockStatusSent. An entry built for a lock that has gone carries only its LockId.
    ''' </summary>
    <DataMember(Order:=19)>
    Public Property LockStatuses As LockStatus()
    <DataMember(Order:=20)>
    Public Property ScanSubFolder As String
    '======================================================================================

    '========================= Backup ========================================================
    <DataMember(Order:=21)>
    Public Property Messages As String

    '=========================================================================================

    '========================= Common ========================================================
    <DataMember(Order:=22)>
    Public Property StatusChange As StatusChangeFlags
    <DataMember(Order:=23)>
    Public Property Flags As StatusPackage.StatusPkg_Flags
    <DataMember(Order:=24)>
    Public Property ViaServiceBus As Boolean
    <DataMember(Order:=25)>
    Public Property RuleSetId As Guid ' JobId of the store (Not the ComServiceId)
    <DataMember(Order:=26)>
    Public Property ClientVersion As Integer
    '=========================================================================================

    <DataMember(Order:=27)>
    Public Property JobStatisticsL As JobStatistics
    <DataMember(Order:=28)>
    Public Property JobKey As Guid

    'A dictionary mapping remote system schedule ids to local system schedule ids
    <DataMember(Order:=29)>
    Public Property RemoteToLocalScheduleId As Dictionary(Of Guid, Integer)

    'A dictionary mapping remote system exec ids to local system exec ids
    <DataMember(Order:=30)>
    Public Property RemoteToLocalExecId As Dictionary(Of Guid, Integer)
    ''' <summary>
    ''' Has no flag of its own: it shares StatusChangeFlags.ObjectChange with ObjectChange.
    ''' MoveStatus may split it across several packets, so that flag stays set on Me while items
    ''' remain.
    ''' </summary>
    <DataMember(Order:=31)>
    Public Property ObjectChangeList As List(Of ObjectChange)
    <DataMember(Order:=32)>
    Public Property RequestId As Guid
    ''' <summary>
    ''' MoveStatus and ClassSize charge 40 bytes per entry, whatever the key length.
    ''' </summary>
    <DataMember(Order:=33)>
    Public Property PermissionsDictionary As Dictionary(Of String, MELRADEXStdEnumLib.MELRADEXEnums.PermissionGrantedFlags)
    <DataMember(Order:=34)>
    Public Property NumSystemUnresolvedAlerts As Integer
    ''' <summary>
    ''' Each bit names one section of the update. On Me a set bit means that section still has to be
    ''' sent, and on a packet it means the section is carried.
    ''' </summary>
    <Flags>
    Public Enum StatusChangeFlags
        None = &H0
        Basic = &H1
        JobStatus = &H2
        ObjectChange = &H4
        JobStatistics = &H8
        RelationStatistics = &H10
        FileActionStatuses = &H20
        PendingActions = &H40
        QueuedForRetry = &H80
        LockStatuses = &H100
        DBConnectInfo = &H200
        ''' <summary>
        ''' Not a section. Clone(StatusNeeded) strips it. In MoveStatus it resets LockStatusSent and
        ''' sends a blank lock first, and a partial move clears it from Me at the end.
        ''' </summary>
        Refresh = &H400
        ClientMachines = &H800
        JobStatisticsL = &H1000
        PermissionsDictionary = &H2000
        ''' <summary>
        ''' &amp;H3FFF sets bits 0 through 13, which is every flag from Basic (&amp;H1) to
        ''' PermissionsDictionary (&amp;H2000).
        ''' </summary>
        All = &H3FFF
    End Enum

    ''' <summary>
    ''' Returns a copy limited to the sections named in StatusNeeded, deep-cloning each kept section
    ''' so later changes to Me don't reach the copy. Sections that are present but not requested
    ''' become Nothing. The remote-to-local dictionaries are copied whenever present, whatever
    ''' StatusNeeded says.
    ''' </summary>
    Public Function Clone(StatusNeeded As StatusChangeFlags) As PublisherInfo
        ' The shallow copy carries over value fields and strings. Every reference section that
        ' needs different handling is replaced below.
        Dim PubInfo As PublisherInfo = DirectCast(MemberwiseClone(), PublisherInfo)
        With PubInfo
            ' A fresh RequestId gives each copy its own identity, distinct from the source's.
            .RequestId = Guid.NewGuid
            ' The lock table is local state, so the copy gets none.
            .LockStatusList = Nothing
            ' Example: StatusNeeded = JobStatus Or Refresh (&H402) leaves StatusChange at &H2.
            .StatusChange = (StatusNeeded And Not StatusChangeFlags.Refresh)
            ' The same pattern repeats for each section. A present section is deep-cloned if its
            ' flag is in StatusNeeded and dropped otherwise. An absent one stays Nothing from the
            ' shallow copy.
            If DBConnectInfo IsNot Nothing Then
                If (StatusNeeded And StatusChangeFlags.DBConnectInfo) <> 0 Then
                    .DBConnectInfo = DBConnectInfo.Clone
                Else
                    .DBConnectInfo = Nothing
                End If
            End If
            If PermissionsDictionary IsNot Nothing Then
                If (StatusNeeded And StatusChangeFlags.PermissionsDictionary) <> 0 Then
                    .PermissionsDictionary = New Dictionary(Of String, MELRADEXStdEnumLib.MELRADEXEnums.PermissionGrantedFlags)(PermissionsDictionary)
                Else
                    .PermissionsDictionary = Nothing
                End If
            End If
            If JobStatus IsNot Nothing Then
                If (StatusNeeded And StatusChangeFlags.JobStatus) <> 0 Then
                    .JobStatus = JobStatus.Clone
                Else
                    .JobStatus = Nothing
                End If
            End If
            If ObjectChange IsNot Nothing Then
                If (StatusNeeded And StatusChangeFlags.ObjectChange) <> 0 Then
                    .ObjectChange = ObjectChange.Clone
                Else
                    .ObjectChange = Nothing
                End If
            End If
            ' Follows the ObjectChange flag, so both object-change sections are kept or dropped
            ' together.
            If ObjectChangeList IsNot Nothing Then
                If (StatusNeeded And StatusChangeFlags.ObjectChange) <> 0 Then
                    .ObjectChangeList = New List(Of ObjectChange)
                    For Each OC In ObjectChangeList
                        .ObjectChangeList.Add(OC.Clone)
                    Next
                Else
                    .ObjectChangeList = Nothing
                End If
            End If
            If JobStatistics IsNot Nothing Then
                If (StatusNeeded And StatusChangeFlags.JobStatistics) <> 0 Then
                    .JobStatistics = JobStatistics.Clone
                Else
                    .JobStatistics = Nothing
                End If
            End If
            If JobStatisticsL IsNot Nothing Then
                If (StatusNeeded And StatusChangeFlags.JobStatisticsL) <> 0 Then
                    .JobStatisticsL = JobStatisticsL.Clone
                Else
                    .JobStatisticsL = Nothing
                End If
            End If
            If RelationStatistics IsNot Nothing Then
                If (StatusNeeded And StatusChangeFlags.RelationStatistics) <> 0 Then
                    .RelationStatistics = RelationStatistics.Clone
                Else
                    .RelationStatistics = Nothing
                End If
            End If
            If FileActionStatuses IsNot Nothing Then
                ' These tests read the copy's StatusChange rather than StatusNeeded. The two
                ' differ only in the Refresh bit, so the outcome is the same.
                If (.StatusChange And StatusChangeFlags.FileActionStatuses) <> 0 Then
                    ReDim .FileActionStatuses(UBound(FileActionStatuses))
                    For I As Integer = 0 To UBound(FileActionStatuses)
                        .FileActionStatuses(I) = FileActionStatuses(I).Clone
                    Next
                Else
                    .FileActionStatuses = Nothing
                End If
            End If
            If PendingActions IsNot Nothing Then
                If (.StatusChange And StatusChangeFlags.PendingActions) <> 0 Then
                    ReDim .PendingActions(UBound(PendingActions))
                    For I As Integer = 0 To UBound(PendingActions)
                        .PendingActions(I) = PendingActions(I).Clone
                    Next
                Else
                    .PendingActions = Nothing
                End If
            End If
            If QueuedForRetry IsNot Nothing Then
                If (.StatusChange And StatusChangeFlags.QueuedForRetry) <> 0 Then
                    ' The strings themselves are shared, but the array is new, so changing an
                    ' element in one array leaves the other unchanged.
                    ReDim .QueuedForRetry(UBound(QueuedForRetry))
                    For I As Integer = 0 To UBound(QueuedForRetry)
                        .QueuedForRetry(I) = QueuedForRetry(I)
                    Next
                Else
                    .QueuedForRetry = Nothing
                End If
            End If
            If LockStatuses IsNot Nothing Then
                If (.StatusChange And StatusChangeFlags.LockStatuses) <> 0 Then
                    ReDim .LockStatuses(UBound(LockStatuses))
                    For I As Integer = 0 To UBound(LockStatuses)
                        .LockStatuses(I) = LockStatuses(I).Clone
                    Next
                Else
                    .LockStatuses = Nothing
                End If
            End If
            ' Copied into new dictionaries so that adding or removing entries on either object
            ' doesn't affect the other.
            If RemoteToLocalScheduleId IsNot Nothing Then
                .RemoteToLocalScheduleId = New Dictionary(Of Guid, Integer)(RemoteToLocalScheduleId)
            End If
            If RemoteToLocalExecId IsNot Nothing Then
                .RemoteToLocalExecId = New Dictionary(Of Guid, Integer)(RemoteToLocalExecId)
            End If
        End With
        Return PubInfo
    End Function

    ''' <summary>
    ''' Moves what fits in BytesAvail from Me into a returned packet and removes the moved parts
    ''' from Me. If no lock table exists and all of Me fits, everything moves at once. Otherwise
    ''' sections are tried in a fixed priority order: remote maps, DBConnectInfo, permissions,
    ''' object changes, statistics, job status, locks, then file actions, pending actions and retry
    ''' queue. LockStatusSent is owned by the caller, records what the receiver was last sent, and
    ''' is updated here. AllLocks makes every unsent lock eligible.
    ''' </summary>
    Public Function MoveStatus(BytesAvail As Integer, LockStatusSent As Dictionary(Of Guid, LockStatus), AllLocks As Boolean) As PublisherInfo
        ' The shallow copy becomes the outgoing packet. Whatever it does not take stays on Me for
        ' a later call.
        Dim PubInfo As PublisherInfo = DirectCast(MemberwiseClone(), PublisherInfo)
        With PubInfo
            .LockStatusList = Nothing
            'Always keep at least one status
            If LockStatusList Is Nothing _
                    AndAlso ClassSize <= BytesAvail Then
                ' Everything fits and there is no lock table to diff, so the packet keeps every
                ' section reference that Me held, with all flags except LockStatuses.
                .StatusChange = .StatusChange And Not StatusChangeFlags.LockStatuses
                ' Me gives up all its sections and flags. It must not keep references that the
                ' packet now owns.
                StatusChange = StatusChangeFlags.None
                DBConnectInfo = Nothing
                FileActionStatuses = Nothing
                JobStatistics = Nothing
                JobStatisticsL = Nothing
                JobStatus = Nothing
                LockStatuses = Nothing
                ObjectChange = Nothing
                ObjectChangeList = Nothing
                PendingActions = Nothing
                PermissionsDictionary = Nothing
                QueuedForRetry = Nothing
                RelationStatistics = Nothing
                RemoteToLocalScheduleId = Nothing
                RemoteToLocalExecId = Nothing
            Else
                ' Partial move: the packet starts empty and gains each section only when that
                ' section fits.
                .StatusChange = StatusChangeFlags.None
                ' Basic costs nothing extra because it is covered by the base ClassSize charge, so
                ' it moves first and unconditionally.
                If (StatusChange And StatusChangeFlags.Basic) <> 0 Then
                    .StatusChange = StatusChangeFlags.Basic
                    StatusChange = StatusChange And Not StatusChangeFlags.Basic
                End If
                ' Clear every section on the packet so that its ClassSize below counts only the
                ' fixed fields and strings.
                .DBConnectInfo = Nothing
                .FileActionStatuses = Nothing
                .JobStatistics = Nothing
                .JobStatisticsL = Nothing
                .JobStatus = Nothing
                .LockStatuses = Nothing
                .ObjectChange = Nothing
                .ObjectChangeList = Nothing
                .PendingActions = Nothing
                .PermissionsDictionary = Nothing
                .QueuedForRetry = Nothing
                .RelationStatistics = Nothing
                .RemoteToLocalScheduleId = Nothing
                .RemoteToLocalExecId = Nothing

                ' Example: with a base size of 283 and a BytesAvail of 1000, 717 bytes remain for
                ' sections.
                BytesAvail -= PubInfo.ClassSize
                ' The remote maps move without a budget check, at 8 plus 20 per entry: three
                ' entries cost 68.
                If RemoteToLocalScheduleId IsNot Nothing Then
                    .RemoteToLocalScheduleId = New Dictionary(Of Guid, Integer)(RemoteToLocalScheduleId)
                    Me.RemoteToLocalScheduleId = Nothing
                    BytesAvail -= (8 + .RemoteToLocalScheduleId.Count * 20)
                End If
                If RemoteToLocalExecId IsNot Nothing Then
                    .RemoteToLocalExecId = New Dictionary(Of Guid, Integer)(RemoteToLocalExecId)
                    Me.RemoteToLocalExecId = Nothing
                    BytesAvail -= (8 + .RemoteToLocalExecId.Count * 20)
                End If

                ' Each whole section moves only when its size is strictly below the remaining
                ' budget. With 100 bytes left, a section of 100 stays on Me. The section is handed
                ' over by reference, not cloned.
                If DBConnectInfo IsNot Nothing Then
                    Dim Size As Integer = DBConnectInfo.ClassSize
                    If Size < BytesAvail Then
                        .DBConnectInfo = DBConnectInfo
                        .StatusChange = .StatusChange Or StatusChangeFlags.DBConnectInfo
                        DBConnectInfo = Nothing
                        If (StatusChange And StatusChangeFlags.DBConnectInfo) <> 0 Then
                            StatusChange = StatusChange And Not StatusChangeFlags.DBConnectInfo
                        End If
                        BytesAvail -= Size
                    End If
                End If

                ' 16 bytes for guid + 2 for NULL termination + average of 22 characters of string = 40 characters.
                If PermissionsDictionary IsNot Nothing Then
                    ' Example: 5 entries cost 200, so they move only if more than 200 bytes
                    ' remain.
                    Dim Size As Integer = PermissionsDictionary.Count * 40
                    If Size < BytesAvail Then
                        .PermissionsDictionary = PermissionsDictionary
                        .StatusChange = .StatusChange Or StatusChangeFlags.PermissionsDictionary
                        PermissionsDictionary = Nothing
                        StatusChange = StatusChange And Not StatusChangeFlags.PermissionsDictionary
                        BytesAvail = BytesAvail - Size
                    End If
                End If

                ' After moving ObjectChange, its flag on Me is cleared only if no list items are
                ' still waiting.
                If ObjectChange IsNot Nothing Then
                    Dim Size As Integer = ObjectChange.ClassSize
                    If Size < BytesAvail Then
                        .ObjectChange = ObjectChange
                        .StatusChange = .StatusChange Or StatusChangeFlags.ObjectChange
                        ObjectChange = Nothing
                        ' ObjectChangeList shares this flag, so it stays while list items remain.
                        If (StatusChange And StatusChangeFlags.ObjectChange) <> 0 AndAlso (ObjectChangeList Is Nothing OrElse ObjectChangeList.Count = 0) Then
                            StatusChange = StatusChange And Not StatusChangeFlags.ObjectChange
                        End If
                        BytesAvail -= Size
                    End If
                End If
                ' Items move in order until the first one that doesn't fit. Later items never jump
                ' ahead, so their order is kept across packets.
                If ObjectChangeList IsNot Nothing _
                        AndAlso ObjectChangeList.Count > 0 Then
                    .ObjectChangeList = New List(Of ObjectChange)
                    Dim LastLoaded As Integer = -1
                    For I As Integer = 0 To ObjectChangeList.Count - 1
                        ' Each item costs its ClassSize plus 8, and an exact fit is allowed.
                        ' Example: with 250 bytes and three items of 100, items 0 and 1 move,
                        ' leaving 50, and item 2 stops the loop.
                        Dim Size As Integer = ObjectChangeList(I).ClassSize + 8
                        If Size > BytesAvail Then
                            ' LastLoaded is the index of the first item that stays behind. If it
                            ' remains -1, every item moved.
                            LastLoaded = I
                            Exit For
                        End If
                        .ObjectChangeList.Add(ObjectChangeList(I))
                        .StatusChange = .StatusChange Or StatusChangeFlags.ObjectChange
                        BytesAvail -= Size
                    Next
                    ' Only when every item moved are Me's list and its ObjectChange flag cleared.
                    ' ObjectChange and ObjectChangeList share that one flag, so it also stays while
                    ' ObjectChange is still in Me.
                    If LastLoaded = -1 Then
                        Me.ObjectChangeList = Nothing
                        If (StatusChange And StatusChangeFlags.ObjectChange) <> 0 AndAlso ObjectChange Is Nothing Then
                            StatusChange = StatusChange And Not StatusChangeFlags.ObjectChange
                        End If
                    Else
                        ' Me keeps only the items from LastLoaded on. If item 0 didn't fit, the
                        ' packet holds an empty list and Me keeps every item.
                        Dim NewList As New List(Of ObjectChange)
                        For I As Integer = LastLoaded To ObjectChangeList.Count - 1
                            NewList.Add(ObjectChangeList(I))
                        Next
                        Me.ObjectChangeList = NewList
                    End If
                End If
                ' JobStatistics, JobStatisticsL, JobStatus and RelationStatistics each move whole
                ' under the same strict fit rule as DBConnectInfo, in this order.
                If JobStatistics IsNot Nothing Then
                    Dim Size As Integer = JobStatistics.ClassSize
                    If Size < BytesAvail Then
                        .JobStatistics = JobStatistics
                        .StatusChange = .StatusChange Or StatusChangeFlags.JobStatistics
                        JobStatistics = Nothing
                        If (StatusChange And StatusChangeFlags.JobStatistics) <> 0 Then
                            StatusChange = StatusChange And Not StatusChangeFlags.JobStatistics
                        End If
                        BytesAvail -= Size
                    End If
                End If
                If JobStatisticsL IsNot Nothing Then
                    Dim Size As Integer = JobStatisticsL.ClassSize
                    If Size < BytesAvail Then
                        .JobStatisticsL = JobStatisticsL
                        .StatusChange = .StatusChange Or StatusChangeFlags.JobStatisticsL
                        JobStatisticsL = Nothing
                        If (StatusChange And StatusChangeFlags.JobStatisticsL) <> 0 Then
                            StatusChange = StatusChange And Not StatusChangeFlags.JobStatisticsL
                        End If
                        BytesAvail -= Size
                    End If
                End If
                If JobStatus IsNot Nothing Then
                    Dim Size As Integer = JobStatus.ClassSize
                    If Size < BytesAvail Then
                        .JobStatus = JobStatus
                        .StatusChange = .StatusChange Or StatusChangeFlags.JobStatus
                        JobStatus = Nothing
                        If (StatusChange And StatusChangeFlags.JobStatus) <> 0 Then
                            StatusChange = StatusChange And Not StatusChangeFlags.JobStatus
                        End If
                        BytesAvail -= Size
                    End If
                End If
                If RelationStatistics IsNot Nothing Then
                    Dim Size As Integer = RelationStatistics.ClassSize
                    If Size < BytesAvail Then
                        .RelationStatistics = RelationStatistics
                        .StatusChange = .StatusChange Or StatusChangeFlags.RelationStatistics
                        RelationStatistics = Nothing
                        If (StatusChange And StatusChangeFlags.RelationStatistics) <> 0 Then
                            StatusChange = StatusChange And Not StatusChangeFlags.RelationStatistics
                        End If
                        BytesAvail -= Size
                    End If
                End If
                ' Locks are sent only while their flag is pending on Me. The rest of this block
                ' sends changes relative to what LockStatusSent says the receiver already has.
                If LockStatusList IsNot Nothing AndAlso (StatusChange And StatusChangeFlags.LockStatuses) <> 0 Then
                    Dim NewLockStatuses As New List(Of LockStatus)
                    'Add a blank to clear locks
                    If (StatusChange And StatusChangeFlags.Refresh) <> 0 Then
                        ' On Refresh the record of sent locks is wiped, and a blank entry with an
                        ' empty LockId is sent first. Every current lock then counts as unsent.
                        LockStatusSent.Clear()
                        Dim NewLockStatus As New LockStatus
                        NewLockStatus.LockId = Guid.Empty
                        NewLockStatuses.Add(NewLockStatus)
                        ' The blank entry is charged without a fit check.
                        BytesAvail -= (NewLockStatus.ClassSize + 8)
                    End If
                    ' OverFlow records that some lock change didn't fit. The LockStatuses flag
                    ' then stays on Me, and the next call picks up from the updated
                    ' LockStatusSent.
                    Dim OverFlow As Boolean = False

                    'Remove locks that are gone
                    For Ctr As Integer = LockStatusSent.Count - 1 To 0 Step -1
                        ' Walking from the last index down means removing an entry never shifts
                        ' the entries still to be visited.
                        Dim Lock As LockStatus = LockStatusSent.Values(Ctr)
                        If LockStatusList.ContainsKey(Lock.LockId) Then
                            Continue For
                        End If
                        ' A lock that was sent before but is no longer in LockStatusList is sent
                        ' again as an entry carrying only its LockId.
                        Dim NewLockStatus As New LockStatus
                        NewLockStatus.LockId = LockStatusSent.Values(Ctr).LockId
                        Dim Size As Integer = NewLockStatus.ClassSize + 8
                        If Size > BytesAvail Then
                            OverFlow = True
                            Exit For
                        End If
                        NewLockStatuses.Add(NewLockStatus)
                        BytesAvail -= Size
                        ' Dropped from the sent record only after its removal entry fits, so an
                        ' entry that didn't fit is retried on the next call.
                        LockStatusSent.Remove(Lock.LockId)
                    Next
                    ' Second pass over the live lock table. Locks the receiver already has are
                    ' resent only when they changed, and new locks are sent only if they qualify.
                    For Each NewLock As LockStatus In LockStatusList.Values
                        Dim OldLock As LockStatus = Nothing
                        If LockStatusSent.TryGetValue(NewLock.LockId, OldLock) Then
                            ' A later NextLockTestTime than in the copy last sent is what counts
                            ' as a change here. Any other difference does not trigger a resend.
                            If NewLock.NextLockTestTime > OldLock.NextLockTestTime Then
                                Dim Size As Integer = NewLock.ClassSize + 8
                                If Size > BytesAvail Then
                                    OverFlow = True
                                    Exit For
                                End If
                                ' A clone is sent and recorded, so later edits to the live lock
                                ' can't alter what LockStatusSent says was sent.
                                Dim ToSend As LockStatus = NewLock.Clone
                                NewLockStatuses.Add(ToSend)
                                BytesAvail -= Size
                                LockStatusSent(ToSend.LockId) = ToSend
                            End If
                        Else
                            ' A lock not yet sent goes out only if AllLocks is set, it has blocked
                            ' users, or it carries the MultipleLocks flag. Any other new lock is
                            ' skipped and not recorded.
                            If AllLocks _
                                OrElse NewLock.BlockedUsers IsNot Nothing AndAlso NewLock.BlockedUsers.Count <> 0 _
                                OrElse (NewLock.Flags And LockStatus.LockStatus_Flags.MultipleLocks) <> 0 Then
                                Dim Size As Integer = NewLock.ClassSize + 8
                                If Size > BytesAvail Then
                                    OverFlow = True
                                    Exit For
                                End If
                                Dim ToSend As LockStatus = NewLock.Clone
                                NewLockStatuses.Add(ToSend)
                                BytesAvail -= Size
                                LockStatusSent.Add(ToSend.LockId, ToSend)
                            End If
                        End If
                    Next
                    ' If no lock entries qualified, the packet's LockStatuses stays Nothing and
                    ' its flag stays clear.
                    If NewLockStatuses.Count > 0 Then
                        .StatusChange = .StatusChange Or StatusChangeFlags.LockStatuses
                        BytesAvail -= ClassSize
                        .LockStatuses = NewLockStatuses.ToArray
                    End If
                    ' Without overflow every change was sent, so the pending flag on Me can be
                    ' cleared.
                    If Not OverFlow Then
                        StatusChange = StatusChange And Not StatusChangeFlags.LockStatuses
                    End If
                End If

                ' The flag is set but no array exists, so an empty array is built. It costs 0 and
                ' still sends the change.
                If (StatusChange And StatusChangeFlags.FileActionStatuses) <> 0 AndAlso FileActionStatuses Is Nothing Then
                    ReDim FileActionStatuses(-1)
                End If
                ' Sized as 8 plus ClassSize per element and moved as one block. Example: three
                ' statuses of 52 cost 180, so at least 181 bytes must remain.
                If FileActionStatuses IsNot Nothing Then
                    Dim Size As Integer
                    For I As Integer = 0 To UBound(FileActionStatuses)
                        Size += FileActionStatuses(I).ClassSize + 8
                    Next
                    If Size < BytesAvail Then
                        .FileActionStatuses = FileActionStatuses
                        .StatusChange = .StatusChange Or StatusChangeFlags.FileActionStatuses
                        FileActionStatuses = Nothing
                        If (StatusChange And StatusChangeFlags.FileActionStatuses) <> 0 Then
                            StatusChange = StatusChange And Not StatusChangeFlags.FileActionStatuses
                        End If
                        BytesAvail -= Size
                    End If
                End If
                ' Same empty-array rule and whole-block move as FileActionStatuses.
                If (StatusChange And StatusChangeFlags.PendingActions) <> 0 AndAlso PendingActions Is Nothing Then
                    ReDim PendingActions(-1)
                End If
                If PendingActions IsNot Nothing Then
                    Dim Size As Integer
                    For I As Integer = 0 To UBound(PendingActions)
                        Size += PendingActions(I).ClassSize + 8
                    Next
                    If Size < BytesAvail Then
                        .PendingActions = PendingActions
                        .StatusChange = .StatusChange Or StatusChangeFlags.PendingActions
                        PendingActions = Nothing
                        If (StatusChange And StatusChangeFlags.PendingActions) <> 0 Then
                            StatusChange = StatusChange And Not StatusChangeFlags.PendingActions
                        End If
                        BytesAvail -= Size
                    End If
                End If
                ' Same empty-array rule as above, so an emptied retry queue is still sent.
                If (StatusChange And StatusChangeFlags.QueuedForRetry) <> 0 AndAlso QueuedForRetry Is Nothing Then
                    ReDim QueuedForRetry(-1)
                End If
                If QueuedForRetry IsNot Nothing Then
                    Dim conv As New UTF8Encoding
                    Dim Size As Integer
                    For I As Integer = 0 To UBound(QueuedForRetry)
                        ' Adding "" makes a Nothing entry count as empty. Each string costs 8 plus 2
                        ' plus its UTF-8 bytes, as in ClassSize, so "ab" and "é" cost 12 + 12 = 24.
                        Size += 8 + 2 + conv.GetByteCount(QueuedForRetry(I) + "")
                    Next
                    ' Strict fit, as for the other whole sections. If it doesn't fit, the whole
                    ' queue stays on Me.
                    If Size < BytesAvail Then
                        .QueuedForRetry = QueuedForRetry
                        .StatusChange = .StatusChange Or StatusChangeFlags.QueuedForRetry
                        QueuedForRetry = Nothing
                        If (StatusChange And StatusChangeFlags.QueuedForRetry) <> 0 Then
                            StatusChange = StatusChange And Not StatusChangeFlags.QueuedForRetry
                        End If
                        BytesAvail -= Size
                    End If
                End If

                ' Refresh has done its work for this call and is not carried forward on Me.
                StatusChange = StatusChange And Not StatusChangeFlags.Refresh
            End If
        End With
        Return PubInfo
    End Function

    ''' <summary>
    ''' Builds a multi-line diagnostic dump. A header of scalar fields comes first, then each
    ''' non-null section after a blank line. The local LockStatusList is included as well.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(2048)
        With sb
            .Append("PublisherInfo ")
            .AppendFormat("PublisherType={0}, PublisherDetailLevel={1}", PublisherType.ToString, PublisherDetailLevel.ToString)
            .Append(Environment.NewLine)
            .AppendFormat("    JobId={0}, ComServiceId={1}, JobDisplayId={2}", JobId.ToString, ComServiceId.ToString, JobDisplayId)
            .Append(Environment.NewLine)
            .AppendFormat("    ScheduleId={0}, DBGuid={1}", ScheduleId, DBGuid.ToString)
            .AppendFormat(", NumSystemUnresolvedAlerts={0:n0}", NumSystemUnresolvedAlerts)
            .Append(Environment.NewLine)
            .AppendFormat("    PublisherUserId={0}, PublisherMachine={1}", PublisherUserId, PublisherMachine)
            ' ClassSize is recomputed here and walks every section, so this costs as much as
            ' computing the size.
            .AppendFormat(", ClassSize={0:n0}, SendImmediately={1}", ClassSize, SendImmediately)
            .Append(Environment.NewLine)
            .AppendFormat("    ClientVersion=0x{0:x}", ClientVersion)
            .AppendFormat(", RequestId={0}", RequestId)

            ' Serialized size is added only when that trace switch is on, since computing it means
            ' serializing this object.
            If SharedHelper.TraceSerializedSizes Then
                .AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(Me))
            End If
            .Append(Environment.NewLine)

            .AppendFormat("    StatusChange={0}", StatusChange)
            .Append(Environment.NewLine)
            .AppendFormat("    Flags={0}, ViaServiceBus={1}, RuleSetId={2}", Flags.ToString, ViaServiceBus, RuleSetId)
            .AppendFormat(", JobKey={0}", JobKey)
            ' Len returns 0 for Nothing, so a null or empty value is left out of the dump.
            If Len(ScanSubFolder) > 0 Then
                .Append(Environment.NewLine)
                .AppendFormat("    ScanSubFolder={0}", ScanSubFolder)
            End If
            If Len(Messages) > 0 Then
                .Append(Environment.NewLine)
                .AppendFormat("    Messages={0}", Messages)
            End If
            If RemoteToLocalScheduleId IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append("RemoteToLocalScheduleId: ")
                .Append(DisplayDictionary(RemoteToLocalScheduleId, True))
            End If
            If RemoteToLocalExecId IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append("RemoteToLocalExecId: ")
                .Append(DisplayDictionary(RemoteToLocalExecId, True))
            End If
            If DBConnectInfo IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append(DBConnectInfo.ToString)
            End If
            If PermissionsDictionary IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append("PermissionsDictionary: ")
                .Append(DisplayDictionary(PermissionsDictionary, False))
            End If

            If JobStatus IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append(JobStatus.ToString)
            End If
            If ObjectChange IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append(ObjectChange.ToString)
            End If
            ' The count line is written before the first item, so an empty list prints nothing at
            ' all.
            If ObjectChangeList IsNot Nothing Then
                Dim First As Boolean = True
                For Each OC In ObjectChangeList
                    .Append(Environment.NewLine)
                    .Append(Environment.NewLine)
                    If First Then
                        First = False
                        .AppendFormat("ObjectChangeList.Count={0:n0}", ObjectChangeList.Count)
                        .Append(Environment.NewLine)
                    End If
                    .Append(OC.ToString)
                Next
            End If
            If JobStatistics IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append(JobStatistics.ToString)
            End If
            If JobStatisticsL IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append(JobStatisticsL.ToString)
            End If
            If RelationStatistics IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append("RelationStatistics ")
                .Append(RelationStatistics.ToString)
            End If
            If FileActionStatuses IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .AppendFormat("FileActionStatuses: ({0:n0} items)", FileActionStatuses.Count)
                Dim First As Boolean = True
                For Each FAS In FileActionStatuses
                    If Not First Then
                        .Append(Environment.NewLine)
                    Else
                        First = False
                    End If
                    .Append(Environment.NewLine)
                    .Append(FAS.ToString)
                Next
            End If
            If PendingActions IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .AppendFormat("PendingActions: ({0:n0} items)", PendingActions.Count)
                Dim First As Boolean = True
                For Each FAS In PendingActions
                    If Not First Then
                        .Append(Environment.NewLine)
                    Else
                        First = False
                    End If
                    .Append(Environment.NewLine)
                    .Append(FAS.ToString)
                Next
            End If
            If QueuedForRetry IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .AppendFormat("QueuedForRetry: ({0:n0} items)", QueuedForRetry.Count)
                For Each Str As String In QueuedForRetry
                    .Append(Environment.NewLine)
                    .Append(Str)
                Next
            End If
            If LockStatuses IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .AppendFormat("LockStatuses: ({0:n0} items)", LockStatuses.Count)
                Dim First As Boolean = True
                For Each LS In LockStatuses
                    If Not First Then
                        .Append(Environment.NewLine)
                    Else
                        First = False
                    End If
                    .Append(Environment.NewLine)
                    .Append(LS.ToString)
                Next
            End If
            ' LockStatusList is not a DataMember, so it shows only in the sender's dump, never in
            ' a received copy.
            If LockStatusList IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .AppendFormat("LockStatusList: ({0:n0} items)", LockStatusList.Count)
                Dim First As Boolean = True
                For Each LS In LockStatusList.Values
                    If Not First Then
                        .Append(Environment.NewLine)
                    Else
                        First = False
                    End If
                    .Append(Environment.NewLine)
                    .Append(LS.ToString)
                Next
            End If
        End With
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Byte estimate used by MoveStatus budgeting. It counts fixed fields, the five strings and
    ''' each present section, and the section formulas match the ones MoveStatus charges.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            ' The fixed part is 28 + 8 + 136 + 96 = 268 bytes.
            Dim Ret As Integer = 4 * 7
            Ret += 2 * 4

            Ret += 8 * 17
            Ret += 8 * 12

            Dim conv As New UTF8Encoding
            ' & treats Nothing as empty. Example: JobDisplayId "J1", PublisherUserId "ab" and
            ' PublisherMachine "M" with the rest Nothing give 5 bytes, so 268 + 15 = 283.
            Ret += 10 + conv.GetByteCount((JobDisplayId & PublisherUserId & PublisherMachine & ScanSubFolder & Messages) + "")

            ' Each remote map costs 8 plus 20 per entry, the same figure MoveStatus deducts.
            If RemoteToLocalScheduleId IsNot Nothing Then
                Ret += 8 + RemoteToLocalScheduleId.Count * 20
            End If
            If RemoteToLocalExecId IsNot Nothing Then
                Ret += 8 + RemoteToLocalExecId.Count * 20
            End If

            If DBConnectInfo IsNot Nothing Then
                Ret += DBConnectInfo.ClassSize
            End If
            If PermissionsDictionary IsNot Nothing Then
                Ret += PermissionsDictionary.Count * 40
            End If

            If JobStatus IsNot Nothing Then
                Ret += JobStatus.ClassSize
            End If
            If ObjectChange IsNot Nothing Then
                Ret += ObjectChange.ClassSize
            End If
            ' Lists and arrays cost 8 per element plus each element's own ClassSize.
            If ObjectChangeList IsNot Nothing Then
                Ret += 8 * ObjectChangeList.Count
                For Each OC In ObjectChangeList
                    Ret += OC.ClassSize
                Next
            End If
            If JobStatistics IsNot Nothing Then
                Ret += JobStatistics.ClassSize
            End If
            If JobStatisticsL IsNot Nothing Then
                Ret += JobStatisticsL.ClassSize
            End If

            If RelationStatistics IsNot Nothing Then
                Ret += RelationStatistics.ClassSize
            End If
            If FileActionStatuses IsNot Nothing Then
                Ret += 8 * FileActionStatuses.Count
                For Each File In FileActionStatuses
                    Ret += File.ClassSize
                Next
            End If
            If PendingActions IsNot Nothing Then
                Ret += 8 * PendingActions.Count
                For Each File In PendingActions
                    Ret += File.ClassSize
                Next
            End If
            If QueuedForRetry IsNot Nothing Then
                ' Each string costs 8 plus 2 plus its UTF-8 bytes, as MoveStatus charges it.
                Ret += 8 * QueuedForRetry.Length
                For I As Integer = 0 To UBound(QueuedForRetry)
                    Ret += 2 + conv.GetByteCount(QueuedForRetry(I) + "")
                Next
            End If
            ' LockStatuses is counted, but LockStatusList is not, because only LockStatuses is
            ' serialized.
            If LockStatuses IsNot Nothing Then
                Ret += 8 * LockStatuses.Count
                For Each LS In LockStatuses
                    Ret += LS.ClassSize
                Next
            End If
            Return Ret
        End Get
    End Property
    ''' <summary>
    ''' Deep copy of every section regardless of StatusChange, which carries over unchanged. Unlike
    ''' Clone(StatusNeeded), it also copies LockStatusList.
    ''' </summary>
    Public Function Clone() As PublisherInfo
        Dim PubInfo As PublisherInfo = DirectCast(MemberwiseClone(), PublisherInfo)
        With PubInfo
            ' The copy gets its own RequestId, as in Clone(StatusNeeded).
            .RequestId = Guid.NewGuid
            .LockStatusList = Nothing
            If DBConnectInfo IsNot Nothing Then
                .DBConnectInfo = DBConnectInfo.Clone
            End If
            If PermissionsDictionary IsNot Nothing Then
                .PermissionsDictionary = New Dictionary(Of String, MELRADEXStdEnumLib.MELRADEXEnums.PermissionGrantedFlags)(PermissionsDictionary)
            End If
            If JobStatus IsNot Nothing Then
                .JobStatus = JobStatus.Clone
            End If
            If ObjectChange IsNot Nothing Then
                .ObjectChange = ObjectChange.Clone
            End If
            If ObjectChangeList IsNot Nothing Then
                .ObjectChangeList = New List(Of ObjectChange)(ObjectChangeList.Count)
                For Each OC In ObjectChangeList
                    .ObjectChangeList.Add(OC.Clone)
                Next
            End If
            If JobStatistics IsNot Nothing Then
                .JobStatistics = JobStatistics.Clone
            End If
            If RelationStatistics IsNot Nothing Then
                .RelationStatistics = RelationStatistics.Clone
            End If
            If FileActionStatuses IsNot Nothing Then
                ReDim .FileActionStatuses(UBound(FileActionStatuses))
                For I As Integer = 0 To UBound(FileActionStatuses)
                    .FileActionStatuses(I) = FileActionStatuses(I).Clone
                Next
            End If
            If PendingActions IsNot Nothing Then
                ReDim .PendingActions(UBound(PendingActions))
                For I As Integer = 0 To UBound(PendingActions)
                    .PendingActions(I) = PendingActions(I).Clone
                Next
            End If
            If QueuedForRetry IsNot Nothing Then
                ReDim .QueuedForRetry(UBound(QueuedForRetry))
                For I As Integer = 0 To UBound(QueuedForRetry)
                    .QueuedForRetry(I) = QueuedForRetry(I)
                Next
            End If
            If LockStatuses IsNot Nothing Then
                ReDim .LockStatuses(UBound(LockStatuses))
                For I As Integer = 0 To UBound(LockStatuses)
                    .LockStatuses(I) = LockStatuses(I).Clone
                Next
            End If
            If JobStatisticsL IsNot Nothing Then
                .JobStatisticsL = JobStatisticsL.Clone
            End If
            If LockStatusList IsNot Nothing Then
                ' A new dictionary with the same LockStatus objects, so adding or removing locks
                ' is independent but edits to a shared lock are seen by both.
                .LockStatusList = New Dictionary(Of Guid, LockStatus)(LockStatusList)
            End If
            If RemoteToLocalScheduleId IsNot Nothing Then
                .RemoteToLocalScheduleId = New Dictionary(Of Guid, Integer)(RemoteToLocalScheduleId)
            End If
            If RemoteToLocalExecId IsNot Nothing Then
                .RemoteToLocalExecId = New Dictionary(Of Guid, Integer)(RemoteToLocalExecId)
            End If
        End With
        Return PubInfo
    End Function
    ''' <summary>
    ''' Live lock table keyed by LockId, local only. MoveStatus diffs it against LockStatusSent to
    ''' build LockStatuses, and a non-null table prevents the send-everything path.
    ''' </summary>
    Public Property LockStatusList As Dictionary(Of Guid, LockStatus)

End Class
