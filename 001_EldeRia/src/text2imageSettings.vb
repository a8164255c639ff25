Imports System.Drawing.Drawing2D

''' <summary>
''' Drawing quality that text2image applies to every Graphics it draws with.
''' </summary>
<Serializable()> Public Class text2imageSettings

    Public Property Compositing_Quality As CompositingQuality
    Public Property Interpolation_Mode As InterpolationMode
    Public Property PixelOffset_Mode As PixelOffsetMode
    Public Property Smoothmode As SmoothingMode
    Public Property Compositing_Mode As CompositingMode

    Public Sub New()
        Compositing_Quality = CompositingQuality.HighQuality
        Interpolation_Mode = InterpolationMode.HighQualityBicubic
        PixelOffset_Mode = PixelOffsetMode.HighQuality
        Smoothmode = SmoothingMode.HighQuality
        ' SourceOver blends drawn images onto what is already there, so the white fill shows
        ' through the transparent margins that ResizeImage leaves.
        Compositing_Mode = CompositingMode.SourceOver
    End Sub

End Class
