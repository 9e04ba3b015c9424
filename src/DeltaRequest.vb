Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.Serialization
Imports MELRADEXStdBaseLib

''' <summary>
''' An DeltaRequest allow one object to request signature information from another object.
''' An opbject should not return more than two signature data blocks per callback. 
''' </summary>
<DataContract()>
Public Class DeltaRequest
    Implements IComparable(Of DeltaRequest)

    <DataMember(Order:=1)> Public Property RequestType() As RequestTypes
    ''' <summary>
    ''' Contains status information as well as return information 
    ''' </summary>
    <DataMember(Order:=2)> Public Property Flags() As DeltaRequestFlags
    ''' <summary>
    ''' SignatureLevel indicates level of data beginning to be requested.
    ''' </summary>
    <DataMember(Order:=3)> Public Property SignatureLevel() As Integer

    <DataMember(Order:=4)> Public Property NeedsCount() As Integer

    ''' <summary>
    ''' An array of needed signatures which can be accessed via NeedOffset, Length pairs
    ''' </summary>
    ''' <returns>Each element in this array contains 8 byte pairs of Data. 
    ''' The first Int64 is the Data offset of the first Data block and
    ''' the second int64 is the length of the Data needed, in bytes. 
    ''' </returns>
    <DataMember(Order:=5)> Public Property Needs() As Byte()
    ''' <summary>
    ''' Indicates progress of updates.  
    ''' </summary>
    <DataMember(Order:=6)> Public Property BytesCopied As Long
    ''' <summary>
    ''' Provides a way to index DeltaRequests. As a data request is processed it's ActivityCounter is
    ''' changed. The Highest ActivityCounter was the earliest processed request, the lowest ActivityCounter
    ''' was the most recently processed request.
    ''' </summary>
    <DataMember(Order:=7)> Public Property ActivityCounter As Long
    ''' <summary>
    ''' This property identifies the DeltaRequest in a group of 1 or more DeltaRequest objects. 
    ''' The StartDeltaReqId always identifies the starting DeltaRequest. All DeltaRequests in 
    ''' a given transfer with the same StartDeltaReqId belong to the same DeltaRequest thread.
    ''' <para>
    ''' Using this property and the ReadAssociatedInstances method of DeltaRequestsRepo it is possible 
    ''' to easily retrieve all the DeltaRequests associated with a given DeltaRequestThread
    ''' </para>
    ''' </summary>
    ''' <value>Guid.Empty indicates this property is not set and does not return useful information.
    ''' Otherwise, this property returns the Delta request Object ID of the first request in 
    ''' a given request thread.</value>
    <DataMember(Order:=8)> Public Property StartDeltaReqId As Guid

    Public Shadows Function Clone() As DeltaRequest
        Dim rv As DeltaRequest = CType(Me.MemberwiseClone, DeltaRequest)
        With rv
            ' A Nothing or zero-length Needs stays shared with the original. A non-empty Needs
            ' gets its own buffer, so changing one request's ranges doesn't change the other's.
            If Needs IsNot Nothing AndAlso Needs.Length > 0 Then
                .Needs = BufferManager.GetBuffer(Needs.Length, False)
                Array.Copy(Needs, 0, .Needs, 0, Needs.Length)
            End If
        End With

        Return rv
    End Function

    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(512)
        sb.AppendFormat("DeltaRequest RequestType={0}", Me.RequestType.ToString)
        sb.AppendFormat(", SignatureLevel={0:n0}", SignatureLevel)
        sb.AppendFormat(", NeedsCount={0:n0}", Me.NeedsCount)
        sb.AppendFormat(", BytesCopied={0:n0}", Me.BytesCopied)
        sb.Append(Environment.NewLine)
        sb.Append("    ")
        sb.AppendFormat("ActivityCounter={0:n0}", Me.ActivityCounter)
        sb.AppendFormat(", StartDeltaReqId={0}", Me.StartDeltaReqId)
        sb.AppendFormat(", Flags={0}", Me.Flags)
        If Me.NeedsCount > 0 AndAlso Me.Needs IsNot Nothing Then
            sb.AppendFormat(", Needs.Length={0:n0}", Me.Needs.Length)
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Sorts by SignatureLevel, then by ActivityCounter, both ascending, then by the first Int64 of
    ''' Needs. The other request must not be Nothing. At level 1, a request with counter 3 sorts
    ''' before one with counter 5.
    ''' </summary>
    Public Function CompareTo(other As DeltaRequest) As Integer Implements IComparable(Of DeltaRequest).CompareTo
        Dim rv = SignatureLevel.CompareTo(other.SignatureLevel)
        If rv = 0 Then
            rv = ActivityCounter.CompareTo(other.ActivityCounter)
            ' The tiebreak needs at least 8 bytes in both Needs arrays. BitConverter.ToInt64 reads
            ' bytes 0 to 7 in machine byte order.
            If rv = 0 AndAlso NeedsCount > 0 AndAlso Needs IsNot Nothing AndAlso other.NeedsCount > 0 AndAlso other.Needs IsNot Nothing Then
                rv = BitConverter.ToInt64(Needs, 0).CompareTo(BitConverter.ToInt64(other.Needs, 0))
            End If
        End If
        Return rv
    End Function

    ''' <summary>
    ''' Each value is a distinct bit so the flags can be combined, and notset means none.
    ''' ReadFromSource Or ReadingHeaderOnly gives 10.
    ''' </summary>
    <FlagsAttribute()>
    Public Enum DeltaRequestFlags As Integer
        notset = 0
        ForceEOFFlag = 1
        ReadFromSource = 2
        ReadFromSeed = 4
        ReadingHeaderOnly = 8
        SQLVerifyStatus = 16
        SQLRestoreStatus = 32
    End Enum

    ''' <summary>
    ''' DataContractSerializer writes enum values by name, so renaming a member here or in
    ''' DeltaRequestFlags breaks exchange with peers that still use the old name.
    ''' </summary>
    Public Enum RequestTypes
        NotSet
        SignatureRequest
        FileDataRequest
        StatusUpdate
    End Enum
End Class
