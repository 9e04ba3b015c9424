' Carries one status alert across the service, including its ids, destination and file, severity,
' category, type, times, message and resolution. Both date setters clear the DateTimeKind, so
' times are stored and sent without zone marking. ToString builds a multi-line dump that includes
' the ClassSize estimate and, only when SharedHelper.TraceSerializedSizes is set, the measured
' serialized size. Clone is a shallow member copy.
Imports System.Runtime.Serialization
Imports MELRADEXStdEnumLib.MFTEnums
Imports MELRADEXStdBaseLib
Imports System.Text

<DataContract>
Public Class StatusAlert
#Region " Properties "
    <DataMember(Order:=1)>
    Public Property AlertId As Integer
    <DataMember(Order:=2)>
    Public Property ScheduleId As Integer
    <DataMember(Order:=3)>
    Public Property RelationId As Integer
    <DataMember(Order:=4)>
    Public Property DestRootId As Integer
    <DataMember(Order:=5)>
    Public Property DestNodeId As Integer
    <DataMember(Order:=6)>
    Public Property DisplayPath As String
    <DataMember(Order:=7)>
    Public Property FileName As String
    <DataMember(Order:=8)>
    Public Property Flags As Alert_Flags
    <DataMember(Order:=9)>
    Public Property IsResolved As Boolean
    <DataMember(Order:=10)>
    Public Property EventTime As Date
        Get
            Return _EventTime
        End Get
        Set(value As Date)
            ' SpecifyKind keeps the ticks but sets the kind to Unspecified, so a Utc or Local
            ' input loses its marker and is stored as the bare clock value.
            _EventTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _EventTime As Date
    <DataMember(Order:=11)>
    Public Property ResolvedByUser As String
    <DataMember(Order:=12)>
    Public Property EventSeverity As MELRADEXBase.EventSeverity
    <DataMember(Order:=13)>
    Public Property EventCategory As MELRADEXBase.EventCategory
    <DataMember(Order:=14)>
    Public Property AlertType As AlertFilter_FilterTypes
    <DataMember(Order:=15)>
    Public Property ReportTime As Date
        Get
            Return _ReportTime
        End Get
        Set(value As Date)
            ' Follows the same rule as EventTime: the ticks are kept and the kind is cleared.
            _ReportTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _ReportTime As Date
    <DataMember(Order:=16)>
    Public Property Message As String
    <DataMember(Order:=17)>
    Public Property RuleSetId As Guid
    <DataMember(Order:=18)>
    Public Property JobName As String
    <DataMember(Order:=19)>
    Public Property MFTAlertId As Guid
#End Region
#Region " ToString "
    Public Overrides Function ToString() As String
        ' 2048 is only the starting capacity; the builder grows if a long Message or path needs
        ' more room.
        Dim m As New StringBuilder(2048)
        m.AppendFormat("StatusAlert AlertId={0}", AlertId)
        m.AppendFormat(", ScheduleId={0}", ScheduleId)
        m.AppendFormat(", RelationId={0}", RelationId)
        m.AppendFormat(", DestRootId={0}", DestRootId)
        m.Append(Environment.NewLine)
        m.Append("    ")
        m.AppendFormat("JobName={0}", JobName)
        m.AppendFormat(", RuleSetId={0}", RuleSetId)
        m.AppendFormat(", MFTAlertId={0}", MFTAlertId)
        m.AppendFormat(", ClassSize={0}", ClassSize)
        ' When TraceSerializedSizes is off, this line of the dump ends right after ClassSize.
        If SharedHelper.TraceSerializedSizes Then
            m.AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(Of StatusAlert)(Me))
        End If
        m.Append(Environment.NewLine)
        m.Append("    ")
        m.AppendFormat("DestNodeId={0}", DestNodeId)
        m.AppendFormat(", FileName={0}", FileName)
        m.AppendFormat(", DisplayPath={0}", DisplayPath)
        m.Append(Environment.NewLine)
        m.Append("    ")
        m.AppendFormat("IsResolved={0}", IsResolved)
        m.AppendFormat(", Flags={0}", Flags)
        ' ToLocalTime treats an Unspecified value as UTC, so the printed EventTime is shifted by
        ' the local offset. ReportTime below is printed exactly as stored.
        m.AppendFormat(", EventTime.ToLocalTime={0:yyyy-MM-dd HH:mm:ss}", EventTime.ToLocalTime)
        m.AppendFormat(", ResolvedByUser={0}", ResolvedByUser)
        m.Append(Environment.NewLine)
        m.Append("    ")
        m.AppendFormat("EventSeverity={0}", EventSeverity)
        m.AppendFormat(", EventCategory={0}", EventCategory)
        m.AppendFormat(", AlertType={0}", AlertType)
        m.AppendFormat(", ReportTime={0:yyyy-MM-dd HH:mm:ss}", ReportTime)
        m.Append(Environment.NewLine)
        m.Append("    ")
        m.AppendFormat("Message={0}", Message)
        Return m.ToString()
    End Function
#End Region ' ToString
#Region " Clone "
    Public Function Clone() As StatusAlert
        ' A member copy is enough here because every field is a string, a Guid, a date, a number
        ' or an enum.
        Dim instance = DirectCast(Me.MemberwiseClone, StatusAlert)
        Return instance
    End Function
#End Region ' Clone
#Region " ClassSize "
    Public ReadOnly Property ClassSize As Integer
        Get
            ' The fixed part of this estimate adds up to 48 + 4 + 16 + 8 + 32 = 108. It is a rough
            ' constant and does not count every field.
            Dim n As Integer = 0
            n += 2 * 24 ' Properties of type String
            n += 4 ' Properties of type Int32
            n += 16 ' Properties of type Guid
            n += 8 ' Properties of type DateTime
            n += 8 + 8 + 8 + 8 ' Properties of type EventSeverity, EventCategory, Alert_Flags, AlertFilter_FilterTypes

            Dim enc As New System.Text.UTF8Encoding
            ' The & operator treats Nothing as an empty string, so null fields add no bytes. For
            ' example, if Message is "ok" and the other three are Nothing, this adds 8 + 2 and the
            ' total is 118. Non-ASCII characters count two to four bytes each.
            n += 8 + enc.GetByteCount(ResolvedByUser & DisplayPath & FileName & Message & "")

            Return n
        End Get
    End Property
#End Region ' ClassSize
End Class
