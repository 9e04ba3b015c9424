' Defines the serializable request and response messages exchanged with the service: three request
' types carry call parameters, and ResponseMonitorEvents carries a batch of MonitorEvent results
' with read counters. Every serialized property has an explicit DataMember Order, so its position
' in the payload is fixed and both ends must agree on it. Each class has a ToString that builds a
' log-friendly text dump, and a Clone that starts from MemberwiseClone. RequestMonitor and
' ResponseMonitorEvents also copy their arrays element by element. PublisherRequest, RequestTrace
' and ResponseMonitorEvents give the clone a fresh RequestId, while RequestMonitor keeps the
' original one.
Imports System.Runtime.Serialization
Imports MELRADEXStdEnumLib.MELRADEXEnums

''**************************************************************************************************************
''**************************************************************************************************************
''* All of the Request Objects are "wrappers" around the parameters needed to make a
''* "REST API to RPC" call to the service.  The service will validate all parameters passed and will respond
''* with a "Response" object that contains the results from the call (which "isA" ISPISvcMessage so the 
''* "Response" objects can include error messages).
''**************************************************************************************************************
''**************************************************************************************************************
<DataContract>
Public Class PublisherRequest
    ''' <summary>
    ''' The Order values set the element sequence used by the data contract serializer, so
    ''' renumbering or reusing one changes the payload that peers read.
    ''' </summary>
    <DataMember(Order:=1)>
    Public Property ComServiceId As Guid
    <DataMember(Order:=2)>
    Public Property DetailsNeeded As SubscribeRequest.StatusDetailFlags
    <DataMember(Order:=3)>
    Public Property RuleSetId As Guid
    <DataMember(Order:=4)>
    Public Property RequestId As Guid

    ''' <summary>
    ''' Builds a single line such as "PublisherRequest DetailsNeeded=..., ComServiceId=...,
    ''' RuleSetId=..., RequestId=...", with the enum rendered by its own ToString.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim SB As New Text.StringBuilder(512)
        SB.Append("PublisherRequest ")
        With SB
            .AppendFormat("DetailsNeeded={0}, ComServiceId={1}, RuleSetId={2}",
                                        DetailsNeeded.ToString(),
                                        ComServiceId.ToString(),
                                        RuleSetId)
            .AppendFormat(", RequestId={0}",
                          RequestId)
        End With

        Return SB.ToString
    End Function

    ''' <summary>
    ''' MemberwiseClone gives a shallow copy of all four properties, then a new RequestId is
    ''' assigned so the copy can be told apart from the request it came from.
    ''' </summary>
    Public Function Clone() As PublisherRequest
        Dim PR As PublisherRequest = DirectCast(Me.MemberwiseClone, PublisherRequest)
        PR.RequestId = Guid.NewGuid
        Return PR
    End Function
End Class

<DataContract>
Public Class RequestMonitor

#Region "Public Properties"
    <DataMember(Order:=1)>
    Public Property RequestId As Guid
    ''' <summary>
    ''' Bit flags meant to be combined, for example MonitorOpenFiles Or FileLocking gives &amp;H14,
    ''' which Flags.ToString renders as "MonitorOpenFiles, FileLocking".
    ''' </summary>
    <Flags>
    Public Enum RequestFlags
        None = 0
        SetEndJournalUSN = &H1
        ReturnAgeOldest = &H2
        MonitorOpenFiles = &H4
        MonitorSecurity = &H8
        FileLocking = &H10
        ClearAnyPriorJob = &H20
        LongFRNScan = &H40
        DoNotReturnLocks = &H80
    End Enum
    <DataMember(Order:=2)>
    Public Property JobId As Guid
    <DataMember(Order:=3)>
    Public Property JobKey As Guid
    <DataMember(Order:=4)>
    Public Property ComServiceId As Guid
    <DataMember(Order:=5)>
    Public Property JobDisplayId As String
    ''' <summary>
    ''' Implicit values run from None = 0 to EndJob = 8, so a RequestMonitor that never had
    ''' RequestType set reports None.
    ''' </summary>
    Public Enum RequestTypes
        None
        StartMonitor
        StopMonitor
        ReadJournal
        QueryJournal
        PauseJournal
        ResizeJournal
        EndRelation
        EndJob
    End Enum
    <DataMember(Order:=6)>
    Public Property RequestType As RequestTypes
    <DataMember(Order:=7)>
    Public Property RelationId As Integer
    <DataMember(Order:=8)>
    Public Property RootIndex As Integer
    <DataMember(Order:=9)>
    Public Property RootPath As String
    <DataMember(Order:=10)>
    Public Property StartJournalId As Long
    <DataMember(Order:=11)>
    Public Property StartUSN As Long
    <DataMember(Order:=12)>
    Public Property StopUSN As Long
    <DataMember(Order:=13)>
    Public Property MaxJournalSize As Long
    <DataMember(Order:=14)>
    Public Property Flags As RequestFlags
    <DataMember(Order:=15)>
    Public Property RequestorUserId As String
    ''' <summary>
    ''' An alias with no DataMember attribute, so it is not serialized on its own; reading or
    ''' writing it goes straight to RequestorUserId, and both names always hold the same value.
    ''' </summary>
    Public Property RequesterUserId As String
        Get
            Return RequestorUserId
        End Get
        Set(value As String)
            RequestorUserId = value
        End Set
    End Property

    <DataMember(Order:=16)>
    Public Property RequestorMachine As String
    ''' <summary>
    ''' Same alias pattern as RequesterUserId: only RequestorMachine is serialized, and this
    ''' property reads and writes through it.
    ''' </summary>
    Public Property RequesterMachine As String
        Get
            Return RequestorMachine
        End Get
        Set(value As String)
            RequestorMachine = value
        End Set
    End Property

    <DataMember(Order:=17)>
    Public Property Rules As MonitorRule()
    <DataMember(Order:=18)>
    Public Property ViaServiceBus As Boolean
    <DataMember(Order:=19)>
    Public Property VolumeId As Long
    <DataMember(Order:=20)>
    Public Property ClientVersion As Integer
    ''' <summary>
    ''' Produces a multi-line dump. VolumeId and MaxJournalSize use n0 digit grouping, and the
    ''' journal and USN values and ClientVersion print as lowercase hex, for example a StartUSN of
    ''' 255 shows as 0xff.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim RS As String

        RS = String.Format("RequestMonitor JobId={0}, JobDisplayId={1}" + Environment.NewLine +
                           "    RequestType={2}, JobKey={3}" + Environment.NewLine +
                           "    RelationId={4}, RootIndex={5}, VolumeId={6:n0}, RootPath={7}",
                           JobId.ToString(),
                           JobDisplayId,
                           RequestType.ToString(),
                           JobKey.ToString(),
                           RelationId,
                           RootIndex,
                           VolumeId,
                           RootPath) + Environment.NewLine +
                           String.Format("    MaxJournalSize={0:n0}, StartJournalId=0x{1:x}, StartUSN=0x{2:x}, StopUSN=0x{3:x}, Flags={4}" + Environment.NewLine +
                                         "    RequestId={5}, RequesterUserId={6}, RequesterMachine={7}, ComServiceId={8}, ViaServiceBus={9}, ClientVersion=0x{10:x}",
                                         MaxJournalSize,
                                         StartJournalId,
                                         StartUSN,
                                         StopUSN,
                                         Flags.ToString(),
                                         RequestId.ToString(),
                                         RequesterUserId,
                                         RequesterMachine,
                                         ComServiceId.ToString(),
                                         ViaServiceBus,
                                         ClientVersion)
        ' Each rule's own ToString is appended after a blank line, and when Rules is Nothing only
        ' the header lines are returned.
        If Rules IsNot Nothing Then
            For Each R In Rules
                RS &= Environment.NewLine & Environment.NewLine & R.ToString
            Next
        End If
        Return RS
    End Function
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Unlike the other Clone methods, this one keeps the same RequestId, since assigning RequestId
    ''' to itself leaves the copied value unchanged. Only the Rules array is deep-copied.
    ''' </summary>
    Public Function Clone() As RequestMonitor
        Dim Mon As RequestMonitor = DirectCast(Me.MemberwiseClone, RequestMonitor)
        With Mon
            .RequestId = RequestId
            If Rules IsNot Nothing Then
                ' MemberwiseClone left the copy pointing at the same Rules array, so ReDim gives
                ' it a new array of equal length before the rules are cloned. Without this,
                ' editing the copy's rules would change the original's.
                ReDim .Rules(UBound(Rules))
                For I As Integer = 0 To UBound(Rules)
                    .Rules(I) = Rules(I).Clone()
                Next
            End If
        End With
        Return Mon
    End Function
    ''' <summary>
    ''' Composite key joining JobKey, RelationId and RootIndex with "|", for example a RelationId of
    ''' 3 and a RootIndex of 0 give "&lt;JobKey guid&gt;|3|0". It is read-only and has no DataMember
    ''' attribute, so it is never serialized.
    ''' </summary>
    Public ReadOnly Property RootKey As String
        Get
            Return JobKey.ToString & "|" & RelationId.ToString & "|" & RootIndex.ToString
        End Get
    End Property
