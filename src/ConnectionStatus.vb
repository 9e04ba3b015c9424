Imports System.Runtime.Serialization

''' <summary>
''' Data contract reporting the link state between a client machine and a destination machine.
''' ConnectionStatus holds the combined status bits.
''' </summary>
<DataContract()> _
Public Class ConnectionStatus
    <DataMember(Order:=1)> _
    Public Property ClientMachineName As String
    <DataMember(Order:=2)> _
    Public Property DestMachineName As String

    <DataMember(Order:=3)> _
    Public Property ConnectionStatus As ConnectionStatuses

    ''' <summary>
    ''' NotConnected is zero, the absence of every bit, so HasFlag(NotConnected) is always True.
    ''' Test for Connected instead. Connected Or RecoveredConnection = 3.
    ''' </summary>
    <Flags()> _
    Public Enum ConnectionStatuses
        NotConnected = &H0
        Connected = &H1
        RecoveredConnection = &H2
        SourceIsService = &H4       ' used when a request is made of this side for a machine name request (of a source side service). 
        SendingToSource = &H8
        DelayFileCopies = &H10
        TestConnectionResponse = &H20 ' this the reply to a test connection request (the client machine name will be the machine connected from and the main machine name will be of the target machine)
    End Enum

    <DataMember(Order:=4)> _
    Public Property exData As MELRADEXExceptionData
    ''' <summary>
    ''' Deserialization through the data contract serializer does not run this constructor. A
    ''' received message therefore keeps whatever ViaMachineName was sent, which may be Nothing.
    ''' </summary>
    Public Sub New()
        ViaMachineName = ""
    End Sub
    ''' <summary>
    ''' Used only in the client for dealing with service bus processing
    ''' </summary>
    <DataMember(Order:=5)> _
    Public Property ViaMachineName As String

    <DataMember(Order:=6)> _
    Public Property RequestId As Guid
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(1024)
        sb.AppendFormat("ConnectionStatus ClientMachineName={0}", ClientMachineName)
        sb.Append("    ")
        sb.AppendFormat(", DestMachineName={0}", DestMachineName)
        sb.Append(System.Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("ViaMachineName={0}", ViaMachineName)
        sb.AppendFormat(", ConnectionStatus={0}", ConnectionStatus.ToString)
        sb.AppendFormat(", RequestId={0}", RequestId)
        If Me.exData IsNot Nothing Then
            sb.Append(System.Environment.NewLine)
            sb.Append(exData.ToString(4))
        End If
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Returns a deep copy of this object
    ''' </summary>
    Public Function Clone() As ConnectionStatus

        ' Only exData is a mutable reference member. The strings, Guid and enum are safe to
        ' share after MemberwiseClone.
        Dim c As ConnectionStatus = DirectCast(Me.MemberwiseClone, ConnectionStatus)
        With c
            If Me.exData IsNot Nothing Then
                .exData = Me.exData.Clone
            End If
        End With

        Return c
    End Function
End Class
