' Defines the serializable data contracts for a journal service's status report: the service
' status itself, the per-job and per-volume statistics it can carry, and a separate job status
' record. Each DataMember has an explicit Order, which fixes the sequence in which
' DataContractSerializer writes the members. Every DateTime setter stores its value with Kind set
' to Unspecified. Every constructor seeds its dates with MELRADEXBase.DBDateZero. Each ToString
' builds multi-line diagnostic text, and JrnlServiceStatus nests the ToString output of its jobs
' and volumes into its own.
Imports System.Text
Imports System.Runtime.Serialization
Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib.MELRADEXEnums

'==================================================================================
<DataContract()>
 Public Class JrnlServiceStatus
    ''' <summary>
    ''' The Order values 1 to 11 run in declaration order, so a new member should take the next free
    ''' number rather than renumbering existing ones.
    ''' </summary>
    <DataMember(Order:=1)> Public Property ServiceVersionString As String
    <DataMember(Order:=2)> Public Property ServiceVersion As Int32
    <DataMember(Order:=3)> Public Property ServiceRelease As Int32

    Private _CurrentUTCTime As DateTime
    <DataMember(Order:=4)> Public Property CurrentUTCTime As DateTime
        Get
            Return _CurrentUTCTime
        End Get
        Set(value As DateTime)
            ' SpecifyKind changes only the Kind flag, not the ticks, so a Utc 12:00 is stored as
            ' an Unspecified 12:00; the same rule applies to every DateTime setter in this file.
            _CurrentUTCTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    Private _DBDateZero As DateTime
    <DataMember(Order:=5)> Public Property DBDateZero As DateTime
        Get
            Return _DBDateZero
        End Get
        Set(value As DateTime)
            _DBDateZero = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    <DataMember(Order:=6)> Public Property TimeZoneUtcOffset As Int32

    Private _ServiceStartTime As DateTime
    <DataMember(Order:=7)> Public Property ServiceStartTime As DateTime
        Get
            Return _ServiceStartTime
        End Get
        Set(value As DateTime)
            _ServiceStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    ''' <summary>
    ''' Either list may be Nothing; ToString checks both before walking them.
    ''' </summary>
    <DataMember(Order:=8)> Public Property Jobs As List(Of JrnlJobStatistics)
    <DataMember(Order:=9)> Public Property Volumes As List(Of JrnlVolumeStatistics)
    <DataMember(Order:=10)> Public Property StatusMessage As String
    <DataMember(Order:=11)> Public Property Flags As JrnlStatus_Flags

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(1024)
        ' ToLocalTime treats an Unspecified value as UTC, so with a local offset of +2 hours a
        ' stored 10:00 prints as 12:00.
        sb.Append($"JrnlServiceStatus ServiceVersionString={ServiceVersionString}, ServiceVersion={ServiceVersion}, ServiceRelease={ServiceRelease}, ServiceStartTime.ToLocalTime={ServiceStartTime.ToLocalTime():yyyy-MM-dd HH:mm:ss}")
        sb.Append(Environment.NewLine)
        ' CurrentUTCTime is printed both as stored and converted to local time, while DBDateZero
        ' is printed only as stored.
        sb.AppendFormat("    CurrentUTCTime={0:yyyy-MM-dd HH:mm:ss}, .ToLocalTime={1:yyyy-MM-dd HH:mm:ss}, DBDateZero={2:yyyy-MM-dd HH:mm:ss}, TimeZoneUtcOffset={3}, Flags={4}", CurrentUTCTime, CurrentUTCTime.ToLocalTime(), DBDateZero, TimeZoneUtcOffset, Flags.ToString())

        ' Len returns 0 for Nothing as well as for an empty string, so both skip the StatusMessage
        ' line.
        If Len(StatusMessage) > 0 Then
            sb.Append(Environment.NewLine)
            sb.Append("    StatusMessage=")
            sb.Append(StatusMessage)
        End If

        ' A blank line separates the header from the job block, and each job's two-line text
        ' starts on a new line.
        If Jobs IsNot Nothing Then
            sb.Append(Environment.NewLine)
            For Each job In Jobs
                sb.Append(Environment.NewLine)
                sb.Append(job.ToString())
            Next
        End If

        If Volumes IsNot Nothing Then
            sb.Append(Environment.NewLine)
            For Each volume In Volumes
                sb.Append(Environment.NewLine)
                sb.Append(volume.ToString())
            Next
        End If

        Return sb.ToString()
    End Function

    Public Sub New()
        ' These assignments go through the property setters, so the defaults also end up with Kind
        ' Unspecified.
        CurrentUTCTime = MELRADEXBase.DBDateZero
        DBDateZero = MELRADEXBase.DBDateZero
        ServiceStartTime = MELRADEXBase.DBDateZero
    End Sub

    ''' <summary>
    ''' The values are distinct bits and can be combined; for example 5 holds ClientMustUpgrade and
    ''' FullStatus, and Flags.ToString prints "ClientMustUpgrade, FullStatus".
    ''' </summary>
    <Flags>
    Public Enum JrnlStatus_Flags As Int32
       None = 0
       ClientMustUpgrade = 1
       ClientUpgradeRecommended = 2
       FullStatus = 4
    End Enum
End Class

'==================================================================================
<DataContract()>
 Public Class JrnlJobStatistics
    <DataMember(Order:=1)> Public Property JobId As Guid
    <DataMember(Order:=2)> Public Property JobDisplayId As String
    <DataMember(Order:=3)> Public Property NumRecsReturned As Int32

    Private _JobStart As DateTime
    <DataMember(Order:=4)> Public Property JobStart As DateTime
        Get
            Return _JobStart
        End Get
        Set(value As DateTime)
            _JobStart = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    <DataMember(Order:=5)> Public Property LockDriverVersion As String
    <DataMember(Order:=6)> Public Property LockRecordsProcessed As Int64
    <DataMember(Order:=7)> Public Property LocksCreated As Int64
    <DataMember(Order:=8)> Public Property LockBlockedOpens As Int64

    Public Overrides Function ToString() As String
        ' The n0 format groups digits using the current culture, for example 1234567 as
        ' "1,234,567" under an English culture; the text spans two lines.
        Return $"JrnlJobStatistics JobId={JobId.ToString()}, JobDisplayId={JobDisplayId}, NumRecsReturned={NumRecsReturned:n0}, JobStart.ToLocalTime={JobStart.ToLocalTime():yyyy-MM-dd HH:mm:ss}{Environment.NewLine}    LockDriverVersion={LockDriverVersion}, LockRecordsProcessed={LockRecordsProcessed:n0}, LocksCreated={LocksCreated:n0}, LockBlockedOpens={LockBlockedOpens:n0}"
    End Function

    Public Sub New()
        JobStart = MELRADEXBase.DBDateZero
    End Sub
End Class


'==================================================================================
<DataContract()>
Public Class JrnlVolumeStatistics
    ''' <summary>Number of times a cached FRN was found</summary>
    <DataMember(Order:=1)> Public Property FRNLookups As Int64

    ''' <summary>Number of times the FRN tree was searched in a volume, each time on a
    ''' background task thread.</summary>
    <DataMember(Order:=2)> Public Property FRNSearchRecords As Int64

    <DataMember(Order:=3)> Public Property DriveLetter As String
    <DataMember(Order:=4)> Public Property UsingLocking As Boolean
    ''' <summary>
    ''' NumCashedFRNs and FRNSearchFailures are Int32, while the two counters above are Int64.
    ''' </summary>
    <DataMember(Order:=5)> Public Property NumCashedFRNs As Int32
    <DataMember(Order:=6)> Public Property FRNSearchFailures As Int32

    Public Overrides Function ToString() As String
        ' The output breaks after NumCashedFRNs, so each volume takes two lines inside the service
        ' status text.
        Return $"JrnlVolumeStatistics DriveLetter={DriveLetter}, UsingLocking={UsingLocking}, NumCashedFRNs={NumCashedFRNs:n0},{Environment.NewLine}    FRNLookups={FRNLookups:n0}, FRNSearchRecords={FRNSearchRecords:n0}, FRNSearchFailures={FRNSearchFailures:n0}"
    End Function
End Class

'==================================================================================
<DataContract()>
Public Class JobStatus
    ''' <summary>
    ''' Orders 1 to 26 follow declaration order here as well.
    ''' </summary>
    <DataMember(Order:=1)> Public Property DBGuid As Guid
    <DataMember(Order:=2)> Public Property FolderId As Int32
    <DataMember(Order:=3)> Public Property ScheduleId As Int32
    <DataMember(Order:=4)> Public Property ExecId As Int32
    <DataMember(Order:=5)> Public Property JobDisplayId As String
    <DataMember(Order:=6)> Public Property NumSteps As Int32
    <DataMember(Order:=7)> Public Property CurStep As Int32
    <DataMember(Order:=8)> Public Property JobName As String
    <DataMember(Order:=9)> Public Property JobType As SyncObjectTypes

    Private _JobStartTime As DateTime
    <DataMember(Order:=10)> Public Property JobStartTime As DateTime
        Get
            Return _JobStartTime
        End Get
        Set(value As DateTime)
            _JobStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    Private _JobCompletedTime As DateTime
    <DataMember(Order:=11)> Public Property JobCompletedTime As DateTime
        Get
            Return _JobCompletedTime
        End Get
        Set(value As DateTime)
            _JobCompletedTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    Private _NextExecution As DateTime
    <DataMember(Order:=12)> Public Property [NextExecution] As DateTime
        Get
            Return _NextExecution
        End Get
        Set(value As DateTime)
            _NextExecution = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    <DataMember(Order:=13)> Public Property RelationId As Int32
    <DataMember(Order:=14)> Public Property RelationName As String

    Private _RelationStartTime As DateTime
    <DataMember(Order:=15)> Public Property RelationStartTime As DateTime
        Get
            Return _RelationStartTime
        End Get
        Set(value As DateTime)
            _RelationStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    <DataMember(Order:=16)> Public Property ServerName As String
    <DataMember(Order:=17)> Public Property [JobStatus] As JobObjectStatus
    <DataMember(Order:=18)> Public Property PromptForStartMessage As String
    <DataMember(Order:=19)> Public Property PromptForStopMessage As String
    <DataMember(Order:=20)> Public Property PreferredSchedulerName As String
    <DataMember(Order:=21)> Public Property DesktopFolderId As Guid
    <DataMember(Order:=22)> Public Property DesktopFolderName As String
    <DataMember(Order:=23)> Public Property RuleSetSeq As Short
    <DataMember(Order:=24)> Public Property MFTExecId As Int64

    <DataMember(Order:=25)> Public Property ParentFolderIds As List(Of Int32)
    <DataMember(Order:=26)> Public Property ParentFolderNames As List(Of String)

    Public Function Clone() As JobStatus
        ' MemberwiseClone copies every field, so the clone initially shares both list instances
        ' with the original.
        Dim ret = DirectCast(Me.MemberwiseClone(), JobStatus)

        ' Copying the lists keeps changes to the clone's folder lists away from the original;
        ' ParentFolderNames must be set whenever ParentFolderIds is, because a Nothing source
        ' makes the List constructor throw.
        If ParentFolderIds IsNot Nothing Then
            ret.ParentFolderIds = New List(Of Int32)(Me.ParentFolderIds)
            ret.ParentFolderNames = New List(Of String)(Me.ParentFolderNames)
        End If

        Return ret
    End Function

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(1024)

        With sb
            .Append("JobStatus ")

            .AppendFormat("ScheduleId={0}", ScheduleId)
            ' The line shows ExecId when it is non-zero and otherwise MFTExecId, never both.
            If ExecId <> 0 Then
                .AppendFormat(", ExecId={0:n0}", ExecId)
            Else
                .AppendFormat(", MFTExecId={0:n0}", MFTExecId)
            End If
            .AppendFormat(", JobDisplayId={0}, NumSteps={1:n0}, CurStep={2:n0}", JobDisplayId, NumSteps, CurStep)

            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("DesktopFolderName={0}", DesktopFolderName)
            .AppendFormat(", DesktopFolderId={0}", DesktopFolderId)
            .Append(Environment.NewLine)

            .Append("    ")
            .AppendFormat("FolderId={0}", FolderId)
            .AppendFormat(", RuleSetSeq={0:n0}", RuleSetSeq)
            .AppendFormat(", DBGuid={0}", DBGuid)

            .Append(Environment.NewLine)
            .Append("    ")
            ' Unlike the service status text, these dates are printed as stored, with no
            ' local-time conversion.
            .AppendFormat("JobName={0}, JobType={1}, JobStartTime={2:yyyy-MM-dd HH:mm:ss}", JobName, JobType.ToString(), JobStartTime)
            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("JobCompletedTime={0:yyyy-MM-dd HH:mm:ss}, NextExecution={1:yyyy-MM-dd HH:mm:ss}", JobCompletedTime, NextExecution)

            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("RelationId={0}, RelationName={1}, RelationStartTime={2:yyyy-MM-dd HH:mm:ss}", RelationId, RelationName, RelationStartTime)

            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("ServerName={0}, JobStatus={1}", ServerName, JobStatus.ToString())
            ' ClassSize is recomputed on each ToString call, including a UTF-8 byte count of the
            ' string members.
            .AppendFormat(", ClassSize={0:n0}", ClassSize)
            ' The serialized size is appended only when SharedHelper.TraceSerializedSizes is true.
            If SharedHelper.TraceSerializedSizes Then .AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(Of JobStatus)(Me))

            If Len(PromptForStartMessage) > 0 Then
                .Append(Environment.NewLine)
                .Append("    ")
                .Append("PromptForStartMessage=")
                .Append(PromptForStartMessage)
            End If
            If Len(PromptForStopMessage) > 0 Then
                .Append(Environment.NewLine)
                .Append("    ")
                .Append("PromptForStopMessage=")
                .Append(PromptForStopMessage)
            End If

            ' Names are read by the same index as ids, so ParentFolderNames needs at least as many
            ' entries as ParentFolderIds.
            If ParentFolderIds IsNot Nothing AndAlso ParentFolderIds.Count > 0 Then
                For ip = 0 To ParentFolderIds.Count - 1
                    .Append(Environment.NewLine)
                    .Append("    ")
                    .AppendFormat("ParentFolderId={0:n0}", ParentFolderIds(ip))
                    .AppendFormat(", ParentFolderName={0}", ParentFolderNames(ip))
                Next
            End If
        End With

        Return sb.ToString()
    End Function

    Public ReadOnly Property ClassSize As Int32
        Get
            ' The estimate is a fixed 178 (36 + 56 + 40 + 32 + 14) plus the UTF-8 byte count of
            ' the concatenated strings. The & operator treats Nothing as an empty string. For
            ' example, JobDisplayId "J1" plus JobName "Copy", with all other strings Nothing, adds
            ' 6 bytes for a total of 184.
            Dim sz As Int32 = 36

            '2 GUIDS
            sz += 56

            'Enums
            sz += 40

            '3 Int32s + 1 int64
            sz += 32

            '1 strings...
            Dim utf As UTF8Encoding = New UTF8Encoding()
            '  overhead for a string
            sz += 14
            '  string itself
            sz += utf.GetByteCount(JobDisplayId & JobName & RelationName & ServerName &
                                   DesktopFolderName & PromptForStartMessage & PromptForStopMessage & vbNullString)

            ' Lists, dates and the remaining numeric members add nothing to the estimate, so it
            ' does not grow with ParentFolderIds.
            Return sz
        End Get
    End Property

    Public Sub New()
        ' All four dates go through their setters, so they start as DBDateZero with Kind
        ' Unspecified.
        JobStartTime = MELRADEXBase.DBDateZero
        JobCompletedTime = MELRADEXBase.DBDateZero
        NextExecution = MELRADEXBase.DBDateZero
        RelationStartTime = MELRADEXBase.DBDateZero
    End Sub

    Public Sub ParseStartStopMessages(ByVal Comment As String)
        Dim Key As String
        Dim Pos As Int32
        Dim EndPos As Int32

        ' Both prompts are cleared first, so a comment lacking a key always leaves that prompt
        ' Nothing rather than keeping an older value.
        PromptForStartMessage = vbNullString
        PromptForStopMessage = vbNullString

        ' A Nothing or empty comment returns with both prompts cleared.
        If Len(Comment) = 0 Then Return

        Key = "StartPrompt:"
        ' IndexOf is case-sensitive and finds only the first occurrence, so "startprompt:" is
        ' ignored, and of two StartPrompt keys only the first counts.
        Pos = Comment.IndexOf(Key)
        If Pos >= 0 Then
            Pos += Len(Key)
            ' The message runs from just after the key to the next Environment.NewLine, or to the
            ' end of the comment if no newline follows.
            EndPos = Comment.IndexOf(Environment.NewLine, Pos)
            If EndPos < 0 Then EndPos = Comment.Length
            ' A key followed directly by a newline or by the end of the text gives an empty span,
            ' so the prompt stays Nothing.
            If EndPos > Pos Then
                ' For "StartPrompt:  Insert tape  " the trimmed text is "Insert tape", which
                ' becomes "Insert tape. "; text already ending in "." only gains a trailing space.
                ' A span of only spaces trims to "" and becomes ". ".
                PromptForStartMessage = Trim(Comment.Substring(Pos, EndPos - Pos))
                If Not PromptForStartMessage.EndsWith(".") Then
                    PromptForStartMessage = PromptForStartMessage + ". "
                Else
                    PromptForStartMessage = PromptForStartMessage + " "
                End If
            End If
        End If

        ' The stop key is searched for from the start of the comment, independent of the start
        ' key, so the two keys may appear in either order.
        Key = "StopPrompt:"
        Pos = Comment.IndexOf(Key)
        If Pos >= 0 Then
            Pos += Len(Key)
            EndPos = Comment.IndexOf(Environment.NewLine, Pos)
            If EndPos < 0 Then EndPos = Comment.Length
            If EndPos > Pos Then
                ' Same rules as the start prompt, so "StopPrompt:Remove tape." gives "Remove tape.
                ' ".
                PromptForStopMessage = Trim(Comment.Substring(Pos, EndPos - Pos))
                If Not PromptForStopMessage.EndsWith(".") Then
                    PromptForStopMessage = PromptForStopMessage + ". "
                Else
                    PromptForStopMessage = PromptForStopMessage + " "
                End If
            End If
        End If
    End Sub
End Class
