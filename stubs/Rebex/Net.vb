' Stand-in for the paid Rebex FTP/TLS library: only the enum types that MELRADEXFtpProperties
' names, so its stored integers can be shown by name. It opens no connection.
Namespace Rebex.Net
    Public Enum SslMode
        None = 0
    End Enum

    ''' <summary>
    ''' Long-based, because MELRADEXFtpProperties keeps the allowed suites as a Long mask.
    ''' </summary>
    Public Enum TlsCipherSuite As Long
        None = 0
    End Enum

    Public Enum TlsVersion
        None = 0
    End Enum
End Namespace
