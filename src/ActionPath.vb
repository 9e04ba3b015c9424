' Holds one path's action request and its result, and round-trips it through DataContract
' serialization using explicit member order. Properties without DataMember are dropped by
' serialization, so MergeUnSerializedMembers copies them back from another instance. Some setters
' normalize what they store: ComServerName refreshes its uppercase companion, VolumeKey is
' uppercased and USNDate loses its DateTimeKind. ToString renders a multi-line log block with
' nested objects indented four more spaces, and Clone copies the object while giving the copy its
' own nested objects.
Imports System.Runtime.Serialization
Imports MELRADEXStdEnumLib

''' <summary>
''' Only members marked DataMember are serialized, in their Order; DestinationTypeFlag, ResultEx,
''' FileHistFlags, ComServerNameUpper, VolumeKey, USN, USNDate and FileHistoryRow are not.
''' </summary>
<DataContract()> _
Public Class ActionPath

   ''' <summary>
   ''' Each value is a single bit, so values combine with Or, and Flags.ToString prints the set
   ''' names separated by commas, e.g. &amp;H3 prints "CanSetCompression, UseGetFindData".
   ''' </summary>
   <Flags()> _
   Public Enum ActionPathFlags
      None = &H0
      CanSetCompression = &H1
      UseGetFindData = &H2
      WriteSecurity = &H4
      WriteSecurityAfter = &H8
      ParentFolderExists = &H10
      IsArchivePath = &H20
      DeleteContents = &H40
      CopyEvenIfStreams = &H80
      ArchiveVersionSet = &H100
      SqlVerifyBackupFile = &H200
      SqlLeaveDbStateUnrecovered = &H400
      SqlRestoreRelocateAllFiles = &H800
      SqlRestoreToRelocatonFiles = &H1000
      UsesChangeJournal = &H2000
      NoSymbolicLinkCheck = &H4000
      SqlRestoreInStandby = &H8000
      SqlCloseExistingConnections = &H10000
      ArchiveAttrFileCreated = &H20000
      ParentIdInPath = &H40000
      TraceSecurity = &H80000
   End Enum

   ''' <summary>
   ''' Single-bit values with gaps in the sequence; FileHistFlags uses this type and is not
   ''' serialized, so it survives only through Clone or MergeUnSerializedMembers.
   ''' </summary>
   <Flags()> _
   Public Enum FileHistoryFlags
      None = &H0
      HistError = &H1
      MultiChanges = &H2
      DiffSizes = &H4
      Invalidated = &H8
      CantMove = &H10
      NoSource = &H20
      NoAccess = &H40
      UnknownSource = &H80
      SecurSourceDefaulted = &H100
      CopyPer = &H40000
      CopyAudit = &H80000
      CopyOwner = &H100000
      Rename = &H200000
      CopySecurity = &H400000
      SizeFiltered = &H800000
      No1stFolder = &H1000000
      NoFolder = &H2000000
      NoFile = &H4000000
      Skip = &H10000000
      ParentAction = &H20000000
      ResolvedChange = &H40000000
   End Enum

   ''' <summary>
   ''' The values, not their order in the source, decide the bits: IsArchive is &amp;H4 although it
   ''' is declared after IsCompressed (&amp;H8).
   ''' </summary>
   <Flags()> _
   Public Enum DestinationTypeFlags
      None = &H0
      IsEFS = &H1
      IsDeltas = &H2
      IsCompressed = &H8
      IsArchive = &H4
      IsSlow = &H10
   End Enum

   ''' <summary>
   ''' A plain enum, not flags; NoAction is 0, which the ActionResult &lt;&gt; 0 test in ToString
   ''' relies on.
   ''' </summary>
   Public Enum ActionResults
      NoAction
      Busy
      Success
      NeedsRetry
      NeedsOpenRetry
      PathLost
      Failure
      PathOffline
      ReevaluateRule
   End Enum

   Private _ComServerName As String
   ''' <summary>
   ''' Starts as "" so the getter returns an empty string rather than Nothing on a constructed
   ''' instance.
   ''' </summary>
   Private _VolumeKey As String = ""
   Private _USNDate As Date
   ''' <summary>
   ''' Typed as Object; Clone clears it, and MergeUnSerializedMembers fills it only when it is empty
   ''' here.
   ''' </summary>
   Private _FileHistoryRow As Object

   <DataMember(Order:=1)> Public Property IdxPath As Integer
   <DataMember(Order:=2)> Public Property ActionResult As ActionResults
   <DataMember(Order:=3)> Public Property ArchiveVersion As Integer
   <DataMember(Order:=4)> Public Property ArchiveVersionPrior As Integer
   <DataMember(Order:=5)> Public Property IsSourcePath As Boolean
   <DataMember(Order:=6)> Public Property IsFTP As Boolean
   ''' <summary>
   ''' Not serialized, so a deserialized copy holds None until MergeUnSerializedMembers copies it
   ''' back.
   ''' </summary>
   Public Property DestinationTypeFlag As DestinationTypeFlags
   ''' <summary>
   ''' Not serialized and not copied by MergeUnSerializedMembers, so after a round trip only
   ''' ResultExData carries over.
   ''' </summary>
   Public Property ResultEx As MELRADEXStdBaseLib.MELRADEXException
   <DataMember(Order:=7)> Public Property ResultExData As MELRADEXExceptionData
   <DataMember(Order:=8)> Public Property ComServiceAccessName As String
   <DataMember(Order:=9)> Public Property ServerName As String
   <DataMember(Order:=10)> Public Property RootPath As String
   <DataMember(Order:=11)> Public Property FileName As String
   <DataMember(Order:=12)> Public Property ArchAttrFileName As String
   <DataMember(Order:=13)> Public Property NewFileName As String
   <DataMember(Order:=14)> Public Property Flags As ActionPathFlags
   Public Property FileHistFlags As FileHistoryFlags
   <DataMember(Order:=15)> Public Property OpenFlags As MELRADEXFileRequest.MELRADEX_File_Request_Flags
   <DataMember(Order:=16)> Public Property SuperOpenParams As MELRADEXFileRequest2
   <DataMember(Order:=17)> Public Property BytesDeleted As Long
   <DataMember(Order:=18)> Public Property AgentTimeDiff As TimeSpan
   <DataMember(Order:=19)> Public Property FtpProperties As MELRADEXFtpProperties
   ''' <summary>
   ''' DataContractSerializer does not run initializers, so this default applies only to constructed
   ''' instances.
   ''' </summary>
   <DataMember(Order:=20)> Public Property FileIOGuid As Guid = Guid.Empty
   <DataMember(Order:=21)> Public Property RequiredPrivileges As MELRADEXEnums.TokenPrivileges
   <DataMember(Order:=22)> Public Property AgentReg1 As String
   <DataMember(Order:=23)> Public Property AgentReg2 As String
   <DataMember(Order:=24)> Public Property PathUserId As String
   <DataMember(Order:=25)> Public Property PathPassword As String
   <DataMember(Order:=26)> Public Property FileRecoverySize As Long
   <DataMember(Order:=27)> Public Property FileRecoveryLastWriteTime As Date
   <DataMember(Order:=28)> Public Property CopyStats As CopyStats
   <DataMember(Order:=29)> Public Property IsSQLDb As Boolean
   <DataMember(Order:=30)> Public Property SQLBackupFileType As Integer
   <DataMember(Order:=31)> Public Property SQLAuthType As Integer
   <DataMember(Order:=32)> Public Property SQLSeedFileName As String
   <DataMember(Order:=33)> Public Property SQLRelocationFiles As SqlFileItem()
   ''' <summary>
   ''' The setter keeps ComServerNameUpper in step, e.g. "srv01" also sets "SRV01", and Nothing
   ''' clears both. Deserialization sets this property through its setter, so the uppercase copy is
   ''' rebuilt even though it is not serialized itself.
   ''' </summary>
   <DataMember(Order:=34)> Public Property ComServerName As String
      Get
         Return _ComServerName
      End Get
      Set(value As String)
         _ComServerName = value
         If _ComServerName IsNot Nothing Then
            ComServerNameUpper = _ComServerName.ToUpperInvariant
         Else
            ComServerNameUpper = Nothing
         End If
      End Set
   End Property
   <DataMember(Order:=35)> Public Property FileId As Long
   <DataMember(Order:=36)> Public Property InstanceId As Long
   <DataMember(Order:=37)> Public Property VolumeId As Long
   <DataMember(Order:=38)> Public Property ParentFolderId As Long
   <DataMember(Order:=39)> Public Property RootIndex As Integer
   <DataMember(Order:=40)> Public Property AgentVersion As Integer
   <DataMember(Order:=41)> Public Property BackupFolder As String
   <DataMember(Order:=42)> Public Property StorageType As Integer
   <DataMember(Order:=43)> Public Property AltRootPath As String
   <DataMember(Order:=44)> Public Property MaxDiskBusyForVolume As Single
   <DataMember(Order:=45)> Public Property ArchiveAttrVersionNum As Integer
   <DataMember(Order:=46)> Public Property AmazonRegionName As String
   <DataMember(Order:=47)> Public Property FRN As FRN
   <DataMember(Order:=48)> Public Property DestLimitBytesPerMS As Single
   ''' <summary>
   ''' Written by the ComServerName setter; assigning it directly can leave the two out of step.
   ''' </summary>
   Public Property ComServerNameUpper As String
   Public Property VolumeKey As String
      Get
         Return _VolumeKey
      End Get
      Set(value As String)
         ' The value must not be Nothing, since ToUpperInvariant is called on it; keys are stored
         ' uppercase so comparisons need no case folding.
         _VolumeKey = value.ToUpperInvariant
      End Set
   End Property
   Public Property USN As Long
   Public Property USNDate As Date
      Get
         Return _USNDate
      End Get
      Set(value As Date)
         ' SpecifyKind keeps the ticks but drops any Utc or Local tag, so later formatting and
         ' comparisons do no time zone conversion.
         _USNDate = Date.SpecifyKind(value, DateTimeKind.Unspecified)
      End Set
   End Property
   Public Property FileHistoryRow As Object
      Get
         Return _FileHistoryRow
      End Get
      Set(value As Object)
         _FileHistoryRow = value
      End Set
   End Property
   ' NOTE::  Need to add new actionPath members to the Clone and Merge function as required....

   Public Sub New()
      ' Goes through the USNDate setter. DataContractSerializer skips constructors, so a
      ' deserialized instance has USNDate at the Date default and _VolumeKey as Nothing until
      ' MergeUnSerializedMembers runs.
      USNDate = MELRADEXStdBaseLib.MELRADEXBase.DBDateZero
   End Sub

   Public Overloads Overrides Function ToString() As String
      ' Delegates with no indent and DetailLevel None.
      Return ToString(0)
   End Function

   ''' <summary>
   ''' The first line starts with Indent spaces and each following line adds four more. Nested
   ''' objects get Indent + 4, and DetailLevel is passed only to SuperOpenParams.
   ''' </summary>
   Public Overloads Function ToString(Indent As Integer, Optional DetailLevel As MELRADEXEnums.LogDetailLevels = MELRADEXEnums.LogDetailLevels.None) As String
      Dim IndentString As String
      Dim sb As New System.Text.StringBuilder(1024)
      Dim arry As IEnumerable(Of Byte)

      IndentString = ""
      If Indent > 0 Then
         IndentString = New String(" "c, Indent)
      End If

      With sb
         .Append(IndentString & "ActionPath ")
         .AppendFormat("ActionResult={0}", ActionResult.ToString)
         .AppendFormat(", RootIndex={0:n0}", RootIndex)
         .AppendFormat(", IdxPath={0:n0}", IdxPath)
         .AppendFormat(", BytesDeleted={0:n0}", BytesDeleted)
         .AppendFormat(", AgentTimeDiff={0}", AgentTimeDiff)
         .Append(System.Environment.NewLine)
         .Append(IndentString)
         .AppendFormat("    IsSourcePath={0}", IsSourcePath)
         .AppendFormat(", ServerName={0}", ServerName)
         .AppendFormat(", RootPath={0}", RootPath)
         .AppendFormat(", FileName={0}", FileName)
         .Append(System.Environment.NewLine)
         .Append(IndentString)
         .AppendFormat("    BackupFolder={0}", BackupFolder)
         .AppendFormat(", AltRootPath={0}", AltRootPath)
         ' Serialized size is computed only when tracing is switched on, since it means
         ' serializing the whole object.
         If SharedHelper.TraceSerializedSizes Then
            .AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(Of ActionPath)(Me))
         End If
         .Append(System.Environment.NewLine)
         .Append(IndentString)
         .AppendFormat("    VolumeId={0:n0}", VolumeId)
         .AppendFormat(", FileId={0:n0}", FileId)
         .AppendFormat(", InstanceId={0:n0}", InstanceId)
         .AppendFormat(", ParentFolderId={0:n0}", ParentFolderId)
         .AppendFormat(", MaxDiskBusyForVolume={0:n0}", MaxDiskBusyForVolume)
         .AppendFormat(", DestLimitBytesPerMS={0:n0}", DestLimitBytesPerMS)
         .Append(System.Environment.NewLine)
         .Append(IndentString)
         .AppendFormat("    ComServerName={0}", ComServerName)
         .AppendFormat(", ComServiceAccessName={0}", ComServiceAccessName)
         ' Doing it this way handles running of older service on larger arrays....
         arry = BitConverter.GetBytes(AgentVersion).Reverse
         If arry.Count = 4 Then
            .AppendFormat(", AgentVersion={0}.{1}.{2}.{3}", arry(0), arry(1), arry(2), arry(3))
         End If
         .Append(System.Environment.NewLine)
         .Append(IndentString)
         .AppendFormat("    FileIOGuid={0}", FileIOGuid.ToString)
         .AppendFormat(", ArchiveVersion={0}", ArchiveVersion)
         .AppendFormat(", ArchiveVersionPrior={0}", ArchiveVersionPrior)
         .AppendFormat(", ArchiveAttrVersionNum={0}", ArchiveAttrVersionNum)
         .AppendFormat(", IsFTP={0}", IsFTP)

         .Append(System.Environment.NewLine)
         .Append(IndentString)
         .AppendFormat("    DestinationTypeFlag={0}", DestinationTypeFlag.ToString)
         .AppendFormat(", Flags={0}", Flags.ToString)
         .AppendFormat(", OpenFlags={0}", OpenFlags.ToString)
         .AppendFormat(", FileHistFlags={0}", FileHistFlags.ToString)

         .AppendFormat(System.Environment.NewLine)
         .Append(IndentString)
         .AppendFormat("    IsSQLDb={0}, SQLBackupFileType={1}, SQLAuthType={2}, SQLSeedFileName={3}", IsSQLDb, SQLBackupFileType, SQLAuthType, SQLSeedFileName)

         .Append(System.Environment.NewLine)
         .Append(IndentString)
         .AppendFormat("    RequiredPrivileges={0}, AgentReg1=", RequiredPrivileges.ToString)
         ' Len returns 0 for Nothing, so unset values print nothing. Only the first two characters
         ' are shown, e.g. "abcdef" prints "ab...", and values of two characters or fewer print
         ' nothing.
         If Len(AgentReg1) > 2 Then .AppendFormat("{0}...", AgentReg1.Substring(0, 2))
         .Append(", AgentReg2=")
         If Len(AgentReg2) > 2 Then .AppendFormat("{0}...", AgentReg2.Substring(0, 2))
         .Append(", PathUserId=")
         If Len(PathUserId) > 2 Then .AppendFormat("{0}...", PathUserId.Substring(0, 2))
         .Append(", PathP=")
         ' The password itself is never written; "***" only shows that one is present.
         If Len(PathPassword) > 0 Then .Append("***")
         ' The cast lets the enum's name print, and a number with no matching name prints as the
         ' number.
         .AppendFormat(", StorageType={0}", CType(StorageType, MFTEnums.StorageTypes))
         .AppendFormat(", AmazonRegionName={0}", AmazonRegionName)

         .Append(System.Environment.NewLine)
         .Append(IndentString)
         .AppendFormat("    FileRecoverySize={0:n0}", FileRecoverySize)
         .AppendFormat(", FileRecoveryLastWriteTime={0:yyyy-MM-dd HH:mm:ss}", FileRecoveryLastWriteTime)

         If FileHistoryRow Is Nothing Then
            .Append(", FileHistoryRow=(Nothing)")
         Else
            .Append(", FileHistoryRow=(Present)")
         End If

         If Len(NewFileName) > 0 OrElse Len(ArchAttrFileName) > 0 Then
            .Append(System.Environment.NewLine)
            .Append(IndentString)
            .AppendFormat("    NewFileName={0}", NewFileName)
            .AppendFormat(", ArchAttrFileName={0}", ArchAttrFileName)
         End If
         ' The change journal line appears only when USN is nonzero or either half of FRN is
         ' nonzero.
         If USN <> 0 OrElse (FRN.FRN1 <> 0 OrElse FRN.FRN2 <> 0) Then
            .Append(System.Environment.NewLine)
            .Append(IndentString)
            .AppendFormat("    VolumeKey={0}", VolumeKey)
            .AppendFormat(", USN=0x{0:x}", USN)
            .AppendFormat(", USNDate={0:yyyy-MM-dd HH:mm:ss}", USNDate)
            .AppendFormat(", {0}", FRN.ToString)
         End If
         If CopyStats IsNot Nothing Then
            .Append(System.Environment.NewLine)
            .Append(System.Environment.NewLine)
            .Append(CopyStats.ToString(Indent + 4))
         End If
         If FtpProperties IsNot Nothing Then
            .Append(System.Environment.NewLine) : .Append(System.Environment.NewLine)
            .Append(FtpProperties.ToString(Indent + 4))
         End If
         ' Open parameters are shown only for a path that has a result other than NoAction, or for
         ' the source path.
         If ActionResult <> 0 OrElse IsSourcePath Then
            If SuperOpenParams IsNot Nothing Then
               .Append(System.Environment.NewLine) : .Append(System.Environment.NewLine)
               .Append(SuperOpenParams.ToString(Indent + 4, DetailLevel))
            End If
         End If
         If ResultEx IsNot Nothing Then
            .Append(System.Environment.NewLine) : .Append(System.Environment.NewLine)
            .Append(ResultEx.ToString(Indent + 4))
         End If
         If ResultExData IsNot Nothing Then
            .Append(System.Environment.NewLine) : .Append(System.Environment.NewLine)
            .Append(ResultExData.ToString(Indent + 4))
         End If
         ' Each relocation file gets its own line, and those lines carry no IndentString prefix.
         If SQLRelocationFiles IsNot Nothing Then
            .Append(System.Environment.NewLine)
            .Append(IndentString)
            For Each RF As SqlFileItem In SQLRelocationFiles
               .Append(System.Environment.NewLine)
               .AppendFormat("RelocationFile: {0}", RF.ToString)
            Next
         End If

      End With
      Return sb.ToString
   End Function

   ''' <summary>
   ''' The copy shares no nested object with the original: each non-Nothing reference member is
   ''' replaced by its own Clone, and FileHistoryRow is dropped.
   ''' </summary>
   Public Function Clone() As ActionPath
      Dim NewItem As ActionPath

      ' MemberwiseClone copies the backing fields directly, so no setter runs; ComServerNameUpper
      ' and the normalized VolumeKey and USNDate come across as stored.
      NewItem = CType(MemberwiseClone(), ActionPath)
      ' The clone never shares the history row; a caller must supply one or pull it in with
      ' MergeUnSerializedMembers.
      NewItem.FileHistoryRow = Nothing
      If ResultEx IsNot Nothing Then NewItem.ResultEx = ResultEx.Clone
      If ResultExData IsNot Nothing Then NewItem.ResultExData = ResultExData.Clone
      If SuperOpenParams IsNot Nothing Then NewItem.SuperOpenParams = SuperOpenParams.Clone
      If FtpProperties IsNot Nothing Then NewItem.FtpProperties = FtpProperties.Clone
      If CopyStats IsNot Nothing Then NewItem.CopyStats = CopyStats.Clone
      If SQLRelocationFiles IsNot Nothing Then
         ' The new array has the same length, and each element is cloned in turn, so every element
         ' must be non-Nothing.
         ReDim NewItem.SQLRelocationFiles(SQLRelocationFiles.Length - 1)
         For Idx As Integer = 0 To SQLRelocationFiles.Length - 1
            NewItem.SQLRelocationFiles(Idx) = SQLRelocationFiles(Idx).Clone
         Next
      End If

      Return NewItem
   End Function

   ''' <summary>
   ''' Copies from SourceActnPath the members serialization drops, plus RootIndex, which is
   ''' serialized but is overwritten here as well. ResultEx and ComServerNameUpper are not copied.
   ''' </summary>
   Public Sub MergeUnSerializedMembers(ByVal SourceActnPath As ActionPath)
      DestinationTypeFlag = SourceActnPath.DestinationTypeFlag
      FileHistFlags = SourceActnPath.FileHistFlags
      RootIndex = SourceActnPath.RootIndex
      ' Writes the field directly, so the source's key, already uppercase if it came through the
      ' setter, is copied even when it is Nothing, which the setter would reject.
      _VolumeKey = SourceActnPath.VolumeKey
      USN = SourceActnPath.USN
      ' Goes through the setter, so the kind is reset to Unspecified again.
      USNDate = SourceActnPath.USNDate
      FRN = SourceActnPath.FRN

      ' An existing row here is kept, and the source's row is used only to fill a gap.
      If FileHistoryRow Is Nothing Then FileHistoryRow = SourceActnPath.FileHistoryRow
   End Sub

End Class
