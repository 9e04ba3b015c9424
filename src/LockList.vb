Option Explicit On

Imports System.Runtime.Serialization
Imports System.Text

Imports MELRADEXStdBaseLib.MELRADEXBase

<DataContract()> _
Public Class LockList
    ' This class represents a list of locks that is read and reported to the associated job via the ServiceBus
    ' The class contains two elements to represent a complete list of locks in chunks that are below the allowed max for ServiceBus messages. 
    ' It also includes the "Locks" structure as a list that can contain locks.

#Region "Persisted Fields"
    Private _TimeStamp As DateTime

    <Flags()>
    Public Enum LockList_Flags
        None = 0
        ReturnLockList = 1
        LocksFromService = 2
        StartOfCompleteList = 4       ' Indicates that this block includes the starting message for a complete list of locks
        EndOfCompleteList = 8         ' Indicates that this block includes the ending message for a complete list of locks
    End Enum

    <DataMember(Order:=1)> Public Property ComServiceId As Guid
    <DataMember(Order:=2)> Public Property JobKey As Guid
    <DataMember(Order:=3)> Public Property TimeStamp As DateTime
        Get
            Return _TimeStamp
        End Get
        Set(value As DateTime)
            ' Dropping the Kind stops UTC or local conversion when the value is serialized and
            ' read back.
            _TimeStamp = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    <DataMember(Order:=4)> Public Property Flags As LockList_Flags
    <DataMember(Order:=5)> Public Property Locks As List(Of LockStatus)
    <DataMember(Order:=6)> Public Property ViaServiceBus As Boolean
    <DataMember(Order:=7)> Public Property BlockNumber As Long
    <DataMember(Order:=8)> Public Property ClientVersion As Integer  '2/26/2018 v 8.1.0.10
    <DataMember(Order:=9)> Public Property RequestId As Guid
#End Region

    ''' <summary>
    ''' Moves locks from the front of Me.Locks into LockList until the next one would exceed the
    ''' remaining budget, and returns the bytes moved. Example: MaxBytes 1000 and sizes 400, 500,
    ''' 300: 400 leaves 600, 500 leaves 100, and 300 stops the loop, so two locks move and 900 is
    ''' returned. LockList.Locks must not be Nothing.
    ''' </summary>
    Public Function MoveLockStatus(ByVal LockList As LockList, ByVal MaxBytes As Integer) As Integer

        ' Created 4/28/2018 v 8.2.0.9 - Enables moving of LockStatus objects up to the MaxBytes size to the passed LockList
        ' This is specifically designed for moving LockStatus objects to a manageable size message for use in broadcasting via the ServiceBus

        Dim SizeOfLocks As Integer = 0
        Dim index As Integer
        Dim NextSize As Integer

        ' First clear the previous locks in the list
        LockList.Locks.Clear()

        ' Set first and cleared below if any lock is left behind. An empty Me.Locks yields an
        ' empty block marked as the end of the list.
        LockList.Flags = LockList.Flags Or LockList_Flags.EndOfCompleteList

        If Me.Locks.Count Then
            ' Attempt to locate start of locks that fit in the passed MaxBytes
            LockList.Locks.Capacity = Me.Locks.Count
            For index = 0 To Me.Locks.Count - 1
                ' If the first lock alone is larger than MaxBytes, nothing moves, 0 is returned
                ' and EndOfCompleteList ends up cleared while Me.Locks stays unchanged.
                NextSize = Me.Locks(index).ClassSize
                If NextSize > MaxBytes Then Exit For
                SizeOfLocks += NextSize
                Dim NextLock As LockStatus = Me.Locks(index)
                ' The same object is added, not a copy, so this flag change is seen by anyone else
                ' holding that lock.
                NextLock.Flags = NextLock.Flags Or LockStatus.LockStatus_Flags.LockWasReportedToJob
                LockList.Locks.Add(NextLock)
                MaxBytes -= NextSize
            Next
            ' A For loop that runs to the end leaves index at Count, so this branch means no Exit
            ' For happened and every lock was moved.
            If index >= Me.Locks.Count Then
                ' Not limited by max bytes, so all of these locks are transferred
                Me.Locks.Clear()
            Else
                LockList.Flags = LockList.Flags And (Not LockList_Flags.EndOfCompleteList)
                ' index equals the number of locks moved, so only those are dropped.
                Me.Locks.RemoveRange(0, index)
            End If

        End If

        Return SizeOfLocks

    End Function

    Public Overrides Function ToString() As String
        Return ToString(True)
    End Function
    Public Overloads Function ToString(ByVal IncludeLocks As Boolean) As String
        Dim Text As String

        With New StringBuilder(4096)
            .AppendFormat("LockList JobKey={0}, TimeStamp={1}", JobKey.ToString, TimeStamp)
            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("Flags={0}, ComServiceId={1}", Flags.ToString, ComServiceId.ToString)
            .AppendFormat(", RequestId={0}", RequestId)
            .AppendFormat(", ClassSize={0:n0}", ClassSize)
            If TraceSerializedSizes Then .AppendFormat(", SerializedSize={0:n0}", SerializedSize(Of LockList)(Me))
            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("Locks.Count={0:n0}, BlockNumber={1:n0}, ViaServiceBus={2}, ClientVersion=0x{3:x}", Locks.Count, BlockNumber, ViaServiceBus, ClientVersion)
            If IncludeLocks Then
                For Index = 0 To Locks.Count - 1
                    .Append(Environment.NewLine)
                    .Append(Environment.NewLine)
                    .Append(Locks(Index).ToString(4))  ' in the .ToString(4) method, the parameter is the indent
                Next
            End If
            Text = .ToString
        End With

        Return Text

    End Function

    Public Sub New()
        MyBase.New()
        ' Locks starts non-null so MoveLockStatus and ToString can use it directly.
        Locks = New List(Of LockStatus)
        TimeStamp = DBDateZero
    End Sub

    Public Function Clone() As LockList

        ' Added 5/16/2024 v 10.0.0.0

        Dim Copy As LockList

        ' MemberwiseClone is shallow, so Locks is replaced below with clones to avoid sharing lock
        ' objects.
        Copy = MemberwiseClone()

        With Copy
            ' A fresh RequestId makes the copy distinguishable from the original message.
            .RequestId = Guid.NewGuid
            ' Make a copy of the Locks list
            If Me.Locks IsNot Nothing Then
                .Locks = New List(Of LockStatus)(Me.Locks.Count)
                For Each value As LockStatus In Me.Locks
                    .Locks.Add(value.Clone)
                Next
            End If
        End With

        Return Copy

    End Function

    Public ReadOnly Property ClassSize As Integer
        ' Created 4/12/2018 v 8.1.0.1
        Get
            ' This is an estimate, not the serialized size. The fixed part totals 84 bytes, so an
            ' empty Locks list gives 84.
            Dim Size As Integer = 12  ' Flags (4 bytes) + Locks.Count (4) + ClientVersion (4)
            Size += 8   ' ComServiceId
            Size += 8   ' ViaServiceBus
            Size += 8   ' BlockNumber (Int64)
            Size += 48  ' JobKey (Guid)
            If Me.Locks IsNot Nothing Then
                For Each Lock As LockStatus In Me.Locks
                    Size += Lock.ClassSize
                Next
            End If
            Return Size
        End Get
    End Property

End Class
