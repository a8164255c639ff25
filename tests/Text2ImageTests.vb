Imports System.Drawing
Imports System.Drawing.Imaging
Imports EldeRia

Public Class Text2ImageTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "text2image_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    Private Function F(name As String) As String
        Return Path.Combine(dir, name)
    End Function

    ' Reads a written image without going through text2image's own loader.
    Private Shared Function Load(file As String) As Bitmap
        Return New Bitmap(New MemoryStream(IO.File.ReadAllBytes(file)))
    End Function

    Private Shared Function Dark(c As Color) As Boolean
        Return c.A = 255 AndAlso c.R < 80 AndAlso c.G < 80 AndAlso c.B < 80
    End Function

    Private Shared Function Count(bm As Bitmap, x0 As Integer, y0 As Integer, x1 As Integer, y1 As Integer, test As Func(Of Color, Boolean)) As Integer
        Dim n As Integer = 0
        For x As Integer = x0 To x1 - 1
            For y As Integer = y0 To y1 - 1
                If test(bm.GetPixel(x, y)) Then n += 1
            Next
        Next
        Return n
    End Function

    ' A plain picture of one colour, saved as the given file.
    Private Function Picture(name As String, width As Integer, height As Integer, fill As Color) As String
        Using bm As New Bitmap(width, height)
            Using g As Graphics = Graphics.FromImage(bm)
                g.Clear(fill)
            End Using
            bm.Save(F(name), If(name.EndsWith(".png"), ImageFormat.Png, ImageFormat.Bmp))
        End Using
        Return F(name)
    End Function

    <Fact>
    Public Sub CreateTextImageWritesTheTextWithTheDateInEveryFormat()
        Assert.True(text2image.CreateTextImage("Total @@DATE(yyyy)@@", "", F("t.png"), MinX:=400, MinY:=100))
        Assert.True(text2image.PlainText2Image("Total " & Now.ToString("yyyy"), F("plain.png"), MinX:=400, MinY:=100))
        Assert.Equal(IO.File.ReadAllBytes(F("plain.png")), IO.File.ReadAllBytes(F("t.png")))
        Dim size As Size
        Using bm As Bitmap = Load(F("t.png"))
            ' One line fitted into the 400x100 canvas, which then shrinks to the text.
            size = bm.Size
            Assert.InRange(bm.Width, 150, 400)
            Assert.InRange(bm.Height, 40, 100)
            ' PNG: the white background is transparent, the letters are dark.
            Assert.Equal(0, bm.GetPixel(0, 0).A)
            Assert.InRange(Count(bm, 0, 0, bm.Width, bm.Height, AddressOf Dark), bm.Width * bm.Height \ 20, bm.Width * bm.Height \ 2)
        End Using
        For Each kind In {("jpg", ImageFormat.Jpeg), ("bmp", ImageFormat.Bmp), ("gif", ImageFormat.Gif), ("tif", ImageFormat.Tiff)}
            Dim target As String = F("t." & kind.Item1)
            Assert.True(text2image.CreateTextImage("Total @@DATE(yyyy)@@", "", target, MinX:=400, MinY:=100))
            Using bm As Bitmap = Load(target)
                Assert.Equal(kind.Item2.Guid, bm.RawFormat.Guid)
                Assert.Equal(size, bm.Size)
                Dim corner As Color = bm.GetPixel(0, 0)
                Assert.True(corner.A = 255 AndAlso corner.R > 240 AndAlso corner.B > 240, target & " " & corner.ToString())
                Assert.InRange(Count(bm, 0, 0, bm.Width, bm.Height, AddressOf Dark), bm.Width * bm.Height \ 20, bm.Width * bm.Height \ 2)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub AnExistingTargetIsKeptUnlessOverwriteIsAsked()
        Dim target As String = Picture("old.bmp", 10, 10, Color.Red)
        Assert.False(text2image.CreateTextImage("new", "", target))
        Using bm As Bitmap = Load(target)
            Assert.Equal(New Size(10, 10), bm.Size)
        End Using
        Assert.True(text2image.CreateTextImage("new", "", target, DoOverWrite:=True, MinX:=200, MinY:=50))
        Using bm As Bitmap = Load(target)
            Assert.InRange(bm.Width, 30, 200)
            Assert.InRange(bm.Height, 20, 50)
        End Using
        Assert.False(text2image.CreateTextImage("new", "", ""))
        ' An empty text measures nothing, so there is no image to write.
        Assert.False(text2image.PlainText2Image("", F("empty.png")))
        Assert.False(IO.File.Exists(F("empty.png")))
    End Sub

    <Fact>
    Public Sub CreateTextImageStitchesTheTextToAPicture()
        Dim red As String = Picture("red.bmp", 100, 50, Color.Red)
        Dim deleted() As String = Nothing
        ' Stacked: the picture on top, the text below it on white.
        Assert.True(text2image.CreateTextImage("Text", red, F("stacked.bmp"), Files2Delete:=deleted))
        Assert.Equal(2, deleted.Length)
        Assert.False(deleted.Any(Function(d) IO.File.Exists(d)))
        Using bm As Bitmap = Load(F("stacked.bmp"))
            Assert.Equal(100, bm.Width)
            Assert.InRange(bm.Height, 70, 150)
            Assert.Equal(100 * 50, Count(bm, 0, 0, 100, 50, Function(c) c.ToArgb() = Color.Red.ToArgb()))
            ' The text image's transparent background shows the white fill (SourceOver).
            Dim below As Integer = 100 * (bm.Height - 50)
            Assert.InRange(Count(bm, 0, 50, 100, bm.Height, Function(c) c.R > 240 AndAlso c.G > 240), below \ 3, below)
            Assert.InRange(Count(bm, 0, 50, 100, bm.Height, AddressOf Dark), below \ 50, below \ 2)
        End Using
        ' Side by side: the text on the left, the picture on the right, shrunk to MaxX keeping the aspect.
        Assert.True(text2image.CreateTextImage("Text", red, F("side.bmp"), StichOnTopOfEachOther:=False))
        Assert.True(text2image.CreateTextImage("Text", red, F("small.bmp"), StichOnTopOfEachOther:=False, MaxX:=100))
        Using side As Bitmap = Load(F("side.bmp")), small As Bitmap = Load(F("small.bmp"))
            Assert.Equal(50, side.Height)
            Assert.InRange(side.Width, 150, 300)
            Dim textWidth As Integer = side.Width - 100
            Assert.Equal(100 * 50, Count(side, textWidth, 0, side.Width, 50, Function(c) c.ToArgb() = Color.Red.ToArgb()))
            Assert.InRange(Count(side, 0, 0, textWidth, 50, AddressOf Dark), textWidth, textWidth * 25)
            Assert.Equal(100, small.Width)
            Assert.InRange(small.Height, 50 * 100 \ side.Width - 1, 50 * 100 \ side.Width + 1)
        End Using
    End Sub

    <Fact>
    Public Sub RenderOnImageDrawsTheTextOntoThePicture()
        Dim red As String = Picture("red.bmp", 300, 100, Color.Red)
        Assert.True(text2image.CreateTextImage("Text", red, F("on.bmp"), RenderOnImage:=True))
        Using bm As Bitmap = Load(F("on.bmp"))
            Assert.Equal(New Size(300, 100), bm.Size)
            Assert.Equal(Color.Red.ToArgb(), bm.GetPixel(0, 0).ToArgb())
            Assert.InRange(Count(bm, 0, 0, 300, 100, AddressOf Dark), 300, 15000)
        End Using
    End Sub

    <Fact>
    Public Sub StichImagesPutsTheSecondOnTopOrTheFirstOnTheLeft()
        Dim red As String = Picture("red.bmp", 40, 20, Color.Red)
        Dim blue As String = Picture("blue.bmp", 20, 20, Color.Blue)
        Assert.True(text2image.StichImages(red, blue, F("stacked.bmp")))
        Using bm As Bitmap = Load(F("stacked.bmp"))
            ' Blue is scaled to the wider width, 40x40, and lies on top.
            Assert.Equal(New Size(40, 60), bm.Size)
            Assert.Equal(Color.Blue.ToArgb(), bm.GetPixel(20, 20).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), bm.GetPixel(20, 50).ToArgb())
        End Using
        Assert.True(text2image.StichImages(red, blue, F("side.bmp"), False))
        Using bm As Bitmap = Load(F("side.bmp"))
            Assert.Equal(New Size(60, 20), bm.Size)
            Assert.Equal(Color.Red.ToArgb(), bm.GetPixel(20, 10).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), bm.GetPixel(50, 10).ToArgb())
        End Using
        ' A PNG source loses its white on loading; the white fill shows through it.
        Dim white As String = Picture("white.png", 40, 20, Color.White)
        Assert.True(text2image.StichImages(red, white, F("white.bmp")))
        Using bm As Bitmap = Load(F("white.bmp"))
            Assert.Equal(Color.White.ToArgb(), bm.GetPixel(20, 10).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub ResizeImageKeepsTheAspectWithTransparentMargins()
        Using red As New Bitmap(100, 50)
            Using g As Graphics = Graphics.FromImage(red)
                g.Clear(Color.Red)
            End Using
            Dim tall As Bitmap = text2image.ResizeImage(red, 100, 100)
            Assert.Equal(New Size(100, 100), tall.Size)
            Assert.Equal(0, tall.GetPixel(50, 24).A)
            Assert.Equal(Color.Red.ToArgb(), tall.GetPixel(50, 25).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), tall.GetPixel(50, 74).ToArgb())
            Assert.Equal(0, tall.GetPixel(50, 75).A)
            Dim wide As Bitmap = text2image.ResizeImage(red, 200, 50)
            Assert.Equal(0, wide.GetPixel(49, 25).A)
            Assert.Equal(Color.Red.ToArgb(), wide.GetPixel(50, 25).ToArgb())
            Assert.Equal(0, wide.GetPixel(150, 25).A)
        End Using
    End Sub

    <Fact>
    Public Sub BitMapToFileAndFromFileRoundTrip()
        Dim bm As New Bitmap(20, 10)
        For x As Integer = 0 To 19
            For y As Integer = 0 To 9
                bm.SetPixel(x, y, If(x < 10, Color.White, Color.FromArgb(255, 10, 200, 30)))
            Next
        Next
        Assert.True(text2image.BitMapToFile(bm, F("a.bmp")))
        Dim back As Bitmap = text2image.BitMapFromFile(F("a.bmp"))
        Assert.Equal(New Size(20, 10), back.Size)
        Assert.Equal(Color.White.ToArgb(), back.GetPixel(5, 5).ToArgb())
        Assert.Equal(Color.FromArgb(255, 10, 200, 30).ToArgb(), back.GetPixel(15, 5).ToArgb())
        ' PNG: white turns transparent, on saving and again on loading.
        Assert.True(text2image.BitMapToFile(bm, F("a.png")))
        back = text2image.BitMapFromFile(F("a.png"))
        Assert.Equal(0, back.GetPixel(5, 5).A)
        Assert.Equal(Color.FromArgb(255, 10, 200, 30).ToArgb(), back.GetPixel(15, 5).ToArgb())
        ' An existing file is kept unless DoOverwrite; an unknown extension writes nothing.
        Assert.False(text2image.BitMapToFile(bm, F("a.bmp")))
        Assert.True(text2image.BitMapToFile(bm, F("a.bmp"), True))
        Assert.False(text2image.BitMapToFile(bm, F("a.txt")))
        Assert.False(IO.File.Exists(F("a.txt")))
        IO.File.WriteAllBytes(F("empty.png"), New Byte() {})
        Assert.Null(text2image.BitMapFromFile(F("empty.png")))
        Assert.Null(text2image.BitMapFromFile(F("missing.png")))
    End Sub
End Class
