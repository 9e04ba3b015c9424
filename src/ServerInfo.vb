Imports System.Runtime.Serialization

''' <summary>
''' Server details a request may retrieve: compatibility flags, version and chunk size.
''' </summary>
<DataContract()>
Public Class ServerInfo
    <DataMember(Order:=1)> Public Property CompatibilityFlags As Integer
    <DataMember(Order:=2)> Public Property Version As Integer
    <DataMember(Order:=3)> Public Property ChunkSize As Integer

    Public Function Clone() As ServerInfo
        Return DirectCast(MemberwiseClone(), ServerInfo)
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("ServerInfo CompatibilityFlags=0x{0:x}, Version={1}, ChunkSize={2:n0}", CompatibilityFlags, Version, ChunkSize)
    End Function
End Class

''' <summary>
''' Volume details a request may retrieve: current USN, persistent-ACL flags, disk size and
''' free space.
''' </summary>
<DataContract()>
Public Class MELRADEXVolumeInfoData
    <DataMember(Order:=1)> Public Property CurrentUSN As Long
    <DataMember(Order:=2)> Public Property Flags As Integer
    <DataMember(Order:=3)> Public Property DiskSize As Long
    <DataMember(Order:=4)> Public Property FreeSpace As Long

    Public Function Clone() As MELRADEXVolumeInfoData
        Return DirectCast(MemberwiseClone(), MELRADEXVolumeInfoData)
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("MELRADEXVolumeInfoData CurrentUSN=0x{0:x}, Flags=0x{1:x}, DiskSize={2:n0}, FreeSpace={3:n0}", CurrentUSN, Flags, DiskSize, FreeSpace)
    End Function
End Class
