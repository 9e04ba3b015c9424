' Groups a job's ids, flags, client machine, connection string, latency and per-machine credential
' list into a serializable contract; ToString turns it into a multi-line log entry and leaves the
' text of each credential to MELRADEXCredential.ToString.
Imports System.Runtime.Serialization
Imports System.Text

''' <summary>
''' Credentials for one job. Secret fields are masked by MELRADEXCredential.ToString and
''' PathCredential.ToString, not here.
''' </summary>
<DataContract> Public Class MELRADEXCredentials
   Enum CredentialsFlags
      None = 0
      UseWindowsCredential = &H1       ' Use the AgentUserName and Password fields
   End Enum
   ''' <summary>
   ''' The Order numbers set each member's position in the serialized form, so existing values must
   ''' stay fixed for peers to read the message.
   ''' </summary>
   <DataMember(Order:=1)> Public Property JobId As Guid
   <DataMember(Order:=2)> Public Property JobDisplayId As String
   <DataMember(Order:=3)> Public Property Flags As CredentialsFlags
   <DataMember(Order:=4)> Public Property ClientMachine As String
   <DataMember(Order:=5)> Public Property Credentials As List(Of MELRADEXCredential)
   <DataMember(Order:=6)> Public Property ConnectionDB As String
   <DataMember(Order:=7)> Public Property Latency As Double
   Public Overrides Function ToString() As String
      Dim sb As New StringBuilder(4096)
      sb.AppendFormat("MELRADEXCredentials ClientMachine={0}", Me.ClientMachine)
      sb.AppendFormat(", JobDisplayId={0}", Me.JobDisplayId)
      sb.AppendFormat(", JobId={0}", Me.JobId)
      ' The n0 format rounds to a whole number with group separators, so a latency of 1234.6
      ' prints as 1,235 under an en-US culture.
      sb.AppendFormat(", Latency={0:n0}", Me.Latency)
      sb.AppendFormat(", Flags={0}", Me.Flags.ToString)
      sb.Append(Environment.NewLine)
      If Len(Me.ConnectionDB) > 0 Then
         sb.Append("    ConnectionDB=")
         sb.Append(Me.ConnectionDB)
      Else
         sb.Append("    ConnectionDB=Nothing")
      End If
      If Me.Credentials IsNot Nothing Then
         For Each credential As MELRADEXCredential In Me.Credentials
            sb.Append(Environment.NewLine)
            sb.Append(Environment.NewLine)
            sb.Append(credential.ToString)
         Next
         sb.Append(Environment.NewLine)
      End If
      Return sb.ToString
   End Function
End Class
