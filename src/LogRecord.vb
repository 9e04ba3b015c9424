' Holds one logged event as a data contract of fifteen ordered members for exchange between
' services, with a multi-line text form for tracing and a rough size estimate. The event time
' setter clears the DateTimeKind, Clone returns a shallow copy, and ClassSize is recomputed from
' the current strings on every read.
Option Explicit On

Imports System.Runtime.Serialization
Imports System.Text

Imports MELRADEXStdBaseLib.MELRADEXBase

<DataContract()> _
Public Class LogRecord

    ' 2/14/2011 v 1.2.4.21 - This is plumbing for serialization between Log Compiler and Log Viewer

    ' 4/11/2012 v 2.1.3.5 - Added AgentName
    ' 10/17/2012 v 2.1.3.74 - Added EventDesc
    ' 10/16/2013 v 3.2.0.2 - Added new fields for version 3.2 (ScheduleId, RelationId, EventSource, BytesCopied, Duration, Flags)
#Region "Persisted Fields"
    Private _EventTime As DateTime
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    <DataMember(Order:=1)> Public Property EventTime As DateTime
        Get
            Return _EventTime
        End Get
        Set(value As DateTime)
            ' The kind is forced to Unspecified so the stored time carries no zone marker;
            ' ToString prints it as stored, without converting it to local time.
            _EventTime = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
        End Set
    End Property
    <DataMember(Order:=2)> Public Property EventNum As Integer
    <DataMember(Order:=3)> Public Property EventSeverity As EventSeverity
    <DataMember(Order:=4)> Public Property EventCategory As EventCategory
    <DataMember(Order:=5)> Public Property MsgNum As Integer
    <DataMember(Order:=6)> Public Property EventDesc As String
    <DataMember(Order:=7)> Public Property AgentName As String
    <DataMember(Order:=8)> Public Property FileName As String
    <DataMember(Order:=9)> Public Property ErrNum As Integer      ' 5/17/2023 v 9.7.6.21
    <DataMember(Order:=10)> Public Property ScheduleId As Integer
    <DataMember(Order:=11)> Public Property RelationId As Integer
    <DataMember(Order:=12)> Public Property EventSource As String
    <DataMember(Order:=13)> Public Property BytesCopied As Long
    <DataMember(Order:=14)> Public Property Duration As Double
    <DataMember(Order:=15)> Public Property Flags As Integer


    Public Overrides Function ToString() As String
        Dim Text As String

        With New StringBuilder(2048)
            .AppendFormat("LogRecord EventTime={0:yyyy-MM-dd HH:mm:ss}", EventTime)
            .AppendFormat(", EventNum={0:n0}", EventNum)
            .AppendFormat(", EventSeverity={0}", EventSeverity.ToString)
            .AppendFormat(", EventCategory={0}", EventCategory.ToString)
            .AppendFormat(", MsgNum={0}", MsgNum)
            .AppendFormat(", ErrNum={0}", ErrNum)
            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("EventDesc={0}", EventDesc)
            .AppendFormat(", ClassSize={0:n0}", ClassSize)
            If TraceSerializedSizes Then .AppendFormat(", SerializedSize={0:n0}", SerializedSize(Of LogRecord)(Me))
            ' Len returns zero for Nothing, so the AgentName and FileName line appears only when
            ' at least one of them has text. The EventSource line below likewise appears only when
            ' EventSource is set.
            If Len(Me.FileName) > 0 OrElse Len(Me.AgentName) > 0 Then
                .Append(Environment.NewLine)
                .Append("    ")
                .AppendFormat("AgentName={0}", AgentName)
                .AppendFormat(", FileName={0}", FileName)
            End If
            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("ScheduleId={0}", ScheduleId)
            .AppendFormat(", RelationId={0}", RelationId)
            .AppendFormat(", BytesCopied={0:n0}", BytesCopied)
            ' Duration is read as a number of seconds, so 90.5 is shown as 00:01:30.5000000.
            .AppendFormat(", Duration={0}", TimeSpan.FromSeconds(Duration))
            ' Flags is a plain Integer, so it prints as a number rather than as named flags.
            .AppendFormat(", Flags={0}", Flags.ToString)
            If Len(EventSource) > 0 Then
                .Append(Environment.NewLine)
                .Append("    ")
                .AppendFormat("EventSource={0}", EventSource)
            End If
            Text = .ToString
        End With

        Return Text

    End Function

    ''' <summary>
    ''' MemberwiseClone copies every field, and the string members become shared references, which
    ''' cannot be changed in place.
    ''' </summary>
    Public Function Clone() As LogRecord

        ' Added 5/16/2024 v 10.0.0.0

        Return DirectCast(MemberwiseClone(), LogRecord)

    End Function

    Public ReadOnly Property ClassSize As Integer
        Get
            ' The three constants add up to a fixed 88 bytes, and the strings add 8 plus their
            ' combined UTF-8 length. For example, EventDesc Copied, AgentName A1, no FileName and
            ' EventSource Svc give 88 + 8 + 11 = 107. Unlike LockStatus, nothing is cached, so the
            ' result follows later changes.
            Dim Size As Integer = 32
            Size += 32
            Size += 24
            Dim UTF8Encoding As New System.Text.UTF8Encoding
            Size += 8 + UTF8Encoding.GetByteCount(EventDesc & AgentName & FileName & EventSource)
            Return Size
        End Get
    End Property

End Class
