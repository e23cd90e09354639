' Stand-in for Aspose.Pdf's page resources and XImage (the paid Aspose.Pdf library): the images
' PdfPig finds on a page, written in the format asked by System.Drawing.
Namespace Aspose.Pdf

    Partial Public Class Page
        Public ReadOnly Property Resources As Resources
            Get
                Return New Resources(Me)
            End Get
        End Property
    End Class

    Public Class Resources
        Private ReadOnly _page As Page

        Friend Sub New(page As Page)
            _page = page
        End Sub

        Public ReadOnly Property Images As IEnumerable(Of XImage)
            Get
                Return _page.Owner.Pig().GetPage(_page.Number).GetImages().Select(Function(i) New XImage(i)).ToList()
            End Get
        End Property
    End Class

    Public Class XImage
        Private ReadOnly _image As UglyToad.PdfPig.Content.IPdfImage

        Friend Sub New(image As UglyToad.PdfPig.Content.IPdfImage)
            _image = image
        End Sub

        ' PdfPig decodes the image to PNG; a JPEG (DCT) image is read from its own bytes.
        Public Sub Save(stream As Stream, format As System.Drawing.Imaging.ImageFormat)
            Dim data As Byte() = Nothing
            If Not _image.TryGetPng(data) Then data = _image.RawMemory.ToArray()
            Dim img As System.Drawing.Image
            Try
                img = System.Drawing.Image.FromStream(New MemoryStream(data))
            Catch ex As ArgumentException
                Throw New NotSupportedException("The image's encoding cannot be read.", ex)
            End Try
            Using img
                img.Save(stream, format)
            End Using
        End Sub
    End Class

End Namespace
