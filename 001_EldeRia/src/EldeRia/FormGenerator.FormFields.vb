' Builds PDF form fields through a SelravioPDFNewLib object. CreateFormField registers a field of
' a given kind on a page, places it, sets its value, caption, description, alignment, required
' flag and maximum text length, and returns the new field index or 0. SetFormFieldProperties then
' takes that index and reads styling keys from one INI section through ReadINIProperty over two
' INIDatei objects, applying choices, font, border, colors, checkbox style, font size and
' text-field options. Both methods run under On Error Resume Next and check Err.Number around the
' conversions whose outcome decides what is applied. Index 0 means no field, and both skip their
' work for it.
Namespace EldeRia
Partial Public Class FormGenerator

#Region "PrivateMethods"
    ''' <summary>
    ''' Applies INI-driven appearance and behaviour to an existing field, doing nothing unless Index
    ''' is above 0 and IniSection is non-empty; pixelwidth and MaxTextLen are accepted but not read
    ''' here.
    ''' </summary>
    Private Sub SetFormFieldProperties(ByVal Index As Integer, ByRef PDF As SelravioPDFNewLib, ByRef MasterIni As INIDatei, ByRef PDFIni As INIDatei, ByRef IniSection As String, ByRef isComp As String, Optional ByRef pixelwidth As Double = 0, Optional ByRef MaxTextLen As String = "")
        ' Any runtime error, such as CInt on non-numeric text, sets Err and continues with the
        ' next statement, so the Err.Clear/Err.Number pairs below decide whether a converted value
        ' is used.
        On Error Resume Next
        If Index > 0 And IniSection <> "" Then
            ' Both INI objects are switched to Unicode, no-retry reading before any key is read,
            ' so every property below is read in that mode.
            PDFIni.UseUniCode = True
            PDFIni.DoNotRetryWhenRead = True
            MasterIni.UseUniCode = True
            MasterIni.DoNotRetryWhenRead = True
            Dim dblID As Integer = 0
            ' All spaces are removed from the font name and background color, so "Times Roman"
            ' becomes "TimesRoman".
            Dim strFontName As String = Trim(Replace(ReadINIProperty(MasterIni, PDFIni, IniSection, "font", ""), " ", ""))
            Dim strBackColor As String = Trim(Replace(ReadINIProperty(MasterIni, PDFIni, IniSection, "BackColor", ""), " ", ""))
            ' An empty BackColor falls back to the bgcolor key.
            If Trim(strBackColor) = "" Or strBackColor Is Nothing Then
                strBackColor = Trim(Replace(ReadINIProperty(MasterIni, PDFIni, IniSection, "bgcolor", ""), " ", ""))
            End If
            Dim strBorderColor As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "BorderColor", "")
            Dim strFormFontColor As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "FormFontColor", "")
            Dim strBorderStyle As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "BorderStyle", "")
            Dim strBorderWidth As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "BorderWidth", "")
            Dim strFieldText As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "value", "")
            Dim strCheckBoxStyle As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "CheckBoxStyle", "")
            Dim strFormFont As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "FormFont", "")
            Dim strFormFontsize As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "FormFontsize", "")
            Dim strMultiline As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "Multiline", "")
            Dim strisFileSelect As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "isFileSelect", "")
            Dim strisPassword As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "isPassword", "")
            Dim strDoNotSpellCheck As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "DoNotSpellCheck", "")
            Dim strDoNotScroll As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "DoNotScroll", "")
            Dim fontid As Integer = -1
            Dim strFieldBold As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "bold", "")
            Dim strFieldItalics As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "italics", "")
            Dim strFieldSelect As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "selection", "")
            Dim strFieldType As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "blocktype", "")
            Dim strChoices As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "Choices", "")
            ' ChoiceType defaults to "2" when the key gives nothing.
            Dim strChoiceType As String = ReadINIProperty(MasterIni, PDFIni, IniSection, "ChoiceType", "2")
            If strChoices Is Nothing Then strChoices = ""
            ' For blocktype "drop" with no Choices key, the list comes from the "text" key and the
            ' initial value from "selection"; a list holding a comma or a pipe sets ChoiceType to
            ' "2".
            If strChoices Is Nothing Or Trim(strChoices) = "" Then
                If LCase(Trim(strFieldType)) = "drop" Then
                    'SELECT CHOICE
                    strChoices = ReadINIProperty(MasterIni, PDFIni, IniSection, "text", "")
                    If Not Trim(strChoices) = "" Then
                        strFieldText = ReadINIProperty(MasterIni, PDFIni, IniSection, "selection", "")
                        If InStr(strChoices, ",") > 0 Or InStr(strChoices, "|") > 0 Then
                            strChoiceType = "2"
                        Else
                            'SINGLE SELECT CHOICE !!
                        End If
                    Else
                        'NO CHOICES FOR SELECT CHOICE !!
                    End If
                Else
                    'NO CHOICES !!
                End If
            End If
            ' Choices are attached for every blocktype except exactly "radio"; this comparison is
            ' case-sensitive and untrimmed, unlike the later ones.
            If Not strFieldType = "radio" Then
                If strChoices <> "" Then
                    Call PDF.AddFormFieldChoices(Index, strChoices, strChoiceType)
                End If
            End If
            If Not strFontName Is Nothing Then
                If Not strFontName = "" Then
                    ' dblID is set to -9, outside 0 to 13, so the numeric-font branch is not taken
                    ' and a non-empty font name is always looked up by name.
                    dblID = -9
                    If dblID > -1 And dblID < 14 Then
                        strFormFont = CStr(dblID)
                    Else
                        'Font by Name
                        If Trim(strFieldBold) = "1" Or Trim(strFieldItalics) = "1" Then
                            If InStr(strFontName, "[") > 0 Then
                                strFontName = Trim(Split(strFontName, "[")(0))
                            End If
                            If Trim(strFieldBold) = "1" And Not Trim(strFieldItalics) = "1" Then
                                strFontName &= " [Bold]"
                            End If
                            If Not Trim(strFieldBold) = "1" And Trim(strFieldItalics) = "1" Then
                                strFontName &= " [Italic]"
                            End If
                            If Trim(strFieldBold) = "1" And Trim(strFieldItalics) = "1" Then
                                strFontName &= " [BoldItalic]"
                            End If
                        End If
                        ' When the field has a value it is passed to SelectDocFont with the name;
                        ' the returned fontid is used further down to choose the field's font.
                        If Trim(strFieldText) = "" Then
                            'Font by Name Without Choice
                            fontid = PDF.SelectDocFont(strFontName, False, "", False, False)
                        Else
                            'Font by Name WITH Choice
                            fontid = PDF.SelectDocFont(strFontName, False, strFieldText, False, False)
                            fontid = PDF.SelectDocFont(strFontName, False, strFieldText, False, False)
                        End If
                    End If
                End If
            End If
            ' Missing border width or style become "0", so a field without border keys gets no
            ' border call.
            If strBorderWidth Is Nothing Then strBorderWidth = "0"
            If strBorderStyle Is Nothing Then strBorderStyle = "0"
            If strBorderWidth = "" Then strBorderWidth = "0"
            If strBorderStyle = "" Then strBorderStyle = "0"

            ' If CInt fails inside the If condition, Resume Next continues into the If body, so
            ' the inner Err.Number test is what stops SetFormFieldBorderStyle for non-numeric
            ' widths.
            Err.Clear()
            If Not CInt(strBorderWidth) <= 0 Then
                If Err.Number = 0 Then Call PDF.SetFormFieldBorderStyle(Index, strBorderStyle, strBorderWidth)
            End If
            ' An empty FormFontColor falls back to the TextColor key.
            If strFormFontColor Is Nothing Or strFormFontColor = "" Then strFormFontColor = ReadINIProperty(MasterIni, PDFIni, IniSection, "TextColor", "")
            ' Colors are passed to the library as raw strings and only when non-blank.
            If Not Trim(strBackColor) = "" Then Call PDF.SetFormFieldBackgroundColor(Index, strBackColor)
            If Not Trim(strBorderColor) = "" Then Call PDF.SetFormFieldBorderColor(Index, strBorderColor)
            If Not Trim(strFormFontColor) = "" Then Call PDF.SetFormFieldColor(Index, strFormFontColor)
            ' Non-drop fields always get a checkbox style: empty, non-numeric or above 7 becomes
            ' "2" for radio and "0" otherwise, so "9" on a checkbox becomes "0".
            If Not LCase(Trim(strFieldType)) = "drop" Then
                If strCheckBoxStyle Is Nothing Then
                    If Trim(LCase(strFieldType)) = "radio" Then
                        strCheckBoxStyle = "2"
                    Else
                        strCheckBoxStyle = "0"
                    End If
                End If
                If strCheckBoxStyle = "" Then
                    If Trim(LCase(strFieldType)) = "radio" Then
                        strCheckBoxStyle = "2"
                    Else
                        strCheckBoxStyle = "0"
                    End If
                End If
                Err.Clear()
                ' Storing the CInt result back into the string normalises it, for example " 3"
                ' becomes "3".
                strCheckBoxStyle = CInt(strCheckBoxStyle)
                If Err.Number <> 0 Then
                    If Trim(LCase(strFieldType)) = "radio" Then
                        strCheckBoxStyle = "2"
                    Else
                        strCheckBoxStyle = "0"
                    End If
                End If
                If CInt(strCheckBoxStyle) > 7 Then
                    If Trim(LCase(strFieldType)) = "radio" Then
                        strCheckBoxStyle = "2"
                    Else
                        strCheckBoxStyle = "0"
                    End If
                End If
                Call PDF.FormFieldCheckBoxStyle(Index, strCheckBoxStyle)
            End If
            ' Font size comes from FormFontsize, then Fontsize, then "0"; every branch below calls
            ' FormFieldFontSize, so a size is always set.
            If strFormFontsize Is Nothing Then
                strFormFontsize = "0"
            End If
            Err.Clear()
            If strFormFontsize Is Nothing Or Trim(strFormFontsize) = "" Then
                strFormFontsize = ReadINIProperty(MasterIni, PDFIni, IniSection, "Fontsize", "0")
            End If
            If strFormFontsize Is Nothing Then
                strFormFontsize = "0"
            End If
            If strFormFontsize = "" Then
                strFormFontsize = "0"
            End If
            ' For "abc", CInt fails, Resume Next enters this block with Err set, and "0" is sent;
            ' zero or negative sizes also send "0".
            If CInt(strFormFontsize) > 0 Then
                If Err.Number = 0 Then
                    Call PDF.FormFieldFontSize(Index, strFormFontsize)
                Else
                    Call PDF.FormFieldFontSize(Index, "0")
                End If
            Else
                Call PDF.FormFieldFontSize(Index, "0")
            End If
            ' A font chosen by name (fontid 0 or more) wins; otherwise a numeric FormFont under 14
            ' is kept and anything else, such as "20" or "x", becomes "0".
            If fontid < 0 Then
                If strFormFont Is Nothing Then strFormFont = "0"
                Err.Clear()
                strFormFont = CInt(strFormFont)
                If Err.Number = 0 Then
                    If CInt(strFormFont) < 14 Then
                        'Set DocFont
                    Else
                        strFormFont = "0"
                        'Set DocFont
                    End If
                Else
                    strFormFont = "0"
                    'Set DocFont
                End If
            Else
                strFormFont = CStr(fontid)
                'FONT BY NAME !!
            End If
            Call PDF.FormFieldFontID(Index, strFormFont)
            ' Flags accept "1", "y", "true" or "yes", letters in any case. File select takes
            ' precedence over password, which takes precedence over isComp and the plain text
            ' parameters.
            If (strisFileSelect = "1" Or LCase(strisFileSelect) = "y" Or LCase(strisFileSelect) = "true" Or LCase(strisFileSelect) = "yes") Then
                'File Select Field !!
                Call PDF.FormFieldIsFileSelect(Index)
            Else
                If (strisPassword = "1" Or LCase(strisPassword) = "y" Or LCase(strisPassword) = "true" Or LCase(strisPassword) = "yes") Then
                    'Password Field !!
                    Call PDF.FormFieldIsPassword(Index)
                Else
                    ' isComp "1" sends fixed text parameters (0, 1, 1) and SetFormFieldAsComp with
                    ' "1", ignoring the Multiline, DoNotSpellCheck and DoNotScroll keys.
                    If Trim(isComp) = "1" Then
                        Call PDF.FormFieldTextParameter(Index, 0, 1, 1)
                        Call PDF.SetFormFieldAsComp(Index, "1")
                    Else
                        ' Drop fields receive no text parameters.
                        If Not Trim(LCase(strFieldType)) = "drop" Then
                            Call PDF.FormFieldTextParameter(Index, strMultiline, strDoNotSpellCheck, strDoNotScroll)
                        Else
                            Dim strProcSET As String = ""
                            strProcSET = strProcSET
                        End If
                    End If
                End If
            End If
            ' All four newline markers are turned into CRLF before the value is written, so
            ' "A@@vblf@@B" is stored as two lines.
            If Not Trim(strFieldText) = "" Then
                'Setting Text
                strFieldText = Replace(strFieldText, "@@vblf@@", vbCrLf)
                strFieldText = Replace(strFieldText, "@@vbcr@@", vbCrLf)
                strFieldText = Replace(strFieldText, "@@vbcrlf@@", vbCrLf)
                strFieldText = Replace(strFieldText, "@@vblfcr@@", vbCrLf)
                Call PDF.SetFormFieldValue(Index, strFieldText, False, -1, False, True, False, False)
            End If
        End If
        ' Err is cleared so no error state from this method reaches the caller.
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Returns the index from NewFormField, or 0 when the type or page is invalid or creation
    ''' failed; Title and FieldGroup are ByRef, so generated names flow back to the caller.
    ''' </summary>
    Private Function CreateFormField(ByRef PDF As SelravioPDFNewLib, ByVal FFType As String, ByVal Page As Integer, ByRef Title As String, ByVal Description As String, ByVal Top As Double, ByVal Left As Double, ByVal Height As Double, ByVal Width As Double, ByVal Alignment As String, ByVal Value As String, ByVal Caption As String, ByVal TextAsComp As String, ByVal MaxTextLen As String, ByVal IsRequired As String, Optional ByVal IsChecked As Boolean = False, Optional ByRef FieldGroup As String = "", Optional ByVal UseFont As String = "", Optional ByVal Visible As Boolean = True) As Integer
        On Error Resume Next
        CreateFormField = 0
        Dim ItemType As Integer = 1 'Ascii
        Dim Index As Integer = 0
        ' A blank Title is replaced by an 8-character string built from PlainHelper.GUIDstr with
        ' spaces, hyphens, '#' and brackets removed.
        If Trim(Title) = "" Or Title Is Nothing Then
            Title = PlainHelper.GUIDstr
            Title = Replace(Title, " ", "")
            Title = Replace(Title, "-", "")
            Title = Replace(Title, "#", "")
            Title = Replace(Title, "[", "")
            Title = Replace(Title, "]", "")
            Title = Strings.Left(Title, 8)
        End If

        ' A blank FieldGroup gets a generated name the same way.
        If Trim(FieldGroup) = "" Or FieldGroup Is Nothing Then
            FieldGroup = PlainHelper.GUIDstr
            FieldGroup = Replace(FieldGroup, " ", "")
            FieldGroup = Replace(FieldGroup, "-", "")
            FieldGroup = Replace(FieldGroup, "#", "")
            FieldGroup = Replace(FieldGroup, "[", "")
            FieldGroup = Replace(FieldGroup, "]", "")
            FieldGroup = Strings.Left(FieldGroup, 8)
        End If

        ' Nothing is created without a non-blank type and a page of 1 or more; the method then
        ' returns 0.
        If Not Trim(FFType) = "" And Page > 0 And Not Trim(Title) = "" Then
            Err.Clear()
            ' A positive numeric FFType is used as the type code directly; the keyword checks
            ' below then override it, later matches winning, so "dropdown" gives 5 and "checkbox"
            ' gives 3.
            If CInt(FFType) > 0 Then
                If Err.Number = 0 Then
                    ItemType = CInt(FFType)
                End If
            End If
            If InStr(LCase(FFType), LCase("text")) > 0 Then ItemType = 1
            If InStr(LCase(FFType), LCase("button")) > 0 Then ItemType = 2
            If InStr(LCase(FFType), LCase("checkbox")) > 0 Then ItemType = 3
            If InStr(LCase(FFType), LCase("check")) > 0 Then ItemType = 3
            If InStr(LCase(FFType), LCase("radio")) > 0 Then ItemType = 4
            If InStr(LCase(FFType), LCase("choice")) > 0 Then ItemType = 5
            If InStr(LCase(FFType), LCase("drop")) > 0 Then ItemType = 5
            If InStr(LCase(FFType), LCase("down")) > 0 Then ItemType = 5
            If InStr(LCase(FFType), LCase("signature")) > 0 Then ItemType = 6
            If InStr(LCase(FFType), LCase("parent")) > 0 Then ItemType = 7
            Title = Trim(Title)
            Err.Clear()
            IsRequired = Trim(IsRequired)
            ' Invisible fields are created as not required.
            If Not Visible Then IsRequired = "0"
            Index = PDF.NewFormField(Title, ItemType, FieldGroup, IsRequired, Value, UseFont)
            ' When NewFormField returns 0 with an error set, its description is kept in
            ' _lastError.
            If Index = 0 Then
                If Not Err.Number = 0 Then
                    _lastError = "Create Form Field Error: " & Err.Description
                End If
            End If
            Err.Clear()
            If Index > 0 Then
                If Visible Then
                    PDF.SetFormFieldVisible(Index)
                Else
                    PDF.SetFormFieldInVisible(Index)
                End If
                PDF.SetFormFieldPage(Index, Page)
                PDF.SetFormFieldPrintable(Index)
                ' Radio items are not given a title here.
                If Not ItemType = 4 Then
                    'SET RADIO NAME OF EACH RADIO ITEM
                    PDF.SetFormFieldTitle(Index, Title)
                End If
                ' A checkbox or radio with a non-blank value is made square, so 12 high by 40 wide
                ' becomes 12 by 12; the checkbox value is then forced to "Off" before positioning.
                If (ItemType = 3 Or ItemType = 4) And Not Trim(Value) = "" Then Width = Height 'SQUARE CHECK BOX
                If ItemType = 3 Then Value = "Off"
                Call PDF.SetFormFieldPosition(Index, Left, Top, Width, Height)
                IsRequired = Trim(IsRequired)
                If Visible Then
                    ' The required flag is sent only for visible fields and only when it is "1" or
                    ' "0"; signature, button, checkbox and parent types are forced to "0".
                    If IsRequired = "1" Or IsRequired = "0" Then
                        If ItemType = 6 Then IsRequired = "0" 'SIGNATURE FIELD CANNOT BE REQUIRED
                        If ItemType = 2 Then IsRequired = "0" 'BUTTON CANNOT BE A REQUIRED FIELD
                        If ItemType = 3 Then IsRequired = "0" 'CHECKBOX IS NOT REQUIRED
                        If ItemType = 7 Then IsRequired = "0" 'A GROUPPARENT IS NOT A REQUIRED FIELD
                        Call PDF.SetFormFieldRequired(Index, IsRequired)
                    End If
                End If
                ' The value is written as both current and default value for every type except
                ' choice (5) and radio (4), after the same newline-marker replacement used for INI
                ' values.
                If Not Trim(Value) = "" Then
                    If Not ItemType = 5 Then 'CHOICE ITEMS SET WITH "SELECTED" SPEC!!
                        If Not ItemType = 4 Then
                            'SET RADIO VALUE OF EACH RADIO ITEM
                            Value = Replace(Value, "@@vblf@@", vbCrLf)
                            Value = Replace(Value, "@@vbcr@@", vbCrLf)
                            Value = Replace(Value, "@@vbcrlf@@", vbCrLf)
                            Value = Replace(Value, "@@vblfcr@@", vbCrLf)
                            If Not Value Is Nothing Then
                                Call PDF.SetFormFieldValue(Index, Value, False, -1, False, True, False, False)
                                Call PDF.SetFormFieldDefaultValue(Index, Value)
                            End If
                        End If
                    End If
                End If
                If Not Trim(Caption) = "" Then
                    If Not Caption Is Nothing Then
                        Call PDF.SetFormFieldCaption(Index, Caption)
                    End If
                End If
                If Not Trim(Description) = "" Then
                    If Not Description Is Nothing Then
                        Call PDF.SetFormFieldDescription(Index, Description)
                    End If
                End If
                ' The three alignment checks run in order and later matches override earlier ones:
                ' "left" or "0" gives 0, "right" or "2" gives 2, "center", "centre", "middle" or
                ' "1" gives 1, so "left center" ends at 1.
                If InStr(LCase(Alignment), LCase("Left")) > 0 Or Trim(Alignment) = "0" Then Call PDF.SetFormFieldAlignment(Index, 0)
                If InStr(LCase(Alignment), LCase("Right")) > 0 Or Trim(Alignment) = "2" Then Call PDF.SetFormFieldAlignment(Index, 2)
                If InStr(LCase(Alignment), LCase("center")) > 0 Or InStr(LCase(Alignment), LCase("centre")) > 0 Or InStr(LCase(Alignment), LCase("middle")) > 0 Or Trim(Alignment) = "1" Then Call PDF.SetFormFieldAlignment(Index, 1)
                Err.Clear()
                ' For text fields only, a positive MaxTextLen is applied; an empty or non-numeric
                ' one makes CInt fail, Resume Next enters the body, and the Err.Number test skips
                ' it. TextAsComp is applied only alongside a valid length and only when it is "0"
                ' or "1".
                If ItemType = 1 Then
                    'TextBox
                    If CInt(MaxTextLen) > 0 Then
                        If Err.Number = 0 Then
                            Call PDF.SetMaxTextLen(Index, MaxTextLen)
                            TextAsComp = Trim(TextAsComp)
                            If TextAsComp = "0" Or TextAsComp = "1" Then
                                Call PDF.SetFormFieldAsComp(Index, TextAsComp)
                            End If
                        End If
                    Else
                        Err.Clear()
                    End If
                End If
            End If
        End If
        ' The index is returned whether creation succeeded or not, so callers treat 0 as failure.
        CreateFormField = Index 'Return Index

        Err.Clear()
    End Function
#End Region

End Class
End Namespace
