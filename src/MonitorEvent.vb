Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization
Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib

''' <summary>
''' Holds monitor event class information for a USN event.
''' </summary>
<Serializable()> _
<DataContract()> _
Public Class MonitorEvent

    ''' <summary>
    ''' Monitor rule relation ID. 
    ''' </summary>
    ''' <value>
    ''' The purpose of this relation ID is to relate this object with the object holding the event details.
    ''' </value>
    ''' <returns>The relation ID</returns>
    <DataMember(Order:=1)> _
    Public Property RelationId() As Integer
        Get
            Return _RelationId
        End Get
        Set(ByVal value As Integer)
            _RelationId = value
        End Set
    End Property
    Private _RelationId As Integer

    ''' <summary>
    ''' The root of the monitored volume. 
    ''' </summary>
    ''' <value>
    ''' The purpose of this root is to identify the monitored path. 
    ''' This is the index of the monitored path in the monitored path list.
    ''' </value>
    ''' <returns>The root index of the monitored path.</returns>
    <DataMember(Order:=2)> _
    Public Property RootIndex() As Integer
        Get
            Return _RootIndex
        End Get


        Set(ByVal value As Integer)
            _RootIndex = value
        End Set
    End Property
    Private _RootIndex As Integer

    ''' <summary>
    ''' Identifies the subfolder (included in the file/folder path) that matched a subfolder mask in the monitor rule.
    ''' </summary>
    ''' <value>
    ''' The purpose of this value is to only return events for the subfolder or subfolders specified in the monitor rule. 
    ''' This is most commonly used to monitor only a specific subfolder.
    ''' </value>
    ''' <returns>The subfolder matching a subfolder mask in the monitor rule.</returns>
    <DataMember(Order:=3)> _
    Public Property Subfolder() As String
        Get
            Return _Subfolder
        End Get
        Set(ByVal value As String)
            _Subfolder = value
        End Set
    End Property
    Private _Subfolder As String

    ''' <summary>
    ''' The file or folder name of the changed object.
    ''' </summary>
    ''' <value>
    ''' This value has the same meaning as USN_RECORD.FileName
    ''' </value>
    ''' <returns>File or folder name</returns>
    <DataMember(Order:=4)> _
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property
    Private _FileName As String

    ''' <summary>
    ''' The index of the monitor rule linked to this event.
    ''' </summary>
    ''' <value>
    ''' This value is useful for determining which monitor rule caused this event.
    ''' </value>
    ''' <returns>Monitor rule index</returns>
    <DataMember(Order:=5)> _
    Public Property RuleIndex() As Integer
        Get
            Return _RuleIndex

        End Get
        Set(ByVal value As Integer)
            _RuleIndex = value

        End Set
    End Property
    Private _RuleIndex As Integer

    ''' <summary>
    ''' Update sequence number (USN). Unique identifier of the journal record.
    ''' </summary>
    ''' <value>
    ''' This value has the same meaning as USN_RECORD.Usn
    ''' </value>
    ''' <returns>Update sequence number (USN)</returns>
    <DataMember(Order:=6)> _
    Public Property USN() As Long

    ''' <summary>
    ''' Offset to the next record in the output buffer. 
    ''' </summary>
    ''' <value>
    ''' This value has the same meaning as USN_RECORD.RecordLength
    ''' This is also used to save a persistent restart point for the application. 
    ''' When you call DeviceIoControl again with this offset, you can obtain further 
    ''' update sequence number (USN) event information from the journal.
    ''' </value>
    ''' <returns>Offset to the next record in the output buffer.</returns>
    <DataMember(Order:=7)> _
    Public Property NextUSN() As Long

    ''' <summary>
    ''' File reference number (FRN) of the journal record. Unique identifier of an NTFS/ReFS file.
    ''' </summary>
    ''' <value>
    ''' This value has the same meaning as USN_RECORD.FileReferenceNumber. See FRN for more information.
    ''' </value>
    ''' <returns>Unique identifier of an NTFS/ReFS file.</returns>
    <DataMember(Order:=8)> _
    Public Property FRN() As FRN

    ''' <summary>
    ''' The timestamp of how the file/folder was updated (TimeStamp).
    ''' </summary>
    ''' <value>
    ''' Time that the file/folder was added or last updated in the filesystem.
    ''' </value>
    ''' <returns>A long value that represents a file_time structure.</returns>
    <DataMember(Order:=9)> _
    Public Property EventTimestamp() As Long

    ''' <summary>
    ''' The kind of event occurring for this USN record.
    ''' </summary>
    ''' <value>
    ''' This value has the same meaning as USN_RECORD.Reason
    ''' </value>
    ''' <returns>Flags that identify the kind of event for this USN record.</returns>
    <DataMember(Order:=10)> _
    Public Property USN_ReasonCode() As MELRADEXEnums.USN_ReasonCodes

    ''' <summary>
    ''' The file or folder attributes of this USN record.
    ''' </summary>
    ''' <value>
    ''' This value has the same meaning as USN_RECORD.FileAttributes.
    ''' All properties are available in constant values named "File_Attribute_*"
    ''' </value>
    ''' <returns>The file attributes of this USN record.</returns>
    <DataMember(Order:=11)> _
    Public Property FileAttributes() As WinAPIs.FileAttributes

    ''' <summary>
    ''' Alias for FileAttributes property that returns a System.IO.FileAttributes value.
    ''' </summary>
    ''' <value>System.IO.FileAttributes</value>
    ''' <returns>File attributes.</returns>
    Public Property FileIOAttributes() As System.IO.FileAttributes
        Get
            ' This is a plain numeric cast, so every bit is kept, including bits
            ' System.IO.FileAttributes has no name for. In that case ToString shows the whole
            ' value as a number.
            Return CType(Me.FileAttributes, System.IO.FileAttributes)
        End Get
        Set(ByVal value As System.IO.FileAttributes)
            ' This alias has no DataMember, so the value is stored and serialized only through
            ' FileAttributes.
            Me.FileAttributes = CType(value, WinAPIs.FileAttributes)
        End Set
    End Property

    ''' <summary>
    ''' Flags indicating what occured during processing of this event.
    ''' </summary>
    ''' <value>This value has a different purpose than USN_RECORD.SourceInfo</value>
    ''' <returns>Flags indicating what occured during processing of this event.</returns>
    <DataMember(Order:=12)> _
    Public Property Flags() As EventFlags = EventFlags.None
    <Flags()> _
    Public Enum EventFlags
        None = 0
        ''' <summary>
        ''' Bits 0 to 3 are independent flags and can be combined freely.
        ''' </summary>
        DoNotProcess = &H1
        FileLockHeld = &H2
        USNStopFound = &H4
        PossiblePathChange = &H8

        ''' <summary>
        ''' ScanReason masks bits 16 to 23. The Scan* values are codes in that field, not single
        ''' bits. For example, ScanJrnlSmall (&amp;HB0000) contains the bit of ScanRequested
        ''' (&amp;H80000), so an And test for ScanRequested is also true for ScanJrnlSmall.
        ''' Compare Flags And ScanReason with the whole code instead.
        ''' </summary>
        ScanReason = &HFF0000
        ScanOptimize = &H40000
        ScanRequested = &H80000
        ScanJrnlSmall = &HB0000
        ScanFRNNotFound = &HC0000
        ScanLargeJrnl = &HD00000
        ScanBadUSN = &HE00000
        ScanNewJrnl = &HF00000
    End Enum

    ''' <summary>
    ''' The volume identifier.
    ''' </summary>
    ''' <value>
    ''' Not available with Legacy monitoring
    ''' </value>
    ''' <returns>The volume identifier.</returns>
    <DataMember(Order:=13)> _
    Public Property VolumeId() As Long = 0

    ''' <summary>
    ''' Last modification date of the file.
    ''' </summary>
    ''' <returns>Last modification date of the file.</returns>
    <DataMember(Order:=14)> _
    Public Property ModificationDate() As Date
        Get
            Return _ModificationDate
        End Get
        Set(ByVal value As Date)
            ' Only the Kind is cleared and the ticks stay as given. Because the Kind is
            ' Unspecified, serializing and reading back applies no time-zone shift.
            _ModificationDate = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    ''' <summary>
    ''' The field initializer bypasses the setter, so this default keeps whatever Kind
    ''' DBDateZero has.
    ''' </summary>
    Private _ModificationDate As Date = MELRADEXBase.DBDateZero
    ''' <summary>
    ''' File creation date.
    ''' </summary>
    ''' <returns>File creation date</returns>
    <DataMember(Order:=15)> _
    Public Property FileCreationDate() As Date
        Get
            Return _FileCreationDate
        End Get
        Set(ByVal value As Date)
            ' This clears the Kind the same way ModificationDate does.
            _FileCreationDate = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _FileCreationDate As Date = MELRADEXBase.DBDateZero
    ''' <summary>
    ''' File Security error code.
    ''' </summary>
    ''' <value>Win32 error code</value>
    ''' <returns>Win32 error code</returns>
    <DataMember(Order:=16)> _
    Public Property SecurityError() As Integer
    ''' <summary>
    ''' File Security information.
    ''' </summary>
    <DataMember(Order:=17)> _
    Public Property Security() As Byte()
    ''' <summary>
    ''' File size
    ''' </summary>
    <DataMember(Order:=18)> _
    Public Property FileSize() As Long = 0
    ''' <summary>
    ''' This object holds the exception data for an error.
    ''' </summary>
    <DataMember(Order:=19)> _
    Public Property MELRADEXEx As MELRADEXExceptionData

    ''' <summary>
    ''' File modify machine name
    ''' </summary>
    <DataMember(Order:=20)> _
    Public Property AccessedBy As String

    ''' <summary>
    ''' File security of the query file or archive folder (if IsArchived set)
    ''' </summary>
    <DataMember(Order:=21)> _
    Public Property ArchiveSecurity As Byte() = Nothing

    ''' <summary>
    ''' File or Archive folder (if IsArchived set) Create Date
    ''' </summary>
    <DataMember(Order:=22)> _
    Public Property ArchiveCreateDate As Date
        Get
            Return _ArchiveCreateDate
        End Get
        Set(ByVal value As Date)
            ' This clears the Kind the same way ModificationDate does.
            _ArchiveCreateDate = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _ArchiveCreateDate As Date = MELRADEXBase.DBDateZero

    ''' <summary>
    ''' File or Archive folder (if IsArchived set) Event Date
    ''' </summary>
    <DataMember(Order:=23)> _
    Public Property ArchiveEventDate As Date
        Get
            Return _ArchiveEventDate
        End Get
        Set(ByVal value As Date)
            ' This clears the Kind the same way ModificationDate does.
            _ArchiveEventDate = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _ArchiveEventDate As Date = MELRADEXBase.DBDateZero


    ''' <summary>
    ''' Journal EndUSN value
    ''' </summary>
    <DataMember(Order:=24)> _
    Public Property JournalEndUSN As Long

    ''' <summary>
    ''' This event object's ParentFRN. Null if not a parent event.
    ''' </summary>
    <DataMember(Order:=25)> _
    Public Property ParentFRN As FRN


    ''' <summary>
    ''' Returns a text representation of the monitor event.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s As New StringBuilder(4096)

        s.Append("MonitorEvent ")
        ' Reading ClassSize here fills its cache if it is still 0. After that, the figure
        ' reflects the fields as they were at that first read.
        s.AppendFormat("RelationId={0}, RootIndex={1}, ClassSize={2:n0}", RelationId, RootIndex, ClassSize)
        ' The serialized size is computed only when tracing is switched on.
        If SharedHelper.TraceSerializedSizes Then
            s.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(Of MonitorEvent)(Me))
        End If
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("Subfolder={0}", Subfolder)
        s.AppendFormat(", FileName={0}", FileName)
        s.Append(Environment.NewLine)
        s.Append("    ")
        ' USN values print in hex, so a USN of 4096 prints as 0x1000.
        s.AppendFormat("USN=0x{0:x}, NextUSN=0x{1:x}, JournalEndUSN=0x{2:x}", USN, NextUSN, JournalEndUSN)
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("{0}, Parent{1}", FRN.ToString(), ParentFRN.ToString())
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("RuleIndex={0}, FileIOAttributes={1}", RuleIndex, FileIOAttributes.ToString())
        s.Append(Environment.NewLine)
        s.Append("    ")
        ' A FILETIME counts 100-ns ticks from 1601-01-01 UTC, and FromFileTime converts it to
        ' local time. A timestamp of 0 therefore prints near 1601-01-01, shifted by the local
        ' offset.
        s.AppendFormat("EventTimestamp.ToLocalTime={0:yyyy-MM-dd HH:mm:ss.fff}, Flags={1}", Date.FromFileTime(EventTimestamp), Flags.ToString())
        s.AppendFormat(", AccessedBy={0}", AccessedBy)
        s.Append(Environment.NewLine)
        s.Append("    ")
        s.AppendFormat("USN_ReasonCode={0}", USN_ReasonCode.ToString())
        s.Append(Environment.NewLine)
        s.Append("    ")
        ' A Nothing array prints "(none)" while an empty array prints Length=0, which keeps
        ' the two cases apart.
        If ArchiveSecurity IsNot Nothing Then
            s.AppendFormat("ArchiveSecurity.Length={0:n0}", ArchiveSecurity.Length)
        Else
            s.Append("ArchiveSecurity=(none)")
        End If
        s.AppendFormat(", ArchiveCreateDate={0:yyyy-MM-dd HH:mm:ss}", ArchiveCreateDate)
        s.AppendFormat(", ArchiveEventDate={0:yyyy-MM-dd HH:mm:ss}", ArchiveEventDate)
        ' A zero VolumeId suppresses every line below, including MELRADEXEx, even when those
        ' fields hold values.
        If VolumeId <> 0 Then
            s.Append(Environment.NewLine)
            s.Append("    ")
            ' The FFF format drops trailing zeros. For example, .500 prints as .5, and a zero
            ' fraction drops the decimal point too.
            s.AppendFormat("VolumeId={0:n0}, ModificationDate={1:yyyy-MM-dd HH:mm:ss.FFF}, FileCreationDate={2:yyyy-MM-dd HH:mm:ss.FFF}", VolumeId, ModificationDate, FileCreationDate)
            s.Append(Environment.NewLine)
            s.Append("    ")
            s.AppendFormat("FileSize={0:n0}, SecurityError=0x{1:x}", FileSize, SecurityError)
            If Security IsNot Nothing Then
                s.AppendFormat(", Security.Length={0:n0}", Security.Length)
            Else
                s.Append(", Security=(none)")
            End If
            If MELRADEXEx IsNot Nothing Then
                s.Append(Environment.NewLine)
                s.Append(MELRADEXEx.ToString(4))
            End If
        End If

        Return s.ToString
    End Function

    ''' <summary>
    ''' This copies the whole event through Clone(), then replaces the four fields that tie it
    ''' to a relation, root, subfolder and rule. USN, FRN, dates and the remaining fields carry
    ''' over unchanged.
    ''' </summary>
    Public Function Clone(ByVal RelationId As Integer, ByVal RootIndex As Integer, ByVal Subfolder As String, _
                          ByVal RuleIndex As Integer) As MonitorEvent
        Dim Copy As MonitorEvent = Clone()

        Copy.RelationId = RelationId
        Copy.RootIndex = RootIndex
        Copy.Subfolder = Subfolder
        Copy.RuleIndex = RuleIndex

        Return Copy
    End Function

    Public Function Clone() As MonitorEvent
        ' MemberwiseClone is shallow. Only FRN, Security and MELRADEXEx are replaced below.
        ' ArchiveSecurity stays the same array in both events, so changing its bytes affects
        ' both.
        Dim Copy As MonitorEvent = DirectCast(MemberwiseClone(), MonitorEvent)

        With Copy
            ' This builds a new FRN from FRN1 and FRN2, so changing the copy's FRN does not
            ' alter the source event.
            .FRN = New FRN() With {
                .FRN1 = Me.FRN.FRN1,
                .FRN2 = Me.FRN.FRN2
            }
            If Me.Security IsNot Nothing Then
                ' For a zero-length source, UBound is -1 and ReDim to -1 gives an empty array,
                ' so Array.Copy copies nothing.
                ReDim .Security(UBound(Me.Security))
                Array.Copy(Me.Security, .Security, Me.Security.Length)
            End If

            If Me.MELRADEXEx IsNot Nothing Then
                ' This replaces the reference that MemberwiseClone shared with the result of
                ' MELRADEXEx.Clone.
                .MELRADEXEx = Me.MELRADEXEx.Clone
            End If
        End With

        Return Copy
    End Function

    Private _ClassSize As Integer
    Public ReadOnly Property ClassSize() As Integer
        Get
            ' Zero marks "not yet computed". Once set, later changes to Subfolder, FileName,
            ' AccessedBy or Security do not change the value. A clone also carries the cached
            ' value over.
            If _ClassSize = 0 Then
                ' The fixed parts add up to 28 + 48 + 16 + 72 = 164.
                _ClassSize = 28

                _ClassSize += 48
                _ClassSize += 16
                _ClassSize += 72
                Dim utf8 As New System.Text.UTF8Encoding
                ' Concatenating with & treats Nothing as an empty string. For example,
                ' Subfolder "A", FileName "b.txt" and AccessedBy Nothing give 6 bytes, so the
                ' total is 164 + 6 + 6 = 176. Non-ASCII characters count 2 to 4 bytes each.
                _ClassSize += (6 + utf8.GetByteCount(Subfolder & FileName & AccessedBy & ""))
                If Me.Security IsNot Nothing Then _ClassSize += Me.Security.Length
            End If
            Return _ClassSize
        End Get
    End Property

End Class
