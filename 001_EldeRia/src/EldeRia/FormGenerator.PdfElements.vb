' Wraps a PDF library object with the form-building helpers of the partial FormGenerator class:
' drawing lines, boxes, pictures, text blocks and labels, measuring text, adding a submit button,
' validation and document scripts, and mapping standard font names to numeric IDs. Each routine
' runs under On Error Resume Next, so failures show up as default results (0, False, -1) or log
' messages rather than exceptions. FindBestHeight scans an INI description of form blocks and
' keeps a one-entry cache in the class fields FindBestHeightCache and FindBestHeightCacheGroup,
' which persists across calls. Most drawing wrappers skip the library call when the PDF object is
' Nothing or the page value is empty.
Namespace EldeRia
Partial Public Class FormGenerator
#Region "=== Cache FindBestHeight"
#End Region

    ''' <summary>
    ''' Returns the smallest height among check and radio blocks whose groupid matches FieldGroup,
    ''' ignoring case and surrounding spaces, or 0 if none is found. For example, heights 12, 10 and
    ''' 14 give 10. FieldGroup is ByRef and gets trimmed and lowercased in the caller's variable.
    ''' Only a positive result is cached, and a later call for the same group reuses it without
    ''' reading the INI again.
    ''' </summary>
    Private Function FindBestHeight(ByRef PDFINI As INIDatei, ByRef FieldGroup As String) As Double
        On Error Resume Next
        FindBestHeight = 0.0

        Dim sectionName As String
        Dim fieldtype As String
        Dim fieldgroupid As String
        Dim FieldHeight As Double
        Dim bestheight As Double

        bestheight = 0.0

        Dim fieldlist() As String

        ' Gives the cached group a string value so the comparison below has two strings to
        ' compare.
        If FindBestHeightCacheGroup Is Nothing Then FindBestHeightCacheGroup = ""

        ' The cache is used only when it holds a positive height and its group matches the
        ' requested group. A call for a different group rescans the INI and overwrites the cache.
        If FindBestHeightCache > 0# And (Trim(LCase(FindBestHeightCacheGroup)) = Trim(LCase(FieldGroup))) Then
            ' take from cache
            bestheight = FindBestHeightCache
        Else
            fieldlist = PDFINI.SectionList("", Nothing)
            ' Clears any error raised by SectionList, so the check below only sees errors from
            ' testing the list itself.
            Err.Clear()

            ' At least two sections are required. If the list is Nothing, the Length access raises
            ' an error, execution resumes inside the block, and the Err.Number test on the next
            ' line stops it.
            If fieldlist.Length > 1 And FieldGroup IsNot Nothing Then
                If Err.Number = 0 And Not FieldGroup = "" Then
                    FieldGroup = Trim(LCase(FieldGroup))
                    For Each sectionName In fieldlist
                        Err.Clear()
                        ' Only sections whose names convert to a positive number are treated as
                        ' field blocks. When CLng fails, execution still resumes inside this If,
                        ' so the Err.Number check below is what actually skips non-numeric names.
                        If CLng(sectionName) > 0 Then
                            If Err.Number = 0 Then
                                fieldtype = LCase(Trim(PDFINI.WertLesen(sectionName, "blocktype", "", 10240, Nothing, "")))
                                If fieldtype = "check" Or fieldtype = "radio" Then
                                    fieldgroupid = LCase(Trim(PDFINI.WertLesen(sectionName, "groupid", "", 10240, Nothing, "")))
                                    If fieldgroupid = FieldGroup Then
                                        FieldHeight = Str2Double(LCase(Trim(PDFINI.WertLesen(sectionName, "height", "0", 10240, Nothing, ""))), False)
                                        ' The first match seeds bestheight, and after that only
                                        ' smaller heights replace it.
                                        If bestheight = 0.0 Or FieldHeight < bestheight Then bestheight = FieldHeight
                                        If bestheight > 0# Then
                                            ' The cache is refreshed after every qualifying match,
                                            ' so it ends up holding the final minimum whenever
                                            ' that minimum is positive.
                                            FindBestHeightCache = bestheight
                                            FindBestHeightCacheGroup = Trim(LCase(FieldGroup))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        FindBestHeight = bestheight
        Err.Clear()
    End Function

    ''' <summary>
    ''' Returns True only when the library reports that it created the button. Page numbers below 1
    ''' are raised to 1.
    ''' </summary>
    Private Function CreateSubmitButton(ByRef PDF As SelravioPDFNewLib, PostURL As String, Optional ButtonText As String = "Save PDF", Optional BLeft As Double = 0#, Optional BTop As Double = 0#, Optional BHeight As Double = 0#, Optional BWidth As Double = 0#, Optional SubmitType As String = "XFDF", Optional fontsize As Double = 14.0, Optional PageNumber As Integer = 1, Optional ButtonName As String = "SelravioFormSaveButton", Optional ButtonAction As String = "", Optional UniqueID As String = "", Optional textcolor As String = "", Optional TextFont As String = "", Optional bcolor As String = "", Optional Language As String = "e") As Boolean
        On Error Resume Next
        CreateSubmitButton = False
        If PageNumber < 1 Then PageNumber = 1

        ' A non-blank master form ID always replaces the UniqueID passed in by the caller.
        If Trim(_UniqueMasterFormID) <> "" Then UniqueID = _UniqueMasterFormID

        If Not PDF Is Nothing And PageNumber > 0 Then
            If PDF.CreateSubmitButton(PostURL, ButtonText, BLeft, BTop, BHeight, BWidth, SubmitType, False, fontsize, PageNumber, ButtonName, True, ButtonAction, UniqueID, textcolor, TextFont, bcolor, Language) = True Then
                CreateSubmitButton = True
                ' When the button action contains "submit" or "save" in any letter case, the
                ' document is tagged with custom info buttonset=1 so other code can detect it.
                If InStr(LCase(ButtonAction), "submit") > 0 Or InStr(LCase(ButtonAction), "save") > 0 Then
                    PDF.SetCustomInfo("buttonset", "1")
                End If
            End If
        End If
        Err.Clear()
    End Function

    Private Sub CreateValidationScript(ByRef PDF As SelravioPDFNewLib, FormIndex As Integer, fValue As String, Optional regex As String = "")
        On Error Resume Next
        If PDF IsNot Nothing Then
            PDF.CreateValidationScript(FormIndex, fValue, regex)
        End If
        Err.Clear()
    End Sub

    Public Sub SetexpiryDate(ByRef PDF As SelravioPDFNewLib, Optional ExpireDate As String = "12/31/2999", Optional Message As String = "", Optional Title As String = "DocExpiry")
        On Error Resume Next
        ' There is no Nothing check here; a missing PDF object only raises an error, which is then
        ' cleared.
        PDF.SetexpiryDate(ExpireDate, Message, Title)
        Err.Clear()
    End Sub

    Private Sub addscript(ByRef PDF As SelravioPDFNewLib, Title As String)
        On Error Resume Next

        ' Blank or all-space titles are skipped, and no script is added for them.
        If Trim(Title) <> "" Then
            If Err.Number = 0 Then PDF.addscript(Title)
        End If
        Err.Clear()
    End Sub


    Private Sub AddLine(ByRef PDF As SelravioPDFNewLib, ByRef Pages As String, ByRef StartX As Double, ByRef StartY As Double, ByRef EndX As Double, ByRef EndY As Double, Optional ByRef LineWidth As Double = 1.0, Optional ByRef LineColor As String = "000000", Optional ByRef Title As String = "", Optional ftop As Double = 0.0)
        On Error Resume Next
        If PDF IsNot Nothing Then
            If Pages IsNot Nothing Then
                ' When no pages are given, nothing is drawn and no error or log entry is produced.
                If Pages <> "" Then
                    PDF.AddLine(Pages, StartX, StartY, EndX, EndY, LineWidth, LineColor, Title, ftop)
                End If
            End If
        End If
        Err.Clear()
    End Sub

    Private Sub AddBox(ByRef PDF As SelravioPDFNewLib, ByRef Pages As String, ByRef Left As Double, ByRef Top As Double, ByRef Height As Double, ByRef Width As Double, Optional ByRef LineWidth As Double = 1.0, Optional ByRef LineColor As String = "", Optional ByRef FillColor As String = "FFFFFF")
        On Error Resume Next
        If PDF IsNot Nothing Then
            If Pages IsNot Nothing Then
                If Pages <> "" Then
                    ' The library takes Height before Width, in the same order as this wrapper's
                    ' parameters.
                    PDF.AddBox(Pages, Left, Top, Height, Width, LineWidth, LineColor, FillColor)
                End If
            End If
        End If
        Err.Clear()
    End Sub

    Private Sub AddPicture(ByRef PDF As SelravioPDFNewLib, ByRef Filename As String, ByRef Pages As String, ByRef Left As Double, ByRef Top As Double, ByRef Height As Double, ByRef Width As Double, Optional ByRef PictureTitle As String = "")
        On Error Resume Next
        If PDF IsNot Nothing And Filename IsNot Nothing Then
            ' A missing or empty page list defaults to page 1, and because Pages is ByRef the
            ' caller's variable changes too.
            If Pages Is Nothing Then Pages = "1"
            If Pages = "" Then Pages = "1"
            If Pages IsNot Nothing Then
                If Pages <> "" Then
                    If IO.File.Exists(Filename) Then
                        ' Zero geometry is only logged; the picture is still passed to the library
                        ' with those values.
                        If Top = 0.0 And Left = 0.0 And Width = 0.0 And Height = 0.0 Then
                            DotNetLogging("Image size properties not set properly", "")
                        End If
                        If Width = 0.0 Or Height = 0.0 Then
                            DotNetLogging("Image width or height not set properly", "")
                        End If
                        PDF.AddPicture(Filename, Pages, Left, Top, Height, Width, PictureTitle)
                    Else
                        ' A missing file is logged and no picture is added.
                        DotNetLogging("Could not fine file: " & Filename & "in addpicture", "")
                    End If
                Else
                    DotNetLogging("pages variable not set (addpicture)", "")
                End If
            End If
        Else
            DotNetLogging("PDF Object or Filename not set (addpicture)", "")
        End If
        Err.Clear()
    End Sub

    Private Function GetTextBlockHeight(ByRef PDF As SelravioPDFNewLib, ByVal fTop As Double, ByVal TextContent As String) As Double
        On Error Resume Next
        ' If the call fails, for example because PDF is Nothing, execution resumes at End Function
        ' and the function returns 0.
        Return PDF.GetTextBlockHeight(fTop, TextContent)
    End Function

    ''' <summary>
    ''' Returns the library's result, or 0 when PDF is Nothing, the page is below 1, or the text is
    ''' empty or Nothing.
    ''' </summary>
    Private Function CreateTextBlock(ByRef PDF As SelravioPDFNewLib, ByVal Page As Integer, Textcontent As String, Left As Double, Top As Double, Height As Double, Width As Double, Optional ByVal TextFontSize As String = "0", Optional ByVal TextFont As String = "", Optional ByVal TextColor As String = "000000", Optional DoFit2Box As Boolean = True, Optional ByRef HTMLBoldFont As String = "", Optional ByRef HTMLItalicFont As String = "", Optional ByVal HTMLBoldItalicFont As String = "", Optional ByVal justify As String = "", Optional ByVal bgColor As String = "") As Integer
        On Error Resume Next
        CreateTextBlock = 0
        Dim fontsizeValue As Integer = 0

        If Not PDF Is Nothing And Page > 0 Then

            If TextFont Is Nothing Then TextFont = ""
            If TextFontSize Is Nothing Then TextFontSize = "0"
            If TextFontSize = "" Then TextFontSize = "0"

            If HTMLBoldFont Is Nothing Then HTMLBoldFont = ""
            If HTMLItalicFont Is Nothing Then HTMLItalicFont = ""
            If HTMLBoldItalicFont Is Nothing Then HTMLBoldItalicFont = ""

            ' Normalizes the background colour. For example, "#FF FFFF" becomes "FFFFFF", which is
            ' then cleared to mean no background; "nothing" is cleared the same way.
            bgColor = Replace(bgColor, "#", "")
            bgColor = Replace(bgColor, " ", "")
            If LCase(Trim(bgColor)) = "ffffff" Then bgColor = ""
            If LCase(Trim(bgColor)) = "nothing" Then bgColor = ""
            If bgColor Is Nothing Then bgColor = ""

            Err.Clear()
            ' A non-numeric or non-positive font size leaves fontsizeValue at 0. A conversion
            ' error resumes into the block, and the Err.Number check stops the assignment.
            If CInt(TextFontSize) > 0 Then
                If Err.Number = 0 Then
                    fontsizeValue = CInt(TextFontSize)
                End If
            End If
            Err.Clear()

            If Page > 0 Then

                If Textcontent Is Nothing Then Textcontent = ""
                ' When both superscript tags are present, each opening tag gets an empty subscript
                ' pair in front of it. For example, "x<sup>2</sup>" becomes
                ' "x<sub></sub><sup>2</sup>".
                If InStr(Textcontent, "<sup>") > 0 And InStr(Textcontent, "</sup>") > 0 Then
                    Textcontent = Replace(Textcontent, "<sup>", "<sub></sub><sup>")
                End If
                If Textcontent <> "" Then
                    ' The library receives Width before Height, the reverse of this wrapper's
                    ' parameter order, and always gets False in the argument after DoFit2Box.
                    CreateTextBlock = PDF.CreateTextBlock(Page, Textcontent, Left, Top, Width, Height, DoFit2Box, False, TextFont, fontsizeValue, TextColor, HTMLBoldFont, HTMLItalicFont, HTMLBoldItalicFont, justify, bgColor)
                End If
            End If
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' This function will rturn the width of text on a PDF
    ''' </summary>
    ''' <param name="PDF">The PDF Object</param>
    ''' <param name="Content">The Content</param>
    ''' <param name="UseFont">The FontID</param>
    ''' <param name="fontsize">The font size</param>
    ''' <returns>Double</returns>
    Private Function GetTextWidth(ByRef PDF As SelravioPDFNewLib, ByVal Content As String, Optional ByVal UseFont As String = "", Optional ByVal fontsize As Integer = 0) As Double
        On Error Resume Next
        ' Only these exact inline tags are removed, so the measured width covers the visible
        ' characters alone. For example, "<b>Hi</b>" is measured as "Hi", while tags with
        ' attributes or other spacing stay in the text.
        Content = Replace(Content, "<b>", "")
        Content = Replace(Content, "<i>", "")
        Content = Replace(Content, "<u>", "")
        Content = Replace(Content, "<sub>", "")
        Content = Replace(Content, "<sup>", "")
        Content = Replace(Content, "</b>", "")
        Content = Replace(Content, "</i>", "")
        Content = Replace(Content, "</u>", "")
        Content = Replace(Content, "</sup>", "")
        Content = Replace(Content, "</sub>", "")
        Content = Replace(Content, "</ b>", "")
        Content = Replace(Content, "</ i>", "")
        GetTextWidth = PDF.GetTextWidth(Content, UseFont, fontsize)
        Err.Clear()
    End Function

    ''' <summary>
    ''' Return the Text Height (pdf object , text, fontname and fonts ize)
    ''' </summary>
    ''' <param name="PDF">PDF Doc</param>
    ''' <param name="UseFont">Font ID (CInt)</param>
    ''' <param name="fontsize">Font Size</param>
    ''' <returns>Double</returns>
    Private Function GetTextHeight(ByRef PDF As SelravioPDFNewLib, Optional ByVal UseFont As String = "", Optional ByVal fontsize As Integer = 0) As Double
        On Error Resume Next
        ' If the PDF object is Nothing, the error is cleared and the function returns 0.
        GetTextHeight = PDF.GetTextHeight(UseFont, fontsize)
        Err.Clear()
    End Function

    Private Function CreateLabel(ByRef PDF As SelravioPDFNewLib, ByRef Page As Integer, ByRef posi As Integer, ByRef TextContent As String, ByRef LabelLeftPos As String, ByRef LabelHeight As Double, ByRef LabelMAXWidth As Double, ByRef LabelBaseLine As Double, Optional ByRef LabelFontSize As String = "0", Optional ByRef LabelFont As String = "", Optional ByRef FontColor As String = "000000", Optional ByVal DrawAsHTML As Boolean = False) As Integer
        On Error Resume Next
        CreateLabel = 0

        If Not PDF Is Nothing And Page > 0 Then
            ' The library receives the colour before the font size and font, and gets three empty
            ' strings as trailing arguments.
            CreateLabel = PDF.CreateLabel(Page, posi, TextContent, LabelLeftPos, LabelHeight, LabelMAXWidth, LabelBaseLine, FontColor, LabelFontSize, LabelFont, DrawAsHTML, "", "", "")
        End If
        Err.Clear()
    End Function


    ''' <summary>
    ''' Maps the fourteen standard font names to IDs 0 through 13, ignoring case and surrounding
    ''' spaces. For example, " HELVETICABOLD " gives 5. Nothing, empty or unknown names give -1.
    ''' </summary>
    Private ReadOnly Property StandardFontID(ByVal FontName As String) As Integer
        Get
            On Error Resume Next
            StandardFontID = -1

            If FontName IsNot Nothing Then
                If FontName <> "" Then
                    Select Case LCase(Trim(FontName))
                        Case LCase(Trim("Courier"))
                            StandardFontID = 0
                        Case LCase(Trim("CourierBold"))
                            StandardFontID = 1
                        Case LCase(Trim("CourierBoldOblique"))
                            StandardFontID = 2
                        Case LCase(Trim("CourierOblique"))
                            StandardFontID = 3
                        Case LCase(Trim("Helvetica"))
                            StandardFontID = 4
                        Case LCase(Trim("HelveticaBold"))
                            StandardFontID = 5
                        Case LCase(Trim("HelveticaBoldOblique"))
                            StandardFontID = 6
                        Case LCase(Trim("HelveticaOblique"))
                            StandardFontID = 7
                        Case LCase(Trim("TimesRoman"))
                            StandardFontID = 8
                        Case LCase(Trim("TimesBold"))
                            StandardFontID = 9
                        Case LCase(Trim("TimesItalic"))
                            StandardFontID = 10
                        Case LCase(Trim("TimesBoldItalic"))
                            StandardFontID = 11
                        Case LCase(Trim("Symbol"))
                            StandardFontID = 12
                        Case LCase(Trim("ZapfDingbats"))
                            StandardFontID = 13
                    End Select
                End If
            End If
            Err.Clear()
        End Get
    End Property

End Class
End Namespace
