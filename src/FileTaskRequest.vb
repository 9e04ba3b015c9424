Imports System.Runtime.Serialization
Imports System.Text
Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib
Imports MELRADEXStdEnumLib.MELRADEXEnums
Imports MELRADEXLicenseLib


<DataContract>
<KnownType(GetType(SPIFindData))>
<KnownType(GetType(ServerInfo))>
<KnownType(GetType(MELRADEXPathRequest))>
<KnownType(GetType(SPIFileUtility))>
<KnownType(GetType(FileBuffer))>
<KnownType(GetType(MELRADEXVolumeInfoData))>
<KnownType(GetType(DeltaRequest))>
Public Class FileTaskRequest
    Implements IComparable(Of FileTaskRequest)


    Public Shared Property s_RequestOrder As Long

    <DataMember(Order:=1)>
    Public Property RequestId As Guid

    <DataMember(Order:=2)>
    Public Property ParentRequestId As Guid

    <DataMember(Order:=3)>
    Public Property JobId As Guid

    ' used for logging
    <DataMember(Order:=4)>
    Public Property JobDisplayId As String

    <DataMember(Order:=5)>
    Public Property OriginFileTaskId As Guid

    <DataMember(Order:=6)>
    Public Property DestinationFileTaskId As Guid

    Private _WhenToProcess As Date

    ''' <summary>
    ''' IsRequired makes DataContractSerializer reject a message that lacks this member. The
    ''' same holds for SourcePathIdx, TaskQueueTime and ActionPaths.
    ''' </summary>
    <DataMember(Order:=7, IsRequired:=True)>
    Property WhenToProcess As Date
        Get
            ' Reading this property can change it. A stored value at or before DBDateZero is
            ' replaced with the current UTC time on the first read. The first reader therefore
            ' fixes the time, and that reader may be CompareTo, RequestKeyValue or ToString
            ' rather than the code that created the request.
            If _WhenToProcess <= MELRADEXBase.DBDateZero Then
                _WhenToProcess = DateTime.SpecifyKind(Date.UtcNow, DateTimeKind.Unspecified)
            End If
            Return _WhenToProcess
        End Get
        Set(value As Date)
            ' Kind is forced to Unspecified on every write. DataContractSerializer writes
            ' Unspecified dates with no offset and no "Z", so the receiver's time zone does
            ' not shift a stored UTC clock value. The other date setters in this class follow
            ' the same rule.
            _WhenToProcess = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    <DataMember(Order:=8)>
    Public Property FileAction As ActionRequests


    <DataMember(Order:=9)>
    Public Property ForwardedFileAction As ActionRequests


    <DataMember(Order:=10)>
    Public Property IsFolder() As Boolean


    <DataMember(Order:=11)>
    Property Subfolder As String

    ' IdxRel of the path which of the compare and action paths that started this action (FileTaskRequest)
    '  same value as WatchedFileItem.IdxRel, used to help identify result file names
    <DataMember(Order:=12, IsRequired:=True)>
    Public Property SourcePathIdx() As Integer


    <DataMember(Order:=13)>
    Public Property FileRetriesAttempted As Integer


    <DataMember(Order:=14)>
    Public Property OpenRetriesAttempted As Integer


    <DataMember(Order:=15)>
    Public Property exData As MELRADEXExceptionData

    Private _TaskQueueTime As DateTime

    ' Time (Utc clock) when request was queued for service level action, or File event (JournalEvent).
    ' Used for possible requeue processing based on response from cloud client
    ' Also used to determine how long an request is processed (waits).
    <DataMember(Order:=16, IsRequired:=True)>
    Public Property TaskQueueTime As DateTime
        Get
            Return _TaskQueueTime
        End Get
        Set(value As DateTime)
            _TaskQueueTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    ' Various request processing flags
    <DataMember(Order:=17)>
    Public Property Flags As RequestFlags


    ' compression level used by the agent when responding to us
    '    See AgentConfigFile.Config.CompressLevels configs
    <DataMember(Order:=18)>
    Public Property AgentCompressLevel As Integer


    ' used to determine if regular threads (that talk to FTP paths) should get this
    ' if false, First FTP path of the array of paths is used to look for FTP paths
    <DataMember(Order:=19)>
    Public Property HasFtpActionPath As Boolean


    <DataMember(Order:=20)>
    Public Property ThreadPriority As Threading.ThreadPriority


    ' Maximum network load to maintain.  Set to zero for maximum performance, 1% - 100%
    <DataMember(Order:=21)>
    Public Property MaxNetLoad As Integer


    ' This is in Kbit units, Bytes transferred / PeakBandwidth * 8 / 1024
    <DataMember(Order:=22)>
    Public Property PeakBandwidth As Integer


    ' Maximum data block size to use when transmitting data (read and write requests).
    ' Determined from settings and remote host status that indicates memory is limited.
    <DataMember(Order:=23)>
    Public Property MaxDataBlocksize As Integer

    <DataMember(Order:=24)>
    Public Property BlocksTransmitted As Integer


    <DataMember(Order:=25)>
    Public Property BytesTransmitted As Long


    <DataMember(Order:=26)>
    Public Property BytesCopied As Long


    <DataMember(Order:=27)>
    Public Property TransmissionTime As Double


    <DataMember(Order:=28)>
    Public Property ComServiceAccessName As String

    ' Com Name used to find the Origin service to communicate back with
    ' Used for sending file delta Data back on file changes during copy
    <DataMember(Order:=29)>
    Public Property OriginServiceAccessName As String

    ' Agent log Files registry Key for Subscription (if present, not for subscription paths)
    <DataMember(Order:=30)>
    Public Property AgentReg1 As String

    ' Agent log Files registry Key for target path (if present)
    <DataMember(Order:=31)>
    Public Property AgentReg2 As String

    ' Various use FileInfo (stat) possible retrieved
    <DataMember(Order:=32)>
    Public Property FileUtility As SPIFileUtility

    ' Various use file data possible retrieved, original file time stamp, attribute flags, signature bytes, size, etc
    <DataMember(Order:=33)>
    Public Property FindData As SPIFindData

    ' Various use server info possible retrieved, Compatibility flags, version, chunk size, etc
    <DataMember(Order:=34)>
    Public Property ServerInfo As ServerInfo

    ' Various use file path attribute information possible retrieved, oplock possible available, case sensitive status, etc
    <DataMember(Order:=35)>
    Public Property PathRequest As MELRADEXPathRequest

    ' Various use file volume info data possible retrieved, current usn, whether persistent acl flags, disk size, disk free space
    <DataMember(Order:=36)>
    Public Property VolumeInfo As MELRADEXVolumeInfoData

    ' File block possibly containing signature bytes (bytecompare), source file Crc (for the root path), compressed source file Crc, etc
    <DataMember(Order:=37)>
    Public Property Buffer As FileBuffer

    ' Delta Request, Action and results (list Of deltas)
    <DataMember(Order:=38)>
    Public Property DeltaRequest As DeltaRequest

    ' do not use, use FileUtilty.FileName,
    ' do not remove this, we need to support older cloud versions
    <DataMember(Order:=39)>
    Private _PrimaryFileName As String = ""

    <DataMember(Order:=40)>
    Public Property FileActnFlags As FileActionsFlags

    ''' <summary>
    ''' Captured once at construction as UTC with Unspecified kind. It is serialized, so the
    ''' receiver keeps the sender's creation time. Clones copy it, and MergeUnSerializedMembers
    ''' overwrites it.
    ''' </summary>
    <DataMember(Order:=41)>
    Private m_WhenCreated As Date = DateTime.SpecifyKind(Date.UtcNow, DateTimeKind.Unspecified)

    ' used to store FileActions type information about each path in an file action set
    <DataMember(Order:=42, IsRequired:=True)>
    Public Property ActionPaths As ActionPath()

    ' ComServername of required service.  A typical action file task contains root paths that may be on different servers
    ' there for an base ComServerName is only for the primary root/drive path, note that the corresponding
    ' server info (hostname, port, serviceaccessname) is also used for the ComServerName property
    '   (i.e. The request object fields ComServerName, ComServiceAccessName always correspond to the primary root path
    '    ComServiceAccessName, ComFtpServerPort, ComFtpServerPassiveMode, ComFtpServerTimeout, ComFtpUseTLS, ComFtpMasterPassword
    Private _ComServerName As String
    <DataMember(Order:=43)>
    Property ComServerName As String
        Get
            Return _ComServerName
        End Get
        Set(value As String)
            ' set the value first, ComServerNameUpper property uses the value
            '   when it is non null, to return it's value.
            _ComServerName = value

            ' Note: why ComServerNameUpper is automatically set here:
            '   ComServerServicePath uses UCase(ComServerName), this proves be an bottleneck
            '   since it is called millions of times.  The ComServerNameUpper property is also
            '   used allot as well just taking the cost of storing the UCase ComServerName
            '   as opposed to UCase the value for the Host name was over the period of the sample
            '   of actions in the Data.txt file is 56 ms /sec (11.5% of active time)
            '   versus an UCase and Append of ComServerName is 0 calls per sec (0% of active time)
            '   NOTE: we specifically let the ComServerName be null if the new value is null.
            '   since Null is different that an string that is empty ("")
            '   we can not use ComServerNameUpper alone to test if an value has been assigned.
            If _ComServerName IsNot Nothing Then
                ' ComServerNameUpper is not a DataMember. This setter runs when ComServerName
                ' is deserialized, so the receiver rebuilds it.
                ComServerNameUpper = _ComServerName.ToUpperInvariant()
            Else
                ComServerNameUpper = Nothing
            End If

            '   We always set _ServiceItem to nothing since it is invalid
            '   when the ComServerName changes.  ComServerService uses the
            '   _ServiceItem as an cache of the service item and can
            '   (for subscriptions or file Moves with different root path drives)
            '   over time represent more than one. Each ComServerName property changes.
            ServiceItem = Nothing
        End Set
    End Property

    ' ComServername of Origin (source) service, for copy, move, rename and compare requests.
    '   corresponding Origin Server info (hostname, port, serviceaccessname) is also used for the OriginComServerName property
    <DataMember(Order:=44)>
    Public Property OriginComServerName As String

    ' When true, the agent is host asynchronous communication of this request
    ' to an service bus service.  The communication is filter based, Each agent
    ' maintains an list. (of MAC address based filter item)  that the ServiceBus service uses to
    ' select which agent should process the request.  Agent setup registers an filter item.
    '    Service setup registers an filter item.  For LAN
    ' scenarios.  Each copy and move request then must have the destination service
    ' registered with an agent filter item.
    ' (Thus for LAN scenarios, the ServerName and IP and HostName for an Move request must
    ' be one of the network devices (MAC filters) that the agent registered for.  For all
    ' other copy, move requests (and any forwarded responses to them) the ServerName
    ' must be the same as Origin host name (computer name, or Computer/Service for
    ' multiple services setup on a single agent.
    <DataMember(Order:=45)>
    Public Property ViaServiceBus As Boolean

    ' id used to identify an specific action entry, used for the QueueItems table
    <DataMember(Order:=48)>
    Public Property QueuedActionId As Long

    ' Request order used for preserving request order when NextTaskQueueById is used in the action queue manager
    <DataMember(Order:=49)>
    Public Property RequestOrder As Long

    <DataMember(Order:=50)>
    Public Property OpenRetryDelay As Integer

    ' Used to pass around relay file buffers between pump actions.  There are
    ' relay file buffers to send when an file is opened.  Populated only on file open actions.
    <DataMember(Order:=51)>
    Public Property FileBuffers As List(Of FileBuffer)


    <DataMember(Order:=53)>
    Public Property HubServerName As String

    <DataMember(Order:=54)>
    Public Property SymKey As String

    <DataMember(Order:=55)>
    Public Property SymKeyType As MELRADEXCrypto.Symmetric.Provider

    ' used to determine if UDP protocol is to be used when an UDP channel can be established from client to host
    ' (i.e cloud receives and UDP port from client)
    ' Current version, cloud only supports UDP, or TCP clients connections, not an combination of each
    '  In other words the cloud must run and agent that supports UDP to have Agent in the cloud logged in
    '  using the the resource cloud service account
    ' this is set by agents, propagated by all services and used by Client.  There can be UDP only setups
    ' during an transition from an TCP only agent, to an non mixed agent,  UDP is used if the agent code
    ' is an supporting version (4.9.6 or later) and the licensing on the host supports udp transport
    <DataMember(Order:=56)>
    Public Property UseUdpTransport As Boolean

    ' more request flags
    <DataMember(Order:=57)>
    Public Property Flags2 As RequestFlags2


    ''' <summary>
    ''' Set only through the ComServerName setter, and Nothing when ComServerName is Nothing.
    ''' Writing it directly leaves it out of step with ComServerName.
    ''' </summary>
    Public Property ComServerNameUpper As String

    Private _TaskStartTime As DateTime

    Public Property TaskStartTime As DateTime
        Get
            Return _TaskStartTime
        End Get
        Set(value As DateTime)
            _TaskStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    Private _TaskFinishTime As DateTime

    ' utc time
    Public Property TaskFinishTime As DateTime
        Get
            Return _TaskFinishTime
        End Get
        Set(value As DateTime)
            _TaskFinishTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    Private _JrnlStartTime As DateTime

    ' time of Journal event entry is added to an (PendingRequest) in the journal processing
    Public Property JrnlStartTime As DateTime
        Get
            Return _JrnlStartTime
        End Get
        Set(value As DateTime)
            _JrnlStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    ''' <summary>
    ''' ex is not a DataMember, so it stays in process, while exData travels with the message.
    ''' Clone drops both unless KeepActionResults is set.
    ''' </summary>
    Public Property ex As MELRADEXException

    ' added to allow for an different number of open retries versus file retries
    ' (regular file action) when an server change triggers retries
    ' these are only used during erquest processing, if this flag is read from an file task
    ' that had an open action performed on it, it can be ignored other that the timeout
    Public Property OpenRetriesAllowed As Integer

    Public Property FileRetriesAllowed As Integer

    Public Property FileRetryDelay As Integer


    Public ReadOnly Property IsCopyAction() As Boolean
        Get
            Select Case FileAction
                Case ActionRequests.Copy, ActionRequests.Move, ActionRequests.Compare, ActionRequests.StartDeltaCopy,
                        ActionRequests.SQLBackupDb, ActionRequests.SQLRestoreDb
                    Return True
                Case ActionRequests.ForwardRequest
                    ' For ForwardRequest the forwarded action decides. StartDeltaCopy is not
                    ' in this list, so a forwarded StartDeltaCopy returns False.
                    Select Case ForwardedFileAction
                        Case ActionRequests.Copy, ActionRequests.Move, ActionRequests.Compare,
                            ActionRequests.SQLBackupDb, ActionRequests.SQLRestoreDb
                            Return True
                        Case Else
                            Return False
                    End Select
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Private _EventTime As DateTime

    Public Property EventTime As DateTime
        Get
            Return _EventTime
        End Get
        Set(value As DateTime)
            _EventTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    Public Property JrnlItemNumber As Integer

    ' allows job template pass on information to the next job in an chain, file processing any depth
    ' set to file task Pending.JobWorkflowState value
    Public Property JobState As Object

    ' allows for passing an file task through the queing while
    '  referencing an specific (service) object
    Public Property ServiceItem As Object

    Public Property SourceId As Guid


    ''' <summary>
    ''' Setting this also rewrites Flags and the FileName of every ActionPaths entry. A name of
    ''' "." or one ending in "*" (for example "*.log") sets FolderScan. Any other name clears
    ''' FolderScan and keeps every other bit, because the mask in the Else branch lists every
    ''' other RequestFlags member. A flag added to RequestFlags later must be added to that
    ''' mask, or setting a plain file name will clear it. The value must not be Nothing: Nothing
    ''' = "." is False in Visual Basic, so EndsWith is then called on Nothing. Deserialization
    ''' writes _PrimaryFileName directly, so none of this runs then, and Flags and ActionPaths
    ''' keep their transmitted values.
    ''' </summary>
    Public Property PrimaryFileName As String
        Get
            ' return the file name form the file util (this is the source file name for
            '   this request)
            Return _PrimaryFileName
        End Get
        Set(value As String)
            ' save the file name in the file util (this is the source file name for
            '   this request)
            _PrimaryFileName = value

            ' Note, 12/17/2018: changed this to match FileUtility.IsFolder so that
            ' we have the primary file name and file properties in sync
            If _PrimaryFileName = "." OrElse _PrimaryFileName.EndsWith("*") Then
                ' This request is to scan for files satisfying the name
                ' all or last character is the wildcard character "*"
                Flags = Flags Or RequestFlags.FolderScan

            Else
                ' verify we are no flagging file actions to scan folder
                Flags = Flags And (RequestFlags.CompareOneCRC Or RequestFlags.CompareBytes Or RequestFlags.TransmitTaskIdHeader Or RequestFlags.TransmitTaskIdRHeader Or RequestFlags.IgnoreFileResumes Or RequestFlags.DoNotLogAction Or
                    RequestFlags.CopyReparseStream Or RequestFlags.FileLockHeld Or RequestFlags.MultiChanges Or RequestFlags.RetryFileEvent Or RequestFlags.CopyWhileLocked Or RequestFlags.RequestWasSplit Or RequestFlags.PreserveRequestOrder Or
                    RequestFlags.PathDroppedDuringProcessing Or RequestFlags.DeleteTempFilesOnClose Or RequestFlags.ScanReasonFlags Or RequestFlags.AllowFolderDelete Or RequestFlags.IsResponse Or RequestFlags.DelayFileCopies Or RequestFlags.HashSHA512Crypto Or RequestFlags.HashSHA256Crypto Or RequestFlags.ForBackupFile Or RequestFlags.SymKeyForDecryt Or
                    RequestFlags.ForArchiveThin)
            End If

            ' ActionPaths must not be Nothing and must have no Nothing entries here. New()
            ' gives an empty array, and New(NumPaths) fills every slot. Every path gets the
            ' same name, so any per-path FileName must be set after this.
            For Each AP As ActionPath In ActionPaths
                AP.FileName = _PrimaryFileName
            Next
        End Set
    End Property


    ' True when file task represents an folder scan, false when it represents on file all or one file matching the PrimaryFileName
    ReadOnly Property IsFolderScan() As Boolean
        Get
            Return (Flags And RequestFlags.FolderScan) <> 0
        End Get
    End Property

    ' IdxRel of the path which of the compare and action paths that started this action (FileTaskRequest)
    '  same value as WatchedFileItem.IdxRel, used to help identify result file names
    '
    Public Property IdxRel As Integer

    ' NodeItemId is an ID identifying the (local windows) file system item (file, folder, hard Link) on idxrel volume.
    ' Most on an folder creates a single NodeItemId value shared on the origin idxrel and master idxrel
    ' however, file Copy actions to an known changed folder, creates two different NodeItemId Values.
    ' used only to identify what file system object and Link was source of an monitor (event exclude)  or criteria (exclude gui command filter rule)
    Public Property NodeItemId As String

    ' Needed for correct processing of USN entries.  Stores last rule id for matched file name
    Public Property RuleNum As Integer

    ' Journal event type used in event logging
    ' MonitorChangeEvents.Printable useful for ADS streams stuff, fileNotFound, exists alright
    Public Property ChangeEvent As MonitorChangeEvents

    '  same values us UsnMonitorItem.Reason
    Public Property MonReason As USN_ReasonCodes

    ' set to MELRADEXBase.EventCategory value, otherwise holds the native error code (for regular file system eventlogger events (win32 errors message translation)
    Public Property RetryReason As MELRADEXBase.EventCategory

    ' Note that for retry events, the monitor begins processing immediately, thus this is only used
    ' when the QueuedScan is active
    Public Property TriggerPathIdx As Integer

    ' using an Archive ID, allows for an central command listing on activate and handling on the Primary Monitor
    ' using Archive ID 6
    Public Property QID As Guid


    ' set to the primary path with an open Node Item (with Excludable events)
    '   that are causing exclusions from syncing
    Public Property NodeInUseConflicts As List(Of String)

    ' set to True, by JournalManager.ProcessDirectory and FileUtility.ScannerRoutine
    '   so that events using ProcessingFileEvent = False, skip over the Node in Use check
    '   for monitor events when processing QueuedScan items.  This is required to prevent
    '   queued deleted item from causing the Node is Used Occurrences line items.
    '   Ignore in Serialization.  In-proc use only
    Public Property FromQueuedScan As Boolean

    '  in proc only, value holds the current FileActions Row for an Action Queue Entry
    '   set in Action Queue Starting calls.
    ' to work with VB6, declared as an variant == Data.DataRow
    Public Property FileActionsRow As Object

    '  priority value for Next task queue of requests by Id
    Public Property QueuePriority As Short


    ReadOnly Property WhenCreated() As Date
        Get
            Return m_WhenCreated
        End Get
    End Property


    Friend ReadOnly Property InstanceId() As Long
    Private Shared s_InstanceId As Long
    Public Shared SerializedOverheadSize As Integer = 2800 ' measured with SharedHelper.SerializedSize

    ''' <summary>
    ''' Dates start at DBDateZero, and ActionPaths is an empty array rather than Nothing, so
    ''' loops over ActionPaths and the PrimaryFileName setter work.
    ''' </summary>
    Public Sub New()
        SymKeyType = MELRADEXCrypto.Symmetric.Provider.AEAD_AES_256_GCM
        QueuePriority = 100
        TaskQueueTime = MELRADEXBase.DBDateZero
        SourcePathIdx = -1
        ReDim ActionPaths(-1)
        OriginFileTaskId = Nothing
        DestinationFileTaskId = Nothing
        TriggerPathIdx = -1
        EventTime = MELRADEXBase.DBDateZero
        JrnlStartTime = MELRADEXBase.DBDateZero
        TaskStartTime = MELRADEXBase.DBDateZero
        TaskFinishTime = MELRADEXBase.DBDateZero
        ' Interlocked keeps InstanceId unique and increasing across threads in the process,
        ' and it is the last tie-break in RequestKey. Neither it nor QueuePriority is a
        ' DataMember, and DataContractSerializer does not run constructors. A deserialized
        ' request therefore has InstanceId 0 and QueuePriority 0, which sorts ahead of the
        ' default 100 until it is set.
        InstanceId = System.Threading.Interlocked.Increment(s_InstanceId)
    End Sub

    ''' <summary>
    ''' Creates NumPaths ActionPath objects at indices 0 to NumPaths - 1, and NumPaths 0 gives
    ''' an empty array. The date members are not set to DBDateZero here and keep Date's default
    ''' value.
    ''' </summary>
    Public Sub New(NumPaths As Integer)
        SymKeyType = MELRADEXCrypto.Symmetric.Provider.AEAD_AES_256_GCM
        QueuePriority = 100
        SourcePathIdx = -1
        TriggerPathIdx = -1
        ReDim ActionPaths(NumPaths - 1)
        OriginFileTaskId = Nothing
        DestinationFileTaskId = Nothing
        InstanceId = System.Threading.Interlocked.Increment(s_InstanceId)
        For aIdx As Integer = 0 To UBound(ActionPaths)
            ActionPaths(aIdx) = New ActionPath()
        Next
    End Sub

    ''' <summary>
    ''' Used to create an string that represents this FileRequest object
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return ToString(LogDetailLevels.None)
    End Function
    ''' <summary>
    ''' Used to create an string that represents this FileRequest object
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function ToString(DetailLevel As LogDetailLevels) As String
        Dim result As New StringBuilder(4096)
        With result
            .Append("FileTaskRequest ")

            .Append("FileAction=")
            .Append(FileAction.ToString)
            .Append(", ForwardedFileAction=")
            .Append(ForwardedFileAction.ToString)
            .AppendFormat(", ViaServiceBus={0}", ViaServiceBus)
            If SharedHelper.TraceSerializedSizes Then
                Dim ser As Integer = SharedHelper.SerializedSize(Of FileTaskRequest)(Me)
                .AppendFormat(", SerializedSize={0:n0}", ser)
            End If
            .Append(Environment.NewLine)
            .AppendFormat("    IdxRel={0:n0}", IdxRel)
            .Append(", Subfolder=")
            .Append(Subfolder)
            .Append(", PrimaryFileName=")
            .Append(PrimaryFileName)

            .Append(Environment.NewLine)
            .Append("    IsFolder=")
            .Append(IsFolder.ToString)
            .Append(", NodeItemId=")
            .Append(NodeItemId)
            .Append(", AgentCompressLevel=")
            .Append(AgentCompressLevel.ToString)
            .Append(", HasFtpActionPath=")
            .Append(HasFtpActionPath.ToString)
            .AppendFormat(", JrnlItemNumber={0}", JrnlItemNumber)
            .Append(Environment.NewLine)
            .Append("    ChangeEvent=")
            .Append(ChangeEvent.ToString)
            .Append(", MonReason=")
            .Append(MonReason.ToString)
            .Append(", TriggerPathIdx=")
            .Append(TriggerPathIdx)
            .Append(", QID=")
            .Append(QID.ToString)
            .Append(", FromQueuedScan=")
            .Append(FromQueuedScan.ToString)

            If NodeInUseConflicts IsNot Nothing Then
                For Each pth As String In NodeInUseConflicts
                    .Append(Environment.NewLine)
                    .AppendFormat("    NodeInUseConflict={0}", pth)
                Next
            End If

            .Append(Environment.NewLine)
            .AppendFormat("    FileRetriesAllowed={0:n0}", FileRetriesAllowed)
            .AppendFormat(", FileRetriesAttempted={0:n0}", FileRetriesAttempted)
            .AppendFormat(", FileRetryDelay={0:n0}", FileRetryDelay)
            .AppendFormat(", OpenRetriesAllowed={0:n0}", OpenRetriesAllowed)
            .AppendFormat(", OpenRetriesAttempted={0:n0}", OpenRetriesAttempted)
            .AppendFormat(", OpenRetryDelay={0:n0}", OpenRetryDelay)

            .Append(Environment.NewLine)
            .AppendFormat("    RequestOrder={0:n0}", RequestOrder)

            .AppendFormat(", RetryReason={0}", RetryReason)
            .Append(", WhenToProcess=")
            .Append(WhenToProcess.ToString)
            .AppendFormat(", EventTime={0:yyyy-MM-dd HH:mm:ss}", EventTime)
            .Append(", WhenCreated=")
            .Append(WhenCreated.ToString)
            .AppendFormat(", InstanceId={0:n0}", InstanceId)
            .Append(Environment.NewLine)
            .AppendFormat("    JrnlStartTime={0:yyyy-MM-dd HH:mm:ss}", JrnlStartTime)
            .AppendFormat(", TaskQueueTime={0:yyyy-MM-dd HH:mm:ss}", TaskQueueTime)
            .AppendFormat(", TaskStartTime={0:yyyy-MM-dd HH:mm:ss}", TaskStartTime)
            .AppendFormat(", TaskFinishTime={0:yyyy-MM-dd HH:mm:ss}", TaskFinishTime)

            .Append(Environment.NewLine)
            .Append("    RuleNum=")
            .Append(RuleNum.ToString)
            .Append(", SourcePathIdx=")
            .Append(SourcePathIdx.ToString)
            .Append(", FileActnFlags=")
            .Append(FileActnFlags.ToString)
            .Append(Environment.NewLine)
            .AppendFormat("    Flags={0}", Flags)
            .AppendFormat(", Flags2={0}", Flags2)

            .Append(Environment.NewLine)
            .Append("    MaxNetLoad=")
            .Append(MaxNetLoad.ToString)
            .AppendFormat(", MaxDataBlocksize={0:n0}", MaxDataBlocksize)
            .AppendFormat(", PeakBandwidth={0:n0}", PeakBandwidth)
            .AppendFormat(", QueuePriority={0:n0}", QueuePriority)
            .Append(Environment.NewLine)
            .AppendFormat("    BlocksTransmitted={0:n0}", BlocksTransmitted)
            .AppendFormat(", BytesTransmitted={0:n0}", BytesTransmitted)
            .AppendFormat(", BytesCopied={0:n0}", BytesCopied)
            .AppendFormat(", TransmissionTime={0:n2}", TransmissionTime)

            .Append(Environment.NewLine)
            .Append("    ComServerName=")
            .Append(ComServerName)
            .Append(", ComServiceAccessName=")
            .Append(ComServiceAccessName)
            ' The key text is never written to the log; only its presence and type are.
            If Len(SymKey) > 0 Then
                .AppendFormat(", SymKey=(Present), SymKeyType={0}", SymKeyType)
            End If

            .Append(Environment.NewLine)
            .Append("    OriginComServerName=")
            .Append(OriginComServerName)
            .Append(", OriginServiceAccessName=")
            .Append(OriginServiceAccessName)
            .AppendFormat(", HubServerName={0}", HubServerName)
            .AppendFormat(", UseUdpIfAvailable={0}", UseUdpTransport)

            .Append(Environment.NewLine)
            .AppendFormat("    SourceId={0}", SourceId)
            .Append(", AgentReg1=")
            ' Only the first two characters are logged, followed by "...". Values of two
            ' characters or fewer, or Nothing, log nothing after the label.
            If Len(AgentReg1) > 2 Then
                .AppendFormat("{0}...", AgentReg1.Substring(0, 2))
            End If
            .Append(", AgentReg2=")
            If Len(AgentReg2) > 2 Then
                .AppendFormat("{0}...", AgentReg2.Substring(0, 2))
            End If

            .Append(Environment.NewLine)
            .AppendFormat("    RequestId={0}", RequestId.ToString)
            .AppendFormat(", OriginFileTaskId={0}", OriginFileTaskId.ToString)

            .Append(Environment.NewLine)
            .AppendFormat("    DestinationFileTaskId={0}", DestinationFileTaskId.ToString)
            .AppendFormat(", ParentRequestId={0}", ParentRequestId.ToString)

            .Append(Environment.NewLine)
            .AppendFormat("    JobDisplayId={0}, JobId={1}, QueuedActionId={2:n0}", JobDisplayId, JobId.ToString, QueuedActionId)
            If FileActionsRow Is Nothing Then
                .Append(", FileActionsRow=(Nothing)")
            Else
                .Append(", FileActionsRow=(Present)")
            End If

            ' ex takes precedence, and exData is printed only when ex is Nothing.
            If ex IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append("ex=")
                .Append(ex.ToString)
            ElseIf exData IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append("exdata=")
                .Append(exData.ToString)
            End If

            If FileUtility IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append(FileUtility.ToString)
            End If

            If FindData IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append(FindData.ToString)
            End If


            If PathRequest IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append(PathRequest.ToString)
            End If

            If ServerInfo IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append(ServerInfo.ToString)
            End If

            If VolumeInfo IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append(VolumeInfo.ToString)
            End If


            If Buffer IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append(Buffer.ToString)
            End If

            If FileBuffers IsNot Nothing Then
                For Each bf As FileBuffer In FileBuffers
                    .Append(Environment.NewLine)
                    .Append(Environment.NewLine)
                    .Append(bf.ToString)
                Next
            End If

            If DeltaRequest IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .Append(DeltaRequest.ToString)
            End If

            ' Nothing entries are skipped in the listing, but Length counts them.
            If ActionPaths IsNot Nothing AndAlso ActionPaths.Length > 0 Then
                .Append(Environment.NewLine)
                .Append(Environment.NewLine)
                .AppendFormat("ActionPaths.Length={0:n0}", ActionPaths.Length)
                For Each ap As ActionPath In ActionPaths.Where(
                    Function(apItem As ActionPath) As Boolean
                        Return apItem IsNot Nothing
                    End Function)
                    If ap IsNot Nothing Then
                        .Append(Environment.NewLine)
                        .Append(ap.ToString(0, DetailLevel))
                        .Append(Environment.NewLine)
                    End If
                Next
            End If


            .Append(Environment.NewLine)

            Return result.ToString

        End With
    End Function


    ' similar to clone except, all public members of the file task are copied exactly
    '    and cloned when IClonable, array field, or object fields/members
    Public Function CloneExact() As FileTaskRequest
        ' Unlike Clone, this keeps RequestId, ForwardedFileAction, error data, path results
        ' and statistics. Reference members are deep-copied. NodeInUseConflicts, JobState and
        ' FileTaskRequestNode are still shared, so the copy's FileTaskRequestNode points at
        ' this request's node. InstanceId is copied.
        Dim ft As FileTaskRequest = Me.MemberwiseClone

        With ft

            ' keep the ServiceItem reference, do not copy the FileActionsRow object reference
            .ServiceItem = ServiceItem
            ' The copy starts with no FileActionsRow, while ServiceItem stays the same
            ' reference.
            .FileActionsRow = Nothing

            ' clone the ActionPaths array
            If ActionPaths IsNot Nothing Then
                ReDim .ActionPaths(UBound(ActionPaths))
                For apIdx As Integer = 0 To UBound(.ActionPaths)
                    If ActionPaths(apIdx) IsNot Nothing Then
                        .ActionPaths(apIdx) = ActionPaths(apIdx).Clone
                    End If
                Next
            End If

            ' file task errors
            If exData IsNot Nothing Then
                .exData = exData.Clone
            End If
            If ex IsNot Nothing Then
                .ex = ex.Clone
            End If

            ' objects containing Reference data
            If FileUtility IsNot Nothing Then
                .FileUtility = FileUtility.Clone()
            End If
            If FindData IsNot Nothing Then
                .FindData = FindData.Clone()
            End If
            If ServerInfo IsNot Nothing Then
                .ServerInfo = ServerInfo.Clone()
            End If
            If PathRequest IsNot Nothing Then
                .PathRequest = PathRequest.Clone()
            End If
            If VolumeInfo IsNot Nothing Then
                .VolumeInfo = VolumeInfo.Clone()
            End If
            If Buffer IsNot Nothing Then
                .Buffer = Buffer.Clone()
            End If
            If DeltaRequest IsNot Nothing Then
                .DeltaRequest = DeltaRequest.Clone
            End If


            If FileBuffers IsNot Nothing Then
                .FileBuffers = New List(Of FileBuffer)(FileBuffers.Count)
                For Each bf As FileBuffer In FileBuffers
                    ' FileBuffers entries must not be Nothing, since Clone is called on each
                    ' one.
                    .FileBuffers.Add(bf.Clone)
                Next
            End If

        End With

        Return ft

    End Function


    ' used when we want to start an new request and re-process the new FileTaskRequest after an delay
    ' used after service changes have occurred
    Public Function Clone(
                     Optional ForRetry As Boolean = False,
                     Optional KeepActionResults As Boolean = False,
                     Optional KeepStats As Boolean = False
                         ) As FileTaskRequest
        ' MemberwiseClone copies every field, and then only ActionPaths is deep-copied.
        ' FileUtility, FindData, ServerInfo, PathRequest, VolumeInfo, Buffer, DeltaRequest,
        ' FileBuffers, NodeInUseConflicts, JobState and FileTaskRequestNode stay shared with
        ' this request. Call CloneReferences on the result before changing any of them
        ' independently. InstanceId is copied, so RequestKey cannot tell the clone from this
        ' request unless QueuePriority or WhenToProcess differ.
        Dim ft As FileTaskRequest = Me.MemberwiseClone

        With ft

            ' keep the ServiceItem reference, do not copy the FileActionsRow object reference
            .ServiceItem = ServiceItem
            .FileActionsRow = Nothing

            .RequestId = Guid.NewGuid
            ' Resetting ForwardedFileAction means a cloned ForwardRequest reports IsCopyAction
            ' False until it is set again.
            .ForwardedFileAction = ActionRequests.None

            .ParentRequestId = ParentRequestId
            ' Keeps the root of a retry chain. A request with no parent becomes the parent of
            ' its clone, and a clone of that clone keeps the same parent. For example, A (no
            ' parent) cloned to B gives B.ParentRequestId = A, and B cloned to C gives
            ' C.ParentRequestId = A as well.
            If .ParentRequestId = Guid.Empty Then
                .ParentRequestId = RequestId
            End If

            ' clone the ActionPaths array
            If ActionPaths IsNot Nothing Then
                ReDim .ActionPaths(UBound(ActionPaths))
                For apIdx As Integer = 0 To UBound(.ActionPaths)
                    If ActionPaths(apIdx) IsNot Nothing Then
                        .ActionPaths(apIdx) = ActionPaths(apIdx).Clone
                    End If
                Next
            End If

            ' file task errors
            If KeepActionResults Then
                ' When results are kept, the exception objects are shared with this request,
                ' not cloned.
                .ex = ex
                .exData = exData
            Else
                .ex = Nothing
                .exData = Nothing
            End If

            ' Transfer counters start at zero unless KeepStats is set, and each path's
            ' BytesDeleted and CopyStats are reset with them.
            If Not KeepStats Then
                .BlocksTransmitted = 0
                .BytesCopied = 0
                .BytesTransmitted = 0
                .TransmissionTime = 0
            End If

            ' see if we have data in arrays of action paths objects
            If ActionPaths IsNot Nothing Then
                For Idx As Integer = 0 To UBound(.ActionPaths)
                    If .ActionPaths(Idx) IsNot Nothing Then
                        With .ActionPaths(Idx)
                            ' With ForRetry, paths that asked for a retry or open retry, and
                            ' the source path, become Busy with no ResultEx. Every other path
                            ' is left as ActionPath.Clone returned it. KeepActionResults has
                            ' no effect on path results in this branch.
                            If ForRetry Then
                                ' when ForRetry is used then flagged paths can not be re-used
                                If ActionPaths(Idx).ActionResult = ActionPath.ActionResults.NeedsRetry OrElse
                                        ActionPaths(Idx).ActionResult = ActionPath.ActionResults.NeedsOpenRetry OrElse
                                        ActionPaths(Idx).IsSourcePath Then
                                    .ActionResult = ActionPath.ActionResults.Busy
                                    .ResultEx = Nothing
                                End If
                            Else
                                ' Without ForRetry, each path's result is either copied or
                                ' reset to NoAction, and ResultEx is always cleared.
                                If KeepActionResults Then
                                    .ActionResult = ActionPaths(Idx).ActionResult
                                    .ResultEx = Nothing
                                Else
                                    .ActionResult = ActionPath.ActionResults.NoAction
                                    .ResultEx = Nothing
                                End If
                            End If
                            If Not KeepStats Then
                                .BytesDeleted = 0
                                .CopyStats = Nothing
                            End If
                            If Not KeepActionResults Then
                                .NewFileName = ""
                            End If
                            ' HasFtpActionPath is only raised here, never cleared. It starts
                            ' from the copied value and becomes True if any FTP path ends up
                            ' Busy.
                            ft.HasFtpActionPath = ft.HasFtpActionPath Or (.IsFTP And (.ActionResult = ActionPath.ActionResults.Busy))
                        End With
                    End If
                Next
            End If

        End With
        Return ft
    End Function


    ' used to clone but replace the FileBuffer, DeltaRequest, FindData, and FileUtility object references
    ' associated with this FileTaskRequest.  Thus we can queue this file task request for async IO processing,
    ' using a new (possibly recycled) Deep cloned set of objects.  (with separte memory area for
    ' transport buffer, signature buffers, enumerations and Deltas.
    ' Clone then CloneReferences allows us to
    '   clone for an for an activity on an compute thread, while using the current buffer
    '   for
    Public Sub CloneReferences(Destination As FileTaskRequest)
        ' Destination, as after Clone, gets this RequestId and fresh copies of the reference
        ' members, so its buffers can be used apart from this request's. Buffer and each
        ' FileBuffers entry also receive CloneReferences. ActionPaths and ex are not touched,
        ' and members that are Nothing here are left as they are on Destination. Destination
        ' must not be Nothing.
        With Destination
            .RequestId = Me.RequestId
            If Buffer IsNot Nothing Then
                .Buffer = Buffer.Clone
                Buffer.CloneReferences(.Buffer)
            End If


            If DeltaRequest IsNot Nothing Then
                .DeltaRequest = DeltaRequest.Clone
            End If

            If FileBuffers IsNot Nothing Then
                .FileBuffers = New List(Of FileBuffer)(FileBuffers.Count)
                ' FileBuffers entries must not be Nothing, since Clone and CloneReferences are
                ' called on each one.
                For Each bf As FileBuffer In FileBuffers
                    Dim b As FileBuffer = bf.Clone
                    bf.CloneReferences(b)
                    .FileBuffers.Add(b)
                Next
            End If


            If FileUtility IsNot Nothing Then
                .FileUtility = FileUtility.Clone
            End If
            If FindData IsNot Nothing Then
                .FindData = FindData.Clone
            End If
            If PathRequest IsNot Nothing Then
                .PathRequest = PathRequest.Clone
            End If
            If ServerInfo IsNot Nothing Then
                .ServerInfo = ServerInfo.Clone
            End If
            If VolumeInfo IsNot Nothing Then
                .VolumeInfo = VolumeInfo.Clone
            End If

            If exData IsNot Nothing Then
                .exData = exData.Clone
            End If

        End With

    End Sub


    ''' <summary>
    ''' Default property, so request(i) is the same as request.FullPath(i). Parts are joined
    ''' with no separator added, so RootPath and Subfolder must end with one. RootPath
    ''' "C:\Data\", Subfolder "Docs\" and PrimaryFileName "a.txt" give "C:\Data\Docs\a.txt".
    ''' ActionPaths must not be Nothing, and a PathIndex outside it throws. Only a Nothing entry
    ''' yields placeholder text.
    ''' </summary>
    Default Public ReadOnly Property FullPath(PathIndex As Integer, Optional ForPath As Boolean = False) As String
        Get
            Dim RootPath As String = $"[Unknown Root Idx {PathIndex}]"

            Dim InvalidPathIndex As Boolean = True
            If ActionPaths(PathIndex) IsNot Nothing Then
                RootPath = ActionPaths(PathIndex).RootPath
                InvalidPathIndex = False
            End If

            ' ForPath, or an empty RootPath, uses the path's own FileName; otherwise
            ' PrimaryFileName is used. A Nothing entry reaches "[PathIndex Invalid]" only when
            ' ForPath is True. Otherwise the result is the "[Unknown Root Idx n]" text
            ' followed by Subfolder and PrimaryFileName.
            If ForPath OrElse String.IsNullOrEmpty(RootPath) Then
                If Not InvalidPathIndex Then
                    Return RootPath & Subfolder & ActionPaths(PathIndex).FileName
                Else
                    Return RootPath & Subfolder & "[PathIndex Invalid]"
                End If
            Else
                Return RootPath & Subfolder & PrimaryFileName
            End If
        End Get
    End Property


    ' used to merge public information, and fields not serialized information to an current (Origin source NOT Destination)
    ' fileTaskRequest. using
    '  this routine and the destination services.DoConfigRequest,
    '  DoFileTask, The new destination FileTask request can TASK.MergeUnserialized members can be
    '  merged with an Origination T
    Public Sub MergeUnSerializedMembers(SourceFileTask As FileTaskRequest)
        ' Copies the in-process members that do not travel with the message from
        ' SourceFileTask, plus WhenCreated. QueuePriority, InstanceId, ServiceItem, JobState,
        ' SourceId, ex and FileTaskRequestNode are not copied. NodeInUseConflicts becomes the
        ' same list object as the source's. SourceFileTask must not be Nothing.
        With SourceFileTask
            EventTime = .EventTime
            JrnlItemNumber = .JrnlItemNumber
            FileRetriesAllowed = .FileRetriesAllowed
            FileRetryDelay = .FileRetryDelay
            OpenRetriesAllowed = .OpenRetriesAllowed

            JrnlStartTime = .JrnlStartTime
            TaskStartTime = .TaskStartTime
            TaskFinishTime = .TaskFinishTime

            IdxRel = .IdxRel
            NodeItemId = .NodeItemId
            RuleNum = .RuleNum
            ChangeEvent = .ChangeEvent

            MonReason = .MonReason
            TriggerPathIdx = .TriggerPathIdx
            QID = .QID

            FromQueuedScan = .FromQueuedScan

            m_WhenCreated = .WhenCreated
            NodeInUseConflicts = .NodeInUseConflicts

            ' An existing FileActionsRow is kept. The source's row is taken only when this
            ' request has none.
            If FileActionsRow Is Nothing Then
                FileActionsRow = .FileActionsRow
            End If
        End With
    End Sub

#Region "IComparable"

    Public Function CompareTo(other As FileTaskRequest) As Integer Implements IComparable(Of FileTaskRequest).CompareTo
        ' Lower QueuePriority sorts first, so 50 comes before 100. Ties go to the earlier
        ' WhenToProcess, which is compared only when both values are after DBDateZero, and
        ' then to the lower RequestOrder. Reading WhenToProcess can stamp the current time on
        ' either request, so comparing can change them. other must not be Nothing.
        Dim result As Integer = QueuePriority.CompareTo(other.QueuePriority)
        If result = 0 Then
            If WhenToProcess > MELRADEXBase.DBDateZero AndAlso other.WhenToProcess > MELRADEXBase.DBDateZero Then
                result = WhenToProcess.CompareTo(other.WhenToProcess)
            End If
            If result = 0 Then
                result = RequestOrder.CompareTo(other.RequestOrder)
            End If
        End If
        Return result
    End Function

    Structure RequestKey
        Implements IComparable(Of RequestKey)

        Public Property QueuePriority As Short
        Public Property WhenToProcess As Date
        Public Property InstanceId As Long

        ''' <summary>
        ''' Orders the same way as FileTaskRequest.CompareTo, but the last tie-break is
        ''' InstanceId instead of RequestOrder. The key is a snapshot. Its WhenToProcess is a
        ''' plain stored value with no stamping, and later changes to the request's
        ''' QueuePriority or WhenToProcess do not reach it. A key held by a sorted collection
        ''' must be removed and re-added around such a change.
        ''' </summary>
        Public Function CompareTo(other As RequestKey) As Integer Implements IComparable(Of RequestKey).CompareTo
            Dim result As Integer = QueuePriority.CompareTo(other.QueuePriority)
            If result = 0 Then
                If WhenToProcess > MELRADEXBase.DBDateZero AndAlso other.WhenToProcess > MELRADEXBase.DBDateZero Then
                    result = WhenToProcess.CompareTo(other.WhenToProcess)
                End If
                If result = 0 Then
                    result = InstanceId.CompareTo(other.InstanceId)
                End If
            End If
            Return result
        End Function
    End Structure

    Public ReadOnly Property RequestKeyValue As RequestKey
        Get
            ' Reading WhenToProcess here stamps the request itself if the value was unset.
            Return New RequestKey With {.QueuePriority = QueuePriority, .WhenToProcess = WhenToProcess, .InstanceId = InstanceId}
        End Get
    End Property


