Imports System.Runtime.Serialization
Imports System.IO
Imports MELRADEXStdEnumLib.MELRADEXEnums
Imports System.Security.AccessControl
Imports MELRADEXStdEnumLib.WinAPIs
Imports MELRADEXStdBaseLib.MELRADEXBase

''' <summary>
''' Message record shared by all three sides. The DataMember Order values fix the element order on
''' the wire and must agree between peers. FileHTemplate carries no DataMember, so it is never sent
''' and is IntPtr.Zero on the receiving side. A handle is only valid within the process that opened
''' it.
''' </summary>
<DataContract()> Public Class MELRADEXFileRequest

    ' This class represents a request to process a single file.  
    ' used for backups or torms synchronizations

    Public Sub New()

    End Sub

    ' Error code returned by the server, backup agent or Torms on a file request - 0 means success, all other numbers mean error code returned by OS or agent - non-zero values Returned to Torms in Client Calculated updates in case of an error shortly after file is sent
    <DataMember(Order:=1)> Public Property ErrorCode As System.Int32
    ' Total File Size of backup file - ONLY used during a restore to set file size in case of Deltas - Must be set to zeros on initial backup request - can't be changed during restore or initial backup because it also serves as a checkpoint by the server
    <DataMember(Order:=2)> Public Property TotalFileSize As System.Int64
    ' Total Portion of the file that was recovered from the backup disk at any point - can be used to resume files that were partially recovered for large files
    <DataMember(Order:=3)> Public Property RecoveredFileSize As System.Int64
    ' 64-bit File time from last write - currently handled on backup agents on local file system - Torms doesn't currently set or use this value
    <DataMember(Order:=4)> Public Property LastWriteTime As System.Int64

    '/*
    '  Create flags using this request: 
    '  When creating file:
    '  For "WRITE" flags, remember to add FILE_READ_ATTRIBUTES | SYNCHRONIZE if you are writing to a normal file
    '  Always add FILE_FLAG_SEQUENTIAL_SCAN attr if you are copying files sequentially
    '  Always add OPEN_REPARSE_POINT attr if you are recreating reparse points during a restore
    '  If using Backup* commands to read and write streams, set Request flags ioUseBackupRead/ioUseBackupWrite
    '  When Opening file:
    '  Always add FILE_READ_ATTRIBUTES | SYNCHRONIZE (?) to open
    '  Always add FILE_FLAGS_WRITE_THROUGH if you want to make sure each write completes immediately and not just the FileClose command.
    '  Always add OPEN_REPARSE_POINT attr if you are recreating reparse points during a restore
    '  
    '  Important: This class is SHARED between Client(Torms/Agent), and Server so that we may put a debug break in the send/receive to view these variables (client sends and then waits for server to complete processing - nice little debug tool on both sides!).
    '*/

    ' Set this value on agent - used by agent to persist RECALL settings into settings.ini file - Torms doesn't care about these values
    <DataMember(Order:=5)> Public Property FileAccess As AccessFlags
    ' Set this value on agent - used by agent to persist RECALL settings into settings.ini file - Torms doesn't care about these values
    <DataMember(Order:=6)> Public Property FileShareMode As ShareFlags
    ' Set this value on agent - used by agent to persist RECALL settings into settings.ini file - Torms doesn't care about these values
    <DataMember(Order:=7)> Public Property FileDisposition As CreationFlags
    ' More File Attributes when creating file - Torms doesn't set this value - on the agent, this is used in pretty much all agent calls so be sure to set on the agent for file synchronizations and restores
    <DataMember(Order:=8)> Public Property FileFlagsAttr As System.Int32
    ' File handle for template if provided by user - set to zere for all except for when making a COPY of the file as part of an DeltaReverse - used for NEW file so that new and original file can share some components on ReFS
    Public Property FileHTemplate As IntPtr

    ' Number of streams uploaded for this file - used just for tracking purposes, NOT needed to handle file processing
    ' * ALWAYS INITIALIZED BY TORMS FILESYNC BEFORE BACKUP - Used by Torms in synchronized and auto backups, so that if stream count on client
    ' * changes, all streams will get synchronized, NOT only the last number of streams
    <DataMember(Order:=9)> Public Property NumStreams As System.Int32
    ' Set this flag to true anytime the first timeas you write a stream, so you can make sure and either zero out the file or set stream data size based on last cache settings for deltas, then set this to false (note: make this OFF just for detecting whether you need to ZERO OUT the stream for deltas, NOT for checking for performance reasons)
    <DataMember(Order:=10)> Public Property HasNonDataStreams As System.Boolean
    ' Flags describing available commands you may issue for a file (set by client to read for connection type and for agent to set read, write, and restore sections)
    <DataMember(Order:=11)> Public Property Flags As MELRADEX_File_Request_Flags

    ' File name of temporary location at Torms_BACKUP and Torms_RESTORE temporary folders if Request Flags are set for ioCreateTemp - torms sets when backing up large files or making or restoring bak@ file before replacing originals
    <DataMember(Order:=12)> Public Property TempName As String
    ' Fully qualified file name of file (Torms or Agent) - Used for all Requests
    <DataMember(Order:=13)> Public Property FileName As MELRADEXPathInfo
    ' Fully qualified file name of delta file in Torms_BACKUP folder (Agent)- used for GetFileDelta, CloseFileDelta, GetFileStream, CloseBackupStream, BackupFile, and BackupFileDelta 
    <DataMember(Order:=14)> Public Property DeltaPath As MELRADEXPathInfo

    ' DataContract extended file props - must be popuplated if ANY one filed set for a file request or the Version Flag won't get set
    ' * on the server
    ' The datacontract class was created to allow us to extend contracts in a way supported by the datacontract model, and have a much
    ' easier time adding features like IsRequired = false or other data contract extensions only for one dataflow - Kept traditional
    ' versioning to first two DataMember so that calculated updates can track the file before switching to the new extended values.
    ' * DON'T USE VERSION FIELD - BE SURE IT IS NOT SET
    <DataMember(Order:=15)> Public Property FileRequest2 As MELRADEXFileRequest2

    ' VERSION OF UPDATE STRUCTURE for BOTH THE SERVER AND THE AGENT - file was modified to add extras
    ' * Version of structure - V1.0 is current TORMS 4.0 and Agent 4.0 BETA - V1.1 represents the version with Extra data contract values set
    <DataMember(Order:=16)> Public Property Version As System.Int32


    ''' <summary>
    ''' DataContractSerializer writes enum values by member name, not by number, and writes a Flags
    ''' value as the names of its set bits. Renaming a member breaks exchange with peers built on
    ''' the old names, and a value holding a bit with no named member cannot be serialized. Each
    ''' member must keep its own single bit.
    ''' </summary>
    <Flags()> Public Enum MELRADEX_File_Request_Flags
        None = &H0
        ' Request is a copy or restore by the agent and can use backup read to pull extra data streams from the file
        ioUseBackupRead = &H1
        ' Request is a restore by the agent and can use backup write to restore extra data streams back to the file
        ioUseBackupWrite = &H2
        ' On the agent - it is safe to use backup to restore and read streams - all security access files set this to true from the Archive file - on torms - Torms querys agent to see if streams support - and if so displays additional sync details about backupstreams and servicestreams for this file
        ioStreamsSupport = &H4
        ' If the file is an EA stream file, this flag must be set so the agent writer knows whether to close the file and delete it at the end of the restore 
        ioEAStreams = &H8
        ' On the server - The remote agent is calculating a running CRC as part of the download or upload of this file - the server can verify complete file checksum against server generated checksum to insure complete file transfer (not interrupted or lost)
        ioRunningCRC = &H10

        ' ******************** NOT USED BY AGENT WHO CONTROLS ITS OWN COPY OF ORIGINALS AFTER BACKUP and doesn't affect restores ******************************
        ' On agent - This flag was used by the agent before a restore was done so that after the restore was complete the original file
        ' was copied into a backup folder on the agent.
        ' * Still useful on the server after restore is complete to see if we need to check the stamp file to find the latest backup file 
        ioBackupCopySaved = &H20

        ' On Torms Client - used to check if backup folder has already been created on server - Not Used by SWP Agent
        ioFolderCreated = &H40
        ' On Torms Client - used by restore code to check files were stored in encrypted EFS container format by agent.
        ' * If ioEFSFormat is FALSE was used for the last complete file backup, then all archive files were compressed or uncompressed in 
        '   their original format and security information and streams were stored in a TMP file unencrypted
        ioEFSFormat = &H80
        ' This is a Delta Request - Set by GetFileDelta, CloseFileDelta, GetFileStream, CloseBackupStream and BackupFile request 
        ioDelta = &H100


        ' On Torms Server - used by shared library to determine when files are newly synced - takes part of newly sync'd file path plus
        ' timestamp in the file name for the new file, so that it is easier to identify all new files during a restore - Only used 
        ' right after GetFileInfo and CloseBackupStream request to control file date created sort order returned to master client (Torms) 
        ' and Agents (AIS)
        ioCreateTemp = &H200

        ' Mark possible sparse files with this flag before backing up 
        ' * If this flag is set, and file is copied to a non-sparse empty disk, then the file must be manually
        '   zeroed out before trying to write stream as will error on trying to write last stream!!!
        ' * If file is restored to a disk marked as sparse, then we do not need to touch the file, the 
        '   operating system will handle zero writes without allocating space or writing the zeros to disk
        '   on the local volume
        ' * on Torms Client - sets the SPARSE FILE file attribute on the target file after the file is 
        '   restored
        ioSparseFile = &H400
        ' * Request is a backup (bkup@ copy of original file) file request by agent and must be closed remotely complete using command CloseFileChangeStream and ioCreateTemp
        '  OR 
        ' * Request is to restore a backup(bkup@ copy of original file) file request by agent to create a file of the same time from an incremental backup, and must be closed remotely complete using ioCreateTemp
        ioBackupSecurity = &H800
        ' * Request is a restore by agent and must be closed remotely complete using command CloseFileChangeStream 
        '   and ioBackupSecurity is set
        '  OR 
        ' * Request is a copy or archive delta by agent and must be closed remotely complete using command CloseFileDelta  and ioArchSecurity is set
        ioRestoreSecurity = &H1000

        ' * Request is a copy or archive delta by agent and must be closed remotely complete using command CloseFileDelta 
        '  OR
        ' * Request is an incremental archive delta by agent to capture the data changes made between IncrementalEndTime from 
        '   GetFileInfoResponse and the LastWriteTime of file to backup
        ioArchSecurity = &H2000

        ' Send file security information along with file - this flag is used by both the client and the server
        ' * If file open for write or read fails because of access denied, retry and load security information to the file
        ' * tells agent to update the security information on the destination file during or after the copy is completed
        ioCopySecurity = &H4000


        ' On Torms Server - used by shared library to determine when files are newly synced - takes part of newly sync'd file path plus
        ' timestamp in the file name for the new file, so that it is easier to identify all new files during a restore
        ioDeltaAltName = &H8000

        ' On the client - Detect a file change delta since last complete file backup made
        ' - On complete backups, files are compared to last full archive file and if different, a FILE CHANGE archive command is issued.
        ' * first pass checks for same size and last modified date
        ' * second pass will compare file checksums if size and last modified equal
        ioCompare = &H10000

        ' On the client - Use a SNAPSHOT of the file - Sometimes if a file is locked by the system, as in the case of an exchange
        ' database or outlook PST file, we can create a VSS snapshot of the files and use the SNAPSHOT MIRROR copy of the file to 
        ' sync the file and restore the file.
        ioUseVSSDriver = &H20000

        ' This is an incremental update to an archive and file must be preserved 
        ioPreserveFile = &H40000

        ' The last write time of the original file changed during or before we tried to open the file because someone has made changes to the original file
        ioFileChanged = &H80000

        '  A Delete failed even after closing and opening the file - see archive security details to check whether force reason was set
        ioDeleteFail = &H100000

        ' The last restore failed verification so the last restored file and all other files with that same date should be verified 
        ioVerifyAddFail = &H200000

        ' On the server used during a complete backup
        ' Use a temporary subfolder - used for file versioning and restore.  Temporary files include @bkp versions,
        ' Archive files, deletes etc.
        ioUseTmpSubfolder = &H400000

        ' This flag is used on the client and the server - when returned by the server on a GetFileInfo or GetFileChange request, this means the permanent file already exists
        ioExistingFound = &H800000

        ' Use this flag to switch from restore streams using backupread flag to not use this extra data
        ioBackupReadNotSupported = &H1000000

        ' Set this flag when connected to a file server that supports Deltas during a restore, but backupread is not allowed because files were backed up from a different client operating system and restoring to another client operating system.  
        ioDeltaForce = &H2000000

        ' Used by agent to set or check whether a file was opened
        ioUsedOpenFile = &H4000000
        ' Used by agent to set or check whether a file was opened using a snapshot
        ioUsedOldSnapshot = &H8000000
    End Enum

    ''' <summary>
    ''' Builds multi-line diagnostic text. FileName and DeltaPath may be Nothing and are checked
    ''' before use. FileRequest2, when present, follows on its own line at indent 0.
    ''' </summary>
    Public Overrides Function ToString() As String

        ' 4096 is only the starting capacity; the builder grows if the text is longer.
        Dim sb As New System.Text.StringBuilder(4096)
        sb.AppendFormat("MELRADEXFileRequest StructVersion={0}", Version)
        sb.AppendFormat(", ErrorCode={0}", ErrorCode)
        sb.Append(Environment.NewLine)
        ' n0 groups digits using the current culture, e.g. 1234567 becomes "1,234,567" under
        ' en-US.
        sb.AppendFormat("    TotalFileSize={0:n0}", TotalFileSize)
        sb.AppendFormat(", RecoveredFileSize={0:n0}", RecoveredFileSize)
        sb.AppendFormat(", FileAccess={0}", FileAccess.ToString())
        sb.Append(Environment.NewLine)
        sb.AppendFormat("    FileShareMode={0}", FileShareMode.ToString())
        sb.AppendFormat(", FileDisposition={0}", FileDisposition.ToString)
        sb.AppendFormat(", FileFlagsAttr={0}", FileFlagsAttr)
        ' ToInt64 gives the same hex output for 32- and 64-bit handles, e.g. 420 prints as 0x1a4.
        sb.AppendFormat(", FileHTemplate=0x{0:x}", FileHTemplate.ToInt64)
        sb.Append(Environment.NewLine)
        sb.AppendFormat("    NumStreams={0:n0}", NumStreams)
        sb.AppendFormat(", HasNonDataStreams={0}", HasNonDataStreams)
        sb.AppendFormat(", Flags={0}", Flags)
        sb.Append(Environment.NewLine)
        ' A Nothing TempName formats as an empty string, not an error.
        sb.AppendFormat("    TempName={0}", TempName)
        sb.Append(Environment.NewLine)
        If FileName IsNot Nothing Then
            sb.AppendFormat("    FileName.FullPath={0}", FileName.FullPath)
        Else
            sb.Append("    FileName=Nothing")
        End If
        ' The line break is written only when DeltaPath is present, so no empty line appears
        ' otherwise.
        If DeltaPath IsNot Nothing Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("    DeltaPath.FullPath={0}", DeltaPath.FullPath)
        End If

        If FileRequest2 IsNot Nothing Then
            ' The format string holds no braces, so this behaves as a plain Append of the line
            ' break.
            sb.AppendFormat(Environment.NewLine)
            sb.Append(FileRequest2.ToString)
        End If

        Return sb.ToString()

    End Function

