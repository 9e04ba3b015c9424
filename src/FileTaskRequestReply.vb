' Carries one text message as a serializable data contract reply.
Imports System.Runtime.Serialization

<DataContract()>
Public Class FileTaskRequestReply

    <DataMember(Order:=1)>
    Public Property Message As String

End Class
