Imports System.IO
Imports System.Runtime.Serialization
Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib
Imports Xunit

''' <summary>
''' Checks how find-data members and file requests turn raw Windows file times and sizes into stored
''' values and dates. Out-of-range file times are clamped to fixed bounds on construction, on
''' property assignment and after data-contract deserialization. The zone options shift times by a
''' local UTC offset.
''' </summary>
Public Class FileDataTests
    ''' <summary>
    ''' One nonzero in-range file time, reused as the known-good value throughout.
    ''' </summary>
    Private Const Written As Long = 133500000000000001L

    Private Shared Function Found(ByVal Created As Long, ByVal Accessed As Long, ByVal LastWrite As Long) As WinAPIs.WIN32_FIND_DATA
        Return New WinAPIs.WIN32_FIND_DATA With {.cFileName = "big.bin", .dwFileAttributes = WinAPIs.FileAttributes.Archive Or WinAPIs.FileAttributes.Hidden,
            .ftCreationTime = Created, .ftLastAccessTime = Accessed, .ftLastWriteTime = LastWrite, .nFileSizeHigh = 1, .nFileSizeLow = -1}
    End Function

    <Fact>
    Public Sub FindDataBecomesAMemberWithFixedDates()
        ' The access time of -1 is clamped; the zero write time is not kept, since ftLastWriteTime
        ' comes back equal to Written, the creation value passed in.
        Dim Member As New MELRADEXFindDataMember(Found(Written, -1, 0))
        Assert.Equal("big.bin", Member.FileName)
        ' nFileSizeHigh 1 is worth 4294967296, and nFileSizeLow -1 read as unsigned is 4294967295,
        ' giving 8589934591.
        Assert.Equal(8589934591L, Member.FileSize)
        Assert.Equal(IO.FileAttributes.Archive Or IO.FileAttributes.Hidden, Member.FileIOAttributes)
        Assert.Equal(Written, Member.ftLastWriteTime)
        Assert.Equal(MELRADEXBase.MinFileTime, Member.ftLastAccessTime)
        Assert.Equal(Date.FromFileTimeUtc(Written), Member.Modified)
        Assert.Equal(DateTimeKind.Utc, Member.Created.Kind)
        Assert.Equal(New Date(1601, 1, 2), Member.Accessed)

        ' All three times, whether too high, unset (0) or negative, read back as MinFileTime; a
        ' missing name becomes an empty string.
        Dim Bad As New MELRADEXFindDataMember(New WinAPIs.WIN32_FILE_ATTRIBUTE_DATA With {.ftCreationTime = Long.MaxValue, .ftLastWriteTime = -3, .nFileSizeLow = 10})
        Assert.Equal("", Bad.FileName)
        Assert.Equal(10, Bad.FileSize)
        Assert.Equal({MELRADEXBase.MinFileTime, MELRADEXBase.MinFileTime, MELRADEXBase.MinFileTime}, {Bad.ftCreationTime, Bad.ftLastAccessTime, Bad.ftLastWriteTime})
        ' Assigned directly, a zero write time makes Modified return DBDateZero rather than a
        ' clamped date.
        Bad.ftLastWriteTime = 0
        Assert.Equal(MELRADEXBase.DBDateZero, Bad.Modified)
    End Sub

    <Fact>
    Public Sub ZoneOptionsShiftByTheLocalOffset()
        ' FixZone subtracts the current local UTC offset from each time.
        Dim Offset As Long = TimeZone.CurrentTimeZone.GetUtcOffset(Now).Ticks
        Dim Zoned As New MELRADEXFindDataMember(Found(Written, Written, Written), FixZone:=True)
        Assert.Equal({Written - Offset, Written - Offset, Written - Offset}, {Zoned.ftCreationTime, Zoned.ftLastAccessTime, Zoned.ftLastWriteTime})
        Dim Converted As New MELRADEXFindDataMember(New WinAPIs.WIN32_FILE_ATTRIBUTE_DATA With {.ftCreationTime = Written, .ftLastAccessTime = Written, .ftLastWriteTime = Written}, ConvertToUTC:=True, FixZone:=True)
        ' With ConvertToUTC as well, the offset subtracted is the one in force at the file time
        ' itself rather than now, so the two can differ across daylight saving.
        Dim OffsetThen As Long = TimeZoneInfo.Local.GetUtcOffset(New Date(Date.FromFileTimeUtc(Written).Ticks)).Ticks
        Assert.Equal({Written - OffsetThen, Written - OffsetThen, Written - OffsetThen}, {Converted.ftCreationTime, Converted.ftLastAccessTime, Converted.ftLastWriteTime})
    End Sub

    <Fact>
    Public Sub FileRequestTimesStayInsideTheFileTimeRange()
        ' Setters clamp: -5 and 1 fall to MinFileTime and Long.MaxValue to MaxFileTime, while
        ' Written passes through.
        Dim Request As New MELRADEXFileRequest2 With {.CurLastWriteTime = -5, .NewCreationTime = Long.MaxValue, .NewLastAccessTime = 1, .NewLastWriteTime = Written}
        Assert.Equal(MELRADEXBase.MinFileTime, Request.CurLastWriteTime)
        Assert.Equal(MELRADEXBase.MaxFileTime, Request.NewCreationTime)
        Assert.Equal(MELRADEXBase.MinFileTime, Request.NewLastAccessTime)
        Assert.Equal(Written, Request.NewLastWriteTime)
        ' MaxFileTime reads as one day before Date.MaxValue.
        Assert.Equal(Date.MaxValue.AddDays(-1), Request.NewCreateDate)
        Assert.Equal(New Date(1601, 1, 2), Request.CurModificationDate)
        Assert.Equal(Date.FromFileTimeUtc(Written), Request.NewModificationDate)

        ' Setting DBDateZero stores file time 0 and reads back as DBDateZero instead of being
        ' clamped.
        Request.CurModificationDate = MELRADEXBase.DBDateZero
        Assert.Equal(0, Request.CurLastWriteTime)
        Assert.Equal(MELRADEXBase.DBDateZero, Request.CurModificationDate)
        Request.NewLastAccessDate = New Date(2024, 2, 3, 4, 5, 6, DateTimeKind.Utc)
        Assert.Equal(New Date(2024, 2, 3, 4, 5, 6).ToFileTimeUtc, Request.NewLastAccessTime)
        ' BkupFileCreateDate takes -9 unchanged, so not every time member clamps.
        Request.BkupFileCreateDate = -9
        Assert.Equal(-9, Request.BkupFileCreateDate)
        ' NewEventDate drops the Kind: a Local date comes back as Unspecified.
        Request.NewEventDate = New Date(2024, 1, 1, 0, 0, 0, DateTimeKind.Local)
        Assert.Equal(DateTimeKind.Unspecified, Request.NewEventDate.Kind)

        Dim Ser As New DataContractSerializer(GetType(MELRADEXFileRequest2))
        ' The XML is edited to carry Long.MaxValue as unclamped input would; reading it back still
        ' gives MaxFileTime, so the clamp also applies on deserialization.
        Dim Text As String = Xml(Request).Replace("<NewCreationTime>" & MELRADEXBase.MaxFileTime, "<NewCreationTime>" & Long.MaxValue)
        Dim Received = DirectCast(Ser.ReadObject(New MemoryStream(Text.Select(Function(C) CByte(AscW(C))).ToArray)), MELRADEXFileRequest2)
        Assert.Contains("<NewCreationTime>" & Long.MaxValue, Text)
        Assert.Equal(MELRADEXBase.MaxFileTime, Received.NewCreationTime)
    End Sub
End Class
