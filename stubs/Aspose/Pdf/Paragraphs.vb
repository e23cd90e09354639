' Stand-in for Aspose.Pdf's page paragraphs and Image (the paid Aspose.Pdf library): an image added
' to a page is drawn on it at once with PDFsharp, inside the page's PageInfo.Margin.
Imports PdfSharp.Drawing

Namespace Aspose.Pdf

    Partial Public Class Page
        Private _paragraphs As Paragraphs

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                If _paragraphs Is Nothing Then _paragraphs = New Paragraphs(Me)
                Return _paragraphs
            End Get
        End Property
    End Class

    Public Class Paragraphs
        Private ReadOnly _page As Page

        Friend Sub New(page As Page)
            _page = page
        End Sub

        ' The image at its own size (its resolution), made smaller when it does not fit inside the
        ' margins, aspect ratio kept; placed in that box by its alignments (None: left, top).
        Public Sub Add(paragraph As Image)
            If paragraph.ImageStream.CanSeek Then paragraph.ImageStream.Position = 0
            Dim img = PdfSharp.Drawing.XImage.FromStream(paragraph.ImageStream)
            Dim info = _page.PageInfo, m = info.Margin
            Dim bw = info.Width - m.Left - m.Right, bh = info.Height - m.Top - m.Bottom
            Dim k = Math.Min(1, Math.Min(bw / img.PointWidth, bh / img.PointHeight))
            Dim w = img.PointWidth * k, h = img.PointHeight * k
            Dim x = m.Left + Offset(paragraph.HorizontalAlignment = HorizontalAlignment.Center, paragraph.HorizontalAlignment = HorizontalAlignment.Right, bw - w)
            Dim y = m.Top + Offset(paragraph.VerticalAlignment = VerticalAlignment.Center, paragraph.VerticalAlignment = VerticalAlignment.Bottom, bh - h)
            Using g = XGraphics.FromPdfPage(_page.EditPage())
                g.DrawImage(img, x, y, w, h)
            End Using
        End Sub

        ' The offset of a box in the free space: half of it when centred, all of it at the far end.
        Private Shared Function Offset(centre As Boolean, farEnd As Boolean, space As Double) As Double
            Return If(centre, space / 2, If(farEnd, space, 0))
        End Function
    End Class

    Public Class Image
        Public Property ImageStream As Stream
        Public Property HorizontalAlignment As HorizontalAlignment
        Public Property VerticalAlignment As VerticalAlignment
    End Class

End Namespace
