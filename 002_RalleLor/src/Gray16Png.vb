' Decodes PNG bytes into a row-major array of 16-bit gray samples, converting any other pixel
' format to Gray16 first. On any failure it returns Nothing with width and height left at zero. On
' success both hold the image size.
Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Module Gray16Png
    Public Function TryDecode(ByVal bytes() As Byte,
                              ByRef width As Integer, ByRef height As Integer) As UInt16()
        width = 0 : height = 0
        If bytes Is Nothing OrElse bytes.Length < 33 Then Return Nothing
        Try
            Using ms As New MemoryStream(bytes, False)
                ' OnLoad decodes everything before End Using disposes the stream, and
                ' IgnoreColorProfile leaves the embedded profile unapplied.
                Dim decoder As New PngBitmapDecoder(
                    ms,
                    BitmapCreateOptions.PreservePixelFormat Or BitmapCreateOptions.IgnoreColorProfile,
                    BitmapCacheOption.OnLoad)
                If decoder.Frames Is Nothing OrElse decoder.Frames.Count = 0 Then Return Nothing
                Dim src As BitmapSource = decoder.Frames(0)
                If src.Format <> PixelFormats.Gray16 Then
                    src = New FormatConvertedBitmap(src, PixelFormats.Gray16, Nothing, 0)
                End If

                Dim w As Integer = src.PixelWidth
                Dim h As Integer = src.PixelHeight
                If w < 1 OrElse h < 1 Then Return Nothing

                Dim pixels(w * h - 1) As UInt16
                ' The stride is w * 2 because a Gray16 pixel is two bytes, so pixel (x, y) lands
                ' at index y * w + x; in a 100-wide image, row 1 starts at 100.
                src.CopyPixels(pixels, w * 2, 0)

                width = w : height = h
                Return pixels
            End Using
        Catch
            Return Nothing
        End Try
    End Function
End Module
