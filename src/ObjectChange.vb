' Describes one changed object through its ids, new status, combined flags, timing and optional
' endpoint and job group data, serialized by data contract in a fixed member order. The two date
' setters drop any Local or Utc marking before the value is stored. ToString builds a multi-line
' trace that includes ClassSize. Clone gives a copy with its own endpoint list. ClassSize
' estimates the byte size once and then keeps returning that figure.
Imports System.Runtime.Serialization
Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib

<DataContract>
Public Class ObjectChange
  ''' <summary>
  ''' Each value is a distinct power of two, so several can be combined with Or and tested with And;
  ''' None is zero.
  ''' </summary>
  <Flags>
  Enum ObjChangeFlags
    None = 0
    Scheduled = 1
    Deleted = 2
    NewObj = 4
    Preview = 8
    ReSeq = 16
    Restore = 32
    RefreshTree = 64
    SignalFromExternal = 128
    HasArchivePaths = 256
    SecurityChange = 512
    PriorityChange = 1024
    FTPChange = 2048
    ArchiveChange = 4096
    AlertsChange = 8192
    ServersChange = 16384
    EndpointJob = 32768
    OnlyRunStatusChanged = 65536
    ForLogReceiver = 131072
    JobGroup = 262144
  End Enum

  Private _NextExecution As DateTime
  Private _LastStarted As DateTime

  <DataMember(Order:=1)>
  Public Property PropertyType As MELRADEXEnums.PropertyPageTypes
  <DataMember(Order:=2)>
  Public Property FolderId As Integer
  <DataMember(Order:=3)>
  Public Property ScheduleId As Integer
  <DataMember(Order:=4)>
  Public Property RelationId As Integer
  <DataMember(Order:=5)>
  Public Property RuleNumber As Integer
  <DataMember(Order:=6)>
  Public Property JobId As Guid
  <DataMember(Order:=7)>
  Public Property DBGuid As Guid
  <DataMember(Order:=8)>
  Public Property NewStatus As MELRADEXEnums.JobObjectStatus
  <DataMember(Order:=9)>
  Public Property Flags As ObjChangeFlags
  <DataMember(Order:=10)>
  Public Property NextExecution As DateTime
    Set(value As DateTime)
      ' SpecifyKind keeps the ticks but marks the value Unspecified, so the serializer writes no
      ' Local or Utc offset for it.
      _NextExecution = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
    End Set
    Get
      Return _NextExecution
    End Get
  End Property
  <DataMember(Order:=11)>
  Public Property JobName As String
  <DataMember(Order:=12)>
  Public Property JetToken As Integer
  <DataMember(Order:=13)>
  Public Property EndpointClients As List(Of String)
  <DataMember(Order:=14)>
  Public Property ServerId As Integer
  <DataMember(Order:=15)>
  Public Property PublisherType As MELRADEXBase.MELRADEXProgramIds
  <DataMember(Order:=16)>
  Public Property RuleSetId As Guid
  <DataMember(Order:=17)>
  Public Property JobKey As Guid
  <DataMember(Order:=18)>
  Public Property ChangeText As String
  ''' <summary>
  ''' Order 19 is unused; members are still written in ascending Order.
  ''' </summary>
  <DataMember(Order:=20)>
  Public Property JobGroup As JobGroupStatus
  <DataMember(Order:=21)>
  Public Property ExecId As Long
  <DataMember(Order:=22)>
  Public Property LastStarted As DateTime
    Set(value As DateTime)
      _LastStarted = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
    End Set
    Get
      Return _LastStarted
    End Get
  End Property

  Public Overrides Function ToString() As String
    Dim sb As New System.Text.StringBuilder(2048)
    With sb
      .Append("ObjectChange ")
      .AppendFormat("PropertyType={0}, FolderId={1}, ScheduleId={2}, RelationId={3}, RuleNumber={4}",
                    PropertyType.ToString, FolderId, ScheduleId, RelationId, RuleNumber)
      .Append(Environment.NewLine)
      .Append("    ")
      .AppendFormat("JobId={0}, DBGuid={1}, JetToken={2}, ServerId={3:n0}",
                    JobId.ToString, DBGuid.ToString, JetToken, ServerId)
      .Append(Environment.NewLine)
      .Append("    ")
      .AppendFormat("ExecId={0:n0}", ExecId)
      ' LastStarted is always Unspecified, and ToLocalTime treats an Unspecified value as UTC, so
      ' the printed time is shifted by the local offset.
      .AppendFormat(", LastStarted.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", LastStarted.ToLocalTime)
      .Append(Environment.NewLine)
      .Append("    ")
      .AppendFormat("RuleSetId={0}, JobName={1}, PublisherType={2}", RuleSetId, JobName, PublisherType)
      .AppendFormat(", JobKey={0}", JobKey)
      .Append(Environment.NewLine)
      .Append("    ")
      .AppendFormat("NewStatus={0}, Flags={1}, NextExecution={2:yyyy-MM-dd HH:mm:ss}",
                    NewStatus.ToString, Flags.ToString, NextExecution)
      .AppendFormat(", ChangeText={0}", ChangeText)
      .AppendFormat(", ClassSize={0:n0}", ClassSize)

      ' The serialized size is measured only while this tracing switch is on.
      If SharedHelper.TraceSerializedSizes Then
        .AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(Me)) : End If
      If EndpointClients IsNot Nothing Then
        .Append(Environment.NewLine)
        .Append("    ")
        .Append("EndpointClients=")
        .Append(String.Join(", ", EndpointClients.ToArray))
      End If
      If JobGroup IsNot Nothing Then
        .Append(Environment.NewLine)
        .Append(Environment.NewLine)
        .Append(JobGroup.ToString)
      End If
    End With
    Return sb.ToString
  End Function

  Public Function Clone() As ObjectChange
    ' MemberwiseClone copies fields shallowly, so the clone shares the JobGroup instance and the
    ' cached _ClassSize with the original. Only the endpoint list is copied below.
    Dim chg As ObjectChange = DirectCast(Me.MemberwiseClone, ObjectChange)
    If EndpointClients IsNot Nothing Then
      chg.EndpointClients = New List(Of String)(EndpointClients)
    End If
    Return chg
  End Function
  Private _ClassSize As Integer
  Public ReadOnly Property ClassSize As Integer
    Get
      ' The size is computed on first read and cached, so later edits to JobName, ChangeText,
      ' JobGroup or EndpointClients are not reflected. For example, JobName "abc" with ChangeText
      ' Nothing gives 36+24+24+64 = 148, then 148+4+3 = 155.
      If _ClassSize = 0 Then
        _ClassSize = 36
        _ClassSize += 24
        _ClassSize += 24
        _ClassSize += 64

        Dim encoding As New Text.UTF8Encoding
        ' Concatenation turns a Nothing string into empty text, so null names count as zero bytes.
        _ClassSize += 4 + encoding.GetByteCount(JobName & ChangeText & "")
        If JobGroup IsNot Nothing Then
          _ClassSize += JobGroup.ClassSize
        End If
        If EndpointClients IsNot Nothing Then
          ' Each entry adds 8 here, plus 2 and its UTF-8 byte count in the loop. For example,
          ' clients "ab" and "c" add 16+4+3 = 23.
          _ClassSize += 8 * EndpointClients.Count
          For Each client As String In EndpointClients
            _ClassSize += 2 + encoding.GetByteCount(client & "")
          Next
        End If
      End If
      Return _ClassSize
    End Get
  End Property

  Public Sub New()
    ' The value is assigned through the property so it also passes the Unspecified-kind setter.
    NextExecution = MELRADEXBase.DBDateZero
  End Sub
End Class