#End Region

    ''' <summary>
    ''' Node created when inserted into a pending file task requests linked list
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FileTaskRequestNode As LinkedListNode(Of FileTaskRequest)

#Region "Enums"
    ''' <summary>
    ''' DataContractSerializer writes enum members by name, so renaming a member breaks
    ''' deserialization on the other side even if its number stays the same.
    ''' </summary>
    Public Enum ActionRequests
        None
        Copy
        Move
        Delete
        Alter
        Rename
        ArchiveAdd
        ArchiveDelete
        ArchiveAlter
        Compare
        Create
        FileExists
        FolderExists
        OpenFile
        CloseFile
        CloseFileSuccess
        ReadFileBlock
        WriteFileBlock
        StartDeltaCopy
        DeltaRequest
        ReturningDeltas
        JournalEvent
        JournalEventBusy
        ''' <summary>
        ''' Members after FindData continue from 30: ServerInfo 31, FileUtility 36,
        ''' ForwardRequest 42, ExecuteStartScript 46, CancelRequest 50. These match the numbers
        ''' in the comments, and inserting or reordering members shifts them. Values 23 to 29
        ''' are not assigned.
        ''' </summary>
        FindData = 30       ' 30 -- used by findfirstfile on stream connections
        ServerInfo
        PathInfo
        VolumeInfo
        PrepareForCopy
        ConnectToPath
        FileUtility      ' 36 -- used by getFileStat on stream connections
        PauseCopyBlockSends
        ResumeCopyBlockSends
        CopyBlockError
        CancelFileActions
        SQLBackupDb
        ForwardRequest      ' 42 used to forward requests (in this case mainly response actions)
                            ' across services rather than have clients decide what to re-initiate.
                            ' receiving service will make a copy of the message and then set its
                            ' fields to the contents of the forwarded info in the requests.
                            ' the forwarded member of the request contains the action
                            ' item (fileAction),
        RefreshConfig
        SQLRestoreDb
        CancelJobTasks
        ExecuteStartScript ' 46
        ExecuteEndScript ' 47
        ResendBlock ' 48, invoke an block request event, used during delta copy processing
        DeleteTempFiles 'used pump service level tasks
        CancelRequest ' 50 Sub folder delete file tasks
        ArchiveDeleteDir
        ArchiveAlterDir
    End Enum

    <Flags>
    Public Enum FileActionsFlags As Integer
        None = 0
        HasSubs = &H1   ' indicates folder has subs (so end user can browse to them)
        MultRules = &H2   ' has more than one rule (in case user wants to include/exclude items manually)
        Folder = &H4   ' indicates this action is for a folder.
        RuleParent = &H8 ' some files might be listed to inherit actions from its parents
        Actions = &H10 ' Set when an action is for this file/folder this flag gets cleared when actions clear after a synchronization
        DontScan = &H40
        UnNestDir = &H80
        Overridden = &H1000
        NoRuleApplies = &H2000
        SkipTemporaryFiles = &H4000
        SkipHiddenSystemFiles = &H8000
        IsRestoreCopyAction = &H10000
        UsesUNCConnection = &H20000
        ''' <summary>
        ''' &amp;H80000000 is the sign bit of Integer, so Folder2 is negative. It is a separate
        ''' bit from Folder (&amp;H4). ForArchiveThin in RequestFlags is the same bit.
        ''' </summary>
        Folder2 = &H80000000 ' indicates this action is for a folder.
    End Enum

    ' request control flags
    <Flags>
    Public Enum RequestFlags As Integer
        None = 0
        CompareOneCRC = &H1 ' only compare a portion of an existing file
        CompareBytes = &H2 ' Compare each of the bytes directly
        TransmitTaskIdHeader = &H4 ' flag to Read File Block requests to prevent sending of file header data (to client in cloud)
        TransmitTaskIdRHeader = &H8 ' flag to Read File Block requests to prevent sending of file source data.
        IgnoreFileResumes = &H10 ' if set then abort on File access errors and or Network related errors
        FolderScan = &H20   ' this file task is for an folder or wild card file pattern (thus should include scan stats on completion)
        DoNotLogAction = &H40 ' set when logging and actions should be ignored
        CopyReparseStream = &H80   ' find Data calls need to retrive reparse information
        FileLockHeld = &H100 ' lock is held (and was obtained by the a journal action) (this is an ServiceLevel Actino, FileLevelAction flag is also set)
        MultiChanges = &H200 ' set if this event has multiple changes and is not the last event.
        RetryFileEvent = &H400 ' when set an server busy (file resource busy or openRetry errors is retried instead of failed, (without the flag an Socket error and File open errors lead to simple failure and not a retry.
        CopyWhileLocked = &H800 ' under windows copy while locking the file using locktype, FILE_SHARE_READ|FILE_SHARE_WRITE
        RequestWasSplit = &H1000 ' used to prevent obligation of the original pair of an copy or delete Request that was split
        PreserveRequestOrder = &H2000 ' set for file events, and bypasses JitTaskDeltaLimit handling which will shorten the eventTime - Utc Now time.
        PathDroppedDuringProcessing = &H4000 ' used to indicate an move or copy target had dis-appeard prior to allowing the move or copy to complete (so we can update the remote cloud peered status)
        DeleteTempFilesOnClose = &H8000  ' NOT currently supported
        ''' <summary>
        ''' Scan reasons are numbers inside this mask, not independent bits, so read them with
        ''' (Flags And ScanReasonFlags) = ScanReason_X and not with HasFlag. For example Flags
        ''' &amp;H30020 masks to &amp;H30000, ScanReason_RetryPathTooLong, yet
        ''' HasFlag(ScanReason_ArchiveThin) is also True for it. Only one reason fits at a time:
        ''' OR-ing ArchiveThin and NoJournal gives RetryPathTooLong. Clear the mask before
        ''' setting a new reason.
        ''' </summary>
        ScanReasonFlags = &HFF0000  ' mask Flags value with this value to get an solid (or out zero) value that represents the scan reason
        ScanReason_ArchiveThin = &H10000   ' scan flags added to indicate a backup or monitor event caused an file scan for thin archive maintenance 
        ScanReason_NoJournal = &H20000  ' scan flags added to indicate an (long) file scan was initiated when no active journal monitoring was taking place
        ScanReason_RetryPathTooLong = &H30000  ' scan flags added to indicate why the scan occurred, in this case, an retry delay for Path Too long occurred (after an monitor event of file path too long)
        ScanReason_AgentOptimize = &H40000  ' scan flags added to indicate why the scan occurred, in this case, an agent had an critical startup or shutdown activity occur
        ScanReason_RenameUnMon = &H50000  ' scan flags added to indicate why the scan occurred, in this case, an rename out of scope occurred moving the file to a location that is not monitored
        ScanReason_RenameFail = &H60000  ' scan flags added to indicate why the scan occurred, in this case, an rename failed
        ScanReason_Rules = &H70000  ' scan flags added to indicate why the scan occurred, because of an host change in setup and effecting event rules for an monitored root path
        ScanReason_Requested = &H80000  ' scan flags added to indicate why the scan occurred, this was re-quested directly by an attached client
        ScanReason_FirstUse = &H90000  ' scan flags added to indicate why the scan occurred, this was due to first time setup start
        ScanReason_JobChanged = &HA0000  ' scan flags added to indicate why the scan occurred, this was due to the job state being changed either directly or as the result of rule changes
        ScanReason_NotEnoughHistory = &HB0000  ' scan flags added to indicate why the scan occurred, this was due to not enough journal history being available based on the event time of the last file scan
        ScanReason_FRNNotFound = &HC0000  ' scan flags added to indicate why the scan occurred, This was
        ScanReason_VolChanged = &HD0000  ' scan flags added to indicate why the scan occurred, because of an volume change involving an volume that MAY have non-monitored files on it.
        ScanReason_Retry = &HE0000  ' scan flags added to indicate why the scan occurred, because of an retry event (retrying an previously failed copy or action delete action)
        ScanReason_AttemptFolderDelete = &HF0000  ' scan flags added to indicate why the scan occurred, trying to delete an busy sub folder within
        ScanReason_FileSizeRetry = &H100000  ' scan flags added to indicate why the scan occurred, became an attempt to copy an file throw an file size changed error occured,
        ScanReason_Requeue = &H110000  ' scan flags added to identify why the scan was done as an result of an re-queue of an request
        ScanReason_TruncateDelete = &H120000  ' scan flags added to identify why the scan was done as an result of detection that an file Is truncated because of an delayed action delete.
        ScanReason_OpenRetry = &H130000  ' scan flags added to identify why the scan was done as an result of an file copy or action open retry scan initiated due to the Basis file being interrupted.
        ScanReason_Changed = &H140000  ' scan flags added to identify why the scan was done because of an Excessive amount of processing changes being detected, thus a complete full Node Scan, was initiated.
        ScanReason_RetryPath = &H150000 ' scan flags added to identify why the scan was done as an result of an general Retry Path Delay taking place (rad_PathNoAccess)
        ScanReason_AdvOpenFileRetry = &H160000 ' scan flags added to identify why the scan was done as an result of an open retry using FILE_OPEN_BY_FILE_ID
        ScanReason_BackupRootThin = &H170000 '(root path is monitored by an backup root configuration thus the monitor initiated an scan to help determine files that may need to be archived. before root folder is resized watching changes as part of the resize processing, The watching is required to ensure that by default Delete events are dropped if the file was already archived. plus provide an single watch point to prevent active 
        ''' <summary>
        ''' These reasons use the upper half of the mask, so under HasFlag they overlap lower
        ''' reasons. &amp;HD00000 contains &amp;H100000, which is ScanReason_FileSizeRetry.
        ''' </summary>
        ScanReason_LargeJrnl = &HD00000  ' scan flags added to indicate why the scan occurred, because of an large USN journal event report.
        ScanReason_BadUSN = &HE00000  ' scan flags added to indicate why the scan occurred, because of an corrupt or no longer existing USN journal (signals that an change occurred while the journal was off or recovery from the event log)
        ScanReason_NewJournalId = &HF00000  ' scan flags added to indicate why the scan occurred, because the USN Journal ID (created) for this volume was changed (typically by an chkdsk operations)
        AllowFolderDelete = &H1000000 ' Only used for file actions of type Delete, camn be applied to existing ignored if
        IsResponse = &H2000000
        DelayFileCopies = &H4000000
        HashSHA512Crypto = &H8000000
        HashSHA256Crypto = &H10000000
        ForBackupFile = &H20000000
        SymKeyForDecryt = &H40000000
        ForArchiveThin = &H80000000
    End Enum

    ' more request control flags
    <Flags>
    Public Enum RequestFlags2 As Integer
        None = 0
        PossibleDuplicate = &H1
    End Enum
#End Region


End Class
