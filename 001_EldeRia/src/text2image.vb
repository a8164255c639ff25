' Renders text into image files with System.Drawing. The text can be drawn onto an existing
' picture or placed beside it, and the output format comes from the target file's extension.
' CreateTextImage is the main entry: it expands a date placeholder and loads the source picture
' through BitMapFromFile. It then either draws the text onto that picture via PlainText2Image, or
' renders the text to a temporary PNG, joins it to the picture with StichImages and shrinks the
' result to MaxX/MaxY. PlainText2Image picks a font size by measuring at size 1 and scaling to the
' canvas. Every method runs under On Error Resume Next, so failures show only as a False or
' Nothing result, and a "png" target turns white pixels transparent at several steps.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D


''' <summary>
''' Holds only Shared methods and no fields; each call builds its own bitmaps, Graphics objects and
''' text2imageSettings instance, so calls share no state.
''' </summary>
<Serializable()> Public Class text2image


#Region "support functions"

    Private Shared Function replaceDate(ByVal inputstring As String) As String
        On Error Resume Next
        Dim tmpStr As String
        Dim tmpresult As String
        tmpresult = inputstring
        tmpStr = inputstring

        ' Cheap pre-check: only text containing @@ is searched for the date marker.
        If InStr(tmpStr, "@@") > 0 Then
            'do the date replacement
            'example: @@DATE(yyyy/mm/dd)@@
            If InStr(LCase(tmpStr), "@@date(") > 0 Then
                Dim i As Integer
                i = InStr(LCase(tmpStr), "@@date(")
                If i > 0 Then
                    ' Drops everything before the marker so k below counts from the marker start;
                    ' InStr is 1-based, so Len - i + 1 keeps the marker's first character.
                    tmpStr = Right(tmpStr, Len(tmpStr) - i + 1)
                    Dim k As Integer
                    k = InStr(LCase(tmpStr), ")@@")
                    ' k + 2 keeps the two trailing @ signs. When no )@@ follows, k is 0 and Left
                    ' returns just "@@", which fails the parenthesis check below, so nothing is
                    ' replaced.
                    tmpStr = Left(tmpStr, k + 2)
                    Dim tmp As String
                    tmp = tmpStr
                    If InStr(tmp, ")") > 0 And InStr(tmp, "(") > 0 Then
                        Dim p As String
                        ' The pattern is the text between the first ( and the next ); a pattern
                        ' that itself contains ) is cut short there.
                        p = Split(tmp, "(")(1)
                        p = Split(p, ")")(0)
                        If p <> "" Then
                            ' Cleared so that Err.Number below reflects only the Format call.
                            Err.Clear()
                            Dim dbdate As String
                            dbdate = Format(Now(), p)
                            If dbdate <> "" And Err.Number = 0 Then
                                'replace the placeholder with the formatted date
                                tmpresult = Replace(tmpresult, tmp, dbdate)
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Err.Clear()
        'return result
        Return tmpresult
    End Function

    ''' <summary>
    ''' Turns every pure-white pixel of the bitmap transparent in place and ignores Nothing. The
    ''' white background left by Clear in PlainText2Image and StichImages drops out of png output
    ''' this way.
    ''' </summary>
    Private Shared Sub DoTransparent(ByRef theImage As System.Drawing.Bitmap)
        On Error Resume Next
        If theImage Is Nothing Then

        Else
            theImage.MakeTransparent(System.Drawing.Color.White)
            Err.Clear()
        End If
        Err.Clear()
    End Sub
#End Region

    ''' <summary>
    ''' Returns True when the target file ends up written. Work happens only when TargetPath is
    ''' non-empty and no file is there after the optional delete, so an existing target with
    ''' DoOverWrite False returns False. There are three routes: draw the text on the source picture
    ''' (RenderOnImage); render plain text when no source picture loads; or render the text to a
    ''' temporary PNG and stitch it to the picture. Files2Delete is extended with each temporary
    ''' path found.
    ''' </summary>
    Public Shared Function CreateTextImage(ByVal RenderText As String, ByVal ImagePath As String, ByVal TargetPath As String, Optional ByVal DoOverWrite As Boolean = False, Optional ByVal RenderOnImage As Boolean = False, Optional ByVal StichOnTopOfEachOther As Boolean = True, Optional ByVal MinX As Integer = 0, Optional ByVal MinY As Integer = 0, Optional ByVal MaxX As Integer = 0, Optional ByVal MaxY As Integer = 0, Optional ByRef Files2Delete() As String = Nothing, Optional ByVal FontName As String = "Times New Roman") As Boolean
        On Error Resume Next
        Dim bmImage As System.Drawing.Bitmap
        Dim tmpResize As Double = 0
        Dim rtnBool As Boolean
        rtnBool = False
        bmImage = Nothing
        'make sure we have something
        If ImagePath Is Nothing Then ImagePath = ""
        If RenderText Is Nothing Then RenderText = ""
        If TargetPath Is Nothing Then TargetPath = ""

        Dim imgType As String
        Dim use_transparency As Boolean
        use_transparency = False
        If TargetPath <> "" Then
            RenderText = replaceDate(RenderText)
            ' Extension is the text after the last dot, trimmed and lower-cased; a path with no
            ' dot yields the whole path, which matches no image type.
            imgType = Trim(LCase(Split(TargetPath, ".")(Split(TargetPath, ".").Length - 1)))

            If imgType = "png" Then
                use_transparency = True
            End If

            If DoOverWrite = True Then
                'delete the file
                If File.Exists(TargetPath) Then
                    File.Delete(TargetPath)
                End If
            End If
            If File.Exists(TargetPath) = False Then
                Err.Clear()
                ' Err was cleared just above, so the test below sees only errors from loading the
                ' source picture.
                If File.Exists(ImagePath) = True Then
                    bmImage = text2image.BitMapFromFile(ImagePath)
                End If
                If Err.Number <> 0 Then
                    bmImage = Nothing
                    Err.Clear()
                Else
                    ' The canvas is never smaller than the source picture: a 400x300 picture with
                    ' MinX 200 raises MinX to 400.
                    If MinX < bmImage.Width Then
                        MinX = bmImage.Width
                    End If
                    If MinY < bmImage.Height Then
                        MinY = bmImage.Height
                    End If
                End If

                ' Without a usable source picture there is nothing to draw on, so the request
                ' falls back to a plain text image.
                If ImagePath = "" Or bmImage Is Nothing Then
                    RenderOnImage = False
                End If

                If RenderOnImage = True And ImagePath <> "" And bmImage IsNot Nothing Then
                    ' PlainText2Image loads the picture again itself; success is then judged by
                    ' the target file existing rather than by its returned flag.
                    rtnBool = PlainText2Image(RenderText, TargetPath, DoOverWrite:=DoOverWrite, InputImage:=ImagePath, MinX:=MinX, MinY:=MinY, FontName:=FontName)
                    rtnBool = File.Exists(TargetPath)
                ElseIf ImagePath = "" Or bmImage Is Nothing Then
                    rtnBool = PlainText2Image(RenderText, TargetPath, DoOverWrite:=DoOverWrite, InputImage:="", MinX:=MinX, MinY:=MinY, FontName:=FontName)
                Else
                    ' GetTempFileName creates an empty temporary file, and the text PNG goes to a
                    ' sibling path with .png appended, so both paths are cleaned up below. The
                    ' .png ending also makes PlainText2Image apply transparency to the text image.
                    Dim myTmpFile As String = Path.GetTempFileName()
                    Dim myTmpPng As String
                    myTmpPng = myTmpFile & ".png"
                    If PlainText2Image(RenderText, myTmpPng, DoOverWrite:=DoOverWrite, InputImage:="", MinX:=MinX, MinY:=MinY, FontName:=FontName) Then
                        Dim bmStage2 As System.Drawing.Bitmap
                        ' The path overload passes these on to the Bitmap overload, which swaps
                        ' its inputs when stacking. With StichOnTopOfEachOther True the source
                        ' picture ends up above the text; otherwise the text sits left of the
                        ' picture.
                        bmStage2 = text2image.StichImages(myTmpPng, ImagePath, StichOnTopOfEachOther, use_transparency)
                        If Not bmStage2 Is Nothing Then

                            ' MaxX and MaxY only ever shrink, scaling both sides by the same
                            ' ratio. Example: 800x600 with MaxX 400 gives ratio 0.5 and 400x300,
                            ' and MaxY is then compared with the already reduced height.
                            If MaxX > 0 Then
                                tmpResize = CType(MaxX, Double) / CType(bmStage2.Width, Double)
                                If tmpResize < 1 Then
                                    bmStage2 = text2image.ResizeImage(bmStage2, CInt(bmStage2.Width * tmpResize), CInt(bmStage2.Height * tmpResize))
                                End If
                            End If
                            If MaxY > 0 Then
                                tmpResize = CType(MaxY, Double) / CType(bmStage2.Height, Double)
                                If tmpResize < 1 Then
                                    bmStage2 = text2image.ResizeImage(bmStage2, CInt(bmStage2.Width * tmpResize), CInt(bmStage2.Height * tmpResize))
                                End If
                            End If

                            If use_transparency Then
                                text2image.DoTransparent(bmStage2)
                            End If

                            ' BitMapToFile chooses the encoder from TargetPath's extension and
                            ' again makes white transparent for png.
                            rtnBool = text2image.BitMapToFile(bmStage2, TargetPath)
                            bmStage2.Dispose()
                        End If
                    End If

                    'delete temp files
                    If Files2Delete Is Nothing Then
                        ' Array.Resize on Nothing produces an empty array, so Length can be used
                        ' below.
                        Array.Resize(Files2Delete, 0)
                    End If
                    ' Each temporary path is appended to Files2Delete before its delete is
                    ' attempted, so the caller sees it even when the delete raised an error that
                    ' was swallowed.
                    If myTmpFile <> "" Then
                        If System.IO.File.Exists(myTmpFile) Then
                            Array.Resize(Files2Delete, Files2Delete.Length + 1)
                            Files2Delete(Files2Delete.Length - 1) = myTmpFile
                            System.IO.File.Delete(myTmpFile)
                        End If

                    End If
                    If myTmpPng <> "" Then
                        If System.IO.File.Exists(myTmpPng) Then
                            Array.Resize(Files2Delete, Files2Delete.Length + 1)
                            Files2Delete(Files2Delete.Length - 1) = myTmpPng
                            System.IO.File.Delete(myTmpPng)
                        End If
                    End If
                End If
            End If
        End If
        bmImage.Dispose()
        Err.Clear()
        Return rtnBool
    End Function

    ''' <summary>
    ''' Draws the CRLF-separated lines of RenderText in black, centred as one block, and saves to
    ''' TargetPath; returns True when the save produced a file. With an existing InputImage the text
    ''' goes onto that picture, first enlarged to reach MinX/MinY. Otherwise a MinX x MinY canvas
    ''' (default 5000x2000) is used only to fit the font size, then replaced by one sized exactly to
    ''' the text block.
    ''' </summary>
    Public Shared Function PlainText2Image(ByVal RenderText As String, ByVal TargetPath As String, Optional ByVal DoOverwrite As Boolean = False, Optional ByVal InputImage As String = "", Optional ByVal MinX As Integer = 0, Optional ByVal MinY As Integer = 0, Optional ByVal FontName As String = "Times New Roman") As Boolean
        On Error Resume Next
        Dim bmResult As System.Drawing.Bitmap
        bmResult = Nothing
        Dim gr As System.Drawing.Graphics
        gr = Nothing
        Dim fontText As String
        fontText = FontName
        Dim TextFont As System.Drawing.Font
        Dim rtn As Boolean = False
        Dim TextForeColor As Color
        TextForeColor = Color.Black
        Dim TextBackColor As Color
        TextBackColor = Color.White
        ' Splits only on CRLF; a bare LF stays inside its line.
        Dim Lines() As String = Split(RenderText, vbCrLf)
        Dim tmpHeight As Double = 0
        Dim tmpMaxWidth As Double = 0
        ' Gap between lines, and around the block, as a fraction of line height.
        Dim linespace As Double = 0.2
        Dim linescount As Integer = Lines.Length
        Dim MaxNeededHeight As Double = 0
        Dim MaxNeededWidth As Double = 0
        Dim FontSize As Double = 1
        Dim HeightRatio As Double = 0
        Dim WidthRatio As Double = 0
        Dim HeightSpacer As Double = 0
        Dim WidthSpacer As Double = 0
        Dim Widht As Integer = 5000
        Dim Height As Integer = 2000
        Dim UseImageSize As Boolean = False
        ' Measuring starts at font size 1, and the real size is scaled from these measurements
        ' below.
        TextFont = New Font(fontText, FontSize)
        Dim tmpCalculateSize As Boolean = False
        Dim PrepResize As Double = 0
        Dim imgType As String

        ' The png extension later decides whether white becomes transparent.
        imgType = Trim(LCase(Split(TargetPath, ".")(Split(TargetPath, ".").Length - 1)))
        Dim txt2imgSettings As New text2imageSettings


        Dim TXT As String
        If InputImage Is Nothing Then InputImage = ""
        If InputImage <> "" Then
            If File.Exists(InputImage) = False Then
                InputImage = ""
            End If
        End If

        If MinX > 0 Then
            Widht = MinX
        End If
        If MinY > 0 Then
            Height = MinY
        End If

        ' Trim removes spaces but not CR/LF, so the loop below strips CRLF pairs from both ends
        ' and trims spaces after each removal.
        RenderText = Trim(RenderText)

        If Right(RenderText, 2) = vbCrLf Or Left(RenderText, 2) = vbCrLf Then
            ' Each pass removes at most one CRLF from each end, and the loop stops after 100
            ' passes or once neither end has one.
            For qq As Integer = 1 To 100
                If Right(RenderText, 2) = vbCrLf Or Left(RenderText, 2) = vbCrLf Then
                    If Left(RenderText, 2) = vbCrLf Then
                        RenderText = Trim(Right(RenderText, Len(RenderText) - 2))
                    End If
                    If Right(RenderText, 2) = vbCrLf Then
                        RenderText = Trim(Left(RenderText, Len(RenderText) - 2))
                    End If
                Else
                    Exit For
                End If
            Next
            ' Re-split because Lines was built from the text before stripping.
            Lines = Split(RenderText, vbCrLf)
            linescount = Lines.Length
        End If

        If InputImage <> "" Then
            bmResult = BitMapFromFile(InputImage)
            If Not bmResult Is Nothing Then
                Widht = bmResult.Width
                Height = bmResult.Height
                ' The source picture is only enlarged, keeping its aspect ratio: MinX 800 on a
                ' 400x300 picture gives ratio 2 and 800x600, and MinY is then tested against the
                ' new height.
                If MinX > 0 Then
                    If MinX > bmResult.Width Then
                        PrepResize = CType(MinX, Double) / CType(bmResult.Width, Double)
                        bmResult = ResizeImage(bmResult, CInt(bmResult.Width * PrepResize), CInt(bmResult.Height * PrepResize))
                    End If
                End If
                If MinY > 0 Then
                    If MinY > bmResult.Height Then
                        PrepResize = CType(MinY, Double) / CType(bmResult.Height, Double)
                        bmResult = ResizeImage(bmResult, CInt(bmResult.Width * PrepResize), CInt(bmResult.Height * PrepResize))
                    End If
                End If
                Widht = bmResult.Width
                Height = bmResult.Height
                ' Drawing on a source picture keeps its pixels: the canvas is not cleared below.
                UseImageSize = True
            End If
        Else
            ' This canvas serves only to measure text at the requested size; it is replaced
            ' further down.
            bmResult = New System.Drawing.Bitmap(Widht, Height, Imaging.PixelFormat.Format32bppArgb)
            tmpCalculateSize = True
        End If
        If Not bmResult Is Nothing Then

            If imgType = "png" Then
            End If


            gr = Graphics.FromImage(bmResult)
            gr.CompositingQuality = txt2imgSettings.Compositing_Quality
            For Each TXT In Lines
                Dim s As SizeF
                s = gr.MeasureString(TXT, TextFont)
                If s.Height > tmpHeight Then
                    tmpHeight = s.Height
                End If
                If s.Width > tmpMaxWidth Then
                    tmpMaxWidth = s.Width
                End If
            Next
            ' Block height is n line heights plus n+1 gaps of 0.2 of a line, so 3 lines of height
            ' 10 need 30 + 8 = 38. Width adds one gap of margin on each side.
            MaxNeededHeight = tmpHeight * linescount + tmpHeight * linespace * (linescount + 1)
            MaxNeededWidth = tmpMaxWidth + (tmpHeight * linespace * 2)

            ' Each ratio is the size needed at font size 1 over the size available, and FontSize
            ' is the inverse of the larger one so the text fits on both axes. Example: 50x19
            ' needed in 5000x2000 gives ratios 0.01 and 0.0095, hence FontSize 100.
            HeightRatio = MaxNeededHeight / Height
            WidthRatio = MaxNeededWidth / Widht

            If WidthRatio > HeightRatio Then
                FontSize = 1 / WidthRatio
            Else
                FontSize = 1 / HeightRatio
            End If
            'resize Font
            TextFont = New Font(fontText, FontSize)
            ' The text is measured again at the new size, and the layout below uses these fresh
            ' values rather than scaled size-1 figures.
            tmpHeight = 0
            tmpMaxWidth = 0

            For Each TXT In Lines
                Dim s As SizeF
                s = gr.MeasureString(TXT, TextFont)
                If s.Height > tmpHeight Then
                    tmpHeight = s.Height
                End If
                If s.Width > tmpMaxWidth Then
                    tmpMaxWidth = s.Width
                End If
            Next
            MaxNeededHeight = tmpHeight * linescount + tmpHeight * linespace * (linescount + 1)
            MaxNeededWidth = tmpMaxWidth + (tmpHeight * linespace * 2)
            ' Only for a plain-text render: the canvas becomes exactly the needed block, with the
            ' Double sizes rounded to whole pixels when assigned to Integer.
            If tmpCalculateSize Then
                'resize target bitmap
                tmpMaxWidth = 0
                tmpHeight = 0
                Height = MaxNeededHeight
                Widht = MaxNeededWidth
                ' The measuring canvas is released. An empty text measures 0x0, which no bitmap
                ' can have: then both stay Nothing and nothing is written.
                gr.Dispose()
                bmResult.Dispose()
                gr = Nothing
                bmResult = Nothing
                bmResult = New System.Drawing.Bitmap(Widht, Height, Imaging.PixelFormat.Format32bppArgb)
                If Not bmResult Is Nothing Then
                    gr = Graphics.FromImage(bmResult)
                    gr.CompositingQuality = txt2imgSettings.Compositing_Quality
                    ' Measured once more on the final canvas so tmpHeight and the needed sizes
                    ' match the Graphics actually used for drawing.
                    For Each TXT In Lines
                        Dim s As SizeF
                        s = gr.MeasureString(TXT, TextFont)
                        If s.Height > tmpHeight Then
                            tmpHeight = s.Height
                        End If
                        If s.Width > tmpMaxWidth Then
                            tmpMaxWidth = s.Width
                        End If
                    Next
                    MaxNeededHeight = tmpHeight * linescount + tmpHeight * linespace * (linescount + 1)
                    MaxNeededWidth = tmpMaxWidth + (tmpHeight * linespace * 2)
                End If
            End If
        End If

        ' gr is Nothing when no canvas exists; nothing is drawn or saved then, and the result
        ' stays False.
        If Not gr Is Nothing Then
            Dim MyBack As New SolidBrush(TextForeColor)
            Dim MyFore As New SolidBrush(TextBackColor)

            gr.SmoothingMode = txt2imgSettings.Smoothmode
            gr.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
            gr.CompositingQuality = txt2imgSettings.Compositing_Quality
            ' A blank canvas is filled white so the png step below can make the background
            ' transparent; a source picture keeps its pixels.
            If Not UseImageSize Then
                gr.Clear(Color.White)
            End If
            Dim nullWidth As Double
            Dim nullHeight As Double
            ' Leftover space is split evenly to centre the block. A block larger than the canvas
            ' gets no spacer and starts at the top-left margin.
            nullHeight = Height - MaxNeededHeight
            nullWidth = Widht - MaxNeededWidth
            If nullHeight > 0 Then
                HeightSpacer = nullHeight / 2
            End If
            If nullWidth > 0 Then
                WidthSpacer = nullWidth / 2
            End If

            Dim cnt As Integer = 0
            Dim curHeight As Double
            For Each TXT In Lines
                cnt += 1
                ' The top of line cnt (1-based) is cnt gaps plus cnt - 1 line heights plus the
                ' vertical spacer. With line height 10 and no spacer, lines start at 2, 14 and 26.
                curHeight = cnt * tmpHeight * linespace
                curHeight = curHeight + ((cnt - 1) * tmpHeight) + HeightSpacer

                ' Point takes Integers, so the Double coordinates are rounded; x is one gap of
                ' margin plus the horizontal spacer.
                gr.DrawString(TXT, TextFont, Brushes.Black, New Point(tmpHeight * linespace + WidthSpacer, curHeight))
            Next
            If imgType = "png" Then
                text2image.DoTransparent(bmResult)
            End If

            If DoOverwrite Then
                If System.IO.File.Exists(TargetPath) Then
                    System.IO.File.Delete(TargetPath)
                End If
            End If

            ' Without DoOverwrite an existing file is left alone and False is returned.
            If System.IO.File.Exists(TargetPath) = False Then
                rtn = text2image.BitMapToFile(bmResult, TargetPath)
            End If
            MyBack.Dispose()
            MyFore.Dispose()
        End If
        gr.Dispose()
        TextFont.Dispose()
        bmResult.Dispose()
        Err.Clear()

        Return rtn
    End Function

    ''' <summary>
    ''' Copies any Image into a new Bitmap and lets the Bitmap overload do the scaling; a call with
    ''' a Bitmap argument binds directly to that more specific overload.
    ''' </summary>
    Public Shared Function ResizeImage(ByVal SourceImage As Image, ByVal TargetWidth As Integer, ByVal TargetHeight As Integer) As System.Drawing.Bitmap
        On Error Resume Next
        Dim MyBitMapSource As New Bitmap(SourceImage)
        Dim rtnBM As Bitmap
        rtnBM = ResizeImage(MyBitMapSource, TargetWidth, TargetHeight)
        Return rtnBM
    End Function

    ''' <summary>
    ''' Returns a new TargetWidth x TargetHeight 32-bit ARGB bitmap with the source scaled to fit
    ''' inside it, keeping its aspect ratio and centred; any margin is left as untouched pixels of
    ''' the new bitmap. Example: 400x100 into 200x200 has source ratio 4 against 1, so it is drawn
    ''' 200x50 at top 75. The source bitmap is not disposed here.
    ''' </summary>
    Public Shared Function ResizeImage(ByVal bmSource As Bitmap, ByVal TargetWidth As Integer, ByVal TargetHeight As Integer) As System.Drawing.Bitmap
        On Error Resume Next

        Dim bmDest As New Bitmap(TargetWidth, TargetHeight, Imaging.PixelFormat.Format32bppArgb)

        Dim nSourceAspectRatio As Double
        Dim nDestAspectRatio As Double
        Dim nDrawWidth As Integer
        Dim nDrawHeight As Integer
        Dim nLeft As Integer
        Dim nTop As Integer

        Dim txt2imgSettings As New text2imageSettings


        nSourceAspectRatio = CType(bmSource.Width, Double) / CType(bmSource.Height, Double)
        nDestAspectRatio = CType(bmDest.Width, Double) / CType(bmDest.Height, Double)

        nLeft = 0
        nTop = 0
        nDrawWidth = bmDest.Width
        nDrawHeight = bmDest.Height

        ' An exactly equal ratio fills the whole destination without offsets.
        If nDestAspectRatio = nSourceAspectRatio Then
            'same ratio

        ElseIf nDestAspectRatio > nSourceAspectRatio Then
            'Source is taller    
            nDrawWidth = Convert.ToInt32(Math.Floor(nSourceAspectRatio * nDrawHeight))
            nLeft = Convert.ToInt32(Math.Floor((bmDest.Width - nDrawWidth) / 2.0))
        Else
            'Source is wider
            nDrawHeight = Convert.ToInt32(Math.Floor((1 / nSourceAspectRatio) * nDrawWidth))
            nTop = Convert.ToInt32(Math.Floor((bmDest.Height - nDrawHeight) / 2.0))
        End If

        Using grDest As Graphics = Graphics.FromImage(bmDest)
            'set parameters for image quality
            With grDest
                .CompositingQuality = txt2imgSettings.Compositing_Quality
                .InterpolationMode = txt2imgSettings.Interpolation_Mode
                .PixelOffsetMode = txt2imgSettings.PixelOffset_Mode
                .SmoothingMode = txt2imgSettings.Smoothmode
                .CompositingMode = txt2imgSettings.Compositing_Mode
                .DrawImage(bmSource, nLeft, nTop, nDrawWidth, nDrawHeight)
            End With
        End Using

        Err.Clear()
        Return bmDest
    End Function

    ''' <summary>
    ''' File-to-file variant: joins two pictures through the path overload and saves the result to
    ''' bmTargetPath, returning True only when a file was written. A png target gets white made
    ''' transparent, and with DoOverWrite False an existing target is kept and False is returned.
    ''' </summary>
    Public Shared Function StichImages(ByVal bmSource1Path As String, ByVal bmSource2Path As String, ByVal bmTargetPath As String, Optional ByVal StichOnTopOfEachOther As Boolean = True, Optional ByVal DoOverWrite As Boolean = False) As Boolean
        On Error Resume Next
        Dim imgType As String
        Dim use_transparency As Boolean = False
        imgType = Trim(LCase(Split(bmTargetPath, ".")(Split(bmTargetPath, ".").Length - 1)))
        Dim bmStichedImage As Bitmap = Nothing
        Dim ReturnSuccess As Boolean = False
        If imgType = "png" Then
            use_transparency = True
        End If
        If bmSource1Path Is Nothing Then bmSource1Path = ""
        If bmSource2Path Is Nothing Then bmSource2Path = ""
        If bmSource1Path <> "" And bmSource2Path <> "" Then
            If File.Exists(bmSource1Path) And File.Exists(bmSource2Path) Then
                ' use_transparency is passed on as MakeTransparent, so a png target already gets
                ' transparency inside the join.
                bmStichedImage = text2image.StichImages(bmSource1Path, bmSource2Path, StichOnTopOfEachOther, use_transparency)
                If Not bmStichedImage Is Nothing Then

                    If DoOverWrite Then
                        If System.IO.File.Exists(bmTargetPath) Then
                            System.IO.File.Delete(bmTargetPath)
                        End If
                    End If
                    If System.IO.File.Exists(bmTargetPath) = False Then

                        If use_transparency Then
                            bmStichedImage.MakeTransparent(System.Drawing.Color.White)
                        End If

                        ' DoOverwrite is False here because any deletion was already done above.
                        ReturnSuccess = text2image.BitMapToFile(bmStichedImage, bmTargetPath, False)

                    End If
                End If
            End If

        End If

        Err.Clear()
        Return ReturnSuccess

    End Function

    ''' <summary>
    ''' Loads both files with BitMapFromFile and returns their join as a new bitmap, or Nothing when
    ''' either path is empty, missing or fails to load. The loaded sources are disposed afterwards;
    ''' the result was drawn from them and does not depend on them.
    ''' </summary>
    Public Shared Function StichImages(ByVal bmSource1Path As String, ByVal bmSource2Path As String, Optional ByVal StichOnTopOfEachOther As Boolean = True, Optional ByVal MakeTransparent As Boolean = False) As System.Drawing.Bitmap
        On Error Resume Next

        Dim bmResult As Bitmap = Nothing
        If bmSource1Path Is Nothing Then bmSource1Path = ""
        If bmSource2Path Is Nothing Then bmSource2Path = ""
        If bmSource1Path <> "" And bmSource2Path <> "" Then
            If File.Exists(bmSource1Path) And File.Exists(bmSource2Path) Then
                Dim bmSource1, bmSource2 As Bitmap
                bmSource1 = BitMapFromFile(bmSource1Path)
                bmSource2 = BitMapFromFile(bmSource2Path)
                If bmSource1 Is Nothing = False And bmSource2 Is Nothing = False Then
                    bmResult = text2image.StichImages(bmSource1, bmSource2, StichOnTopOfEachOther, MakeTransparent)
                End If
                bmSource1.Dispose()
                bmSource2.Dispose()
            End If
        End If
        Err.Clear()
        Return bmResult
    End Function

    ''' <summary>
    ''' Joins two bitmaps on a new white canvas. When stacking, the arguments are swapped so the
    ''' second lands on top, and both are scaled to the wider width: 200x100 and 400x50 become
    ''' 400x50 over 400x200, giving 400x250. Side by side, the first argument is on the left and
    ''' both are scaled to the taller height.
    ''' </summary>
    Public Shared Function StichImages(ByVal bmSource1 As Bitmap, ByVal bmSource2 As Bitmap, Optional ByVal StichOnTopOfEachOther As Boolean = True, Optional ByVal MakeTransparent As Boolean = False) As System.Drawing.Bitmap
        On Error Resume Next

        Dim bmDest As Bitmap
        Dim ResizeRatio As Double
        Dim X_1 As Integer = 0
        Dim Y_1 As Integer = 0
        Dim X_2 As Integer = 0
        Dim Y_2 As Integer = 0
        Dim ResultWidth As Integer = 0
        Dim ResultHeight As Integer = 0
        ResizeRatio = 0

        Dim txt2imgSettings As New text2imageSettings

        ' The swap puts the second argument at the top of the stack; the drawing code below always
        ' places bmSource1 first.
        If StichOnTopOfEachOther = True Then
            Dim tmp As Bitmap
            tmp = Nothing
            tmp = bmSource1
            bmSource1 = bmSource2
            bmSource2 = tmp

            If bmSource1.Width > ResultWidth Then
                ResultWidth = bmSource1.Width
            End If
            If bmSource2.Width > ResultWidth Then
                ResultWidth = bmSource2.Width
            End If
            ResultHeight = bmSource1.Height + bmSource2.Height
            ' Each source is scaled to the widest width, and a source already that wide is kept as
            ' it is.
            ResizeRatio = ResultWidth / bmSource1.Width
            If ResizeRatio <> 0 And ResizeRatio <> 1 Then
                bmSource1 = ResizeImage(bmSource1, CInt(bmSource1.Width * ResizeRatio), CInt(bmSource1.Height * ResizeRatio))
            End If
            ResizeRatio = ResultWidth / bmSource2.Width
            If ResizeRatio <> 0 And ResizeRatio <> 1 Then
                bmSource2 = ResizeImage(bmSource2, CInt(bmSource2.Width * ResizeRatio), CInt(bmSource2.Height * ResizeRatio))
            End If
            ' Recomputed from the resized bitmaps so the canvas matches what ResizeImage produced
            ' after CInt rounding.
            If bmSource1.Width > ResultWidth Then
                ResultWidth = bmSource1.Width
            End If
            If bmSource2.Width > ResultWidth Then
                ResultWidth = bmSource2.Width
            End If
            ResultHeight = bmSource1.Height + bmSource2.Height
        Else
            If bmSource1.Height > ResultHeight Then
                ResultHeight = bmSource1.Height
            End If
            If bmSource2.Height > ResultHeight Then
                ResultHeight = bmSource2.Height
            End If
            ResultWidth = bmSource1.Width + bmSource2.Width
            ResizeRatio = ResultHeight / bmSource1.Height
            ' Side by side, a source goes through ResizeImage even at ratio 1, which redraws it
            ' onto a fresh bitmap.
            If ResizeRatio <> 0 Then
                bmSource1 = ResizeImage(bmSource1, CInt(bmSource1.Width * ResizeRatio), CInt(bmSource1.Height * ResizeRatio))
            End If
            ResizeRatio = ResultHeight / bmSource2.Height
            If ResizeRatio <> 0 Then
                bmSource2 = ResizeImage(bmSource2, CInt(bmSource2.Width * ResizeRatio), CInt(bmSource2.Height * ResizeRatio))
            End If
            If bmSource1.Height > ResultHeight Then
                ResultHeight = bmSource1.Height
            End If
            If bmSource2.Height > ResultHeight Then
                ResultHeight = bmSource2.Height
            End If
            ResultWidth = bmSource1.Width + bmSource2.Width
        End If
        bmDest = New Bitmap(ResultWidth, ResultHeight, Imaging.PixelFormat.Format32bppArgb)
        ' This pass acts before Clear fills the canvas white; the pass after drawing is the one
        ' that turns the white background and white picture pixels transparent.
        If MakeTransparent = True Then
            text2image.DoTransparent(bmDest)
        End If

        Dim grDest As System.Drawing.Graphics
        grDest = System.Drawing.Graphics.FromImage(bmDest)
            With grDest
                .Clear(Color.White)
                'set parameters for image quality
                .CompositingQuality = txt2imgSettings.Compositing_Quality
                .InterpolationMode = txt2imgSettings.Interpolation_Mode
                .PixelOffsetMode = txt2imgSettings.PixelOffset_Mode
                .SmoothingMode = txt2imgSettings.Smoothmode

                .CompositingMode = txt2imgSettings.Compositing_Mode

                'top left

                X_1 = 0
                Y_1 = 0
                X_2 = 0
                Y_2 = 0
                ' The second picture starts where the first ends: below it when stacking, to its
                ' right otherwise.
                If StichOnTopOfEachOther Then
                    Y_2 = bmSource1.Height
                Else
                    X_2 = bmSource1.Width
                End If
                ' Both pictures are drawn at their own size, so the canvas computed above holds
                ' them exactly.
                .DrawImage(bmSource1, X_1, Y_1, bmSource1.Width, bmSource1.Height)
                .DrawImage(bmSource2, X_2, Y_2, bmSource2.Width, bmSource2.Height)
            End With
            If Not grDest Is Nothing Then
                grDest.Dispose()
            End If
        If MakeTransparent = True Then
            text2image.DoTransparent(bmDest)
        End If
        Err.Clear()
        Return bmDest
    End Function

    ''' <summary>
    ''' Reads the whole file into memory and decodes from a MemoryStream, so the bitmap does not
    ''' keep the file open. Returns Nothing for an empty or missing path, an empty file or
    ''' undecodable data, and a png file has its white pixels made transparent on load.
    ''' </summary>
    Public Shared Function BitMapFromFile(ByVal ImagePath As String) As System.Drawing.Bitmap
        On Error Resume Next
        Dim imgType As String
        imgType = Trim(LCase(Split(ImagePath, ".")(Split(ImagePath, ".").Length - 1)))
        Dim result As Bitmap = Nothing
        If ImagePath Is Nothing = False Then
            If ImagePath <> "" Then
                If System.IO.File.Exists(ImagePath) Then
                    Dim byteData As Byte()
                    byteData = File.ReadAllBytes(ImagePath)

                    If byteData.Length > 0 Then
                        If Err.Number = 0 Then
                            Dim imageStream As MemoryStream
                            imageStream = New MemoryStream(byteData)
                            If imageStream Is Nothing = False Then
                                ' The MemoryStream is left open because the decoded bitmap draws
                                ' on it for as long as it lives.
                                result = System.Drawing.Bitmap.FromStream(imageStream)
                                If imgType = "png" Then
                                    result.MakeTransparent(System.Drawing.Color.White)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Err.Clear()
        Return result
    End Function
    ''' <summary>
    ''' Encodes the bitmap in memory by extension and writes the bytes only when the target is
    ''' absent after the optional delete. Known extensions are png, jpg/jpeg, bmp, emf, gif,
    ''' tif/tiff and wmf; any other encodes nothing, so no file is written and False is returned.
    ''' For png the caller's bitmap itself is made transparent.
    ''' </summary>
    Public Shared Function BitMapToFile(ByRef sImage As System.Drawing.Bitmap, ByVal ImagePath As String, Optional ByVal DoOverwrite As Boolean = False) As Boolean
        On Error Resume Next
        Dim rtn As Boolean = False
        Dim imgType As String
        imgType = ""
        If sImage Is Nothing = False And ImagePath Is Nothing = False Then
            If ImagePath <> "" Then
                If DoOverwrite Then
                    If System.IO.File.Exists(ImagePath) Then
                        System.IO.File.Delete(ImagePath)
                    End If
                End If
                If System.IO.File.Exists(ImagePath) Then

                Else
                    imgType = LCase(Trim(Split(ImagePath, ".")(Split(ImagePath, ".").Length - 1)))
                    Dim ms As IO.MemoryStream
                    ms = New IO.MemoryStream()
                    Select Case imgType
                        Case "png"
                            DoTransparent(sImage)
                            sImage.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                        Case "jpg"
                            sImage.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                        Case "jpeg"
                            sImage.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                        Case "bmp"
                            sImage.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
                        Case "emf"
                            sImage.Save(ms, System.Drawing.Imaging.ImageFormat.Emf)
                        Case "gif"
                            sImage.Save(ms, System.Drawing.Imaging.ImageFormat.Gif)
                        Case "tif"
                            sImage.Save(ms, System.Drawing.Imaging.ImageFormat.Tiff)
                        Case "tiff"
                            sImage.Save(ms, System.Drawing.Imaging.ImageFormat.Tiff)
                        Case "wmf"
                            sImage.Save(ms, System.Drawing.Imaging.ImageFormat.Wmf)
                    End Select

                    If Not ms Is Nothing Then
                        ' MemoryStream.ToArray still returns the buffered bytes after Close.
                        ms.Close()
                        Dim byteData() As Byte = ms.ToArray
                        ' An empty buffer means nothing was encoded, and then no file is created.
                        If byteData.Length > 0 Then
                            System.IO.File.WriteAllBytes(ImagePath, byteData)
                            rtn = System.IO.File.Exists(ImagePath)
                        End If
                    End If


                End If

            End If
        End If

        Err.Clear()
        Return rtn
    End Function

End Class
