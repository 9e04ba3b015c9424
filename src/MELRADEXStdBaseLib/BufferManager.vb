Namespace Global.MELRADEXStdBaseLib
    Public Class BufferManager
        ''' <summary>
        ''' Returns a new buffer of Length bytes. A new array is always zeroed, so ClearBuffer
        ''' needs no work.
        ''' </summary>
        Public Shared Function GetBuffer(ByVal Length As Integer, ByVal ClearBuffer As Boolean) As Byte()
            Return New Byte(Length - 1) {}
        End Function
    End Class
End Namespace