End Class
''' <summary>
''' Extended fields for a file request, carried in FileRequest2 of the request. Times are stored as
''' Int64 FILETIMEs, which are the DataMembers. The DateTime properties are unserialized views over
''' them, in which 0 stands for DBDateZero.
''' </summary>
<DataContract()> Public Class MELRADEXFileRequest2
    Public Sub New()

    End Sub

    Private _CurLastWriteTime As Int64
    ''' <summary>
    ''' This property is a DataMember, so the serializer assigns through this setter and the
    ''' clamping below also applies to values received over the wire. The value is a FILETIME:
    ''' 100-nanosecond ticks since 1601-01-01 UTC, e.g. 116444736000000000 is 1970-01-01 00:00 UTC.
    ''' </summary>
    <DataMember(Order:=1)> Public Property CurLastWriteTime As Int64
        Get
            Return _CurLastWriteTime
        End Get
        Set(value As Int64)
            ' Zero is tested first so that 0 stays as the "no time" marker and is never raised to
            ' MinFileTime. Any other value is pulled into the MinFileTime..MaxFileTime range.
            If value <> 0 AndAlso value < MELRADEXStdBaseLib.MELRADEXBase.MinFileTime Then
                ' If dates are less than January 1, 1600, then convert to a small date that won't lose data
                value = MinFileTime
            ElseIf value > MaxFileTime Then
                ' Convert dates beyond the supported range to the max file time so the file never does backup or archive delta
                value = MaxFileTime
            End If

            _CurLastWriteTime = value
        End Set

    End Property

    ''' <summary>
    ''' Not a DataMember; it is a view over CurLastWriteTime and adds nothing to the message. 0 maps
    ''' to DBDateZero and back, so an unset time survives a round trip through this property.
    ''' </summary>
    Public Property CurModificationDate As DateTime
        Get
            If CurLastWriteTime = 0 Then
                Return DBDateZero
            Else
                ' FromFileTimeUtc returns a UTC-kind DateTime, so the value read here is in UTC,
                ' not local time.
                Return DateTime.FromFileTimeUtc(Me.CurLastWriteTime)
            End If
        End Get
        Set(value As DateTime)
            If value = DBDateZero Then
                CurLastWriteTime = 0
            Else
                ' ToFileTimeUtc converts a Local-kind value to UTC first and takes Unspecified as
                ' already UTC. A date earlier than 1601-01-01 UTC makes it throw
                ' ArgumentOutOfRangeException before the setter's clamp is reached.
                Me.CurLastWriteTime = value.ToFileTimeUtc()
            End If

        End Set
    End Property

    <DataMember(Order:=2)> Public Property CurAttributes As MELRADEXStdEnumLib.WinAPIs.FileAttributes
    ''' <summary>
    ''' No storage of its own: it reads and writes CurAttributes, so setting either property changes
    ''' both. System.IO.FileAttributes uses the same bit values as the Win32 file attribute flags.
    ''' </summary>
    Public Property CurIOAttributes As System.IO.FileAttributes
        Get
            Return Me.CurAttributes
        End Get
        Set(Value As System.IO.FileAttributes)
            Me.CurAttributes = Value
        End Set
    End Property
    ' for saving data only - may be used by servers that convert the file format of the file
    <DataMember(Order:=4)> Public Property CurFileSize As Int64

    '** MODIFICATION VALUES AND ATTRIBUTES
    Private _NewCreationTime As Int64
    ''' <summary>
    ''' Same clamping rule as CurLastWriteTime: 0 is kept as unset, and other values are held within
    ''' MinFileTime..MaxFileTime, also on deserialization.
    ''' </summary>
    <DataMember(Order:=5)> Public Property NewCreationTime As Int64
        Get
            Return _NewCreationTime
        End Get
        Set(value As Int64)
            If value <> 0 AndAlso value < MELRADEXStdBaseLib.MELRADEXBase.MinFileTime Then
                ' If dates are less than January 1, 1600, then convert to a small date that won't lose data
                value = MinFileTime
            ElseIf value > MaxFileTime Then
                ' Should never happen with filetime, but just in case, convert large file dates to MaxValue to avoid Overflow errors - few millions of years, but return DateTime.MaxValue to avoid overflow errors instead
                value = MaxFileTime
            End If

            _NewCreationTime = value
        End Set


    End Property
    Public Property NewCreateDate As DateTime
        Get
            If NewCreationTime = 0 Then
                Return DBDateZero
            Else
                Return DateTime.FromFileTimeUtc(Me.NewCreationTime)
            End If
        End Get
        Set(value As DateTime)
            If value = DBDateZero Then
                NewCreationTime = 0
            Else
                Me.NewCreationTime = value.ToFileTimeUtc()
            End If
        End Set
    End Property

    Private _NewLastAccessTime As Int64
    ''' <summary>
    ''' Same clamping rule as CurLastWriteTime.
    ''' </summary>
    <DataMember(Order:=6)> Public Property NewLastAccessTime As Int64
        Get
            Return _NewLastAccessTime
        End Get
        Set(value As Int64)
            If value <> 0 AndAlso value < MELRADEXStdBaseLib.MELRADEXBase.MinFileTime Then
                ' If dates are less than January 1, 1600, then convert to a small date that won't lose data
                value = MinFileTime
            ElseIf value > MaxFileTime Then
                ' Should never happen with filetime, but just in case, convert large file dates to MaxValue to avoid Overflow errors - few millions of years, but return DateTime.MaxValue to avoid overflow errors instead
                value = MaxFileTime
            End If

            _NewLastAccessTime = value
        End Set


    End Property
    Public Property NewLastAccessDate As DateTime
        Get
            If NewLastAccessTime = 0 Then
                Return DBDateZero
            Else
                Return DateTime.FromFileTimeUtc(Me.NewLastAccessTime)
            End If
        End Get
        Set(value As DateTime)
            If value = DBDateZero Then
                NewLastAccessTime = 0
            Else
                Me.NewLastAccessTime = value.ToFileTimeUtc()
            End If
        End Set
    End Property

    Private _NewLastWriteTime As Int64
    ''' <summary>
    ''' Same clamping rule as CurLastWriteTime.
    ''' </summary>
    <DataMember(Order:=7)> Public Property NewLastWriteTime As Int64
        Get
            Return _NewLastWriteTime
        End Get
        Set(value As Int64)
            If value <> 0 AndAlso value < MELRADEXStdBaseLib.MELRADEXBase.MinFileTime Then
                ' If dates are less than January 1, 1600, then convert to a small date that won't lose data
                value = MinFileTime
            ElseIf value > MaxFileTime Then
                ' Should never happen with filetime, but just in case, convert large file dates to MaxValue to avoid Overflow errors - few millions of years, but return DateTime.MaxValue to avoid overflow errors instead
                value = MaxFileTime
            End If

            _NewLastWriteTime = value

        End Set


    End Property

    Public Property NewModificationDate As DateTime
        Get
            If NewLastWriteTime = 0 Then
                Return DBDateZero
            Else
                Return DateTime.FromFileTimeUtc(Me.NewLastWriteTime)
            End If
        End Get
        Set(value As DateTime)
            If value = DBDateZero Then
                NewLastWriteTime = 0
            Else
                Me.NewLastWriteTime = value.ToFileTimeUtc()
            End If
        End Set
    End Property

    <DataMember(Order:=8)> Public Property NewFileSize As Int64
    <DataMember(Order:=9)> Public Property NewAttributes As MELRADEXStdEnumLib.WinAPIs.FileAttributes
    ''' <summary>
    ''' Same shared-storage view as CurIOAttributes, here over NewAttributes.
    ''' </summary>
    Public Property NewIOAttributes As System.IO.FileAttributes
        Get
            Return Me.NewAttributes
        End Get
        Set(Value As System.IO.FileAttributes)
            Me.NewAttributes = Value
        End Set
    End Property

    '** Args for SetSecurity function and reading Archive array indicies 3 - 5
    '* SecurityDescriptor is the maximum buffer size required by Archive format in document.
    '* It is a fixed amount so we can pass large buffer from server to clients directly after 
    '* we get the SecurityDescriptor length and have the length of data to use for the SecurityDescriptorPointer
    '* Since we need the SecurityDescriptorPointer before to call the API to get the SecurityDescriptor Length and then Data
    '* to then allow us to copy the data to the BackupStreamInfo structure being read, we have to dimension a large
    '* array for this purpose (about 128K as a guess, but should easily be increased as Windows 7 is already up to 64K)

    '* IMPORTANT: THE MAXIMUM SECURITY DESCRIPTOR CAN BE UP TO 16 times 64K - 64 Bytes
    '* This is a fixed value of 1,048,512 despite the actual value of the security Descriptor which 
    '* can most likely be much smaller.

    ' Send Security Information along with file - used by server and client - Security Information always accompanies metadata and never by themselves
    <DataMember(Order:=11)> Public Property SecurityDescriptor As Byte()


    ' This entry follows the Microsoft API for Backup and Restore of Security Information.
    '    The following requirement is still mandatory for the security descriptor Sacl portion: 
    '* * SecurityInformation Specifies a <Access Control List (ACL)> that contains audit entries; 
    '* * Use the SACL_SECURITY_INFORMATION flag to indicate this. 
    '* * To set the SACL_SECURITY_INFORMATION flag, you must also enable the SE_SECURITY_NAME privilege.
    '* * For more information, see Enabling and Disabling Privileges.
    '** * This flag picks which components of the security descriptor are sent to the client

    ' SecurityInformation values. (winnt.h)
    ' Flag                               Value     Description                                                                     
    ' OWNER_SECURITY_INFORMATION         0x00000001L  The owner identifier of the object is being referenced.
    ' GROUP_SECURITY_INFORMATION         0x00000002L  The primary group identifier of the object is being referenced.
    ' DACL_SECURITY_INFORMATION          0x00000004L  The object's DACL is being referenced.
    ' SACL_SECURITY_INFORMATION          0x00000008L  The object's SACL is being referenced.
    ' LABEL_SECURITY_INFORMATION         0x00000010L  The <mandatory integrity label> is being referenced.
    ' ATTRIBUTE_SECURITY_INFORMATION     0x00000020L  The object's <resource attributes> are being referenced.
    ' SCOPE_SECURITY_INFORMATION         0x00000040L  The object's ACL entries that apply to a <central access policy> (CAP) are being referenced.
    ' BACKUP_SECURITY_INFORMATION        0x00010000L  The object's ACL entries are being referenced by a backup operation.
    ' PROTECTED_DACL_SECURITY_INFORMATION   0x80000000L  Prevents ACEs in a parent object's ACL from being inherited by a child object's ACL.
    ' PROTECTED_SACL_SECURITY_INFORMATION   0x40000000L  Prevents ACEs in a parent object's ACL from being inherited by a child object's ACL.
    ' UNPROTECTED_DACL_SECURITY_INFORMATION 0x20000000L  Allows ACEs in a parent object's ACL to be inherited by a child object's ACL.
    ' UNPROTECTED_SACL_SECURITY_INFORMATION 0x10000000L Allows ACEs in a parent object's ACL to be inherited by a child object's ACL.
    <DataMember(Order:=12)> Public Property SecInfo As MELRADEXStdEnumLib.WinAPIs.SECURITY_INFORMATION

    '* SecurityDescriptorInfo Structure - Allows for multiple Security Descriptors to be stored in this structure
    '* MELRADEX_NTFS, 1
    '* MELRADEX_NTFS_Alternate_Restore = 1024 * 4 = 4096
    '* MELRADEX_NTFS_OS2_EAs = 1024 * 16  = 16384
    <DataMember(Order:=13)> Public Property SecFlags As MELRADEXSecurityDescriptor.MELRADEX_SecurityDescriptor_Flags


    <DataMember(Order:=14)> Public Property NetType As System.Int32
    ' Flags describing multiple system operations on this file or steps completed since connection cycle added
    ' * *** SET THIS FLAG WHEN IN INCREMENTAL DELTA UPDATE MODE
    <DataMember(Order:=15)> Public Property Flags As MELRADEX_File_Request_Flags2

    ' On close, if ioReq2_SetCreateDate is set, the set the file create date to this value
    <DataMember(Order:=16)> Public Property BkupFileCreateDate As Int64
    ''' <summary>
    ''' Unlike the other time fields, BkupFileCreateDate is a plain property with no range clamp.
    ''' Whatever Int64 is assigned or received is stored as is.
    ''' </summary>
    Public Property BackupCreateDate As DateTime
        Get
            If BkupFileCreateDate = 0 Then
                Return DBDateZero
            Else
                Return DateTime.FromFileTimeUtc(Me.BkupFileCreateDate)
            End If
        End Get
        Set(value As DateTime)
            If value = DBDateZero Then
                BkupFileCreateDate = 0
            Else
                Me.BkupFileCreateDate = value.ToFileTimeUtc()
            End If
        End Set
    End Property

    <DataMember(Order:=17)> Public Property CurInstanceId As Int64

    ' Event date and time on complete backups - allows one backup consistency group to be separated from another.
    ' * Set by Backup Controller on complete backups.
    Private _NewEventDate As DateTime = DBDateZero
    ''' <summary>
    ''' DataContractSerializer does not run constructors or field initializers when it rebuilds an
    ''' object. If a sender omits this member, the field holds DateTime.MinValue rather than the
    ''' DBDateZero initializer.
    ''' </summary>
    <DataMember(Order:=18)> Public Property NewEventDate As DateTime
        Get
            Return _NewEventDate
        End Get
        Set(value As DateTime)
            ' Forcing Kind to Unspecified leaves the clock reading unchanged, so 10:00 stays
            ' 10:00. The serializer then writes it with no UTC or offset suffix, and a receiver in
            ' another time zone reads back the same reading instead of converting it to its own
            ' local time.
            _NewEventDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)

        End Set
    End Property

    ''' <summary>
    ''' Same rule as the first flags enum: values cross the wire as member names, so names and bits
    ''' must match on every peer and every set bit must belong to a named member.
    ''' </summary>
    <Flags()> Public Enum MELRADEX_File_Request_Flags2
        None = 0

        ' This compare object gets the file backed up during archive apply processing on a delta archive
        ' * For Windows - ReplaceFile
        ioReq2_ReplaceFile = &H1
        ' * Restorers - If Zero length file & deleted on target instead of changed, delete the local copy before starting copy of the file
        ioReq2_DeleteOld = 2

        ' On a restore, the agent normally uses a create - this tells the agent to open a file instead
        ioReq2_OpenFile = &H4

        ' On a restore the server, always set to true now - leave for compatibility with 3rd party agents
        ioReq2_AdvOpenFile = &H8

        ' For a backup - this flag is system level flag, and tells the server if the agent supports archive security files
        ioReq2_SrcArchive = &H10

        ' Always set when during a backup so that a file is handled consistently if the user unlocks a file during the backup
        ioReq2_LockDest = &H20

        ' (**** SET BY APPLY ARCHIVE ON RESTORE BEFORE SETTING LAST WRITE TIME !!!!!!!!!!!!!) - Not set by torms code, only by agent during restore
        ' To override date last changed when date time on flie is set before closing - 
        ioReq2_SetCreateDate = &H40

        ' On close, replace security information
        ioReq2_UseReplacedSecur = &H80
        ' Passed during closefile to indicate to local agent we should force close this file during close
        ioReq2_ForceClose = &H100

        ' Passed during GetFileInfo request for a READ to insure that a file opened by this last request is still the same as the Last Backup File
        ioReq2_VerifyAdd = &H200

        ' Compares last access date time vs stream last access date time on an CloseFileChangeStream command on the agent to see if we should use the source access data or not
        ioReq2_SrcAccessDate = &H400

        ' If Open fails with a file in use by another application in a RESTORE GetFileInfo Request, do not verify the open file matches the last
        ' file archived if this flags is used.
        ioReq2_NoOpenVerify = &H800

        ' NTFS compression handling
        ioReq2_NTFSCompressUseSrc = &H1000
        ioReq2_NTFSCompressAlways = &H2000
        ioReq2_NTFSCompressInherit = &H4000
        ioReq2_NTFSCompressNever = &H8000

        ' Create folders if they do not exist
        ioReq2_CreateFolders = &H10000

        ' On a backup only - set to TRUE to inherit indexing or FALSE to disable indexing
        ' * use this attribute to only set indexing attributes if it is necessary for the current file
        ioReq2_InheritIndexing = &H20000
    End Enum

    ''' <summary>
    ''' No indent and no descriptor parsing; only the descriptor length appears.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ToString(0, 0)
    End Function
    Public Overloads Function ToString(ByVal Indent As Integer, _
        Optional DetailLevel As LogDetailLevels = LogDetailLevels.None) As String

        Dim sIndent As String = ""
        ' A zero or negative Indent gives no indent, so New String is never called with a negative
        ' count, which would throw.
        If Indent > 0 Then
            sIndent = New String(" "c, Indent)
        End If

        ' The placeholders are not in argument order: {14} CurInstanceId sits on the second line
        ' and {15} NewEventDate on the fourth. A new argument must be appended after index 15 and
        ' referenced by its index. FFF drops trailing zero digits, e.g. 13:45:30.120 prints as
        ' 13:45:30.12. Dates print in the Kind they hold, which is UTC for those built by
        ' FromFileTimeUtc.
        Dim sRet As String = String.Format("{0}MELRADEXFileRequest2 CurModificationDate={1:yyyy-MM-dd HH:mm:ss.FFF}, CurIOAttributes={2}" + System.Environment.NewLine + _
            "{0}    CurFileSize={3:n0}, CurInstanceId={14:n0}, NewCreateDate={4:yyyy-MM-dd HH:mm:ss.FFF}" + System.Environment.NewLine + _
            "{0}    NewModificationDate={5:yyyy-MM-dd HH:mm:ss.FFF}, NewLastAccessDate={6:yyyy-MM-dd HH:mm:ss}, NewFileSize={7:n0}" + System.Environment.NewLine + _
            "{0}    NewIOAttributes={8}, NewEventDate={15:yyyy-MM-dd HH:mm:ss}" + System.Environment.NewLine + _
            "{0}    SecInfo={9}, SecFlags={10}, NetType={11}" + System.Environment.NewLine + _
            "{0}    Flags={12}" + System.Environment.NewLine + _
            "{0}    BackupCreateDate={13:yyyy-MM-dd HH:mm:ss}", _
            sIndent, Me.CurModificationDate, Me.CurIOAttributes.ToString, Me.CurFileSize, Me.NewCreateDate, Me.NewModificationDate, Me.NewLastAccessDate, _
            Me.NewFileSize, Me.NewIOAttributes.ToString, Me.SecInfo.ToString, Me.SecFlags.ToString, Me.NetType.ToString, Me.Flags.ToString, Me.BackupCreateDate, _
            Me.CurInstanceId, Me.NewEventDate)

        sRet = sRet & System.Environment.NewLine

        ' An empty array is reported the same as Nothing.
        If Me.SecurityDescriptor Is Nothing OrElse Me.SecurityDescriptor.Length = 0 Then
            sRet = sRet & sIndent & "    SecurityDescriptor=Nothing"
        ElseIf CBool(DetailLevel And LogDetailLevels.Detailed_Security_Descriptors) Then
            ' The CommonSecurityDescriptor constructor parses the binary form and throws if the
            ' bytes are not a valid descriptor, so at this detail level a malformed buffer makes
            ' ToString throw. isContainer and isDS are False, so the descriptor is read as one for
            ' a plain, non-container object.
            Dim comSecurity As New CommonSecurityDescriptor(isContainer:=False, isDS:=False, binaryForm:=Me.SecurityDescriptor, offset:=0)

            ' Indent + 4 nests the descriptor trace under this block's own four-space lines.
            sRet = sRet & MELRADEXSecurityDescriptor.TraceSecurityDescriptor(comSecurity, Indent + 4)
        Else
            sRet = sRet & sIndent & String.Format("    SecurityDescriptor.Length={0:n0}", Me.SecurityDescriptor.Length)
        End If
        Return sRet

    End Function
    ' Used for Version Archives
    Public Function Clone() As MELRADEXFileRequest2
        ' MemberwiseClone copies every field. SecurityDescriptor is the only reference-type
        ' member, so once that array is duplicated below, the clone shares nothing mutable with
        ' this instance and either can be edited without touching the other.
        Dim SecureCopy As MELRADEXFileRequest2 = DirectCast(MyBase.MemberwiseClone(), MELRADEXFileRequest2)
        ' Copy Security Descriptor with New Values for passing to UpdateArchive
        If SecurityDescriptor IsNot Nothing Then
            ' For an empty descriptor Length - 1 is -1, and New Byte(-1) {} yields a zero-length
            ' array, so an empty array clones to a new empty array. Nothing stays Nothing from the
            ' memberwise copy.
            SecureCopy.SecurityDescriptor = New Byte(SecurityDescriptor.Length - 1) {}
            Array.Copy(SecurityDescriptor, SecureCopy.SecurityDescriptor, SecurityDescriptor.Length)
        End If
        Return SecureCopy
    End Function


End Class
