Imports System.Windows.Forms
Imports EldeRia
Imports Microsoft.Win32

Public Class SignatureSettingsTests
    Implements IDisposable

    Private Const PdfKey As String = "Software\Selravio\pdf"
    Private ReadOnly _selravioExisted As Boolean = Registry.CurrentUser.OpenSubKey("Software\Selravio") IsNot Nothing
    Private ReadOnly _images As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "selravio", "images")
    Private ReadOnly _imagesExisted As Boolean = Directory.Exists(_images)

    Public Sub New()
        Registry.CurrentUser.DeleteSubKeyTree(PdfKey, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(PdfKey, False)
        If Not _selravioExisted Then Registry.CurrentUser.DeleteSubKeyTree("Software\Selravio", False)
        If Not _imagesExisted AndAlso Directory.Exists(_images) Then Directory.Delete(Path.GetDirectoryName(_images), True)
    End Sub

    ' Opens the dialog with ShowDialog, as a host program does; once it shows, act works its controls,
    ' then the dialog is closed if act left it open. Returns how it closed.
    Private Shared Function RunDialog(act As Action(Of SignatureSettings)) As DialogResult
        Dim result As DialogResult = DialogResult.None
        Dim failure As Exception = Nothing
        WindowThread.Run(
            Sub()
                Using dialog As New EldeRia.SignatureSettings
                    Dim driver As New Timer With {.Interval = 200}
                    AddHandler driver.Tick,
                        Sub()
                            driver.Stop()
                            Try
                                act(dialog)
                            Catch ex As Exception
                                failure = ex
                            End Try
                            If dialog.Visible Then dialog.Close()
                        End Sub
                    AddHandler dialog.Shown, Sub() driver.Start()
                    result = dialog.ShowDialog()
                End Using
            End Sub)
        If failure IsNot Nothing Then Throw failure
        Return result
    End Function

    Private Shared Function Saved(name As String) As Object
        Return Registry.CurrentUser.OpenSubKey(PdfKey).GetValue(name)
    End Function

    <Fact>
    Public Sub DialogShowsTheSavedSettingsAndOkSavesTheChanges()
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(PdfKey)
            key.SetValue("signhashalgo", 3) : key.SetValue("UseCAdES", 1) : key.SetValue("IncludeCRL", 1)
            key.SetValue("SignatureReason", "I read this document") : key.SetValue("SignatureLocation", "Berlin")
            key.SetValue("SignatureContact", "a@example.org") : key.SetValue("TSA_URL", "http://127.0.0.1:1/")
            key.SetValue("EnableTS", 1) : key.SetValue("TextSig", "A@@vbcrlf@@B") : key.SetValue("TextSigFlag", 2)
        End Using
        Dim shown As New List(Of Object)
        Dim closed As DialogResult = RunDialog(
            Sub(d)
                shown.AddRange({d.hashalgo.Text, d.SigFormat.Text, d.CRL.Checked, d.reason.Text, d.siglocation.Text, d.contact.Text,
                                d.tsa.Text, d.enabletsa.Checked, d.SignatureText.Text, d.TextSettings.Text, d.PictureBox1.Image?.Size})
                d.hashalgo.SelectedIndex = 0
                d.CRL.Checked = False
                d.reason.SelectedIndex = 1
                d.siglocation.Text = "Hamburg"
                d.contact.Text = "b@example.org"
                d.enabletsa.Checked = False
                d.tsa.Text = "http://127.0.0.1:2/"
                d.SignatureText.Text = "X" & vbCrLf & "Y"
                d.TextSettings.SelectedIndex = 4
                d.OK_Button.PerformClick()
            End Sub)

        Assert.Equal(DialogResult.OK, closed)
        Assert.Equal(New Object() {"SHA 512", "CAdES (modern)", True, "I read this document", "Berlin", "a@example.org",
                                   "http://127.0.0.1:1/", True, "A" & vbCrLf & "B", "Render over image", New Drawing.Size(1, 1)}, shown)
        ' First use: the four seals are written to the images folder and seal1 is taken.
        Dim seal1 As String = Path.Combine(_images, "seal1.png")
        Assert.Equal(seal1, Saved("SignatureImagePath"))
        For Each seal As String In {"seal1", "seal2", "seal3", "seal4"}
            Using image As New Drawing.Bitmap(Path.Combine(_images, seal & ".png"))
                Assert.Equal(0, image.GetPixel(0, 0).A)
            End Using
        Next

        Assert.Equal({"0", "1", "0", "0", "I sign this document", "Hamburg", "b@example.org", "http://127.0.0.1:2/", "X@@vbcrlf@@Y", "4"},
                     {"signhashalgo", "UseCAdES", "IncludeCRL", "EnableTS", "SignatureReason", "SignatureLocation", "SignatureContact",
                      "TSA_URL", "TextSig", "TextSigFlag"}.Select(Function(name) CStr(Saved(name))))
        Assert.Equal(New Object() {0, 1, False, False, "I sign this document", "Hamburg", "b@example.org", "http://127.0.0.1:2/", "X@@vbcrlf@@Y", 4},
                     New Object() {dHashAlgo, dSigFormat, dIncludeCRL, dEnableTS, dReason, dLocation, dContact, dTSA_URL,
                                   SigsettingsVariables.SignatureText, textSettings_Flag})
        Assert.Equal(seal1, dSignatureImagePath)
    End Sub

    <Fact>
    Public Sub CrlFormatAndUrlRulesHoldAndCancelSavesNothing()
        Registry.CurrentUser.CreateSubKey(PdfKey).SetValue("TSA_URL", "http://127.0.0.1:1/")
        Dim formats As New List(Of Object)
        RunDialog(
            Sub(d)
                d.CRL.Checked = True
                formats.AddRange({d.SigFormat.SelectedIndex, dSigFormat})
                d.SigFormat.SelectedIndex = 0
                formats.AddRange({d.CRL.Checked, dIncludeCRL})
                d.tsa.Text = "127.0.0.1:2"
                d.SignatureText.Text = " " & vbCrLf
                d.TextSettings.SelectedIndex = 3
                d.OK_Button.PerformClick()
            End Sub)
        ' CRL forces CAdES; CMS unchecks CRL.
        Assert.Equal(New Object() {1, 1, False, False}, formats)
        ' Text that does not look like a URL is not saved; blank signature text turns the mode off.
        Assert.Equal("http://127.0.0.1:1/", Saved("TSA_URL"))
        Assert.Equal("127.0.0.1:2", dTSA_URL)
        Assert.Equal({"", "0"}, {CStr(Saved("TextSig")), CStr(Saved("TextSigFlag"))})

        Assert.Equal(DialogResult.Cancel, RunDialog(Sub(d)
                                                        d.siglocation.Text = "Hamburg"
                                                        d.reason.SelectedIndex = 2
                                                        d.CRL.Checked = True
                                                        d.TextSettings.SelectedIndex = 2
                                                        d.SignatureText.Text = "Z"
                                                        d.Cancel_Button.PerformClick()
                                                    End Sub))
        Assert.Equal("", Saved("SignatureLocation"))
        ' The choices made before Cancel are neither stored nor left for the signing code.
        Assert.Equal("I have seen this document", Saved("SignatureReason"))
        Assert.Equal(New Object() {"I have seen this document", 0, False, 0, ""},
                     New Object() {dReason, dSigFormat, dIncludeCRL, textSettings_Flag, SigsettingsVariables.SignatureText})
        ' Closed without OK, as by the window's close box: the same.
        RunDialog(Sub(d) d.reason.SelectedIndex = 3)
        Assert.Equal({"I have seen this document", "I have seen this document"}, {CStr(Saved("SignatureReason")), dReason})
    End Sub
End Class
