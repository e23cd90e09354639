' Converts a Word document to PDF. When accuracy is requested it first tries CloudPDFConvert, and
' it renders locally with Aspose.Words when accuracy isn't requested or the cloud attempt doesn't
' succeed. Locally, an activated app whose range covers every page saves the whole document to PDF
' in one call. Otherwise each selected number picks a child node of the document, which is copied
' into a fresh document, rendered to PDF in memory, and whose first page is appended to an empty
' PDF. LimitedPagesCount caps how many pages are appended and, together with the ads setting, adds
' one extra page at the end.
Imports System.IO
Imports Zenvitor.CommUtilities
Imports FennoTix.Processors.Actions

Namespace Processors

    Public Class WordToPdf
        Inherits BaseProcessor

        ''' <summary>
        ''' The first read creates the processor and every later read returns that same object.
        ''' </summary>
        Public Shared ReadOnly Property Instance() As WordToPdf
            Get
                If m_instance Is Nothing Then
                    m_instance = New WordToPdf()
                End If
                Return m_instance
            End Get
        End Property
        Private Shared m_instance As Object = Nothing


        Public Function Convert(options As Options, _
                                onProgressChangedDelegate As ProgressChangedDelegate, _
                                Optional onDebugDelegate As DebugDelegate = Nothing, _
                                Optional onTrackDelegate As TrackDelegate = Nothing) As ProcessResult

            Dim result As New ProcessResult()
            options.OutputFile = options.GetOutputFile()
            m_debugDelegate = onDebugDelegate
            result.ConvertPriority = options.ConvertPriority

            ' Only a successful cloud result returns early; otherwise the same result object
            ' continues into the local conversion below.
            If (options.ConvertPriority = enumConvertPriority.Accuracy) Then
                '使用CloudPDFConvert处理
                Dim cloudOptions As New CloudPDFConvert.Options()
                cloudOptions.InputFiles = options.InputFiles
                cloudOptions.OutputDir = options.OutputDir
                cloudOptions.ActionType = enumActionType.WordToPdf
                cloudOptions.InnerOptions = options

                '转换，如果失败则直接使用默认方法
                result = CloudPDFConvert.Instance.Convert(cloudOptions, _
                                                          onProgressChangedDelegate, _
                                                          Nothing, _
                                                          onTrackDelegate)

                If result.State = EnumState.Success Then
                    result.OutputFiles.ForEach(Sub(filePath)
                                                   If File.Exists(filePath) Then
                                                       SaveAsposePdfFile(options.OutputFile, "")
                                                   End If
                                               End Sub)

                    result.EndTime = Now
                    result.InputOptions = options
                    Return result
                End If
            End If

            result.ConvertPriority = enumConvertPriority.Speed

            Dim wordDocument As Aspose.Words.Document = GetAsposeWordDocument(options.InputFile, options.InputPassword)

            'get the total page
            Dim totalPageCount As Integer = wordDocument.PageCount

            'get the total node count
            Dim totalNodeCount As Integer = wordDocument.Document.ChildNodes.Count

            ' The range is built against the rendered page count, but the loop below looks numbers
            ' up among child nodes, so numbers greater than the node count are skipped.
            Dim rangeList As ArrayList = options.GetRangeList(totalPageCount)

            'Save the file directly,suppose the rangeList is nothing
            If Settings.AppActivated AndAlso (rangeList Is Nothing OrElse rangeList.Count >= totalPageCount) Then
                wordDocument.Save(options.OutputFile, Aspose.Words.SaveFormat.Pdf)
            Else

                ' Counts appended pages starting at 1; with LimitedPagesCount 2, the loop exits
                ' after two pages have been appended.
                Dim curPageNumber As Integer = 1
                ' An empty PDF that collects the single pages rendered in the loop.
                Dim destPdfDocument As Aspose.Pdf.Document = GetAsposePdfDocument(Nothing, "")

                For Each pageNumber As Integer In rangeList

                    If options.LimitedPagesCount > 0 AndAlso curPageNumber > options.LimitedPagesCount Then
                        Exit For
                    End If

                    ' Page numbers are 1-based and child nodes are 0-based, so number 1 reads node
                    ' index 0.
                    If pageNumber <= totalNodeCount Then

                        Dim n As Aspose.Words.Node = wordDocument.Document.ChildNodes(pageNumber - 1)

                        ' Holds the in-memory PDF rendering of the single node, which is then
                        ' opened as a PDF document.
                        Dim m As New MemoryStream()
                        '将单个节点保存为新的word对象
                        Dim tempWordDocument As Aspose.Words.Document = GetAsposeWordDocument(Nothing, "")
                        ' Clears the new document's default content so only the imported node is
                        ' rendered.
                        tempWordDocument.RemoveAllChildren()
                        '导入节点
                        Dim tempNode As Aspose.Words.Node = tempWordDocument.ImportNode(n, True, Aspose.Words.ImportFormatMode.KeepSourceFormatting)
                        ' Only the first page of each node's rendering is appended, so a node that
                        ' spans several pages adds one page.
                        tempWordDocument.AppendChild(tempNode)

                        'save current page to memory stream
                        tempWordDocument.Save(m, Aspose.Words.SaveFormat.Pdf)

                        '获取单个pdfDocument对象
                        Dim pageDocument As Aspose.Pdf.Document = GetAsposePdfDocument(m, "")

                        '添加到目标文档
                        destPdfDocument.Pages.Add(pageDocument.Pages(1))

                        '自增1
                        curPageNumber += 1

                    End If

                Next

                ' The ads page is added only when a page limit is set and the setting is on.
                If options.LimitedPagesCount > 0 AndAlso Settings.AppendAdsPage Then
                    destPdfDocument.Pages.Add(GetAsposeAdsPdfPage(""))
                End If

                ' Size optimization runs on the assembled document before it is written to the
                ' output path.
                destPdfDocument.OptimizeSize = True
                destPdfDocument.Optimize()
                destPdfDocument.Save(options.OutputFile)

            End If

            result.State = EnumState.Success
            result.EndTime = Now
            result.InputOptions = options

            If result.State = EnumState.Success AndAlso File.Exists(options.OutputFile) Then
                result.OutputFiles.Add(options.OutputFile)
            End If

            Return result
        End Function

        Public Class Options
            Inherits BaseOptions


            Public Sub New()

            End Sub

        End Class

    End Class

End Namespace
