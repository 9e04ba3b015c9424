' Collects a job's running counters as a serializable data contract: byte totals, journal item
' counts, file and folder change counts, scan counts, queue and task levels, and alert totals. All
' members are numbers, so Clone yields a fully independent snapshot. ToString lays the counters
' out over eight lines with digit grouping and ends with the fixed ClassSize estimate, adding the
' serialized size only when SharedHelper.TraceSerializedSizes is on.
Imports System.Runtime.Serialization
Imports MELRADEXStdBaseLib.MELRADEXBase


<DataContract()>
Public Class JobStatistics

    ''' <summary>
    ''' Byte and journal item totals are Long so they can pass Integer.MaxValue (2,147,483,647); the
    ''' counts below are Integer and, under Visual Basic's default overflow checking, raise
    ''' OverflowException if incremented past that.
    ''' </summary>
    <DataMember(Order:=1)>
    Public Property BytesTransmitted As Long

    <DataMember(Order:=2)>
    Public Property BytesCopied As Long

    <DataMember(Order:=3)>
    Public Property JournalItemsProcessed As Long

    <DataMember(Order:=4)>
    Public Property JournalItemsSkipped As Long

    <DataMember(Order:=5)>
    Public Property FilesScanned As Integer

    <DataMember(Order:=6)>
    Public Property FilesAdded As Integer

    <DataMember(Order:=7)>
    Public Property FilesReplaced As Integer

    <DataMember(Order:=8)>
    Public Property FilesDeleted As Integer

    <DataMember(Order:=9)>
    Public Property FilesAltered As Integer

    <DataMember(Order:=10)>
    Public Property FoldersScanned As Integer

    <DataMember(Order:=11)>
    Public Property FoldersAdded As Integer

    <DataMember(Order:=12)>
    Public Property FoldersDeleted As Integer

    <DataMember(Order:=13)>
    Public Property FoldersAltered As Integer

    <DataMember(Order:=14)>
    Public Property NumExceptions As Integer

    <DataMember(Order:=15)>
    Public Property NumWarnings As Integer

    ''' <summary>
    ''' FolderRootScans, FolderAndSubScans and FolderSingleScans are printed together on their own
    ''' line of the trace text.
    ''' </summary>
    <DataMember(Order:=16)>
    Public Property FolderRootScans As Integer

    <DataMember(Order:=17)>
    Public Property FolderAndSubScans As Integer

    <DataMember(Order:=18)>
    Public Property FolderSingleScans As Integer

    <DataMember(Order:=19)>
    Public Property NumLocks As Integer

    <DataMember(Order:=20)>
    Public Property NumActiveTasks As Integer

    <DataMember(Order:=21)>
    Public Property NumQueuedTasks As Integer

    <DataMember(Order:=22)>
    Public Property NumQueuedForRetry As Integer

    <DataMember(Order:=23)>
    Public Property QueuedFolderScans As Integer

    <DataMember(Order:=24)>
    Public Property QueuedJrnlEvents As Integer

    <DataMember(Order:=25)>
    Public Property QueuedFolderItems As Integer

    <DataMember(Order:=26)>
    Public Property NumAlerts As Integer

    <DataMember(Order:=27)>
    Public Property NumResolvedAlerts As Integer

    ''' <summary>
    ''' TotalAlerts is stored rather than derived from NumAlerts and NumResolvedAlerts; nothing here
    ''' keeps the three consistent.
    ''' </summary>
    <DataMember(Order:=28)>
    Public Property TotalAlerts As Integer

    ' Bytes from Updates still in progress--useful for Progress statistics
    <DataMember(Order:=33)>
    Public Property ActiveBytesTransmitted As Long

    ''' <summary>
    ''' Orders skip from 28 to 33; members serialize by ascending Order, so these two still come
    ''' last, after TotalAlerts.
    ''' </summary>
    <DataMember(Order:=34)>
    Public Property ActiveBytesCopied As Long

    Public Function Clone() As JobStatistics

        ' A shallow copy is enough to freeze the values, since every property is Long or Integer.
        Return CType(MemberwiseClone(), JobStatistics)

    End Function

    Public Overrides Function ToString() As String
        Dim sb As New Text.StringBuilder(capacity:=1024)

        With sb
            .Append("JobStatistics ")
            ' The n0 format groups digits by the current culture, for example 1234567 printed as
            ' 1,234,567 under en-US.
            .AppendFormat("BytesTransmitted={0:n0}, BytesCopied={1:n0}, JournalItemsProcessed={2:n0}, JournalItemsSkipped={3:n0}",
                                BytesTransmitted, BytesCopied, JournalItemsProcessed, JournalItemsSkipped)
            .Append(Environment.NewLine)
            ' The active byte counters appear second, next to the totals, even though their Order
            ' puts them last in the serialized form.
            .AppendFormat("    ActiveBytesTransmitted={0:n0}, ActiveBytesCopied={1:n0}",
                                ActiveBytesTransmitted, ActiveBytesCopied)
            .Append(Environment.NewLine)
            .AppendFormat("    FilesScanned={0:n0}, FilesAdded={1:n0}, FilesReplaced={2:n0}, FilesDeleted={3:n0}, FilesAltered={4:n0}",
                                FilesScanned, FilesAdded, FilesReplaced, FilesDeleted, FilesAltered)
            .Append(Environment.NewLine)
            .AppendFormat("    FoldersScanned={0:n0}, FoldersAdded={1:n0}, FoldersDeleted={2:n0}, FoldersAltered={3:n0}",
                                FoldersScanned, FoldersAdded, FoldersDeleted, FoldersAltered)
            .Append(Environment.NewLine)
            .AppendFormat("    NumExceptions={0:n0}, NumWarnings={1:n0}",
                                NumExceptions, NumWarnings)
            .AppendFormat(", NumAlerts={0:n0}, NumResolvedAlerts={1:n0}, TotalAlerts={2:n0}",
                                NumAlerts, NumResolvedAlerts, TotalAlerts)
            .Append(Environment.NewLine)
            .AppendFormat("    FolderRootScans={0:n0}, FolderAndSubScans={1:n0}, FolderSingleScans={2:n0}",
                                FolderRootScans, FolderAndSubScans, FolderSingleScans)
            .Append(Environment.NewLine)
            .AppendFormat("    NumLocks={0:n0}, NumActiveTasks={1:n0}, NumQueuedTasks={2:n0}, NumQueuedForRetry={3:n0}",
                                NumLocks, NumActiveTasks, NumQueuedTasks, NumQueuedForRetry)
            .Append(Environment.NewLine)
            .AppendFormat("    QueuedFolderScans={0:n0}, QueuedJrnlEvents={1:n0}, QueuedFolderItems={2:n0}",
                                QueuedFolderScans, QueuedJrnlEvents, QueuedFolderItems)
            ' ClassSize and the optional serialized size are appended to the last queue line, with
            ' no trailing newline.
            .AppendFormat(", ClassSize={0:n0}", ClassSize)
            If SharedHelper.TraceSerializedSizes Then
                .AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(Of JobStatistics)(Me))
            End If

        End With

        Return sb.ToString

    End Function

    Public ReadOnly Property ClassSize As Integer
        Get
            ' The estimate is constant at 3 * 32 + 32 = 128 and does not depend on any counter
            ' value.
            Dim s As Integer = 3 * 32
            s += 1 * 32
            Return s
        End Get
    End Property
End Class
