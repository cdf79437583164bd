' Stand-in for the Image2ZPL library that part 005's clsZebra calls, which no registry serves: it
' converts a bitmap into a ZPL II graphic field.
Imports System.Drawing
Imports System.Text

Public Class Convert

    ''' <summary>
    ''' A ^GFA graphic field at (x, y): one bit a pixel, set where the pixel is dark, each row padded
    ''' to whole bytes and written in hexadecimal.
    ''' </summary>
    Public Shared Function BitmapToZPLII(bitmap As Bitmap, x As Integer, y As Integer) As String
        Dim bytesPerRow As Integer = (bitmap.Width + 7) \ 8
        Dim hex As New StringBuilder()
        For row As Integer = 0 To bitmap.Height - 1
            For column As Integer = 0 To bytesPerRow * 8 - 1 Step 8
                Dim bits As Integer = 0
                For bit As Integer = 0 To 7
                    If column + bit < bitmap.Width AndAlso bitmap.GetPixel(column + bit, row).GetBrightness() < 0.5 Then bits = bits Or (&H80 >> bit)
                Next
                hex.Append(bits.ToString("X2"))
            Next
        Next
        Dim total As Integer = bytesPerRow * bitmap.Height
        Return String.Format("^FO{0},{1}^GFA,{2},{2},{3},{4}^FS", x, y, total, bytesPerRow, hex)
    End Function

End Class
