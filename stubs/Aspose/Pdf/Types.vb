' Stand-in for the small Aspose.Pdf types (the paid Aspose.Pdf library): enums, sizes, margins,
' colour, document info, privileges and optimisation options, as the program uses them.
Imports PdfSharp.Pdf

Namespace Aspose.Pdf

    ''' <summary>
    ''' Only Pdf exists here. Aspose's SaveFormat names many other output formats, such as Doc and
    ''' Html.
    ''' </summary>
    Public Enum SaveFormat
        Pdf
    End Enum

    ''' <summary>
    ''' Only AESx128 exists here. Aspose's CryptoAlgorithm also has RC4x40, RC4x128 and AESx256.
    ''' </summary>
    Public Enum CryptoAlgorithm
        AESx128
    End Enum

    ' Page rotation; the value times 90 is the page's /Rotate.
    Public Enum Rotation
        None
        on90
        on180
        on270
    End Enum

    Public Enum HorizontalAlignment
        None
        Left
        Center
        Right
    End Enum

    Public Enum VerticalAlignment
        None
        Top
        Center
        Bottom
    End Enum

    ' Size and margins of a document (defaults for new pages) or of one page.
    Public Class PageInfo
        Private ReadOnly _page As Page
        Private _width As Double = 595, _height As Double = 842

        Public Sub New()
        End Sub

        Friend Sub New(page As Page)
            _page = page
        End Sub

        Public Property IsLandscape As Boolean
        Public Property Margin As New MarginInfo()

        Public Property Width As Double
            Get
                Return If(_page Is Nothing, _width, _page.P.MediaBox.Width)
            End Get
            Set(value As Double)
                If _page Is Nothing Then _width = value Else _page.Resize(value, Height)
            End Set
        End Property

        Public Property Height As Double
            Get
                Return If(_page Is Nothing, _height, _page.P.MediaBox.Height)
            End Get
            Set(value As Double)
                If _page Is Nothing Then _height = value Else _page.Resize(Width, value)
            End Set
        End Property
    End Class

    Public Class MarginInfo
        Public Sub New()
        End Sub

        Public Sub New(left As Double, bottom As Double, right As Double, top As Double)
            Me.Left = left : Me.Bottom = bottom : Me.Right = right : Me.Top = top
        End Sub

        Public Property Left As Double
        Public Property Right As Double
        Public Property Top As Double
        Public Property Bottom As Double
    End Class

    ' A rectangle in points, from the lower-left to the upper-right corner.
    Public Class Rectangle
        Public Sub New(llx As Double, lly As Double, urx As Double, ury As Double)
            Me.LLX = llx : Me.LLY = lly : Me.URX = urx : Me.URY = ury
        End Sub

        Public ReadOnly Property LLX As Double
        Public ReadOnly Property LLY As Double
        Public ReadOnly Property URX As Double
        Public ReadOnly Property URY As Double

        Public ReadOnly Property Width As Double
            Get
                Return URX - LLX
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return URY - LLY
            End Get
        End Property
    End Class

    Public Class PageSize
        Public Sub New(width As Double, height As Double)
            Me.Width = width : Me.Height = height
        End Sub

        Public ReadOnly Property Width As Double
        Public ReadOnly Property Height As Double

        ''' <summary>
        ''' Only three sizes exist here. Aspose's PageSize has many more, such as A5 and PageLegal.
        ''' </summary>
        Public Shared ReadOnly Property A3 As New PageSize(842, 1190)
        Public Shared ReadOnly Property A4 As New PageSize(595, 842)
        Public Shared ReadOnly Property PageLetter As New PageSize(612, 792)
    End Class

    Public Class Color
        Friend ReadOnly Value As System.Drawing.Color

        Private Sub New(value As System.Drawing.Color)
            Me.Value = value
        End Sub

        ''' <summary>
        ''' This is the only factory here, and it keeps just R, G and B. Aspose's Color also has
        ''' named colours such as Color.Black and other factory methods.
        ''' </summary>
        Public Shared Function FromRgb(color As System.Drawing.Color) As Color
            Return New Color(System.Drawing.Color.FromArgb(color.R, color.G, color.B))
        End Function
    End Class

    ' The entries of the PDF's info dictionary (Title, Author, ..., CreationDate, ModDate) by name
    ' without the slash; dates as yyyy-MM-dd HH:mm:ss.
    Public Class DocumentInfo
        Inherits Dictionary(Of String, String)

        ''' <summary>
        ''' Aspose's DocumentInfo also has typed properties such as Title, Author and CreationDate.
        ''' This stub only fills the dictionary, keyed by entry name without the slash.
        ''' </summary>
        Friend Sub New(info As PdfDocumentInformation)
            For Each k In info.Elements.Keys
                Try
                    Dim d = If(k.EndsWith("Date"), info.Elements.GetDateTime(k, DateTime.MinValue), DateTime.MinValue)
                    Me(k.TrimStart("/"c)) = If(d <> DateTime.MinValue, d.ToString("yyyy-MM-dd HH:mm:ss"), info.Elements.GetString(k))
                Catch ex As Exception
                    ' Not a text entry.
                End Try
            Next
        End Sub
    End Class

End Namespace

