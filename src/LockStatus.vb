' Describes one lock on a file or folder as a data contract whose thirteen ordered members travel
' between services. It also has scheduling members (NextLockTestTime, LockTestNode and
' ActiveJobKeyForLockTestNode) that carry no DataMember attribute and so are not serialized.
' LockList moves these objects into size-bounded messages by summing ClassSize, and it sets
' LockWasReportedToJob on each lock it moves, so ClassSize and Flags are read and written from
' outside this class. The constructor sets both time fields to DBDateZero, and each time setter
' clears the DateTimeKind.
Option Explicit On

Imports System.Runtime.Serialization
Imports System.Text

Imports MELRADEXStdBaseLib.MELRADEXBase

<DataContract()> _
Public Class LockStatus

#Region "Persisted Fields"
    Private _LockStartTime As DateTime

    ''' <summary>
    ''' Each value is a distinct power of two, so flags combine with Or and are cleared with And
    ''' Not, as LockList does with LockWasReportedToJob.
    ''' </summary>
    <Flags()>
    Public Enum LockStatus_Flags
        None = 0
        ContainsSubfolder = 1
        MonitorForClose = 2
        CloseSentToJob = 4
        ForceLockRelease = 8
        MultipleLocks = 16
        FileClosedEvent = 32
        TestedForFolder = 64
        LockRelease = 128
        NoTriggerEventNeeded = 256
        FolderLockNeeded = 512
        LockWasReportedToJob = 1024  ' 4/11/2018 v 8.1.0.14 - This flag is set when the Lock is being reported to the ServiceBus as part of a GetLocks response
    End Enum
#End Region

