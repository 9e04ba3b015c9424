Imports System.Runtime.Serialization

Namespace Global.MELRADEXLicenseLib
    Public Class MELRADEXLicense
        ''' <summary>
        ''' One activated machine, as carried in LicenseUpdate.Activations. It is data only and
        ''' checks nothing.
        ''' </summary>
        <DataContract()>
        Public Class MELRADEX_ActiveMachine
            <DataMember(Order:=1)> Public Property MachineName As String

            Public Overrides Function ToString() As String
                Return String.Format("MELRADEX_ActiveMachine MachineName={0}", MachineName)
            End Function
        End Class
    End Class
End Namespace
