Imports System.Reflection
Imports System.Windows.Forms

Public Class InstallChecksTests

    ' Runs the program's window as My.Application would, lets its 100 ms timer start the checks and
    ' reads the message box they end with, then clicks "Check" once, reads the second message box
    ' and closes the window. What the window's thread throws is thrown again here.
    Private Shared Function RunCheckWindow() As List(Of String)
        Dim shown As New List(Of String)
        Dim failure As Exception = Nothing
        Dim worker As New Threading.Thread(
            Sub()
                Try
                    Dim window As New InstallLib32.Form1
                    Dim clicked As Boolean = False
                    Dim watcher As New Timer With {.Interval = 50}
                    AddHandler watcher.Tick,
                        Sub()
                            Dim box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f IsNot window)
                            If box IsNot Nothing Then
                                Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                shown.Add(box.Text & ": " & CStr(text.GetValue(box)))
                                box.Close()
                            ElseIf shown.Count = 1 AndAlso Not clicked AndAlso window.Button1.Enabled Then
                                clicked = True
                                window.BeginInvoke(New Action(AddressOf window.Button1.PerformClick))
                            ElseIf shown.Count = 2 Then
                                watcher.Stop()
                                window.Close()
                            End If
                        End Sub
                    watcher.Start()
                    Application.Run(window)
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        worker.SetApartmentState(Threading.ApartmentState.STA)
        worker.Start()
        Assert.True(worker.Join(60000), "the window did not close")
        If failure IsNot Nothing Then Throw failure
        Return shown
    End Function

    <Fact>
    Public Sub WindowReportsWhetherTheComponentCanBeCreated()
        Dim programFolder As String = Path.GetDirectoryName(GetType(InstallLib32.Form1).Assembly.Location)
        Dim installed As String = Path.Combine(programFolder, "Selravio_ZUGFeRD.dll")
        Dim built As String = Path.Combine(programFolder, "..", "..", "..", "..", "stubs", "Selravio_ZUGFeRD", "bin",
                                           Path.GetFileName(Path.GetDirectoryName(programFolder)), "net48", "Selravio_ZUGFeRD.dll")
        File.Delete(installed)
        Assert.Equal({"NOT OK: Registration NOT OK", "NOT OK: Registration NOT OK"}, RunCheckWindow())

        File.Copy(built, installed)
        Try
            Assert.Equal({"OK: Registration OK", "OK: Registration OK"}, RunCheckWindow())
        Finally
            File.Delete(installed)
        End Try
    End Sub
End Class
