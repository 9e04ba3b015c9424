Imports Xunit
Imports Actions = ZendaTec.FileTaskRequest.ActionRequests
Imports RF = ZendaTec.FileTaskRequest.RequestFlags

''' <summary>
''' Checks parsing of job start and stop prompts, and the rules a file task request applies to its
''' primary file name and full paths. Also checks which actions count as copies, how action types
''' display, and how monitor rule flags and root keys read back.
''' </summary>
Public Class JobPromptTests
    <Fact>
    Public Sub ParsesBothPromptsInAnyOrder()
        Dim Status As New JobStatus
        ' Prompt lines may come in any order, and other lines are ignored. Text is trimmed and
        ' ends in a period and a space, as "Insert disk " becomes "Insert disk. " and "Done."
        ' becomes "Done. ".
        Status.ParseStartStopMessages("Nightly copy" & Environment.NewLine & "StopPrompt: Done." & Environment.NewLine & "StartPrompt:  Insert disk ")
        Assert.Equal("Insert disk. ", Status.PromptForStartMessage)
        Assert.Equal("Done. ", Status.PromptForStopMessage)
        Assert.Contains("PromptForStartMessage=Insert disk. ", Status.ToString)

        ' Keys are case-sensitive, so "startprompt" is ignored, and an empty StopPrompt sets
        ' nothing. Each parse, including one of Nothing, clears the values from the previous call.
        Status.ParseStartStopMessages("startprompt: lower case" & Environment.NewLine & "StopPrompt:")
        Assert.Null(Status.PromptForStartMessage)
        Assert.Null(Status.PromptForStopMessage)
        Status.ParseStartStopMessages("StartPrompt: Go")
        Status.ParseStartStopMessages(Nothing)
        Assert.Null(Status.PromptForStartMessage)
    End Sub
End Class

Public Class FileTaskRuleTests
    <Fact>
    Public Sub PrimaryFileNameSetsFolderScanAndEveryPathName()
        ' Flags set up front show that changing the folder-scan state leaves the other bits alone.
        Dim Request As New FileTaskRequest(2) With {.Flags = RF.CompareBytes Or RF.ScanReason_Requested Or RF.ForArchiveThin}
        ' A wildcard or "." makes the request a folder scan and a plain name clears it; the name
        ' is also written to every action path.
        Request.PrimaryFileName = "log*"
        Assert.True(Request.IsFolderScan)
        Assert.Equal({"log*", "log*"}, Request.ActionPaths.Select(Function(P) P.FileName))
        Request.PrimaryFileName = "a.txt"
        Assert.False(Request.IsFolderScan)
        Assert.Equal(RF.CompareBytes Or RF.ScanReason_Requested Or RF.ForArchiveThin, Request.Flags)
        Request.PrimaryFileName = "."
        Assert.True(Request.IsFolderScan)

        ' IsFolderScan survives a data-contract round trip together with the name.
        Dim Received As FileTaskRequest = ViaDataContract(Request)
        Assert.True(Received.IsFolderScan)
        Assert.Equal(".", Received.PrimaryFileName)
    End Sub

    <Fact>
    Public Sub FullPathJoinsRootSubfolderAndName()
        ' Three paths, so index 2 exists but is set to Nothing and index 3 is out of range.
        Dim Request As New FileTaskRequest(3) With {.Subfolder = "Docs\"}
        Request.ActionPaths(0).RootPath = "C:\Data\"
        Request.ActionPaths(1).RootPath = ""
        Request.PrimaryFileName = "a.txt"
        Request.ActionPaths(0).FileName = "own.txt"
        Request.ActionPaths(1).FileName = "b.txt"
        Request.ActionPaths(2) = Nothing
        ' Without ForPath, index 0 uses PrimaryFileName while index 1 uses its own path name;
        ' ForPath makes index 0 use its path name too. An empty root leaves just subfolder and
        ' name.
        Assert.Equal("C:\Data\Docs\a.txt", Request(0))
        Assert.Equal("C:\Data\Docs\own.txt", Request.FullPath(0, ForPath:=True))
        Assert.Equal("Docs\b.txt", Request(1))
        ' A Nothing path gets a bracketed placeholder for the root, and with ForPath for the name
        ' as well.
        Assert.Equal("[Unknown Root Idx 2]Docs\a.txt", Request(2))
        Assert.Equal("[Unknown Root Idx 2]Docs\[PathIndex Invalid]", Request(2, True))
        ' An index past the array throws instead of producing a placeholder.
        Assert.Throws(Of IndexOutOfRangeException)(Function() Request(3))
    End Sub

    <Fact>
    Public Sub CopyActionsIncludeForwardedCopies()
        For Each Action In {Actions.Copy, Actions.Move, Actions.Compare, Actions.StartDeltaCopy, Actions.SQLBackupDb, Actions.SQLRestoreDb}
            Assert.True(New FileTaskRequest With {.FileAction = Action}.IsCopyAction)
        Next
        Assert.False(New FileTaskRequest With {.FileAction = Actions.Delete}.IsCopyAction)
        ' A forward counts as a copy through ForwardedFileAction, but a forwarded StartDeltaCopy
        ' does not. Clone resets the forwarded action, so the copy no longer counts.
        Assert.True(New FileTaskRequest With {.FileAction = Actions.ForwardRequest, .ForwardedFileAction = Actions.Move}.IsCopyAction)
        Assert.False(New FileTaskRequest With {.FileAction = Actions.ForwardRequest, .ForwardedFileAction = Actions.StartDeltaCopy}.IsCopyAction)
        Assert.False(New FileTaskRequest With {.FileAction = Actions.ForwardRequest, .ForwardedFileAction = Actions.Move}.Clone().IsCopyAction)
    End Sub

    <Fact>
    Public Sub ActionDisplayAndRuleFlagsReadTheirBits()
        Dim Display = Function(Action As Actions, Flags As FileActionStatus.FileActionFlags) New FileActionStatus With {.FileAction = Action, .Flags = Flags}.FileActionTypeDisplay
        ' For SQLBackupDb, the SQLRestore flag wins over both SQLVerifyBackup and SQLBackupDb;
        ' with neither set, the enum name itself is shown.
        Assert.Equal("Restore SQL Database", Display(Actions.SQLBackupDb, FileActionStatus.FileActionFlags.SQLRestore Or FileActionStatus.FileActionFlags.SQLVerifyBackup))
        Assert.Equal("Backup SQL Database", Display(Actions.SQLBackupDb, FileActionStatus.FileActionFlags.SQLBackupDb Or FileActionStatus.FileActionFlags.SQLRestore))
        Assert.Equal("SQLBackupDb", Display(Actions.SQLBackupDb, FileActionStatus.FileActionFlags.IsFolder))
        ' IsFolder turns copy, delete and archive into folder wording, while other actions fall
        ' back to their enum name.
        Assert.Equal("Add Folder", Display(Actions.Copy, FileActionStatus.FileActionFlags.IsFolder))
        Assert.Equal("Copy", Display(Actions.Copy, FileActionStatus.FileActionFlags.None))
        Assert.Equal("Delete Folder", Display(Actions.Delete, FileActionStatus.FileActionFlags.IsFolder))
        Assert.Equal("Archive Folder", Display(Actions.ArchiveAdd, FileActionStatus.FileActionFlags.IsFolder))
        Assert.Equal("JournalEvent", Display(Actions.JournalEvent, FileActionStatus.FileActionFlags.None))

        Dim Rule As New MonitorRule With {.Flags = MonitorRule.MonitorRule_Flags.ProcessSubfolders Or MonitorRule.MonitorRule_Flags.Skip}
        Assert.True(Rule.ProcessSubfolders)
        Assert.False(Rule.ReturnPermissionChanges)
        Assert.True(Rule.Skip)
        Rule.Flags = MonitorRule.MonitorRule_Flags.ReturnPermissionChanges Or MonitorRule.MonitorRule_Flags.ProcessOpenFiles
        ' Each rule property reads one bit of Flags, so replacing Flags flips all three.
        Assert.Equal({False, True, False}, {Rule.ProcessSubfolders, Rule.ReturnPermissionChanges, Rule.Skip})
        Rule.IncludeIOAttr = IO.FileAttributes.Hidden Or IO.FileAttributes.Archive
        ' IncludeIOAttr is stored as the matching Windows attribute bits and read back through
        ' IncludeAttr.
        Assert.Equal(MELRADEXStdEnumLib.WinAPIs.FileAttributes.Hidden Or MELRADEXStdEnumLib.WinAPIs.FileAttributes.Archive, Rule.IncludeAttr)

        Dim Key As New Guid("0a0b0c0d-0000-0000-0000-000000000001")
        ' RootKey joins the job key, relation id and root index with "|".
        Assert.Equal(Key.ToString & "|3|0", New RequestMonitor With {.JobKey = Key, .RelationId = 3, .RootIndex = 0}.RootKey)
    End Sub
End Class
