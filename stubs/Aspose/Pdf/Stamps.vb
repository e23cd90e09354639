' Stand-in for the Aspose.Pdf stamps (the paid Aspose.Pdf library). TextStamp and PdfPageStamp are
' drawn on the page with PDFsharp's XGraphics; ImageStamp is not in this stand-in yet.
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Namespace Aspose.Pdf

    ' Placement: the stamp box is aligned on the page (None: at the bottom-left corner), the
    ' margins keep it off the aligned edges, XIndent moves it right and YIndent up, and it is
    ' turned RotateAngle degrees counter-clockwise about its centre. Zoom, Width, Height and
    ' OutlineWidth are kept but not used; Opacity applies to text.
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

    ' Another PDF page drawn at its own size.
    Public Class PdfPageStamp
        Inherits Stamp

        Private ReadOnly _source As Page
        Private _form As XPdfForm

        Public Sub New(page As Page)
            _source = page
        End Sub

        Friend Overrides Function Measure(g As XGraphics) As XSize
            If _form Is Nothing Then
                _form = XPdfForm.FromStream(New MemoryStream(_source.Owner.PlainBytes()))
                _form.PageNumber = _source.Number
            End If
            Return New XSize(_form.PointWidth, _form.PointHeight)
        End Function

        Friend Overrides Sub Draw(g As XGraphics, size As XSize)
            g.DrawImage(_form, 0, 0, size.Width, size.Height)
        End Sub
    End Class

    Public Class ImageStamp
        Inherits Stamp

        Private ReadOnly _file As String

        Public Sub New(file As String)
            _file = file
        End Sub

        Friend Overrides Function Measure(g As XGraphics) As XSize
            Throw New NotSupportedException("not in this stand-in yet")
        End Function

        Friend Overrides Sub Draw(g As XGraphics, size As XSize)
            Throw New NotSupportedException("not in this stand-in yet")
        End Sub
    End Class

End Namespace
