Imports System.IO
Imports System.Runtime.Serialization
Imports MELRADEXStdBaseLib

''' <summary>
''' The SPIFileUtility class is a structure that represents the operations that may be performed
''' on an individual file. These operations include attribute read/write, time stamps at creation,
''' last access, and last write (modification),and a variety of actions to be taken on behalf of
''' the file. If the file is opened, a known file position may be maintained as well.
''' </summary>
<DataContractAttribute()> _
Public Class SPIFileUtility
       
    ''' <summary>
    ''' Perform file operations in the desired way.
    ''' ioReqNone - Not used and not expected.
    ''' ioReqPosition - Memorable file position requested. Reposition to last reported FileOffset for subsequent API call.
    ''' ioReqClose - Memorable file position requested with file closure after API call.
    ''' ioReqSetDates - Set the time stamps for if they are provided.
    ''' ioReqReComputeCRC - Recalculate the SPI CRC-32 for the file and return it for the last
    '''     bytes read.
    ''' </summary>
    ''' <remarks>
    ''' The file seek operations are reserved for the SPI Monitor API and the GUI File Compare submodule.
    ''' Close the file after API responds to this event.
    ''' File remains open in device class awaiting resume event.
    '''  </remarks>
    Public Enum SPI_File_Utility_Req As Integer
        ''' <summary>
        ''' DataContractSerializer writes enum members by name, so renaming a member breaks
        ''' deserialization on peers that still use the old name.
        ''' </summary>
        ioReqNone
        ioReqPosition
        ioReqClose
        ioReqSetDates
        ioReqGetStatstics
        ''' <summary>
        ''' The explicit 6 pins this member's number and leaves 5 unassigned. The members above are
        ''' numbered implicitly from 0 to 4, so inserting one before this line shifts their numbers.
        ''' </summary>
        ioReqReComputeCRC = 6
    End Enum

    ''' <summary>
    ''' Bit flags to indicate what file operations are requested or have been completed.
    ''' </summary>
    <Flags()>
    Public Enum SPI_File_Utility_Flags As Integer
        ''' <summary>
        ''' Used to initialize the flags field.
        ''' </summary>
        ioNone
        ''' <summary>
        ''' Set Creation time of file.
        ''' </summary>
        ioCreationTime = 1
        ''' <summary>
        ''' Set the file last access time.
        ''' </summary>
        ioLastAccessTime = 2
        ''' <summary>
        ''' Set last write (modified) file date.
        ''' </summary>
        ioLastWriteTime = 4
        ''' <summary>
        ''' Delete open file from disk. Call API close file to expedite operation.
        ''' </summary>
        ioDeleteFile = 8
        ''' <summary>
        ''' Don't reposition the file pointer. Pertains to file restore only.
        ''' </summary>
        ioDontReposition = 16
        ''' <summary>
        ''' The file closed with no errors.
        ''' </summary>
        ioCloseSuccess = 64

        ''' <summary>
        ''' Each flag must stay a distinct bit so the flags can be combined with Or. The values 32
        ''' and 128 are not assigned here.
        ''' </summary>
        ioIsArchiveFile = 256
    End Enum

    ''' <summary>
    ''' DataMember order values fix the element sequence in the serialized contract that is shared
    ''' with other services. Changing a name or an order number breaks exchange with peers built
    ''' from the older class.
    ''' </summary>
    Private _EventCategory As MELRADEXBase.EventCategory
    <System.Runtime.Serialization.DataMember(order:=1)> _
    Public Property EventCategory() As MELRADEXBase.EventCategory
        Get
            Return _EventCategory
        End Get
        Set(ByVal value As MELRADEXBase.EventCategory)
            _EventCategory = value
        End Set
    End Property

    Private _ErrorCode As Integer
    <System.Runtime.Serialization.DataMember(order:=2)> _
    Public Property ErrorCode() As Integer
        Get
            Return _ErrorCode
        End Get
        Set(ByVal value As Integer)
            _ErrorCode = value
        End Set
    End Property

    Private _Request As SPI_File_Utility_Req
    <System.Runtime.Serialization.DataMember(order:=3)> _
    Public Property Request() As SPI_File_Utility_Req
        Get
            Return _Request
        End Get
        Set(ByVal value As SPI_File_Utility_Req)
            _Request = value
        End Set
    End Property

    Private _FileOffset As Long
    <System.Runtime.Serialization.DataMember(order:=4)> _
    Public Property FileOffset() As Long
        Get
            Return _FileOffset
        End Get
        Set(ByVal value As Long)
            _FileOffset = value
        End Set
    End Property

    Private _MoveMethod As IO.SeekOrigin
    <System.Runtime.Serialization.DataMember(order:=5)> _
    Public Property MoveMethod() As IO.SeekOrigin
        Get
            Return _MoveMethod
        End Get
        Set(ByVal value As IO.SeekOrigin)
            _MoveMethod = value
        End Set
    End Property

    ''' <summary>
    ''' CreationTime, LastAccessTime and LastWriteTIme are raw Long values. They are written out
    ''' unconverted by toString.
    ''' </summary>
    Private _CreationTime As Long
    <System.Runtime.Serialization.DataMember(order:=6)> _
    Public Property CreationTime() As Long
        Get
            Return _CreationTime
        End Get
        Set(ByVal value As Long)
            _CreationTime = value
        End Set
    End Property

    Private _LastAccessTime As Long
    <System.Runtime.Serialization.DataMember(order:=7)> _
    Public Property LastAccessTime() As Long
        Get
            Return _LastAccessTime
        End Get
        Set(ByVal value As Long)
            _LastAccessTime = value
        End Set
    End Property

    Private _LastWriteTime As Long
    <System.Runtime.Serialization.DataMember(order:=8)> _
    Public Property LastWriteTIme() As Long
        Get
            Return _LastWriteTime
        End Get
        Set(ByVal value As Long)
            _LastWriteTime = value
        End Set
    End Property


    Private _cbDataStream As Long
    <System.Runtime.Serialization.DataMember(order:=9)> _
    Public Property cbDataStream() As Long
        Get
            Return _cbDataStream
        End Get
        Set(ByVal value As Long)
            _cbDataStream = value
        End Set
    End Property

    Private _cbAllStreams As Long
    <System.Runtime.Serialization.DataMember(order:=10)> _
    Public Property cbAllStreams() As Long
        Get
            Return _cbAllStreams
        End Get
        Set(ByVal value As Long)
            _cbAllStreams = value
        End Set
    End Property

    ''' <summary>
    ''' HashValue may be Nothing. Both toString and Clone check for that before using the array.
    ''' </summary>
    Private _HashValue As Byte()
    <System.Runtime.Serialization.DataMember(order:=11)> _
    Public Property HashValue() As Byte()
        Get
            Return _HashValue
        End Get
        Set(ByVal value As Byte())
            _HashValue = value
        End Set
    End Property

    Private _Flags As SPI_File_Utility_Flags
    <System.Runtime.Serialization.DataMember(order:=12)> _
    Public Property Flags() As SPI_File_Utility_Flags
        Get
            Return _Flags
        End Get
        Set(ByVal value As SPI_File_Utility_Flags)
            _Flags = value
        End Set
    End Property

    ''' <summary>
    ''' toString prints this value as StructVersion.
    ''' </summary>
    Private _Version As Integer
    <System.Runtime.Serialization.DataMember(order:=13)> _
    Public Property Version() As Integer
        Get
            Return _Version
        End Get
        Set(ByVal value As Integer)
            _Version = value
        End Set
    End Property

    Public Overrides Function toString() As String
        ' With no hash, the HashValue part of the output is left empty.
        Dim HashString As String = ""
        If _HashValue IsNot Nothing Then
            HashString = MELRADEXBase.DisplayHexFromBytes(_HashValue)
        End If

        ' The n0 format groups digits by the current culture without decimals, so an offset of
        ' 1234567 prints as 1,234,567 under en-US.
        toString = String.Format("SPIFileUtility: StructVersion={0}, SPIBase.EventCategory={1}" & Environment.NewLine &
                        "    ErrorCode={2}, Request={3}, FileOffset={4:n0}, MoveMethod={5}" & Environment.NewLine &
                        "    CreationTime={6}, LastAccessTime={7}, LastWriteTime={8}" & Environment.NewLine &
                        "    cbDataStream={9:n0}, cbAllStreams={10:n0}, HashValue={11}" & Environment.NewLine &
                        "    Flags={12}", _Version, EventCategory, ErrorCode, Request.ToString,
                        FileOffset, MoveMethod.ToString, CreationTime, LastAccessTime, LastWriteTIme,
                        cbDataStream, cbAllStreams, HashString, Flags.ToString)
    End Function
    ''' <summary>
    ''' MemberwiseClone copies the value fields but shares the HashValue array. That array is copied
    ''' below so that changing the clone's hash leaves the original untouched.
    ''' </summary>
    Public Function Clone() As SPIFileUtility
        Clone = DirectCast(Me.MemberwiseClone, SPIFileUtility)
        'Deep copy referenced objects
        If Me.HashValue IsNot Nothing Then
            ' VB array bounds are upper bounds, hence Length - 1. A zero-length hash gives New
            ' Byte(-1) {}, which is an empty array.
            Clone.HashValue = New Byte(Me.HashValue.Length - 1) {}
            Array.Copy(Me.HashValue, Clone.HashValue, Me.HashValue.Length)
        End If
    End Function
End Class
