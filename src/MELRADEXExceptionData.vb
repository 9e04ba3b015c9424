Imports System.Runtime.Serialization
Imports System.Text

''' <summary>
''' The failure that a message reports back, in a form both serializers carry.
''' </summary>
<DataContract()>
Public Class MELRADEXExceptionData
    <DataMember(Order:=1)> Public Property ErrorCode As Integer
    <DataMember(Order:=2)> Public Property Message As String
    <DataMember(Order:=3)> Public Property Source As String
    <DataMember(Order:=4)> Public Property StackTrace As String

    ''' <summary>
    ''' Every member is a value or a String, so the shallow copy shares nothing mutable.
    ''' </summary>
    Public Function Clone() As MELRADEXExceptionData
        Return DirectCast(MemberwiseClone(), MELRADEXExceptionData)
    End Function

    Public Overrides Function ToString() As String
        Return ToString(0)
    End Function

    Public Overloads Function ToString(ByVal Indent As Integer) As String
        Dim Prefix As String = If(Indent > 0, New String(" "c, Indent), "")
        Dim sb As New StringBuilder(1024)
        sb.AppendFormat("{0}MELRADEXExceptionData ErrorCode={1}, Source={2}", Prefix, ErrorCode, Source)
        sb.Append(Environment.NewLine)
        sb.AppendFormat("{0}    Message={1}", Prefix, Message)
        If Len(StackTrace) > 0 Then
            sb.Append(Environment.NewLine)
            sb.AppendFormat("{0}    StackTrace={1}", Prefix, StackTrace)
        End If
        Return sb.ToString
    End Function
End Class
