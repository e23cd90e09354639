''' <summary>
''' The ocr job through the program's start against the stand-in server's OCR services, on an image
''' of printed text made here: OCR.space-style for txt, ABBYY-style for the other formats.
''' </summary>
Public Class OcrTests
    Implements IClassFixture(Of CloudServerFixture)
    ''' <summary>
    ''' The sentence drawn into scan.png and then looked for in each result.
    ''' </summary>
    Private Const Text As String = "The quick brown fox"
    Private ReadOnly server As CloudServerFixture

    Public Sub New(server As CloudServerFixture)
        Me.server = server
    End Sub

    ''' <summary>A new work folder holding scan.png: the text, large and black on white.</summary>
    Private Shared Function ScanDir() As String
        ' Starts from an empty work folder; the only input is the image drawn below.
        Dim dir = NewWorkDir()
        ' A wide canvas and a 48-point font keep the letters big for recognition. The Using
        ' disposes the bitmap, the graphics and the font together.
        Using bmp As New Drawing.Bitmap(1200, 300), g = Drawing.Graphics.FromImage(bmp), font As New Drawing.Font("DejaVu Sans", 48)
            g.Clear(Drawing.Color.White)
            g.DrawString(Text, font, Drawing.Brushes.Black, 40, 100)
            bmp.Save(Path.Combine(dir, "scan.png"), Drawing.Imaging.ImageFormat.Png)
        End Using
        Return dir
    End Function

    ''' <summary>
    ''' A dictionary is used because "output-format" has a hyphen and cannot be an anonymous-type
    ''' member name.
    ''' </summary>
    Private Shared Function Format(name As String) As Object
        Return New Dictionary(Of String, String) From {{"output-format", name}}
    End Function

    <Fact>
    Public Sub TxtHoldsTheRecognisedText()
        Dim dir = ScanDir()
        Dim result = RunJob(dir, "ocr", {"scan.png"}, Format("txt"))
        Assert.Equal(EnumState.Success, result.State)
        ' The server log names which OCR service took the txt request.
        Assert.Contains("OCR.space task: text of scan.png", server.Log)
        Assert.Contains(Text, File.ReadAllText(OutputFiles(result).Single()))
    End Sub

    <Fact>
    Public Sub PdfIsSearchable()
        Dim dir = ScanDir()
        Dim result = RunJob(dir, "ocr", {"scan.png"}, Format("pdf"))
        Assert.Equal(EnumState.Success, result.State)
        ' Formats other than txt go to the other OCR service, which logs this line.
        Assert.Contains("OCR to pdfsearchable of scan.png", server.Log)
        Dim pdf = OutputFiles(result).Single()
        ' Spaces are removed on both sides, so only the letters and their order must match the
        ' extracted text.
        Assert.Contains(Text.Replace(" ", ""), String.Concat(PdfPageTexts(pdf)).Replace(" ", ""))
    End Sub

    ''' <summary>
    ''' Runs once for each OCR service: docx goes to one, txt to the other.
    ''' </summary>
    <Theory>
    <InlineData("docx")>
    <InlineData("txt")>
    Public Sub AServiceErrorFailsTheJobWithItsMessage(outputFormat As String)
        Dim dir = ScanDir()
        ' The service's error message is expected to become the job's exception message unchanged.
        server.FailNextTask("Image is too dark")
        Dim result = RunJob(dir, "ocr", {"scan.png"}, Format(outputFormat))
        Assert.Equal(EnumState.Failed, result.State)
        Assert.Equal("Image is too dark", result.Exception?.Message)
        ' A failed recognition leaves no output file behind.
        Assert.Empty(result.OutputFiles)
    End Sub
End Class
