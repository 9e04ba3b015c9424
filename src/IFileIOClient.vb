Imports System.ServiceModel
Imports MELRADEXStdBaseLib.MELRADEXBase
Imports System.Runtime.Serialization
Imports ProtoBuf.ServiceModel
Imports System.Text

''' <summary>
''' Methods that the FileIOService can use to callback to the FileIOClient
''' that is not run by this service, but is used by others WCF calls.  This
''' is used when service is using DirectNetworkConnect.
''' </summary>
Public Interface IFileIOCallback

    ''' <summary>
    ''' Async method to talk with IFileIOClient to return a FileTaskRequest TASK for PreCopy source copy request.  
    ''' CallbackChannel obtained from OperationContext of Callback.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    <ProtoBehavior()>
    Sub FileIOResponse(ByVal Request As FileTaskRequest)

    ''' <summary>
    ''' Ack immediately, need to wait on PreCopy replies while prechecking source
    ''' file to be copied.
    ''' </summary>
    <OperationContract()>
    <ProtoBehavior()>
    Function FileIOResponseWithReply(ByVal Request As FileTaskRequest) As FileTaskRequestReply

    ''' <summary>
    ''' Initiate a FileIO request from FileIOService service back to the IFileIOClient.
    ''' This is used when the service does a DirectNetworkConnect during a request.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    <ProtoBehavior()>
    Sub FileIORequestViaCallback(ByVal Request As FileTaskRequest)

    ''' <summary>
    ''' Initiate a FileIO request from FileIOService service back to the IFileIOClient.
    ''' This will wait for a response back from this request.
    ''' </summary>
    <OperationContract()>
    <ProtoBehavior()>
    Function FileIORequestViaCallbackWithReply(ByVal Request As FileTaskRequest) As FileTaskRequestReply

    ''' <summary>
    ''' Async method to talk with IFileIOClient to return a listing while doing a 
    ''' remote browse interaction.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub BrowseResponse(ByVal BrowseRequest As BrowseRequest)

    ''' <summary>
    ''' Syncronous method to return a listing while dong a remote browse interaction.
    ''' </summary>
    <OperationContract()>
    Function BrowseResponseWithReply(ByVal BrowseRequest As BrowseRequest) As FileTaskRequestReply

    ''' <summary>
    ''' Async method to update of ConnectionStatus from service to the client.  We assume
    ''' that target is not a MELRADEX service, just an application, so just sending relevant details.
    ''' Use this to pass back statistics on the operation, particularly CopyBlock tasks.
    ''' The ConnectionStatus will be able to remain relatively small even as the test objects
    ''' and run groups of tests grow and grow.  This makes the connection loss retry more
    ''' likely to succeed if we attempt to just resend this ConnectionStatus status update.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    <ProtoBehavior()>
    Sub CallbackConnectionStatus(ByVal ConnectionStatus As ConnectionStatus)

    ''' <summary>
    ''' The WithReply twin blocks the caller until the client returns a ConnectionStatus, and faults
    ''' come back to the caller. The one-way version above returns as soon as the message is sent,
    ''' so the caller never sees a failure on the client side.
    ''' </summary>
    <OperationContract()>
    <ProtoBehavior()>
    Function CallbackConnectionStatusWithReply(ByVal ConnectionStatus As ConnectionStatus) As ConnectionStatus

    ''' <summary>
    ''' Async ping or status update back to requestor while connection is hung
    ''' during a CopyBlock operation.
    ''' This is sent every X seconds to let the
    ''' requestor know that the CopyBlock is progressing in the services.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub CallbackPingCopyBlockTask(ByVal TaskId As Guid)

    ''' <summary>
    ''' The caller waits for the string reply here, unlike the one-way ping above. A stalled client
    ''' therefore holds up the pinging thread until WCF's send timeout expires.
    ''' </summary>
    <OperationContract()>
    Function CallbackPingCopyBlockTaskWithReply(ByVal TaskId As Guid) As String


    ''' <summary>
    ''' Async method to update of MELRADEXSerialized data from a source, like
    ''' MELRADEXClientLauncher, to a target, that has Serialization callbacks enables.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub CallbackMELRADEXSerialized(ByVal MELRADEXSerialized As MELRADEXSerialized)

    ''' <summary>
    ''' IsOneWay:=False is the WCF default and is written out only to pair visibly with the one-way
    ''' operation above.
    ''' </summary>
    <OperationContract(IsOneWay:=False)>
    Function CallbackMELRADEXSerializedWithReply(ByVal MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized

    ''' <summary>
    ''' Syncronous method to return a listing while dong a remote browse interaction.
    ''' This can be used like the ConnectToService in the direct connect to the service
    ''' from the client, as this sends the CryptEnvelope and returns a CryptEnvelope.
    ''' </summary>
    <OperationContract(IsOneWay:=False)>
    Function CallbackConnectToService(ByVal Type As Integer, ByVal AccessName As String,
                                      ByVal JobId As Guid, ByVal JobDisplayId As String,
                                      ByVal ClientData As FileIOConnectData) As FileIOConnectData

    ''' <summary>
    ''' When running thru a service, we can now request to 
    ''' get a progress report on the file actions.  This call
    ''' is going from the service to the client.
    ''' </summary>
    <OperationContract()>
    <ProtoBehavior()>
    Function CallbackGetCopyProgress(CopyProgressRequest As CopyProgressRequest) As FileActionStatus()

    ''' <summary>
    ''' When a service needs to request a browse, we can use
    ''' this to request information from a given remote client system.
    ''' This is not asyncronos as we need to wait for a reply with the data
    ''' needed to display while browse.
    ''' </summary>
    <OperationContract()>
    Function CallbackBrowse(BrowseRequest As BrowseRequest) As FileTaskRequestReply


    ''' <summary>
    ''' Service call has been made and we just need an exception ping-pong back to the service.
    ''' </summary>
    <OperationContract()>
    <ProtoBehavior()>
    Function CallbackExecuteRequest(Request As RequestTrace) As MELRADEXExceptionData

    ''' <summary>
    ''' Returns the status of the service.
    ''' </summary>
    <OperationContract()>
    <ProtoBehavior()>
    Function CallbackGetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As StatusServiceStatus

    ''' <summary>
    ''' There is no ProtoBehavior here, so credentials travel with the default
    ''' DataContractSerializer rather than protobuf-net.
    ''' </summary>
    <OperationContract()>
    Function CallbackSetCredentials(Credentials As MELRADEXCredentials) As MELRADEXExceptionData

End Interface

''' <summary>
''' Collection of status packages for StatusTracking within a service.
''' </summary>
<DataContract()>
Public Class StatusPackages
    ''' <summary>
    ''' protobuf-net uses the DataMember Order values as its field tags, so each Order number is
    ''' part of the wire format. Renumbering or reusing one breaks peers that were built against the
    ''' old numbers.
    ''' </summary>
    <DataMember(Order:=1)>
    Property Packages() As StatusPackage()
    <DataMember(Order:=2)>
    Property ComServiceId As Guid
End Class

''' <summary>
''' Service status snapshot. The three Date properties strip DateTimeKind on every set, so all of
''' them hold Unspecified values.
''' </summary>
<DataContract()>
Public Class StatusServiceStatus
    ''' <summary>
    ''' Order numbers need not follow source position. JobRequestDelay sits at the end of the class
    ''' with Order 10.
    ''' </summary>
    <DataMember(Order:=1)>
    Property ServiceVersionString As String
    <DataMember(Order:=2)>
    Property ServiceVersion As Integer
    <DataMember(Order:=3)>
    Property ServiceRelease As Integer

    ''' <summary>
    ''' The backing field has no DataMember, so only the property is serialized and every incoming
    ''' value goes through the setter.
    ''' </summary>
    Private _CurrentUTCTime As Date
    <DataMember(Order:=4)>
    Property CurrentUTCTime As Date
        Get
            Return _CurrentUTCTime
        End Get
        Set(value As Date)
            ' SpecifyKind keeps the ticks and only drops the Kind. For example, 10:00 Utc is
            ' stored as 10:00 Unspecified, so serializers do not apply a time-zone shift to it.
            _CurrentUTCTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    Private _DBDateZero As Date
    <DataMember(Order:=5)>
    Property DBDateZero As Date
        Get
            Return _DBDateZero
        End Get
        Set(value As Date)
            ' Same Kind stripping as CurrentUTCTime, so comparisons against the other dates are
            ' not skewed by mixed Kind values.
            _DBDateZero = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    ''' <summary>
    ''' This is a plain Integer with no conversion applied in this class. Both ends must agree on
    ''' its unit.
    ''' </summary>
    <DataMember(Order:=6)>
    Property TimeZoneUtcOffset As Integer


    Private _ServiceStartTime As Date
    <DataMember(Order:=7)>
    Property ServiceStartTime As Date
        Get
            Return _ServiceStartTime
        End Get
        Set(value As Date)
            ' Stored as Unspecified. ToString's ToLocalTime treats an Unspecified value as UTC.
            _ServiceStartTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    <DataMember(Order:=8)>
    Property StatusMessage As String

    <DataMember(Order:=9)>
    Property Flags() As Status_Flags

    ''' <summary>
    ''' The values are distinct bits so they can be combined. For example, ClientUpgradeRecommended
    ''' Or NeedLicenseExchange = 6.
    ''' </summary>
    <Flags()>
    Public Enum Status_Flags As Integer
        ''' <summary>
        ''' None is 0, so Flags.HasFlag(None) is always true. Test individual bits with And.
        ''' </summary>
        None = 0
        ClientMustUpgrade = 1
        ClientUpgradeRecommended = 2
        NeedLicenseExchange = 4
    End Enum

    ''' <summary>
    ''' Distinct bits. PartialConfig Or StartConfig = 3.
    ''' </summary>
    <Flags()>
    Public Enum MergeConfig_Options As Integer
        None = 0
        PartialConfig = 1
        StartConfig = 2
    End Enum

    ' Not properly by default.
    Public Overrides Function ToString() As String
        ' The initial capacity is only a size hint. The builder grows if StatusMessage is longer.
        Dim s As New StringBuilder(1024)
        ' DateTime.ToLocalTime treats Unspecified as UTC. With a UTC offset of +2, a stored 10:00
        ' prints as 12:00.
        s.AppendFormat("StatusServiceStatus ServiceVersionString={0}, ServiceVersion={1}" +
                        ", ServiceRelease={2}, ServiceStartTime.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}",
                        ServiceVersionString, ServiceVersion, ServiceRelease,
                        ServiceStartTime.ToLocalTime)
        s.Append(Environment.NewLine)
        ' DBDateZero is printed raw, while CurrentUTCTime is printed both raw and converted to
        ' local time.
        s.AppendFormat("    CurrentUTCTime={0:yyyy-MM-dd HH:mm:ss}, .ToLocalTime={1:yyyy-MM-dd HH:mm:ss}, DBDateZero={2:yyyy-MM-dd HH:mm:ss}" +
                        ", TimeZoneUtcOffset={3}", CurrentUTCTime, CurrentUTCTime.ToLocalTime, DBDateZero, TimeZoneUtcOffset)
        s.Append(Environment.NewLine)
        s.AppendFormat("    JobRequestDelay={0:n0}, Flags={1}",
                        JobRequestDelay, Flags.ToString)

        ' Len returns 0 for Nothing, so a null StatusMessage is skipped without a null check.
        If Len(StatusMessage) > 0 Then
            s.Append(Environment.NewLine)
            s.Append("    StatusMessage=")
            s.Append(StatusMessage)
        End If

        Return s.ToString
    End Function

    ''' <summary>
    ''' The defaults go through the property setters, so even the library's zero date is stored with
    ''' Unspecified Kind.
    ''' </summary>
    Public Sub New()
        ' The name is fully qualified because inside this class an unqualified DBDateZero binds to
        ' the class's own property, not the library value.
        CurrentUTCTime = MELRADEXStdBaseLib.MELRADEXBase.DBDateZero
        DBDateZero = MELRADEXStdBaseLib.MELRADEXBase.DBDateZero
        ServiceStartTime = MELRADEXStdBaseLib.MELRADEXBase.DBDateZero
    End Sub

    ''' <summary>
    ''' This is declared after the constructor but is still part of the contract, with Order 10.
    ''' </summary>
    <DataMember(Order:=10)>
    Property JobRequestDelay As Integer

