Imports MELRADEXStdBaseLib
Imports System.Runtime.Serialization

''' <summary>
''' Designed to be passed in callbacks and acknowledgements related to the Connection session.
''' </summary>
''' <remarks></remarks>
<DataContract()>
Public Class FileIOConnectData
    ''' <summary>
    ''' Values are single bits and combine with Or.
    ''' </summary>
    <Flags()>
    Public Enum ConnectFlags
        None = 0
        ClientMustUpgrade = 1
        'Set by server when host on MELRADEXAdmin is callback and cannot respond to callback
        ClientUpgradeRecommended = 2
        'Set by the client when doing the connect to direct server to access objects with 
        'current Windows-account credentials . Else use creditials intended for job-module purposes.
        UseWindowsCredential = 4
        'If set, server asynhc callbacks will not be sent.  Required for ProcessCenter2.
        DropOldCallbacks = 8
    End Enum

    ''' <summary>
    ''' Use to hold exception data created on server side and passed to the MELRADEXWeb class and logged in the ios1
    ''' error-log and WCF FaultException tracking object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DataMember(Order:=1)>
    Public Property ExData As MELRADEXExceptionData

    <DataMember(Order:=2)>
    Public Property PublicCert As String

    <DataMember(Order:=3)>
    Public Property VersionString As String

    <DataMember(Order:=4)>
    Public Property Flags As ConnectFlags

    <DataMember(Order:=5)>
    Public Property ComputerName As String

    <DataMember(Order:=6)>
    Public Property JobKey As Guid

    <DataMember(Order:=7)>
    Public Property ViaServiceBus As Boolean

    <DataMember(Order:=8)>
    Public Property ConnectionConfig As String

    <DataMember(Order:=9)>
    Public Property ProductId As MELRADEXBase.ProductIds

    <DataMember(Order:=10)>
    Public Property VersionInt As Integer

    <DataMember(Order:=11)>
    Public Property ProgramId As MELRADEXBase.MELRADEXProgramIds

    Public Overrides Function ToString() As String

        Dim Result As New System.Text.StringBuilder(4096)

        With Result
            .AppendFormat("FileIOConnectData Flags={0}", Flags.ToString)
            .AppendFormat(", VersionString={0}", VersionString)
            .AppendFormat(", ComputerName={0}", ComputerName)
            .AppendFormat(", JobKey={0}", JobKey.ToString)
            .AppendFormat(", ViaServiceBus={0}", ViaServiceBus)
            ' Only presence is logged, not the contents. Len returns 0 for Nothing as well as
            ' for an empty string.
            .AppendFormat(", ConnectionConfig={0}", If(Len(ConnectionConfig) = 0, "Nothing", "Present"))
            .Append(Environment.NewLine)
            .Append("    ")
            .AppendFormat("ProductId={0}", ProductId)
            .AppendFormat(", ProgramId={0}", ProgramId)
            ' BitConverter gives the low byte first on little-endian machines, so reversing
            ' prints the high byte first. For example, 16909060 (&H01020304) shows as 1.2.3.4.
            Dim B = BitConverter.GetBytes(VersionInt).Reverse
            .Append(", VersionInt=")
            For Each VByte As Byte In B
                .Append(VByte.ToString)
                .Append(".")
            Next
            ' An Integer always yields four bytes, so there is always a trailing dot to
            ' remove.
            Result.Remove(.Length - 1, 1)
            .AppendFormat(", PublicCert={0}", PublicCert)
            If ExData IsNot Nothing Then
                .Append(Environment.NewLine)
                .Append(ExData.ToString(4))
            End If
        End With

        Return Result.ToString
    End Function


End Class
