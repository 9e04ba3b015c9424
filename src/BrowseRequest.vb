Imports System.Runtime.Serialization

''' <summary>
''' A remote browse of one path.
''' </summary>
<DataContract()>
Public Class BrowseRequest
    ''' <summary>
    ''' Explicit Order values fix the sequence in which DataContractSerializer writes and reads the
    ''' members.
    ''' </summary>
    <DataMember(Order:=1)> Public Property RequestId As Guid
    <DataMember(Order:=2)> Public Property Path As String
End Class

' Browse entry types that IFileIOService declares as known.
<DataContract()>
Public Class ShellObject
    <DataMember(Order:=1)> Public Property Path As String
End Class

''' <summary>
''' Like ShellObject, each of these contracts carries one member at Order 1; a property without
''' DataMember would not be serialized.
''' </summary>
<DataContract()>
Public Class CloudObject
    <DataMember(Order:=1)> Public Property Path As String
End Class

<DataContract()>
Public Class SPISQLServer
    <DataMember(Order:=1)> Public Property ServerName As String
End Class

<DataContract()>
Public Class MELRADEXSqlDatabase
    <DataMember(Order:=1)> Public Property DatabaseName As String
End Class

<DataContract()>
Public Class MELRADEXSqlBackupFile
    <DataMember(Order:=1)> Public Property FileName As String
End Class
