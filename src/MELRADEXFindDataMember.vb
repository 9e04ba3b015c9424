' Holds serializable data-contract records: one file's find-data snapshot, the result of a forced
' file close, and FTP/SFTP connection settings. The find-data record is built from a
' WIN32_FIND_DATA or WIN32_FILE_ATTRIBUTE_DATA structure. Each constructor copies the raw 64-bit
' file times, clamps bad ones with FixBadDates, then optionally shifts them with ConvertTimeToUTC
' or FixTimeZone, never both. Its DateTime views read the stored ticks back labelled as UTC, and
' its Clone gives the copy its own byte arrays. The FTP settings keep every value in a private
' data member behind a property and print passwords only as present or absent. Both larger classes
' offer ClassSize, a rough byte estimate that grows with their string and array lengths.
Imports System.Runtime.Serialization
Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib

#Region "Class MELRADEXFindDataMember implements IClonable"
''' <summary>
''' Only members marked DataMember travel through DataContract serialization, so the private time,
''' attribute and name fields survive a round trip while FileId does not.
''' </summary>
<DataContract>
Public Class MELRADEXFindDataMember
   ''' <summary>
   ''' Raw file times as copied from the Win32 structure; the DateTime views below map zero to
   ''' DBDateZero instead of reading it as the 1601 epoch.
   ''' </summary>
   <DataMember(Order:=1)> Private Property m_CreationTime As Long = 0
   <DataMember(Order:=2)> Private Property m_LastAccessTime As Long = 0
   <DataMember(Order:=3)> Private Property m_LastWriteTime As Long = 0
   ''' <summary>
   ''' Single backing field for both dwFileAttributes and FileIOAttributes.
   ''' </summary>
   <DataMember(Order:=4)> Private Property m_FileAttributes As WinAPIs.FileAttributes = 0
   <DataMember(Order:=6)> Private Property m_FileName As String = String.Empty
   ''' <summary>
   ''' Raw security bytes; Clone copies them into a new array and ClassSize adds their length.
   ''' </summary>
   <DataMember(Order:=7)> Private Property m_Security As Byte() = Nothing
   <DataMember(Order:=8)> Public Property FileSize As Long = 0
   <DataMember(Order:=9)> Public Property SecurityError As Integer '0 is success
   <DataMember(Order:=10)> Public Property ReparsePath As String

   <DataMember(Order:=11)> Public Property ArchiveSecurity As Byte() = Nothing

   ''' <summary>
   ''' The setter passes the value through SpecifyKind, which drops any Local or Utc label but keeps
   ''' the clock value, e.g. a Utc 14:00 is stored as an unspecified 14:00, not shifted.
   ''' </summary>
   Private _ArchiveCreateDate As DateTime = MELRADEXBase.DBDateZero
   <DataMember(Order:=12)> Public Property ArchiveCreateDate As DateTime
      Get
         Return _ArchiveCreateDate
      End Get
      Set(value As DateTime)
         _ArchiveCreateDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
      End Set
   End Property

   Private _ArchiveEventDate As DateTime = MELRADEXBase.DBDateZero
   <DataMember(Order:=13)> Public Property ArchiveEventDate As DateTime
      Get
         Return _ArchiveEventDate
      End Get
      Set(value As DateTime)
         _ArchiveEventDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified)
      End Set
   End Property

   <DataMember(Order:=14)> Public Property FRN As FRN
   ''' <summary>
   ''' Has no DataMember attribute, so it is not serialized; ToString prints it only when it is
   ''' non-zero.
   ''' </summary>
   Public Property FileId() As Long

   Public Sub New()
   End Sub

   ''' <summary>
   ''' Copies name, attributes, raw times and size, then FixBadDates brings every time into the
   ''' MinFileTime to MaxFileTime range before any zone shift runs; if both flags are True, only
   ''' ConvertTimeToUTC is applied.
   ''' </summary>
   Public Sub New(
         ByVal WinFindData As WinAPIs.WIN32_FIND_DATA,
         Optional ByVal ConvertToUTC As Boolean = False,
         Optional ByVal FixZone As Boolean = False
      )
      ' ============================================================================================
      ' private member declarations are not copied.
      ' ============================================================================================
      m_FileName = WinFindData.cFileName
      m_FileAttributes = WinFindData.dwFileAttributes
      m_CreationTime = WinFindData.ftCreationTime
      m_LastAccessTime = WinFindData.ftLastAccessTime
      m_LastWriteTime = WinFindData.ftLastWriteTime
      FileSize = MELRADEXBase.MELRADEX_IntegersToLong(WinFindData.nFileSizeHigh, WinFindData.nFileSizeLow)
      FixBadDates()
      'The problem with ConvertTimeToUTC() is that we may be running across multiple computers
      'with different time zones. Remove it and keep everything in local time.
      If ConvertToUTC Then
         ConvertTimeToUTC()
      ElseIf FixZone Then
         FixTimeZone()
      End If
   End Sub

   ''' <summary>
   ''' Same flow as the WIN32_FIND_DATA constructor, but this structure carries no name, so FileName
   ''' stays empty until it is set.
   ''' </summary>
   Public Sub New(
         ByVal WinFindData As WinAPIs.WIN32_FILE_ATTRIBUTE_DATA,
         Optional ByVal ConvertToUTC As Boolean = False,
         Optional ByVal FixZone As Boolean = False
      )
      ' ============================================================================================
      ' private member declarations are not copied.
      ' ============================================================================================
      m_FileAttributes = WinFindData.dwFileAttributes
      m_CreationTime = WinFindData.ftCreationTime
      m_LastAccessTime = WinFindData.ftLastAccessTime
      m_LastWriteTime = WinFindData.ftLastWriteTime
      FileSize = MELRADEXBase.MELRADEX_IntegersToLong(WinFindData.nFileSizeHigh, WinFindData.nFileSizeLow)
      FixBadDates()
      'The problem with ConvertTimeToUTC() is that we may be running across multiple computers
      'with different time zones. Remove it and keep everything in local time.
      If ConvertToUTC Then
         ConvertTimeToUTC()
      ElseIf FixZone Then
         FixTimeZone()
      End If
   End Sub

   ''' <summary>
   ''' These raw file-time accessors bypass FixBadDates, so values set through them are not clamped.
   ''' </summary>
   Public Property ftCreationTime() As Long
      Get
         Return m_CreationTime
      End Get
      Set(value As Long)
         m_CreationTime = value
      End Set
   End Property

   Public Property ftLastAccessTime() As Long
      Get
         Return m_LastAccessTime
      End Get
      Set(value As Long)
         m_LastAccessTime = value
      End Set
   End Property

   Public Property ftLastWriteTime() As Long
      Get
         Return m_LastWriteTime
      End Get
      Set(value As Long)
         m_LastWriteTime = value
      End Set
   End Property

   Public Property dwFileAttributes() As WinAPIs.FileAttributes
      Get
         Return m_FileAttributes
      End Get
      Set(value As WinAPIs.FileAttributes)
         m_FileAttributes = value
      End Set
   End Property

   'FileIOAttributes is compatible with System.IO.FileInfo.Attributes property and System.IO.File.GetAttributes(path).
   Public Property FileIOAttributes As IO.FileAttributes
      Get
         ' Reads and writes the same field as dwFileAttributes, so a change through either view
         ' shows in the other; the value is converted between the two enum types on the way.
         Return m_FileAttributes
      End Get
      Set(value As IO.FileAttributes)
         m_FileAttributes = value
      End Set
   End Property

   'If I use this as index, I need to trim. GetFirstFile returns names with trailing strings.
   Public Property FileName As String
      Get
         Return m_FileName
      End Get
      Set(value As String)
         ' Only this setter trims; the WIN32_FIND_DATA constructor writes m_FileName directly, so
         ' a name from it keeps whatever trailing characters the structure had.
         m_FileName = RTrim(value)
      End Set
   End Property
   'Last Modified in UTC
   Public ReadOnly Property Modified As DateTime
      Get
         ' Zero maps to DBDateZero; otherwise the stored ticks are read with FromFileTimeUtc,
         ' which labels the result Utc whether or not the ticks were shifted earlier.
         If m_LastWriteTime = 0 Then Return MELRADEXBase.DBDateZero
         Return DateTime.FromFileTimeUtc(m_LastWriteTime)
      End Get
   End Property
   'This object could have been created from a file in UTC or local time.
   Public ReadOnly Property Created As DateTime
      Get
         If m_CreationTime = 0 Then Return MELRADEXBase.DBDateZero
         Return DateTime.FromFileTimeUtc(m_CreationTime)
      End Get
   End Property
   'This object could have been created from a file in UTC or local time.
   Public ReadOnly Property Accessed As DateTime
      Get
         If m_LastAccessTime = 0 Then Return MELRADEXBase.DBDateZero
         Return DateTime.FromFileTimeUtc(m_LastAccessTime)
      End Get
   End Property

   Public Property Security As Byte()
      Get
         Return m_Security
      End Get
      Set(value As Byte())
         m_Security = value
      End Set
   End Property
   ' ===============================================================================================
   ' A filetime is the number of 100 - nanosecond ticks that have elapsed since
   '   12:00 A.M.  January 1, 1601, Coordinated Universal Time (UTC).
   ' ===============================================================================================
   Private Sub FixBadDates()
      ' A write time below the minimum first takes the creation time. That copy happens before the
      ' creation time is checked, so the next test still catches it: if both are below the
      ' minimum, both end at MinFileTime.
      If m_LastWriteTime < MELRADEXBase.MinFileTime Then
         m_LastWriteTime = m_CreationTime 'Bombing on Development servers
      End If
      If m_LastWriteTime < MELRADEXBase.MinFileTime OrElse m_LastWriteTime > MELRADEXBase.MaxFileTime Then
         m_LastWriteTime = MELRADEXBase.MinFileTime
      End If
      If m_CreationTime < MELRADEXBase.MinFileTime OrElse m_CreationTime > MELRADEXBase.MaxFileTime Then
         m_CreationTime = MELRADEXBase.MinFileTime
      End If
      If m_LastAccessTime < MELRADEXBase.MinFileTime OrElse m_LastAccessTime > MELRADEXBase.MaxFileTime Then
         m_LastAccessTime = MELRADEXBase.MinFileTime
      End If
   End Sub
   ' ===============================================================================================
   ' Whenever we call a Win32 method, should could use this method to convert all the dates
   ' in the member object to UTC time.
   ' ===============================================================================================
   Private Sub ConvertTimeToUTC()
      Dim WriteTime As DateTime
      Dim CreateTime As DateTime
      Dim AccessTime As DateTime
      ' FromFileTimeUtc reads the ticks, SpecifyKind relabels them as local clock time without
      ' changing them, and ToUniversalTime subtracts the local offset in effect at that date; e.g.
      ' in a UTC+2 zone a stored 10:00 becomes 08:00.
      WriteTime = DateTime.SpecifyKind(DateTime.FromFileTimeUtc(m_LastWriteTime), DateTimeKind.Local)
      WriteTime = WriteTime.ToUniversalTime
      m_LastWriteTime = WriteTime.ToFileTimeUtc

      CreateTime = DateTime.SpecifyKind(DateTime.FromFileTimeUtc(m_CreationTime), DateTimeKind.Local)
      CreateTime = CreateTime.ToUniversalTime
      m_CreationTime = CreateTime.ToFileTimeUtc

      AccessTime = DateTime.SpecifyKind(DateTime.FromFileTimeUtc(m_LastAccessTime), DateTimeKind.Local)
      AccessTime = AccessTime.ToUniversalTime
      m_LastAccessTime = AccessTime.ToFileTimeUtc
   End Sub

   Private Sub FixTimeZone()
      ' Subtracts the offset in effect now from all three times, unlike ConvertTimeToUTC, which
      ' uses the offset at each time's own date. TimeSpan ticks and file-time ticks are both 100
      ' ns, so at UTC-5 each time moves forward by 180,000,000,000 ticks, which is five hours.
      m_LastWriteTime = m_LastWriteTime - System.TimeZone.CurrentTimeZone.GetUtcOffset(Now).Ticks
      m_CreationTime = m_CreationTime - System.TimeZone.CurrentTimeZone.GetUtcOffset(Now).Ticks
      m_LastAccessTime = m_LastAccessTime - System.TimeZone.CurrentTimeZone.GetUtcOffset(Now).Ticks
   End Sub

   Public ReadOnly Property ClassSize() As Integer
      Get
         ' Rough size: a fixed base, a reference and a blob allowance, a 4-byte prefix and the
         ' UTF-8 bytes of name and reparse path. E.g. FileName "a.txt" with no ReparsePath and no
         ' security arrays gives 548+24+16+4+5 = 597.
         Dim iReturn As Integer = 548
         iReturn += 24 'Class Reference
         iReturn += 16 'Blob array
         Dim u8 As New System.Text.UTF8Encoding
         iReturn += 4 + u8.GetByteCount(FileName + ReparsePath & "")
         If m_Security Is Nothing = False Then
            iReturn += m_Security.Length
         End If
         If ArchiveSecurity Is Nothing = False Then
            iReturn += ArchiveSecurity.Length
         End If
         Return iReturn
      End Get
   End Property

   Public Function Clone() As MELRADEXFindDataMember
      ' MemberwiseClone copies every field shallowly, which is already right for strings and value
      ' fields. Only FRN and the two byte arrays are replaced, so the clone owns its own copies.
      ' An empty source array becomes Nothing in the clone, not an empty array.
      Dim Other As MELRADEXFindDataMember = Me.MemberwiseClone()
      With Other
         'Value elements
         .FRN = New FRN With {.FRN1 = Me.FRN.FRN1, .FRN2 = Me.FRN.FRN2}
         'Class elements, including Arrays
         .Security = Nothing
         If Me.Security Is Nothing = False AndAlso Me.Security.Length > 0 Then
            ReDim .Security(Me.Security.Length - 1)
            Array.Copy(Me.Security, 0, .Security, 0, Me.Security.Length)
         End If
         .ArchiveSecurity = Nothing
         If Me.ArchiveSecurity Is Nothing = False AndAlso Me.ArchiveSecurity.Length > 0 Then
            ReDim .ArchiveSecurity(Me.ArchiveSecurity.Length - 1)
            Array.Copy(Me.ArchiveSecurity, 0, .ArchiveSecurity, 0, Me.ArchiveSecurity.Length)
         End If
      End With
      Return Other
   End Function

   Public Overrides Function ToString() As String
      ' Builds multi-line diagnostic text. FileId and FRN appear only when non-zero, security
      ' arrays appear only by length, and the UTC-labelled time views are converted to local time
      ' for display.
      Dim sb As New Text.StringBuilder
      With sb
         .Append("MELRADEXFindDataMember ")
         .AppendFormat("Created.ToLocal={0:yyyy-MM-dd HH:mm:ss.FFF}", Created.ToLocalTime)
         If Me.FileId <> 0 Then .AppendFormat(", FileId={0:n0}", FileId)
         .AppendFormat(", Accessed.ToLocal={0:yyyy-MM-dd HH:mm:ss}", Accessed.ToLocalTime)
         .AppendFormat(", ClassSize={0:n0}", ClassSize)
         If SharedHelper.TraceSerializedSizes Then .AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(Me))
         .Append(Environment.NewLine & "    ")
         .AppendFormat("Modified.ToLocal={0:yyyy-MM-dd HH:mm:ss.FFF}", Modified.ToLocalTime)
         .AppendFormat(", ftLastWriteTime={0:n0}", ftLastWriteTime)
         .Append(Environment.NewLine & "    ")
         .AppendFormat("FileSize={0:n0}", FileSize)
         .AppendFormat(", FileIOAttributes={0}", FileIOAttributes.ToString())
         .Append(Environment.NewLine & "    ")
         .AppendFormat("FileName=""{0}""", m_FileName)
         .AppendFormat(", ReparsePath={0}", ReparsePath)
         .AppendFormat(", SecurityError={0}", SecurityError)
         If m_Security IsNot Nothing Then .AppendFormat(", Security.Length={0:n0}", m_Security.Length) Else .Append(", Security=(none)")
         .Append(Environment.NewLine & "    ")
         If ArchiveSecurity IsNot Nothing Then .AppendFormat("ArchiveSecurity.Length={0:n0}", ArchiveSecurity.Length) Else .Append("ArchiveSecurity=(none)")
         ' Archive dates are printed as stored, with no conversion, because their Kind is always
         ' Unspecified.
         .AppendFormat(", ArchiveCreateDate={0:yyyy-MM-dd HH:mm:ss}", Me.ArchiveCreateDate)
         .AppendFormat(", ArchiveEventDate={0:yyyy-MM-dd HH:mm:ss}", Me.ArchiveEventDate)
         If FRN.FRN1 <> 0 OrElse FRN.FRN2 <> 0 Then .AppendFormat(", {0}", FRN)
      End With
      Return sb.ToString()
   End Function

