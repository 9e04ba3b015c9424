Imports System
Imports System.Runtime.Serialization
Imports System.Text
Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib

''' <summary>
''' This object is required by the SPI code for finding file names and properties on the local machine.
''' These are extensions to the .Net libraries that do not provide long file names, stream file names,
''' file IDs, security descriptors and DOS 8.3 names. Due to the large size of the WIN32_FIND_DATA Win32
''' object, it may be transferred to or from a remote SPI Service by a persistent TCP/IP data connection.
''' Since there may be thousands of files in this object at a time, less data than all the data
''' associated with the found files can be transferred until enumeration of the found files is complete.
''' However the entire structure of data is sent from GoldBug or SPI_Service to other modules as well as
''' the data returned by file enumeration.
''' 
''' </summary>
<DataContractAttribute()> _
Public Class SPIFindData
    ''' <summary>
    ''' A bit mask of requests for enumerating and getting file properties.
    ''' The variable maybe used with either Unicode or ANSI Win32 API calls.
    ''' </summary>
    <Flags()>
    Public Enum SPIFindData_Flags As Integer
        ''' <summary>
        ''' Each flag is a separate power of two so that requests can combine them.
        ''' </summary>
        None = 0
        ConvertToUTC = 1
        FixZone = 2
        NoSymbolicLinkCheck = 4
        ParentIdInPath = 8
    End Enum

    'This may eventually be implemented as a flags enumeration
    ''' <summary>
    ''' An enumeration of possible requests for enumerating and getting file properties.
    ''' The variable maybe used with either Unicode or ANSI Win32 API calls.
    ''' </summary>
    Public Enum SPIFindData_Requests As Integer
        ''' <summary>
        ''' Members are numbered implicitly from 0. Inserting a member anywhere but at the end
        ''' renumbers the later ones for any code that stores or casts the integer.
        ''' </summary>
        None
        FindFirst
        FindNext
        FindClose
        FindData
    End Enum

    ''' <summary>
    ''' The constructor starts with an empty array so that FindDataMembers.Length works on a new
    ''' object without a null check. DataContractSerializer does not run this constructor when
    ''' deserializing.
    ''' </summary>
    Public Sub New()
        FindDataMembers = New MELRADEXFindDataMember() {}
    End Sub

    Private _RequestType As SPIFindData_Requests
    <System.Runtime.Serialization.DataMember(order:=1)> _
    Public Property RequestType() As SPIFindData_Requests
        Get
            Return Me._RequestType
        End Get
        Set(ByVal value As SPIFindData_Requests)
            Me._RequestType = value
        End Set
    End Property

    Private _ErrorCode As Integer
    <System.Runtime.Serialization.DataMember(order:=2)> _
    Public Property ErrorCode() As Integer
        Get
            Return Me._ErrorCode
        End Get
        Set(ByVal value As Integer)
            Me._ErrorCode = value
        End Set
    End Property

    Private _NetType As Integer
    <System.Runtime.Serialization.DataMember(order:=3)> _
    Public Property NetType() As Integer
        Get
            Return Me._NetType
        End Get
        Set(ByVal value As Integer)
            Me._NetType = value
        End Set
    End Property

    Private _SearchPath As MELRADEXPathInfo
    <System.Runtime.Serialization.DataMember(order:=4)> _
    Public Property SearchPath() As MELRADEXPathInfo
        Get
            Return Me._SearchPath
        End Get
        Set(ByVal value As MELRADEXPathInfo)
            Me._SearchPath = value
        End Set
    End Property

    Private _IsArchivePath As Boolean
    <System.Runtime.Serialization.DataMember(order:=5)> _
    Public Property IsArchivePath() As Boolean
        Get
            Return Me._IsArchivePath
        End Get
        Set(ByVal value As Boolean)
            Me._IsArchivePath = value
        End Set
    End Property

    Private _IsFTPPath As Boolean
    <System.Runtime.Serialization.DataMember(order:=6)> _
    Public Property IsFTPPath() As Boolean
        Get
            Return Me._IsFTPPath
        End Get
        Set(ByVal value As Boolean)
            Me._IsFTPPath = value
        End Set
    End Property

    Private _SecurityToReturn As WinAPIs.SECURITY_INFORMATION
    <System.Runtime.Serialization.DataMember(order:=7)> _
    Public Property SecurityToReturn() As WinAPIs.SECURITY_INFORMATION
        Get
            Return Me._SecurityToReturn
        End Get
        Set(ByVal value As WinAPIs.SECURITY_INFORMATION)
            Me._SecurityToReturn = value
        End Set
    End Property

    Private _FindDataMembers As MELRADEXFindDataMember()
    ''' <summary>
    ''' IsRequired makes deserialization throw a SerializationException when this element is absent
    ''' from the incoming data.
    ''' </summary>
    <System.Runtime.Serialization.DataMember(order:=8, IsRequired:=True)>
    Public Property FindDataMembers() As MELRADEXFindDataMember()
        Get
            Return Me._FindDataMembers
        End Get
        Set(ByVal value As MELRADEXFindDataMember())
            Me._FindDataMembers = value
        End Set
    End Property

    Private _FilesToReturn As Integer
    <System.Runtime.Serialization.DataMember(order:=9)> _
    Public Property FilesToReturn() As Integer
        Get
            Return Me._FilesToReturn
        End Get
        Set(ByVal value As Integer)
            Me._FilesToReturn = value
        End Set
    End Property

    Private _Flags As SPIFindData_Flags
    <System.Runtime.Serialization.DataMember(order:=10)>
    Public Property Flags() As SPIFindData_Flags
        Get
            Return Me._Flags
        End Get
        Set(ByVal value As SPIFindData_Flags)
            Me._Flags = value
        End Set
    End Property

    Private _RequiredPrivileges As MELRADEXEnums.TokenPrivileges
    <System.Runtime.Serialization.DataMember(order:=11)> _
    Public Property RequiredPrivileges() As MELRADEXEnums.TokenPrivileges
        Get
            Return Me._RequiredPrivileges
        End Get
        Set(ByVal value As MELRADEXEnums.TokenPrivileges)
            Me._RequiredPrivileges = value
        End Set
    End Property

    Private _ServerName As String
    <System.Runtime.Serialization.DataMember(order:=12)> _
    Public Property ServerName() As String
        Get
            Return Me._ServerName
        End Get
        Set(ByVal value As String)
            Me._ServerName = value
        End Set
    End Property

    Private _PathUserName As String
    <System.Runtime.Serialization.DataMember(order:=13)> _
    Public Property PathUserName() As String
        Get
            Return Me._PathUserName
        End Get
        Set(ByVal value As String)
            Me._PathUserName = value
        End Set
    End Property

    Private _PathPassword As String
    <System.Runtime.Serialization.DataMember(order:=14)> _
    Public Property PathPassword() As String
        Get
            Return Me._PathPassword
        End Get
        Set(ByVal value As String)
            Me._PathPassword = value
        End Set
    End Property

    Private _FtpProperties As MELRADEXFtpProperties
    <System.Runtime.Serialization.DataMember(order:=15)> _
    Public Property FtpProperties() As MELRADEXFtpProperties
        Get
            Return Me._FtpProperties
        End Get
        Set(ByVal value As MELRADEXFtpProperties)
            Me._FtpProperties = value
        End Set
    End Property

    Private _Version As Integer
    <System.Runtime.Serialization.DataMember(order:=16)> _
    Public Property Version() As Integer
        Get
            Return Me._Version
        End Get
        Set(ByVal value As Integer)
            Me._Version = value
        End Set
    End Property

    Private _FileIOGuid As System.Guid
    <System.Runtime.Serialization.DataMember(order:=17)> _
    Public Property FileIOGuid() As System.Guid
        Get
            Return Me._FileIOGuid
        End Get
        Set(ByVal value As System.Guid)
            Me._FileIOGuid = value
        End Set
    End Property

    Private _StorageType As Integer
    <System.Runtime.Serialization.DataMember(order:=18)>
    Public Property StorageType() As Integer
        Get
            Return Me._StorageType
        End Get
        Set(ByVal value As Integer)
            Me._StorageType = value
        End Set
    End Property

    Private _AmazonRegionName As String
    <System.Runtime.Serialization.DataMember(order:=19)>
    Public Property AmazonRegionName() As String
        Get
            Return Me._AmazonRegionName
        End Get
        Set(ByVal value As String)
            Me._AmazonRegionName = value
        End Set
    End Property

    Private _ParentFolderId As Long
    <System.Runtime.Serialization.DataMember(order:=20)>
    Public Property ParentFolderId() As Long
        Get
            Return Me._ParentFolderId
        End Get
        Set(ByVal value As Long)
            Me._ParentFolderId = value
        End Set
    End Property

    Private _VolumePath As String
    <System.Runtime.Serialization.DataMember(order:=21)>
    Public Property VolumePath() As String
        Get
            Return Me._VolumePath
        End Get
        Set(ByVal value As String)
            Me._VolumePath = value
        End Set
    End Property

    ''' <summary>
    ''' This is the estimated serialized size of everything except the FindDataMembers array.
    ''' Callers add the member sizes themselves.
    ''' </summary>
    Public ReadOnly Property ClassSizeWithoutDataMembers() As Integer
        Get
            ' This fixed base covers the fixed-width fields. It has to be revised whenever a
            ' fixed-size member is added or removed.
            Dim intRetVal As Integer = 1264 '151 elements of 4, 2 or 1 bytes each
            Dim utf As New System.Text.UTF8Encoding()
            ' Six bytes of string counts are added here.
            intRetVal = intRetVal + 2 + 2 + 2 '2 bytes for each string count
            ' VB string concatenation treats Nothing as an empty string. The trailing "" therefore
            ' keeps GetByteCount from receiving Nothing even when every string is unset. UTF-8
            ' counts a non-ASCII character as 2 to 4 bytes. For example, a ServerName of "srv"
            ' with the other strings unset adds 3, for 1273 before the path classes.
            intRetVal = intRetVal + utf.GetByteCount(Me.ServerName + Me.PathUserName + Me.PathPassword + Me.VolumePath + "")

            ' SearchPath and FtpProperties are optional. Each adds its own ClassSize only when it
            ' is present.
            If Me.SearchPath IsNot Nothing Then intRetVal = intRetVal + Me.SearchPath.ClassSize
            If Me.FtpProperties IsNot Nothing Then intRetVal = intRetVal + Me.FtpProperties.ClassSize

            ClassSizeWithoutDataMembers = intRetVal
        End Get
    End Property


    ''' <summary>
    ''' Make a deep copy of an SPIFindData object.
    ''' </summary>
    Public Function Clone() As SPIFindData
        ' MemberwiseClone shares the array and the object references with the original. Strings
        ' are immutable, so only the arrays and objects are replaced below.
        Clone = DirectCast(Me.MemberwiseClone, SPIFindData)
        'Deep copy referenced objects
        With Clone
            If .FindDataMembers IsNot Nothing Then
                ' ReDim without Preserve gives the clone a new array with the same upper bound,
                ' filled with Nothing. The original keeps its own array. An empty array has UBound
                ' -1 and stays empty.
                ReDim .FindDataMembers(UBound(Me.FindDataMembers))
                For i As Integer = 0 To Me.FindDataMembers.Length - 1
                    ' Entries that are Nothing in the original stay Nothing in the clone.
                    If Me.FindDataMembers(i) IsNot Nothing Then .FindDataMembers(i) = Me.FindDataMembers(i).Clone()
                Next
            End If

            If Me.SearchPath IsNot Nothing Then .SearchPath = Me.SearchPath.Clone
            If Me.FtpProperties IsNot Nothing Then .FtpProperties = Me.FtpProperties.Clone

        End With
    End Function

    ''' <summary>
    '''Generate a string representation of this object.
    ''' </summary>
    ''' <returns>String of object values.</returns>
    Public Overrides Function toString() As String
        Dim sbBuff As New StringBuilder()

        With sbBuff
            ' Appending "" prints an unset SearchPath or FullPath as empty text.
            .AppendFormat("SPIFindData SearchPath={0}", Me.SearchPath?.FullPath + "")
            .Append(Environment.NewLine)
            .AppendFormat("    RequestType={0}", Me.RequestType.ToString)
            .AppendFormat(", Flags={0}", Me.Flags.ToString)
            .AppendFormat(", ErrorCode={0}", Me.ErrorCode)
            .AppendFormat(", NetType={0}", Me.NetType.ToString)
            .AppendFormat(", FilesToReturn={0:n0}", Me.FilesToReturn)
            .AppendFormat(", IsArchivePath={0}", Me.IsArchivePath)
            .Append(Environment.NewLine)
            .AppendFormat("    SecurityToReturn={0}", Me.SecurityToReturn.ToString)
            .Append(Environment.NewLine)
            .AppendFormat("    ServerName={0}", Me.ServerName)
            .AppendFormat(", ParentFolderId={0:n0}", Me.ParentFolderId)
            .AppendFormat(", RequiredPrivileges={0}", Me.RequiredPrivileges.ToString)
            .Append(", PathUserId=")
            ' Only the first two characters of the user name are shown. Names of two characters or
            ' fewer, and Nothing, for which Len returns 0, print nothing.
            If Len(Me.PathUserName) > 2 Then .AppendFormat("{0}...", Me.PathUserName.Substring(0, 2))
            .Append(", PathPassword=")
            ' The password itself is never written out. Only "..." marks one that is longer than
            ' two characters.
            If Len(Me.PathPassword) > 2 Then .Append("...")
            .AppendFormat(Environment.NewLine)
            .AppendFormat("    FileIOGuid={0}", Me.FileIOGuid.ToString)
            ' The cast shows the enumeration name. A value the enumeration does not define prints
            ' as its number.
            .AppendFormat(", StorageType={0}", CType(Me.StorageType, MFTEnums.StorageTypes))
            .AppendFormat(", AmazonRegionName={0}", Me.AmazonRegionName)
            .AppendFormat(", VolumePath={0}", Me.VolumePath)
            ' A Nothing array is reported as length 0 instead of failing.
            If FindDataMembers IsNot Nothing Then
                .AppendFormat(", FindDataMembers.Length={0:n0}", Me.FindDataMembers.Length)
            Else
                .Append(", FindDataMembers.Length=0")
            End If
            If FindDataMembers IsNot Nothing AndAlso Me.FindDataMembers.Length > 0 Then
                .Append(Environment.NewLine)
                For Each fdm As MELRADEXFindDataMember In Me.FindDataMembers
                    .Append(Environment.NewLine)
                    ' Nothing entries in the array are printed as a marker line so the listing
                    ' keeps one line per entry.
                    If fdm Is Nothing Then
                        .Append("FindDataMember is Nothing")
                    Else
                        .Append(fdm.ToString())
                    End If
                Next
            End If
            If Me.FtpProperties IsNot Nothing Then
                .AppendFormat(Environment.NewLine)
                .Append(Me.FtpProperties.toString)
            End If
        End With
        toString = sbBuff.ToString()
    End Function
End Class
