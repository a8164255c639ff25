' Draws a form into a PDF from INI sections: each section whose name is a non-negative integer can
' become a line, box, image, text block, button or form field, with its own position, colours and
' font. RenderFields reads the mother form's INI in a first pass and the form's own INI in a
' second, resolving most properties from the section, then from a Global section, then from a
' fixed default. Helpers such as ReadINIProperty, CreateTextBlock, CreateFormField and CreateLabel
' do the drawing, while this method resolves values and picks the helper per block type. It also
' writes generated titles, group ids, cleaned HTML and upgraded post URLs back into the INI files,
' and carries LastFont and PostURLCache from one section to the next.
Imports System.IO
Imports EldeRia.EldeRia.PlainHelper
Imports SelravioBouncyCastle.iTextSharp.text.pdf

Namespace EldeRia
Partial Public Class FormGenerator

    ''' <summary>
    ''' Renders the numbered sections of MasterIni and then of PDFIni into PDF. UniqueID is handed
    ''' to each button. Motherform is ByRef, so a caller who leaves it blank gets back
    ''' _UniqueMasterFormID. Passing no_submitbutton "1" suppresses submit buttons whatever the INI
    ''' says; any other value lets the Global nosubmitbutton key decide. Both INI objects are
    ''' changed in place: Unicode mode, the retry flag and several written-back keys.
    ''' </summary>
    Private Sub RenderFields(ByRef PDF As SelravioPDFNewLib, ByRef MasterIni As INIDatei, ByRef PDFIni As INIDatei, Optional ByRef UniqueID As String = "", Optional ByRef Motherform As String = "", Optional ByRef no_submitbutton As String = "0")
        ' Any runtime error jumps to the next statement instead of leaving the method, so risky
        ' conversions below are followed by Err.Number checks. A failed assignment leaves its
        ' variable at the previous value.
        On Error Resume Next
        Dim SectionName As String
        Dim RawSection As String
        Dim Page As String
        Dim Top As String
        Dim totalheight As String
        Dim Left As String
        Dim Right As String
        Dim TotalWidth As String
        Dim Bottom As String
        Dim FontName As String
        Dim Fontsize As String
        Dim LastFont As String
        Dim MappedFont As String = ""
        Dim justify As String = ""
        Dim SectionsList() As String
        Dim PagesArray() As String
        Dim PageNumber As String
        Dim calcheight As Double
        Dim calcwidth As Double
        Dim idx As Integer
        Dim i As Integer
        Dim [type] As String
        Dim Title As String
        Dim Description As String
        Dim GroupID As String
        Dim Text As String
        Dim Caption As String
        Dim Checked As String
        Dim isCompulsory As String
        Dim maxchar As String
        Dim Required As String
        Dim alignment As String
        Dim predefinedsearch As String
        Dim Err_description As String
        Dim BoldText As String
        Dim ItalicText As String
        Dim TextColor As String
        Dim bgcolor As String
        Dim LabelColor As String
        Dim Language As String
        Dim imgpath As String
        Dim INIDatei_Form As INIDatei
        Dim INIDatei_PDF As INIDatei
        ' Keys of sections already handled, with one collection per pass, so a section name listed
        ' twice for the same file is rendered once. Keys are the lower-cased, trimmed raw names
        ' including brackets.
        Dim MasterSectionsDone As Microsoft.VisualBasic.Collection
        Dim FormSectionsDone As Microsoft.VisualBasic.Collection
        Dim FullLabel As String
        Dim LabelResult As Object

        Dim top_d As Double
        Dim left_d As Double
        Dim Twidth_d As Double
        Dim Height_d As Double
        Dim Right_d As Double
        Dim Bottom_d As Double
        Dim linewidth As Double
        Dim linecolor As String
        Dim LineBgColor As String
        Dim startx As Double
        Dim starty As Double
        Dim endx As Double
        Dim endy As Double
        Dim HTMLBoldFont As String
        Dim HTMLItalicFont As String
        Dim HTMLBoldItalicFont As String
        Dim InttextBlock As Integer

        Dim ButtonBackgroundColor As String
        Dim PostURL As String
        Dim action As String
        Dim ButtonFontSize As Double
        Dim ForceSSL As Boolean
        Dim ForceSSLSetting As String
        Dim ButtonPage As Integer

        Dim output_str_fieldtype As String
        Dim output_str_value As String
        Dim FieldFont As String
        Dim FieldFontSize As String
        Dim LabelLeft As String
        Dim LabelRight As String
        Dim LabelTop As String
        Dim LabelBottom As String
        Dim LabelFont As String
        Dim LabelFontSize As String

        Dim is_html As Boolean
        Dim singletextoneheight As Double
        Dim required_double_lines As Integer
        Dim singletextrequiredtextwidth As Double
        Dim singletextrequiredfieldwidth As Double
        Dim tstr_Replace1 As String
        Dim singletextrequiredheight As Double
        Dim singletexttopmargin As Double
        Dim singletextblockheight As Double
        Dim singletextbktopmargin As Double
        Dim singletextoffset As Double

        Dim LabelIsHtml As Boolean
        Dim Intern_FormFieldID As Integer
        Dim FieldDesignDescendHeight As Double
        Dim tstr_Left As Double
        Dim tstr_Height As Double
        Dim tstr_Width As Double
        Dim tstr_Top As Double

        ' Every working value starts empty so nothing is Nothing on first use; the per-section
        ' values are cleared again inside the loop.
        SectionsList = {}
        SectionName = ""
        Page = ""
        INIDatei_Form = Nothing
        INIDatei_PDF = Nothing
        Title = ""
        GroupID = ""
        output_str_fieldtype = ""
        output_str_value = ""
        alignment = ""
        totalheight = ""
        Top = ""
        TotalWidth = ""
        Right = ""
        Left = ""
        Description = ""
        Caption = ""
        isCompulsory = ""
        maxchar = ""
        Required = ""
        [type] = ""
        Text = ""
        LabelColor = ""
        TextColor = ""
        bgcolor = ""
        Bottom = ""
        BoldText = ""
        ItalicText = ""
        LastFont = ""
        Checked = ""
        MasterSectionsDone = New Microsoft.VisualBasic.Collection
        FormSectionsDone = New Microsoft.VisualBasic.Collection
        Language = ""

        'Falls ein Formular nicht alle Felder enth?lt, kann es mit Motherform erganzt werden
        'Die Felder aus der MasterIni werden dann ? gerendert
        'MasterIni enth?lt die felder der Mutterform
        'PDFIni enth?lt die Felder der eigentlichen Form

        Dim TemporaryFormFieldID As Integer
        ' A throwaway text field named "@t@" is placed on page 1 before any real field; it is
        ' deleted at the end when its ID is positive.
        TemporaryFormFieldID = Me.CreateFormField(PDF, "text", 1, "@t@", "", 1, 1, 1, 1, "", "", "", False, 0, "0", False, "", "", True)

        ' Both INI objects are switched to Unicode with no read retries before any section is
        ' read, and they keep these settings after the call.
        MasterIni.UseUniCode = True
        MasterIni.DoNotRetryWhenRead = True

        PDFIni.UseUniCode = True
        PDFIni.DoNotRetryWhenRead = True

        ' Keeps the mother form ID in step: a non-blank Motherform fills an empty
        ' _UniqueMasterFormID, and a blank Motherform is overwritten from it, which the caller
        ' sees through ByRef. Example: Motherform "" with _UniqueMasterFormID "M1" comes back as
        ' "M1".
        If Trim(Motherform) <> "" Then
            If Trim(_UniqueMasterFormID) = "" Then _UniqueMasterFormID = Motherform
        Else
            Motherform = _UniqueMasterFormID
        End If

        ' Working copy of the submit switch. Once it holds "1" it is never re-read, so a caller's
        ' "1" cannot be undone by the INI.
        Dim no_submit = no_submitbutton

        ' Pass 1 renders the mother form's sections and pass 2 the form's own, so mother-form
        ' content is added to the PDF before the form's content.
        For idx = 1 To 2

            ' In each pass exactly one of INIDatei_Form and INIDatei_PDF is set, and the two are
            ' handed as a pair to ReadINIProperty for section keys. Global fallbacks always pass
            ' both MasterIni and PDFIni.
            Select Case idx
                Case 1
                    SectionsList = MasterIni.SectionList("")
                    INIDatei_Form = MasterIni
                    INIDatei_PDF = Nothing
                Case 2
                    SectionsList = PDFIni.SectionList("")
                    INIDatei_Form = Nothing
                    INIDatei_PDF = PDFIni
            End Select

            ' Unless it is already "1", the switch is re-read from PDFIni's Global section on each
            ' pass. Any value other than "1" leaves submit buttons enabled.
            If no_submit <> "1" Then

                no_submit = Trim(PDFIni.WertLesen("Global", "nosubmitbutton"))

            End If

            ' Language comes from PDFIni only, defaults to "e", and is handed to every button.
            Language = PDFIni.WertLesen("Global", "language", "e")

            ' Price and recipient are stored as public custom info on the PDF only when they are
            ' non-blank. Both passes read the same PDFIni values, so the second pass sets them
            ' again unchanged.
            Dim g_price As String = Trim(PDFIni.WertLesen("Global", "price", , , , ""))
            Dim g_recipient As String = Trim(PDFIni.WertLesen("Global", "recipient", , , , ""))

            If g_price <> "" Then PDF.SetPublicCustomInfo("price", g_price)
            If g_recipient <> "" Then PDF.SetPublicCustomInfo("recipient", g_recipient)

            For Each RawSection In SectionsList
                ' Section names are compared without brackets, e.g. "[ 12 ]" becomes "12".
                SectionName = Trim(Replace(Replace(RawSection, "[", ""), "]", ""))

                ' Only numeric sections carry content. For "Global", CInt fails, Resume Next steps
                ' into the If body, and the Err.Number test stops it there. For "-1" the
                ' comparison is simply false. Clearing first keeps an earlier error from blocking
                ' a valid number.
                Err.Clear()
                If CInt(SectionName) > -1 Then

                    If Err.Number = 0 Then

                        Dim skip As Boolean = False

                        ' Duplicate checks are per pass, so a section number present in both files
                        ' is rendered once from each file.
                        Select Case idx
                            Case 1
                                If MasterSectionsDone.Contains(LCase(Trim(RawSection))) Then
                                    skip = True
                                End If
                            Case 2
                                If FormSectionsDone.Contains(LCase(Trim(RawSection))) Then
                                    skip = True
                                End If
                        End Select

                        If Not skip Then

                            ' The key is recorded before rendering, so a section that fails
                            ' half-way still counts as done.
                            Select Case idx
                                Case 1
                                    MasterSectionsDone.Add(LCase(Trim(RawSection)), LCase(Trim(RawSection)))
                                Case 2
                                    FormSectionsDone.Add(LCase(Trim(RawSection)), LCase(Trim(RawSection)))
                            End Select

                            ' Clears the previous section's values so a key missing here never
                            ' inherits them; FontName and Fontsize are instead overwritten by
                            ' their reads further down.
                            GroupID = ""
                            Title = ""
                            output_str_fieldtype = ""
                            output_str_value = ""
                            alignment = ""
                            totalheight = ""
                            Top = ""
                            TotalWidth = ""
                            Left = ""
                            Bottom = ""
                            Description = ""
                            Caption = ""
                            maxchar = ""
                            isCompulsory = ""
                            Required = ""
                            [type] = ""
                            LabelColor = ""
                            TextColor = ""
                            Right = ""
                            BoldText = ""
                            ItalicText = ""
                            Checked = ""

                            ' bold and italics enable a style only when they are "1". justify is
                            ' passed through unchanged to CreateTextBlock.
                            BoldText = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "bold", "")
                            ItalicText = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "italics", "")
                            justify = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "justify", "")
                            ' BlockType picks the renderer: line, box, image, text, button, or one
                            ' of the field types Form, drop, check and radio. A section without it
                            ' is treated as "Form".
                            [type] = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "BlockType", "Form")
                            ' The field name comes from "Name" and falls back to "title".
                            Title = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "Name", "")

                            If Title Is Nothing Or Trim(Title) = "" Then Title = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "title", "")
                            ' "&nbsp;" alone becomes empty; otherwise each occurrence becomes a
                            ' space, e.g. "A&nbsp;B" gives "A B". The same rule applies to text,
                            ' descriptions, values and captions below.
                            If InStr(Title, "&nbsp;") > 0 Then
                                If Title = "&nbsp;" Then Title = ""
                                Title = Replace(Title, "&nbsp;", " ")
                            End If

                            ' A section titled hiddenattachments, in any case, takes this branch,
                            ' so it produces no drawing and no field in the PDF.
                            If Title.Trim().ToLower() = "hiddenattachments" Then
                                ' Attachments wurden als anh?ngsel in der PDF Lib eingebettet und werden beim Parsing des XFDF als hidden attachments geliefert.
                                ' Dieser Block bildet die Aufname der Attachments im Form ab ohne die eigentlichen Attachments in die erneut erzeugte PDF Datei einzubetten.
                                ' Dadurch werden die hidden Attachments auch in den XFDF aufgenommen
                                skip = True

                            Else
                                ' Dieser Block deckt die Normale Entwicklung ab bei der kein hiddenattachment Feld wie oben beschriebenen existiert.
                                ' Dieser Codeblock ist ausschlie?lich f?r Weiterverarbeitung ohne hidden attachments
                                GroupID = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "groupid", "")

                                TextColor = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "TextColor", "")
                                ' Colours fall back from the section to Global, and the label
                                ' colour finally falls back to the text colour.
                                If Trim(TextColor) = "" Then TextColor = ReadINIProperty(MasterIni, PDFIni, "Global", "TextColor", "")
                                bgcolor = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "bgcolor", "")
                                If Trim(bgcolor) = "" Then bgcolor = ReadINIProperty(MasterIni, PDFIni, "Global", "bgcolor", "")
                                ' A white background counts as none: "#FFFFFF" or "ffffff" leave
                                ' bgcolor empty, so no fill colour is handed on.
                                If LCase(Trim(bgcolor)) = "#ffffff" Or LCase(Trim(bgcolor)) = "ffffff" Then bgcolor = ""

                                LabelColor = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "LabelColor", "")
                                If Trim(LabelColor) = "" Then LabelColor = ReadINIProperty(MasterIni, PDFIni, "Global", "LabelColor", "")
                                If Trim(LabelColor) = "" Then LabelColor = TextColor


                                ' Page may list several pages, e.g. "1, 3" splits into "1" and
                                ' "3". With no value anywhere the block goes on page 1.
                                Page = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "page", "")
                                If Page = "" Then Page = ReadINIProperty(MasterIni, PDFIni, "global", "page", "")
                                If Page = "" Then Page = "1"
                                PagesArray = Split(Replace(Page, " ", ""), ",")

                                'Top ermitteln
                                Top = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "top", "")
                                ' Coordinates grow upwards, so top is the larger y and bottom the
                                ' smaller. A missing Bottom becomes the marker "0.001", which the
                                ' height calculation below treats as absent.
                                If Top = "" Then Top = ReadINIProperty(MasterIni, PDFIni, "global", "top", "")
                                If Top = "" Then Top = "0"

                                'Bottom ermitteln
                                Bottom = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "Bottom", "")
                                If Bottom = "" Then Bottom = ReadINIProperty(MasterIni, PDFIni, "global", "Bottom", "")
                                If Bottom = "" Then Bottom = "0.001"

                                'H?he berechnen aus Bottom -Top
                                Err.Clear()
                                ' Height is Top - Bottom when both are usable, e.g. Top 700 and
                                ' Bottom 680 give "20". A zero or negative result leaves
                                ' totalheight empty, so the explicit height key is used instead.
                                If Top <> "" And Bottom <> "" And Bottom <> "0.001" Then
                                    If Str2Double(Top) > -1 And Str2Double(Bottom) > -1 Then
                                        If Err.Number = 0 Then
                                            calcheight = Str2Double(Top) - Str2Double(Bottom)
                                            If calcheight > 0 Then
                                                ' The Double is stored in a String, so it stays text
                                                ' until Str2Double converts it back below.
                                                totalheight = Str2Double(Top) - Str2Double(Bottom)
                                                If Err.Number <> 0 Then
                                                    totalheight = ""
                                                    Err.Clear()
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                ' The explicit height key is the fallback when Top - Bottom gave
                                ' nothing. A final "0" means no height, which later stops form
                                ' fields and labels from being created.
                                If totalheight = "" Or totalheight = "0" Then
                                    'H?he ermitteln
                                    totalheight = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "height", "")
                                    If totalheight = "" Then totalheight = ReadINIProperty(MasterIni, PDFIni, "global", "height", "")
                                    If totalheight = "" Then totalheight = "0"

                                End If


                                'Left ermitteln
                                Left = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "left", "")
                                If Left = "" Then Left = ReadINIProperty(MasterIni, PDFIni, "global", "left", "")
                                If Left = "" Then Left = "0"

                                'Right ermitteln
                                Right = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "right", "")
                                If Right = "" Then Right = ReadINIProperty(MasterIni, PDFIni, "global", "right", "")
                                If Right = "" Then Right = "0"

                                Err.Clear()
                                ' Width is Right - Left when Right is set and not "0", e.g. Left
                                ' 100 and Right 300 give "200"; otherwise the width key is read.
                                If Right <> "" And Left <> "" And Right <> "0" Then
                                    If Str2Double(Right) > -1 And Str2Double(Left) > -1 Then
                                        If Err.Number = 0 Then
                                            calcwidth = Str2Double(Right) - Str2Double(Left)
                                            If calcwidth > 0 Then
                                                TotalWidth = Str2Double(Right) - Str2Double(Left)
                                                If Err.Number <> 0 Then
                                                    TotalWidth = ""
                                                    Err.Clear()
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                Err.Clear()

                                ' A width still "0" after every fallback means no form field or
                                ' label is created for this section, since both require a positive
                                ' width.
                                If TotalWidth = "" Or TotalWidth = "0" Then
                                    'Breite ermitteln
                                    TotalWidth = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "width", "")
                                    If TotalWidth = "" Then TotalWidth = ReadINIProperty(MasterIni, PDFIni, "global", "width", "")
                                    If TotalWidth = "" Then TotalWidth = "0"

                                End If

                                ' Numeric copies of the resolved geometry, used by the renderers
                                ' below.
                                top_d = Str2Double(Top)
                                left_d = Str2Double(Left)
                                Twidth_d = Str2Double(TotalWidth)
                                Height_d = Str2Double(totalheight)
                                Right_d = Str2Double(Right)
                                Bottom_d = Str2Double(Bottom)


                                imgpath = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "ImagePath", "")

                                linewidth = 0


                                linecolor = ""

                                ' Line and box blocks share linewidth, which defaults to 1, and
                                ' linecolor; linecolor is handed only to AddBox.
                                If LCase(Trim([type])) = LCase(Trim("line")) Or LCase(Trim([type])) = LCase(Trim("box")) Then
                                    linewidth = Str2Double(ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "linewidth", "1"))
                                    linecolor = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "linecolor", "")
                                End If

                                If LCase(Trim([type])) = LCase(Trim("line")) Then
                                    ' Line endpoints come straight from the section, default to 0,
                                    ' and are absolute coordinates independent of top and left.
                                    startx = Str2Double(ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "startx", "0"))
                                    starty = Str2Double(ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "starty", "0"))
                                    endx = Str2Double(ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "endx", "0"))
                                    endy = Str2Double(ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "endy", "0"))
                                    ' AddLine receives the section's bgcolor as its colour, with
                                    ' "0" as the default.
                                    LineBgColor = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "bgcolor", "0")

                                    ' A zero-length or all-zero line is rebuilt as a horizontal
                                    ' bar across the block: from left to left+width at the
                                    ' vertical middle, as thick as the block is high. Example:
                                    ' left 50, width 200, top 700, height 4 gives (50,698) to
                                    ' (250,698) with width 4.
                                    If (startx = endx And starty = endy) Or (startx = 0 And starty = 0 And endy = 0 And endx = 0) Then
                                        'Heuristic
                                        startx = left_d
                                        endx = startx + Twidth_d
                                        starty = top_d - Height_d / 2
                                        endy = starty
                                        linewidth = Height_d
                                    End If

                                    ' Page is passed as the raw string, so a comma list reaches
                                    ' AddLine unchanged, unlike text blocks, which loop over
                                    ' PagesArray.
                                    AddLine(PDF, Page, startx, starty, endx, endy, linewidth, LineBgColor, Title, top_d)

                                End If

                                If LCase(Trim([type])) = LCase(Trim("box")) Then
                                    Dim fillcolor As String
                                    fillcolor = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "fillcolor", "")
                                    ' A box takes the block rectangle, the line settings and an
                                    ' optional fillcolor that defaults to empty.
                                    AddBox(PDF, Page, left_d, top_d, Height_d, Twidth_d, linewidth, linecolor, fillcolor)
                                End If

                                ' Images are drawn only from a path to an existing file. A
                                ' missing, empty or Nothing path is logged and nothing is drawn.
                                If LCase(Trim([type])) = LCase(Trim("image")) Then
                                    If Not imgpath Is Nothing Then
                                        If imgpath <> "" Then
                                            If File.Exists(imgpath) = True Then
                                                AddPicture(PDF, imgpath, Page, left_d, top_d, Height_d, Twidth_d, Title)
                                            Else
                                                DotNetLogging("File does not exist: " & imgpath)
                                            End If
                                        Else
                                            DotNetLogging("Picpath is empty")
                                        End If
                                    Else
                                        DotNetLogging("Picpath is nothing")
                                    End If
                                End If


                                ' Each font name goes through PDFCache.FontMapping. The mapped
                                ' name replaces it unless it is blank or "none", so unmapped fonts
                                ' keep their INI name.
                                FontName = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "Font", "")


                                If Trim(FontName) <> "" Then
                                    MappedFont = ""
                                    MappedFont = Trim(PDFCache.FontMapping(Trim(FontName)))
                                    If Not (MappedFont Is Nothing) And Trim(MappedFont) <> "" And Trim(LCase(MappedFont)) <> "none" Then FontName = MappedFont
                                    MappedFont = ""

                                End If


                                ' The three HTML fonts are resolved the same way and are handed to
                                ' CreateTextBlock for tagged text.
                                HTMLBoldFont = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "HTMLBoldFont", "")

                                If Trim(HTMLBoldFont) <> "" Then
                                    MappedFont = ""
                                    MappedFont = Trim(PDFCache.FontMapping(Trim(HTMLBoldFont)))
                                    If Not (MappedFont Is Nothing) And Trim(MappedFont) <> "" And Trim(LCase(MappedFont)) <> "none" Then HTMLBoldFont = MappedFont
                                    MappedFont = ""
                                End If

                                HTMLItalicFont = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "HTMLItalicFont", "")

                                If Trim(HTMLItalicFont) <> "" Then
                                    MappedFont = ""
                                    MappedFont = Trim(PDFCache.FontMapping(Trim(HTMLItalicFont)))
                                    If Not (MappedFont Is Nothing) And Trim(MappedFont) <> "" And Trim(LCase(MappedFont)) <> "none" Then HTMLItalicFont = MappedFont
                                    MappedFont = ""
                                End If


                                HTMLBoldItalicFont = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "HTMLBoldItalicFont", "")

                                If Trim(HTMLBoldItalicFont) <> "" Then
                                    MappedFont = ""
                                    MappedFont = Trim(PDFCache.FontMapping(Trim(HTMLBoldItalicFont)))
                                    If Not (MappedFont Is Nothing) And Trim(MappedFont) <> "" And Trim(LCase(MappedFont)) <> "none" Then HTMLBoldItalicFont = MappedFont
                                    MappedFont = ""
                                End If


                                ' FontSize is read for every block type: buttons use it as their
                                ' font size, and check and radio captions use it for height.
                                Fontsize = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "FontSize", "")

                                ' Text blocks: the text key may hold literal text, HTML, or the
                                ' path of a file whose contents become the text.
                                If LCase(Trim([type])) = LCase(Trim("text")) Then
                                    Text = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "text", "")
                                    If Text Is Nothing Then Text = ""


                                    If Text <> "" Then
                                        Err.Clear()
                                        ' When the file exists its contents replace the path. If
                                        ' reading fails, the assignment does not happen and the
                                        ' path text stays.
                                        If File.Exists(Text) = True Then
                                            If Err.Number = 0 Then Text = File.ReadAllText(Text)
                                        End If
                                        Err.Clear()

                                        Dim htmltext As String = Text

                                        ' Text containing both < and > is cleaned by
                                        ' HTMLFormatter. A changed result is written back to
                                        ' PDFIni in pass 2 only, since INIDatei_PDF is Nothing in
                                        ' pass 1.
                                        If InStr(Text, ">") > 0 And InStr(Text, "<") > 0 Then
                                            Text = HTMLFormatter.CleanUpFormHTML(Text)
                                            If Text <> htmltext Then
                                                If Not INIDatei_PDF Is Nothing Then
                                                    INIDatei_PDF.WertSchreiben(SectionName, "text", Text)
                                                End If
                                            End If
                                        End If

                                    End If

                                    If Text Is Nothing Then Text = ""


                                    ' Blank text creates no text block.
                                    If Text <> "" Then


                                        If InStr(Text, "&nbsp;") > 0 Then
                                            If Text = "&nbsp;" Then Text = ""
                                            Text = Replace(Text, "&nbsp;", " ")
                                        End If

                                        ' Font fallback for text: the section's Font, then Global
                                        ' Font (defaulting to LastFont or "Courier"), then
                                        ' LastFont. LastFont holds the font of the previous text
                                        ' block in this call, so a block without a font keeps the
                                        ' previous one.
                                        If FontName Is Nothing Or Trim(FontName) = "" Then
                                            If Trim(LastFont) <> "" Then
                                                FontName = ReadINIProperty(MasterIni, PDFIni, "Global", "Font", LastFont)
                                            End If
                                        End If

                                        If FontName Is Nothing Or Trim(FontName) = "" Then
                                            FontName = ReadINIProperty(MasterIni, PDFIni, "Global", "Font", "Courier")
                                        End If

                                        If Trim(LastFont) <> "" And Trim(FontName) = "" Then
                                            FontName = LastFont
                                        End If

                                        ' LastFont is saved before the style suffix below is
                                        ' appended.
                                        LastFont = FontName

                                        ' Styles are encoded as a bracketed suffix: any existing
                                        ' "[..]" part is dropped, then " [Bold]", " [Italic]" or "
                                        ' [BoldItalic]" is appended. Example: "Arial [Bold]" with
                                        ' italics=1 becomes "Arial [Italic]". A name already
                                        ' containing "bold" in any case gets no [Bold].
                                        If Trim(BoldText) = "1" And Not (Trim(ItalicText) = "1") Then
                                            If InStr(FontName, "[") > 0 Then FontName = Trim(Split(FontName, "[")(0))
                                            If InStr(LCase(FontName), "bold") = 0 Then FontName = FontName & " [Bold]"
                                        End If


                                        If Not (Trim(BoldText) = "1") And Trim(ItalicText) = "1" Then
                                            If InStr(FontName, "[") > 0 Then FontName = Trim(Split(FontName, "[")(0))
                                            If InStr(LCase(FontName), "italic") = 0 Then FontName = FontName & " [Italic]"
                                        End If

                                        ' For bold plus italic, the suffix is added only when the
                                        ' name contains neither "italic" nor "bold".
                                        If Trim(BoldText) = "1" And Trim(ItalicText) = "1" Then
                                            If InStr(FontName, "[") > 0 Then FontName = Trim(Split(FontName, "[")(0))
                                            If InStr(LCase(FontName), "italic") = 0 Then
                                                If InStr(LCase(FontName), "bold") = 0 Then
                                                    FontName = FontName & " [BoldItalic]"
                                                End If
                                            End If
                                        End If

                                        ' An empty section FontSize falls back to Global FontSize
                                        ' and may stay empty; the size is handed on as text.
                                        If Fontsize Is Nothing Or Trim(Fontsize) = "" Then Fontsize = ReadINIProperty(MasterIni, PDFIni, "Global", "FontSize", "")

                                        ' One text block per listed page number, all with the same
                                        ' rectangle.
                                        For Each PageNumber In PagesArray

                                            If Not PageNumber Is Nothing Then
                                                PageNumber = Trim(PageNumber)
                                                If PageNumber <> "" Then
                                                    ' Page numbers are converted with CInt, and 0 or
                                                    ' negative pages are skipped.
                                                    InttextBlock = CInt(PageNumber)
                                                    If InttextBlock > 0 Then
                                                        CreateTextBlock(PDF, InttextBlock, Text, left_d, top_d, Height_d, Twidth_d, Fontsize, FontName, TextColor, True, HTMLBoldFont, _
                                                                        HTMLItalicFont, HTMLBoldItalicFont, justify, bgcolor)
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If


                                ' Field blocks without a name get an 8-character id from GUIDstr,
                                ' with spaces, dashes, braces and # removed and the rest
                                ' lower-cased, e.g. "{1A2B3C4D-...}" gives "1a2b3c4d". The id is
                                ' written to PDFIni's title key in either pass, so later renders
                                ' reuse it.
                                If LCase(Trim([type])) = LCase(Trim("Form")) Or LCase(Trim([type])) = LCase(Trim("drop")) Or LCase(Trim([type])) = LCase(Trim("check")) Or LCase(Trim([type])) = LCase(Trim("radio")) Then
                                    If Title Is Nothing Or Title = "" Then
                                        Title = GUIDstr
                                        Title = Trim(LCase((Replace(Title, " ", ""))))
                                        Title = Trim(LCase(Replace(Title, "-", "")))
                                        Title = Trim(LCase(Replace(Title, "{", "")))
                                        Title = Trim(LCase(Replace(Title, "}", "")))
                                        Title = Trim(LCase(Replace(Title, "#", "")))
                                        Title = Strings.Left(Title, 8)

                                        If Trim(SectionName) <> "" Then
                                            PDFIni.WertSchreiben(SectionName, "title", Title)
                                        End If

                                    End If
                                End If

                                ' Buttons: the post URL is taken from, in order, a cached URL
                                ' containing "/", a machine-wide registry value, the section's
                                ' PostURL, and finally the Global or Settings PostURL at creation
                                ' time.
                                If LCase(Trim([type])) = LCase(Trim("button")) Then
                                    ButtonBackgroundColor = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "BackgroundColor", "")
                                    PostURL = ""
                                    ' PostURL was just cleared, so whenever the cache has no "/"
                                    ' the registry value is read.
                                    If InStr(PostURLCache, "/") > 0 Then
                                        PostURL = PostURLCache
                                    Else
                                        If LCase(Trim(PostURL)) <> "none" Then
                                            PostURL = Trim(RegistryRW_STR("HKLM\Software\Selravio\Forms\PostURL", True, False))
                                        End If
                                    End If

                                    ' An empty registry result writes "none" into the same
                                    ' registry value. Since "none" has no "/", later calls fall
                                    ' through to the INI below.
                                    If PostURL Is Nothing Or Trim(PostURL) = "" Then
                                        RegistryRW_STR("HKLM\Software\Selravio\Forms\PostURL", True, False) = "none"
                                    End If

                                    ' The section's PostURL is used when no URL containing "/" has
                                    ' been found yet.
                                    If PostURL Is Nothing Or Trim(PostURL) = "" Or InStr(PostURL, "/") < 1 Then
                                        PostURL = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "PostURL", "")
                                        If Not PostURL Is Nothing Then
                                            If PostURL.ToLower().Contains("http://") Then
                                                ForceSSL = False
                                                If Not PostURL.ToLower().Trim().Contains("https:") Then
                                                    ForceSSLSetting = ""
                                                    ForceSSLSetting = RegistryRW_STR("HKLM\Software\Selravio\Forms\FORCESSL", True, False)
                                                    If Not ForceSSLSetting = "1" And Not ForceSSLSetting = "0" Then
                                                        RegistryRW_STR("HKLM\Software\Selravio\Forms\FORCESSL", True, True) = CStr(0)
                                                    End If
                                                    If ForceSSLSetting = "1" Then ForceSSL = True
                                                End If

                                                If ForceSSL Then
                                                    PostURL = PostURL.ToLower().Trim().Replace("http://", "https://")
                                                    If Not INIDatei_PDF Is Nothing Then
                                                        INIDatei_PDF.WertSchreiben("Global", "PostURL", PostURL)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' A URL containing "/" gets a trailing slash and is cached.
                                    ' PostURLCache is not a local, so later buttons, and later
                                    ' calls, use it before any other source.
                                    If InStr(PostURL, "/") > 0 Then
                                        If Not PostURL.EndsWith("/") Then PostURL = PostURL & "/"
                                        PostURLCache = PostURL
                                    End If

                                    ' The button caption comes from text and the action from
                                    ' action; the button font size is the section's FontSize as a
                                    ' number.
                                    Text = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "text", "")
                                    action = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "action", "")
                                    ButtonFontSize = Str2Double(Fontsize)

                                    If InStr(Text, "&nbsp;") > 0 Then
                                        If Text = "&nbsp;" Then Text = ""
                                        Text = Replace(Text, "&nbsp;", " ")
                                    End If

                                    ' With the submit switch at "1", buttons whose action is
                                    ' "submit" or "submitt" are not created at all; buttons with
                                    ' other actions still render.
                                    If no_submit = "1" And (LCase(Trim(action)) = "submit" Or LCase(Trim(action)) = "submitt") Then
                                    Else
                                        For Each PageNumber In PagesArray
                                            If Not PageNumber Is Nothing Then
                                                PageNumber = Trim(PageNumber)
                                                If PageNumber <> "" Then
                                                    ButtonPage = CInt(PageNumber)
                                                    If ButtonPage > 0 Then
                                                        ' Late fallback to the Global and then the Settings
                                                        ' PostURL of the current pass's file.
                                                        If PostURL Is Nothing Or Trim(PostURL) = "" Then PostURL = ReadINIProperty(INIDatei_Form, INIDatei_PDF, "Global", "PostURL", "")
                                                        If PostURL Is Nothing Or Trim(PostURL) = "" Then PostURL = ReadINIProperty(INIDatei_Form, INIDatei_PDF, "Settings", "PostURL", "")

                                                        If PostURL <> "" Then
                                                            If InStr(PostURL, "/") > 0 And InStr(PostURL, ":") > 0 Then
                                                                If Strings.Right(PostURL, 1) <> "/" And InStr(LCase(PostURL), "pdfforms.aspx") < 1 Then PostURL = PostURL & "/"
                                                                If InStr(LCase(PostURL), "pdfforms.aspx") < 1 Then PostURL = PostURL & "pdfforms.aspx"
                                                            End If
                                                        End If

                                                        Err.Clear()
                                                        ' Each button is created on its page with format
                                                        ' "XFDF". An error is kept in Err_description and
                                                        ' the loop continues.
                                                        CreateSubmitButton(PDF, PostURL, Text, left_d, top_d, Height_d, Twidth_d, "XFDF", ButtonFontSize, ButtonPage, Title, action, UniqueID, TextColor, FontName, ButtonBackgroundColor, Language)
                                                        If Err.Number <> 0 Then Err_description = Err.Description
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If

                                ' And binds tighter than Or, so the non-empty Title test applies
                                ' only to Form blocks, and drop, check and radio enter regardless.
                                ' For all four types an empty Title was already replaced above.
                                If Not Title = "" And LCase(Trim([type])) = LCase(Trim("Form")) Or LCase(Trim([type])) = LCase(Trim("drop")) Or LCase(Trim([type])) = LCase(Trim("check")) Or LCase(Trim([type])) = LCase(Trim("radio")) Then
                                    Description = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "description", "")

                                    If InStr(Description, "&nbsp;") > 0 Then
                                        If Description = "&nbsp;" Then Description = ""
                                        Description = Replace(Description, "&nbsp;", " ")
                                    End If


                                    ' The field type defaults to text, and the block type then
                                    ' sets it: drop, check and radio as themselves, and Form
                                    ' always as text.
                                    output_str_fieldtype = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "type", "")
                                    If output_str_fieldtype = "" Then output_str_fieldtype = "text"

                                    If LCase(Trim([type])) = LCase(Trim("drop")) Then output_str_fieldtype = "drop"
                                    If LCase(Trim([type])) = LCase(Trim("check")) Then output_str_fieldtype = "check"
                                    If LCase(Trim([type])) = LCase(Trim("radio")) Then output_str_fieldtype = "radio"

                                    If LCase(Trim([type])) = LCase(Trim("form")) Then
                                        output_str_fieldtype = "text"


                                        ' Fields whose name starts with "today" or "fixedtoday"
                                        ' get a script through addscript; no name matches both
                                        ' prefixes.
                                        If Strings.Left(LCase(Trim(Title)), 5) = "today" Then
                                            addscript(PDF, Title)
                                        End If

                                        If Strings.Left(LCase(Trim(Title)), 10) = "fixedtoday" Then
                                            addscript(PDF, Title)
                                        End If

                                    End If

                                    alignment = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "alignment", "")
                                    If alignment = "" Then alignment = "left"

                                    ' Checkboxes take their value from text, while other fields
                                    ' use value and fall back to text.
                                    If output_str_fieldtype = "check" Then
                                        output_str_value = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "text", "")
                                        Checked = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "checked", "")
                                    Else
                                        output_str_value = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "value", "")
                                        If output_str_value Is Nothing Or Trim(output_str_value) = "" Then output_str_value = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "text", "")
                                    End If

                                    If InStr(output_str_value, "&nbsp;") > 0 Then
                                        If output_str_value = "&nbsp;" Then output_str_value = ""
                                        output_str_value = Replace(output_str_value, "&nbsp;", " ")
                                    End If


                                    ' Caption falls back to description, which is also kept
                                    ' separately in Description.
                                    Caption = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "Caption", "")
                                    If Caption Is Nothing Or Trim(Caption) = "" Then Caption = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "description", "")

                                    If InStr(Caption, "&nbsp;") > 0 Then
                                        If Caption = "&nbsp;" Then Caption = ""
                                        Caption = Replace(Caption, "&nbsp;", " ")
                                    End If

                                    ' checked is read for every field type, replacing the checkbox
                                    ' read above.
                                    Checked = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "checked", "")
                                    isCompulsory = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "isComp", "")
                                    maxchar = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "maxchar", "")

                                    ' isCompulsory and Required are normalised to "0" or "1";
                                    ' anything else becomes "0".
                                    If isCompulsory Is Nothing Or isCompulsory = "" Then isCompulsory = "0"
                                    If Not isCompulsory = "1" And Not isCompulsory = "0" Then isCompulsory = "0"
                                    If maxchar Is Nothing Or maxchar = "" Then maxchar = "0"
                                    ' maxchar must convert with CInt. A value such as "abc" raises
                                    ' an error and becomes "0"; a missing value is also "0".
                                    Err.Clear()
                                    maxchar = CInt(maxchar)
                                    If Err.Number <> 0 Then maxchar = "0"
                                    Err.Clear()
                                    Required = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "Required", "0")
                                    If Required Is Nothing Or Required = "" Then Required = "0"
                                    Required = Trim(Required)
                                    If Not Required = "1" And Not Required = "0" Then Required = "0"

                                    ' The regex key, which defaults to "none", is handed to
                                    ' CreateValidationScript for this field.
                                    predefinedsearch = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "regex", "none")


                                    FieldFont = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "Font", "")
                                    FieldFontSize = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "Fontsize", "")

                                    LabelLeft = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "LabelLeft", "")
                                    LabelRight = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "LabelRight", "")
                                    LabelTop = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "LabelTop", "")
                                    LabelBottom = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "LabelBottom", "")

                                    ' Label font: LabelFont, defaulting to the field's Font, then
                                    ' Global Font, then Global LabelFont, then "Courier". Label
                                    ' size: LabelFontSize, defaulting to the field's Fontsize,
                                    ' then the current pass's Global LabelFontSize.
                                    LabelFont = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "LabelFont", FieldFont)
                                    If LabelFont Is Nothing Or Trim(LabelFont) = "" Then LabelFont = ReadINIProperty(MasterIni, PDFIni, "Global", "Font", "")
                                    If LabelFont Is Nothing Or Trim(LabelFont) = "" Then LabelFont = ReadINIProperty(MasterIni, PDFIni, "Global", "LabelFont", "Courier")

                                    LabelFontSize = ReadINIProperty(INIDatei_Form, INIDatei_PDF, SectionName, "LabelFontSize", FieldFontSize)
                                    If LabelFontSize Is Nothing Or Trim(LabelFontSize) = "" Then LabelFontSize = ReadINIProperty(INIDatei_Form, INIDatei_PDF, "Global", "LabelFontSize", FieldFontSize)

                                    ' Label texts are turned into empty strings so the emptiness
                                    ' tests before CreateLabel work.
                                    If LabelLeft Is Nothing Then LabelLeft = ""
                                    If LabelRight Is Nothing Then LabelRight = ""
                                    If LabelTop Is Nothing Then LabelTop = ""
                                    If LabelBottom Is Nothing Then LabelBottom = ""

                                    Dim optional_button_height As Double = 0

                                    ' Check and radio fields get their value drawn as a separate
                                    ' text block beside the box, and checkboxes are never
                                    ' required.
                                    If output_str_fieldtype = "check" Or output_str_fieldtype = "radio" Then


                                        If output_str_fieldtype = "check" Then Required = "0"

                                        ' With a group id, FindBestHeight for the group can
                                        ' override the height used for the caption and the field.
                                        ' It is looked up in INIDatei_PDF, which is Nothing in
                                        ' pass 1.
                                        If Trim(GroupID) <> "" Then optional_button_height = FindBestHeight(INIDatei_PDF, Trim(GroupID))

                                        ' Applies the same bracketed style suffix as for text
                                        ' blocks to this section's Font, which may be empty here
                                        ' because the text-block fallback chain does not run for
                                        ' fields.
                                        If Trim(BoldText) = "1" And Not Trim(ItalicText) = "1" Then
                                            If InStr(FontName, "[") > 0 Then FontName = Trim(Split(FontName, "[")(0))
                                            If InStr(LCase(FontName), "bold") = 0 Then FontName = FontName & " [Bold]"
                                        End If

                                        If Not Trim(BoldText) = "1" And Trim(ItalicText) = "1" Then
                                            If InStr(FontName, "[") > 0 Then FontName = Trim(Split(FontName, "[")(0))
                                            If InStr(LCase(FontName), "italic") = 0 Then FontName = FontName & " [Italic]"
                                        End If

                                        If Trim(BoldText) = "1" And Trim(ItalicText) = "1" Then
                                            If InStr(FontName, "[") > 0 Then FontName = Trim(Split(FontName, "[")(0))
                                            If InStr(LCase(FontName), "italic") = 0 Then
                                                If InStr(LCase(FontName), "bold") = 0 Then
                                                    FontName = FontName & " [BoldItalic]"
                                                End If
                                            End If
                                        End If

                                        If Not output_str_value Is Nothing Then


                                            If Not output_str_value = "" Then


                                                Dim fontHeight As Double

                                                ' Caption line height is the block height unless the
                                                ' group height exceeds 9. The field itself uses the
                                                ' group height whenever it is above 0.
                                                fontHeight = Height_d
                                                If optional_button_height > 9 Then
                                                    fontHeight = optional_button_height
                                                End If


                                                Dim txtpos As Double = 0
                                                For Each PageNumber In PagesArray
                                                    If Not PageNumber Is Nothing Then
                                                        PageNumber = Trim(PageNumber)
                                                        If PageNumber <> "" Then
                                                            Dim singletextrequiredposx As Double

                                                            Text = output_str_value

                                                            ' Height of one line in the current font and size,
                                                            ' multiplied by the line count further down.
                                                            singletextoneheight = GetTextHeight(PDF, FontName, Fontsize)

                                                            ' Lines are counted first by real CRLF, then by the
                                                            ' markers "@@vbcrlf@@", "@vbcrlf@", "@@vblf@@" and
                                                            ' "@vblf@", stopping at the first that gives 2 or
                                                            ' more; e.g. "Yes@vbcrlf@No" counts 2.
                                                            required_double_lines = Split(Text, vbCrLf).Length
                                                            If (required_double_lines < 2) Then required_double_lines = Split(Text, "@@vbcrlf@@").Length

                                                            If required_double_lines < 2 Then
                                                                required_double_lines = Split(Text, "@vbcrlf@").Length
                                                            End If

                                                            If required_double_lines < 2 Then
                                                                required_double_lines = Split(Text, "@@vblf@@").Length
                                                            End If

                                                            If required_double_lines < 2 Then
                                                                required_double_lines = Split(Text, "@vblf@").Length
                                                            End If

                                                            ' A single line is checked for wrapping: text width
                                                            ' divided by the field width minus 1.2 line heights,
                                                            ' integer part plus 1. Example: text 300, width 200,
                                                            ' fontHeight 10 gives 300/188 = 1.60, so 2 lines.
                                                            ' Double2Str's output is split on either comma or
                                                            ' dot, so both decimal separators work.
                                                            If required_double_lines < 2 Then

                                                                singletextrequiredtextwidth = GetTextWidth(PDF, Text, FontName, Fontsize)

                                                                singletextrequiredfieldwidth = Twidth_d - (fontHeight * 1.2)

                                                                If singletextrequiredfieldwidth < singletextrequiredtextwidth Then
                                                                    tstr_Replace1 = Double2Str(singletextrequiredtextwidth / singletextrequiredfieldwidth, 2)
                                                                    If InStr(tstr_Replace1, ",") > 0 Then
                                                                        tstr_Replace1 = Split(tstr_Replace1, ",")(0)
                                                                        required_double_lines = CInt(tstr_Replace1) + 1
                                                                    Else
                                                                        If InStr(tstr_Replace1, ".") > 0 Then
                                                                            tstr_Replace1 = Split(tstr_Replace1, ".")(0)
                                                                            required_double_lines = CInt(tstr_Replace1) + 1
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If

                                                            If required_double_lines > 1 Then
                                                                singletextoneheight = singletextoneheight * required_double_lines
                                                            End If

                                                            is_html = False

                                                            singletextrequiredposx = left_d


                                                            ' Block height is the largest of FontSize, one line
                                                            ' height times the line count, and the line count
                                                            ' times fontHeight.
                                                            singletextrequiredheight = Str2Double(Fontsize)

                                                            If (singletextoneheight > singletextrequiredheight) Then singletextrequiredheight = singletextoneheight 'sets the minimum height

                                                            If (required_double_lines * fontHeight) > singletextrequiredheight Then singletextrequiredheight = required_double_lines * fontHeight


                                                            singletexttopmargin = top_d + singletextrequiredheight - (fontHeight / 2) - (singletextrequiredheight / 2)

                                                            ' singletextblockheight is the height
                                                            ' CreateTextBlock receives, while the block's top
                                                            ' stays top_d.
                                                            singletextblockheight = singletextrequiredheight

                                                            singletextbktopmargin = top_d - (fontHeight / 2) + (singletextblockheight / 2)

                                                            singletextoffset = (singletextbktopmargin - top_d)


                                                            ' The caption starts 1.5 line heights right of the
                                                            ' box and is narrowed by the same amount, e.g. left
                                                            ' 100 with fontHeight 10 gives x 115 and a width 15
                                                            ' smaller. Either branch passes an empty background
                                                            ' colour.
                                                            If required_double_lines > 1 Then
                                                                CreateTextBlock(PDF, CInt(PageNumber), Text, left_d + (fontHeight * 1.5), top_d, singletextblockheight, Twidth_d - (fontHeight * 1.5), Fontsize, FontName, TextColor, True, HTMLBoldFont, HTMLItalicFont, HTMLBoldItalicFont, justify, "")
                                                            Else
                                                                CreateTextBlock(PDF, CInt(PageNumber), Text, left_d + (fontHeight * 1.5), top_d, singletextblockheight, Twidth_d - (fontHeight * 1.5), Fontsize, FontName, TextColor, True, HTMLBoldFont, HTMLItalicFont, HTMLBoldItalicFont, justify, "")
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If


                                    End If

                                    ' Fields are created once per listed page, and only when the
                                    ' page is above 0 and both height and width are positive.
                                    For Each PageNumber In PagesArray
                                        If Not PageNumber Is Nothing Then
                                            PageNumber = Trim(PageNumber)
                                            If PageNumber <> "" Then
                                                InttextBlock = CInt(PageNumber)
                                                LabelIsHtml = False
                                                If InttextBlock > 0 And Height_d > 0 And Twidth_d > 0 Then
                                                    Dim WriteTitle As Boolean = False
                                                    Dim WriteGroupID As Boolean = False
                                                    If Trim(Title) = "" Or Title Is Nothing Then WriteTitle = True
                                                    ' Names are written back only when empty. A missing
                                                    ' groupid is set to the field's Title, so an
                                                    ' ungrouped radio named "opt1" gets group "opt1".
                                                    If Trim(GroupID) = "" Or GroupID Is Nothing Then WriteGroupID = True

                                                    FieldDesignDescendHeight = Height_d
                                                    If optional_button_height > 0 Then FieldDesignDescendHeight = optional_button_height

                                                    Intern_FormFieldID = 0


                                                    ' Dropdowns get an extra text field named Title &
                                                    ' "_invisible" on the same rectangle. It is created
                                                    ' before the dropdown and receives the same
                                                    ' properties, with False as the last argument where
                                                    ' the real field gets True.
                                                    If output_str_fieldtype = "drop" Then

                                                        Dim InvisibleFormFieldID As Integer
                                                        InvisibleFormFieldID = 0

                                                        InvisibleFormFieldID = Me.CreateFormField(PDF, "text", InttextBlock, Title & "_invisible", Description, top_d, left_d, FieldDesignDescendHeight, Twidth_d, alignment, output_str_value, Caption, isCompulsory, maxchar, "0", False, GroupID, FontName, False)

                                                        If Not InvisibleFormFieldID = 0 Then Me.SetFormFieldProperties(InvisibleFormFieldID, PDF, MasterIni, PDFIni, SectionName, isCompulsory, Twidth_d, maxchar)

                                                    End If

                                                    ' The real field gets the resolved type, value,
                                                    ' caption and flags. A returned ID of 0 means no
                                                    ' field, and validation is attached only for a
                                                    ' non-zero ID.
                                                    Intern_FormFieldID = CreateFormField(PDF, output_str_fieldtype, InttextBlock, Title, Description, top_d, left_d, FieldDesignDescendHeight, Twidth_d, alignment, output_str_value, Caption, isCompulsory, maxchar, Required, False, GroupID, FontName, True)

                                                    If Not Intern_FormFieldID = 0 Then CreateValidationScript(PDF, Intern_FormFieldID, output_str_value, predefinedsearch)

                                                    If WriteGroupID Then
                                                        If Not Trim(SectionName) = "" Then
                                                            PDFIni.WertSchreiben(SectionName, "groupid", Title)
                                                        End If
                                                    End If

                                                    If WriteTitle Then
                                                        If Not Trim(SectionName) = "" Then
                                                            PDFIni.WertSchreiben(SectionName, "title", Title)
                                                        End If
                                                    End If

                                                    ' Further properties are applied to the new field
                                                    ' using both INI files, the section, the compulsory
                                                    ' flag, the width and the maximum length.
                                                    SetFormFieldProperties(Intern_FormFieldID, PDF, MasterIni, PDFIni, SectionName, isCompulsory, Twidth_d, maxchar)

                                                    'Add alternate texts
                                                    If Not LabelBottom = "" Or Not LabelLeft = "" Or Not LabelTop = "" Or Not LabelRight = "" Then
                                                        ' Label positions are 1 top, 2 right, 3 bottom, 4
                                                        ' left, and the number is passed to CreateLabel.
                                                        ' HTML is detected only in the top and bottom
                                                        ' labels; LabelIsHtml is reset per label.
                                                        For i = 1 To 4

                                                            FullLabel = ""
                                                            LabelIsHtml = False

                                                            Select Case i
                                                                Case 3
                                                                    FullLabel = LabelBottom
                                                                    If InStr(FullLabel, "<") > 0 And InStr(FullLabel, ">") > 0 Then LabelIsHtml = True
                                                                Case 4
                                                                    FullLabel = LabelLeft
                                                                Case 1
                                                                    FullLabel = LabelTop
                                                                    If InStr(FullLabel, "<") > 0 And InStr(FullLabel, ">") > 0 Then LabelIsHtml = True
                                                                Case 2
                                                                    FullLabel = LabelRight
                                                            End Select

                                                            If Not FullLabel = "" Then

                                                                ' Each label starts from the field's own rectangle
                                                                ' and is handed the side number i with it.
                                                                tstr_Left = 0
                                                                tstr_Height = 0
                                                                tstr_Width = 0
                                                                tstr_Top = 0

                                                                tstr_Left = left_d
                                                                tstr_Height = Height_d
                                                                tstr_Width = Twidth_d
                                                                tstr_Top = top_d


                                                                ' Labels use LabelFontSize, LabelFont and LabelColor
                                                                ' rather than the field's font and text colour.
                                                                LabelResult = CreateLabel(PDF, InttextBlock, i, FullLabel, tstr_Left, tstr_Height, tstr_Width, tstr_Top, LabelFontSize, LabelFont, LabelColor, LabelIsHtml)


                                                            End If

                                                        Next
                                                    End If

                                                End If

                                            End If

                                        End If
                                    Next

                                End If

                            End If

                        End If

                    End If

                End If

            Next

        Next

        ' The placeholder field created at the start is deleted only when its ID was positive.
        If TemporaryFormFieldID > 0 Then
            PDF.DeleteFormField(TemporaryFormFieldID)
        End If

        ' Clears any error left by Resume Next, so the shared Err object is empty when the method
        ' returns.
        Err.Clear()


    End Sub


End Class
End Namespace
