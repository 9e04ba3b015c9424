Imports Xunit

''' <summary>
''' Fixes the ordering used for queued file requests, delta requests and FRNs. Requests sort by
''' QueuePriority, then WhenToProcess, then RequestOrder. The comparer and RequestKey add further
''' tie-breaks, so two otherwise equal requests still get an order.
''' </summary>
Public Class QueueOrderTests
    Private Shared Function Queued(ByVal Priority As Short, ByVal Time As Date, ByVal Order As Long) As FileTaskRequest
        Return New FileTaskRequest With {.QueuePriority = Priority, .WhenToProcess = Time, .RequestOrder = Order}
    End Function

    <Fact>
    Public Sub RequestsSortByPriorityThenTimeThenOrder()
        Dim Early As New Date(2025, 1, 1), Late As New Date(2025, 1, 2)
        ' Trace: B has the lowest priority value, 50, so it comes first. Among the priority-100
        ' requests, C has the early time; D and A share the late time, and D's order 0 beats A's
        ' 1.
        Dim A = Queued(100, Late, 1), B = Queued(50, Late, 9), C = Queued(100, Early, 5), D = Queued(100, Late, 0)
        Dim Sorted As New List(Of FileTaskRequest) From {A, B, C, D}
        Sorted.Sort()
        Assert.Equal({B, C, D, A}, Sorted)
        ' Reversing first makes the comparer start from a different arrangement and still reach
        ' the same result.
        Sorted.Reverse()
        Sorted.Sort(New FileTaskRequestComparer)
        Assert.Equal({B, C, D, A}, Sorted)

        ' A's key sorts before D's even though D has the lower RequestOrder, so RequestKey breaks
        ' that tie by something other than RequestOrder.
        Dim Keys As New SortedSet(Of FileTaskRequest.RequestKey)({A.RequestKeyValue, B.RequestKeyValue, C.RequestKeyValue, D.RequestKeyValue})
        Assert.Equal({B.RequestKeyValue, C.RequestKeyValue, A.RequestKeyValue, D.RequestKeyValue}, Keys)
    End Sub

    <Fact>
    Public Sub TiesFallToRequestOrderThenInstance()
        Dim Time As New Date(2025, 1, 1)
        Dim First = Queued(100, Time, 3), Second = Queued(100, Time, 3)
        ' CompareTo calls these two equal, but the comparer and the key both place the
        ' first-created one ahead, so a sorted set would keep both.
        Assert.Equal(0, First.CompareTo(Second))
        Assert.True(New FileTaskRequestComparer().Compare(First, Second) < 0)
        Assert.True(First.RequestKeyValue.CompareTo(Second.RequestKeyValue) < 0)

        Dim Unset As New FileTaskRequest With {.RequestOrder = 1}
        Dim Before As Date = Date.UtcNow.AddSeconds(-1)
        ' A request with no WhenToProcess is given the current UTC time, so it sorts after one
        ' with a fixed earlier time despite its lower order.
        Assert.True(Unset.CompareTo(Queued(100, Time, 2)) > 0)
        Assert.InRange(Unset.WhenToProcess, Before, Date.UtcNow.AddSeconds(1))
        Dim Key As New FileTaskRequest.RequestKey With {.QueuePriority = 100, .InstanceId = 1}
        ' At equal priority, a key left at Date.MinValue sorts ahead of one a year later.
        Assert.True(Key.CompareTo(New FileTaskRequest.RequestKey With {.QueuePriority = 100, .WhenToProcess = Date.MinValue.AddYears(1), .InstanceId = 2}) < 0)
    End Sub

    <Fact>
    Public Sub DeltaRequestsAndFRNsCompareFieldByField()
        ' Each Needs array is an 8-byte offset followed by the length 8.
        Dim Needs = Function(Offset As Long) BitConverter.GetBytes(Offset).Concat(BitConverter.GetBytes(8L)).ToArray
        Dim Deltas As New List(Of DeltaRequest) From {
            New DeltaRequest With {.SignatureLevel = 2, .ActivityCounter = 1},
            New DeltaRequest With {.SignatureLevel = 1, .ActivityCounter = 5, .NeedsCount = 1, .Needs = Needs(300)},
            New DeltaRequest With {.SignatureLevel = 1, .ActivityCounter = 5, .NeedsCount = 1, .Needs = Needs(100)},
            New DeltaRequest With {.SignatureLevel = 1, .ActivityCounter = 3}}
        Dim Sorted = Deltas.OrderBy(Function(D) D, Comparer(Of DeltaRequest).Default).ToList
        ' Trace: SignatureLevel ascends first (1 before 2), then ActivityCounter (3 before 5),
        ' then Needs content (offset 100 before 300).
        Assert.Equal({Deltas(3), Deltas(2), Deltas(1), Deltas(0)}, Sorted)
        ' Against the same level and counter with no Needs, Deltas(1) compares 0 rather than
        ' ordering ahead or behind.
        Assert.Equal(0, Deltas(1).CompareTo(New DeltaRequest With {.SignatureLevel = 1, .ActivityCounter = 5}))

        ' FRN compares FRN1 first and FRN2 only on a tie.
        Assert.True(New FRN With {.FRN1 = 1, .FRN2 = 9}.CompareTo(New FRN With {.FRN1 = 2, .FRN2 = 0}) < 0)
        Assert.True(New FRN With {.FRN1 = 1, .FRN2 = 9}.CompareTo(New FRN With {.FRN1 = 1, .FRN2 = 3}) > 0)
        Assert.Equal("FRN=0x000000000000001a", New FRN With {.FRN1 = &H1A}.ToString)
        Assert.Equal("FRN=0x1000000000000002a", New FRN With {.FRN1 = 1, .FRN2 = &H2A}.ToString)
    End Sub
End Class