End Class

''' <summary>
''' Request that we send updates to the target PublishSubscriberType, when doucments are processed
''' on this node.
''' </summary>
<DataContract()>
Public Class SubscribeRequest
    ' See MELRADEXProgramIds for viable entries
    <DataMember(Order:=1)>
    Public Property SubscriberType As MELRADEXProgramIds
    ''' <summary>
    ''' Use this to pass the JobId of the requestor to the recipient so that they
    ''' can associate the response to the request.  This is so that when a
    ''' publish request is recieved, that process can in turn send a Subscription
    ''' request to say that response for that particular request message is being
    ''' returned.
    ''' </summary>
    <DataMember(Order:=2)>
    Public Property RequestorJobId As Guid
    ''' <summary>
    ''' This alias has no DataMember and shares storage with RequestorJobId. Only one field goes on
    ''' the wire, and setting either name changes both.
    ''' </summary>
    Public Property RequesterJobId As Guid
        Get
            Return RequestorJobId
        End Get
        Set(value As Guid)
            RequestorJobId = value
        End Set
    End Property
    ''' <summary>
    ''' Order 3. These numbers must stay unique within the class.
    ''' </summary>
    <DataMember(Order:=3)>
    Public Property ComServiceId As Guid

    ''' <summary>
    ''' For v8.2.38, decided to standadized on "RequestorUserId"
    ''' for all properties starting v8.2.39.  We will later phase
    ''' out the RequesterUserId.
    ''' </summary>
    <DataMember(Order:=4)>
    Public Property RequestorUserId As String
    ''' <summary>
    ''' This is an alias only, not serialized. Reads and writes go to RequestorUserId.
    ''' </summary>
    Public Property RequesterUserId As String
        Get
            Return RequestorUserId
        End Get
        Set(value As String)
            RequestorUserId = value
        End Set
    End Property
    <DataMember(Order:=5)>
    Public Property RequestorMachine As String
    ''' <summary>
    ''' This is an alias only, not serialized. Reads and writes go to RequestorMachine.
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
    ''' SID of the caller, so that we can use this to test through requests
    ''' against the ACL, which can use SIDs instead of Names (allows for
    ''' servers to be retro-reloading which will have different SIDs on
    ''' fresh restore).  Empty string = no SID.
    ''' </summary>
    <DataMember(Order:=6)>
    Public Property RequestorSID As String
    ''' <summary>
    ''' This is an alias only, not serialized. Reads and writes go to RequestorSID.
    ''' </summary>
    Public Property RequesterSID As String
        Get
            Return RequestorSID
        End Get
        Set(value As String)
            RequestorSID = value
        End Set
    End Property

    ''' <summary>
    ''' When making a subscribe request, this would allow us to pass back the
    ''' CurrentGroups for the requestor so later requests coming back can be 
    ''' filtered on the publisher side on the request to avoid sending the 
    ''' publish data back to those side that do not need to see this group data.
    ''' </summary>
    <DataMember(Order:=7)>
    Public Property RequestorGroups As String
    ''' <summary>
    ''' This is an alias only, not serialized. ToString reads the groups through this name.
    ''' </summary>
    Public Property RequesterGroups As String
        Get
            Return RequestorGroups
        End Get
        Set(value As String)
            RequestorGroups = value
        End Set
    End Property

    ''' <summary>
    ''' If we go into full publisher subscriber mode, we also are wanting to
    ''' make a follow on request of these items.  For now this is going to only
    ''' be used against list of groups getting dataobject details published
    ''' for groups but will expend to other works and situations as time goes
    ''' on.  This is a bit mask, 
    ''' </summary>
    <DataMember(Order:=8)>
    Public Property DetailsNeeded As StatusDetailFlags

    ''' <summary>
    ''' Each value is a single bit so that DetailsNeeded can carry several at once. For example,
    ''' Summary Or LockStatus = 10.
    ''' </summary>
    <Flags()>
    Public Enum StatusDetailFlags As Integer
        None = 0
        ObjChanges = 1
        Summary = 2
        Detailed = 4
        LockStatus = 8
        ''' <summary>
        ''' Unsubscribe is a bit in the same mask as the detail requests, so it can be combined with
        ''' other flags in one request.
        ''' </summary>
        Unsubscribe = 16
        Commands = 32
        Publisher = 64
        RelationStatus = 128
        DBConnectInfo = 256
        CommandResponses = 512
        FileActions = 1024
        PendingActions = 2048
        LockStatusAll = 4096
        SchedulerActions = 8192
        StandAloneJobs = 16384
        ''' <summary>
        ''' This is the highest bit in use. The next value added must be 65536 to stay a distinct
        ''' bit.
        ''' </summary>
        RuleSetGroup = 32768
    End Enum

    <DataMember(Order:=9)>
    Public Property JobId As Guid

    <DataMember(Order:=10)>
    Public Property DBGuid As Guid

    ''' <summary>
    ''' Indicates whether the ConnectionStatus should go directly back to the caller
    ''' (false) or specified via ComputerName (true) or sent via ServiceBus.  This
    ''' flag is passed back with each ConnectionStatus.
    ''' </summary>
    <DataMember(Order:=11)>
    Public Property ViaServiceBus As Boolean

    ''' <summary>
    ''' ClientMachine and ClientVersion follow the Requestor fields on the wire, at Orders 12 and
    ''' 13.
    ''' </summary>
    <DataMember(Order:=12)>
    Public Property ClientMachine As String

    <DataMember(Order:=13)>
    Public Property ClientVersion As Integer

    <DataMember(Order:=14)>
    Public Property RequestId As Guid

    <DataMember(Order:=15)>
    Public Property CommandText As String

    ''' <summary>
    ''' The debug text includes the user, machine and SID. Group contents are reduced to a category
    ''' and never printed.
    ''' </summary>
    Public Overrides Function ToString() As String

        Dim s As New Text.StringBuilder(2048)

        ' All appends go to the same builder, so each section's leading NewLine controls the line
        ' layout.
        With s
            .Append("SubscribeRequest ")
            .AppendFormat("SubScriberType={0}, DetailsNeeded={1}, ViaServiceBus={2}" +
                              Environment.NewLine +
                              "    RequesterJobId={3}, ComServiceId={4}" + Environment.NewLine +
                              "    JobId={5}, DBGuid={6}" +
                              Environment.NewLine +
                              "    RequesterUserId={7}, RequesterMachine={8}, RequesterSID={9}",
                              SubscriberType.ToString, DetailsNeeded.ToString(), ViaServiceBus,
                              RequesterJobId.ToString, ComServiceId.ToString,
                              JobId.ToString, DBGuid.ToString,
                              RequesterUserId, RequesterMachine, RequesterSID)

            .Append(Environment.NewLine)
            .AppendFormat("    CommandText={0}", CommandText)
            ' RequestId is appended on the same line as CommandText, so a long CommandText pushes
            ' it far to the right.
            .AppendFormat(", RequestId={0}", RequestId)

            .Append(Environment.NewLine)
            ' ClientVersion is printed in hex. A value of 4096 shows as 0x1000.
            .AppendFormat("    ClientMachine={0}, ClientVersion=0x{1:x}", ClientMachine, ClientVersion)

            ' Len returns 0 for Nothing, so both a null and an empty group string print "(none)".
            If 0 = Len(RequesterGroups) Then
                .Append(", RequesterGroups=(none)")
            ElseIf RequesterGroups.ToUpperInvariant.Contains("ADMIN") Then
                .Append(", RequesterGroups=(present)")
            Else
                .Append(", RequesterGroups=(some)")
            End If
        End With


        Return s.ToString
    End Function

    ''' <summary>
    ''' Returns a copy that differs from the original only in RequestId, so the two can be told
    ''' apart as separate requests.
    ''' </summary>
    Public Function Clone() As SubscribeRequest
        ' MemberwiseClone is shallow and returns Object. The Guid and enum fields are copied, and
        ' the string references are shared.
        Dim ret = DirectCast(MyBase.MemberwiseClone, SubscribeRequest)
        ' A fresh Guid is assigned, so replies to the clone cannot match the original's RequestId.
        ' JobId and RequestorJobId are kept.
        ret.RequestId = Guid.NewGuid
        Return ret
    End Function
End Class

''' <summary>
''' Maintained by an IFileIOService on each remote server when a new file
''' transmission is started.  This tracks a list of TransmissionStatistics which
''' keep track of reads/writes from the originator and target.  The
''' IFileIoService and IFileIoClient will liaise an update to the JobStatus 
''' tables (and pass via PublishSubscribe while running within a batch) as
''' a JobJournalLogActions that are added that track the total totals for
''' both the reader (originator) and the targets:  Number of reads and number
''' of bytes moved.  Should make and track different encoded bytes and
''' unencoded (actual data) bytes.  All will be update in this JobJournalLogAction
''' as the activity is being  processed.  The JobJournalLogAction will be
''' updated (and pushed thru PubSub, if needed) with (1) start of activity,
''' (2) update of the file as file is being copied with progress, (3) end
''' of activity when file is totally copied with exit code.
''' 
''' When used during monitoring, we will have an update every time that a
''' file copy is happening, but for larger file copies, we can update the
''' progress at specific periods (every 5 or 10% completion) of the file
''' copy.
''' </summary>
<DataContract()>
Public Class TransmissionStatistics

    ''' <summary>
    ''' Serialized members stop at Order 9. JobJournalLogTaskId below has no DataMember and is never
    ''' sent.
    ''' </summary>
    <DataMember(Order:=1)>
    Public Property JobId As Guid

    ''' <summary>
    ''' If JobId is transient (not registered in the batch table), then
    ''' we will just use this value to identify which Transient (TestCaseData, TestPlan,
    ''' CopyFilesToServerTask, etc) this is tied to.  We should not need mAlias value
    ''' or mDescription, as that is in the JobId data in BatchJobs table, if not a
    ''' transient job.  This is the BatchJobs.JobId and Alias.  
    ''' Using the DisplayId (which is clearer using an MELRADEXUrl formatted value, which
    ''' is the JobId/JobAlias/DBAlias/BuildTitle that can be broken down into
    ''' the components during report formatting.
    ''' </summary>
    <DataMember(Order:=2)>
    Public Property JobDisplayId As String

    <DataMember(Order:=3)>
    Public Property URIPath As String

    ''' <summary>
    ''' The counters are Long, so byte totals above Int32's 2,147,483,647 (about 2 GB) do not
    ''' overflow.
    ''' </summary>
    <DataMember(Order:=4)>
    Public Property ReadCount As Long

    ''' <summary>
    ''' Encoded bytes count what crossed the wire. Data bytes count the payload, so the two can
    ''' differ for the same read.
    ''' </summary>
    <DataMember(Order:=5)>
    Public Property ReadEncodedBytes As Long

    <DataMember(Order:=6)>
    Public Property ReadDataBytes As Long

    <DataMember(Order:=7)>
    Public Property WriteCount As Long

    <DataMember(Order:=8)>
    Public Property WriteEncodedBytes As Long

    ''' <summary>
    ''' This is the last serialized field. Any new member needs Order 10 or higher.
    ''' </summary>
    <DataMember(Order:=9)>
    Public Property WriteDataBytes As Long

    ''' <summary>
    ''' If being used with JobJournalLog to log re-active copies at the target
    ''' that are passive at the ConnectionStatus side (because these are occurring
    ''' outside of PreAction/SetupAction/PostAction/Run as regular files not associated with
    ''' a TestCase, we pass it as a full TaskId value.
    ''' </summary>
    Public Property JobJournalLogTaskId As String

    ''' <summary>
    ''' JobJournalLogTaskId is printed too, but because it is never serialized it shows blank on the
    ''' receiving side.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("TransmissionStatistics JobId={0}, JobDisplayId={1}, URIPath={2}" +
                             Environment.NewLine +
                                "    ReadCount={3:n0}, ReadEncodedBytes={4:n0}, ReadDataBytes={5:n0}" +
                             Environment.NewLine +
                             "    WriteCount={6:n0}, WriteEncodedBytes={7:n0}, WriteDataBytes={8:n0}, JobJournalLogTaskId={9}",
                             JobId.ToString, JobDisplayId, URIPath,
                             ReadCount, ReadEncodedBytes, ReadDataBytes,
                             WriteCount, WriteEncodedBytes, WriteDataBytes, JobJournalLogTaskId)
    End Function
End Class

''' <summary>
''' 
''' IFileIOService is the primary interface for the client IFileIOClient and
''' any callbacks using channels.  It has its own Callback interface,
''' IFileIOCallback for aysnc (or Job type requests).  IFileIOCallback
''' routines carry a specific CallingJobId and RecipientJobId.  This interface
''' allow either the FileIOService or a PubSub to talk directly back to the
''' the IFileIOClient either though a callback channel or through the 
''' ComServiceBus.  When using the ComServiceBus callback, we can
''' then allow those callbacks to go to another service or CloudService or 
''' (2) other machine before sent back to the original machine and awaiting 
''' process.  This means that we can be a fully async process using a callback
''' asynchronously adding calls to the overall time in which the processing should
''' take to initiate calls.
''' If the target is not another service, it may be an MUI/WPF application.
''' </summary>
<ServiceContract(Namespace:="http://BravaDor.com/FileIOService",
                 CallbackContract:=GetType(IFileIOCallback))>
<ServiceKnownType(GetType(SqlFileItem))>
<ServiceKnownType(GetType(ShellObject))>
<ServiceKnownType(GetType(CloudObject))>
<ServiceKnownType(GetType(SPISQLServer))>
<ServiceKnownType(GetType(MELRADEXSqlDatabase))>
<ServiceKnownType(GetType(MELRADEXSqlBackupFile))>
Public Interface IFileIOService

    ''' <summary>
    ''' Connects to the specified data source.  This returns a StatusCode of success (0) 
    ''' if it can be connected to based on the type, access name and specific credentials.
    ''' </summary>
    ''' <remarks>
    ''' This interface will be called fairly often from FileIOClient to actually connect
    ''' with both file connect requests and "browse" requests.  This will look thru the connection
    ''' list and then try to create a connection.  If the connection cannot be created, 
    ''' an appropriate error code is returned from the call.
    ''' </remarks>
    <OperationContract()>
    Function ConnectToService(ByVal Type As Integer, ByVal AccessName As String,
                              ByVal JobId As Guid, ByVal JobDisplayId As String,
                              ByVal ClientData As FileIOConnectData) As FileIOConnectData

    ''' <summary>
    ''' Disconnects from the specified file access.  Returns success (0) if disconnect from 
    ''' file access was successful.
    ''' </summary>
    ''' <remarks>
    ''' This is called by the client to indicate that the client wants to
    ''' disconnect from the the service and should no longer respond to
    ''' asyncronous callbacks.
    ''' </remarks>
    <OperationContract()>
    Sub DisconnectFromService(ByVal JobId As Guid)

    ''' <summary>
    ''' This msg is for taking the FileTaskResponse and sending it back thru the FileiO
    ''' to requestor, after having the file task complete.  We are sending this back across
    ''' the wire from the WCFService to the local machine FileIOService.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    <ProtoBehavior()>
    Sub FileIOResponseViaService(ByVal Request As FileTaskRequest)

    ''' <summary>
    ''' This msg is for taking the FileTaskResponse and sending it back thru the FileiO
    ''' to requestor, after having the file task complete.  We are sending this back across
    ''' the wire from the WCFService to the local machine FileIOService.
    ''' </summary>
    <OperationContract()>
    <ProtoBehavior()>
    Function FileIOResponseViaServiceWithReply(ByVal Request As FileTaskRequest) As FileTaskRequestReply

    ''' <summary>
    ''' Actions ues to implement a CopyFilesFromServerTaskImpl call directly from
    ''' an FileIOClient.vb when making a FileIOClient.CopyFile request.  This is the primary
    ''' entry point to the service from a requestor and/or project source (when pushing files into
    ''' a project hierarchy in the IDE, normally on DEV or a QA machine)
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    <ProtoBehavior()>
    Sub FileIORequest(ByVal Request As FileTaskRequest)

    ''' <summary>
    ''' Actions ues to implement a CopyFilesFromServerTaskImpl call directly from
    ''' an FileIOClient.vb when making a FileIOClient.CopyFile request.  This is the primary
    ''' entry point to the service from a requestor and/or project source (when pushing files into
    ''' a project hierarchy in the IDE, normally on DEV or a QA machine)
    ''' 
    ''' In this case, we are waiting for the FileIO server to actually complete processing before
    ''' sending the results back from the server.  This is treating the DirectNetworkConnect
    ''' as though it was a traditional ServiceQ based request and not an async "fire and forget"
    ''' FileTaskRequest.
    ''' </summary>
    <OperationContract()>
    <ProtoBehavior()>
    Function FileIORequestWithReply(ByVal Request As FileTaskRequest) As FileTaskRequestReply

    ''' <summary>
    ''' At some point, we need to replace the different calls with this one call of
    ''' request with reply.  MELRADEXSerialized objects include the CommandText which
    ''' is similar to (and future replace) an RequestTrace object.  This is the most
    ''' generic eentry point for most operations from requestor to service.
    ''' ClientData is an unique task specific reply to the request.  The base class CryptEnvelope is our
    ''' preferred method of sending some access object to and from the server.
    ''' ViaServiceBus indicates whether data, exceptions, progress data, etc should
    ''' go back to the caller via ServiceBus (true) or a direct machine based return (false)
    ''' </summary>
    <OperationContract()>
    <ProtoBehavior()>
    Function ExecuteRequest(ByVal Request As RequestTrace) As MELRADEXExceptionData

    ''' <summary>
    ''' Just query the service to get its current status.
    ''' </summary>
    <OperationContract()>
    <ProtoBehavior()>
    Function GetServiceStatus(JobId As Guid, ProgramType As Integer,
                              RequestorMachine As String) As StatusServiceStatus

    ''' <summary>
    ''' Get the progress of the file copies for the requested JobId
    ''' </summary>
    <OperationContract()>
    <ProtoBehavior()>
    Function GetCopyProgress(CopyProgressRequest As CopyProgressRequest) As FileActionStatus()

    ''' <summary>
    ''' Async browse report via Service Q rather than direct
    ''' as File3File copy.
    ''' Use this to have the remote service do a browse of 
    ''' the requested service without a call back from that service.
    ''' That is, the callback is from the server to the item running this
    ''' code, not back to that service.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub Browse(ByVal BrowseRequest As BrowseRequest)

    ''' <summary>
    ''' This is the blocking twin of Browse. The listing comes back in the FileTaskRequestReply
    ''' instead of through a callback.
    ''' </summary>
    <OperationContract()>
    Function BrowseWithReply(ByVal BrowseRequest As BrowseRequest) As FileTaskRequestReply

    ''' <summary>
    ''' Async method to update of ConnectionStatus from service to the client.  We assume
    ''' that target is not a MELRADEX service, just an application, so just sending relevant details.
    ''' Use this to pass back statistics on the operation, particularly CopyBlock tasks.
    ''' The ConnectionStatus will be able to remain relatively small even as the test objects
    ''' and run groups of tests grow and grow.  This makes the connection loss retry more
    ''' likely to succeed if we attempt to just resend this ConnectionStatus status update.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    <ProtoBehavior()>
    Sub SendConnectionStatus(ByVal ConnectionStatus As ConnectionStatus)

    ''' <summary>
    ''' This blocks until the service returns a ConnectionStatus, and faults reach the caller. The
    ''' one-way version above only confirms that the message was sent.
    ''' </summary>
    <OperationContract()>
    <ProtoBehavior()>
    Function SendConnectionStatusWithReply(ByVal ConnectionStatus As ConnectionStatus) As ConnectionStatus

    ''' <summary>
    ''' Async ping or status update back to requestor while connection is hung
    ''' during a CopyBlock operation.
    ''' This is sent every X seconds to let the
    ''' requestor know that the CopyBlock is progressing in the services.
    ''' </summary>
    <OperationContract()>
    Sub PingCopyBlockTask(TaskId As Guid)

    ''' <summary>
    ''' There is no ProtoBehavior here, so credentials use the default DataContractSerializer.
    ''' </summary>
    <OperationContract()>
    Function SetCredentials(Credentials As MELRADEXCredentials) As MELRADEXExceptionData

    ''' <summary>
    ''' for now, just getting to and seeing if we pass back
    ''' data to the requestor.
    ''' </summary>
    ''' <param name="JobDisplayId">
    ''' The display Id, or Transient Id if not a job.
    ''' </param>
    ''' <param name="DestComputerName">
    ''' List of DestinationComputerNames, separated by semicolons.
    ''' </param>
    ''' <param name="DestConfigId">
    ''' List of the destinations ConfigId values.
    ''' </param>
    ''' <param name="Options">
    ''' Indicates which value being used for which options.
    ''' </param>
    ''' <returns>A list of DestComputerNames thru SemiColon separation that could connect.  
    ''' Each machine that tests is returned 0-status, or failure (any other status), and 
    ''' we should be able to test if any failed by testing for the semicolon in the 
    ''' reply string.
    ''' </returns>
    <OperationContract()>
    <ProtoBehavior()>
    Function TestOutboundConnection(ByVal RequestId As Guid,
                        ByVal JobDisplayId As String,
                        ByVal DestComputerName As String,
                        ByVal DestConfigId As Guid,
                        ByVal Options As Integer) As MELRADEXExceptionData

    ''' <summary>
    ''' The replacement for the SQL ExecuteStoredProedure function
    ''' as ExecuteRequest but for all pass thru calls that use
    ''' MELRADEXSerialized or some database activity where we are passing
    ''' an TblObject instance back and forth between the application
    ''' and the service, with the objects as part of a PubSub or
    ''' normal CRUD calls.  SaveObject would be an example of a PubSub
    ''' call where most other data interactions are CRUD calls
    ''' much like the IOpenAccess interface.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub SendMELRADEXSerialized(ByVal MELRADEXSerialized As MELRADEXSerialized)

    ''' <summary>
    ''' Call with MELRADEXSerialized object and get back a TaskRequestSerialized
    ''' object back as a reply.
    ''' </summary>
    ''' <param name="MELRADEXSerialized">Request to use to return status or data</param>
    ''' <returns>Requesting MELRADEXSerialized object</returns>
    ''' <remarks>A MELRADEXSerialized that is used to reply to the requestor</remarks>
    <OperationContract(IsOneWay:=False)>
    Function SendMELRADEXSerializedWithReply(ByVal MELRADEXSerialized As MELRADEXSerialized) As MELRADEXSerialized

    ''' <summary>
    ''' This is a service-side browse reply that returns its result directly, with no callback
    ''' channel involved.
    ''' </summary>
    <OperationContract()>
    Function BrowseResponseDirect(ByVal BrowseRequest As BrowseRequest) As FileTaskRequestReply
End Interface
