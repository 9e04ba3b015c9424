' Holds the serializable status of one job group: identifiers, parent link, object status, flags
' and three text fields. ToString names the group by integer ids when GroupId is set and by Guids
' when it is zero, and it also prints the rough byte estimate from ClassSize. Clone makes a
' member-by-member copy.
Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib
Imports System.Runtime.Serialization


<DataContract()>
Public Class JobGroupStatus

    ''' <summary>
    ''' Bit flags that may combine: Deleted Or Scheduled gives 3, which ToString prints as "Deleted,
    ''' Scheduled".
    ''' </summary>
    <Flags()>
    Public Enum JobGroupStatus_Flags
        None = 0
        Deleted = 1
        Scheduled = 2
    End Enum

    <DataMember(Order:=1)>
    Public Property DBGuid As Guid

    <DataMember(Order:=2)>
    Public Property GroupIdGuid As Guid

    <DataMember(Order:=3)>
    Public Property ParentGroupIdGuid As Guid

    <DataMember(Order:=4)>
    Public Property GroupId As Integer

    <DataMember(Order:=5)>
    Public Property ParentGroupId As Integer

    ''' <summary>
    ''' Orders jump from 5 to 10 and then to 20; members serialize by ascending Order, so the gaps
    ''' change nothing in the output sequence.
    ''' </summary>
    <DataMember(Order:=10)>
    Public Property ObjectStatus As MELRADEXEnums.JobObjectStatus

    <DataMember(Order:=11)>
    Public Property Flags As JobGroupStatus_Flags

    ' String properties
    <DataMember(Order:=20)>
    Public Property GroupName As String

    <DataMember(Order:=21)>
    Public Property GroupDescription As String

    <DataMember(Order:=22)>
    Public Property SchedulerName As String

    Public Function Clone() As JobGroupStatus

        Return CType(MemberwiseClone(), JobGroupStatus)

    End Function

    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder(1024)

        With sb
            .Append("JobGroupStatus ")
            ' A zero GroupId selects the Guid pair as the identity in the trace text; any other
            ' value prints the integer pair instead.
            If GroupId = 0 Then
                .AppendFormat("GroupIdGuid={0}", GroupIdGuid)
                .AppendFormat(", ParentGroupIdGuid={0}", ParentGroupIdGuid)
            Else
                .AppendFormat("GroupId={0:n0}", GroupId)
                .AppendFormat(", ParentGroupId={0:n0}", ParentGroupId)
            End If
            .AppendFormat(", DBGuid={0}", DBGuid)
            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("ObjectStatus={0}", ObjectStatus)
            .AppendFormat(", Flags={0}", Flags)
            .AppendFormat(", ClassSize={0:n0}", ClassSize)
            If SharedHelper.TraceSerializedSizes Then
                .AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(Of JobGroupStatus)(Me))
            End If
            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("GroupName={0}", GroupName)
            .AppendFormat(", GroupDescription={0}", GroupDescription)
            .AppendFormat(", SchedulerName={0}", SchedulerName)
        End With

        Return sb.ToString

    End Function

    Public ReadOnly Property ClassSize As Integer
        Get
            Dim s As Integer = 1 * 16 + 1 * 32
            s += 1 * 48
            Dim u8 As New Text.UTF8Encoding()
            ' The & operator treats Nothing as an empty string: GroupName "A", no description and
            ' SchedulerName "bc" give 96 + 6 + 3 = 105.
            s += 3 * 2 + u8.GetByteCount(GroupName & GroupDescription & SchedulerName)
            Return s
        End Get
    End Property

End Class
