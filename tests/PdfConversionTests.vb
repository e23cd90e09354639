Imports Newtonsoft.Json.Linq

''' <summary>
''' pdf-to-word, -excel, -ppt, -html, -image and -data through the program's start (priority
''' speed), and the rules they rest on.
''' </summary>
Public Class PdfConversionTests

    ''' <summary>
    ''' Each call copies the input into a fresh work folder and checks the job succeeded, so tests
    ''' only look at the output paths it returns.
    ''' </summary>
    Private Shared Function Convert(func As String, input As String, Optional args As Object = Nothing, Optional pageRange As String = Nothing) As String()
        Dim result = RunJob(NewWorkDir(input), func, {input}, args, pageRange:=pageRange)
        Assert.Equal(EnumState.Success, result.State)
        Return OutputFiles(result)
    End Function

    <Fact>
    Public Sub PdfToWordGivesEachPagesTextAsBodyParagraphs()
        ' Opened read-only. The list Contains needs an exact match, so each page's text must be
        ' one whole paragraph.
        Using doc = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(Convert("pdf-to-word", "two-pages.pdf").Single(), False)
            Dim paragraphs = doc.MainDocumentPart.Document.Body.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)().Select(Function(p) p.InnerText).ToList()
            Assert.Contains("Alpha page one", paragraphs)
            Assert.Contains("Bravo page two", paragraphs)
        End Using
    End Sub

    <Fact>
    Public Sub PdfToExcelGivesASheetPerPageAndACellPerWord()
        Dim book As New NPOI.XSSF.UserModel.XSSFWorkbook(Convert("pdf-to-excel", "two-pages.pdf").Single())
        Assert.Equal(2, book.NumberOfSheets)
        ' Sheet index 1 is page two. Its first row holds one cell per word of "Bravo page two".
        Assert.Equal({"Bravo", "page", "two"}, book.GetSheetAt(1).GetRow(0).Cells.Select(Function(c) c.StringCellValue).ToArray())
    End Sub

    <Fact>
    Public Sub PdfToPptGivesASlidePerPage()
        Using pptx = DocumentFormat.OpenXml.Packaging.PresentationDocument.Open(Convert("pdf-to-ppt", "two-pages.pdf").Single(), False)
            Assert.Equal(2, pptx.PresentationPart.SlideParts.Count())
        End Using
    End Sub

    <Fact>
    Public Sub PdfToHtmlEmbedsEachPageImageWithItsText()
        Dim html = File.ReadAllText(Convert("pdf-to-html", "two-pages.pdf").Single())
        ' One base64 PNG background per page, so two data URLs for the two-page input.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(html, "url\(data:image/png;base64,").Count)
        ' The page text must appear as the whole content of an element.
        Assert.Contains(">Alpha page one<", html)
        Assert.Contains(">Bravo page two<", html)
    End Sub

    <Theory>
    <InlineData("png")>
    <InlineData("tiff")>
    Public Sub PdfToImageRendersOnlyTheRangesPagesAtTheQualitysResolution(format As String)
        ' Image quality "0" gives 40 dpi and range "2" renders page two only. 8.5 x 11 inches at
        ' 40 dpi is 340 x 440 pixels.
        Dim file = Convert("pdf-to-image", "two-pages.pdf", New Dictionary(Of String, String) From {{"format", format}, {"image-quality", "0"}}, "2").Single()
        ' The page number is zero-padded to four digits after the input's name.
        Assert.Equal($"two-pages-0002.{format}", Path.GetFileName(file))
        Using img = Drawing.Image.FromFile(file)
            ' RawFormat tells which encoding the file was decoded from, so a PNG saved with a
            ' .tiff name would fail.
            Assert.Equal(If(format = "png", Drawing.Imaging.ImageFormat.Png, Drawing.Imaging.ImageFormat.Tiff).Guid, img.RawFormat.Guid)
            Assert.Equal({340, 440}, {img.Width, img.Height}) ' a Letter page at 40 dpi
        End Using
    End Sub

    <Fact>
    Public Sub PdfToDataWritesTheEmbeddedImageInTheFormatAsked()
        ' one-image.pdf holds a 96 x 64 image, which is written out as PNG.
        Dim file = Convert("pdf-to-data", "one-image.pdf", New With {.format = "png"}).Single()
        Using img = Drawing.Image.FromFile(file)
            Assert.Equal(Drawing.Imaging.ImageFormat.Png, img.RawFormat)
            Assert.Equal({96, 64}, {img.Width, img.Height})
        End Using
    End Sub

    <Fact>
    Public Sub FormatArgumentsGiveTheOutputTypeAndExtension()
        ' Builds the args as a JObject, the same shape a parsed task file gives the options.
        Dim args = Function(format As String) New JObject From {{"format", format}}
        Dim word As New PdfToWord.Options With {.Args = args("doc")}
        Assert.Equal({"Doc", "doc"}, {word.OutputType.ToString(), word.OutputFileExtension})
        Dim excel As New PdfToExcel.Options With {.Args = args("xls")}
        Assert.Equal({"Xls", "xls"}, {excel.OutputType.ToString(), excel.OutputFileExtension})
        ' With no format, Excel output defaults to xlsx.
        Assert.Equal("xlsx", New PdfToExcel.Options With {.Args = New JObject()}.OutputFileExtension)
        Dim image As New PdfToImage.Options With {.Args = args("PNG")}
        ' "PNG" in capitals is not matched, and the options fall back to Jpeg with a jpg
        ' extension.
        Assert.Equal({"Jpeg", "jpg"}, {image.OutputType.ToString(), image.OutputFileExtension})
        Dim data As New ExtractPDFResource.Options With {.Args = args("gif")}
        Assert.Equal(Drawing.Imaging.ImageFormat.Gif, data.OutputImageFormat)
        Assert.Equal("gif", data.OutputFileExtension)
    End Sub

    <Fact>
    Public Sub ImageQualityMapsOntoFortyToThreeHundredDpi()
        Dim dpi = Function(q As String) New PdfToImage.Options With {.Args = New JObject From {{"image-quality", q}}}.ImageQuality
        ' Quality maps to 40 + q x 2.6 dpi: 0 gives 40, 50 gives 170, 100 gives 300. 250 is held
        ' at 300, and the unreadable "x" gives 40.
        Assert.Equal({40, 170, 300, 300, 40}, {dpi("0"), dpi("50"), dpi("100"), dpi("250"), dpi("x")})
    End Sub

    <Fact>
    Public Sub AProtectedPdfOpenedWithoutItsPasswordGivesAPasswordError()
        Dim dir = NewWorkDir("two-pages.pdf")
        Dim protectedFile = OutputFiles(RunJob(dir, "protect-pdf", {"two-pages.pdf"}, New With {.password = "x"})).Single()
        ' Opening with an empty password throws. Its message alone must be enough for
        ' GetStateFromException to report InvalidPassword.
        Dim ex = Assert.Throws(Of UnauthorizedAccessException)(Sub() BaseProcessor.GetAsposePdfDocument(protectedFile, ""))
        Assert.Equal(EnumState.InvalidPassword, BaseProcessor.GetStateFromException(ex.Message))
    End Sub
End Class
