' Edits the PDF signing settings kept under HKCU\Software\Selravio\pdf and shares them with the
' rest of the program through SigsettingsVariables. Load reads each value, applies defaults and
' range checks, and fills both the controls and the shared variables. It then snapshots the shared
' values into the Loaded fields and the raw stored reason into SavedReason. OK sets DialogResult
' before closing, which tells FormClosed to keep the changes; any other close rolls them back from
' that snapshot. Every handler runs under On Error Resume Next, so a failing registry, file or
' image call is skipped rather than raised.
Imports Microsoft
Imports System.IO
Imports System.Security
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices.Marshal

''' <summary>
''' Loads the per-user pdf registry settings into the controls and into SigsettingsVariables, and OK
''' writes both back. Several handlers update SigsettingsVariables straight away (the reason also the
''' registry); closing without OK puts back what Load left there.
''' </summary>
Public Class SignatureSettings
  ''' <summary>
  ''' Filled by Load from the registry or by choosecert. OK writes it back only when it is
  ''' non-empty, so clearing it never erases a stored serial.
  ''' </summary>
  Dim SignCertSerial As String = ""
  ''' <summary>
  ''' Subject name of the chosen certificate, shown in certdetail and saved by OK under the same
  ''' non-empty rule as the serial.
  ''' </summary>
  Dim SignCertDetails As String = ""
  ''' <summary>
  ''' Path of the signature image. Load clears it when the file no longer exists, which makes Load
  ''' fall back to the bundled seal images.
  ''' </summary>
  Dim SignatureImagePath As String = ""
  Dim TextHasFocus As Boolean = False
  ''' <summary>
  ''' The values the handlers change before OK, as Load left them, put back when the dialog closes
  ''' without OK.
  ''' </summary>
  Dim LoadedReason As String = ""
  Dim LoadedSignCertSerial As String = ""
  Dim LoadedSignatureImagePath As String = ""
  Dim LoadedIncludeCRL As Boolean = False
  Dim LoadedSigFormat As Integer = 0
  Dim LoadedTextFlag As Integer = 0
  Dim LoadedSignatureText As String = ""
  ''' <summary>
  ''' The raw SignatureReason registry value read at the end of Load, Nothing when the value is
  ''' absent. It differs from LoadedReason, which already holds the default text. FormClosed uses it
  ''' to restore or delete the registry value that reason_SelectedIndexChanged may have overwritten.
  ''' </summary>
  Dim SavedReason As Object = Nothing

  Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
    ' With Resume Next, each registry call that fails is skipped and the remaining settings are
    ' still written.
    On Error Resume Next
    TopMost = False
    SendToBack()

    ' CreateSubKey opens the key if it already exists. Registry key names ignore case, so "PDF"
    ' here and "pdf" below name the same key.
    Registry.CurrentUser.OpenSubKey("Software", True).CreateSubKey("Selravio")
    Registry.CurrentUser.OpenSubKey("Software\Selravio", True).CreateSubKey("PDF")

    If SignCertSerial <> "" Then
      Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("SignCertSerial", SignCertSerial)
    End If
    ' The shared variable takes the serial even when it is empty, although the registry keeps its
    ' old value in that case.
    SigsettingsVariables.dSignCertSerial = SignCertSerial

    If SignCertDetails <> "" Then
      Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("SignCertDetails", SignCertDetails)
    End If

    ' Text made only of line breaks and spaces counts as empty. For example, vbCrLf & "  " becomes
    ' "" after Replace and Trim, so the text flag drops to 0 (Disabled).
    If Trim(Replace(SignatureText.Text, vbCrLf, "")) = "" Or SignatureText.Text Is Nothing Then
      SigsettingsVariables.SignatureText = ""
      SigsettingsVariables.textSettings_Flag = 0
      TextSettings.SelectedIndex = 0
      Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("TextSig", "")
      Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("TextSigFlag", 0)
    Else
      SigsettingsVariables.textSettings_Flag = TextSettings.SelectedIndex
      Dim keyValue As String = SignatureText.Text
      ' Line breaks are stored as the token @@vbcrlf@@ so the text fits one string value. For
      ' example, "A" & vbCrLf & "B" is stored as "A@@vbcrlf@@B". Here the shared variable gets the
      ' encoded form, while Load and SignatureText_TextChanged give it real line breaks.
      keyValue = Replace(keyValue, vbCrLf, "@@vbcrlf@@")
      SigsettingsVariables.SignatureText = keyValue
      Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("TextSig", keyValue)
      Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("TextSigFlag", TextSettings.SelectedIndex)
    End If

    ' The registry gets the path only if the file still exists, but the shared variable below
    ' takes it either way.
    If SignatureImagePath <> "" Then
      If System.IO.File.Exists(SignatureImagePath) Then
        Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("SignatureImagePath", SignatureImagePath)
      End If
    End If
    SigsettingsVariables.dSignatureImagePath = SignatureImagePath

    ' Stored as 1 or 0; Load turns the value into a string and only "1" counts as enabled.
    If enabletsa.Checked = True Then
      Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("EnableTS", 1)
    Else
      Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("EnableTS", 0)
    End If
    SigsettingsVariables.dEnableTS = enabletsa.Checked

    If CRL.Checked = True Then
      Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("IncludeCRL", 1)
    Else
      Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("IncludeCRL", 0)
    End If
    SigsettingsVariables.dIncludeCRL = CRL.Checked

    ' Text is stored only if it contains "http", "//" and ":" in any case. Text such as "timestamp
    ' server" lacks all three, so the registry keeps the old URL, while dTSA_URL still takes the
    ' typed text.
    If (InStr(LCase(tsa.Text), "http") > 0 And InStr(LCase(tsa.Text), "//") > 0 And InStr(LCase(tsa.Text), ":") > 0) Then
      Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("TSA_URL", tsa.Text)
    End If
    SigsettingsVariables.dTSA_URL = tsa.Text

    ' Loc / Contact / Reason
    Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("SignatureLocation", siglocation.Text)
    ' Location, contact and reason are written without any check, so empty fields overwrite stored
    ' values.
    SigsettingsVariables.dLocation = siglocation.Text
    Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("SignatureContact", contact.Text)
    SigsettingsVariables.dContact = contact.Text
    Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("SignatureReason", reason.Text)
    SigsettingsVariables.dReason = reason.Text

    ' Algo

    Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("signhashalgo", hashalgo.SelectedIndex)

    ' The format index doubles as the UseCAdES flag: 0 is CMS, 1 is CAdES, and Load checks for
    ' "1".
    Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("UseCAdES", SigFormat.SelectedIndex)

    SigsettingsVariables.dHashAlgo = hashalgo.SelectedIndex
    SigsettingsVariables.dSigFormat = SigFormat.SelectedIndex

    ' This must be set before Close. FormClosed reads it and skips the rollback only when it is
    ' OK.
    Me.DialogResult = Windows.Forms.DialogResult.OK
    Me.Close()
  End Sub

  Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
    On Error Resume Next
    TopMost = False
    SendToBack()
    ' A Cancel result makes FormClosed restore the Load snapshot.
    Me.DialogResult = Windows.Forms.DialogResult.Cancel
    Me.Close()
  End Sub

  ''' <summary>
  ''' Closing without OK (Cancel, Escape or the window's close box) puts back what the handlers
  ''' changed since Load.
  ''' </summary>
  Private Sub SignatureSettings_FormClosed(sender As System.Object, e As System.EventArgs) Handles Me.FormClosed
    On Error Resume Next
    If Me.DialogResult = Windows.Forms.DialogResult.OK Then Exit Sub
    ' Nothing means no reason was stored when Load ran, so the value written by the reason handler
    ' is removed. The False argument keeps DeleteValue from failing when the value is already
    ' gone.
    If SavedReason Is Nothing Then
      Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).DeleteValue("SignatureReason", False)
    Else
      Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("SignatureReason", SavedReason)
    End If
    ' Only the values the handlers change are restored. dTSA_URL, dLocation, dContact, dHashAlgo
    ' and dEnableTS are written only by Load and OK, so they need no rollback.
    SigsettingsVariables.dReason = LoadedReason
    SigsettingsVariables.dSignCertSerial = LoadedSignCertSerial
    SigsettingsVariables.dSignatureImagePath = LoadedSignatureImagePath
    SigsettingsVariables.dIncludeCRL = LoadedIncludeCRL
    SigsettingsVariables.dSigFormat = LoadedSigFormat
    SigsettingsVariables.textSettings_Flag = LoadedTextFlag
    SigsettingsVariables.SignatureText = LoadedSignatureText
    Err.Clear()
  End Sub

  Private Sub choosecert_Click(sender As System.Object, e As System.EventArgs) Handles choosecert.Click
    On Error Resume Next
    ' The box is cleared before the picker opens. If nothing is chosen it stays empty, while
    ' SignCertSerial keeps its previous value.
    certserial.Text = ""
    TopMost = False

    SendToBack()
    Dim myCertColl As X509Certificate2Collection = Crypto.AllChoosenCerts("10", True, False, "", "", "", "", "", False, True)


    If Not myCertColl Is Nothing Then
      Dim myCert2 As X509Certificate2
      For Each myCert2 In myCertColl
        If Not myCert2 Is Nothing Then
          ' If reading SerialNumber throws, Resume Next still enters the If body. The Err check on
          ' the next line is what skips such a certificate.
          Err.Clear()
          If myCert2.SerialNumber <> "" Then
            If (Err.Number = 0) Then
              SignCertDetails = myCert2.SubjectName.Name
              ' Only the first certificate in the collection with a readable, non-empty serial is
              ' taken; Exit For ignores the rest.
              SignCertSerial = myCert2.SerialNumber
              ' Published at once. FormClosed puts back LoadedSignCertSerial if the dialog ends
              ' without OK.
              SigsettingsVariables.dSignCertSerial = SignCertSerial
              certserial.Text = SignCertSerial
              certdetail.Text = SignCertDetails
              Exit For
            End If
          End If
        End If
      Next
    End If
    TopMost = True
    BringToFront()
    Err.Clear()
  End Sub

  Private Sub SignatureSettings_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
    On Error Resume Next
    Dim keyValue As String = ""
    TopMost = True
    BringToFront()

    ' With no accept button, Enter does not click a button at form level.
    Me.AcceptButton = Nothing

    ' The list order is the stored signhashalgo index: 0 is SHA 1 through 3 for SHA 512.
    hashalgo.Items.Clear()
    hashalgo.Items.Add("SHA 1")
    hashalgo.Items.Add("SHA 256")
    hashalgo.Items.Add("SHA 384")
    hashalgo.Items.Add("SHA 512")

    ' Only the choices are translated; the reason text itself comes from the registry later and
    ' need not match an item.
    reason.Items.Clear()
    reason.Items.Add(Translate("I am the author of this document"))
    reason.Items.Add(Translate("I sign this document"))
    reason.Items.Add(Translate("I agree to this document"))
    reason.Items.Add(Translate("I read this document"))
    reason.Items.Add(Translate("I received this document"))
    reason.Items.Add(Translate("I have seen the orginal document"))
    reason.Items.Add(Translate("I sign on behalf of"))

    ' Index 0 is CMS and index 1 is CAdES, the same numbers stored as UseCAdES.
    SigFormat.Items.Clear()
    SigFormat.Items.Add(Translate("CMS (compatible)"))
    SigFormat.Items.Add(Translate("CAdES (modern)"))
    ' This runs before the keys are created below. If the key is missing, GetValue fails,
    ' keyValue stays "" and falls back to "0". Anything but "1" means CMS.
    keyValue = Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", False).GetValue("UseCAdES")
    If keyValue Is Nothing Then keyValue = "0"
    If Trim(keyValue) = "" Then keyValue = "0"

    If keyValue = "1" Then
      SigFormat.SelectedIndex = 1
    Else
      SigFormat.SelectedIndex = 0
    End If
    ' Setting SelectedIndex also fires SigFormat_SelectedIndexChanged, which unchecks CRL at index
    ' 0 before CRL is loaded.
    SigsettingsVariables.dSigFormat = SigFormat.SelectedIndex
    SigFormat.Text = SigFormat.Items(SigFormat.SelectedIndex)

    ' The keys are created here so that every later read in Load opens an existing key.
    Registry.CurrentUser.OpenSubKey("Software", True).CreateSubKey("Selravio")
    Registry.CurrentUser.OpenSubKey("Software\Selravio", True).CreateSubKey("pdf")

    keyValue = Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", False).GetValue("signhashalgo")
    ' The default is index 1, SHA 256. A non-numeric value fails CLng and lands in the Err branch.
    ' An index like 7 makes SelectedIndex throw, caught by the Err check after it. Both give 1.
    If keyValue Is Nothing Then keyValue = "1"
    If Trim(keyValue) = "" Then keyValue = "1"
    Err.Clear()
    If CLng(keyValue) > -1 Then

      If (Err.Number = 0) Then
        hashalgo.SelectedIndex = CLng(keyValue)
        If (Err.Number <> 0) Then hashalgo.SelectedIndex = 1
      Else
        hashalgo.SelectedIndex = 1
      End If
    Else
      hashalgo.SelectedIndex = 1
    End If
    hashalgo.Text = hashalgo.Items(hashalgo.SelectedIndex)
    SigsettingsVariables.dHashAlgo = hashalgo.SelectedIndex

    ' Trim turns a missing value (Nothing) into "", and File.Exists("") is False, so the path
    ' stays empty.
    SignatureImagePath = Trim(Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", False).GetValue("SignatureImagePath"))
    If System.IO.File.Exists(SignatureImagePath) = False Then SignatureImagePath = ""

    Dim SignTextFlag As Integer
    ' After Trim the value is never Nothing, so only the empty-string test matters.
    keyValue = Trim(Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", False).GetValue("TextSig"))
    If keyValue Is Nothing = False And keyValue <> "" Then
      ' Four token forms are decoded, though OK writes only @@vbcrlf@@. For example, "A@@lf@@B"
      ' becomes "A" & vbCrLf & "B". Setting SignatureText.Text also fires
      ' SignatureText_TextChanged.
      keyValue = Replace(keyValue, "@@vbcrlf@@", vbCrLf)
      keyValue = Replace(keyValue, "@@crlf@@", vbCrLf)
      keyValue = Replace(keyValue, "@@lf@@", vbCrLf)
      keyValue = Replace(keyValue, "@@cr@@", vbCrLf)
      SignatureText.Text = keyValue
      SigsettingsVariables.SignatureText = keyValue
    End If

    ' The item index is the TextSigFlag value, from 0 (Disabled) to 4 (Text under image).
    TextSettings.Items.Clear()
    TextSettings.Items.Add(Translate("Disabled"))
    TextSettings.Items.Add(Translate("Use text as image"))
    TextSettings.Items.Add(Translate("Render over image"))
    TextSettings.Items.Add(Translate("Text left of image"))
    TextSettings.Items.Add(Translate("Text under image"))

    Err.Clear()
    SignTextFlag = Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", False).GetValue("TextSigFlag")
    If SignTextFlag < 1 Or (Err.Number <> 0) Or SignTextFlag > 4 Then SignTextFlag = 0 : Err.Clear()
    TextSettings.Text = TextSettings.Items(SignTextFlag)
    SigsettingsVariables.textSettings_Flag = SignTextFlag

    ' With no usable stored image, the four bundled seals are written to disk and seal1 becomes
    ' the image.
    If SignatureImagePath = "" Then

      Dim appDataPath As String = PlainHelper.ApplicationDataFolder
      ' An empty application-data folder falls back to the temp folder. If both are empty, no
      ' seals are written and the path stays "".
      If appDataPath Is Nothing Or appDataPath = "" Then appDataPath = PlainHelper.TempFolder

      If appDataPath <> "" Then
        ' The system's own separator: Save and Image.FromFile hand the path to GDI+ as it is.
        If Microsoft.VisualBasic.Right(appDataPath, 1) <> Path.DirectorySeparatorChar Then appDataPath = appDataPath & Path.DirectorySeparatorChar
        appDataPath = appDataPath & "selravio" & Path.DirectorySeparatorChar & "images"
        ' CreateDirectory also creates the missing "selravio" parent folder and does nothing if
        ' the folder exists.
        Directory.CreateDirectory(appDataPath)

        If System.IO.Directory.Exists(appDataPath) Then

          If Microsoft.VisualBasic.Right(appDataPath, 1) <> Path.DirectorySeparatorChar Then appDataPath = appDataPath & Path.DirectorySeparatorChar

          ' A Save that fails is skipped. Only whether seal1.png exists decides if a default path
          ' is set.
          My.Resources.seal1.Save(appDataPath & "seal1.png")
          My.Resources.seal2.Save(appDataPath & "seal2.png")
          My.Resources.seal3.Save(appDataPath & "seal3.png")
          My.Resources.seal4.Save(appDataPath & "seal4.png")
          If File.Exists(appDataPath & "seal1.png") Then
            SignatureImagePath = appDataPath & "seal1.png"
            ' This default is written to the registry during Load, and FormClosed does not undo
            ' it.
            Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("SignatureImagePath", SignatureImagePath)
          End If
        End If

      End If

    End If
    SigsettingsVariables.dSignatureImagePath = SignatureImagePath

    SignCertSerial = Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", False).GetValue("SignCertSerial")
    SignCertDetails = Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", False).GetValue("SignCertDetails")
    SigsettingsVariables.dSignCertSerial = SignCertSerial

    If File.Exists(SignatureImagePath) Then
      PictureBox1.Image = Drawing.Image.FromFile(SignatureImagePath)
    End If

    certserial.Text = SignCertSerial
    certdetail.Text = SignCertDetails

    tsa.Text = Trim(Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", False).GetValue("TSA_URL"))
    SigsettingsVariables.dTSA_URL = tsa.Text

    Err.Clear()
    Dim tmpEnableTS As String = ""
    ' A stored DWORD 1 converts to the string "1". Load does not set dEnableTS; only OK does.
    tmpEnableTS = Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", False).GetValue("EnableTS")
    ' Whenever time stamping is off, dTSA_URL is cleared, so the shared state holds no URL unless
    ' EnableTS is 1.
    If tmpEnableTS = "1" Then
      If Err.Number = 0 Then
        enabletsa.Checked = True
      Else
        enabletsa.Checked = False
        SigsettingsVariables.dTSA_URL = ""
      End If
    Else
      enabletsa.Checked = False
      SigsettingsVariables.dTSA_URL = ""
    End If

    Err.Clear()
    Dim tmpIncludeCRL As String = ""
    tmpIncludeCRL = Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", False).GetValue("IncludeCRL")
    ' Checking CRL fires CRL_CheckedChanged, which switches the format to CAdES as described
    ' above.
    If tmpIncludeCRL = "1" Then
      If Err.Number = 0 Then
        CRL.Checked = True
      Else
        CRL.Checked = False
      End If
    Else
      CRL.Checked = False
    End If
    SigsettingsVariables.dIncludeCRL = CRL.Checked

    siglocation.Text = Trim(Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", False).GetValue("SignatureLocation"))
    contact.Text = Trim(Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", False).GetValue("SignatureContact"))
    reason.Text = Trim(Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", False).GetValue("SignatureReason"))

    ' This default is not translated and is not one of the list items.
    If Trim(reason.Text) = "" Then reason.Text = "I have seen this document"

    SigsettingsVariables.dLocation = siglocation.Text
    SigsettingsVariables.dContact = contact.Text
    SigsettingsVariables.dReason = reason.Text

    ' The snapshot is taken last, so it includes the changes Load's own handlers made, such as a
    ' format forced by CRL.
    LoadedReason = SigsettingsVariables.dReason
    LoadedSignCertSerial = SigsettingsVariables.dSignCertSerial
    LoadedSignatureImagePath = SigsettingsVariables.dSignatureImagePath
    LoadedIncludeCRL = SigsettingsVariables.dIncludeCRL
    LoadedSigFormat = SigsettingsVariables.dSigFormat
    LoadedTextFlag = SigsettingsVariables.textSettings_Flag
    LoadedSignatureText = SigsettingsVariables.SignatureText
    SavedReason = Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", False).GetValue("SignatureReason")

    Err.Clear()
  End Sub


  Private Sub ChooseImage_Click(sender As System.Object, e As System.EventArgs) Handles ChooseImage.Click
    On Error Resume Next
    GC.Collect()
    Dim DefaultPath As String = ""

    ' The file dialog opens in the folder of the current image, but only if that image and folder
    ' still exist.
    If SignatureImagePath <> "" Then
      If File.Exists(SignatureImagePath) Then
        DefaultPath = New FileInfo(SignatureImagePath).DirectoryName
        If Not DefaultPath Is Nothing Then
          If DefaultPath <> "" Then If Directory.Exists(DefaultPath) = False Then DefaultPath = ""
        End If
      End If
    End If

    Dim OpenFileDialog1 As New System.Windows.Forms.OpenFileDialog
    OpenFileDialog1.Reset()
    OpenFileDialog1.Title = Translate("Select a File")
    OpenFileDialog1.Multiselect = False
    OpenFileDialog1.Filter = Translate("Images") & " (*.bmp;*.jpg;*.gif;*.tiff;*.tif;*.jpeg;*.png)|*.bmp;*.jpg;*.gif;*.tiff;*.tif;*.jpeg;*.png"
    OpenFileDialog1.FilterIndex = 1
    If DefaultPath <> "" Then If System.IO.Directory.Exists(DefaultPath) Then OpenFileDialog1.InitialDirectory = DefaultPath
    ' RestoreDirectory puts the process's current directory back after the dialog closes.
    OpenFileDialog1.RestoreDirectory = True

    If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
      If System.IO.File.Exists(OpenFileDialog1.FileName) Then
        SignatureImagePath = OpenFileDialog1.FileName
        ' If FromFile fails, Resume Next still records the path on the next line; the preview just
        ' keeps its old image.
        PictureBox1.Image = Drawing.Image.FromFile(OpenFileDialog1.FileName)
        ' Only the shared variable changes here. The registry gets the path at OK, and FormClosed
        ' restores LoadedSignatureImagePath.
        SigsettingsVariables.dSignatureImagePath = SignatureImagePath
      End If
    End If
    OpenFileDialog1 = Nothing
    GC.Collect()
    Err.Clear()
  End Sub

  Private Sub reason_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles reason.SelectedIndexChanged
    On Error Resume Next
    ' Picking a reason is saved at once; closing without OK puts back the one stored at Load.
    Registry.CurrentUser.OpenSubKey("Software\Selravio\pdf", True).SetValue("SignatureReason", reason.Text)
    SigsettingsVariables.dReason = reason.Text
    Err.Clear()
  End Sub

  ''' <summary>
  ''' CRL and format are coupled: checking CRL forces CAdES (1), and choosing CMS (0) unchecks CRL.
  ''' Each change fires the other handler once, which then changes nothing further. A stored
  ''' IncludeCRL of 1 loaded later in Load overrides a stored UseCAdES of 0.
  ''' </summary>
  Private Sub CRL_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CRL.CheckedChanged
    On Error Resume Next
    If CRL.Checked = True Then
      SigFormat.SelectedIndex = 1
      SigFormat.Text = SigFormat.Items(SigFormat.SelectedIndex)
    End If
    SigsettingsVariables.dIncludeCRL = CRL.Checked
    SigsettingsVariables.dSigFormat = SigFormat.SelectedIndex
    Err.Clear()
  End Sub

  Private Sub SigFormat_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles SigFormat.SelectedIndexChanged
    On Error Resume Next
    ' Unchecking CRL fires CRL_CheckedChanged with Checked False, which leaves the format
    ' unchanged.
    If SigFormat.SelectedIndex = 0 Then
      CRL.Checked = False
    End If

    SigsettingsVariables.dIncludeCRL = CRL.Checked
    SigsettingsVariables.dSigFormat = SigFormat.SelectedIndex
    Err.Clear()
  End Sub

  Private Sub TextSettings_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles TextSettings.SelectedIndexChanged
    On Error Resume Next
    ' Published at once; FormClosed restores LoadedTextFlag when the dialog ends without OK.
    SigsettingsVariables.textSettings_Flag = TextSettings.SelectedIndex
    Err.Clear()
  End Sub

  Private Sub SignatureText_TextChanged(sender As System.Object, e As System.EventArgs) Handles SignatureText.TextChanged
    On Error Resume Next
    ' Holds the text with real line breaks; OK encodes them when saving.
    SigsettingsVariables.SignatureText = SignatureText.Text
    Err.Clear()
  End Sub

 
End Class
