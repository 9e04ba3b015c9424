' Holds the criteria for fetching status alerts: an event-time window that defaults to DBDateZero
' through DBDateSafeMax, flag bits, and an optional list of alert types. MaxRecordsToReturn has no
' DataMember and is not part of the contract. Because DataContractSerializer does not run field
' initializers, a deserialized instance holds 0 there.
Imports System.Runtime.Serialization
Imports MELRADEXStdEnumLib.MFTEnums
Imports MELRADEXStdBaseLib
Imports System.Text

<DataContract>
Public Class StatusAlertQuery
#Region " Properties "
    <DataMember(Order:=1)>
    Public Property LowEventTime As Date
        Get
            Return _LowEventTime
        End Get
        Set(value As Date)
            ' Both window setters clear DateTimeKind in the same way as StatusAlert, so the bounds
            ' are kept as bare clock values.
            _LowEventTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _LowEventTime As Date = MELRADEXBase.DBDateZero
    <DataMember(Order:=2)>
    Public Property HighEventTime As Date
        Get
            Return _HighEventTime
        End Get
        Set(value As Date)
            _HighEventTime = Date.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    Private _HighEventTime As Date = MELRADEXBase.DBDateSafeMax
    <DataMember(Order:=3)>
    Public Property Flags As StatusAlertQuery_Flags
    <DataMember(Order:=4)>
    Public Property AlertTypes As List(Of AlertFilter_FilterTypes) = Nothing
    Public Property MaxRecordsToReturn As Integer = 200
#End Region ' Properties
#Region " ToString "
    Public Overrides Function ToString() As String
        Dim m As New StringBuilder(2048)
        m.AppendFormat("StatusAlertQuery LowEventTime={0:yyyy-MM-dd HH:mm:ss}", LowEventTime)
        m.AppendFormat(", HighEventTime={0:yyyy-MM-dd HH:mm:ss}", HighEventTime)
        m.AppendFormat(", Flags={0}", Flags)
        m.AppendFormat(", MaxRecordsToReturn={0:n0}", MaxRecordsToReturn)
        If AlertTypes IsNot Nothing AndAlso AlertTypes.Count > 0 Then
            m.Append(Environment.NewLine)
            m.AppendFormat("    AlertTypes={0}", String.Join(", ", AlertTypes))
        End If
        Return m.ToString()
    End Function
#End Region ' ToString
#Region " Clone "
    Public Function Clone() As StatusAlertQuery
        Dim instance = DirectCast(Me.MemberwiseClone, StatusAlertQuery)
        With instance
            ' The list is copied into a new instance because MemberwiseClone alone would leave the
            ' clone and the original sharing one list. Since the elements are enums, the copy is
            ' fully independent.
            If AlertTypes IsNot Nothing Then
                .AlertTypes = New List(Of AlertFilter_FilterTypes)(AlertTypes)
            End If
        End With
        Return instance
    End Function
#End Region ' Clone

    ''' <summary>
    ''' The bits combine. For example, ReturnResolved Or ReturnUnresolved is 3, and FilterOnNodeId
    ''' Or OnlyLastExecution is &amp;H24, which is 36.
    ''' </summary>
    <Flags>
    Public Enum StatusAlertQuery_Flags As Integer
        ReturnResolved = &H1
        ReturnUnresolved = &H2
        FilterOnNodeId = &H4
        FilterOnFileName = &H8
        FilterOnRelationId = &H10
        OnlyLastExecution = &H20
    End Enum


End Class
