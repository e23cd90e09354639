''' <summary>
''' The rules the jobs rest on: page ranges, output names, function names and error states.
''' </summary>
Public Class RulesTests
    ''' <summary>
    ''' Only the page-range parsing of the options is used here.
    ''' </summary>
    Private Shared Function Ranges(range As String) As SplitPDF.Options
        Return New SplitPDF.Options With {.PageRange = range}
    End Function

    <Fact>
    Public Sub GetRangeListSortsDropsAndReadsZAsTheLastPage()
        ' With 6 pages, "5-3" is read low to high as 3 to 5, then 2 is added. 8 is past the last
        ' page and dropped. The result is sorted: 2, 3, 4, 5.
        Assert.Equal({2, 3, 4, 5}, Ranges("5-3,2,8").GetRangeList(6).Cast(Of Integer).ToArray())
        ' With 10 pages, z is 10, so "z-8" gives 8 to 10.
        Assert.Equal({8, 9, 10}, Ranges("z-8").GetRangeList(10).Cast(Of Integer).ToArray())
        ' An empty range means every page.
        Assert.Equal({1, 2, 3}, Ranges("").GetRangeList(3).Cast(Of Integer).ToArray())
        ' A range lying wholly past the last page gives no pages at all.
        Assert.Empty(Ranges("9").GetRangeList(3))
        ' Only digits, commas, dashes and z are kept.
        Assert.Equal("1-2", Ranges("a 1 - 2").PageRange)
    End Sub

    <Fact>
    Public Sub GetRangeListsKeepsOneGroupPerItem()
        ' One group per comma item, even an empty one. "4-2" gives 2 to 4, "9" is past page 5 and
        ' gives an empty group, and "1" is the third group.
        Dim groups = Ranges("4-2,9,1").GetRangeLists(5)
        Assert.Equal(3, groups.Count)
        Assert.Equal({2, 3, 4}, DirectCast(groups(0), ArrayList).Cast(Of Integer).ToArray())
        Assert.Empty(DirectCast(groups(1), ArrayList))
        Assert.Equal({1, 2}, DirectCast(Ranges("").GetRangeLists(2)(0), ArrayList).Cast(Of Integer).ToArray())
    End Sub

    <Fact>
    Public Sub GetOutputFileNamesAfterTheInputAndAvoidsTakenNames()
        Dim dir = NewWorkDir()
        ' Only the last extension of "a.b.pdf" is replaced. The output folder "new" does not exist
        ' yet.
        Dim options As New PdfToText.Options With {.InputFiles = {New FileMetaInfo With {.FileName = "/in/a.b.pdf"}}, .OutputDir = Path.Combine(dir, "new")}
        Dim first = options.GetOutputFile()
        Assert.Equal(Path.Combine(dir, "new", "a.b.txt"), first)
        ' GetOutputFile creates the missing output folder.
        Assert.True(Directory.Exists(Path.Combine(dir, "new")))
        File.WriteAllText(first, "")
        ' Once the name is taken, " (1)" is put before the extension.
        Assert.Equal(Path.Combine(dir, "new", "a.b (1).txt"), options.GetOutputFile())
        options.SuggestedOutputFile = "/elsewhere/x.txt"
        ' A suggested output file is returned as it stands, ahead of the name derived from the
        ' input.
        Assert.Equal("/elsewhere/x.txt", options.GetOutputFile())
    End Sub

    <Fact>
    Public Sub FunctionNamesAreOneListUnderBothNames()
        ' Functions and Actions resolve to the same names. GetID is case-sensitive, and OCR2 has
        ' no name of its own.
        Assert.Equal(Functions.enumActionType.MergePdf, Functions.GetID("merge-pdf"))
        Assert.Equal(Functions.enumActionType.Unknown, Functions.GetID("Merge-PDF"))
        Assert.Equal("merge-pdf", Actions.GetActionName(Actions.enumActionType.MergePdf))
        Assert.Equal("unknown", Actions.GetActionName(Actions.enumActionType.OCR2))
        ' Every action with a name must map back to itself. "unknown" is skipped because several
        ' values share it.
        For Each action As Functions.enumActionType In [Enum].GetValues(GetType(Functions.enumActionType))
            Dim name = Functions.GetName(action)
            If name <> "unknown" Then Assert.Equal(action, Functions.GetID(name))
        Next
    End Sub

    <Fact>
    Public Sub GetStateFromExceptionMapsMessagesToStates()
        ' The state is chosen from the message text: a password error, a damaged or invalid file,
        ' or a missing file. Any other text, and Nothing, gives Failed.
        Assert.Equal(EnumState.InvalidPassword, BaseProcessor.GetStateFromException("Invalid password for the document"))
        Assert.Equal(EnumState.InvalidFileFormat, BaseProcessor.GetStateFromException("The file is damaged or is not a valid PDF document"))
        Assert.Equal(EnumState.InvalidInputFile, BaseProcessor.GetStateFromException("Could not find file '/x.pdf'."))
        Assert.Equal(EnumState.Failed, BaseProcessor.GetStateFromException("Disk full"))
        Assert.Equal(EnumState.Failed, BaseProcessor.GetStateFromException(Nothing))
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsReportedWithoutConverting()
        Dim dir = NewWorkDir("two-pages.pdf")
        Dim protectedFile = OutputFiles(RunJob(dir, "protect-pdf", {"two-pages.pdf"}, New With {.password = "secret"})).Single()
        ' The "|wrong" suffix gives the wrong password for the file protected with "secret".
        Dim result = RunJob(Path.GetDirectoryName(protectedFile), "pdf-to-text", {Path.GetFileName(protectedFile) & "|wrong"})
        Assert.Equal(EnumState.InvalidPassword, result.State)
        Assert.Equal(EnumState.InvalidPassword, result.InputFiles.Single().State)
        Assert.Empty(result.OutputFiles)
        ' ToString serialises the result as JSON, with the state's name as Description.
        Assert.Contains("""Description"": ""InvalidPassword""", result.ToString())
    End Sub
End Class
