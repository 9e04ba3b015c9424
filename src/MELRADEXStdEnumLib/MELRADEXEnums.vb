Namespace Global.MELRADEXStdEnumLib
    ''' <summary>
    ''' Enumerations shared by the services. PermissionGrantedFlags is inherited from
    ''' MELRADEXEnumerations, where it is kept.
    ''' </summary>
    Public Class MELRADEXEnums
        Inherits ZendaTec.MELRADEXEnumerations

        <Flags()>
        Public Enum LogDetailLevels
            None = 0
            Detailed_Security_Descriptors = &H1
        End Enum

        ''' <summary>
        ''' Flag bits combine, e.g. SeBackupPrivilege Or SeRestorePrivilege gives 3.
        ''' </summary>
        <Flags()>
        Public Enum TokenPrivileges
            None = 0
            SeBackupPrivilege = &H1
            SeRestorePrivilege = &H2
            SeSecurityPrivilege = &H4
        End Enum

        ''' <summary>
        ''' Not a Flags enum: a status is one of these values at a time, not combined bits.
        ''' </summary>
        Public Enum JobObjectStatus
            None = 0
            Running = 1
            Stopped = 2
            Disabled = 3
        End Enum

        ''' <summary>
        ''' USN_REASON_* values of the change journal.
        ''' </summary>
        <Flags()>
        Public Enum USN_ReasonCodes
            None = 0
            USN_REASON_DATA_OVERWRITE = &H1
            USN_REASON_DATA_EXTEND = &H2
            USN_REASON_DATA_TRUNCATION = &H4
            USN_REASON_FILE_CREATE = &H100
            USN_REASON_FILE_DELETE = &H200
            USN_REASON_SECURITY_CHANGE = &H800
            USN_REASON_RENAME_OLD_NAME = &H1000
            USN_REASON_RENAME_NEW_NAME = &H2000
            USN_REASON_BASIC_INFO_CHANGE = &H8000
            ''' <summary>
            ''' &amp;H80000000 is an Integer literal in VB with the value -2147483648, so this
            ''' member is negative; bit tests with And still work, e.g. Reason And USN_REASON_CLOSE.
            ''' </summary>
            USN_REASON_CLOSE = &H80000000
        End Enum

        Public Enum PropertyPageTypes
            None = 0
            Folder = 1
            Schedule = 2
            Relation = 3
            Rule = 4
        End Enum

        Public Enum ArchInternalTypes
            None = 0
            Full = 1
            Delta = 2
        End Enum

        Public Enum SyncObjectTypes
            None = 0
        End Enum

        Public Enum MonitorChangeEvents
            None = 0
            Printable = 1
        End Enum

        ''' <summary>
        ''' Win32 desired-access bits.
        ''' </summary>
        <Flags()>
        Public Enum AccessFlags
            ''' <summary>
            ''' Access bits combine, e.g. GENERIC_READ Or GENERIC_WRITE gives &amp;HC0000000;
            ''' GENERIC_READ is negative as an Integer for the same reason as USN_REASON_CLOSE.
            ''' </summary>
            None = 0
            FILE_READ_ATTRIBUTES = &H80
            SYNCHRONIZE = &H100000
            GENERIC_ALL = &H10000000
            GENERIC_EXECUTE = &H20000000
            GENERIC_WRITE = &H40000000
            GENERIC_READ = &H80000000
        End Enum

        <Flags()>
        Public Enum ShareFlags
            None = 0
            ''' <summary>
            ''' FILE_SHARE_READ Or FILE_SHARE_WRITE gives 3, letting other opens read and write.
            ''' </summary>
            FILE_SHARE_READ = &H1
            FILE_SHARE_WRITE = &H2
            FILE_SHARE_DELETE = &H4
        End Enum

        ''' <summary>
        ''' Win32 creation dispositions.
        ''' </summary>
        Public Enum CreationFlags
            ''' <summary>
            ''' Not Flags: these are alternatives, and ORing them gives another member, e.g.
            ''' CREATE_NEW Or CREATE_ALWAYS is 3, OPEN_EXISTING.
            ''' </summary>
            None = 0
            CREATE_NEW = 1
            CREATE_ALWAYS = 2
            OPEN_EXISTING = 3
            OPEN_ALWAYS = 4
            TRUNCATE_EXISTING = 5
        End Enum
    End Class
End Namespace