Namespace Aspose.Pdf.Facades

    Public Class DocumentPrivilege
        Public Property AllowPrint As Boolean
        Public Property AllowModifyContents As Boolean
        Public Property AllowCopy As Boolean
        Public Property AllowScreenReaders As Boolean
        Public Property AllowModifyAnnotations As Boolean
        Public Property AllowFillIn As Boolean
        Public Property AllowAssembly As Boolean
        Public Property AllowDegradedPrinting As Boolean

        Public Shared ReadOnly Property ForbidAll As DocumentPrivilege
            Get
                Return New DocumentPrivilege()
            End Get
        End Property

        Public Shared ReadOnly Property AllowAll As DocumentPrivilege
            Get
                Return New DocumentPrivilege() With {.AllowPrint = True, .AllowModifyContents = True, .AllowCopy = True, .AllowScreenReaders = True,
                    .AllowModifyAnnotations = True, .AllowFillIn = True, .AllowAssembly = True, .AllowDegradedPrinting = True}
            End Get
        End Property
    End Class

End Namespace

Namespace Aspose.Pdf.Optimization

    ' Unused objects and streams are always left out by PDFsharp on writing; duplicate streams are
    ' not linked and page content is not shared (those flags have no effect).
    Public Class OptimizationOptions
        ''' <summary>
        ''' Only these flags exist here. Aspose's OptimizationOptions also has font options such as
        ''' SubsetFonts and UnembedFonts.
        ''' </summary>
        Public Property LinkDuplcateStreams As Boolean
        Public Property RemoveUnusedObjects As Boolean
        Public Property RemoveUnusedStreams As Boolean
        Public Property RemovePrivateInfo As Boolean
        Public Property AllowReusePageContent As Boolean
        Public ReadOnly Property ImageCompressionOptions As New ImageCompressionOptions()
    End Class

    ' 8-bit RGB or grey images, JPEG or Flate, are re-encoded as JPEG at ImageQuality (1..100); with
    ' ResizeImages they are scaled down to MaxResolution dpi measured against the largest page side.
    Public Class ImageCompressionOptions
        Public Property CompressImages As Boolean
        Public Property ImageQuality As Integer = 100
        Public Property ResizeImages As Boolean
        Public Property MaxResolution As Integer = 300

        Friend Shared Sub Shrink(img As PdfDictionary, o As ImageCompressionOptions, maxPx As Double)
            Dim filter = Resolve(img.Elements("/Filter")), cs = $"{Resolve(img.Elements("/ColorSpace"))}"
            If TypeOf filter Is PdfArray AndAlso DirectCast(filter, PdfArray).Elements.Count = 1 Then filter = Resolve(DirectCast(filter, PdfArray).Elements(0))
            Dim n = If(cs = "/DeviceRGB", 3, If(cs = "/DeviceGray", 1, 0))
            If n = 0 OrElse img.Elements.GetInteger("/BitsPerComponent") <> 8 OrElse img.Elements.ContainsKey("/Decode") OrElse ($"{filter}" <> "/DCTDecode" AndAlso $"{filter}" <> "/FlateDecode") Then Return
            Try
                Using src = If($"{filter}" = "/DCTDecode", New Bitmap(New MemoryStream(img.Stream.Value)), FromSamples(img.Stream.UnfilteredValue, img.Elements.GetInteger("/Width"), img.Elements.GetInteger("/Height"), n))
                    Dim k = If(o.ResizeImages AndAlso maxPx > 0, Math.Min(1, maxPx / Math.Max(src.Width, src.Height)), 1)
                    Dim w = Math.Max(1, CInt(src.Width * k)), h = Math.Max(1, CInt(src.Height * k))
                    Using bmp As New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format24bppRgb), g = Graphics.FromImage(bmp)
                        g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                        g.DrawImage(src, 0, 0, w, h)
                        Dim enc = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders().First(Function(c) c.FormatID = System.Drawing.Imaging.ImageFormat.Jpeg.Guid)
                        Dim ps As New System.Drawing.Imaging.EncoderParameters(1)
                        ps.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, CLng(Math.Max(1, Math.Min(100, o.ImageQuality))))
                        Dim ms As New MemoryStream()
                        bmp.Save(ms, enc, ps)
                        If ms.Length >= img.Stream.Value.Length Then Return
                        img.Stream.Value = ms.ToArray()
                        img.Elements.SetInteger("/Width", w)
                        img.Elements.SetInteger("/Height", h)
                        img.Elements.SetInteger("/BitsPerComponent", 8)
                        img.Elements.SetName("/ColorSpace", "/DeviceRGB")
                        img.Elements.SetName("/Filter", "/DCTDecode")
                        img.Elements.Remove("/DecodeParms")
                    End Using
                End Using
            Catch ex As Exception
                ' An image System.Drawing cannot read stays as it is.
            End Try
        End Sub

        Private Shared Function Resolve(item As PdfItem) As PdfItem
            Return If(TypeOf item Is PdfSharp.Pdf.Advanced.PdfReference, DirectCast(item, PdfSharp.Pdf.Advanced.PdfReference).Value, item)
        End Function

        ' A w x h bitmap from 8-bit samples, n (1 or 3) to a pixel, row after row.
        Private Shared Function FromSamples(data As Byte(), w As Integer, h As Integer, n As Integer) As Bitmap
            If data.Length <> w * h * n Then Throw New InvalidDataException("The image data does not fit its size")
            Dim bmp As New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Dim bits = bmp.LockBits(New System.Drawing.Rectangle(0, 0, w, h), System.Drawing.Imaging.ImageLockMode.WriteOnly, bmp.PixelFormat)
            Dim row(bits.Stride - 1) As Byte
            For y = 0 To h - 1
                For i = 0 To w * 3 - 1
                    row(i) = data((y * w + i \ 3) * n + If(n = 3, 2 - i Mod 3, 0)) ' GDI+ keeps blue, green, red
                Next
                Runtime.InteropServices.Marshal.Copy(row, 0, IntPtr.Add(bits.Scan0, y * bits.Stride), row.Length)
            Next
            bmp.UnlockBits(bits)
            Return bmp
        End Function
    End Class

End Namespace
