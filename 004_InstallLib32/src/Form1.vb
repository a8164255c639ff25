''' <summary>
''' On load, a 100 ms timer starts; its first tick turns itself off and runs the install checks
''' once, and the button reruns them. DoAction keeps the button disabled while the checks run.
''' Clicking stops any pending tick so the checks don't run twice, and every handler swallows its
''' exceptions.
''' </summary>
Public Class Form1
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Timer1.Enabled = False
            Timer1.Interval = 100
            Timer1.Start()

        Catch ex As Exception

        End Try
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try
            Timer1.Enabled = False

            DoAction()

        Catch ex As Exception

        End Try
    End Sub

    Private Sub DoAction()
        Try
            Button1.Enabled = False
            Try
                DoInstallChecks()
            Catch ex As Exception

            End Try
            Button1.Enabled = True
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            Timer1.Enabled = False
            Button1.Enabled = False
            DoAction()
        Catch ex As Exception

        End Try

    End Sub
End Class
