' Merges the PDFs listed in the options into one output file. With Quality priority each input is
' first prepared by GetAsposePdfFile and the batch goes to CloudPDFConvert, whose result is
' returned at once on success. Otherwise, or when that fails, the merge runs locally with
' Aspose.Pdf, either appending whole files to the primary input or copying a limited number of
' leading pages from every input into one document.
Imports Aspose.Pdf
Namespace Processors
Public Class MergePDF
    Inherits BaseProcessor

    ''' <summary>
    ''' Shared instance, created by the first read of Instance and returned from then on.
    ''' </summary>
    Private Shared m_instance As Object = Nothing

    Sub New()
    End Sub

    Public Shared ReadOnly Property Instance() As MergePDF
        Get
            If m_instance Is Nothing Then
                m_instance = New MergePDF
            End If
            Return m_instance
        End Get
    End Property

    Public Class Options
        Inherits BaseOptions

        Public Sub New()

        End Sub
    End Class

    Public Overloads Function Convert(options As Options, onProgressChangedDelegate As ProgressChangedDelegate, Optional onDebugDelegate As DebugDelegate = Nothing, Optional onTrackDelegate As TrackDelegate = Nothing) As ProcessResult
        m_debugDelegate = onDebugDelegate
        Dim result As New ProcessResult()
        options.OutputFile = options.GetOutputFile()
        result.ConvertPriority = options.ConvertPriority
        If (options.ConvertPriority = enumConvertPriority.Quality) Then

            '#Region "使用在线转换程序转换"
            Dim lstDs As New List(Of Tuple(Of Boolean, String))
            Dim lstInputFiles As New List(Of FileMetaInfo)
            For i As Integer = 0 To options.InputFiles.Length - 1
                Dim is_decrypted As Boolean = False
                ' The last argument is True only for the final input; is_decrypted marks returned
                ' paths that are deleted once the cloud call returns.
                Dim asposePdfFile = GetAsposePdfFile(options.InputFiles(i).FileName, options.InputFiles(i).Password, is_decrypted, False, i = options.InputFiles.Length - 1, "")
                lstDs.Add(Tuple.Create(Of Boolean, String)(is_decrypted, asposePdfFile))
                lstInputFiles.Add(New FileMetaInfo With {.FileName = asposePdfFile})
            Next

            Dim cloudOptions As New CloudPDFConvert.Options() With {.InputFiles = lstInputFiles.ToArray(),
                    .OutputDir = options.OutputDir,
                    .ActionType = Actions.enumActionType.MergePdf,
                    .InnerOptions = options
                    }
            result = CloudPDFConvert.Instance.Convert(cloudOptions, onProgressChangedDelegate, Nothing, onTrackDelegate)

            ' These prepared files are deleted whether or not the cloud merge succeeded; the local
            ' path below reopens the original inputs.
            lstDs.ForEach(Sub(tuple)
                              If tuple.Item1 Then
                                  Zenvitor.CommUtilities.Utils.DeleteFile(tuple.Item2)
                              End If
                          End Sub)

            '进行容错处理，如果在线转换失败，再进行本地转换
            If result.State = EnumState.Success Then
                result.EndTime = Now()
                result.InputOptions = options
                Return result
            End If
            '#End Region

        End If

        ' Reaching this point means a local merge, so the priority is recorded as Speed.
        result.ConvertPriority = enumConvertPriority.Speed
        ' The source documents stay open until the merged file is saved, then are released.
        Dim merge_docs As New List(Of Aspose.Pdf.Document)

        ' A limit of 0 means no page limit: the primary InputFile is the base and every other
        ' input is appended in full, in list order.
        If options.LimitedPagesCount = 0 Then
            Dim doc As Aspose.Pdf.Document = GetAsposePdfDocument(options.InputFile, options.InputPassword)
            doc.Decrypt()

            For Each m As FileMetaInfo In options.InputFiles
                ' Any entry with the same path as InputFile is skipped, because its pages already
                ' form the base.
                If m.FileName = options.InputFile Then
                Else
                    Dim merge_doc As Aspose.Pdf.Document = GetAsposePdfDocument(m.FileName, m.Password)
                    merge_docs.Add(merge_doc)
                    merge_doc.Decrypt()
                    doc.Pages.Add(merge_doc.Pages)
                End If
            Next
            doc.Save(options.OutputFile, SaveFormat.Pdf)
            doc.Dispose()
        Else
            ' Limited mode builds on the document returned for no file name and takes at most
            ' LimitedPagesCount pages from each input: with a limit of 3, a 5-page file
            ' contributes pages 1 to 3 and a 2-page file both its pages.
            Dim doc As Aspose.Pdf.Document = GetAsposePdfDocument(Nothing, "")
            For Each m As FileMetaInfo In options.InputFiles
                Dim merge_doc As Aspose.Pdf.Document = GetAsposePdfDocument(m.FileName, m.Password)
                merge_docs.Add(merge_doc)
                merge_doc.Decrypt()

                Dim pageIndex As Integer = 1
                For Each p In merge_doc.Pages
                    If pageIndex <= options.LimitedPagesCount Then
                        doc.Pages.Add(p)
                    Else
                        Exit For
                    End If
                    pageIndex += 1
                Next
            Next
            ' The ads page is appended only in limited mode.
            If Settings.AppendAdsPage Then
                doc.Pages.Add(GetAsposeAdsPdfPage(""))
            End If
            doc.Save(options.OutputFile, SaveFormat.Pdf)
            doc.Dispose()
        End If
        merge_docs.ForEach(Sub(d) d.Dispose())

        ' State becomes Success once saving returns; the output path is listed only if that file
        ' exists.
        result.State = EnumState.Success
        result.EndTime = Now()
        result.InputOptions = options
        If result.State = EnumState.Success AndAlso IO.File.Exists(options.OutputFile) Then
            result.OutputFiles.Add(options.OutputFile)
        End If
        Return result
    End Function
End Class
End Namespace
