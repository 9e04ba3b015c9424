Imports System.Runtime.Serialization

''' <summary>
''' A file or folder path carried in a request.
''' </summary>
<DataContract()>
Public Class MELRADEXPathInfo
    <DataMember(Order:=1)> Public Property FullPath As String

    ''' <summary>
    ''' Size estimate like the other messages': 24 fixed plus 2 and the UTF-8 bytes of FullPath.
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Return 24 + 2 + New System.Text.UTF8Encoding().GetByteCount(FullPath & "")
        End Get
    End Property

    Public Function Clone() As MELRADEXPathInfo
        Return DirectCast(MemberwiseClone(), MELRADEXPathInfo)
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("MELRADEXPathInfo FullPath={0}", FullPath)
    End Function
End Class
