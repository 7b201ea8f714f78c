' Wraps a cancellation token as a task that completes successfully, rather than as cancelled, once
' cancellation is requested.
Imports System.Threading

Module CancellationTokenTaskExtensions
    ''' <summary>Returns a task that completes when the cancellation token is cancelled.</summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function AsTask(token As Threading.CancellationToken) As Task
        ' Asynchronous continuations stop awaiters from running inline on the thread that calls
        ' Cancel.
        Dim tcs As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

        ' An already-cancelled token yields a completed task at once.
        If token.IsCancellationRequested Then
            tcs.TrySetResult(True)
        Else
            token.Register(Sub() tcs.TrySetResult(True))
        End If

        Return tcs.Task
    End Function
End Module
