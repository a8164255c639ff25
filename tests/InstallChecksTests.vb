Imports System.Reflection
Imports System.Windows.Forms

Public Class InstallChecksTests

    ' Runs the program's window as My.Application would, lets its 100 ms timer start the checks and
    ' reads the message box they end with, then clicks "Check" once, reads the second message box
    ' and closes the window.
    Private Shared Function RunCheckWindow() As List(Of String)
        Dim shown As New List(Of String)
        WindowThread.Run(
            Sub()
                Dim window As New InstallLib32.Form1
                Dim clicked As Boolean = False
                ' Every 50 ms the watcher takes any open form other than the window as the message
                ' box, and records its caption and its private msgbox_text.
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
            End Sub)
        Return shown
    End Function

    <Fact>
    Public Sub WindowReportsWhetherTheComponentCanBeCreated()
        Dim programFolder As String = Path.GetDirectoryName(GetType(InstallLib32.Form1).Assembly.Location)
        Dim installed As String = Path.Combine(programFolder, "Selravio_ZUGFeRD.dll")
        ' The stub's build output is found by climbing four folders and reusing the name of the
        ' folder that holds the program folder.
        Dim built As String = Path.Combine(programFolder, "..", "..", "..", "..", "stubs", "Selravio_ZUGFeRD", "bin",
                                           Path.GetFileName(Path.GetDirectoryName(programFolder)), "net48", "Selravio_ZUGFeRD.dll")
        ' Without the component's DLL beside the program both checks say NOT OK. The copied stub
        ' makes both say OK, and Finally removes it again.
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
