' Defines a serializable command message that carries a CommandTypes value, the requesting user,
' machine and groups, job and target identifiers, CommandFlags bits, and optional payloads such as
' a trace, file versions, status alerts, log records, job statistics and exception data. ToString
' renders the message as indented multi-line text and prints each payload only when it is set.
' Clone starts from a shallow member copy and then replaces every non-Nothing nested object or
' collection with a new one. No call order is required: every member is a plain auto-property, and
' the Requester-spelled properties only forward to their Requestor counterparts.
Imports System.Runtime.Serialization
Imports MELRADEXStdEnumLib.MELRADEXEnums
Imports MELRADEXStdBaseLib.MELRADEXBase

''' <summary>
''' Data members carry Order values 1 through 36, one per serialized member, and these fix their
''' sequence in the serialized form.
''' </summary>
<DataContract()> Public Class CommandRequest

    <DataMember(Order:=1)> _
    Public Property CommandType As CommandTypes
    <DataMember(Order:=2)> _
    Public Property ProgramType As MELRADEXProgramIds
    <DataMember(Order:=3)> _
    Public Property RequestId As Guid

    <DataMember(Order:=4)> _
    Public Property RequestorUserId As String
    ''' <summary>
    ''' Alias of RequestorUserId under the other spelling; it has no DataMember attribute, so it is
    ''' never serialized and only reads and writes RequestorUserId.
    ''' </summary>
    Public Property RequesterUserId As String
        Get
            Return RequestorUserId
        End Get
        Set(value As String)
            RequestorUserId = value
        End Set
    End Property
    <DataMember(Order:=5)> _
    Public Property RequestorMachine As String
    ''' <summary>
    ''' Same unserialized alias pattern as RequesterUserId, forwarding to RequestorMachine.
    ''' </summary>
    Public Property RequesterMachine As String
        Get
            Return RequestorMachine
        End Get
        Set(value As String)
            RequestorMachine = value
        End Set
    End Property

    ''' <summary>
    ''' ToString never prints this raw value; it reports only whether the value is empty, contains
    ''' ADMIN in any letter case, or holds something else.
    ''' </summary>
    <DataMember(Order:=6)> _
    Public Property RequestorGroups As String

    ''' <summary>
    ''' Unserialized alias that forwards to RequestorGroups; ToString reads the groups through this
    ''' property.
    ''' </summary>
    Public Property RequesterGroups As String
        Get
            Return RequestorGroups
        End Get
        Set(value As String)
            RequestorGroups = value
        End Set
    End Property

    <DataMember(Order:=7)> _
    Public Property JobId As Guid

    <DataMember(Order:=8)> _
    Public Property RequestorJobId As Guid
    ''' <summary>
    ''' Unserialized alias that forwards to RequestorJobId; ToString prints it as RequesterJobId.
    ''' </summary>
    Public Property RequesterJobId As Guid
        Get
            Return RequestorJobId
        End Get
        Set(value As Guid)
            RequestorJobId = value
        End Set
    End Property
    <DataMember(Order:=9)> _
    Public Property ComServiceId As Guid
    <DataMember(Order:=10)> _
    Public Property FolderId As Integer
    <DataMember(Order:=11)> _
    Public Property ScheduleId As Integer
    <DataMember(Order:=12)> _
    Public Property RelationId As Integer
    <DataMember(Order:=13)> _
    Public Property NodeId As Integer
    <DataMember(Order:=14)> _
    Public Property FileName As String
    <DataMember(Order:=15)> _
    Public Property DBGuid As Guid

    ''' <summary>
    ''' Used with Add/Refresh node locking via the request service.
    ''' </summary>
    <DataMember(Order:=16)> _
    Public Property LockId As Guid

    <DataMember(Order:=17)> _
    Public Property CommandText As String

    ''' <summary>
    ''' Use for sending multiple permissions together
    ''' </summary>
    <DataMember(Order:=18)> _
    Public Property PermissionsGranted As PermissionGrantedFlags

    ''' <summary>
    ''' Each member is a distinct power of two, so members combine with Or; for example MoreData Or
    ''' PreserveLocks is 3, and ToString on it yields "MoreData, PreserveLocks".
    ''' </summary>
    <Flags()> _
    Public Enum CommandFlags
        None = 0
        MoreData = &H1 ' there is another message coming for this transaction coming after this one
        PreserveLocks = &H2
        IncludeStandAloneJobs = &H4
        ForLogReceiver = &H8
        ReturnLogDetails = &H10
        ReturnLogWithoutAdds = &H20 ' Used with ReturnLogDetails = logs with only replaces, deletes, or alters, not adds.
        ReturnLogWithoutReplaces = &H40
        ReturnLogWithoutDeletes = &H80
        ReturnLogWithoutAlters = &H100
        ReturnLogTraceItems = &H200
    End Enum
    <DataMember(Order:=19)> _
    Public Property Flags As CommandFlags

    ' Commands used to request MELRADEXTracer data and change it
    Public Enum CommandTypes
        ''' <summary>
        ''' None is 0 and RescanFiles is 1, and value 2 is skipped because CancelJob is set to 3.
        ''' Every later member takes the previous value plus one, so RefreshDB is 4 and
        ''' PingScheduler is 33.
        ''' </summary>
        None
        RescanFiles
        CancelJob = 3
        RefreshDB
        PreviewIsReady
        StartJob
        PermissionInquiry
        Trace
        Versions
        Reply
        SendJobStatus
        Ping
        BrowseFolder
        ReleaseLock    ' used when requesting nodes be locked
        JobRequest
        StatusAlertQuery
        JobLog
        SyncEndpointJobEnable
        SyncEndpointJobDisable
        SatisfyAlert
        RetryAlert
        RescanBackupFolder
        EnableRuleSet
        EnableRootPath
        DisableRootPath
        ReturnLogRecords
        ReturnLogJobList
        DisableActions
        ScheduleStart
        ScheduleHold
        ScheduleSkipStep ' skips to the next step
        ResetRuleSetStatistics
        PingScheduler
    End Enum
    <DataMember(Order:=20)> _
    Public Property RequestTrace As RequestTrace
    ''' <summary>
    ''' returned after a LocCommand.RequestHistoryVersions request is made
    ''' </summary>
    <DataMember(Order:=21)> _
    Public Property FileVerisons As FileVersion()

    <DataMember(Order:=22)> _
    Public Property ExData As MELRADEXExceptionData

    <DataMember(Order:=23)> _
    Public Property LogRecords As LogRecord() = Nothing

    <DataMember(Order:=24)> _
    Public Property ViaServiceBus As Boolean

    <DataMember(Order:=25)> _
    Public Property NumberOfSegments As Short
    <DataMember(Order:=26)> _
    Public Property SegmentNumber As Short

    <DataMember(Order:=27)> _
    Public Property StatusAlertQuery As StatusAlertQuery
    <DataMember(Order:=28)> _
    Public Property StatusAlerts As List(Of StatusAlert)
    ''' <remarks>
    ''' Id of the Source Root path
    ''' </remarks>
    <DataMember(Order:=29)> _
    Public Property RootPathId As Guid

    <DataMember(Order:=30)> _
    Public Property JobKey As Guid
    <DataMember(Order:=31)> _
    Public Property JobStatistics As JobStatistics

    <DataMember(Order:=32)> _
    Public Property RangeStart As Integer
    <DataMember(Order:=33)> _
    Public Property RangeCount As Integer

    <DataMember(Order:=34)> _
    Public Property RuleSetIds As List(Of Guid)

    <DataMember(Order:=35)> _
    Public Property DesktopFolderId As Guid

    <DataMember(Order:=36)> _
    Public Property ExecId As Long

    Public Overrides Function ToString() As String
        ' Each line after the first is indented four spaces, and Environment.NewLine is passed in
        ' as a format argument wherever one AppendFormat call spans two lines.
        Dim sbRequest As New System.Text.StringBuilder(2048)
        With sbRequest
            .Append("CommandRequest ")
            .AppendFormat("CommandType={0}, ProgramType={1}, RequestId={2}{3}" & _
                          "    RequesterUserId={4}, RequesterMachine={5}",
            { _
            CommandType.ToString, _
            ProgramType.ToString, _
            RequestId.ToString, _
            System.Environment.NewLine, _
            RequesterUserId, _
            RequesterMachine
            })
            .Append(System.Environment.NewLine)
            ' The n0 format prints the two Short segment values with the current culture's group
            ' separators, for example 1200 as "1,200".
            .AppendFormat("    JobId={0}, RequesterJobId={1}{2}" & _
                          "    ComServiceId={3}, LockId={4}{5}" & _
                          "    ViaServiceBus={6}, SegmentNumber={7:n0}, NumberOfSegments={8:n0}", _
            { _
                JobId.ToString, _
                RequesterJobId.ToString, _
                System.Environment.NewLine, _
                ComServiceId.ToString, _
                LockId.ToString, _
                System.Environment.NewLine, _
                ViaServiceBus, _
                SegmentNumber, _
                NumberOfSegments
            })
            .Append(System.Environment.NewLine)
            .AppendFormat("    FolderId={0}, ScheduleId={1}, RelationId={2}, NodeId={3}, FileName={4}, RootPathId={5}",
            { _
                FolderId, _
                ScheduleId, _
                RelationId, _
                NodeId, _
                FileName, _
                RootPathId
            })
            .Append(System.Environment.NewLine)
            .AppendFormat("    JobKey={0}", JobKey)
            .AppendFormat(", ExecId={0:n0}", ExecId)
            ' Len returns 0 for both Nothing and an empty string, so either one prints "(none)". A
            ' value such as "Users;admins" is upper-cased before the check and prints "(present)".
            If Len(RequesterGroups) = 0 Then
                .Append(", RequesterGroups=(none)")
            ElseIf RequesterGroups.ToUpperInvariant.Contains("ADMIN") Then
                .Append(", RequesterGroups=(present)")
            Else
                .Append(", RequesterGroups=(some)")
            End If
            .Append(System.Environment.NewLine)
            .AppendFormat("    DBGuid={0}, Flags={1}", DBGuid.ToString, Flags.ToString)
            .AppendFormat(", DesktopFolderId={0}", DesktopFolderId)
            .Append(System.Environment.NewLine)
            .AppendFormat("    RangeStart={0:n0}, RangeCount={1:n0}, PermissionsGranted={2}", RangeStart.ToString, RangeCount.ToString, PermissionsGranted.ToString)
            .Append(System.Environment.NewLine)
            .Append("    CommandText=")
            .Append(CommandText)
            ' Each optional block below is appended only when its member is not Nothing, and most
            ' of them are preceded by a blank line.
            If Me.RequestTrace IsNot Nothing Then
                .Append(System.Environment.NewLine)
                .Append(System.Environment.NewLine)
                .Append(Me.RequestTrace.ToString)
            End If
            If Me.StatusAlertQuery IsNot Nothing Then
                .Append(System.Environment.NewLine)
                .Append(System.Environment.NewLine)
                .Append(Me.StatusAlertQuery.ToString)
            End If
            If Me.StatusAlerts IsNot Nothing Then
                .Append(System.Environment.NewLine)
                .Append(System.Environment.NewLine)
                .AppendFormat("StatusAlerts: ({0:n0} items)", Me.StatusAlerts.Count)
                ' The first alert follows the header after a single line break, and every later
                ' alert is preceded by a blank line as well.
                Dim first As Boolean = True
                For Each statusAlert As StatusAlert In Me.StatusAlerts
                    If Not first Then
                        .Append(System.Environment.NewLine)
                    Else
                        first = False
                    End If
                    .Append(System.Environment.NewLine)
                    .Append(statusAlert.ToString)
                Next
            End If
            If FileVerisons IsNot Nothing Then
                .Append(System.Environment.NewLine)
                .Append(System.Environment.NewLine)
                .Append("FileVerisons")
                ' Each element's own ToString is called, so an element that is Nothing would raise
                ' a NullReferenceException here.
                For Each FileVerison As FileVersion In FileVerisons
                    .Append(System.Environment.NewLine)
                    .Append(FileVerison.ToString)
                Next
            End If
            If Me.RuleSetIds IsNot Nothing Then
                .Append(System.Environment.NewLine)
                .Append(System.Environment.NewLine)
                .Append("RuleSetIds=")
                .Append(String.Join(",", Me.RuleSetIds))
            End If
            If Me.JobStatistics IsNot Nothing Then
                .Append(System.Environment.NewLine)
                .Append(System.Environment.NewLine)
                .Append(Me.JobStatistics.ToString)
            End If
            ' Only the count of log records is printed, never their contents.
            If Me.LogRecords IsNot Nothing Then
                .Append(System.Environment.NewLine)
                .AppendFormat("{0:n0} LogRecords are present", Me.LogRecords.Length)
            End If
            ' Exception data follows after a single line break rather than a blank line.
            If Me.ExData IsNot Nothing Then
                .Append(System.Environment.NewLine)
                .Append(Me.ExData.ToString)
            End If

        End With
        Return sbRequest.ToString
    End Function
    ''' <summary>
    ''' Returns a deep copy of this object
    ''' </summary>
    Public Function Clone() As CommandRequest

        ' MemberwiseClone copies value members and shares every reference member with Me. The
        ' steps below give the copy its own nested objects, arrays and lists, so changing them
        ' does not alter the original.
        Dim c As CommandRequest = DirectCast(Me.MemberwiseClone, CommandRequest)
        With c
            If Me.RequestTrace IsNot Nothing Then
                .RequestTrace = Me.RequestTrace.Clone
            End If
            If Me.FileVerisons IsNot Nothing Then
                ' ReDim allocates a fresh array of the same length. For an empty array UBound is
                ' -1, so an empty array results and the loop does not run.
                ReDim .FileVerisons(UBound(Me.FileVerisons))
                For idx As Integer = 0 To UBound(Me.FileVerisons)
                    ' Clone is called on each element, so every element must be non-Nothing.
                    .FileVerisons(idx) = Me.FileVerisons(idx).Clone
                Next
            End If
            If Me.ExData IsNot Nothing Then
                .ExData = Me.ExData.Clone
            End If
            If Me.LogRecords IsNot Nothing Then
                ReDim .LogRecords(UBound(Me.LogRecords))
                For idx As Integer = 0 To UBound(Me.LogRecords)
                    .LogRecords(idx) = Me.LogRecords(idx).Clone
                Next
            End If
            If Me.StatusAlertQuery IsNot Nothing Then
                .StatusAlertQuery = Me.StatusAlertQuery.Clone
            End If
            If Me.StatusAlerts IsNot Nothing Then
                ' The new list is created with the source count as its capacity, and each alert is
                ' replaced by its Clone.
                .StatusAlerts = New List(Of StatusAlert)(Me.StatusAlerts.Count)
                For Each statusAlert As StatusAlert In Me.StatusAlerts
                    .StatusAlerts.Add(statusAlert.Clone)
                Next
            End If
            If Me.JobStatistics IsNot Nothing Then
                .JobStatistics = Me.JobStatistics.Clone()
            End If
            If Me.RuleSetIds IsNot Nothing Then
                ' Guid is a value type, so copying the list gives independent entries without
                ' cloning each one.
                .RuleSetIds = New List(Of Guid)(Me.RuleSetIds)
            End If
        End With

        Return c
    End Function
    ''' <summary>
    ''' A separate bit-flag enum whose only option, Schedulers, is 1; no member of this class uses
    ''' it.
    ''' </summary>
    <Flags()> _
    Public Enum GetConfigurationOptions
        None = 0
        Schedulers = 1
    End Enum

End Class
