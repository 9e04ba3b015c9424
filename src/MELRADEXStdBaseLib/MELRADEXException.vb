Namespace Global.MELRADEXStdBaseLib
    ''' <summary>
    ''' An exception held with a request in process; MELRADEXExceptionData is what travels.
    ''' </summary>
    Public Class MELRADEXException
        Inherits Exception

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        Public Function Clone() As MELRADEXException
            Return DirectCast(MemberwiseClone(), MELRADEXException)
        End Function

        ''' <summary>
        ''' The exception text with every line indented by Indent spaces.
        ''' </summary>
        Public Overloads Function ToString(ByVal Indent As Integer) As String
            Dim Prefix As String = If(Indent > 0, New String(" "c, Indent), "")
            Return Prefix & ToString().Replace(Environment.NewLine, Environment.NewLine & Prefix)
        End Function
    End Class
End Namespace
