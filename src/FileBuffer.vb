Imports MELRADEXStdBaseLib

Imports System.Runtime.Serialization
Imports System.Text

''' <summary>
''' Holds data used in file buffers.  Used by both Web1.MELRADEXWeb and MELRADEXRemoteService.
''' </summary>
''' <remarks></remarks>
<DataContract()>
Public Class FileBuffer

    ''' <summary>
    ''' Values are single bits and combine with Or. BlockType.ToString lists every set name.
    ''' </summary>
    <Flags()>
    Public Enum sectDescFlags
        'These enumeration values are designed to be combined using bitwise Or.  In most cases, a single bit is turned on.
        NotSet = 0
        'These flags, when set, indicate that the ExportWithBuffer or ResendBlock command should send the buffer stream.
        'ExportData and the buffer are taken from the header file and the sectDescInf.Member2 fields ...
        'If FileData is set and Compressed is not set, then the buffer is the raw data requested
        FileData = 1
        'The system uses this flag and the next to control if file signatures or file-header secitons are to be sent
        DeltaSignatures = 4
        DeltaHeaders = 8
        'use this command to indicate the next set of buffers transmitted are export stream header data.
        'The caller SystemId uses the command flag and name-type and data to identify what stream data is in this stream
        'The systemId data null length field in this structure indicates the size of the stream header
        'The systemId first data length uses the combined/named stream header
        StreamHdr = 16
        'Compressed flag can be set along with the FileData for a buffer. The uncompressed size is in StructVal1 for transmission.
        'Socket connect procedures understand compress/uncompress flag and adjust uncompressed size into Structureval1
        'The compressed buffer size is in Buffer.Length.
        Compressed = &H100
        'This flag indicates the Buffer data was requested by the receiver
        'and is being returned because it fit in the UDP or other reply.
        UdpTransmission = &H200
        'Inidicate this is resend of a previous block of data transmitted as a result of
        'the receiver requesting a resend of the data buffer
        ResendBlock = 1024
        'read data use windows backupread and callback function
        BackupRead = 2048
        'This flag is used with the ResendBlock flag telling server send/resend in order
        'all blocks from current location
        ResendAllBlocks = 4096
        'Indicate the request did not find the data stream
        StreamEOF = 131072
        'server method sets this bit indicating this block is the last buffer
        'of a series of buffers.  May not required if Process3 system is small or has only one channel.
        LastOfSequence = 262144
        'The server uses this to indicate to receiver that it should reply when this buffer is processed
        'indicating this bit tells receiver to send a reply buffer when processed
        ReplyNeeded = 524288
        'Is always server returning data
        IsReply = 1048576
        'indicate buffer is encrypted for transmission
        Encrypted = 2097152

    End Enum

    ''' <summary>
    ''' Order fixes each member's position in the serialized data, and both ends must agree on
    ''' these numbers.
    ''' </summary>
    <DataMember(Order:=1)>
    Public Property BlockType As sectDescFlags

    <DataMember(Order:=2)>
    Public Property SequenceNumber As Integer

    <DataMember(Order:=3)>
    Public Property SignatureRecursionLevel As Integer

    <DataMember(Order:=4)>
    Public Property BlockOffset As Long

    <DataMember(Order:=5)>
    Public Property BufferOffset As Integer

    <DataMember(Order:=6)>
    Public Property DataInBuffer As Integer

    <DataMember(Order:=7)>
    Public Property BytesProcessed As Integer

    <DataMember(Order:=8)>
    Public Property HeaderBytesInBuffer As Integer

    <DataMember(Order:=9)>
    Public Property StreamId As MELRADEXStdEnumLib.WinAPIs.StreamIds

    <DataMember(Order:=10)>
    Public Property StreamName As String

    <DataMember(Order:=11)>
    Public Property Buffer As Byte()

    Public Overrides Function ToString() As String
        Dim Result As New StringBuilder(1024)
        Result.AppendFormat("FileBuffer BlockType={0}", BlockType.ToString)
        Result.AppendFormat(", BlockOffset={0:n0}", BlockOffset)
        ' Buffer can be Nothing, for example on an object returned by Clone.
        If Buffer Is Nothing Then
            Result.Append(", Buffer is Nothing")
        Else
            Result.AppendFormat(", Buffer.Length={0:n0}", Buffer.Length)
        End If
        Result.Append(Environment.NewLine)
        Result.Append("    ")
        Result.AppendFormat("DataInBuffer={0:n0}", DataInBuffer)
        Result.AppendFormat(", BufferOffset={0:n0}", BufferOffset)
        Result.AppendFormat(", BytesProcessed={0:n0}", BytesProcessed)
        Result.AppendFormat(", SequenceNumber={0:n0}", SequenceNumber)
        Result.AppendFormat(", SignatureRecursionLevel={0}", SignatureRecursionLevel)
        Result.Append(Environment.NewLine)
        Result.Append("    ")
        Result.AppendFormat("HeaderBytesInBuffer={0:n0}", HeaderBytesInBuffer)
        Result.AppendFormat(", StreamId={0}", StreamId)
        Result.AppendFormat(", StreamName={0}", StreamName)
        Return Result.ToString
    End Function

    ''' <summary>
    ''' Copies every scalar field but drops the byte array, so the copy never shares Buffer with
    ''' the original. BufferOffset is reset to 0 to match an empty buffer. Call CloneReferences
    ''' to give the copy its own data.
    ''' </summary>
    Public Function Clone() As FileBuffer
        Dim RetBuffer As FileBuffer = DirectCast(MemberwiseClone(), FileBuffer)
        RetBuffer.Buffer = Nothing
        RetBuffer.BufferOffset = 0
        Return RetBuffer
    End Function

    ''' <summary>
    ''' Copies the first DataInBuffer bytes of Buffer, starting at index 0, into a new array
    ''' from BufferManager. That array must hold at least DataInBuffer bytes.
    ''' </summary>
    Public Sub CloneReferences(ByVal Destination As FileBuffer)
        With Destination
            ' With no Buffer, or with DataInBuffer of 0 or less, Destination is left untouched
            ' and is never dereferenced.
            If Buffer IsNot Nothing AndAlso DataInBuffer > 0 Then
                .Buffer = BufferManager.GetBuffer(DataInBuffer, False)
                System.Array.Copy(Buffer, 0, .Buffer, 0, DataInBuffer)
            End If
        End With
    End Sub

End Class
