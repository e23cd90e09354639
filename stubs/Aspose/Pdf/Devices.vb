' Stand-in for Aspose.Pdf.Devices (the paid Aspose.Pdf library): a page rendered at the device's
' resolution by Debian's pdftoppm (poppler-utils) as PNG or JPEG; BMP and GIF converted from the
' PNG with System.Drawing, and so is TIFF, one page to a file (libgdiplus writes no multi-page TIFF).
Namespace Aspose.Pdf.Devices

    Public Class Resolution
        Public Sub New(dpi As Integer)
            Me.Dpi = dpi
        End Sub

        ''' <summary>
        ''' Aspose.Pdf's Resolution keeps separate X and Y values, but this stub keeps only the one
        ''' Dpi and uses it for both axes.
        ''' </summary>
        Public ReadOnly Property Dpi As Integer
    End Class

    Public MustInherit Class PageDevice
        Private ReadOnly _format As System.Drawing.Imaging.ImageFormat

        Protected Sub New(resolution As Resolution, format As System.Drawing.Imaging.ImageFormat)
            Me.Resolution = resolution
            _format = format
        End Sub

        Public ReadOnly Property Resolution As Resolution

        Public Sub Process(page As Page, outputFile As String)
            Dim jpeg = TryCast(Me, JpegDevice)
            ' A JpegDevice quality of 0 or below makes pdftoppm write PNG, and those PNG bytes go
            ' to the file unchanged, whereas Aspose.Pdf's JpegDevice always writes JPEG.
            Dim data = Poppler.Render(page, Resolution.Dpi, If(jpeg Is Nothing, 0, jpeg.Quality))
            If _format Is System.Drawing.Imaging.ImageFormat.Bmp OrElse _format Is System.Drawing.Imaging.ImageFormat.Gif OrElse _format Is System.Drawing.Imaging.ImageFormat.Tiff Then
                Using img As New System.Drawing.Bitmap(New MemoryStream(data))
                    img.SetResolution(Resolution.Dpi, Resolution.Dpi)
                    img.Save(outputFile, _format)
                End Using
            Else
                File.WriteAllBytes(outputFile, data)
            End If
        End Sub
    End Class

    Public Class BmpDevice
        Inherits PageDevice
        Public Sub New(resolution As Resolution)
            MyBase.New(resolution, System.Drawing.Imaging.ImageFormat.Bmp)
        End Sub
    End Class

    Public Class GifDevice
        Inherits PageDevice
        Public Sub New(resolution As Resolution)
            MyBase.New(resolution, System.Drawing.Imaging.ImageFormat.Gif)
        End Sub
    End Class

    Public Class PngDevice
        Inherits PageDevice
        Public Sub New(resolution As Resolution)
            MyBase.New(resolution, System.Drawing.Imaging.ImageFormat.Png)
        End Sub
    End Class

    Public Class JpegDevice
        Inherits PageDevice

        Public Sub New(resolution As Resolution, quality As Integer)
            MyBase.New(resolution, System.Drawing.Imaging.ImageFormat.Jpeg)
            Me.Quality = quality
        End Sub

        Public ReadOnly Property Quality As Integer
    End Class

    ' A document device in Aspose.Pdf: pages fromPage to toPage into one TIFF file, here one page.
    Public Class TiffDevice
        Inherits PageDevice
        Public Sub New(resolution As Resolution)
            MyBase.New(resolution, System.Drawing.Imaging.ImageFormat.Tiff)
        End Sub

        Public Overloads Sub Process(document As Document, fromPage As Integer, toPage As Integer, outputFile As String)
            ' Aspose.Pdf writes each page of the range into the file, but here any range other
            ' than a single page throws.
            If toPage <> fromPage Then Throw New NotSupportedException("A multi-page TIFF cannot be written here.")
            Process(document.Pages(fromPage), outputFile)
        End Sub
    End Class

End Namespace

Namespace Aspose.Pdf

    Friend Module Poppler
        ' One page of the document as PNG, or as JPEG at jpegQuality (1-100), by pdftoppm.
        Friend Function Render(page As Page, dpi As Integer, Optional jpegQuality As Integer = 0) As Byte()
            Dim dir = Path.Combine(Path.GetTempPath(), "pdftoppm-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir)
            Try
                Dim input = Path.Combine(dir, "in.pdf")
                File.WriteAllBytes(input, page.Owner.PlainBytes())
                Dim format = If(jpegQuality > 0, "-jpeg -jpegopt quality=" & Math.Min(100, jpegQuality), "-png")
                Dim args = $"{format} -r {dpi} -f {page.Number} -l {page.Number} -singlefile ""{input}"" ""{Path.Combine(dir, "out")}"""
                Dim err As String
                Using p = System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo("pdftoppm", args) With {.UseShellExecute = False, .RedirectStandardError = True})
                    err = p.StandardError.ReadToEnd()
                    p.WaitForExit()
                End Using
                Dim out = Directory.GetFiles(dir, "out.*").FirstOrDefault()
                If out Is Nothing Then Throw New IOException($"pdftoppm could not render page {page.Number}: {err.Trim()}")
                Return File.ReadAllBytes(out)
            Finally
                Try : Directory.Delete(dir, True) : Catch : End Try
            End Try
        End Function
    End Module

End Namespace
