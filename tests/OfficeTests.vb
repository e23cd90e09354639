''' <summary>
''' word-to-pdf, ppt-to-pdf, pdf-to-word as rtf and the file info of Office inputs, through the
''' program's start on priority speed.
''' </summary>
Public Class OfficeTests
    <Fact>
    Public Sub WordToPdfTrialGivesTheFirstPageThenTheAdsPage()
        Dim dir = NewWorkDir("three-pages.docx")
        Dim result = RunJob(dir, "word-to-pdf", {"three-pages.docx"})
        Assert.Equal(EnumState.Success, result.State)
        ' The input's info still reports all 3 pages, even though the output holds only one of
        ' them.
        Assert.Equal(3, result.InputFiles.Single().Info.PageCount)
        Dim pages = PdfPageTexts(OutputFiles(result).Single())
        Assert.Equal(2, pages.Length)
        Assert.Contains("Page one text ALPHA", pages(0))
        Assert.Contains("trial version", pages(1))
    End Sub

    <Fact>
    Public Sub WordToPdfActivatedGivesEveryPageOrThePageRange()
        Dim dir = NewWorkDir("three-pages.docx")
        ' AppActivated is shared state. Finally resets it so later tests run in trial mode again.
        Settings.AppActivated = True
        Try
            Dim all = PdfPageTexts(OutputFiles(RunJob(dir, "word-to-pdf", {"three-pages.docx"})).Single())
            Assert.Equal(3, all.Length)
            Assert.Contains("Page three text CHARLIE", all(2))
            ' Range "3,2" comes out in ascending order, pages two then three, so BRAVO is first.
            Dim ranged = PdfPageTexts(OutputFiles(RunJob(dir, "word-to-pdf", {"three-pages.docx"}, pageRange:="3,2")).Single())
            Assert.Equal(2, ranged.Length)
            Assert.Contains("Page two text BRAVO", ranged(0))
            Assert.Contains("Page three text CHARLIE", ranged(1))
        Finally
            Settings.AppActivated = False
        End Try
    End Sub

    <Fact>
    Public Sub PptToPdfSavesTheSlidesOfTheRange()
        Dim dir = NewWorkDir("three-slides.pptx")
        Dim trial = RunJob(dir, "ppt-to-pdf", {"three-slides.pptx"})
        Assert.Equal(EnumState.Success, trial.State)
        Assert.Equal(3, trial.InputFiles.Single().Info.PageCount)
        ' Unlike word-to-pdf, the trial output here is a single page. Single() would throw if a
        ' notice page followed.
        Assert.Contains("ALPHA", PdfPageTexts(OutputFiles(trial).Single()).Single())
        Settings.AppActivated = True
        Try
            ' "3,1" yields slides one and three in ascending order, so CHARLIE is the second page.
            Dim ranged = PdfPageTexts(OutputFiles(RunJob(dir, "ppt-to-pdf", {"three-slides.pptx"}, pageRange:="3,1")).Single())
            Assert.Equal(2, ranged.Length)
            Assert.Contains("CHARLIE", ranged(1))
        Finally
            Settings.AppActivated = False
        End Try
    End Sub

    <Fact>
    Public Sub PdfToWordAsRtfWritesARealRtf()
        Dim dir = NewWorkDir("two-pages.pdf")
        Dim result = RunJob(dir, "pdf-to-word", {"two-pages.pdf"}, New With {.format = "rtf"})
        Assert.Equal(EnumState.Success, result.State)
        Dim file = OutputFiles(result).Single()
        Assert.EndsWith(".rtf", file)
        Dim text = IO.File.ReadAllText(file)
        ' Every RTF document begins with the control word {\rtf, so this checks the file is real
        ' RTF and not text with an .rtf name.
        Assert.StartsWith("{\rtf", text)
        Assert.Contains("Bravo page two", text)
    End Sub

    <Theory>
    <InlineData("three-pages.docx", 3)>
    <InlineData("three-pages.rtf", 3)>
    <InlineData("three-slides.pptx", 3)>
    <InlineData("two-sheets.xlsx", 2)>
    Public Sub GetInfoCountsPagesAndReadsProperties(file As String, pageCount As Integer)
        ' Calls GetInfo directly on the data file, without running a job. For the xlsx, sheets are
        ' counted as pages.
        Dim info = Processors.FileInfo.GetInfo(Path.Combine(DataDir, file))
        Assert.Null(info.Exception)
        Assert.Equal(pageCount, info.PageCount)
        ' Size is the file length in bytes.
        Assert.Equal(New IO.FileInfo(Path.Combine(DataDir, file)).Length, info.Size)
        Assert.NotEmpty(info.Properties)
    End Sub

    <Fact>
    Public Sub ADamagedDocxIsReportedWithoutConverting()
        Dim dir = NewWorkDir("three-pages.docx")
        Dim bytes = IO.File.ReadAllBytes(Path.Combine(dir, "three-pages.docx"))
        ' Keeps only the first half of the bytes. A docx is a zip whose central directory sits at
        ' its end, so the cut file cannot be opened.
        IO.File.WriteAllBytes(Path.Combine(dir, "damaged.docx"), bytes.Take(bytes.Length \ 2).ToArray())
        Dim result = RunJob(dir, "word-to-pdf", {"damaged.docx"})
        Assert.Equal(EnumState.InvalidFileFormat, result.State)
        Assert.Equal(EnumState.InvalidFileFormat, result.InputFiles.Single().State)
        ' Passes when the out folder was never made or is empty.
        Assert.False(Directory.Exists(Path.Combine(dir, "out")) AndAlso Directory.GetFiles(Path.Combine(dir, "out")).Any())
    End Sub
End Class
