Imports MELRADEXStdBaseLib

Imports System.Runtime.Serialization
Imports System.Text

''' <summary>
''' Reports on current status of an active file action task.
''' </summary>
''' <remarks></remarks>
<DataContract()>
Public Class FileActionStatus

    ''' <summary>
    ''' Things to be aware of during action.
    ''' </summary>
    ''' <remarks>Bit enumeration - combine using OR</remarks>
    <Flags()>
    Public Enum FileActionFlags
        None = 0
        ''' <summary>
        ''' All destinations of this file action are doing a replace operation with no checks.
        ''' </summary>
        ''' <remarks></remarks>
        AllDestsReplaces = 1
        ''' <summary>
        ''' All destinations of this file action for this file are doing an add operation.  Server side sets this
        ''' the first time a file is copied for a folder-add.
        ''' </summary>
        ''' <remarks></remarks>
        AllDestsAdds = 2
        ''' <summary>
        ''' A database backup is being performed.  If it is a parralel backup, not all buffers for the file are being copied.
        ''' </summary>
        ''' <remarks></remarks>
        SQLBackupDb = 4
        ''' <summary>
        ''' An existing backup is being copied to another location.
        ''' </summary>
        ''' <remarks></remarks>
        SQLBackupCopy = 8
        ''' <summary>
        ''' Perform a restore of the backup to the current database.
        ''' </summary>
        ''' <remarks></remarks>
        SQLRestore = 16
        ''' <summary>
        ''' Verify SQL Backup file.
        ''' </summary>
        ''' <remarks></remarks>
        SQLVerifyBackup = 32
        ''' <summary>
        ''' The file-task is replicating a file use a delta-status file to determine what blocks are changed and should be replicated.  The delta-status is transferred from the MELRADEX.SDK warehouse utility.
        ''' </summary>
        ''' <remarks></remarks>
        DeltaStatus = 64
        ''' <summary>
        ''' Set when connecting to reestablish an incomplete copy progress file
        ''' </summary>
        ''' <remarks></remarks>
        IncompleteCopyProgress = 128
        ''' <summary>
        ''' Set if the FileName request references a Directory
        ''' </summary>
        ''' <remarks></remarks>
        IsFolder = 256
        ''' <summary>
        ''' Server is in process of VSS Open
        ''' </summary>
        ''' <remarks></remarks>
        VSSOpenInProgress = 512
    End Enum

    ''' <summary>
    ''' Order fixes each member's position in the serialized data. Sender and receiver must use
    ''' the same numbers, so new members belong after 12.
    ''' </summary>
    <DataMember(Order:=1)>
    Public Property FileAction() As FileTaskRequest.ActionRequests

    ''' <summary>
    ''' Computed for display only and not serialized.
    ''' </summary>
    Public ReadOnly Property FileActionTypeDisplay As String
        Get

            Dim Result As String = ""

            ' Only the SQLBackupDb action is refined by flags. When several SQL flags are set,
            ' the first match in this order wins: SQLBackupDb, SQLBackupCopy, SQLRestore,
            ' SQLVerifyBackup. With none of them set, Result stays empty and the general
            ' mapping below applies.
            If FileAction = FileTaskRequest.ActionRequests.SQLBackupDb Then
                If (Flags And FileActionFlags.SQLBackupDb) <> 0 Then
                    Result = "Backup SQL Database"
                ElseIf (Flags And FileActionFlags.SQLBackupCopy) <> 0 Then
                    Result = "Copy SQL Backup"
                ElseIf (Flags And FileActionFlags.SQLRestore) <> 0 Then
                    Result = "Restore SQL Database"
                ElseIf (Flags And FileActionFlags.SQLVerifyBackup) <> 0 Then
                    Result = "Verifying SQL backup file"
                End If
            End If

            ' Any action without its own case shows its enum name, including SQLBackupDb with
            ' no SQL flag. IsFolder only changes the text for Copy, Delete and Rename.
            If Len(Result) = 0 Then
                Select Case FileAction
                    Case FileTaskRequest.ActionRequests.Alter : Result = "Alter"
                    Case FileTaskRequest.ActionRequests.ArchiveAdd : Result = "Archive Folder"
                    Case FileTaskRequest.ActionRequests.ArchiveAlter : Result = "Archive Alter"
                    Case FileTaskRequest.ActionRequests.ArchiveDelete : Result = "Archive Delete"
                    Case FileTaskRequest.ActionRequests.Compare : Result = "Compare"
                    Case FileTaskRequest.ActionRequests.Copy
                        If (Flags And FileActionFlags.IsFolder) <> 0 Then Result = "Add Folder" Else Result = "Copy"
                    Case FileTaskRequest.ActionRequests.Delete
                        If (Flags And FileActionFlags.IsFolder) <> 0 Then Result = "Delete Folder" Else Result = "Delete"
                    Case FileTaskRequest.ActionRequests.Move : Result = "Move"
                    Case FileTaskRequest.ActionRequests.Rename
                        If (Flags And FileActionFlags.IsFolder) <> 0 Then Result = "Rename Folder" Else Result = "Rename"
                    Case Else : Result = FileAction.ToString
                End Select
            End If

            Return Result

        End Get
    End Property

    <DataMember(Order:=2)>
    Public Property SubFolder() As String

    <DataMember(Order:=3)>
    Public Property SourceRoot() As String

    <DataMember(Order:=4)>
    Public Property DestRoots() As String()

    <DataMember(Order:=5)>
    Public Property FileName() As String

    <DataMember(Order:=6)>
    Public Property StartTime() As Date
        Get
            Return _StartTime
        End Get
        Set(value As Date)
            ' Clearing the Kind makes the serializer write the date without a time zone
            ' offset, so the receiver sees the same clock value. Deserialization also goes
            ' through this setter.
            _StartTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _StartTime As Date

    <DataMember(Order:=7)>
    Public Property FileSize() As Long

    <DataMember(Order:=8)>
    Public Property BytesCopied() As Long

    <DataMember(Order:=9)>
    Public Property BytesTransmitted() As Long

    <DataMember(Order:=10)>
    Public Property Flags As FileActionFlags

    <DataMember(Order:=11)>
    Public Property RequestId As Guid

    <DataMember(Order:=12)>
    Public Property LastActionActivityCheck As Date
        Get
            Return _LastActionActivityCheck
        End Get
        Set(value As Date)
            _LastActionActivityCheck = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _LastActionActivityCheck As Date

    ''' <summary>
    ''' Not a DataMember, so it is not serialized and a received copy holds 0.
    ''' </summary>
    Public Property RetransmitsPerSec As Single

    Public Function Clone() As FileActionStatus
        ' Shallow copy: both objects share the same DestRoots array, and the cached _ClassSize
        ' is carried over.
        Dim Result As FileActionStatus = DirectCast(MemberwiseClone(), FileActionStatus)
        Return Result
    End Function

    Public Overrides Function ToString() As String

        Dim Result As New StringBuilder(1024)

        With Result
            .Append("FileActionStatus ")
            .AppendFormat("FileAction={0}, SourceRoot={1}, SubFolder={2}, FileName={3}",
                          FileAction.ToString, SourceRoot, SubFolder, FileName)
            .AppendFormat(", RequestId={0}", RequestId.ToString)
            .AppendFormat(", ClassSize={0:n0}", ClassSize)
            If SharedHelper.TraceSerializedSizes Then .AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(Me))
            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("StartTime={0:yyyy-MM-dd HH:mm:ss}, FileSize={1:n0}, BytesCopied={2:n0}, BytesTransmitted={3:n0}, Flags={4}", StartTime, FileSize, BytesCopied, BytesTransmitted, Flags.ToString)
            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("LastActionActivityCheck={0}", _LastActionActivityCheck)
            .AppendFormat(", RetransmitsPerSec={0:n1}", RetransmitsPerSec)
            If DestRoots IsNot Nothing Then
                For Each DestRoot As String In DestRoots
                    .Append(Environment.NewLine)
                    .Append("    ")
                    .Append("DestRoot=")
                    .Append(DestRoot)
                Next

            End If
        End With

        Return Result.ToString

    End Function

    Private _ClassSize As Integer
    ''' <summary>
    ''' Rough in-memory size estimate for logs. It is computed on first read and then cached, so
    ''' later changes to the strings or DestRoots do not alter it; ToString triggers that first
    ''' read. Example: SubFolder "a", SourceRoot "C:\" and FileName "x.txt" give 104 + 6 + 9 =
    ''' 119. Two DestRoots "D:\" and "E:\" each add 8 + 2 + 3, for 145.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            If _ClassSize = 0 Then
                _ClassSize = 8    'object header
                _ClassSize += 16  'CPointers
                _ClassSize += 16 + 8 + 8 + 8  '(Enum, 3 dates)
                _ClassSize += 24
                _ClassSize += 16
                Dim Enc As New System.Text.UTF8Encoding
                ' Appending "" lets Nothing strings count as zero bytes instead of failing.
                _ClassSize += 6 + Enc.GetByteCount(SubFolder & SourceRoot & FileName & "")
                If DestRoots IsNot Nothing Then
                    _ClassSize += 8 * DestRoots.Length
                    For I = 0 To UBound(DestRoots)
                        ' A Nothing element counts as zero bytes here as well.
                        _ClassSize += 2 + Enc.GetByteCount(DestRoots(I) & "")
                    Next
                End If
            End If

            Return _ClassSize
        End Get
    End Property

    ''' <summary>
    ''' The dates go through the setters so they get the same Kind as any other assigned date.
    ''' DataContractSerializer does not run this constructor when deserializing, so received
    ''' objects take their dates from the data.
    ''' </summary>
    Public Sub New()
        StartTime = MELRADEXBase.DBDateZero
        LastActionActivityCheck = MELRADEXBase.DBDateZero
    End Sub

End Class
