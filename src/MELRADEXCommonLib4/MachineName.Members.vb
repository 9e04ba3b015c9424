Namespace MELRADEXCommonLib4
    ''' <summary>
    ''' The members that MachineName's ProtoPartialMember attributes name.
    ''' </summary>
    Partial Public Class MachineName
        Public Property DomainName As String
        Public Property ComputerName As String
        Public Property IncludeDomainInDisplayName As Boolean
    End Class
End Namespace
