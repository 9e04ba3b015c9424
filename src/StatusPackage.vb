' Carries one publisher's status report, either for a job or, when the GroupStatus flag is set,
' for a group, as a serializable data contract, and renders it as a detailed or a summary text
' dump. ClassSize estimates the serialized byte size and caches it in _ClassSize; zero marks the
' cache stale, so any code that changes the contents must reset it. MoveStatus relies on that
' estimate to split a package into a shallow copy that fits a byte budget and a remainder left in
' the original. Each part that moves takes its StatusChange bit along, so the remainder's bits and
' ChangesPending show what is still owed to the receiver.
Imports System.Text
Imports MELRADEXStdBaseLib
Imports MELRADEXStdBaseLib.MELRADEXBase
Imports System.Runtime.Serialization

''' <summary>
''' Only members marked DataMember are serialized, in their Order values; ChangesPending,
''' LastChangeDate, PublisherDetailLevel and LockStatusList stay local to the process that holds the
''' object.
''' </summary>
<DataContractAttribute()> Public Class StatusPackage

    Public Sub New()
        ' LastChangeDate starts at the library's DBDateZero rather than the DateTime default.
        Me.LastChangeDate = DBDateZero
    End Sub

    ''' <summary>
    ''' Values are distinct powers of two so several can be combined in the Flags property and
    ''' tested with And.
    ''' </summary>
    <[Flags]()> Public Enum StatusPkg_Flags As Integer
        None = 0
        JobUsesLocking = 1
        LockingErrors = 2
        SyncEndpointClient = 4
        SQLProtectJob = 8
        MFTRuleSet = 16
        PromptForStartComment = 32
        PromptForStopComment = 64
        ForLogReceiver = 128
        GroupStatus = 256               'This object represents status for a Group-level publisher (most of the job-level info will be empty)
        InMFTScheduledGroup = 512       'MFT Jobid that is a member of a scheduled group
    End Enum

    ''' <summary>
    ''' Order values fix the wire order and are not contiguous (22, 31, 32, 34), so a new member
    ''' needs an unused Order value.
    ''' </summary>
    <DataMember(Order:=1)> Public Property PublisherType() As MELRADEXBase.MELRADEXProgramIds
    <DataMember(Order:=2)> Public Property PublisherMachine() As String
    <DataMember(Order:=3)> Public Property JobId() As Guid
    <DataMember(Order:=4)> Public Property DBGuid() As Guid
    <DataMember(Order:=5)> Public Property ScheduleId() As Integer

    <DataMember(Order:=6)> Public Property DBConnectInfo() As DBConnectInfo
    <DataMember(Order:=7)> Public Property JobStatus() As JobStatus
    <DataMember(Order:=8)> Public Property JobStatistics() As JobStatistics
    <DataMember(Order:=9)> Public Property RelationStatistics() As JobStatistics
    <DataMember(Order:=10)> Public Property FileActionStatuses() As FileActionStatus()
    <DataMember(Order:=11)> Public Property PendingActions() As FileActionStatus()
    <DataMember(Order:=12)> Public Property QueuedForRetry() As String()
    <DataMember(Order:=13)> Public Property LockStatuses() As LockStatus()
    <DataMember(Order:=14)> Public Property ScanSubFolder() As String
    <DataMember(Order:=15)> Public Property Messages() As String
    ''' <summary>
    ''' Bits name the parts of the package being reported; MoveStatus moves each bit with its data,
    ''' so a bit left on the original marks a part still to be sent.
    ''' </summary>
    <DataMember(Order:=16)> Public Property StatusChange() As PublisherInfo.StatusChangeFlags
    <DataMember(Order:=17)> Public Property Flags() As StatusPkg_Flags
    <DataMember(Order:=18)> Public Property ClientMachines() As List(Of String)
    <DataMember(Order:=19)> Public Property RuleSetId() As Guid
    <DataMember(Order:=20)> Public Property JobStatisticsL() As JobStatistics
    <DataMember(Order:=21)> Public Property JobKey() As Guid
    <DataMember(Order:=22)> Public Property NumSystemAlerts() As Integer
    ''' <summary>
    ''' The serialized size counts 8 bytes per entry on top of each entry's ClassSize, and
    ''' MoveStatus uses the same per-entry cost.
    ''' </summary>
    <DataMember(Order:=31)> Public Property ObjectChangeList() As List(Of ObjectChange)
    <DataMember(Order:=32)> Public Property RequestId() As Guid
    <DataMember(Order:=34)> Public Property NumSystemUnresolvedAlerts() As Integer
    ''' <summary>
    ''' Not serialized; MoveStatus sets it to Nothing on the moved copy and leaves it on the
    ''' original.
    ''' </summary>
    Public Property LockStatusList() As Dictionary(Of Guid, LockStatus)

    ''' <summary>
    ''' MoveStatus sets this True on the original when parts could not fit the budget, and False
    ''' when everything moved.
    ''' </summary>
    Public Property ChangesPending() As Boolean
    Public Property LastChangeDate() As DateTime
    Public Property PublisherDetailLevel() As SubscribeRequest.StatusDetailFlags

    Public Overrides Function ToString() As String
        ' Detailed multi-line dump: header fields first, then each non-null sub-object or list,
        ' each block preceded by a blank line.
        Dim s As New StringBuilder(2048)
        With s
            .Append("StatusPackage ")
            .AppendFormat("PublisherType={0}, JobId={1}, PublisherDetailLevel={2}", PublisherType.ToString, JobId.ToString, PublisherDetailLevel.ToString)
            .AppendFormat(", RequestId={0}", RequestId)
            .Append(vbCrLf)
            .AppendFormat("    ScheduleId={0}", ScheduleId)
            .AppendFormat(", RuleSetId={0}", RuleSetId)
            .AppendFormat(", DBGuid={0}", DBGuid)
            .AppendFormat(", JobKey={0}", JobKey)
            .Append(vbCrLf)
            .AppendFormat("    PublisherMachine={0}, LastChangeDate={1:yyyy-MM-dd HH:mm:ss}", PublisherMachine, LastChangeDate)
            .AppendFormat(", ChangesPending={0}", ChangesPending)
            ' Reading ClassSize here computes and caches the estimate if the cache is stale.
            .AppendFormat(", ClassSize={0:n0}", ClassSize)
            ' The actual serialized size is added only when SharedHelper.TraceSerializedSizes is
            ' set.
            If SharedHelper.TraceSerializedSizes Then .AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(Me))
            .Append(vbCrLf)
            .AppendFormat("    StatusChange={0}, Flags={1}", StatusChange.ToString, Flags.ToString)
            .AppendFormat(", NumSystemAlerts={0:n0}", NumSystemAlerts)
            .AppendFormat(", NumSystemUnresolvedAlerts={0:n0}", NumSystemUnresolvedAlerts)

            If ClientMachines IsNot Nothing Then
                .Append(vbCrLf)
                .Append("    ClientMachines=")
                For Each clientMachine In ClientMachines
                    .Append(clientMachine)
                    .Append(",")
                Next
                ' Drops the comma appended after the last machine name.
                .Remove(.Length - 1, 1)
            End If


            ' Len returns 0 for a Nothing string, so unset and empty values are both skipped.
            If Len(ScanSubFolder) > 0 Then
                .Append(vbCrLf)
                .AppendFormat("    ScanSubFolder={0}", ScanSubFolder)
            End If

            If Len(Messages) > 0 Then
                .Append(vbCrLf)
                .AppendFormat("    Messages={0}", Messages)
            End If

            If Me.DBConnectInfo IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .Append(Me.DBConnectInfo.ToString)
            End If
            If Me.JobStatus IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .Append(Me.JobStatus.ToString)
            End If
            If Me.JobStatistics IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .Append(Me.JobStatistics.ToString)
            End If
            If Me.JobStatisticsL IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .Append(Me.JobStatisticsL.ToString)
            End If
            If RelationStatistics IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .Append("RelationStatistics ")
                .Append(RelationStatistics.ToString)
            End If
            If FileActionStatuses IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .AppendFormat("FileActionStatuses: ({0:n0} items)", FileActionStatuses.Count)
                ' AddSep suppresses the extra blank line before the first item, so items end up
                ' separated by one blank line each.
                Dim AddSep As Boolean = True
                For Each fas As FileActionStatus In FileActionStatuses
                    If Not AddSep Then
                        .Append(vbCrLf)
                    Else
                        AddSep = False
                    End If
                    .Append(vbCrLf)
                    .Append(fas.ToString)
                Next

            End If
            If PendingActions IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .AppendFormat("PendingActions: ({0:n0} items)", PendingActions.Count)
                Dim AddSep As Boolean = True
                For Each fas As FileActionStatus In PendingActions
                    If Not AddSep Then
                        .Append(vbCrLf)
                    Else
                        AddSep = False
                    End If
                    .Append(vbCrLf)
                    .Append(fas.ToString)
                Next
            End If
            If QueuedForRetry IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .AppendFormat("QueuedForRetry: ({0:n0} items)", QueuedForRetry.Count)
                ' Retry entries are plain strings, one per line, with no blank line between them.
                For Each queued As String In QueuedForRetry
                    .Append(vbCrLf)
                    .Append(queued)
                Next
            End If
            If LockStatuses IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .AppendFormat("LockStatuses: ({0:n0} items)", LockStatuses.Count)
                Dim AddSep As Boolean = True
                For Each la As LockStatus In LockStatuses
                    If Not AddSep Then
                        .Append(vbCrLf)
                    Else
                        AddSep = False
                    End If
                    .Append(vbCrLf)
                    .Append(la.ToString)
                Next
            End If
            If LockStatusList IsNot Nothing Then
                .Append(vbCrLf)
                .Append(vbCrLf)
                .AppendFormat("LockStatusList: ({0:n0} items)", LockStatusList.Count())
                Dim AddSep As Boolean = True
                ' Only the dictionary values are printed; the Guid keys are not shown.
                For Each lock As LockStatus In LockStatusList.Values
                    If Not AddSep Then
                        .Append(vbCrLf)
                    Else
                        AddSep = False
                    End If
                    .Append(vbCrLf)
                    .Append(lock.ToString)
                Next
            End If

            If ObjectChangeList IsNot Nothing Then
                ' The count header is written inside the loop on the first pass, so an empty list
                ' produces no output at all.
                Dim First As Boolean = True
                For Each info In ObjectChangeList
                    .Append(vbCrLf)
                    .Append(vbCrLf)
                    If First Then
                        First = False
                        .AppendFormat("ObjectChangeList.Count={0:n0}", ObjectChangeList.Count)
                        .Append(vbCrLf)
                    End If

                    .Append(info.ToString)
                Next
            End If
            Return s.ToString

        End With
    End Function

    ''' <summary>
    ''' Same header lines as ToString, but the sub-objects are only named in a comma-separated
    ''' "Classes present" list instead of being dumped.
    ''' </summary>
    Public Function StatusPackageSummary() As String
        Dim s As New StringBuilder(2048)
        With s
            .Append("StatusPackageSummary ")
            .AppendFormat("PublisherType={0}, JobId={1}, PublisherDetailLevel={2}", PublisherType.ToString, JobId.ToString, PublisherDetailLevel.ToString)
            .AppendFormat(", RequestId={0}", RequestId)
            .Append(vbCrLf)
            .AppendFormat("    ScheduleId={0}", ScheduleId)
            .AppendFormat(", RuleSetId={0}", RuleSetId)
            .AppendFormat(", DBGuid={0}", DBGuid)
            .AppendFormat(", JobKey={0}", JobKey)
            .Append(vbCrLf)
            .AppendFormat("    PublisherMachine={0}, LastChangeDate={1:yyyy-MM-dd HH:mm:ss}", PublisherMachine, LastChangeDate)
            .AppendFormat(", ChangesPending={0}", ChangesPending)
            .Append(vbCrLf)
            .AppendFormat("    StatusChange={0}, Flags={1}", StatusChange.ToString, Flags.ToString)
            .AppendFormat(", NumSystemAlerts={0:n0}", NumSystemAlerts)
            .AppendFormat(", NumSystemUnresolvedAlerts={0:n0}", NumSystemUnresolvedAlerts)
            If ClientMachines IsNot Nothing Then
                .Append(vbCrLf)
                .Append("    ClientMachines=")
                For Each clientMachine In ClientMachines
                    .Append(clientMachine)
                    .Append(",")
                Next
                .Remove(.Length - 1, 1)
            End If


            If Len(ScanSubFolder) > 0 Then
                .Append(vbCrLf)
                .AppendFormat("    ScanSubFolder={0}", ScanSubFolder)
            End If

            If Len(Messages) > 0 Then
                .Append(vbCrLf)
                .AppendFormat("    Messages={0}", Messages)
            End If

            .Append(vbCrLf)
            .Append("    Classes present: ")
            If Me.DBConnectInfo IsNot Nothing Then
                .Append("DBConnectInfo, ")
            End If
            If Me.JobStatus IsNot Nothing Then
                .Append("JobStatus, ")
            End If
            If Me.JobStatistics IsNot Nothing Then
                .Append("JobStatistics, ")
            End If
            If Me.JobStatisticsL IsNot Nothing Then
                .Append("JobStatisticsL, ")
            End If
            If RelationStatistics IsNot Nothing Then
                .Append("RelationStatistics, ")
            End If
            If FileActionStatuses IsNot Nothing Then
                .Append("FileActionStatuses, ")
            End If
            If PendingActions IsNot Nothing Then
                .Append("PendingActions, ")
            End If

            If QueuedForRetry IsNot Nothing Then
                .Append("QueuedForRetry, ")
            End If
            If LockStatuses IsNot Nothing Then
                .Append("LockStatuses, ")
            End If
            If LockStatusList IsNot Nothing Then
                .Append("LockStatusList, ")
            End If
            If ObjectChangeList IsNot Nothing Then
                .Append("ObjectChangeList, ")
            End If
            ' Removes the trailing ", " left by the last name appended.
            .Length -= 2

            Return s.ToString

        End With
    End Function

    ''' <summary>
    ''' Moves the information out of this object into a new StatusPackage.
    ''' </summary>
    ''' <param name="BytesAvail"></param>
    ''' <returns>New StatusPackage with moved information </returns>
    Public Function MoveStatus(BytesAvail As Integer) As StatusPackage
        ' MemberwiseClone is shallow, so Moved shares every array, list and sub-object with Me;
        ' the code below therefore detaches parts by assigning Nothing or new arrays to
        ' references, never by clearing a shared collection in place, which would empty both
        ' packages.
        Dim Moved As StatusPackage = DirectCast(Me.MemberwiseClone, StatusPackage)
        ' The clone copied Me's cached size, so it is cleared to force Moved to recompute.
        Moved._ClassSize = 0
        With Moved
            .ChangesPending = False
            .LockStatusList = Nothing
        End With
        ' Me's cache is cleared so the comparison below measures the current contents.
        _ClassSize = 0          'This will force a recalculation a next request for Classsize

        'Determine item sizes & accumulate all available info into the Moved package (and subtract it from original package. 
        '   We have to do the accumulation on the size within our size estimates vs. the remaining available bytes.
        If Me.ClassSize <= BytesAvail Then
            'ALL information fits--return everything within our SubscribeEntry, and make our remains empty
            Me.ChangesPending = False
            ' Me keeps only its identity fields (publisher, job and ids); all payload now travels
            ' in Moved, and the StatusChange bits become zero.
            Me.StatusChange = Nothing
            Me.DBConnectInfo = Nothing
            Me.FileActionStatuses = Nothing
            Me.JobStatistics = Nothing
            Me.JobStatisticsL = Nothing
            Me.JobStatus = Nothing
            Me.LockStatuses = Nothing
            Me.PendingActions = Nothing
            Me.QueuedForRetry = Nothing
            Me.RelationStatistics = Nothing
            Me.ClientMachines = Nothing
            Me.ObjectChangeList = Nothing
            _ClassSize = 0
        Else
            'Not all information can be returned--Transfer as much as possible, considering next-larger defined class first, but 
            'waiting to class lists of variable lengths (LockStatus, ObjectChange) last since these can transfer a partial list. 
            Me.ChangesPending = True
            ' Moved is stripped to its header and refilled part by part, each part costing its
            ' ClassSize estimate against BytesAvail. A part that does not fit is skipped but later
            ' smaller ones are still tried.
            With Moved
                Dim Tiny As Integer
                ' Moved starts with no change bits; Basic is the only bit moved together with the
                ' header, and it is always moved when Me has it.
                .StatusChange = Nothing
                If (StatusChange And PublisherInfo.StatusChangeFlags.Basic) <> 0 Then
                    .StatusChange = PublisherInfo.StatusChangeFlags.Basic
                    Me.StatusChange = Me.StatusChange And Not PublisherInfo.StatusChangeFlags.Basic
                End If
                .DBConnectInfo = Nothing
                .FileActionStatuses = Nothing
                .JobStatistics = Nothing
                .JobStatisticsL = Nothing
                .JobStatus = Nothing
                .LockStatuses = Nothing
                .PendingActions = Nothing
                .QueuedForRetry = Nothing
                .RelationStatistics = Nothing
                .ClientMachines = Nothing
                .ObjectChangeList = Nothing
                Moved._ClassSize = 0
                ' Charges the header-only size of Moved against the budget before any payload is
                ' considered.
                BytesAvail -= Moved.ClassSize
                _ClassSize = 0

                'Transfer the "small items"
                If (StatusChange And PublisherInfo.StatusChangeFlags.ClientMachines) <> 0 Then
                    If Me.ClientMachines Is Nothing Then Me.ClientMachines = New List(Of String)
                End If
                If Me.ClientMachines IsNot Nothing Then
                    Dim utf As New UTF8Encoding
                    For Each machine In Me.ClientMachines
                        ' Cost per name is a 2-byte length plus its UTF-8 bytes, the same as in
                        ' ClassSize; for example "SRV01" costs 2 + 5 = 7.
                        Tiny += 2 + utf.GetByteCount(If(machine, ""))
                    Next
                    ' Comparisons are strict here and for the single objects below, so a part
                    ' exactly equal to the remaining budget is not moved.
                    If Tiny < BytesAvail Then
                        .ClientMachines = Me.ClientMachines
                        .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.ClientMachines
                        Me.ClientMachines = Nothing
                        Me.StatusChange = Me.StatusChange And Not PublisherInfo.StatusChangeFlags.ClientMachines
                        BytesAvail -= Tiny
                    End If
                End If

                Dim ItemSize As Integer
                ' DBConnectInfo, JobStatistics, JobStatisticsL, JobStatus and RelationStatistics
                ' are each moved whole or not at all, in this order.
                If Me.DBConnectInfo IsNot Nothing Then
                    ItemSize = Me.DBConnectInfo.ClassSize
                    If ItemSize < BytesAvail Then
                        .DBConnectInfo = Me.DBConnectInfo
                        .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.DBConnectInfo
                        Me.DBConnectInfo = Nothing
                        Me.StatusChange = Me.StatusChange And Not PublisherInfo.StatusChangeFlags.DBConnectInfo
                        BytesAvail -= ItemSize
                    End If
                End If
                If Me.JobStatistics IsNot Nothing Then
                    ItemSize = Me.JobStatistics.ClassSize
                    If ItemSize < BytesAvail Then
                        .JobStatistics = Me.JobStatistics
                        .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.JobStatistics
                        Me.JobStatistics = Nothing
                        Me.StatusChange = Me.StatusChange And Not PublisherInfo.StatusChangeFlags.JobStatistics
                        BytesAvail -= ItemSize
                    End If
                End If
                If Me.JobStatisticsL IsNot Nothing Then
                    ItemSize = Me.JobStatisticsL.ClassSize
                    If ItemSize < BytesAvail Then
                        .JobStatisticsL = Me.JobStatisticsL
                        .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.JobStatisticsL
                        Me.JobStatisticsL = Nothing
                        Me.StatusChange = Me.StatusChange And Not PublisherInfo.StatusChangeFlags.JobStatisticsL
                        BytesAvail -= ItemSize
                    End If
                End If
                If Me.JobStatus IsNot Nothing Then
                    ItemSize = Me.JobStatus.ClassSize
                    If ItemSize < BytesAvail Then
                        .JobStatus = Me.JobStatus
                        .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.JobStatus
                        Me.JobStatus = Nothing
                        Me.StatusChange = Me.StatusChange And Not PublisherInfo.StatusChangeFlags.JobStatus
                        BytesAvail -= ItemSize
                    End If
                End If
                If Me.RelationStatistics IsNot Nothing Then
                    ItemSize = Me.RelationStatistics.ClassSize
                    If ItemSize < BytesAvail Then
                        .RelationStatistics = Me.RelationStatistics
                        .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.RelationStatistics
                        Me.RelationStatistics = Nothing
                        Me.StatusChange = Me.StatusChange And Not PublisherInfo.StatusChangeFlags.RelationStatistics
                        BytesAvail -= ItemSize
                    End If
                End If

                ' As with ClientMachines, a set bit with no array becomes an empty array so that
                ' an empty lock list can be reported.
                If (StatusChange And PublisherInfo.StatusChangeFlags.LockStatuses) <> 0 AndAlso Me.LockStatuses Is Nothing Then
                    Me.LockStatuses = New LockStatus() {}
                End If
                If Me.LockStatuses IsNot Nothing Then
                    ' Accepts the longest prefix whose running total stays within BytesAvail (here
                    ' equality is allowed); for example with 250 bytes left and three locks of 100
                    ' each, two are accepted for 200 bytes and one remains.
                    ItemSize = 0   'Turn into a counter for the total accepted size
                    Dim NumAccepted As Integer = 0
                    ' UBound of an empty array is -1, so the loop body does not run and
                    ' NumAccepted stays 0.
                    For i As Integer = 0 To UBound(Me.LockStatuses)
                        If ItemSize + Me.LockStatuses(i).ClassSize > BytesAvail Then Exit For
                        ItemSize += Me.LockStatuses(i).ClassSize
                        NumAccepted += 1
                    Next
                    ' On a partial transfer Me keeps the LockStatuses bit, so the remaining locks
                    ' stay pending for a later call.
                    If NumAccepted > 0 Then
                        'Transfer items we were able to accumulate
                        .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.LockStatuses
                        BytesAvail -= ItemSize
                        If NumAccepted = Me.LockStatuses.Count Then
                            'We are transferring out all of the locations
                            .LockStatuses = Me.LockStatuses
                            Me.LockStatuses = Nothing
                            Me.StatusChange = Me.StatusChange And Not PublisherInfo.StatusChangeFlags.LockStatuses
                        Else
                            'Copy first part to MovedFrom
                            ReDim .LockStatuses(NumAccepted - 1)   'Define new array to full size
                            Array.Copy(Me.LockStatuses, .LockStatuses, NumAccepted)

                            Dim remaining As New List(Of LockStatus)
                            For index = NumAccepted To Me.LockStatuses.Count - 1
                                remaining.Add(Me.LockStatuses(index))
                            Next
                            Me.LockStatuses = remaining.ToArray


                        End If
                    ElseIf Me.LockStatuses.Count = 0 Then
                        'Reporting that we have none
                        .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.LockStatuses
                        Me.LockStatuses = Nothing
                        Me.StatusChange = Me.StatusChange And Not PublisherInfo.StatusChangeFlags.LockStatuses
                    End If
                End If

                If (StatusChange And PublisherInfo.StatusChangeFlags.FileActionStatuses) <> 0 AndAlso Me.FileActionStatuses Is Nothing Then
                    Me.FileActionStatuses = New FileActionStatus() {}
                End If
                ' File action statuses are all-or-nothing because the whole list's size must fit;
                ' an empty array has size 0 and moves whenever any budget remains.
                If Me.FileActionStatuses IsNot Nothing Then
                    Dim FullSize As Integer = 0
                    For i As Integer = 0 To UBound(Me.FileActionStatuses)
                        FullSize += Me.FileActionStatuses(i).ClassSize
                    Next
                    If FullSize < BytesAvail Then
                        .FileActionStatuses = Me.FileActionStatuses
                        .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.FileActionStatuses
                        Me.FileActionStatuses = Nothing
                        Me.StatusChange = Me.StatusChange And Not PublisherInfo.StatusChangeFlags.FileActionStatuses
                        BytesAvail -= FullSize
                    End If
                End If

                If (StatusChange And PublisherInfo.StatusChangeFlags.PendingActions) <> 0 AndAlso Me.PendingActions Is Nothing Then
                    Me.PendingActions = New FileActionStatus() {}
                End If
                ' Pending actions follow the same all-or-nothing rule as FileActionStatuses.
                If Me.PendingActions IsNot Nothing Then
                    Dim FullSize As Integer = 0
                    For i As Integer = 0 To UBound(Me.PendingActions)
                        FullSize += Me.PendingActions(i).ClassSize
                    Next
                    If FullSize < BytesAvail Then
                        .PendingActions = Me.PendingActions
                        .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.PendingActions
                        Me.PendingActions = Nothing
                        Me.StatusChange = Me.StatusChange And Not PublisherInfo.StatusChangeFlags.PendingActions
                        BytesAvail -= FullSize
                    End If
                End If

                If (StatusChange And PublisherInfo.StatusChangeFlags.QueuedForRetry) <> 0 AndAlso Me.QueuedForRetry Is Nothing Then
                    Me.QueuedForRetry = New String() {}
                End If
                If Me.QueuedForRetry IsNot Nothing Then
                    Dim utf As New UTF8Encoding
                    ' Cost is 8 bytes per entry plus a 2-byte length and the UTF-8 bytes of each
                    ' string, the same as in ClassSize; for example "a.txt" and "b" cost 16 + 7 +
                    ' 3 = 26.
                    Dim FullSize As Integer = 8 * Me.QueuedForRetry.Length
                    For i As Integer = 0 To UBound(Me.QueuedForRetry)
                        FullSize += 2 + utf.GetByteCount(If(Me.QueuedForRetry(i), ""))
                    Next
                    If FullSize < BytesAvail Then
                        .QueuedForRetry = Me.QueuedForRetry
                        .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.QueuedForRetry
                        Me.QueuedForRetry = Nothing
                        Me.StatusChange = Me.StatusChange And Not PublisherInfo.StatusChangeFlags.QueuedForRetry
                        BytesAvail -= FullSize
                    End If
                End If


                ' Object changes are moved one at a time in list order and stop at the first one
                ' that does not fit, so their order is preserved across the split. Unlike the
                ' arrays above, an empty or missing list is not reported.
                If (Me.ObjectChangeList IsNot Nothing) AndAlso (Me.ObjectChangeList.Count > 0) Then
                    .ObjectChangeList = New List(Of ObjectChange)
                    Dim FirstNotSent As Integer = -1
                    For index = 0 To Me.ObjectChangeList.Count - 1
                        ' The extra 8 bytes per entry match the per-entry count allowance in
                        ' ClassSize.
                        Dim ChangeSize As Integer = Me.ObjectChangeList(index).ClassSize + 8
                        If ChangeSize > BytesAvail Then
                            FirstNotSent = index
                            Exit For
                        End If
                        .ObjectChangeList.Add(Me.ObjectChangeList(index))
                        .StatusChange = .StatusChange Or PublisherInfo.StatusChangeFlags.ObjectChange
                        BytesAvail -= ChangeSize
                    Next
                    ' When even the first change does not fit, FirstNotSent is 0, Moved is left
                    ' with an empty list, and all changes stay with Me.
                    If FirstNotSent = -1 Then
                        'All were moved
                        Me.ObjectChangeList = Nothing
                        Me.StatusChange = Me.StatusChange And Not PublisherInfo.StatusChangeFlags.ObjectChange
                    Else
                        'Not all were sent--transfer back the remaining items
                        Dim NewList As New List(Of ObjectChange)
                        ' The unsent tail goes into a new list for Me, because Moved's list is
                        ' separate but the original list object is still shared with the clone.
                        For i = FirstNotSent To Me.ObjectChangeList.Count - 1
                            NewList.Add(Me.ObjectChangeList(i))
                        Next
                        Me.ObjectChangeList = NewList
                    End If
                End If
                ' Moved's size was cached above with the header alone, so it is recomputed from
                ' what it now holds.
                ._ClassSize = 0

            End With
        End If
        ' Moved holds the parts to send now; Me keeps whatever did not fit, and ChangesPending
        ' tells the caller whether another call is needed.
        Return Moved
    End Function

    ''' <summary>
    ''' Returns the size of this class when serialized (which is a good guess at the
    ''' unserialized size for comparing the size).
    ''' </summary>
    Public ReadOnly Property ClassSize() As Integer
        Get
            ' Zero means the cache is stale; the computed value always includes the fixed
            ' allowance below, so it is never zero once computed.
            If _ClassSize = 0 Then

                ' The fixed allowances add up to 220 bytes, whatever the contents.
                _ClassSize = 16     'Guid for id
                _ClassSize += 4     'PublisherType
                _ClassSize += 96    'LastChangeDate
                _ClassSize += 8     'ScheduleId
                _ClassSize += 96

                Dim utf As New UTF8Encoding
                ' The three strings are sized as one concatenation with 6 bytes for their lengths,
                ' and If substitutes an empty string for Nothing; for example PublisherMachine
                ' "SRV01" with the other two empty adds 6 + 5 = 11.
                _ClassSize += 6 + utf.GetByteCount(If(PublisherMachine + ScanSubFolder + Messages, ""))   'Including lengths
                ' Sub-objects add their own ClassSize estimates, so a sub-object that changes
                ' after this point is not reflected until this cache is cleared.
                If Me.DBConnectInfo IsNot Nothing Then _ClassSize += Me.DBConnectInfo.ClassSize
                If Me.JobStatus IsNot Nothing Then _ClassSize += Me.JobStatus.ClassSize
                If Me.JobStatistics IsNot Nothing Then _ClassSize += Me.JobStatistics.ClassSize
                If Me.JobStatisticsL IsNot Nothing Then _ClassSize += Me.JobStatisticsL.ClassSize
                If Me.RelationStatistics IsNot Nothing Then _ClassSize += Me.RelationStatistics.ClassSize

                If Me.FileActionStatuses IsNot Nothing Then
                    For Each fs As FileActionStatus In Me.FileActionStatuses
                        _ClassSize += fs.ClassSize
                    Next
                End If

                If Me.PendingActions IsNot Nothing Then
                    For Each fs As FileActionStatus In Me.PendingActions
                        _ClassSize += fs.ClassSize
                    Next
                End If
                If Me.QueuedForRetry IsNot Nothing Then
                    ' 8 bytes per entry plus a 2-byte length and UTF-8 bytes per string;
                    ' MoveStatus repeats this formula when deciding whether the retry list fits.
                    _ClassSize += 8 * Me.QueuedForRetry.Length     'Space for COUNT
                    For i As Integer = 0 To UBound(Me.QueuedForRetry)
                        _ClassSize += (2 + utf.GetByteCount(If(Me.QueuedForRetry(i), "")))      '2 for string length
                    Next
                End If
                If Me.LockStatuses IsNot Nothing Then
                    For Each ls As LockStatus In Me.LockStatuses
                        _ClassSize += ls.ClassSize
                    Next
                End If

                ' Client machine names cost 2 bytes plus their UTF-8 length each, with no
                ' per-entry allowance, matching the Tiny sum in MoveStatus.
                If Me.ClientMachines IsNot Nothing Then
                    For Each machine In Me.ClientMachines
                        _ClassSize += (2 + utf.GetByteCount(If(machine, "")))      '2 for string length
                    Next
                End If


                If Me.ObjectChangeList IsNot Nothing Then
                    _ClassSize += 8 * Me.ObjectChangeList.Count
                    For Each oc In Me.ObjectChangeList
                        _ClassSize += oc.ClassSize
                    Next
                End If
            End If

            Return _ClassSize
        End Get
    End Property
    ''' <summary>
    ''' Cache for ClassSize; zero marks it stale and forces recomputation on the next read.
    ''' </summary>
    Private _ClassSize As Integer

End Class
