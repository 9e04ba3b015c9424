Namespace Global.MELRADEXCrypto
    Public Class Symmetric
        Public Enum Provider
            ''' <summary>
            ''' None, 0, is what an unset Provider field holds.
            ''' </summary>
            None = 0
            AEAD_AES_256_GCM = 1
        End Enum
    End Class
End Namespace
