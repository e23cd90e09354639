' Stand-in for the Aspose.Pdf stamps (the paid Aspose.Pdf library). TextStamp, PdfPageStamp and
' ImageStamp are drawn on the page with PDFsharp's XGraphics.
Imports System.Drawing.Imaging
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Namespace Aspose.Pdf

    ' Placement: the stamp box is aligned on the page (None: at the bottom-left corner), the
    ' margins keep it off the aligned edges, XIndent moves it right and YIndent up, and it is
    ' turned RotateAngle degrees counter-clockwise about its centre. Opacity applies to text and
    ' images; Width, Height and Zoom size an image; OutlineWidth is kept but not used.
    Public MustInherit Class Stamp
        Public Property Background As Boolean
        Public Property HorizontalAlignment As HorizontalAlignment
        Public Property VerticalAlignment As VerticalAlignment
        Public Property XIndent As Double
        Public Property YIndent As Double
        Public Property Opacity As Double = 1
        Public Property RotateAngle As Double
        Public Property TopMargin As Double
        Public Property BottomMargin As Double
        Public Property LeftMargin As Double
        Public Property RightMargin As Double
        Public Property Zoom As Double = 1
        Public Property Height As Double
        Public Property Width As Double
        Public Property OutlineWidth As Double

        ' The size of the stamp in points, and drawing it with its top-left corner at (0, 0).
        Friend MustOverride Function Measure(g As XGraphics) As XSize
        Friend MustOverride Sub Draw(g As XGraphics, size As XSize)

        Friend Sub Put(page As Page)
            DejaVuFontResolver.Ensure()
            Using g = XGraphics.FromPdfPage(page.EditPage(), If(Background, XGraphicsPdfPageOptions.Prepend, XGraphicsPdfPageOptions.Append))
                Dim sz = Measure(g), pw = g.PageSize.Width, ph = g.PageSize.Height
                Dim x = XIndent, y = YIndent ' lower-left corner, from the page's lower-left
                Select Case HorizontalAlignment
                    Case HorizontalAlignment.Left : x += LeftMargin
                    Case HorizontalAlignment.Center : x += (pw - sz.Width) / 2
                    Case HorizontalAlignment.Right : x += pw - sz.Width - RightMargin
                End Select
                Select Case VerticalAlignment
                    Case VerticalAlignment.Bottom : y += BottomMargin
                    Case VerticalAlignment.Center : y += (ph - sz.Height) / 2
                    Case VerticalAlignment.Top : y += ph - sz.Height - TopMargin
                End Select
                ' XGraphics measures y downwards from the top.
                g.TranslateTransform(x + sz.Width / 2, ph - y - sz.Height / 2)
                g.RotateTransform(-RotateAngle)
                g.TranslateTransform(-sz.Width / 2, -sz.Height / 2)
                Draw(g, sz)
            End Using
        End Sub
    End Class

    Public Class TextStamp
        Inherits Stamp

        Private ReadOnly _value As String

        Public Sub New(value As String)
            _value = value
        End Sub

        Public ReadOnly Property TextState As New Text.TextState()

        Private Function MakeFont() As XFont
            Dim family = If(TextState.Font Is Nothing, "DejaVu Sans", TextState.Font.FontName)
            Return New XFont(family, TextState.FontSize, XFontStyleEx.Regular, New XPdfFontOptions(PdfFontEncoding.Unicode))
        End Function

        Friend Overrides Function Measure(g As XGraphics) As XSize
            Return g.MeasureString(_value, MakeFont())
        End Function

        Friend Overrides Sub Draw(g As XGraphics, size As XSize)
            Dim c = TextState.ForegroundColor.Value
            Dim a = CInt(Math.Max(0, Math.Min(1, Opacity)) * 255)
            g.DrawString(_value, MakeFont(), New XSolidBrush(XColor.FromArgb(a, c.R, c.G, c.B)), 0, 0, XStringFormats.TopLeft)
        End Sub
    End Class

    ' Another PDF page drawn at its own size. Debian's wkhtmltopdf (built on a Qt without
    ' wkhtmltopdf's patches) paints its page and the root element's box white before the HTML,
    ' whatever their background; those white fills from the corner are left out, so that the page
    ' under the stamp shows through.
    Public Class PdfPageStamp
        Inherits Stamp

        Private Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
        Private Shared ReadOnly Paper As New System.Text.RegularExpressions.Regex("\b1 1 1 scn(\s+/\S+ gs)?\s+q\s+(\S+\s+){6}cm\s+0 0 \S+ \S+ re\s+f\b")
        Private ReadOnly _source As Page
        Private _form As XPdfForm

        Public Sub New(page As Page)
            _source = page
        End Sub

        Friend Overrides Function Measure(g As XGraphics) As XSize
            If _form Is Nothing Then
                Using copy As New Document(New MemoryStream(_source.Owner.PlainBytes()))
                    For Each c As PdfSharp.Pdf.Advanced.PdfContent In copy.Edit().Pages(_source.Index).Contents
                        Dim t = Latin1.GetString(c.Stream.UnfilteredValue)
                        Dim u = Paper.Replace(t, Function(m) m.Value.Remove(m.Length - 1) & "n")
                        If u = t Then Continue For
                        c.Stream.Value = Latin1.GetBytes(u)
                        c.Elements.Remove("/Filter")
                        c.Elements.Remove("/DecodeParms")
                    Next
                    _form = XPdfForm.FromStream(New MemoryStream(copy.PlainBytes()))
                End Using
                _form.PageNumber = _source.Number
            End If
            Return New XSize(_form.PointWidth, _form.PointHeight)
        End Function

        Friend Overrides Sub Draw(g As XGraphics, size As XSize)
            g.DrawImage(_form, 0, 0, size.Width, size.Height)
        End Sub
    End Class

    ' An image file, Width x Height points (at first its size in pixels) times Zoom.
    Public Class ImageStamp
        Inherits Stamp

        Private ReadOnly _file As String
        Private _image As PdfSharp.Drawing.XImage, _imageOpacity As Double

        Public Sub New(file As String)
            _file = file
            Using bmp As New Bitmap(New MemoryStream(System.IO.File.ReadAllBytes(file)))
                Width = bmp.Width : Height = bmp.Height
            End Using
        End Sub

        Friend Overrides Function Measure(g As XGraphics) As XSize
            Return New XSize(Width * Zoom, Height * Zoom)
        End Function

        ' Drawn from a PNG copy whose alpha is multiplied by Opacity, made once for all pages.
        Friend Overrides Sub Draw(g As XGraphics, size As XSize)
            If _image Is Nothing OrElse _imageOpacity <> Opacity Then _image = MakeImage()
            g.DrawImage(_image, 0, 0, size.Width, size.Height)
        End Sub

        Private Function MakeImage() As PdfSharp.Drawing.XImage
            _imageOpacity = Opacity
            Dim png As New MemoryStream()
            Using src As New Bitmap(New MemoryStream(System.IO.File.ReadAllBytes(_file))), bmp As New Bitmap(src)
                Dim data = bmp.LockBits(New System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
                Dim px(data.Stride * bmp.Height - 1) As Byte
                Runtime.InteropServices.Marshal.Copy(data.Scan0, px, 0, px.Length)
                For i = 3 To px.Length - 1 Step 4
                    px(i) = CByte(px(i) * Math.Max(0, Math.Min(1, Opacity)))
                Next
                Runtime.InteropServices.Marshal.Copy(px, 0, data.Scan0, px.Length)
                bmp.UnlockBits(data)
                bmp.Save(png, ImageFormat.Png)
            End Using
            Return PdfSharp.Drawing.XImage.FromStream(png)
        End Function
    End Class

End Namespace
