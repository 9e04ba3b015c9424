Namespace Global.MELRADEXStdEnumLib
    Public Class MFTEnums
        Public Enum StorageTypes
            ''' <summary>
            ''' Local is 0, so a StorageTypes field left unset reads as Local.
            ''' </summary>
            Local = 0
            FTP = 1
            AmazonS3 = 2
        End Enum

        <Flags()>
        Public Enum Alert_Flags
            None = 0
        End Enum

        Public Enum AlertFilter_FilterTypes
            None = 0
        End Enum
    End Class
End Namespace
