Imports Newtonsoft.Json.Linq
Imports UglyToad.PdfPig

''' <summary>
''' image-to-pdf, watermark-pdf, sign-pdf and edit-pdf through the program's start, and the stamp
''' settings they rest on.
''' </summary>
Public Class StampAndImageTests
    ' A w x h image in dir: red on its left half, blue (or clear) on the right.
    Private Shared Sub MakeImage(dir As String, name As String, w As Integer, h As Integer, Optional clear As Boolean = False)
        ' A .jpg name is saved as JPEG and anything else as PNG. With clear set, the right half
        ' stays transparent.
        Using bmp As New Bitmap(w, h), g = System.Drawing.Graphics.FromImage(bmp)
            g.Clear(If(clear, Color.Transparent, Color.Blue))
            g.FillRectangle(Brushes.Red, 0, 0, w \ 2, h)
            bmp.Save(Path.Combine(dir, name), If(name.EndsWith(".jpg"), Imaging.ImageFormat.Jpeg, Imaging.ImageFormat.Png))
        End Using
    End Sub

    ' Each page's size, its images' bounds and how many XObjects (images, stamped pages) it draws.
    Private Shared Function Pages(file As String) As (W As Double, H As Double, Images As Core.PdfRectangle(), Drawn As Integer)()
        ' Drawn counts the page's Do operations, so each stamp or placed image adds one.
        Using doc = PdfDocument.Open(file)
            Return doc.GetPages().Select(Function(p) (p.Width, p.Height, p.GetImages().Select(Function(i) i.Bounds).ToArray(),
                p.Operations.OfType(Of UglyToad.PdfPig.Graphics.Operations.InvokeNamedXObject)().Count())).ToArray()
        End Using
    End Function

    Private Shared Function Setting(json As String) As StampPdf.Options.StampSetting
        ' Json.NET reads unquoted keys and single-quoted strings, which the tests' inline JSON
        ' relies on.
        Return New StampPdf.Options.StampSetting(JObject.Parse(json), 3)
    End Function

    <Fact>
    Public Sub ImageToPdfGivesTheTrialPageAtTheChosenSize()
        Dim dir = NewWorkDir()
        MakeImage(dir, "a.png", 200, 100) : MakeImage(dir, "b.jpg", 100, 100)
        ' Two images in trial mode give a single page. A4 is 595 x 842 points, and landscape swaps
        ' it to 842 x 595.
        Dim result = RunJob(dir, "image-to-pdf", {"a.png", "b.jpg"}, New JObject From {{"page-size", "a4"}, {"orientation", "landscape"}})
        Assert.Equal(EnumState.Success, result.State)
        Dim page = Pages(OutputFiles(result).Single()).Single()
        Assert.Equal({842.0, 595.0}, {page.W, page.H})
        Assert.Single(page.Images)
    End Sub

    <Fact>
    Public Sub ImageToPdfCombinesOrSeparatesTheImages()
        Dim dir = NewWorkDir()
        MakeImage(dir, "a.png", 200, 100) : MakeImage(dir, "b.jpg", 100, 100)
        Settings.AppActivated = True
        Try
            ' Text after the two pipes names a RotateFlipType. "separate" writes one PDF per
            ' image, named after it.
            Dim separate = OutputFiles(RunJob(dir, "image-to-pdf", {"a.png||Rotate90FlipNone", "b.jpg"}, New JObject From {{"page-size", "letter"}, {"margin", "36"}, {"format", "separate"}}))
            Assert.Equal({"a.pdf", "b.pdf"}, separate.Select(Function(f) Path.GetFileName(f)))
            ' Letter is 612 x 792 points, so margins of 36 leave 540 points of width: 36 to 576.
            Dim page = Pages(separate(0)).Single()
            Assert.Equal({612.0, 792.0}, {page.W, page.H})
            ' The page-shaped image fills the width between the margins.
            Assert.Equal({36.0, 576.0}, {Math.Round(page.Images.Single().Left), Math.Round(page.Images.Single().Right)})
            ' Turned a quarter clockwise: the red left half is on top.
            Using doc = PdfDocument.Open(separate(0)), bmp As New Bitmap(New MemoryStream(doc.GetPage(1).GetImages().Single().RawBytes.ToArray()))
                ' Samples the middle column a quarter and three quarters of the way down.
                Dim top = bmp.GetPixel(bmp.Width \ 2, bmp.Height \ 4), bottom = bmp.GetPixel(bmp.Width \ 2, bmp.Height * 3 \ 4)
                Assert.True(top.R > 200 AndAlso top.B < 80 AndAlso bottom.B > 200 AndAlso bottom.R < 80, $"{top} {bottom}")
            End Using
            ' Without "separate" both images go into one file, one A3 page of 842 x 1190 points
            ' each.
            Dim combined = Pages(OutputFiles(RunJob(dir, "image-to-pdf", {"a.png", "b.jpg"}, New JObject From {{"page-size", "a3"}})).Single())
            Assert.Equal({(842.0, 1190.0), (842.0, 1190.0)}, combined.Select(Function(p) (p.W, p.H)))
        Finally
            Settings.AppActivated = False
        End Try
    End Sub

    <Fact>
    Public Sub WatermarkTextGoesOnTheRangesPagesOnly()
        Dim dir = NewWorkDir("three-pages.pdf")
        ' Size 816 x 1056 is Letter at 96 pixels per inch, the same page the PDF has.
        Dim entry = Function(range As String, position As String) New JObject From {{"range", range}, {"text", "DRAFT"}, {"position", position}, {"size", "816x1056"}}
        Dim result = RunJob(dir, "watermark-pdf", {"three-pages.pdf"}, New JObject From {{"type", "text"}, {"pages", New JArray(entry("1", "topleft"), entry("3", "diagonal"))}})
        Assert.Equal(EnumState.Success, result.State)
        ' Only pages one and three, named in the entries' ranges, draw a stamp.
        Assert.Equal({1, 0, 1}, Pages(OutputFiles(result).Single()).Select(Function(p) p.Drawn))
    End Sub

    <Fact>
    Public Sub SignPdfPutsTheImageInTheCornerOfEveryPage()
        Dim dir = NewWorkDir("two-pages.pdf")
        ' A clear right half leaves only the red half opaque in the signature.
        MakeImage(dir, "sig.png", 160, 60, clear:=True)
        Dim result = RunJob(dir, "sign-pdf", {"two-pages.pdf"}, New With {.file = Path.Combine(dir, "sig.png"), .position = "bottomright"})
        Assert.Equal(EnumState.Success, result.State)
        For Each page In Pages(OutputFiles(result).Single())
            ' 160 x 60 pixels at the program's Zoom of 0.75: 120 x 45 points.
            Dim b = page.Images.Single()
            ' Right at 612 and Bottom at 0 put the image flush in the bottom-right corner of the
            ' Letter page.
            Assert.Equal({612.0, 0, 120, 45}, {b.Right, b.Bottom, b.Width, b.Height}.Select(Function(v) Math.Round(v)))
        Next
    End Sub

    <Fact>
    Public Sub XYCountsPixelsOfTheSizeAndAMissingImageStampsNothing()
        Dim dir = NewWorkDir("two-pages.pdf")
        MakeImage(dir, "sig.png", 160, 60)
        ' Pixel positions in the 816 x 1056 size scale onto the 612 x 792 page by 0.75. x 100
        ' becomes 75. y 200 becomes 150 down from the top, so the top edge is at 792 - 150 = 642.
        ' Range "2" leaves page one bare.
        Dim placed = Pages(OutputFiles(RunJob(dir, "sign-pdf", {"two-pages.pdf"}, New With {.file = Path.Combine(dir, "sig.png"), .position = "100,200", .size = "816x1056", .range = "2"})).Single())
        Assert.Empty(placed(0).Images)
        Assert.Equal({75.0, 792.0 - 150}, {Math.Round(placed(1).Images.Single().Left), Math.Round(placed(1).Images.Single().Top)})
        ' Without a size, y counts down from the top of the document's page.
        Dim unsized = Pages(OutputFiles(RunJob(dir, "sign-pdf", {"two-pages.pdf"}, New With {.file = Path.Combine(dir, "sig.png"), .position = "100,200", .range = "1"})).Single())
        Assert.Equal({75.0, 792.0 - 150}, {Math.Round(unsized(0).Images.Single().Left), Math.Round(unsized(0).Images.Single().Top)})
        ' A missing image file is not an error. The job succeeds with nothing stamped.
        Dim missing = RunJob(dir, "sign-pdf", {"two-pages.pdf"}, New With {.file = Path.Combine(dir, "none.png")})
        Assert.Equal(EnumState.Success, missing.State)
        Assert.All(Pages(OutputFiles(missing).Single()), Sub(p) Assert.Empty(p.Images))
    End Sub

    <Fact>
    Public Sub EditPdfStampsTheContentOnItsPage()
        Dim dir = NewWorkDir("three-pages.pdf")
        ' A red 100 x 100 CSS-pixel box at 397,561, placed on page two.
        Dim box = "<div style=""position:absolute;left:397px;top:561px;width:100px;height:100px;background:#ff0000""></div>"
        Dim result = RunJob(dir, "edit-pdf", {"three-pages.pdf"}, New With {.pages = {New With {.range = "2", .content = box}}})
        Assert.Equal(EnumState.Success, result.State)
        ' Only page two, the entry's range, draws the stamped content.
        Assert.Equal({0, 1, 0}, Pages(OutputFiles(result).Single()).Select(Function(p) p.Drawn))
        ' One CSS pixel is one page pixel at 96 dpi: the box lands 100 x 100 at 397,561.
        Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("pdftoppm", $"-r 96 -f 2 -l 2 -png ""{OutputFiles(result).Single()}"" ""{Path.Combine(dir, "p")}""") With {.UseShellExecute = False}).WaitForExit()
        Using bmp As New Bitmap(Directory.GetFiles(dir, "p*.png").Single())
            ' Collects every strongly red pixel in the render.
            Dim red = (From x In Enumerable.Range(0, bmp.Width) From y In Enumerable.Range(0, bmp.Height) Let c = bmp.GetPixel(x, y)
                       Where c.R > 200 AndAlso c.G < 80 AndAlso c.B < 80 Select New Point(x, y)).ToArray()
            ' Adding 1 makes right and bottom exclusive: 397 + 100 = 497 and 561 + 100 = 661.
            Dim found = {red.Min(Function(p) p.X), red.Min(Function(p) p.Y), red.Max(Function(p) p.X) + 1, red.Max(Function(p) p.Y) + 1}
            ' A 4-pixel tolerance absorbs edge smoothing and rounding in the render.
            Assert.True(found.Zip({397, 561, 497, 661}, Function(a, b) Math.Abs(a - b) <= 4).All(Function(ok) ok), String.Join(",", found))
        End Using
    End Sub

    <Fact>
    Public Sub StampSettingsReadPositionsAndFallBackOnBadValues()
        ' Named positions align the stamp; anything else is absolute, "x,y" giving the indents.
        Assert.Equal({"TopLeft Left Top 100 100", "BottomRight Right Bottom 100 100", "ReverseDiagonal Center Center 100 100", "Center Center Center 100 100", "Absolute Left Top 12 34", "Absolute Left Top 100 100"},
            {"Top Left", "bottomright", "reverse-diagonal", "", "12, 34", "middle"}.Select(Function(s) Setting($"{{position: '{s}'}}").StampPosition).Select(Function(p) $"{p.Position} {p.HorizontalAlignment} {p.VerticalAlignment} {p.XIndent} {p.YIndent}"))
        ' Opacity outside 0 to 1 falls back to 1.0.
        Assert.Equal({1.0, 0.5, 1.0, 1.0}, {"{}", "{opacity: '0.5'}", "{opacity: '1.5'}", "{opacity: '-0.1'}"}.Select(Function(j) Setting(j).StampOpacity))
        ' A font size of zero or one that is not a number falls back to 20.
        Assert.Equal({20, 36, 20, 20}, {"{}", "{'font-size': '36'}", "{'font-size': '0'}", "{'font-size': 'big'}"}.Select(Function(j) Setting(j).StampTextFontSize))
        ' " Under" is trimmed and matched without case, so the stamp goes in the background. "on"
        ' or no layout keeps it in front.
        Assert.Equal({True, False, False}, {"{layout: ' Under'}", "{layout: 'on'}", "{}"}.Select(Function(j) Setting(j).StampLayoutBackground))
    End Sub

    <Fact>
    Public Sub TextStampHtmlAlignsTheTextByPosition()
        ' Builds the text-stamp HTML for an 800 x 600 area.
        Dim html = Function(position As String) Setting($"{{position: '{position}'}}").GetTextStampHtml(New Size(800, 600))
        For Each c In {("topleft", "left", "top"), ("top", "center", "top"), ("topright", "right", "top"), ("left", "left", "middle"), ("center", "center", "middle"),
                       ("right", "right", "middle"), ("bottomleft", "left", "bottom"), ("bottom", "center", "bottom"), ("bottomright", "right", "bottom"), ("10,10", "center", "middle")}
            Assert.Contains($"text-align: {c.Item2}; vertical-align: {c.Item3};", html(c.Item1))
        Next
        ' The diagonals follow the size's diagonals: Atan2(600, 800) is 36.87 degrees.
        Assert.Matches("rotate\(36\.869\d*deg\)", html("diagonal"))
        Assert.Matches("rotate\(-36\.869\d*deg\)", html("reverse-diagonal"))
    End Sub
End Class
