Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports ProtoBuf.ServiceModel
Imports Xunit

''' <summary>
''' Checks, through WCF's ContractDescription, that the file I/O service contract loads as duplex
''' with the expected callback type. Its operation names must equal the service and callback
''' interface methods together. Each operation's ProtoBehavior attribute must show up as an applied
''' behavior, FileRequest must be one-way, and ConnectToService must declare the listed known types.
''' </summary>
Public Class ContractTests
    <Fact>
    Public Sub FileIOServiceLoadsAsDuplexContractWithItsOperations()
        Dim Contract As ContractDescription = ContractDescription.GetContract(GetType(IFileIOService))

        Assert.Equal(GetType(IFileIOCallback), Contract.CallbackContractType)
        Dim ServiceOps = GetType(IFileIOService).GetMethods().Select(Function(M) M.Name)
        Dim CallbackOps = GetType(IFileIOCallback).GetMethods().Select(Function(M) M.Name)
        ' Both name lists are sorted, so reflection order does not matter, but a duplicated name
        ' would still show as an extra entry.
        Assert.Equal(ServiceOps.Concat(CallbackOps).OrderBy(Function(N) N), Contract.Operations.Select(Function(O) O.Name).OrderBy(Function(N) N))

        For Each Op As OperationDescription In Contract.Operations
            ' Synchronous operations expose SyncMethod and task-based ones only TaskMethod, so the
            ' attribute is read from whichever exists.
            Dim Method = If(Op.SyncMethod, Op.TaskMethod)
            Dim HasProto As Boolean = Method.GetCustomAttributes(GetType(ProtoBehaviorAttribute), False).Any()
            Assert.Equal(HasProto, Op.Behaviors.Contains(GetType(ProtoBehaviorAttribute)))
        Next
        Assert.True(Contract.Operations.Find("FileIORequest").Behaviors.Contains(GetType(ProtoBehaviorAttribute)))
        Assert.True(Contract.Operations.Find("FileIORequest").IsOneWay)

        Dim Known = Contract.Operations.Find("ConnectToService").KnownTypes
        For Each T In {GetType(SqlFileItem), GetType(ShellObject), GetType(CloudObject), GetType(SPISQLServer), GetType(MELRADEXSqlDatabase), GetType(MELRADEXSqlBackupFile)}
            Assert.Contains(T, Known)
        Next
    End Sub
End Class