#End Region '# Public Properties
End Class

<DataContract>
Public Class RequestTrace

#Region "Public Properties"
    <DataMember(Order:=1)>
    Public Property JobId As Guid
    <DataMember(Order:=2)>
    Public Property JobKey As Guid
    <DataMember(Order:=3)>
    Public Property ComServiceId As Guid
    <DataMember(Order:=4)>
    Public Property JobDisplayId As String
    ''' <summary>
    ''' Implicit values run from None = 0 to TraceDumpWrapAndContinue = 6, and an unset RequestType
    ''' reads as None.
    ''' </summary>
    Public Enum RequestTypes
        None
        TraceStart
        TraceStartWrap
        TraceStop
        TraceSplit
        TraceDumpWrap
        TraceDumpWrapAndContinue
    End Enum
    <DataMember(Order:=5)>
    Public Property RequestType As RequestTypes
    <DataMember(Order:=6)>
    Public Property LogDetailLevel As LogDetailLevels
    <DataMember(Order:=7)>
    Public Property TraceFolder As String
    <DataMember(Order:=8)>
    Public Property RequestorUserId As String
    ''' <summary>
    ''' A non-serialized alias that reads and writes RequestorUserId.
    ''' </summary>
    Public Property RequesterUserId As String
        Get
            Return RequestorUserId
        End Get
        Set(value As String)
            RequestorUserId = value
        End Set
    End Property

    <DataMember(Order:=9)>
    Public Property RequestorMachine As String
    ''' <summary>
    ''' A non-serialized alias that reads and writes RequestorMachine.
    ''' </summary>
    Public Property RequesterMachine As String
        Get
            Return RequestorMachine
        End Get
        Set(value As String)
            RequestorMachine = value
        End Set
    End Property

    <DataMember(Order:=10)>
    Public Property RequestId As Guid
    <DataMember(Order:=11)>
    Public Property TraceTitle As String
    ''' <summary>
    ''' Two fixed lines, then an optional Title line, then LogDetailLevel. Len returns 0 for both
    ''' Nothing and an empty string, so the Title line appears only when TraceTitle has text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim RS As String

        RS = String.Format("RequestTrace JobId={0}, RequestType={1}, JobDisplayId={2}, TraceFolder={3}" & Environment.NewLine &
                           "    RequesterUserId={4}, RequesterMachine={5}, ComServiceId={6}, JobKey={7}, RequestId={8}",
                           JobId.ToString(),
                           RequestType.ToString,
                           JobDisplayId,
                           TraceFolder,
                           RequesterUserId,
                           RequesterMachine,
                           ComServiceId.ToString,
                           JobKey.ToString,
                           RequestId) +
                           If(Len(TraceTitle) > 0, Environment.NewLine + "    Title=" + TraceTitle, "") +
                           Environment.NewLine +
                           String.Format("    LogDetailLevel={0}",
                           LogDetailLevel.ToString())
        Return RS
    End Function
    ''' <summary>
    ''' A shallow copy is enough here because every property is a Guid, an enum or an immutable
    ''' string. A fresh RequestId marks the clone as a separate request.
    ''' </summary>
    Public Function Clone() As RequestTrace
        Dim Copy As RequestTrace = DirectCast(Me.MemberwiseClone, RequestTrace)
        Copy.RequestId = Guid.NewGuid
        Return Copy
    End Function

#End Region '# Public Properties
End Class

<DataContract>
Public Class ResponseMonitorEvents

#Region "Public Properties"
    <DataMember(Order:=1)>
    Public Property JobId As Guid
    <DataMember(Order:=2)>
    Public Property ComServiceId As Guid
    <DataMember(Order:=3)>
    Public Property NumRecsRead As Long
    <DataMember(Order:=4)>
    Public Property NumRecsReturned As Long
    <DataMember(Order:=5)>
    Public Property NumFRNSearchRecords As Long
    <DataMember(Order:=6)>
    Public Property Events As MonitorEvent()
    <DataMember(Order:=7)>
    Public Property BlockNumber As Long
    <DataMember(Order:=8)>
    Public Property RequestId As Guid

    ''' <summary>
    ''' The parameterless override always includes the per-event lines, and callers that want only
    ''' the summary use ToString(False).
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ToString(True)
    End Function
    ''' <summary>
    ''' NumEvents stays 0 when Events is Nothing, so the count prints as 0 instead of failing on a
    ''' null array.
    ''' </summary>
    Public Overloads Function ToString(IncludeEvents As Boolean) As String
        Dim RS As String
        Dim SB As New Text.StringBuilder(4096)
        Dim NumEvents As Integer
        If Events IsNot Nothing Then
            NumEvents = Events.Count
        End If
        SB.Append(String.Format("ResponseMonitorEvents JobId={0}, Events.Count={1:n0}, NumRecsRead={2:n0}, NumRecsReturned={3:n0}" + Environment.NewLine +
                                "    NumFRNSearchRecords={4:n0}, ComServiceId={5}",
                                JobId.ToString(),
                                NumEvents,
                                NumRecsRead,
                                NumRecsReturned,
                                NumFRNSearchRecords,
                                ComServiceId.ToString()))
        SB.AppendFormat(", BlockNumber={0:n0}",
                        BlockNumber)
        ' Reports the estimate from ClassSize next to the counters.
        SB.AppendFormat(", ClassSize={0:n0}",
                        ClassSize)
        ' SerializedSize is computed only when the shared TraceSerializedSizes switch is on, so
        ' serializing the whole response just for a log line stays optional.
        If SharedHelper.TraceSerializedSizes Then
            SB.AppendFormat(", SerializedSize={0:n0}",
                            SharedHelper.SerializedSize(Of ResponseMonitorEvents)(Me))
        End If
        SB.AppendFormat(", RequestId={0}",
                        RequestId)
        ' Each event goes on its own line prefixed with "--> ", and only when IncludeEvents is
        ' True and the array exists.
        If Events IsNot Nothing Then
            If IncludeEvents Then
                For Each E In Events
                    SB.Append(Environment.NewLine)
                    SB.Append("--> " & E.ToString)
                Next
            End If
        End If
        RS = SB.ToString
        SB = Nothing
        Return RS
    End Function
    ''' <summary>
    ''' An estimate made of a fixed base of 80 (8 + 24 + 48) plus each event's ClassSize. For
    ''' example, two events reporting 100 each give 280, and a null Events array gives 80.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Dim RS As Integer = 0
            RS += 8
            RS += 24
            RS += 48
            If Events IsNot Nothing Then
                For Each E In Events
                    RS += E.ClassSize
                Next
            End If
            Return RS
        End Get
    End Property
    ''' <summary>
    ''' Gets a fresh RequestId and deep-copies Events. After ReDim gives the copy its own array of
    ''' equal length, each MonitorEvent is cloned, so changes to the copy's events do not reach the
    ''' original.
    ''' </summary>
    Public Function Clone() As ResponseMonitorEvents
        Dim Resp As ResponseMonitorEvents = DirectCast(Me.MemberwiseClone, ResponseMonitorEvents)
        With Resp
            .RequestId = Guid.NewGuid
            If Events IsNot Nothing Then
                ReDim .Events(UBound(Events))
                For I As Integer = 0 To UBound(Events)
                    .Events(I) = Events(I).Clone()
                Next
            End If
        End With
        Return Resp
    End Function

#End Region '# Public Properties
End Class
