''' <summary>
''' The PDF page jobs through the program's start, on priority speed unless a test says otherwise.
''' </summary>
Public Class PdfPageJobsTests
    ''' <summary>
    ''' Text found only on the notice page added in trial mode.
    ''' </summary>
    Private Const AdsText As String = "trial version"

    <Fact>
    Public Sub PdfToTextWritesEachPagesText()
        Dim dir = NewWorkDir("two-pages.pdf")
        Dim result = RunJob(dir, "pdf-to-text", {"two-pages.pdf"})
        Assert.Equal(EnumState.Success, result.State)
        Dim text = File.ReadAllText(OutputFiles(result).Single())
        Assert.Contains("Alpha page one", text)
        Assert.Contains("Bravo page two", text)
        Assert.Equal(2, result.InputFiles.Single().Info.PageCount)
    End Sub

    <Fact>
    Public Sub QualityFallsBackToLocalWhenNoCloudAnswers()
        Dim dir = NewWorkDir("two-pages.pdf")
        ' The time bound checks the fallback to local happens within 30 seconds instead of waiting
        ' out a long cloud timeout.
        Dim watch = Stopwatch.StartNew()
        Dim result = RunJob(dir, "pdf-to-text", {"two-pages.pdf"}, priority:="quality")
        Assert.Equal(EnumState.Success, result.State)
        ' Speed in the result shows the local engine produced the text.
        Assert.Equal(enumConvertPriority.Speed, result.ConvertPriority)
        Assert.True(watch.Elapsed.TotalSeconds < 30)
    End Sub

    <Fact>
    Public Sub MergeTakesTheTrialPagesOfEachInputThenTheAdsPage()
        Dim dir = NewWorkDir("two-pages.pdf", "three-pages.pdf")
        Dim result = RunJob(dir, "merge-pdf", {"two-pages.pdf", "three-pages.pdf"})
        Assert.Equal(EnumState.Success, result.State)
        Dim pages = PdfPageTexts(OutputFiles(result).Single())
        ' Trial mode takes page one of each input, then adds the notice page: 1 + 1 + 1 = 3 pages.
        Assert.Equal(3, pages.Length)
        Assert.Contains("Alpha page one", pages(0))
        Assert.Contains("Charlie first", pages(1))
        Assert.Contains(AdsText, pages(2))
    End Sub

    <Fact>
    Public Sub MergeWithoutTheTrialLimitTakesEveryPage()
        Dim dir = NewWorkDir("two-pages.pdf", "three-pages.pdf")
        Settings.AppActivated = True
        Try
            Dim result = RunJob(dir, "merge-pdf", {"two-pages.pdf", "three-pages.pdf"})
            Dim pages = PdfPageTexts(OutputFiles(result).Single())
            ' Every page of both inputs, 2 + 3 = 5, with no notice page.
            Assert.Equal(5, pages.Length)
            Assert.DoesNotContain(pages, Function(p) p.Contains(AdsText))
        Finally
            Settings.AppActivated = False
        End Try
    End Sub

    <Fact>
    Public Sub SplitEveryStopsAtTheTrialLimit()
        Dim dir = NewWorkDir("three-pages.pdf")
        ' Anonymous object args; split type "every" would give one file per page.
        Dim result = RunJob(dir, "split-pdf", {"three-pages.pdf"}, New With {.type = "every"})
        Assert.Equal(EnumState.Success, result.State)
        Dim pages = PdfPageTexts(OutputFiles(result).Single())
        ' In trial mode only page one is split out, and its file gains the notice page.
        Assert.Equal(2, pages.Length)
        Assert.Contains("Charlie first", pages(0))
        Assert.Contains(AdsText, pages(1))
        ' Each split file is named after the input with the number of its first page.
        Assert.EndsWith("three-pages-1.pdf", OutputFiles(result).Single())
    End Sub

    <Fact>
    Public Sub SplitByPagesGivesAFilePerRangeOrOneMergedFile()
        Settings.AppActivated = True
        Try
            Dim dir = NewWorkDir("three-pages.pdf")
            ' Each range item becomes its own file, named after its first page: "1-2" gives
            ' three-pages-1.pdf with 2 pages, "3" gives three-pages-3.pdf. A dictionary is used
            ' for the hyphenated keys.
            Dim files = OutputFiles(RunJob(dir, "split-pdf", {"three-pages.pdf"}, New Dictionary(Of String, String) From {{"type", "pages"}, {"pages", "1-2,3"}, {"merge-all", "0"}}))
            Assert.Equal({"three-pages-1.pdf", "three-pages-3.pdf"}, files.Select(Function(f) Path.GetFileName(f)).ToArray())
            Assert.Equal(2, PdfPageTexts(files(0)).Length)
            Assert.Contains("Echo third", PdfPageTexts(files(1)).Single())
            ' With merge-all "1" the ranges go into one file. "3,1" comes out in ascending order,
            ' so page one is first.
            Dim merged = OutputFiles(RunJob(dir, "split-pdf", {"three-pages.pdf"}, New Dictionary(Of String, String) From {{"type", "pages"}, {"pages", "3,1"}, {"merge-all", "1"}})).Single()
            Assert.Equal(2, PdfPageTexts(merged).Length)
            Assert.Contains("Charlie first", PdfPageTexts(merged)(0))
        Finally
            Settings.AppActivated = False
        End Try
    End Sub

    <Fact>
    Public Sub RotateTurnsTheNamedPages()
        Dim dir = NewWorkDir("three-pages.pdf")
        ' Each angle maps to a page range, and z stands for the last page. "90" turns page one,
        ' "180" turns pages two to three, and the "45" entry leaves page one at 90.
        Dim result = RunJob(dir, "rotate-pdf", {"three-pages.pdf"}, New Dictionary(Of String, Object) From {{"angle", New Dictionary(Of String, String) From {{"90", "1"}, {"180", "2-z"}, {"45", "1"}}}})
        Assert.Equal(EnumState.Success, result.State)
        Using doc = UglyToad.PdfPig.PdfDocument.Open(OutputFiles(result).Single())
            Assert.Equal({90, 180, 180}, doc.GetPages().Select(Function(p) p.Rotation.Value).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ProtectThenUnlockWithThePassword()
        Dim dir = NewWorkDir("two-pages.pdf")
        Dim protectedFile = OutputFiles(RunJob(dir, "protect-pdf", {"two-pages.pdf"}, New With {.password = "x"})).Single()
        ' PdfPig refuses the encrypted file without a password and opens it with "x".
        Assert.Throws(Of UglyToad.PdfPig.Exceptions.PdfDocumentEncryptedException)(Sub() PdfPageTexts(protectedFile))
        Assert.Contains("Alpha page one", PdfPageTexts(protectedFile, "x")(0))

        Dim name = Path.GetFileName(protectedFile)
        ' The password follows the file name after a pipe. The job runs in the protected file's
        ' own folder, so the bare name resolves.
        Dim unlocked = RunJob(Path.GetDirectoryName(protectedFile), "unlock-pdf", {name & "|x"})
        Assert.Equal(EnumState.Success, unlocked.State)
        Assert.Contains("Bravo page two", PdfPageTexts(OutputFiles(unlocked).Single())(1))
    End Sub

    <Theory>
    <InlineData("aspose")>
    <InlineData("cpdf")>
    Public Sub CompressWritesAValidPdfWithTheChosenEngine(engine As String)
        ' photo.pdf is copied too, for the second run below.
        Dim dir = NewWorkDir("three-pages.pdf", "photo.pdf")
        Dim result = RunJob(dir, "compress-pdf", {"three-pages.pdf"}, New With {.processer = engine})
        Assert.Equal(EnumState.Success, result.State)
        ' The first run only checks that all three pages survive compression.
        Assert.Equal(3, PdfPageTexts(OutputFiles(result).Single()).Length)
        ' photo.pdf as ImageMagick writes it: /Filter [/DCTDecode], /ColorSpace 10 0 R.
        Dim photo = OutputFiles(RunJob(dir, "compress-pdf", {"photo.pdf"}, New Dictionary(Of String, String) From {{"processer", engine}, {"image-quality", "40"}})).Single()
        ' With image quality 40, the photo must come out smaller than its input.
        Assert.True(New IO.FileInfo(photo).Length < New IO.FileInfo(Path.Combine(dir, "photo.pdf")).Length, $"{New IO.FileInfo(photo).Length} bytes")
    End Sub

    <Fact>
    Public Sub CpdfSqueezesAProtectedPdfWithItsPassword()
        Dim dir = NewWorkDir("two-pages.pdf")
        Dim protectedFile = OutputFiles(RunJob(dir, "protect-pdf", {"two-pages.pdf"}, New With {.password = "x"})).Single()
        Dim squeezed = Path.Combine(dir, "squeezed.pdf")
        ' Squeezing returns True on success and uses the password to open the input.
        Assert.True(Processors.CPdf.Squeezing(protectedFile, "x", squeezed))
        Assert.Contains("Alpha page one", PdfPageTexts(squeezed, "x")(0))
    End Sub

    <Fact>
    Public Sub UnknownFunctionAndUnreadableTaskFile()
        Dim dir = NewWorkDir("two-pages.pdf")
        ' Function names match exactly, so "excel-to-pdf" and the capitalised "Merge-PDF" are both
        ' unknown actions.
        Assert.Equal(EnumState.InvalidAction, RunJob(dir, "excel-to-pdf", {"two-pages.pdf"}).State)
        Assert.Equal(EnumState.InvalidAction, RunJob(dir, "Merge-PDF", {"two-pages.pdf"}).State)
        File.WriteAllText(Path.Combine(dir, "bad.json"), "{ not json")
        ' RunTask reads the task file directly. Malformed JSON gives InvalidTaskFile, not an
        ' exception.
        Assert.Equal(EnumState.InvalidTaskFile, Program.RunTask(Path.Combine(dir, "bad.json")).State)
        Assert.Equal(EnumState.InvalidInputFile, RunJob(dir, "pdf-to-text", {"missing.pdf"}).State)
    End Sub
End Class
