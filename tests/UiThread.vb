''' <summary>
''' Runs test code on an STA thread with a Windows Forms message loop, as the program's forms run.
''' </summary>
Module UiThread

    ''' <summary>
    ''' Starts a loop on a new STA thread, calls body on it with a hidden form, and returns when body
    ''' calls done on the form (or after the timeout). Exceptions inside body fail the test.
    ''' </summary>
    Public Sub Run(body As Action(Of Form), Optional timeoutMilliseconds As Integer = 20000)
        Dim failure As Exception = Nothing
        Dim worker As New Thread(Sub()
                                     Using host As New Form() With {.ShowInTaskbar = False}
                                         AddHandler host.Load, Sub()
                                                                   SynchronizationContext.SetSynchronizationContext(New HostContext(host))
                                                                   Try
                                                                       body(host)
                                                                   Catch ex As Exception
                                                                       failure = ex
                                                                       host.Close()
                                                                   End Try
                                                               End Sub
                                         WindowsFormsSynchronizationContext.AutoInstall = False
                                         Application.Run(host)
                                     End Using
                                 End Sub)
        worker.SetApartmentState(ApartmentState.STA)
        worker.Start()
        If Not worker.Join(timeoutMilliseconds) Then Throw New TimeoutException("The UI thread did not finish.")
        If failure IsNot Nothing Then Throw New Exception("UI thread failed", failure)
    End Sub

    ''' <summary>
    ''' Mono's WindowsFormsSynchronizationContext posts every await continuation to one control made
    ''' on the first thread that used it, which an earlier test's loop may have left; this one posts
    ''' to host. Continuations that come after the forms are gone (a screen frame in flight at close,
    ''' whose error notice names the disposed form) are dropped.
    ''' </summary>
    Private Class HostContext
        Inherits SynchronizationContext
        Private ReadOnly host As Form
        Public Sub New(host As Form)
            Me.host = host
        End Sub
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            Try
                host.BeginInvoke(New Action(Sub()
                                                Try
                                                    d(state)
                                                Catch ex As ObjectDisposedException
                                                End Try
                                            End Sub))
            Catch ex As InvalidOperationException
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Keeps the message loop running until condition holds or the time is up.
    ''' </summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional timeoutMilliseconds As Integer = 5000) As Boolean
        Dim watch = Stopwatch.StartNew()
        While Not condition()
            If watch.ElapsedMilliseconds > timeoutMilliseconds Then Return False
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return True
    End Function

End Module
