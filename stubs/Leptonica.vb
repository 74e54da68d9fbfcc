' Stand-in for Leptonica, the image library: reads any image System.Drawing reads and writes it out (JPEG and the other formats System.Drawing writes).
Namespace Leptonica
    Public Enum ImageFileFormatTypes
        IFF_UNKNOWN = 0
        IFF_BMP = 1
        IFF_JFIF_JPEG = 2
        IFF_PNG = 3
        IFF_TIFF = 4
        IFF_GIF = 5
    End Enum

    Public Class Pix
        Implements IDisposable
        Friend Shared ReadOnly Formats As Imaging.ImageFormat() = {Nothing, Imaging.ImageFormat.Bmp, Imaging.ImageFormat.Jpeg, Imaging.ImageFormat.Png, Imaging.ImageFormat.Tiff, Imaging.ImageFormat.Gif}
        Friend Bmp As Bitmap, InputFormat As ImageFileFormatTypes
        ' Fails when the file is not an image System.Drawing can read. Transparent parts become white.
        Public Shared Function Read(path As String) As Pix
            Using im = Image.FromFile(path)
                Dim p As New Pix With {.Bmp = New Bitmap(im.Width, im.Height), .InputFormat = Math.Max(0, Array.FindIndex(Formats, Function(f) f IsNot Nothing AndAlso f.Guid = im.RawFormat.Guid))}
                Using g = Graphics.FromImage(p.Bmp)
                    g.Clear(Color.White)
                    g.DrawImage(im, 0, 0, im.Width, im.Height)
                End Using
                Return p
            End Using
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            Bmp.Dispose()
        End Sub
    End Class

    Public Class Pix1
        Public Shared Function pixGetInputFormat(pix As Pix) As ImageFileFormatTypes
            Return pix.InputFormat
        End Function
    End Class

    Public Class WriteFile
        Public Shared Sub pixWrite(path As String, pix As Pix, format As ImageFileFormatTypes)
            pix.Bmp.Save(path, If(Pix.Formats(format), Imaging.ImageFormat.Png))
        End Sub
    End Class
End Namespace