#Region "Public Properties"
    <DataMember(Order:=1)> Public Property LockStartTime As DateTime
        Get
            Return _LockStartTime
        End Get
        Set(value As DateTime)
            ' Forcing Unspecified means the time is stored and serialized without a zone marker,
            ' whatever kind the caller passed in.
            _LockStartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    <DataMember(Order:=2)> Public Property LockingServiceSID As String
    <DataMember(Order:=3)> Public Property ComputerName As String
    <DataMember(Order:=4)> Public Property RelationId As Integer
    <DataMember(Order:=5)> Public Property RootIndex As Integer
    <DataMember(Order:=6)> Public Property RuleIndex As Integer
    <DataMember(Order:=7)> Public Property Folder As String
    <DataMember(Order:=8)> Public Property FileName As String
    <DataMember(Order:=9)> Public Property LockOwner As String
    <DataMember(Order:=10)> Public Property BlockedUsers As String()
    <DataMember(Order:=11)> Public Property Flags As LockStatus_Flags
    <DataMember(Order:=12)> Public Property LockId As Guid
    <DataMember(Order:=13)> Public Property JobKey As Guid

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. The clone shares the BlockedUsers array and
    ''' LockTestNode with the source, and it also copies the cached m_ClassSize, so it reports the
    ''' same size without recomputing it.
    ''' </summary>
    Public Function Clone() As LockStatus

        ' Added 5/16/2024 v 10.0.0.0

        Return DirectCast(MemberwiseClone(), LockStatus)

    End Function

    Public Overrides Function ToString() As String
        Return ToString(0)
    End Function

    Private _NextLockTestTime As DateTime
    Public Property NextLockTestTime As DateTime
        ' Added 4/11/2018 v 8.1.0.14 - New property for use by service DP.VB.CheckLocks sub
        Get
            Return _NextLockTestTime
        End Get
        Set(value As DateTime)
            _NextLockTestTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Public Property LockTestNode As LinkedListNode(Of LockStatus)
    Public Property ActiveJobKeyForLockTestNode As Guid

    Public Overloads Function ToString(ByVal Indent As Integer) As String
        Dim Text As String
        Dim c As String = ""

        ' Indent is the number of spaces put in front of every line, and zero or a negative value
        ' gives no prefix; LockList passes 4 to nest each lock under its own header.
        If Indent > 0 Then c = New String(" "c, Indent)

        With New StringBuilder(1024)
            .Append(c & "LockStatus ")
            .AppendFormat("ComputerName={0}, Folder={1}, FileName={2}", ComputerName, Folder, FileName)
            .Append(Environment.NewLine)
            .Append(c & "    ")
            ' ToLocalTime treats an Unspecified kind as UTC, so the stored times are shown
            ' converted from UTC to local time.
            .AppendFormat("LockOwner={0}, LockingServiceSID={1}, LockStartTime.ToLocalTime={2:yyyy-MM-dd HH:mm:ss}", LockOwner, LockingServiceSID, LockStartTime.ToLocalTime)
            .Append(Environment.NewLine)
            .Append(c & "    ")
            .AppendFormat("RelationId={0}, RootIndex={1}, Flags={2}, NextLockTestTime.ToLocalTime={3:yyyy-MM-dd HH:mm:ss}, ActiveJobKeyForLockTestNode={4}", RelationId, RootIndex, Flags.ToString, NextLockTestTime.ToLocalTime, ActiveJobKeyForLockTestNode)
            .Append(Environment.NewLine)
            .Append(c & "    ")
            .AppendFormat("LockId={0}, JobKey={1}", LockId.ToString, JobKey.ToString)
            .AppendFormat(", ClassSize={0:n0}", ClassSize)
            If TraceSerializedSizes Then .AppendFormat(", SerializedSize={0:n0}", SerializedSize(Of LockStatus)(Me))
            If Not BlockedUsers Is Nothing Then
                .Append(Environment.NewLine)
                .Append(c & "    ")
                .AppendFormat("BlockedUsers={0}", DisplayArray(BlockedUsers, True))
            End If
            Text = .ToString
        End With

        Return Text

    End Function


    Public ReadOnly Property ClassSize As Integer
        Get
            ' The size is computed on first read and kept in m_ClassSize, so later changes to the
            ' strings or to BlockedUsers do not change the reported size. The result is at least
            ' 138 and never zero, so the cache is filled only once.
            If m_ClassSize = 0 Then
                ' Initialize using the old method
                m_ClassSize = 16    ' Flags (4 bytes) + Folder.Length (4) + FileName.Length (4) + BlockedUsers.Length(4)
                m_ClassSize += 8    ' LockStartTime 
                m_ClassSize += 48   ' LockId
                m_ClassSize += 8    ' LockTimeStamp
                m_ClassSize += 48   ' JobKey

                ' The rest are strings
                Dim UTF8Encoding As New System.Text.UTF8Encoding
                ' Concatenating with & turns Nothing strings into empty ones, so null members add
                ' nothing. For example, ComputerName PC1, Folder C:\Data, FileName a.txt,
                ' LockOwner bob and no SID give 18 bytes, so the fixed 128 plus 10 plus 18 makes
                ' 156.
                m_ClassSize += 10 + UTF8Encoding.GetByteCount(LockingServiceSID & ComputerName & Folder & FileName & LockOwner & "")
                If Me.BlockedUsers IsNot Nothing Then
                    ' Not sure why we treat this uniquely here - in the ClassSize - but different than the LogRecord and the FileStatus
                    ' This may be historical - added to handle the Queue message reporter with lots of blockers on a blocked file
                    m_ClassSize += 8 * Me.BlockedUsers.Length
                    ' Each blocked user adds the 8 bytes counted above plus 2 and its UTF-8
                    ' length, and & "" keeps a Nothing entry at zero bytes; one user named amy
                    ' raises the 156 example to 169.
                    For index = 0 To UBound(BlockedUsers)
                        m_ClassSize += 2 + UTF8Encoding.GetByteCount(BlockedUsers(index) & "")
                    Next
                End If
            End If
            Return m_ClassSize
        End Get
    End Property
    Private m_ClassSize As Integer

#End Region

    Public Sub New()
        MyBase.New()
        LockStartTime = DBDateZero
        NextLockTestTime = DBDateZero
    End Sub
End Class
