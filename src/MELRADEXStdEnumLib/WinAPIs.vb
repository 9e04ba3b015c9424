Namespace Global.MELRADEXStdEnumLib
    ''' <summary>
    ''' Win32 types as the messages carry them.
    ''' </summary>
    Public Class WinAPIs

        ''' <summary>
        ''' The same bit values as System.IO.FileAttributes, so the two cast into each other.
        ''' </summary>
        <Flags()>
        Public Enum FileAttributes
            ''' <summary>
            ''' Bits combine, e.g. Hidden Or System gives 6 and Directory Or ReparsePoint gives
            ''' &amp;H410; (Attr And Directory) &lt;&gt; 0 tests one bit.
            ''' </summary>
            None = 0
            [ReadOnly] = &H1
            Hidden = &H2
            System = &H4
            Directory = &H10
            Archive = &H20
            Device = &H40
            Normal = &H80
            Temporary = &H100
            SparseFile = &H200
            ReparsePoint = &H400
            Compressed = &H800
            Offline = &H1000
            NotContentIndexed = &H2000
            Encrypted = &H4000
            IntegrityStream = &H8000
            NoScrubData = &H20000
        End Enum

        ''' <summary>
        ''' The winnt.h values listed in MELRADEXFileRequest2.
        ''' </summary>
        <Flags()>
        Public Enum SECURITY_INFORMATION
            None = 0
            ''' <summary>
            ''' OWNER Or GROUP Or DACL gives 7, the set that reads a file's owner, group and access
            ''' list.
            ''' </summary>
            OWNER_SECURITY_INFORMATION = &H1
            GROUP_SECURITY_INFORMATION = &H2
            DACL_SECURITY_INFORMATION = &H4
            SACL_SECURITY_INFORMATION = &H8
            LABEL_SECURITY_INFORMATION = &H10
            ATTRIBUTE_SECURITY_INFORMATION = &H20
            SCOPE_SECURITY_INFORMATION = &H40
            BACKUP_SECURITY_INFORMATION = &H10000
            UNPROTECTED_SACL_SECURITY_INFORMATION = &H10000000
            UNPROTECTED_DACL_SECURITY_INFORMATION = &H20000000
            PROTECTED_SACL_SECURITY_INFORMATION = &H40000000
            ''' <summary>
            ''' Like the other &amp;H80000000 literals, this member is negative as an Integer;
            ''' And-based bit tests are unaffected.
            ''' </summary>
            PROTECTED_DACL_SECURITY_INFORMATION = &H80000000
        End Enum

        ''' <summary>
        ''' BackupRead stream ids.
        ''' </summary>
        Public Enum StreamIds
            ''' <summary>
            ''' Sequential ids, not bits; BACKUP_INVALID being 0 means an unset id reads as invalid.
            ''' </summary>
            BACKUP_INVALID = 0
            BACKUP_DATA = 1
            BACKUP_EA_DATA = 2
            BACKUP_SECURITY_DATA = 3
            BACKUP_ALTERNATE_DATA = 4
            BACKUP_LINK = 5
            BACKUP_PROPERTY_DATA = 6
            BACKUP_OBJECT_ID = 7
            BACKUP_REPARSE_DATA = 8
            BACKUP_SPARSE_BLOCK = 9
        End Enum

        ''' <summary>
        ''' Each FILETIME is held as one Long, and the size in two 32-bit halves.
        ''' </summary>
        Public Structure WIN32_FIND_DATA
            Public dwFileAttributes As FileAttributes
            ''' <summary>
            ''' Converted with DateTime.FromFileTime; MELRADEXBase.MinFileTime to MaxFileTime is the
            ''' range kept safe for that call.
            ''' </summary>
            Public ftCreationTime As Long
            Public ftLastAccessTime As Long
            Public ftLastWriteTime As Long
            ''' <summary>
            ''' MELRADEXBase.MELRADEX_IntegersToLong joins the halves, taking the low one unsigned:
            ''' High 1 and Low -1 give 8,589,934,591.
            ''' </summary>
            Public nFileSizeHigh As Integer
            Public nFileSizeLow As Integer
            ''' <summary>
            ''' A String field makes the structure hold a reference; copying the structure copies
            ''' that reference.
            ''' </summary>
            Public cFileName As String
        End Structure

        ''' <summary>
        ''' The same fields as WIN32_FIND_DATA without cFileName, so sizes and times are read the
        ''' same way.
        ''' </summary>
        Public Structure WIN32_FILE_ATTRIBUTE_DATA
            Public dwFileAttributes As FileAttributes
            Public ftCreationTime As Long
            Public ftLastAccessTime As Long
            Public ftLastWriteTime As Long
            Public nFileSizeHigh As Integer
            Public nFileSizeLow As Integer
        End Structure
    End Class
End Namespace
