Imports System.IO
Imports System.Runtime.Serialization

''' <summary>
''' Builds a copy request from the command line, sends it through DataContractSerializer and a
''' status package through protobuf-net, and prints what was received.
''' </summary>
Module Program
    ''' <summary>
    ''' Expects SourceRoot, DestinationRoot, Subfolder and FileName in that order; returns 1 with a
    ''' usage line when fewer than four arguments are given, else 0 after both round trips.
    ''' </summary>
    Function Main(ByVal Args As String()) As Integer
        If Args.Length < 4 Then
            Console.WriteLine("Usage: mono ZendaTec.Example.exe SourceRoot DestinationRoot Subfolder FileName")
            Return 1
        End If

        ' The lines below index ActionPaths(0) and (1), so they rely on the constructor argument 2
        ' leaving two entries in it; only the first is marked as the source.
        Dim Request As New FileTaskRequest(2) With {.RequestId = Guid.NewGuid, .FileAction = FileTaskRequest.ActionRequests.Copy, .Subfolder = Args(2)}
        Request.ActionPaths(0).RootPath = Args(0)
        Request.ActionPaths(0).IsSourcePath = True
        Request.ActionPaths(1).RootPath = Args(1)
        Request.PrimaryFileName = Args(3)

        Dim Serializer As New DataContractSerializer(GetType(FileTaskRequest))
        Dim Received As FileTaskRequest
        Using Stream As New MemoryStream
            Serializer.WriteObject(Stream, Request)
            ' WriteObject leaves the stream at its end; without rewinding, ReadObject would find
            ' no data to read.
            Stream.Position = 0
            Received = DirectCast(Serializer.ReadObject(Stream), FileTaskRequest)
        End Using
        Console.WriteLine(Received.ToString)
        For PathIndex As Integer = 0 To Received.ActionPaths.Length - 1
            ' Received is the deserialized copy, so these lines show what survived the
            ' DataContract round trip, one line per action path through the class's default
            ' indexer.
            Console.WriteLine("FullPath({0})={1}", PathIndex, Received(PathIndex))
        Next

        Dim Action As New FileActionStatus With {.FileAction = Received.FileAction, .RequestId = Received.RequestId, .SourceRoot = Args(0),
                                                 .DestRoots = {Args(1)}, .SubFolder = Args(2), .FileName = Args(3)}
        Dim Package As New StatusPackage With {.RequestId = Received.RequestId, .PublisherMachine = Environment.MachineName, .ScanSubFolder = Args(2),
                                               .StatusChange = PublisherInfo.StatusChangeFlags.Basic Or PublisherInfo.StatusChangeFlags.FileActionStatuses,
                                               .FileActionStatuses = {Action}}
        Dim Envelope As New MELRADEXSerialized With {.ObjectType = MELRADEXSerialized.ObjectTypes.StatusPackages, .Method = MELRADEXSerialized.Methods.CallbackStatusPackages}
        ' The one package is wrapped in a StatusPackages, the type that ObjectType names above and
        ' that Deserialize(Of StatusPackages) reads back below.
        Envelope.SerializeObjectWithProtoBuf(New StatusPackages With {.Packages = {Package}})
        Console.WriteLine()
        Console.WriteLine(Envelope.Deserialize(Of StatusPackages)().Packages(0).StatusPackageSummary)
        Return 0
    End Function
End Module
