' Replaces WriteableBitmapEx, which no registry here serves: the members the window calls,
' working on Pbgra32 (premultiplied) pixels, 4 bytes a pixel in the order B, G, R, A.
Namespace System.Windows.Media.Imaging

    Public Module BitmapFactory

        ' The source converted to Pbgra32, as a new WriteableBitmap.
        Public Function ConvertToPbgra32Format(source As BitmapSource) As WriteableBitmap
            Return New WriteableBitmap(New FormatConvertedBitmap(source, PixelFormats.Pbgra32, Nothing, 0))
        End Function

    End Module

    Public Module WriteableBitmapExtensions

        Public Enum BlendMode
            Alpha
        End Enum

        Private Function ReadPixels(bmp As WriteableBitmap) As Byte()
            Dim pixels(bmp.PixelWidth * bmp.PixelHeight * 4 - 1) As Byte
            bmp.CopyPixels(pixels, bmp.PixelWidth * 4, 0)
            Return pixels
        End Function

        Private Sub WritePixels(bmp As WriteableBitmap, pixels As Byte())
            bmp.WritePixels(New Int32Rect(0, 0, bmp.PixelWidth, bmp.PixelHeight), pixels, bmp.PixelWidth * 4, 0)
        End Sub

        ' Draws sourceRect of source scaled into destRect of bmp. Each source pixel is multiplied
        ' by the tint colour (white leaves it as it is) and, with BlendMode.Alpha, composited over
        ' the target: per channel, source + target * (255 - source alpha) / 255.
        <System.Runtime.CompilerServices.Extension>
        Public Sub Blit(bmp As WriteableBitmap, destRect As Rect, source As WriteableBitmap, sourceRect As Rect, color As Color, blendMode As BlendMode)
            Dim target As Byte() = ReadPixels(bmp)
            Dim sourcePixels As Byte() = ReadPixels(source)
            Dim tint As Integer() = {color.B, color.G, color.R, color.A}
            Dim top As Integer = Math.Max(0, CInt(Math.Floor(destRect.Y)))
            Dim bottom As Integer = Math.Min(bmp.PixelHeight, CInt(Math.Ceiling(destRect.Bottom)))
            Dim left As Integer = Math.Max(0, CInt(Math.Floor(destRect.X)))
            Dim right As Integer = Math.Min(bmp.PixelWidth, CInt(Math.Ceiling(destRect.Right)))
            For y As Integer = top To bottom - 1
                Dim sy As Integer = CInt(Math.Floor(sourceRect.Y + (y - destRect.Y) * sourceRect.Height / destRect.Height))
                If (sy < 0 OrElse sy >= source.PixelHeight) Then Continue For
                For x As Integer = left To right - 1
                    Dim sx As Integer = CInt(Math.Floor(sourceRect.X + (x - destRect.X) * sourceRect.Width / destRect.Width))
                    If (sx < 0 OrElse sx >= source.PixelWidth) Then Continue For
                    Dim s As Integer = (sy * source.PixelWidth + sx) * 4
                    Dim t As Integer = (y * bmp.PixelWidth + x) * 4
                    ' Premultiplied: the colour channels scale with the tint's alpha as well.
                    Dim sourceAlpha As Integer = sourcePixels(s + 3) * tint(3) \ 255
                    For channel As Integer = 0 To 3
                        Dim value As Integer = sourcePixels(s + channel) * tint(channel) \ 255
                        If (channel < 3) Then value = value * tint(3) \ 255
                        target(t + channel) = CByte(value + target(t + channel) * (255 - sourceAlpha) \ 255)
                    Next
                Next
            Next
            WritePixels(bmp, target)
        End Sub

        ' Inverts each pixel's colour channels and keeps its alpha: premultiplied, c becomes alpha - c.
        <System.Runtime.CompilerServices.Extension>
        Public Sub Invert(bmp As WriteableBitmap)
            Dim pixels As Byte() = ReadPixels(bmp)
            For i As Integer = 0 To pixels.Length - 1 Step 4
                For channel As Integer = 0 To 2
                    pixels(i + channel) = CByte(pixels(i + 3) - pixels(i + channel))
                Next
            Next
            WritePixels(bmp, pixels)
        End Sub

    End Module

End Namespace
