' Stand-in for Kaliko.ImageLibrary (KalikoImage and PadScaling), on System.Drawing.
Imports System.Drawing.Imaging

Namespace Kaliko.ImageLibrary

    Public Class KalikoImage
        Implements IDisposable

        Private _bmp As Bitmap

        ' The file is read into memory, so it is not held open.
        Public Sub New(fileName As String)
            Using src As New Bitmap(New MemoryStream(File.ReadAllBytes(fileName)))
                _bmp = New Bitmap(src)
            End Using
        End Sub

        Private Sub New(bmp As Bitmap)
            _bmp = bmp
        End Sub

        Public Property BackgroundColor As System.Drawing.Color = System.Drawing.Color.White

        Public Sub RotateFlip(rotateFlipType As RotateFlipType)
            _bmp.RotateFlip(rotateFlipType)
        End Sub

        ' A new image of the scaling's size: this image as large as fits, aspect ratio kept,
        ' centred on the background colour.
        Public Function Scale(scaling As Scaling.PadScaling) As KalikoImage
            Dim k = Math.Min(scaling.Width / _bmp.Width, scaling.Height / _bmp.Height)
            Dim w = CInt(_bmp.Width * k), h = CInt(_bmp.Height * k)
            Dim bmp As New Bitmap(scaling.Width, scaling.Height, PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(bmp)
                g.Clear(BackgroundColor)
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.DrawImage(_bmp, (scaling.Width - w) \ 2, (scaling.Height - h) \ 2, w, h)
            End Using
            Return New KalikoImage(bmp) With {.BackgroundColor = BackgroundColor}
        End Function

        ' JPEG at the quality (0..100); transparent parts come out in the background colour.
        Public Sub SaveJpg(stream As Stream, quality As Long)
            Using bmp As New Bitmap(_bmp.Width, _bmp.Height, PixelFormat.Format24bppRgb), g = Graphics.FromImage(bmp)
                g.Clear(BackgroundColor)
                g.DrawImage(_bmp, 0, 0, _bmp.Width, _bmp.Height)
                Dim ps As New EncoderParameters(1)
                ps.Param(0) = New EncoderParameter(Encoder.Quality, Math.Max(0L, Math.Min(100L, quality)))
                bmp.Save(stream, ImageCodecInfo.GetImageEncoders().First(Function(c) c.FormatID = ImageFormat.Jpeg.Guid), ps)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _bmp IsNot Nothing Then _bmp.Dispose()
            _bmp = Nothing
        End Sub
    End Class

End Namespace

Namespace Kaliko.ImageLibrary.Scaling

    Public Class PadScaling
        Public Sub New(width As Integer, height As Integer)
            Me.Width = width
            Me.Height = height
        End Sub

        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Height As Integer
    End Class

End Namespace
