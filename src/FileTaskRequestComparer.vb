Imports System.Collections.Generic
Imports MELRADEXStdBaseLib.MELRADEXBase

''' <summary>
''' Orders queued requests for processing; both arguments are dereferenced, so neither may be
''' Nothing.
''' </summary>
Public Class FileTaskRequestComparer
    Implements IComparer(Of FileTaskRequest)


    ' Default sort order of FileTaskRequests: 
    '   * Lowest QueuePriority value first
    '   * Earliest WhenToProcess (if WhenToProcess has a value)
    '   * Lowest RequestOrder number (if WhenToProcess did not decide the order)

    Public Function Compare(x As FileTaskRequest, y As FileTaskRequest) As Integer Implements IComparer(Of FileTaskRequest).Compare
        Dim Ret As Integer

        Ret = x.QueuePriority.CompareTo(y.QueuePriority)
        If Ret = 0 Then
            ' If WhenToProcess has values in both requests
            If x.WhenToProcess > DBDateZero AndAlso y.WhenToProcess > DBDateZero Then
                ' A time is compared only when both requests have one; otherwise RequestOrder
                ' decides.
                Ret = x.WhenToProcess.CompareTo(y.WhenToProcess)
            End If
            If Ret = 0 Then
                ' If WhenToProcess did not decide the order
                Ret = x.RequestOrder.CompareTo(y.RequestOrder)
                If Ret = 0 Then
                    ' Last tie-break, after priority, time and RequestOrder are all equal.
                    Ret = x.InstanceId.CompareTo(y.InstanceId)
                End If
            End If
        End If
        Return Ret
    End Function
End Class
