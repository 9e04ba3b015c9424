' Holds the counters and hash recorded for one copy operation, serialized as a data contract whose
' member order is fixed by the Order values. The parameterless ToString delegates to the indented
' overload with zero indent, producing a three-line text dump. Clone makes a copy with its own
' hash array, so changing the copy's bytes leaves the original untouched.
Option Strict On
Option Explicit On 

Imports System.Runtime.Serialization
Imports System.Text

<DataContract()> Public Class CopyStats

    ''' <summary>
    ''' The number of bytes copied, includes both Delta bytes and SourceData bytes 
    ''' </summary>
    <DataMember(Order:=1)> Public Property BytesCopied() As Long

    <DataMember(Order:=2)> Public Property BlocksCopied() As Integer

    <DataMember(Order:=3)> Public Property DeltaBlocks() As Integer

    <DataMember(Order:=4)> Public Property DataBlocks() As Integer

    <DataMember(Order:=5)> Public Property DeltaBytes() As Long

    <DataMember(Order:=6)> Public Property DataBytes() As Long

    <DataMember(Order:=7)> Public Property BytesFromLocal() As Long

    <DataMember(Order:=8)> Public Property HashValue() As Byte()

    ''' <summary>
    ''' This Key is only used with the CopyStats from a DescriptorInfo
    ''' structure.
    ''' </summary>
    <DataMember(Order:=9)> Public Property BytesProcessedAllStreams() As Long

    <DataMember(Order:=10)> Public Property BytesProcessedDataStream() As Long

    <DataMember(Order:=11)> Public Property NumFolders As Integer

    <DataMember(Order:=12)> Public Property NumFiles() As Integer

    <DataMember(Order:=13)> Public Property HashProvider As Integer

    Public Overrides Function ToString() As String
        Return ToString(0)
    End Function

    ''' <summary>
    ''' Indent gives the number of leading spaces on each of the three lines; zero or a negative
    ''' value adds none. Counts use the n0 format, so 1234567 prints as 1,234,567 with the current
    ''' culture's group separator.
    ''' </summary>
    Public Overloads Function ToString(Indent As Integer) As String
        Dim Prefix As String = ""
        If Indent > 0 Then
            Prefix = New String(" "c, Indent)
        End If
        Dim sb As New Text.StringBuilder(512)
        With sb
            .Append(Prefix)
            .AppendFormat("CopyStats: BytesCopied={0:n0}", BytesCopied)
            .AppendFormat(", BlocksCopied={0:n0}", BlocksCopied)
            .AppendFormat(", DeltaBlocks={0:n0}", DeltaBlocks)
            .AppendFormat(", DataBlocks={0:n0}", DataBlocks)
            .AppendFormat(Environment.NewLine)
            .Append(Prefix)
            .AppendFormat("    DeltaBytes={0:n0}", DeltaBytes)
            .AppendFormat(", DataBytes={0:n0}", DataBytes)
            .AppendFormat(", BytesFromLocal={0:n0}", BytesFromLocal)
            .AppendFormat(", NumFolders={0:n0}, NumFiles={1:n0}", NumFolders, NumFiles)
            .AppendFormat(Environment.NewLine)
            .Append(Prefix)
            .AppendFormat("    BytesProcessedAllStreams={0:n0}", BytesProcessedAllStreams)
            .AppendFormat(", BytesProcssedDataStream={0:n0}", BytesProcessedDataStream)
            If HashValue IsNot Nothing Then
                ' BitConverter.ToString writes the bytes as hex pairs joined by dashes, e.g.
                ' 0A-FF, and the Replace removes spaces, not dashes, so the dashes remain in the
                ' output.
                .AppendFormat(", HashValue={0}", Replace(BitConverter.ToString(HashValue), " ", ""))
            Else
                .Append(", HashValue=Nothing")
            End If
            .AppendFormat(", HashProvider={0}", HashProvider)
        End With
        Return sb.ToString
    End Function

    Public Function Clone() As CopyStats
        ' MemberwiseClone copies each property value, so the copy would share the same HashValue
        ' array; the ReDim and Array.Copy below give it a separate array of equal length, while a
        ' Nothing hash stays Nothing.
        Dim rv As CopyStats = CType(Me.MemberwiseClone, CopyStats)
        If Me.HashValue IsNot Nothing Then
            ReDim rv.HashValue(Me.HashValue.Length - 1)
            Array.Copy(Me.HashValue, rv.HashValue, Me.HashValue.Length)
        End If
        Return rv
    End Function


End Class
