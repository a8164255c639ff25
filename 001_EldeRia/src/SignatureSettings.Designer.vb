<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SignatureSettings
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
    Me.OK_Button = New System.Windows.Forms.Button()
    Me.Cancel_Button = New System.Windows.Forms.Button()
    Me.PictureBox1 = New System.Windows.Forms.PictureBox()
    Me.signimage = New System.Windows.Forms.Label()
    Me.ChooseImage = New System.Windows.Forms.Button()
    Me.tsa = New System.Windows.Forms.TextBox()
    Me.Label1 = New System.Windows.Forms.Label()
    Me.enabletsa = New System.Windows.Forms.CheckBox()
    Me.certserial = New System.Windows.Forms.TextBox()
    Me.Label2 = New System.Windows.Forms.Label()
    Me.choosecert = New System.Windows.Forms.Button()
    Me.certdetail = New System.Windows.Forms.TextBox()
    Me.Label3 = New System.Windows.Forms.Label()
    Me.siglocation = New System.Windows.Forms.TextBox()
    Me.Label4 = New System.Windows.Forms.Label()
    Me.contact = New System.Windows.Forms.TextBox()
    Me.Label5 = New System.Windows.Forms.Label()
    Me.hashalgo = New System.Windows.Forms.ComboBox()
    Me.Label6 = New System.Windows.Forms.Label()
    Me.Label7 = New System.Windows.Forms.Label()
    Me.reason = New System.Windows.Forms.ComboBox()
    Me.CRL = New System.Windows.Forms.CheckBox()
    Me.Label8 = New System.Windows.Forms.Label()
    Me.SigFormat = New System.Windows.Forms.ComboBox()
    Me.Label9 = New System.Windows.Forms.Label()
    Me.SignatureText = New System.Windows.Forms.TextBox()
    Me.TextSettings = New System.Windows.Forms.ComboBox()
    Me.Label10 = New System.Windows.Forms.Label()
    Me.TableLayoutPanel1.SuspendLayout()
    CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'TableLayoutPanel1
    '
    Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.TableLayoutPanel1.ColumnCount = 2
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
    Me.TableLayoutPanel1.Location = New System.Drawing.Point(453, 403)
    Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4)
    Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
    Me.TableLayoutPanel1.RowCount = 1
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.TableLayoutPanel1.Size = New System.Drawing.Size(195, 36)
    Me.TableLayoutPanel1.TabIndex = 0
    '
    'OK_Button
    '
    Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
    Me.OK_Button.Location = New System.Drawing.Point(4, 4)
    Me.OK_Button.Margin = New System.Windows.Forms.Padding(4)
    Me.OK_Button.Name = "OK_Button"
    Me.OK_Button.Size = New System.Drawing.Size(89, 28)
    Me.OK_Button.TabIndex = 0
    Me.OK_Button.Text = "OK"
    '
    'Cancel_Button
    '
    Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
    Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.Cancel_Button.Location = New System.Drawing.Point(101, 4)
    Me.Cancel_Button.Margin = New System.Windows.Forms.Padding(4)
    Me.Cancel_Button.Name = "Cancel_Button"
    Me.Cancel_Button.Size = New System.Drawing.Size(89, 28)
    Me.Cancel_Button.TabIndex = 1
    Me.Cancel_Button.Text = "Cancel"
    '
    'PictureBox1
    '
    Me.PictureBox1.BackColor = System.Drawing.Color.White
    Me.PictureBox1.Location = New System.Drawing.Point(449, 38)
    Me.PictureBox1.Margin = New System.Windows.Forms.Padding(4)
    Me.PictureBox1.Name = "PictureBox1"
    Me.PictureBox1.Size = New System.Drawing.Size(194, 110)
    Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
    Me.PictureBox1.TabIndex = 1
    Me.PictureBox1.TabStop = False
    '
    'signimage
    '
    Me.signimage.AutoSize = True
    Me.signimage.Location = New System.Drawing.Point(446, 18)
    Me.signimage.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.signimage.Name = "signimage"
    Me.signimage.Size = New System.Drawing.Size(179, 20)
    Me.signimage.TabIndex = 2
    Me.signimage.Text = "Signature Appearance:"
    '
    'ChooseImage
    '
    Me.ChooseImage.Location = New System.Drawing.Point(449, 156)
    Me.ChooseImage.Margin = New System.Windows.Forms.Padding(4)
    Me.ChooseImage.Name = "ChooseImage"
    Me.ChooseImage.Size = New System.Drawing.Size(194, 31)
    Me.ChooseImage.TabIndex = 3
    Me.ChooseImage.Text = "Choose Image"
    Me.ChooseImage.UseVisualStyleBackColor = True
    '
    'tsa
    '
    Me.tsa.Location = New System.Drawing.Point(21, 364)
    Me.tsa.Margin = New System.Windows.Forms.Padding(4)
    Me.tsa.Name = "tsa"
    Me.tsa.Size = New System.Drawing.Size(408, 26)
    Me.tsa.TabIndex = 4
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(18, 344)
    Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(197, 20)
    Me.Label1.TabIndex = 5
    Me.Label1.Text = "Time Stamping Authority:"
    '
    'enabletsa
    '
    Me.enabletsa.AutoSize = True
    Me.enabletsa.Location = New System.Drawing.Point(21, 308)
    Me.enabletsa.Margin = New System.Windows.Forms.Padding(4)
    Me.enabletsa.Name = "enabletsa"
    Me.enabletsa.Size = New System.Drawing.Size(199, 24)
    Me.enabletsa.TabIndex = 6
    Me.enabletsa.Text = "Enable Time Stamping"
    Me.enabletsa.UseVisualStyleBackColor = True
    '
    'certserial
    '
    Me.certserial.Location = New System.Drawing.Point(231, 136)
    Me.certserial.Margin = New System.Windows.Forms.Padding(4)
    Me.certserial.Name = "certserial"
    Me.certserial.Size = New System.Drawing.Size(193, 26)
    Me.certserial.TabIndex = 7
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.Location = New System.Drawing.Point(228, 115)
    Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(255, 20)
    Me.Label2.TabIndex = 8
    Me.Label2.Text = "Signing Certificate Serialnumber:"
    '
    'choosecert
    '
    Me.choosecert.Location = New System.Drawing.Point(21, 68)
    Me.choosecert.Margin = New System.Windows.Forms.Padding(4)
    Me.choosecert.Name = "choosecert"
    Me.choosecert.Size = New System.Drawing.Size(408, 31)
    Me.choosecert.TabIndex = 9
    Me.choosecert.Text = "Choose signing certificate"
    Me.choosecert.UseVisualStyleBackColor = True
    '
    'certdetail
    '
    Me.certdetail.Location = New System.Drawing.Point(21, 38)
    Me.certdetail.Margin = New System.Windows.Forms.Padding(4)
    Me.certdetail.Name = "certdetail"
    Me.certdetail.Size = New System.Drawing.Size(408, 26)
    Me.certdetail.TabIndex = 10
    '
    'Label3
    '
    Me.Label3.AutoSize = True
    Me.Label3.Location = New System.Drawing.Point(228, 171)
    Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(147, 20)
    Me.Label3.TabIndex = 11
    Me.Label3.Text = "Signature Reason:"
    '
    'siglocation
    '
    Me.siglocation.Location = New System.Drawing.Point(231, 244)
    Me.siglocation.Margin = New System.Windows.Forms.Padding(4)
    Me.siglocation.Name = "siglocation"
    Me.siglocation.Size = New System.Drawing.Size(193, 26)
    Me.siglocation.TabIndex = 14
    '
    'Label4
    '
    Me.Label4.AutoSize = True
    Me.Label4.Location = New System.Drawing.Point(228, 224)
    Me.Label4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label4.Name = "Label4"
    Me.Label4.Size = New System.Drawing.Size(154, 20)
    Me.Label4.TabIndex = 13
    Me.Label4.Text = "Signature Location:"
    '
    'contact
    '
    Me.contact.Location = New System.Drawing.Point(231, 306)
    Me.contact.Margin = New System.Windows.Forms.Padding(4)
    Me.contact.Name = "contact"
    Me.contact.Size = New System.Drawing.Size(193, 26)
    Me.contact.TabIndex = 16
    '
    'Label5
    '
    Me.Label5.AutoSize = True
    Me.Label5.Location = New System.Drawing.Point(228, 286)
    Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label5.Name = "Label5"
    Me.Label5.Size = New System.Drawing.Size(148, 20)
    Me.Label5.TabIndex = 15
    Me.Label5.Text = "Signature Contact:"
    '
    'hashalgo
    '
    Me.hashalgo.FormattingEnabled = True
    Me.hashalgo.Location = New System.Drawing.Point(21, 136)
    Me.hashalgo.Name = "hashalgo"
    Me.hashalgo.Size = New System.Drawing.Size(193, 28)
    Me.hashalgo.TabIndex = 17
    '
    'Label6
    '
    Me.Label6.AutoSize = True
    Me.Label6.Location = New System.Drawing.Point(18, 115)
    Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label6.Name = "Label6"
    Me.Label6.Size = New System.Drawing.Size(206, 20)
    Me.Label6.TabIndex = 18
    Me.Label6.Text = "Signature Hash Algorithm:"
    '
    'Label7
    '
    Me.Label7.AutoSize = True
    Me.Label7.Location = New System.Drawing.Point(18, 18)
    Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label7.Name = "Label7"
    Me.Label7.Size = New System.Drawing.Size(212, 20)
    Me.Label7.TabIndex = 19
    Me.Label7.Text = "Signing Certificate Subject:"
    '
    'reason
    '
    Me.reason.FormattingEnabled = True
    Me.reason.Location = New System.Drawing.Point(231, 191)
    Me.reason.Name = "reason"
    Me.reason.Size = New System.Drawing.Size(193, 28)
    Me.reason.TabIndex = 20
    '
    'CRL
    '
    Me.CRL.AutoSize = True
    Me.CRL.Location = New System.Drawing.Point(21, 226)
    Me.CRL.Margin = New System.Windows.Forms.Padding(4)
    Me.CRL.Name = "CRL"
    Me.CRL.Size = New System.Drawing.Size(217, 24)
    Me.CRL.TabIndex = 21
    Me.CRL.Text = "Include CRL in Signature"
    Me.CRL.UseVisualStyleBackColor = True
    '
    'Label8
    '
    Me.Label8.AutoSize = True
    Me.Label8.Location = New System.Drawing.Point(18, 171)
    Me.Label8.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label8.Name = "Label8"
    Me.Label8.Size = New System.Drawing.Size(203, 20)
    Me.Label8.TabIndex = 22
    Me.Label8.Text = "Internal Signature Format:"
    '
    'SigFormat
    '
    Me.SigFormat.FormattingEnabled = True
    Me.SigFormat.Location = New System.Drawing.Point(21, 191)
    Me.SigFormat.Name = "SigFormat"
    Me.SigFormat.Size = New System.Drawing.Size(193, 28)
    Me.SigFormat.TabIndex = 23
    '
    'Label9
    '
    Me.Label9.AutoSize = True
    Me.Label9.Location = New System.Drawing.Point(446, 198)
    Me.Label9.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label9.Name = "Label9"
    Me.Label9.Size = New System.Drawing.Size(96, 20)
    Me.Label9.TabIndex = 24
    Me.Label9.Text = "Image Text:"
    '
    'SignatureText
    '
    Me.SignatureText.Location = New System.Drawing.Point(449, 218)
    Me.SignatureText.Margin = New System.Windows.Forms.Padding(4)
    Me.SignatureText.Multiline = True
    Me.SignatureText.Name = "SignatureText"
    Me.SignatureText.Size = New System.Drawing.Size(194, 113)
    Me.SignatureText.TabIndex = 25
    '
    'TextSettings
    '
    Me.TextSettings.FormattingEnabled = True
    Me.TextSettings.Location = New System.Drawing.Point(449, 364)
    Me.TextSettings.Name = "TextSettings"
    Me.TextSettings.Size = New System.Drawing.Size(194, 28)
    Me.TextSettings.TabIndex = 26
    '
    'Label10
    '
    Me.Label10.AutoSize = True
    Me.Label10.Location = New System.Drawing.Point(446, 344)
    Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.Label10.Name = "Label10"
    Me.Label10.Size = New System.Drawing.Size(102, 20)
    Me.Label10.TabIndex = 27
    Me.Label10.Text = "TextSettings"
    '
    'SignatureSettings
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.CancelButton = Me.Cancel_Button
    Me.ClientSize = New System.Drawing.Size(663, 453)
    Me.Controls.Add(Me.Label10)
    Me.Controls.Add(Me.TextSettings)
    Me.Controls.Add(Me.SignatureText)
    Me.Controls.Add(Me.Label9)
    Me.Controls.Add(Me.SigFormat)
    Me.Controls.Add(Me.Label8)
    Me.Controls.Add(Me.CRL)
    Me.Controls.Add(Me.reason)
    Me.Controls.Add(Me.Label7)
    Me.Controls.Add(Me.Label6)
    Me.Controls.Add(Me.hashalgo)
    Me.Controls.Add(Me.contact)
    Me.Controls.Add(Me.Label5)
    Me.Controls.Add(Me.siglocation)
    Me.Controls.Add(Me.Label4)
    Me.Controls.Add(Me.Label3)
    Me.Controls.Add(Me.certdetail)
    Me.Controls.Add(Me.choosecert)
    Me.Controls.Add(Me.Label2)
    Me.Controls.Add(Me.certserial)
    Me.Controls.Add(Me.enabletsa)
    Me.Controls.Add(Me.Label1)
    Me.Controls.Add(Me.tsa)
    Me.Controls.Add(Me.ChooseImage)
    Me.Controls.Add(Me.signimage)
    Me.Controls.Add(Me.PictureBox1)
    Me.Controls.Add(Me.TableLayoutPanel1)
    Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.Margin = New System.Windows.Forms.Padding(4)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "SignatureSettings"
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Digital PAdES Signature Settings"
    Me.TopMost = True
    Me.TableLayoutPanel1.ResumeLayout(False)
    CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents OK_Button As System.Windows.Forms.Button
  Friend WithEvents Cancel_Button As System.Windows.Forms.Button
  Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
  Friend WithEvents signimage As System.Windows.Forms.Label
  Friend WithEvents ChooseImage As System.Windows.Forms.Button
  Friend WithEvents tsa As System.Windows.Forms.TextBox
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents enabletsa As System.Windows.Forms.CheckBox
  Friend WithEvents certserial As System.Windows.Forms.TextBox
  Friend WithEvents Label2 As System.Windows.Forms.Label
  Friend WithEvents choosecert As System.Windows.Forms.Button
  Friend WithEvents certdetail As System.Windows.Forms.TextBox
  Friend WithEvents Label3 As System.Windows.Forms.Label
  Friend WithEvents siglocation As System.Windows.Forms.TextBox
  Friend WithEvents Label4 As System.Windows.Forms.Label
  Friend WithEvents contact As System.Windows.Forms.TextBox
  Friend WithEvents Label5 As System.Windows.Forms.Label
  Friend WithEvents hashalgo As System.Windows.Forms.ComboBox
  Friend WithEvents Label6 As System.Windows.Forms.Label
  Friend WithEvents Label7 As System.Windows.Forms.Label
  Friend WithEvents reason As System.Windows.Forms.ComboBox
  Friend WithEvents CRL As System.Windows.Forms.CheckBox
  Friend WithEvents Label8 As System.Windows.Forms.Label
  Friend WithEvents SigFormat As System.Windows.Forms.ComboBox
  Friend WithEvents Label9 As System.Windows.Forms.Label
  Friend WithEvents SignatureText As System.Windows.Forms.TextBox
  Friend WithEvents TextSettings As System.Windows.Forms.ComboBox
  Friend WithEvents Label10 As System.Windows.Forms.Label

End Class
