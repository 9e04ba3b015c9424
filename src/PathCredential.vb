' Holds the account for one root path as a serializable contract; ToString logs the path in full
' but shows only the first two characters of a longer user id and stars for a password longer than
' two characters.
Imports System.Runtime.Serialization
Imports System.Text

<DataContract> Public Class PathCredential
   Enum PathFlags
      None = 0
   End Enum
   <DataMember(Order:=1)> Public Property RootPath As String
   <DataMember(Order:=2)> Public Property Flags As PathFlags
   <DataMember(Order:=3)> Public Property PathUserId As String
   <DataMember(Order:=4)> Public Property PathPassword As String
   Public Overrides Function ToString() As String
      Dim sb As New StringBuilder(1024)
      sb.AppendFormat("PathCredential RootPath={0}", Me.RootPath)
      sb.Append(", PathUserId=")
      If Len(Me.PathUserId) > 2 Then
         sb.AppendFormat("{0}...", Me.PathUserId.Substring(0, 2))
      End If
      sb.Append(", PathP=")
      If Len(Me.PathPassword) > 2 Then
         sb.Append("***")
      End If
      sb.AppendFormat(", Flags={0}", Me.Flags.ToString)
      Return sb.ToString
   End Function
End Class
