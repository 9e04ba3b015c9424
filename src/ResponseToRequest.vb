Imports System.Runtime.Serialization
Imports System.Text

Imports MELRADEXStdBaseLib

' This class is instantiated on the client when it calls SendRequestToServer for the initial (or any subsequent) requests
<DataContract> Public Class ResponseToRequest
   ''' <summary>
   ''' The DataMember Order values fix the wire order, so existing numbers must stay as they are.
   ''' </summary>
   <DataMember(Order:=1)> Public Property RequestId As Guid
   <DataMember(Order:=2)> Public Property JobId As Guid
   <DataMember(Order:=3)> Public Property ComServiceId As Guid
   <DataMember(Order:=4)> Public Property RequestType As RequestMonitor.RequestTypes
   <DataMember(Order:=5)> Public Property RelationId As Integer
   <DataMember(Order:=6)> Public Property RootIndex As Integer
   ' This property is either a MELRADEXException exception being returned on the EndXX call, or a MELRADEXEnterpriseException on the SendRequestToServer call
   <DataMember(Order:=7)> Public Property ExData As MELRADEXExceptionData
   <DataMember(Order:=8)> Public Property VolumeId As Long
   Public Overrides Function ToString() As String
      Dim res As New StringBuilder(4096)
      res.AppendFormat("ResponseToRequest JobId={0}, RequestType={1}, RelationId={2}, RootIndex={3}", Me.JobId.ToString,
                       Me.RequestType.ToString, Me.RelationId, Me.RootIndex)
      res.Append(Environment.NewLine)
      ' n0 adds group separators for the current culture, e.g. 1234567 -> "1,234,567".
      res.AppendFormat("    RequestId={0}, ComServiceId={1}, VolumeId={2:n0}", Me.RequestId.ToString, Me.ComServiceId.ToString,
                       Me.VolumeId)
      ' ", Result=Success" is printed only when no ExData came back.
      If Me.ExData IsNot Nothing Then
         res.Append(Environment.NewLine)
         res.Append(Me.ExData.ToString)
      Else
         res.Append(", Result=Success")
      End If
      Return res.ToString
   End Function
   ''' <summary>
   ''' Guid, enum, Integer and Long members are value types, so MemberwiseClone copies them.
   ''' ExData is the only reference member, and it gets its own copy from ExData.Clone so the
   ''' copy can carry a different error than the original.
   ''' </summary>
   Public Function Clone() As ResponseToRequest
      Dim m As ResponseToRequest = DirectCast(Me.MemberwiseClone(), ResponseToRequest)
      With m
         If Me.ExData IsNot Nothing Then
            .ExData = Me.ExData.Clone  ' Most is done with MemberwiseClone(), only do ErrorInfo here if it is populated
         End If
      End With
      Return m
   End Function   ' Clone
End Class   ' ResponseToRequest
