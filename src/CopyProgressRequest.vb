' A data contract with four members that names a job, a ComServiceId and a request, and records
' whether the message travels via the service bus; ToString renders all four values on one line
' after the class name.
Imports System.Runtime.Serialization

<DataContract()> Public Class CopyProgressRequest
    <DataMember(Order:=1)> _
    Public Property JobId As Guid
    <DataMember(Order:=2)> _
    Public Property ComServiceId As Guid
    <DataMember(Order:=3)> _
    Public Property ViaServiceBus As Boolean

    <DataMember(Order:=4)> _
    Public Property RequestId As Guid

    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(512)
        sb.Append("CopyProgressRequest ")
        With sb
            .AppendFormat("JobId={0}, ComServiceId={1}, ViaServiceBus={2}",
                          JobId.ToString,
                          ComServiceId.ToString,
                          ViaServiceBus)
            .AppendFormat(", RequestId={0}", RequestId)
        End With
        Return sb.ToString
    End Function
End Class
