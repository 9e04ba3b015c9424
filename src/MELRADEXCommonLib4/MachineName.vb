' Maps DomainName, ComputerName and IncludeDomainInDisplayName to protobuf field numbers 1 to 3
' for MachineName.
Imports ProtoBuf

Namespace MELRADEXCommonLib4
    ''' <summary>
    ''' Changing these numbers breaks reading of data serialized earlier.
    ''' </summary>
    <ProtoContract()>
    <ProtoPartialMember(1, "DomainName")>
    <ProtoPartialMember(2, "ComputerName")>
    <ProtoPartialMember(3, "IncludeDomainInDisplayName")>
    Public Class MachineName

    End Class
End Namespace
