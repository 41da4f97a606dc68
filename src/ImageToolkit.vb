' Scales images into new bitmaps using high-quality GDI+ drawing settings.
' ResizeImageWithAspectRatio works out a size that fits inside the given bounds and passes it to
' ResizeImageHighQuality, which does all the drawing. The source image is only read, and the
' caller owns and must dispose the returned Bitmap.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Namespace BRALATO
Friend Module ImageToolkit


    ''' <summary>
    ''' レベル１：高品質リサイズ（アスペクト比無視）
    ''' </summary>
    Public Function ResizeImageHighQuality(
    originalImage As Image,
    targetSize As Size,
    Optional interpolation As InterpolationMode = InterpolationMode.HighQualityBicubic
) As Bitmap
        ' The new bitmap takes the target size exactly, so the source is stretched whenever its
        ' proportions differ from the target's.
        Dim resizedImage As New Bitmap(targetSize.Width, targetSize.Height)

        ' Mono's GDI+ gives new bitmaps a resolution of 0, which SetResolution refuses.
        If originalImage.HorizontalResolution > 0 Then
            resizedImage.SetResolution(originalImage.HorizontalResolution, originalImage.VerticalResolution)
        End If

        Using g As Graphics = Graphics.FromImage(resizedImage)
            g.CompositingQuality = CompositingQuality.HighQuality
            g.SmoothingMode = SmoothingMode.HighQuality
            g.InterpolationMode = interpolation
            g.PixelOffsetMode = PixelOffsetMode.HighQuality

            g.DrawImage(originalImage, New Rectangle(Point.Empty, targetSize))
        End Using

        Return resizedImage
    End Function

    ''' <summary>
    ''' レベル２：アスペクト比を保持してリサイズ
    ''' </summary>
    Public Function ResizeImageWithAspectRatio(
    originalImage As Image,
    maxSize As Size,
    Optional interpolation As InterpolationMode = InterpolationMode.HighQualityBicubic
) As Bitmap
        ' VB's / on integers yields a floating result, so the ratios keep their fractions, and the
        ' smaller ratio makes both sides fit. Example: 800x600 into 400x400 gives 0.5 and about
        ' 0.667, so the ratio is 0.5 and the result is 400x300.
        Dim ratioX As Single = maxSize.Width / originalImage.Width
        Dim ratioY As Single = maxSize.Height / originalImage.Height
        Dim ratio As Single = Math.Min(ratioX, ratioY)

        ' A side that would round to 0 pixels is kept at 1, the smallest size a Bitmap can have.
        Dim newWidth As Integer = Math.Max(1, CInt(originalImage.Width * ratio))
        Dim newHeight As Integer = Math.Max(1, CInt(originalImage.Height * ratio))
        Dim newSize As New Size(newWidth, newHeight)

        Return ResizeImageHighQuality(originalImage, newSize, interpolation)
    End Function


End Module
End Namespace
