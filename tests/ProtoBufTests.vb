Imports MELRADEXCommonLib4 = ZendaTec.MELRADEXCommonLib4
Imports Xunit

''' <summary>
''' Round-trips status packages and file task requests through protobuf, either directly or wrapped
''' in a serialized envelope that itself crosses a data-contract hop, and checks nested values on
''' the far side. The last test turns on a shared static switch that makes ToString append each
''' object's serialized size, and restores it in Finally.
''' </summary>
Public Class ProtoBufTests
    <Fact>
    Public Sub StatusPackagesTravelInMELRADEXSerialized()
        Dim Sent As New StatusPackages With {.Packages = {NewPackage(), NewPackage()}, .ComServiceId = Guid.NewGuid}
        Dim Envelope As New MELRADEXSerialized With {.ObjectType = MELRADEXSerialized.ObjectTypes.StatusPackages, .Method = MELRADEXSerialized.Methods.CallbackStatusPackages}
        Envelope.SerializeObjectWithProtoBuf(Sent)
        ' ClassSize equals the serialized payload length plus a fixed 20.
        Assert.Equal(20 + Envelope.SerializedData.Length, Envelope.ClassSize)

        ' The envelope crosses a data-contract hop while its payload stays protobuf bytes, which
        ' Deserialize(Of T) unpacks afterwards.
        Dim Received As MELRADEXSerialized = ViaDataContract(Envelope)
        Assert.Equal(MELRADEXSerialized.Methods.CallbackStatusPackages, Received.Method)
        Dim Got As StatusPackages = Received.Deserialize(Of StatusPackages)()
        Assert.Equal(Sent.ComServiceId, Got.ComServiceId)
        Assert.Equal(2, Got.Packages.Length)
        With Got.Packages(1)
            Assert.Equal("HOST1", .PublisherMachine)
            Assert.Equal({"u2", "u3"}, .LockStatuses(0).BlockedUsers)
            Assert.Equal("b.txt", .FileActionStatuses(1).FileName)
            Assert.Equal("two", .ObjectChangeList(1).JobName)
            Assert.Equal({"PC-01", "PC-02"}, .ClientMachines)
            Assert.Equal(3, .JobStatistics.FilesAdded)
            Assert.Equal("Top", .JobStatus.ParentFolderNames(0))
            Assert.Equal(Sent.Packages(1).StatusChange, .StatusChange)
            Assert.Equal(New Date(2025, 3, 4, 5, 6, 7), .LockStatuses(0).LockStartTime)
        End With
    End Sub

    <Fact>
    Public Sub FileTaskRequestTravelsByProtoBufWithItsParts()
        Dim Sent As FileTaskRequest = NewRequest()
        Dim Got As FileTaskRequest = ViaProtoBuf(Sent)
        ' The checks reach nested paths, FRNs, exception data, FTP properties and byte arrays, so
        ' every part must belong to the proto contract.
        Assert.Equal(2, Got.ActionPaths.Length)
        Assert.Equal("D:\Copy\", Got.ActionPaths(1).RootPath)
        Assert.Equal(New FRN With {.FRN1 = 7, .FRN2 = 9}, Got.ActionPaths(1).FRN)
        Assert.Equal("denied", Got.ActionPaths(0).ResultExData.Message)
        Assert.Equal("ftp.local", Got.ActionPaths(0).FtpProperties.HostName)
        Assert.Equal(New Byte() {1, 2, 3}, Got.ActionPaths(0).SuperOpenParams.SecurityDescriptor)
        Assert.Equal("HOST1", Got.ComServerNameUpper)
        Assert.Equal("a.txt", Got.PrimaryFileName)
        Assert.Equal(Sent.WhenToProcess, Got.WhenToProcess)
        Assert.Equal("b.txt", Got.FindData.FindDataMembers(1).FileName)
        Assert.Equal("C:\Data\Docs\*", Got.FindData.SearchPath.FullPath)
        Assert.Equal(New Byte() {1, 171}, Got.FileUtility.HashValue)
        Assert.Equal("C:\Data\", Got.PathRequest.FilePathInfo.FullPath)
        Assert.Equal(65536, Got.ServerInfo.ChunkSize)
        Assert.Equal(1000, Got.VolumeInfo.FreeSpace)
        Assert.Equal(New Byte() {9, 8, 7, 6}, Got.Buffer.Buffer)
        Assert.Equal(Sent.DeltaRequest.Needs, Got.DeltaRequest.Needs)
        Assert.Equal("in use", Got.exData.Message)
        ' Equal serialized size before and after shows the round trip neither lost nor added data.
        Assert.Equal(SharedHelper.SerializedSize(Sent), SharedHelper.SerializedSize(Got))
    End Sub

    <Fact>
    Public Sub MachineNameFollowsItsProtoContract()
        Dim Got = ViaProtoBuf(New MELRADEXCommonLib4.MachineName With {.DomainName = "corp", .ComputerName = "pc1", .IncludeDomainInDisplayName = True})
        Assert.Equal("corp", Got.DomainName)
        Assert.Equal("pc1", Got.ComputerName)
        Assert.True(Got.IncludeDomainInDisplayName)
    End Sub

    <Fact>
    Public Sub ToStringShowsSerializedSizeOnlyWhenTraced()
        Dim Request As FileTaskRequest = NewRequest()
        Dim Package As StatusPackage = NewPackage()
        Dim Locks As New LockList
        Locks.Locks.Add(NewLock("l1.txt"))
        Dim Items As Object() = {Request, Request.ActionPaths(0), Request.FindData.FindDataMembers(0), Request.ActionPaths(0).FtpProperties,
            Package, Package.DBConnectInfo, Package.JobStatus, Package.JobStatistics, Package.LockStatuses(0), Package.FileActionStatuses(0),
            Package.ObjectChangeList(0), Locks, New LogRecord, New FileVersion, New JobGroupStatus, New StatusAlert,
            New ResponseMonitorEvents, New MonitorEvent, New PublisherInfo}
        ' TraceSerializedSizes is shared static state, so it is reset in Finally; otherwise a
        ' failed assert would leave sizes in every later ToString.
        Try
            SharedHelper.TraceSerializedSizes = True
            For Each Item In Items
                Assert.Contains("SerializedSize=", Item.ToString)
            Next
            ' For a lock status the size comes last, formatted with thousands separators and
            ' followed by a newline.
            Assert.Contains(String.Format(", SerializedSize={0:n0}{1}", SharedHelper.SerializedSize(Package.LockStatuses(0)), Environment.NewLine),
                            Package.LockStatuses(0).ToString)
        Finally
            SharedHelper.TraceSerializedSizes = False
        End Try
        For Each Item In Items
            Assert.DoesNotContain("SerializedSize=", Item.ToString)
        Next
    End Sub
End Class
