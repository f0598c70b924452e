Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Public Module RibbonIconHelper

    ''' <summary>
    ''' Aspect-fit image into a targetSize ⨯ targetSize Bitmap with high-quality
    ''' settings. Ensures the full image is visible without stretching — if the
    ''' source isn't square, it is centred and the excess space stays transparent.
    ''' </summary>
    Public Function ResizeForRibbon(source As Image, targetSize As Integer) As Bitmap
        ' A null source gives Nothing rather than an empty icon.
        If source Is Nothing Then Return Nothing

        Dim result As New Bitmap(targetSize, targetSize, PixelFormat.Format32bppArgb)
        result.SetResolution(source.HorizontalResolution, source.VerticalResolution)

        Using g As Graphics = Graphics.FromImage(result)
            g.Clear(Color.Transparent)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.SmoothingMode = SmoothingMode.HighQuality
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.CompositingQuality = CompositingQuality.HighQuality

            ' The smaller ratio lets the longer side fill the square. For example, a 64×32 source
            ' at size 32 gives scale 0.5, a 32×16 draw and offsetY 8.
            Dim scale As Double = Math.Min(CDbl(targetSize) / source.Width, _
                                           CDbl(targetSize) / source.Height)
            Dim drawW As Integer = CInt(source.Width * scale)
            Dim drawH As Integer = CInt(source.Height * scale)
            ' Integer division rounds down, so an odd leftover puts the extra transparent pixel on
            ' the right or bottom.
            Dim offsetX As Integer = (targetSize - drawW) \ 2
            Dim offsetY As Integer = (targetSize - drawH) \ 2

            g.DrawImage(source, offsetX, offsetY, drawW, drawH)
        End Using

        Return result
    End Function

    Public Const RegularIconSize As Integer = 16
    Public Const LargeIconSize As Integer = 32

End Module
