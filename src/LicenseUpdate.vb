Option Explicit On

Imports System.Runtime.Serialization
Imports System.Text

Imports MELRADEXStdBaseLib.MELRADEXBase
Imports MELRADEXLicenseLib.MELRADEXLicense

''' <summary>
''' There is no constructor, so Activations stays Nothing until it is assigned. DataMember Order
''' fixes the serialized member order.
''' </summary>
<DataContract()> _
Public Class LicenseUpdate

    ' v8.2.0.28 - New class for reporting between services to keep activations updated
    '           - Sent by Api Invoker to the InstanceHandler, then from the Instance Handler to the MELRADEXMaster service
    '           - The MELRADEXMaster service obtains a new license and update Windows Firewall, then sends its response to the InstanceHandler, and back to the Invoker
    ' 9.2.0.3 Added RequestId

    <Flags()>
    Public Enum LicenseUpdate_Flags
        ''' <summary>
        ''' With only None defined, Flags.ToString shows "None" for 0 and a plain number for any
        ''' other value.
        ''' </summary>
        None = 0
        ' Placeholder for future flags
    End Enum

#Region "Public Properties"
    <DataMember(Order:=1)> Public Property ProductIntId As MELRADEXStdBaseLib.MELRADEXBase.ProductIds
    <DataMember(Order:=2)> Public Property Flags As LicenseUpdate_Flags
    <DataMember(Order:=3)> Public Property ServersAvailable As Integer
    <DataMember(Order:=4)> Public Property WorkstationsAvailable As Integer
    <DataMember(Order:=5)> Public Property Activations As List(Of MELRADEX_ActiveMachine)
    <DataMember(Order:=6)> Public Property RequestId As Guid   ' 9.2.0.3 - For ServiceBus - May not be needed, but if present and different from prior message, the InstanceHandler re-sends to the MELRADEXMaster service 
#End Region

    Public Overrides Function ToString() As String

        With New StringBuilder(2048)
            .Append("LicenseUpdate ")
            .AppendFormat("ProductIntId={0}", ProductIntId.ToString)
            .AppendFormat(", Flags={0}", Flags.ToString)
            .AppendFormat(", ServersAvailable={0:n0}", ServersAvailable)
            .AppendFormat(", WorkstationsAvailable={0:n0}", WorkstationsAvailable)
            .AppendFormat(", RequestId={0}", RequestId)
            ' Activations may be Nothing, in which case only the summary line is produced.
            If Me.Activations IsNot Nothing Then
                For Each ActiveMachine As MELRADEX_ActiveMachine In Me.Activations
                    .Append(Environment.NewLine)
                    .Append(Environment.NewLine)
                    .Append(ActiveMachine.ToString)
                Next
            End If
            Return .ToString
        End With

    End Function

End Class