End Class
#End Region

#Region "ReadOnly Locked File Information"
''' <summary>
''' Plain result record for a forced close; ToString prints Flags in hexadecimal, e.g. 26 as 0x1a.
''' </summary>
<DataContract>
Public Class MELRADEXForceClose
   Public Sub New()
   End Sub
   <DataMember(Order:=1)> Public Property ErrorCode As Integer
   <DataMember(Order:=2)> Public Property FilesClosed As Integer
   <DataMember(Order:=3)> Public Property Flags As Integer
   <DataMember(Order:=4)> Public Property Version As Short '0=XP 1=VISTA
   <DataMember(Order:=5)> Public Property FilePath As String
   Public Overrides Function ToString() As String
      Return String.Format("ErrorCode={0}, FilesClosed={1:n0}, Flags=0x{2:x}, Version={3}, File path={4}", ErrorCode, FilesClosed, Flags, Version, FilePath)
   End Function

End Class
#End Region

#Region "MELRADEX Class Structure Definitions"
''' <summary>
''' All settings live in private DataMember fields. Any field marked IsRequired must be present when
''' DataContractSerializer reads the data, or deserialization fails.
''' </summary>
<DataContract>
Public Class MELRADEXFtpProperties
   ''' <summary>
   ''' Each bit value is a power of two, so several combine in Flags; e.g. Flags = 24 sets
   ''' IsFileCatalystServer (8) and ForceUDP (16).
   ''' </summary>
   <Flags>
   Public Enum MELRADEXFtpProperties_Flags As Integer
      None = 0
      IgnoreCertificateErrors = 1
      FtpAllowAllCipherSuites = 2
      FtpAllowSecureCihperSuitsOnly = 4
      IsFileCatalystServer = 8
      ForceUDP = 16
      UseCongestionControl = 32
      PacketLoss = 64
   End Enum

   ''' <summary>
   ''' Kept as a plain Integer in m_FtpType; IsSftp compares against SFTP, and ToString casts the
   ''' value back to show the name.
   ''' </summary>
   Public Enum ConnectionType As Integer
      None = 0
      FTP = 1
      SFTP = 2
   End Enum

   Private Const ModuleName As String = "MELRADEXFtp"
   <DataMember(Order:=1, IsRequired:=True)> Private m_FtpType As Integer = ConnectionType.FTP
   <DataMember(Order:=2)> Private m_HostName As String = ""
   <DataMember(Order:=3, IsRequired:=True)> Private m_FtpPort As Integer = 21
   <DataMember(Order:=4)> Private m_UserName As String = ""
   <DataMember(Order:=5)> Private m_UserPassword As String = ""
   <DataMember(Order:=6, IsRequired:=True)> Private m_UsePassive As Boolean = True
   ''' <summary>
   ''' A Rebex SslMode stored as an Integer; ToString casts it back to SslMode for display.
   ''' </summary>
   <DataMember(Order:=7, IsRequired:=True)> Private m_FTPSecurityType As Integer = Rebex.Net.SslMode.None
   <DataMember(Order:=8, IsRequired:=True)> Private m_UseClearChannelCmds As Boolean = False
   ''' <summary>
   ''' Stored as a raw Long and Integer. ToString shows them by casting to Rebex TlsCipherSuite and
   ''' TlsVersion, so those enums decide what the defaults mean.
   ''' </summary>
   <DataMember(Order:=9, IsRequired:=True)> Private m_AllowedTlsSuites As Long = 873483661670875136L
   <DataMember(Order:=10, IsRequired:=True)> Private m_AllowedTlsProtocols As Integer = 14
   <DataMember(Order:=11, IsRequired:=True)> Private m_ProxyType As Integer = 0 'Same as ProxyServerTypes.MELRADEX_WB_PROXY_TYPE_NOPROXY
   <DataMember(Order:=12)> Private m_ProxyHostName As String = ""
   <DataMember(Order:=13)> Private m_ProxyPort As Integer = 0
   <DataMember(Order:=14)> Private m_ProxyUserName As String = ""
   <DataMember(Order:=15)> Private m_ProxyPassword As String = ""
   <DataMember(Order:=16)> Private m_ProxyBypass As String = ""
   <DataMember(Order:=17, IsRequired:=True)> Private m_SupportsMFMT As Boolean = True
   <DataMember(Order:=18)> Private m_UseTempFolder As Boolean = False
   <DataMember(Order:=19)> Private m_IgnoreCertErrors As Boolean = False
   <DataMember(Order:=20)> Private m_FtpPathIsAbsolute As Boolean = False
   <DataMember(Order:=21)> Private m_Flags As Integer
   <DataMember(Order:=22)> Private m_TargetTransferRate As Integer
   Public Property FtpConnectionType As Integer
      Get
         Return m_FtpType
      End Get
      Set(value As Integer)
         m_FtpType = value
      End Set
   End Property
   Public ReadOnly Property IsSftp As Boolean
      Get
         Return m_FtpType = ConnectionType.SFTP
      End Get
   End Property
   Public Property HostName As String
      Get
         Return m_HostName
      End Get
      Set(value As String)
         m_HostName = value
      End Set
   End Property
   Public Property PortNumber As Integer
      Get
         Return m_FtpPort
      End Get
      Set(value As Integer)
         m_FtpPort = value
      End Set
   End Property
   Public Property UserName As String
      Get
         Return m_UserName
      End Get
      Set(value As String)
         m_UserName = value
      End Set
   End Property
   Public Property UserPassword As String
      Get
         Return m_UserPassword
      End Get
      Set(value As String)
         m_UserPassword = value
      End Set
   End Property
   Public Property UsePassive As Boolean
      Get
         Return m_UsePassive
      End Get
      Set(value As Boolean)
         m_UsePassive = value
      End Set
   End Property
   Public Property FtpSecurityType As Integer
      Get
         Return m_FTPSecurityType
      End Get
      Set(value As Integer)
         m_FTPSecurityType = value
      End Set
   End Property

   Public Property UseClearChannelCmds As Boolean
      Get
         Return m_UseClearChannelCmds
      End Get
      Set(value As Boolean)
         m_UseClearChannelCmds = value
      End Set
   End Property
   Public Property AllowedTlsCipherSuites As Long
      Get
         Return m_AllowedTlsSuites
      End Get
      Set(value As Long)
         m_AllowedTlsSuites = value
      End Set
   End Property
   Public Property AllowedTlsProtocols As Integer
      Get
         Return m_AllowedTlsProtocols
      End Get
      Set(value As Integer)
         m_AllowedTlsProtocols = value
      End Set
   End Property
   Public Property ProxyType As Integer
      Get
         Return m_ProxyType
      End Get
      Set(value As Integer)
         m_ProxyType = value
      End Set
   End Property
   Public Property ProxyHostName As String
      Get
         Return m_ProxyHostName
      End Get
      Set(value As String)
         m_ProxyHostName = value
      End Set
   End Property
   Public Property ProxyPortNumber As Integer
      Get
         Return m_ProxyPort
      End Get
      Set(value As Integer)
         m_ProxyPort = value
      End Set
   End Property
   Public Property ProxyUserName As String
      Get
         Return m_ProxyUserName
      End Get
      Set(value As String)
         m_ProxyUserName = value
      End Set
   End Property
   Public Property ProxyPassword As String
      Get
         Return m_ProxyPassword
      End Get
      Set(value As String)
         m_ProxyPassword = value
      End Set
   End Property
   Public Property ProxyBypass As String
      Get
         Return m_ProxyBypass
      End Get
      Set(value As String)
         m_ProxyBypass = value
      End Set
   End Property
   ''' <summary>
   ''' The public name differs from its field; serialization goes by the field name m_SupportsMFMT.
   ''' </summary>
   Public Property CanSetModTime As Boolean
      Get
         Return m_SupportsMFMT
      End Get
      Set(value As Boolean)
         m_SupportsMFMT = value
      End Set
   End Property
   Public Property UseTempFolder As Boolean
      Get
         Return m_UseTempFolder
      End Get
      Set(value As Boolean)
         'Future implementation
         m_UseTempFolder = value
      End Set
   End Property
   Public Property IgnoreCertificateErrors As Boolean
      Get
         Return m_IgnoreCertErrors
      End Get
      Set(value As Boolean)
         m_IgnoreCertErrors = value
      End Set
   End Property
   Public Property FtpPathIsAbsolute As Boolean
      Get
         Return m_FtpPathIsAbsolute
      End Get
      Set(value As Boolean)
         'Future implementation
         m_FtpPathIsAbsolute = value
      End Set
   End Property
   Public Property Flags As Integer
      Get
         Return m_Flags
      End Get
      Set(value As Integer)
         m_Flags = value
      End Set
   End Property
   Public ReadOnly Property IsFileCatalystServer As Boolean
      Get
         ' Bit test that is true whenever the 8 bit is set, whatever the other bits hold.
         Return ((m_Flags And MELRADEXFtpProperties_Flags.IsFileCatalystServer) <> 0)
      End Get
   End Property
   Public ReadOnly Property ForceUDP As Boolean
      Get
         Return ((m_Flags And MELRADEXFtpProperties_Flags.ForceUDP) <> 0)
      End Get
   End Property
   Public Property TargetTransferRate As Integer
      Get
         Return m_TargetTransferRate
      End Get
      Set(value As Integer)
         If value <> m_TargetTransferRate Then
            m_TargetTransferRate = value
         End If
      End Set
   End Property
   Public ReadOnly Property ClassSize() As Integer
      Get
         ' A fixed 512 plus 14, plus the UTF-8 byte count of all seven strings joined. E.g.
         ' HostName "host" and UserName "user" with the rest empty give 512+14+8 = 534. Passwords
         ' count toward the size even though ToString never prints them.
         Dim iReturn As Integer = 512
         Dim u8 As New System.Text.UTF8Encoding
         iReturn += 14 + u8.GetByteCount(m_HostName & m_UserName & m_UserPassword & m_ProxyHostName & m_ProxyUserName & m_ProxyPassword & m_ProxyBypass & "")
         Return iReturn
      End Get
   End Property
   Public Overrides Function ToString() As String
      ' Delegates to the indented overload with no indent.
      Return ToString(0)
   End Function
   Public Overloads Function ToString(Indent As Integer) As String
      Dim sIndent As String = ""
      ' An indent of zero or less gives no prefix. The first line gets the indent and each
      ' following line gets the indent plus four spaces.
      If Indent > 0 Then sIndent = New String(" "c, Indent)
      Dim sb As New System.Text.StringBuilder(1024)
      With sb
         .Append(sIndent + "MELRADEXFtpProperties ")
         .Append("HostName=")
         .Append(HostName)
         .Append(", PortNumber=")
         .Append(PortNumber.ToString())
         .Append(", IsSftp=")
         .Append(IsSftp.ToString())
         .AppendFormat(", IsFileCatalystServer={0}", IsFileCatalystServer)
         .AppendFormat(", FtpPathIsAbsolute={0}", FtpPathIsAbsolute)

         .Append(Environment.NewLine + sIndent + "    ")
         .Append("UseClearChannelCmds=")
         .Append(UseClearChannelCmds)
         .Append(", UsePassive=")
         .Append(UsePassive.ToString())
         .Append(", UserName=")
         .Append(UserName)
         .Append(", UserPassword present=")
         ' Writes only whether each password is non-empty, never its text.
         .Append((Not String.IsNullOrEmpty(UserPassword)).ToString())
         .AppendFormat(", Flags={0}", m_Flags)

         .Append(Environment.NewLine + sIndent + "    ")
         .Append("ProxyHostName=")
         .Append(ProxyHostName)
         .Append(", ProxyPortNumber=")
         .Append(ProxyPortNumber.ToString())
         .Append(", ProxyType=")
         .Append(ProxyType.ToString())
         .Append(", ProxyBypass=")
         .Append(ProxyBypass)
         .Append(", ProxyUserName=")
         .Append(ProxyUserName)
         .Append(", ProxyPassword present=")
         .Append((Not String.IsNullOrEmpty(ProxyPassword)).ToString())

         .Append(Environment.NewLine + sIndent + "    ")
         ' Casts the stored integers to the Rebex and local enums, so the output shows enum names
         ' instead of raw numbers.
         .AppendFormat("AllowedTlsCipherSuites={0}", CType(AllowedTlsCipherSuites, Rebex.Net.TlsCipherSuite))
         .AppendFormat(", AllowedTlsProtocols={0}", CType(AllowedTlsProtocols, Rebex.Net.TlsVersion))
         .AppendFormat(", FtpConnectionType={0}", CType(FtpConnectionType, MELRADEXFtpProperties.ConnectionType))
         .AppendFormat(", FtpSecurityType={0}", CType(FtpSecurityType, Rebex.Net.SslMode))

         .Append(Environment.NewLine + sIndent + "    ")
         .Append("CanSetModTime=")
         .Append(CanSetModTime.ToString())
         .Append(", UseTempFolder=")
         .Append(m_UseTempFolder.ToString())
         .AppendFormat(", IgnoreCertificateErrors={0}", IgnoreCertificateErrors)

         .AppendFormat(", ClassSize={0:n0}", ClassSize)
         If SharedHelper.TraceSerializedSizes Then .AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(Me))
      End With
      Return sb.ToString
   End Function
   Public Function Clone() As MELRADEXFtpProperties
      ' A shallow copy is enough here: every field is a value type or an immutable string, so the
      ' clone shares nothing mutable.
      Dim Other As MELRADEXFtpProperties = Me.MemberwiseClone()
      'No instances of Classes.
      Return Other
   End Function
End Class
#End Region
