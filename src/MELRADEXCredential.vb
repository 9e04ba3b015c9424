' Holds one machine's credential data for a job as a serializable contract and renders it as a
' multi-line log string that masks the agent values and puts each path credential on its own line.
Imports System.Runtime.Serialization
Imports System.Text

Imports MELRADEXStdEnumLib.MELRADEXEnums

<DataContract> Public Class MELRADEXCredential
   Enum CredentialFlags
      None = 0
   End Enum
   <DataMember(Order:=1)> Public Property MachineNameUpper As String
   <DataMember(Order:=2)> Public Property RequiredPrivileges As TokenPrivileges
   <DataMember(Order:=3)> Public Property Flags As CredentialFlags
   <DataMember(Order:=4)> Public Property AgentReg1 As String
   <DataMember(Order:=5)> Public Property AgentReg2 As String
   <DataMember(Order:=6)> Public Property PathCredentials As List(Of PathCredential)
   Public Overrides Function ToString() As String
      Dim sb As New StringBuilder(2048)
      sb.AppendFormat("MELRADEXCredential MachineNameUpper={0}", Me.MachineNameUpper)
      sb.Append(", AgentReg1=")
      ' Len gives 0 for Nothing, so a missing or short value prints nothing after the label, while
      ' "abcdef" prints as "ab...".
      If Len(Me.AgentReg1) > 2 Then
         sb.AppendFormat("{0}...", Me.AgentReg1.Substring(0, 2))
      End If
      sb.Append(", PathP=")
      If Len(Me.AgentReg2) > 2 Then
         sb.Append("***")
      End If
      sb.AppendFormat(", Flags={0}", Me.Flags.ToString)
      sb.AppendFormat(", RequiredPrivileges={0}", Me.RequiredPrivileges.ToString)
      If Me.PathCredentials IsNot Nothing Then
         ' Each PathCredential masks its own user id and password in its ToString.
         For Each path As PathCredential In Me.PathCredentials
            sb.Append(Environment.NewLine)
            sb.Append(path.ToString)
         Next
      End If
      Return sb.ToString
   End Function
End Class
