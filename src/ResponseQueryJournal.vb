' Carries the reply to a journal query for one job root as a serializable message with ids,
' journal sizes, USN bounds, the age of the oldest entry and any error data; ToString lays it out
' as a three-line log entry, plus the error text when there is one.
Imports System.Runtime.Serialization
Imports System.Text

Imports MELRADEXStdBaseLib

<DataContract> Public Class ResponseQueryJournal
   <DataMember(Order:=1)> Public Property RequestId As Guid
   <DataMember(Order:=2)> Public Property JobId As Guid
   <DataMember(Order:=3)> Public Property ComServiceId As Guid
   <DataMember(Order:=4)> Public Property RelationId As Integer
   <DataMember(Order:=5)> Public Property RootIndex As Integer
   ''' <summary>
   ''' Nothing here means success: ToString then appends ", Result=Success" instead of the error
   ''' text.
   ''' </summary>
   <DataMember(Order:=6)> Public Property ExData As MELRADEXExceptionData
   <DataMember(Order:=7)> Public Property JournalId As Long
   <DataMember(Order:=8)> Public Property USNCurrentEnd As Long
   <DataMember(Order:=9)> Public Property JournalSize As Long
   <DataMember(Order:=10)> Public Property MaximumSize As Long
   <DataMember(Order:=11)> Public Property AllocationDelta As Long
   <DataMember(Order:=12)> Public Property FirstUSN As Long
   <DataMember(Order:=13)> Public Property MinValidUSN As Long
   <DataMember(Order:=14)> Public Property MaxValidUSN As Long
   <DataMember(Order:=15)> Public Property AgeOldest As TimeSpan
   <DataMember(Order:=16)> Public Property VolumeId As Long
   ' Make a copy of this message to enable it to be used in multiple nested responses
   Public Function Clone() As ResponseQueryJournal
      ' MemberwiseClone copies fields one level deep, so the copy and the original share the same
      ' ExData object, and a change made to that object through one shows in the other.
      Dim Message As ResponseQueryJournal = DirectCast(Me.MemberwiseClone(), ResponseQueryJournal)
      Return Message
   End Function   ' Clone
   Public Overrides Function ToString() As String
      Dim sb As New StringBuilder(4096)
      ' The x specifier prints the Long in lowercase hex without leading zeros, so a JournalId of
      ' 255 shows as 0xff.
      sb.Append(String.Format("ResponseQueryJournal JobId={0}, RelationId={1}, RootIndex={2}, JournalId=0x{3:x}",
                              Me.JobId, Me.RelationId, Me.RootIndex, Me.JournalId))
      sb.Append(Environment.NewLine)
      ' Sizes go through MELRADEXBase.FormatByteCount, while the USN values stay in hex.
      sb.Append(String.Format("    USNCurrentEnd=0x{0:x}, JournalSize={1}, AgeOldest={2}, MaximumSize={3}, AllocationDelta={4}, FirstUSN=0x{5:x}",
                              Me.USNCurrentEnd, MELRADEXBase.FormatByteCount(Me.JournalSize, False, False, False),
                              Me.AgeOldest, MELRADEXBase.FormatByteCount(Me.MaximumSize, False, False, False),
                              MELRADEXBase.FormatByteCount(Me.AllocationDelta, False, False, False), Me.FirstUSN))
      sb.Append(Environment.NewLine)
      sb.Append(String.Format("    MinValidUSN=0x{0:x}, MaxValidUSN=0x{1:x}, RequestId={2}, ComServiceId={3}, VolumeId={4:n0}",
                              Me.MinValidUSN, Me.MaxValidUSN, Me.RequestId.ToString,
                              Me.ComServiceId.ToString, Me.VolumeId))
      If Me.ExData IsNot Nothing Then
         sb.Append(Environment.NewLine)
         sb.Append(Me.ExData.ToString)
      Else
         sb.Append(", Result=Success")
      End If
      Return sb.ToString
   End Function
End Class   ' ResponseQueryJournal
