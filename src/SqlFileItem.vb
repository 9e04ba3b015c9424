' Describes one database file as a data contract: its logical and physical names, filegroup,
' whether it is a log file, and integer Flags and State that are shown through the nested enums.
' Only the six members with DataMember are serialized. Clone gives a shallow copy, and toString
' prints Flags and State by enum name.
Imports System.Runtime.Serialization
Imports System.Text

<DataContract([Namespace]:="http://contracts.example/FileIOService")>
Public Class SqlFileItem
#Region " Properties "
    <DataMember(Order:=1)>
    Public Property LogicalName As String
    <DataMember(Order:=2)>
    Public Property FileName As String
    <DataMember(Order:=3)>
    Public Property GroupName As String
    <DataMember(Order:=4)>
    Public Property IsLogFile As Boolean
    <DataMember(Order:=5)>
    Public Property Flags As Integer
    <DataMember(Order:=6)>
    Public Property State As Integer
    ''' <summary>
    ''' This property has no DataMember attribute, so it is left out of the contract and reads as
    ''' Guid.Empty after a round trip.
    ''' </summary>
    Public Property RootPathId As Guid
#End Region ' Properties

#Region " Clone "
    Public Function Clone() As SqlFileItem
        ' A member copy is enough because every field is a string or a value type, so the copy
        ' shares nothing mutable with the original.
        Dim instance = DirectCast(Me.MemberwiseClone, SqlFileItem)
        Return instance
    End Function
#End Region ' Clone

#Region " toString "
    Public Overrides Function toString() As String
        Dim m As New StringBuilder("SqlFileItem: ", 512)
        m.AppendFormat("LogicalName={0}", LogicalName)
        m.AppendFormat(", FileName={0}", FileName)
        m.AppendFormat(", GroupName={0}", GroupName)
        m.AppendFormat(", IsLogFile={0}", IsLogFile)
        ' The casts print enum names. For example, State=2 prints ModifiedItem, while a value with
        ' no member, such as 7, prints as the number; for Flags only 0 has a name (None).
        m.AppendFormat(", Flags={0}", CType(Flags, SqlFileItemFlags))
        m.AppendFormat(", State={0}", CType(State, SqlFileItemState))
        m.AppendFormat(", RootPathId={0}", RootPathId)
        Return m.ToString
    End Function
#End Region ' toString

#Region " Related Declarations "
    Public Enum SqlFileItemState As Integer
        Unchanged = 0
        NewItem = 1
        ModifiedItem = 2
        DeletedItem = 3
    End Enum
    <Flags>
    Public Enum SqlFileItemFlags As Integer
        None = 0
    End Enum
#End Region ' Related Declarations

End Class
