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
                                                                   Try
                                                                       body(host)
                                                                   Catch ex As Exception
                                                                       failure = ex
                                                                       host.Close()
                                                                   End Try
                                                               End Sub
                                         Application.Run(host)
                                     End Using
                                 End Sub)
        worker.SetApartmentState(ApartmentState.STA)
        worker.Start()
        If Not worker.Join(timeoutMilliseconds) Then Throw New TimeoutException("The UI thread did not finish.")
        If failure IsNot Nothing Then Throw New Exception("UI thread failed", failure)
    End Sub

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
