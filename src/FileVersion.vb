' Describes one stored version of a file under a root path as a data contract. The date setters
' drop the DateTimeKind, and the constructor seeds both dates with DBDateZero through those
' setters. ToString builds three lines of trace text with the ClassSize estimate and, only when
' SharedHelper.TraceSerializedSizes is on, the serialized size; Clone copies member by member.
Imports System.Runtime.Serialization
Imports System.Text
Imports MELRADEXStdBaseLib.MELRADEXBase
Imports MELRADEXStdEnumLib
Imports System.IO

<DataContract()>
Public Class FileVersion

    Private _ModDate As Date
    Private _CreateDate As Date

    <DataMember(Order:=1)>
    Public Property RootPathId As Guid

    <DataMember(Order:=2)>
    Public Property FileName As String

    <DataMember(Order:=3)>
    Public Property VersionNumber As Integer

    <DataMember(Order:=4)>
    Public Property ModDate As Date
        Get
            Return _ModDate
        End Get
        Set(value As Date)
            ' Only the Kind tag changes, not the ticks: a UTC 10:00 stays 10:00 but becomes
            ' Unspecified.
            _ModDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    <DataMember(Order:=5)>
    Public Property CreateDate As Date
        Get
            Return _CreateDate
        End Get
        Set(value As Date)
            _CreateDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property

    <DataMember(Order:=6)>
    Public Property FileSize As Long

    <DataMember(Order:=7)>
    Public Property ArchiveType As MELRADEXEnums.ArchInternalTypes

    <DataMember(Order:=8)>
    Public Property FileAttributes As WinAPIs.FileAttributes

    ''' <summary>
    ''' Not a DataMember, so it isn't serialized; it reinterprets FileAttributes by its underlying
    ''' number in both directions.
    ''' </summary>
    Public Property FileIOAttributes As IO.FileAttributes
        Get
            Return CType(FileAttributes, IO.FileAttributes)
        End Get
        Set(value As IO.FileAttributes)
            FileAttributes = CType(value, WinAPIs.FileAttributes)
        End Set
    End Property

    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder(capacity:=1024)

        With sb
            .Append("FileVersion ")
            .AppendFormat("RootPathId={0}, FileName={1}", RootPathId, FileName)
            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("VersionNumber={0:n0}, ModDate={1:yyyy-MM-dd HH:mm:ss}, CreateDate={2:yyyy-MM-dd HH:mm:ss}, FileSize={3:n0}",
                            VersionNumber, ModDate, CreateDate, FileSize)
            .AppendFormat(", ClassSize={0:n0}", ClassSize)
            If SharedHelper.TraceSerializedSizes Then
                .AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(Of FileVersion)(Me))
            End If
            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("ArchiveType={0}, FileIOAttributes={1}", ArchiveType.ToString, FileIOAttributes.ToString)
        End With

        Return sb.ToString
    End Function

    Public ReadOnly Property ClassSize As Integer
        Get
            ' The fixed part totals 44 before the name; with FileName "ab" the result is 44 + 2 +
            ' 2 = 48, and a null name counts as empty, giving 46.
            Dim Ret As Integer = 16 + 4
            Ret += 8
            Ret += 16
            Dim u8 As New Text.UTF8Encoding()
            Ret += 2 + u8.GetByteCount(If(FileName, ""))
            Return Ret
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        ModDate = DBDateZero
        CreateDate = DBDateZero
    End Sub

    Public Function Clone() As FileVersion
        ' Every member is a value type or a string, so this shallow copy can be changed without
        ' touching the original.
        Return DirectCast(MemberwiseClone(), FileVersion)
    End Function

End Class
