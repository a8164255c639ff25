''' <summary>
''' Runs a window's code on its own STA thread, as a program's UI thread runs it, and waits for it to
''' end. What that thread throws (a window that cannot open, say, without an X display) is thrown
''' again on the test's thread, so the test names the cause.
''' </summary>
Public Module WindowThread
    Public Sub Run(body As Action)
        Dim failure As Exception = Nothing
        Dim worker As New Threading.Thread(
            Sub()
                Try
                    body()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        worker.SetApartmentState(Threading.ApartmentState.STA)
        worker.Start()
        Assert.True(worker.Join(60000), "the window did not close")
        If failure IsNot Nothing Then Throw failure
    End Sub
End Module
