' Splits a PDF with Aspose into output files as Options chooses: one file per page, selected pages
' merged into one file, or one file per page range. A positive LimitedPagesCount caps the total
' source pages copied across all outputs. With Settings.AppendAdsPage, each output then also gets
' the page from GetAsposeAdsPdfPage. Reading Options.Type also sets PageRange, and Convert reads
' it before building any range list.
Imports System.IO
Imports Aspose
Imports Zenvitor.CommUtilities
Namespace Processors
    Public Class SplitPDF
        Inherits BaseProcessor
        Private Shared m_instance = Nothing
        Public Shared ReadOnly Property Instance() As SplitPDF
            Get
                If (m_instance Is Nothing) Then m_instance = New SplitPDF
                Return m_instance
            End Get
        End Property
        Public Enum OutputType
            Every
            Pages
        End Enum
        Public Class Options
            Inherits BaseOptions
            Public ReadOnly Property Type As OutputType
                Get
                    ' Compared in lower case, so "Every" and "EVERYONE" both select one file per
                    ' page. Any other value, a typo included, selects Pages and copies the "pages"
                    ' argument into PageRange.
                    Select Case GetArg("type", "every").ToLower
                        Case "every", "everyone"
                            Return OutputType.Every
                        Case Else
                            PageRange = GetArg("pages", "")
                            Return OutputType.Pages
                    End Select
                End Get
            End Property

            Public ReadOnly Property MergeAll As Boolean
                Get
                    ' Absent means "1", so merging is the default; any other value, such as "0" or
                    ' "true", turns it off.
                    Return GetArg("merge-all", "1") = "1"
                End Get
            End Property
        End Class

        Public Function Convert(options As Options, onProgressChangedDelegate As BaseProcessor.ProgressChangedDelegate, Optional onDebugDelegate As BaseProcessor.DebugDelegate = Nothing, Optional onTrackDelegate As BaseProcessor.TrackDelegate = Nothing) As ProcessResult
            CallbackProgressDelegate(onProgressChangedDelegate, 0, 100)

            Dim result As New ProcessResult
            Utils.CreateDirectory(options.OutputDir, "")
            ' Priority is forced to Speed, so the Quality branch below is not entered and every
            ' split runs locally.
            options.ConvertPriority = enumConvertPriority.Speed
            result.ConvertPriority = options.ConvertPriority
            If options.ConvertPriority = enumConvertPriority.Quality Then
                Dim cloudOptions As New CloudPDFConvert.Options With {.InputFiles = options.InputFiles, .OutputDir = options.OutputDir, .ActionType = Actions.enumActionType.SplitPdf, .InnerOptions = options}
                result = CloudPDFConvert.Instance.Convert(cloudOptions, onProgressChangedDelegate, Nothing, onTrackDelegate)
                If result.State = EnumState.Success Then
                    result.EndTime = Now
                    result.InputOptions = options
                    Return result
                End If
            End If

            result.ConvertPriority = enumConvertPriority.Speed
            Dim fn = Path.GetFileNameWithoutExtension(options.InputFile)

            Dim inputDocument As Pdf.Document = BaseProcessor.GetAsposePdfDocument(options.InputFile, options.InputPassword)
            Dim inputPages As Pdf.PageCollection = inputDocument.Pages
            ' idxPage counts source pages copied into all outputs and is checked against
            ' LimitedPagesCount. idxFile numbers the output files in Every mode, but holds the
            ' current page number in the range modes.
            Dim idxPage As Integer = 0
            Dim idxFile As Integer = 1

            If options.Type = OutputType.Every Then
                For Each page As Pdf.Page In inputPages
                    ' Example: with LimitedPagesCount 2 and a 5-page report.pdf, report-1.pdf and
                    ' report-2.pdf are written, each name passed through Utils.GetNoDuplicateName,
                    ' and the loop then ends.
                    If options.LimitedPagesCount > 0 AndAlso idxPage >= options.LimitedPagesCount Then Exit For
                    Dim doc As Pdf.Document = BaseProcessor.GetAsposePdfDocument(Nothing, "")
                    doc.Pages.Add(page)
                    If options.LimitedPagesCount > 0 AndAlso Settings.AppendAdsPage Then doc.Pages.Add(BaseProcessor.GetAsposeAdsPdfPage(""))
                    Dim newfn = Utils.GetNoDuplicateName(Path.Combine(options.OutputDir, $"{fn}-{idxFile}.pdf"))
                    doc.Save(newfn)
                    doc.Dispose()
                    idxFile += 1
                    result.OutputFiles.Add(newfn)
                    idxPage += 1
                Next
            ElseIf options.MergeAll Then
                ' A flat list of page numbers for the whole document, used to index Aspose's
                ' 1-based page collection. Numbers above the page count are skipped without
                ' counting toward the limit.
                Dim ranges = options.GetRangeList(inputPages.Count)
                Dim doc As Pdf.Document = BaseProcessor.GetAsposePdfDocument(Nothing, "")
                For Each iPage In ranges
                    idxFile = CInt(iPage)
                    If options.LimitedPagesCount > 0 AndAlso idxPage >= options.LimitedPagesCount Then Exit For
                    If idxFile <= inputPages.Count Then
                        doc.Pages.Add(inputPages(idxFile))
                        inputPages(idxFile).Dispose()
                        idxPage += 1
                    End If
                Next
                If options.LimitedPagesCount > 0 AndAlso Settings.AppendAdsPage Then doc.Pages.Add(BaseProcessor.GetAsposeAdsPdfPage(""))
                ' Every chosen page goes into the single file named by GetOutputFile.
                Dim newfn = options.GetOutputFile
                doc.Save(newfn)
                doc.Dispose()
                result.OutputFiles.Add(newfn)
            Else
                ' One ArrayList of page numbers per range; each range becomes its own file named
                ' after its first entry. For example, a range 3 to 5 of report.pdf gives
                ' report-3.pdf.
                Dim ranges = options.GetRangeLists(inputPages.Count)
                For Each iRng As ArrayList In ranges
                    Dim doc As Pdf.Document = BaseProcessor.GetAsposePdfDocument(Nothing, "")
                    For Each iPage In iRng
                        idxFile = CInt(iPage)
                        ' Leaves only the inner loop, so once the limit is reached each remaining
                        ' range still produces a file that holds no source pages.
                        If options.LimitedPagesCount > 0 AndAlso idxPage >= options.LimitedPagesCount Then Exit For
                        If idxFile <= inputPages.Count Then
                            doc.Pages.Add(inputPages(idxFile))
                            inputPages(idxFile).Dispose()
                            idxPage += 1
                        End If
                    Next

                    If options.LimitedPagesCount > 0 AndAlso Settings.AppendAdsPage Then doc.Pages.Add(BaseProcessor.GetAsposeAdsPdfPage(""))
                    Dim newfn = Utils.GetNoDuplicateName(Path.Combine(options.OutputDir, $"{fn}-{iRng(0)}.pdf"))
                    doc.Save(newfn)
                    doc.Dispose()
                    result.OutputFiles.Add(newfn)
                Next
            End If
            inputDocument.Dispose()
            result.InputOptions = options
            result.EndTime = Now
            ' Success is set once the chosen branch completes; an exception while opening or
            ' saving propagates to the caller instead.
            result.State = EnumState.Success

            CallbackProgressDelegate(onProgressChangedDelegate, 100, 100)
            Return result
        End Function

    End Class
End Namespace
