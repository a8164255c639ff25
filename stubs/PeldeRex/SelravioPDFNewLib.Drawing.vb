' Stand-in for the maker's PDF library PeldeRex (PeldeRex.PeldeRex.SelravioPDFNewLib), which can't be
' had here; works over iTextSharp.LGPLv2.Core. This part: lines, boxes, pictures, text and fonts.
' Points, y from the page's bottom; colours are hex "RRGGBB" (a leading "#" and spaces allowed).
Imports System.Text.RegularExpressions
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Namespace PeldeRex
    Partial Public Class SelravioPDFNewLib

        ' The fourteen standard fonts; a font ID is an index into this list.
        Private Shared ReadOnly StandardFonts() As String = {BaseFont.COURIER, BaseFont.COURIER_BOLD, BaseFont.COURIER_BOLDOBLIQUE, BaseFont.COURIER_OBLIQUE,
            BaseFont.HELVETICA, BaseFont.HELVETICA_BOLD, BaseFont.HELVETICA_BOLDOBLIQUE, BaseFont.HELVETICA_OBLIQUE,
            BaseFont.TIMES_ROMAN, BaseFont.TIMES_BOLD, BaseFont.TIMES_ITALIC, BaseFont.TIMES_BOLDITALIC, BaseFont.SYMBOL, BaseFont.ZAPFDINGBATS}
        Private Const DefaultFontSize As Single = 10
        Private ReadOnly _blockHeights As New Dictionary(Of String, Double)

        ' A font name ("Arial [Bold]", "TimesRoman", "HelveticaBoldOblique") or an ID ("4") to a
        ' standard font ID: Courier, Times or Helvetica (the rest) with bold/italic from the name.
        Private Shared Function FontID(ByVal Name As String) As Integer
            Dim n As String = LCase(Replace(Trim(If(Name, "")), " ", ""))
            If n = "" Then Return -1
            If IsNumeric(n) Then Return If(CInt(n) >= 0 And CInt(n) < 14, CInt(n), -1)
            If n.Contains("symbol") Then Return 12
            If n.Contains("zapf") OrElse n.Contains("dingbat") Then Return 13
            Dim bold As Boolean = n.Contains("bold")
            Dim italic As Boolean = n.Contains("italic") OrElse n.Contains("oblique")
            If n.Contains("times") Then Return 8 + If(bold, If(italic, 3, 1), If(italic, 2, 0))
            Return If(n.Contains("courier"), 0, 4) + If(bold, If(italic, 2, 1), If(italic, 3, 0))
        End Function

        Private Shared Function FontOf(ByVal ID As Integer) As BaseFont
            Return BaseFont.CreateFont(StandardFonts(If(ID < 0 Or ID > 13, 4, ID)), BaseFont.WINANSI, BaseFont.NOT_EMBEDDED)
        End Function

        Private Shared Function ColorOf(ByVal Hex As String) As BaseColor
            Dim h As String = If(Hex, "").Replace("#", "").Replace(" ", "")
            If Not Regex.IsMatch(h, "^[0-9a-fA-F]{6}$") Then Return Nothing
            Return New BaseColor(Convert.ToInt32(h, 16))
        End Function

        Private Shared Function Size(ByVal Value As Object) As Single
            Dim s As Single = 0
            If IsNumeric(Value) Then s = CSng(Value)
            Return If(s > 0, s, DefaultFontSize)
        End Function

        ' Queues work on the canvas of every page in a list such as "1,3"; pages that the document
        ' lacks when it is drawn are left out.
        Private Sub Draw(ByVal Pages As String, ByVal Work As Action(Of PdfContentByte))
            For Each p As String In Split(Replace(CStr(Pages), " ", ""), ",")
                If IsNumeric(p) Then
                    Dim page As Integer = CInt(p)
                    _drawings.Add(Sub(st)
                                      If page >= 1 And page <= st.Reader.NumberOfPages Then Work(st.GetOverContent(page))
                                  End Sub)
                End If
            Next
        End Sub

        ''' <summary>A line on each listed page (colour default black). Title and ftop are not used.</summary>
        Public Sub AddLine(ByVal Pages As String, ByVal StartX As Double, ByVal StartY As Double, ByVal EndX As Double, ByVal EndY As Double, Optional ByVal LineWidth As Double = 1, Optional ByVal LineColor As String = "000000", Optional ByVal Title As String = "", Optional ByVal ftop As Double = 0)
            Dim color As BaseColor = If(ColorOf(LineColor), BaseColor.BLACK)
            Draw(Pages, Sub(cb)
                            cb.SetColorStroke(color)
                            cb.SetLineWidth(CSng(LineWidth))
                            cb.MoveTo(CSng(StartX), CSng(StartY))
                            cb.LineTo(CSng(EndX), CSng(EndY))
                            cb.Stroke()
                        End Sub)
        End Sub

        ''' <summary>A rectangle whose upper left corner is (Left, Top); outlined (default black) when
        ''' LineWidth > 0, filled when FillColor is given.</summary>
        Public Sub AddBox(ByVal Pages As String, ByVal Left As Double, ByVal Top As Double, ByVal Height As Double, ByVal Width As Double, Optional ByVal LineWidth As Double = 1, Optional ByVal LineColor As String = "", Optional ByVal FillColor As String = "")
            Dim line As BaseColor = If(ColorOf(LineColor), BaseColor.BLACK)
            Dim fill As BaseColor = ColorOf(FillColor)
            Draw(Pages, Sub(cb)
                            cb.Rectangle(CSng(Left), CSng(Top - Height), CSng(Width), CSng(Height))
                            cb.SetColorStroke(line)
                            cb.SetLineWidth(CSng(LineWidth))
                            If fill IsNot Nothing Then cb.SetColorFill(fill)
                            If fill IsNot Nothing And LineWidth > 0 Then
                                cb.FillStroke()
                            ElseIf fill IsNot Nothing Then
                                cb.Fill()
                            ElseIf LineWidth > 0 Then
                                cb.Stroke()
                            Else
                                cb.NewPath()
                            End If
                        End Sub)
        End Sub

        ''' <summary>An image file scaled to Width x Height (its own size when 0) with its upper left
        ''' corner at (Left, Top). PictureTitle is not used.</summary>
        Public Sub AddPicture(ByVal Filename As String, ByVal Pages As String, ByVal Left As Double, ByVal Top As Double, ByVal Height As Double, ByVal Width As Double, Optional ByVal PictureTitle As String = "")
            Dim img As Image = Image.GetInstance(Filename)
            If Width > 0 And Height > 0 Then img.ScaleAbsolute(CSng(Width), CSng(Height))
            img.SetAbsolutePosition(CSng(Left), CSng(Top) - img.ScaledHeight)
            Draw(Pages, Sub(cb) cb.AddImage(img))
        End Sub

        ' Basic HTML to a phrase: <b>/<strong>, <i>/<em>, <u>, <sup>, <sub>, <br>, </p>, entities;
        ' other tags are dropped. Plain text (AsHTML False) only keeps its line breaks.
        Private Shared Function Styled(ByVal Text As String, ByVal FontName As String, ByVal FontSize As Single, ByVal Color As BaseColor, ByVal AsHTML As Boolean, ByVal BoldFont As String, ByVal ItalicFont As String, ByVal BoldItalicFont As String) As Phrase
            Dim p As New Phrase(FontSize * 1.2F)
            Dim b, i, u, up, down As Integer
            Text = If(Text, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            Dim parts As MatchCollection = Regex.Matches(Text, If(AsHTML, "<(/?)\s*(\w+)[^>]*>|[^<]+|<", "[\s\S]+"))
            For Each m As Match In parts
                If m.Groups(2).Success Then
                    Dim d As Integer = If(m.Groups(1).Value = "", 1, -1)
                    Select Case LCase(m.Groups(2).Value)
                        Case "b", "strong" : b += d
                        Case "i", "em" : i += d
                        Case "u" : u += d
                        Case "sup" : up += d
                        Case "sub" : down += d
                        Case "br" : p.Add(New Chunk(vbLf))
                        Case "p", "div" : If d < 0 Then p.Add(New Chunk(vbLf))
                    End Select
                ElseIf m.Value <> "" Then
                    Dim name As String = FontName
                    If b > 0 And i > 0 Then
                        name = If(BoldItalicFont <> "", BoldItalicFont, FontName & " bold italic")
                    ElseIf b > 0 Then
                        name = If(BoldFont <> "", BoldFont, FontName & " bold")
                    ElseIf i > 0 Then
                        name = If(ItalicFont <> "", ItalicFont, FontName & " italic")
                    End If
                    Dim c As New Chunk(If(AsHTML, Net.WebUtility.HtmlDecode(m.Value), m.Value), New Font(FontOf(FontID(name)), FontSize, Font.NORMAL, Color))
                    If u > 0 Then c.SetUnderline(FontSize / 15, -FontSize / 7)
                    If up > 0 Then c.SetTextRise(FontSize / 3)
                    If down > 0 Then c.SetTextRise(-FontSize / 5)
                    p.Add(c)
                End If
            Next
            Return p
        End Function

        ' Lays the phrase into the box; returns the number of lines and whether all text fitted.
        Private Shared Function Layout(ByVal cb As PdfContentByte, ByVal Text As Phrase, ByVal llx As Single, ByVal lly As Single, ByVal urx As Single, ByVal ury As Single, ByVal Alignment As Integer, ByRef Fits As Boolean) As Integer
            Dim ct As New ColumnText(cb)
            ct.SetSimpleColumn(Text, llx, lly, urx, ury, Text.Leading, Alignment)
            Fits = (ct.Go(cb Is Nothing) And ColumnText.NO_MORE_TEXT) <> 0
            Return ct.LinesWritten
        End Function

        ''' <summary>Text with basic HTML in the box Left, Top, Width, Height. With FontSize 0 it starts
        ''' at 12 pt; with DoFit2Box the size shrinks (down to 4 pt) until the text fits. Returns the
        ''' number of lines. The eighth parameter is not used.</summary>
        Public Function CreateTextBlock(ByVal Page As Integer, ByVal TextContent As String, ByVal Left As Double, ByVal Top As Double, ByVal Width As Double, ByVal Height As Double, Optional ByVal DoFit2Box As Boolean = True, Optional ByVal Unused As Boolean = False, Optional ByVal TextFont As String = "", Optional ByVal FontSize As Integer = 0, Optional ByVal TextColor As String = "000000", Optional ByVal HTMLBoldFont As String = "", Optional ByVal HTMLItalicFont As String = "", Optional ByVal HTMLBoldItalicFont As String = "", Optional ByVal Justify As String = "", Optional ByVal BgColor As String = "") As Integer
            Dim pt As Single = If(FontSize > 0, FontSize, 12)
            Dim align As Integer = Element.ALIGN_LEFT
            Select Case LCase(Trim(Justify))
                Case "center", "centre", "middle", "1" : align = Element.ALIGN_CENTER
                Case "right", "2" : align = Element.ALIGN_RIGHT
                Case "justify", "block", "3" : align = Element.ALIGN_JUSTIFIED
            End Select
            Dim x1 As Single = CSng(Left), y1 As Single = CSng(Top - Height), x2 As Single = CSng(Left + Width), y2 As Single = CSng(Top)
            Dim fits As Boolean, lines As Integer
            Do
                lines = Layout(Nothing, Styled(TextContent, TextFont, pt, Nothing, True, HTMLBoldFont, HTMLItalicFont, HTMLBoldItalicFont), x1, y1, x2, y2, align, fits)
                If fits Or Not DoFit2Box Or pt <= 4 Then Exit Do
                pt -= 0.5F
            Loop
            _blockHeights(Top & vbTab & TextContent) = lines * pt * 1.2
            Dim text As Phrase = Styled(TextContent, TextFont, pt, If(ColorOf(TextColor), BaseColor.BLACK), True, HTMLBoldFont, HTMLItalicFont, HTMLBoldItalicFont)
            Dim bg As BaseColor = ColorOf(BgColor)
            Draw(CStr(Page), Sub(cb)
                                 If bg IsNot Nothing Then
                                     cb.SetColorFill(bg)
                                     cb.Rectangle(x1, y1, x2 - x1, y2 - y1)
                                     cb.Fill()
                                 End If
                                 Layout(cb, text, x1, y1, x2, y2, align, fits)
                             End Sub)
            Return lines
        End Function

        ''' <summary>The height of the text (lines times line height) of the block CreateTextBlock drew
        ''' with this top and text; 0 when there is none.</summary>
        Public Function GetTextBlockHeight(ByVal fTop As Double, ByVal TextContent As String) As Double
            Dim h As Double = 0
            _blockHeights.TryGetValue(fTop & vbTab & TextContent, h)
            Return h
        End Function

        ''' <summary>A label beside a field box (Left, Top, MaxWidth wide, Height high): Position 1 above,
        ''' 2 right, 3 below, 4 left (right-aligned). FontSize 0 gives 10 pt. Returns the number of
        ''' lines. The last three parameters are the fonts for bold, italic and bold italic HTML.</summary>
        Public Function CreateLabel(ByVal Page As Integer, ByVal Position As Integer, ByVal TextContent As String, ByVal Left As Double, ByVal Height As Double, ByVal MaxWidth As Double, ByVal Top As Double, Optional ByVal FontColor As String = "000000", Optional ByVal FontSize As String = "0", Optional ByVal LabelFont As String = "", Optional ByVal DrawAsHTML As Boolean = False, Optional ByVal HTMLBoldFont As String = "", Optional ByVal HTMLItalicFont As String = "", Optional ByVal HTMLBoldItalicFont As String = "") As Integer
            Dim pt As Single = Size(FontSize)
            Dim text As Phrase = Styled(TextContent, LabelFont, pt, If(ColorOf(FontColor), BaseColor.BLACK), DrawAsHTML, HTMLBoldFont, HTMLItalicFont, HTMLBoldItalicFont)
            Dim fits As Boolean
            Dim x1 As Single = CSng(Left), x2 As Single = CSng(Left + MaxWidth), align As Integer = Element.ALIGN_LEFT
            If Position = 2 Then x1 = CSng(Left + MaxWidth + 4) : x2 = x1 + 10000
            If Position = 4 Then x2 = CSng(Left - 4) : x1 = x2 - 10000 : align = Element.ALIGN_RIGHT
            Dim lines As Integer = Layout(Nothing, text, x1, -100000, x2, 0, align, fits)
            Dim h As Single = lines * text.Leading + pt / 2
            Dim y2 As Single = CSng(Top - Height / 2 + h / 2)
            If Position = 1 Then y2 = CSng(Top) + h
            If Position = 3 Then y2 = CSng(Top - Height)
            Draw(CStr(Page), Sub(cb) Layout(cb, text, x1, y2 - h, x2, y2, align, fits))
            Return lines
        End Function

        ''' <summary>Width in points of Content in the font (FontSize 0 gives 10 pt).</summary>
        Public Function GetTextWidth(ByVal Content As String, Optional ByVal UseFont As String = "", Optional ByVal FontSize As Integer = 0) As Double
            Return FontOf(FontID(UseFont)).GetWidthPoint(If(Content, ""), Size(FontSize))
        End Function

        ''' <summary>Height in points from the font's descender to its ascender (FontSize 0 gives 10 pt).</summary>
        Public Function GetTextHeight(Optional ByVal UseFont As String = "", Optional ByVal FontSize As Integer = 0) As Double
            Dim bf As BaseFont = FontOf(FontID(UseFont))
            Return bf.GetFontDescriptor(BaseFont.ASCENT, Size(FontSize)) - bf.GetFontDescriptor(BaseFont.DESCENT, Size(FontSize))
        End Function

        ''' <summary>The ID of the standard font that serves a font name (see FontList); -1 for an empty
        ''' name. The other parameters are not used.</summary>
        Public Function SelectDocFont(ByVal FontName As String, Optional ByVal Unused1 As Boolean = False, Optional ByVal Unused2 As String = "", Optional ByVal Unused3 As Boolean = False, Optional ByVal Unused4 As Boolean = False) As Integer
            Return FontID(FontName)
        End Function

    End Class
End Namespace
