' Stand-in for the maker's PDF library PeldeRex (PeldeRex.PeldeRex.SelravioPDFNewLib), which can't be
' had here; works over iTextSharp.LGPLv2.Core. This part: form fields, addressed by the index
' NewFormField returns (1, 2, ...). A field waits in memory until the document is next changed or
' saved; the setters act on waiting fields.
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Namespace PeldeRex
    Partial Public Class SelravioPDFNewLib

        Private Class FormField
            ' Kind: 1 text, 2 push button, 3 check box, 4 radio button, 5 choice, 6 signature, 7 parent.
            Public Kind, Page, FontID, Alignment, MaxLen, Options, CheckStyle, BorderStyle As Integer
            Public Title, Group, Value, DefaultValue, Description, Caption, Validation, Script, SubmitURL As String
            Public Left, Top, Width, Height, FontSize, SubmitFlags As Single
            Public BorderWidth As Single = 1
            Public TextColor, BackColor As BaseColor
            Public BorderColor As BaseColor = BaseColor.BLACK
            Public Visible As Boolean = True, Printable As Boolean = True, Done, Deleted, ListBox As Boolean
            Public Choices As String() = {}
        End Class

        Private ReadOnly _fields As New List(Of FormField)

        Private Function Field(ByVal Index As Integer) As FormField
            Return _fields(Index - 1)
        End Function

        Private Shared Function IsOn(ByVal Flag As Object) As Boolean
            Return InStr("|1|y|yes|true|", "|" & LCase(Trim(CStr(Flag))) & "|") > 0
        End Function

        Private Sub SetOption(ByVal Index As Integer, ByVal Flag As Integer, ByVal State As Boolean)
            Field(Index).Options = If(State, Field(Index).Options Or Flag, Field(Index).Options And Not Flag)
        End Sub

        ''' <summary>A new field (Kind 1 text, 2 push button, 3 check box, 4 radio button in radio group
        ''' FieldGroup with export value Value, 5 choice, 6 signature, 7 parent without a widget) on
        ''' page 1; returns its index.</summary>
        Public Function NewFormField(ByVal Title As String, ByVal Kind As Integer, Optional ByVal FieldGroup As String = "", Optional ByVal IsRequired As String = "0", Optional ByVal Value As String = "", Optional ByVal UseFont As String = "") As Integer
            Dim f As New FormField With {.Title = Title, .Kind = Kind, .Group = FieldGroup, .Page = 1, .FontID = FontID(UseFont)}
            If Kind = 4 Then f.Caption = If(Value <> "", Value, Title)
            _fields.Add(f)
            SetFormFieldRequired(_fields.Count, IsRequired)
            Return _fields.Count
        End Function

        ''' <summary>Removes the field (also one already in the document).</summary>
        Public Sub DeleteFormField(ByVal Index As Integer)
            Dim f As FormField = Field(Index)
            If f.Done And Not f.Deleted Then Change(Sub(st) st.AcroFields.RemoveField(f.Title))
            f.Deleted = True
        End Sub

        Public Sub SetFormFieldVisible(ByVal Index As Integer)
            Field(Index).Visible = True
        End Sub

        Public Sub SetFormFieldInVisible(ByVal Index As Integer)
            Field(Index).Visible = False
        End Sub

        Public Sub SetFormFieldPrintable(ByVal Index As Integer)
            Field(Index).Printable = True
        End Sub

        Public Sub SetFormFieldPage(ByVal Index As Integer, ByVal Page As Integer)
            Field(Index).Page = Page
        End Sub

        Public Sub SetFormFieldTitle(ByVal Index As Integer, ByVal Title As String)
            Field(Index).Title = Title
        End Sub

        ''' <summary>The widget's box: upper left corner (Left, Top), Width and Height in points.</summary>
        Public Sub SetFormFieldPosition(ByVal Index As Integer, ByVal Left As Double, ByVal Top As Double, ByVal Width As Double, ByVal Height As Double)
            With Field(Index)
                .Left = CSng(Left) : .Top = CSng(Top) : .Width = CSng(Width) : .Height = CSng(Height)
            End With
        End Sub

        Public Sub SetFormFieldRequired(ByVal Index As Integer, ByVal IsRequired As String)
            SetOption(Index, BaseField.REQUIRED, IsOn(IsRequired))
        End Sub

        ''' <summary>The value: text, selected choice, radio group's selected export value (the last set in
        ''' a group wins), or a check box's state (checked unless "", "Off", "0", "false" or "no").
        ''' The other parameters are not used.</summary>
        Public Sub SetFormFieldValue(ByVal Index As Integer, ByVal Value As String, Optional ByVal Unused1 As Boolean = False, Optional ByVal Unused2 As Integer = -1, Optional ByVal Unused3 As Boolean = False, Optional ByVal Unused4 As Boolean = True, Optional ByVal Unused5 As Boolean = False, Optional ByVal Unused6 As Boolean = False)
            Field(Index).Value = Value
        End Sub

        Public Sub SetFormFieldDefaultValue(ByVal Index As Integer, ByVal Value As String)
            Field(Index).DefaultValue = Value
        End Sub

        ''' <summary>A push button's text; for other fields the tooltip when there is no description.</summary>
        Public Sub SetFormFieldCaption(ByVal Index As Integer, ByVal Caption As String)
            If Field(Index).Kind <> 4 Then Field(Index).Caption = Caption
        End Sub

        ''' <summary>The tooltip (/TU).</summary>
        Public Sub SetFormFieldDescription(ByVal Index As Integer, ByVal Description As String)
            Field(Index).Description = Description
        End Sub

        ''' <summary>0 left, 1 centre, 2 right.</summary>
        Public Sub SetFormFieldAlignment(ByVal Index As Integer, ByVal Alignment As Integer)
            Field(Index).Alignment = Alignment
        End Sub

        Public Sub SetMaxTextLen(ByVal Index As Integer, ByVal MaxTextLen As Integer)
            Field(Index).MaxLen = MaxTextLen
        End Sub

        ''' <summary>"1": a comb field (one box per character; needs a maximum length).</summary>
        Public Sub SetFormFieldAsComp(ByVal Index As Integer, ByVal AsComp As String)
            SetOption(Index, BaseField.COMB, IsOn(AsComp))
        End Sub

        ''' <summary>Choices separated by "|" (or "," when there is no "|"); ChoiceType "1" makes a list
        ''' box, anything else a drop-down.</summary>
        Public Sub AddFormFieldChoices(ByVal Index As Integer, ByVal Choices As String, Optional ByVal ChoiceType As String = "2")
            Field(Index).Choices = Split(Choices, If(InStr(Choices, "|") > 0, "|", ","))
            Field(Index).ListBox = Trim(ChoiceType) = "1"
        End Sub

        ''' <summary>Style 0 solid, 1 dashed, 2 beveled, 3 inset, 4 underline; Width in points.</summary>
        Public Sub SetFormFieldBorderStyle(ByVal Index As Integer, ByVal Style As Integer, ByVal Width As Single)
            Field(Index).BorderStyle = Style
            Field(Index).BorderWidth = Width
        End Sub

        Public Sub SetFormFieldBackgroundColor(ByVal Index As Integer, ByVal Color As String)
            Field(Index).BackColor = ColorOf(Color)
        End Sub

        Public Sub SetFormFieldBorderColor(ByVal Index As Integer, ByVal Color As String)
            Field(Index).BorderColor = ColorOf(Color)
        End Sub

        ''' <summary>The text colour.</summary>
        Public Sub SetFormFieldColor(ByVal Index As Integer, ByVal Color As String)
            Field(Index).TextColor = ColorOf(Color)
        End Sub

        ''' <summary>Mark of a check box or radio button: 1 check, 2 circle, 3 cross, 4 diamond, 5 square,
        ''' 6 star; other values a check.</summary>
        Public Sub FormFieldCheckBoxStyle(ByVal Index As Integer, ByVal Style As Integer)
            Field(Index).CheckStyle = If(Style >= 1 And Style <= 6, Style, RadioCheckField.TYPE_CHECK)
        End Sub

        ''' <summary>Font size in points; 0 sizes the text to the field.</summary>
        Public Sub FormFieldFontSize(ByVal Index As Integer, ByVal FontSize As Single)
            Field(Index).FontSize = FontSize
        End Sub

        ''' <summary>A font ID from SelectDocFont or FontList's order.</summary>
        Public Sub FormFieldFontID(ByVal Index As Integer, ByVal FontID As Integer)
            Field(Index).FontID = FontID
        End Sub

        Public Sub FormFieldIsFileSelect(ByVal Index As Integer)
            SetOption(Index, BaseField.FILE_SELECTION, True)
        End Sub

        Public Sub FormFieldIsPassword(ByVal Index As Integer)
            SetOption(Index, BaseField.PASSWORD, True)
        End Sub

        ''' <summary>Text field flags; each counts as set for "1", "y", "yes" or "true".</summary>
        Public Sub FormFieldTextParameter(ByVal Index As Integer, ByVal Multiline As Object, ByVal DoNotSpellCheck As Object, ByVal DoNotScroll As Object)
            SetOption(Index, BaseField.MULTILINE, IsOn(Multiline))
            SetOption(Index, BaseField.DO_NOT_SPELL_CHECK, IsOn(DoNotSpellCheck))
            SetOption(Index, BaseField.DO_NOT_SCROLL, IsOn(DoNotScroll))
        End Sub

        ''' <summary>A validation script: a non-empty value that does not match the JavaScript regular
        ''' expression (none for "" or "none") is refused with a message. fValue is not used.</summary>
        Public Sub CreateValidationScript(ByVal Index As Integer, ByVal fValue As String, Optional ByVal RegEx As String = "")
            If Trim(RegEx) = "" Or LCase(Trim(RegEx)) = "none" Then Exit Sub
            Field(Index).Validation = "if (event.value != """" && !new RegExp(" & JSString(RegEx) & ").test(event.value)) { app.alert(""Invalid value: "" + event.value); event.rc = false; }"
        End Sub

        ''' <summary>A push button at (Left, Top): action "print" prints, "reset" clears the form, any
        ''' other submits the form to PostURL (with "?id=UniqueID" when given) as SubmitType XFDF, PDF,
        ''' HTML or FDF. Returns False when a submit has no URL. NoPrint keeps it off paper; Language is
        ''' not used.</summary>
        Public Function CreateSubmitButton(ByVal PostURL As String, ByVal ButtonText As String, ByVal Left As Double, ByVal Top As Double, ByVal Height As Double, ByVal Width As Double, Optional ByVal SubmitType As String = "XFDF", Optional ByVal NoPrint As Boolean = False, Optional ByVal FontSize As Double = 14, Optional ByVal Page As Integer = 1, Optional ByVal ButtonName As String = "SelravioFormSaveButton", Optional ByVal Visible As Boolean = True, Optional ByVal ButtonAction As String = "", Optional ByVal UniqueID As String = "", Optional ByVal TextColor As String = "", Optional ByVal TextFont As String = "", Optional ByVal BackColor As String = "", Optional ByVal Language As String = "e") As Boolean
            Dim script As String = ""
            If InStr(LCase(ButtonAction), "print") > 0 Then script = "this.print();"
            If InStr(LCase(ButtonAction), "reset") > 0 Then script = "this.resetForm();"
            If script = "" And Trim(PostURL) = "" Then Return False
            Dim i As Integer = NewFormField(ButtonName, 2, "", "0", "", TextFont)
            SetFormFieldPosition(i, Left, Top, Width, Height)
            With Field(i)
                .Page = Page : .Caption = ButtonText : .FontSize = CSng(FontSize) : .Visible = Visible : .Printable = Not NoPrint
                .TextColor = ColorOf(TextColor) : .BackColor = If(ColorOf(BackColor), BaseColor.LightGray) : .Script = script
                If .FontID < 0 Then .FontID = 4
                If script = "" Then .SubmitURL = PostURL & If(Trim(UniqueID) <> "", "?id=" & Uri.EscapeDataString(Trim(UniqueID)), "")
                Select Case UCase(Trim(SubmitType))
                    Case "PDF" : .SubmitFlags = PdfAction.SUBMIT_PDF
                    Case "HTML" : .SubmitFlags = PdfAction.SUBMIT_HTML_FORMAT
                    Case "FDF" : .SubmitFlags = 0
                    Case Else : .SubmitFlags = PdfAction.SUBMIT_XFDF
                End Select
            End With
            Return True
        End Function

        ''' <summary>Push buttons on pages outside FromPage..ToPage (-1: the last page) go to the last page.</summary>
        Public Sub MoveButtons2LastPage(Optional ByVal FromPage As Integer = 1, Optional ByVal ToPage As Integer = -1)
            MoveFields(True, FromPage, ToPage)
        End Sub

        ''' <summary>The same for all fields but push buttons.</summary>
        Public Sub MoveNoneButtons2LastPage(Optional ByVal FromPage As Integer = 1, Optional ByVal ToPage As Integer = -1)
            MoveFields(False, FromPage, ToPage)
        End Sub

        Private Sub MoveFields(ByVal Buttons As Boolean, ByVal FromPage As Integer, ByVal ToPage As Integer)
            Dim last As Integer = Pages
            If ToPage < 1 Or ToPage > last Then ToPage = last
            For Each f As FormField In _fields
                If (f.Kind = 2) = Buttons And Not f.Done And (f.Page < FromPage Or f.Page > ToPage) Then f.Page = last
            Next
        End Sub

        ' Puts the waiting fields into the document.
        Private Sub AddFields(ByVal st As PdfStamper)
            Dim groups As New Dictionary(Of String, PdfFormField)
            Dim groupPage As New Dictionary(Of String, Integer)
            Dim groupValue As New Dictionary(Of String, String)
            For Each f As FormField In _fields
                If f.Kind = 4 And Not f.Done And f.Value <> "" Then groupValue(f.Group) = f.Value
            Next
            For Each f As FormField In _fields
                If f.Done Or f.Deleted Then Continue For
                f.Done = True
                If f.Page < 1 Or f.Page > st.Reader.NumberOfPages Then Continue For
                Dim box As New Rectangle(f.Left, f.Top - f.Height, f.Left + f.Width, f.Top)
                Dim pf As PdfFormField
                Select Case f.Kind
                    Case 3, 4
                        Dim onValue As String = If(f.Kind = 3, "Yes", f.Caption)
                        Dim rc As New RadioCheckField(st.Writer, box, If(f.Kind = 3, f.Title, Nothing), onValue)
                        Dress(rc, f)
                        rc.CheckType = If(f.CheckStyle > 0, f.CheckStyle, If(f.Kind = 4, RadioCheckField.TYPE_CIRCLE, RadioCheckField.TYPE_CHECK))
                        If f.Kind = 3 Then
                            rc.Checked = InStr("|off|0|false|no||", "|" & LCase(Trim(f.Value)) & "|") = 0
                            pf = rc.CheckField
                        Else
                            If Not groups.ContainsKey(f.Group) Then
                                Dim g As New RadioCheckField(st.Writer, Nothing, f.Group, "")
                                groups(f.Group) = g.GetRadioGroup(True, False)
                                groupPage(f.Group) = f.Page
                            End If
                            If (f.Options And BaseField.REQUIRED) <> 0 Then groups(f.Group).SetFieldFlags(PdfFormField.FF_REQUIRED)
                            rc.Checked = groupValue.ContainsKey(f.Group) AndAlso groupValue(f.Group) = onValue
                            If rc.Checked Then groups(f.Group).ValueAsName = onValue
                            pf = rc.RadioField
                            pf.PlaceInPage = f.Page
                            groups(f.Group).AddKid(pf)
                            Continue For
                        End If
                    Case 2
                        Dim pb As New PushbuttonField(st.Writer, box, f.Title)
                        Dress(pb, f)
                        pb.Text = f.Caption
                        pf = pb.Field
                        If f.SubmitURL <> "" Then pf.Action = PdfAction.CreateSubmitForm(f.SubmitURL, Nothing, CInt(f.SubmitFlags))
                        If f.Script <> "" Then pf.Action = PdfAction.JavaScript(f.Script, st.Writer)
                    Case 5
                        Dim tf As New TextField(st.Writer, box, f.Title)
                        Dress(tf, f)
                        tf.Choices = f.Choices
                        tf.ChoiceSelection = Array.IndexOf(f.Choices, f.Value)
                        pf = If(f.ListBox, tf.GetListField(), tf.GetComboField())
                    Case 6
                        pf = PdfFormField.CreateSignature(st.Writer)
                        pf.FieldName = f.Title
                        pf.SetWidget(box, PdfAnnotation.HighlightInvert)
                        pf.Flags = PdfAnnotation.FLAGS_PRINT
                    Case 7
                        pf = PdfFormField.CreateEmpty(st.Writer)
                        pf.FieldName = f.Title
                    Case Else
                        Dim tf As New TextField(st.Writer, box, f.Title)
                        Dress(tf, f)
                        tf.Text = If(f.Value, "")
                        tf.MaxCharacterLength = f.MaxLen
                        If f.MaxLen < 1 Then tf.Options = tf.Options And Not BaseField.COMB
                        pf = tf.GetTextField()
                End Select
                Finish(pf, f, st)
                st.AddAnnotation(pf, f.Page)
            Next
            For Each g In groups
                st.AddAnnotation(g.Value, groupPage(g.Key))
            Next
        End Sub

        Private Shared Sub Dress(ByVal bf As BaseField, ByVal f As FormField)
            bf.Font = FontOf(f.FontID)
            bf.FontSize = f.FontSize
            bf.Alignment = f.Alignment
            bf.Options = f.Options
            bf.TextColor = f.TextColor
            bf.BackgroundColor = f.BackColor
            bf.BorderColor = f.BorderColor
            bf.BorderWidth = f.BorderWidth
            bf.BorderStyle = f.BorderStyle
            bf.Visibility = If(Not f.Visible, BaseField.HIDDEN, If(f.Printable, BaseField.VISIBLE, BaseField.VISIBLE_BUT_DOES_NOT_PRINT))
        End Sub

        Private Shared Sub Finish(ByVal pf As PdfFormField, ByVal f As FormField, ByVal st As PdfStamper)
            If f.Description <> "" Or f.Caption <> "" Then pf.UserName = If(f.Description <> "", f.Description, f.Caption)
            If f.DefaultValue <> "" And f.Kind <> 3 Then pf.DefaultValueAsString = f.DefaultValue
            If f.Validation <> "" Then pf.SetAdditionalActions(PdfName.V, PdfAction.JavaScript(f.Validation, st.Writer))
        End Sub

    End Class
End Namespace
