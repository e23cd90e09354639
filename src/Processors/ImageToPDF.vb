' Turns a list of image files into PDF pages, either through the cloud converter or locally with
' Aspose.Pdf and Kaliko. Locally, a factory lambda builds an empty document sized from the
' page-size and orientation options. Each image is then rotated, padded onto a white bitmap of the
' page's pixel size and encoded as JPEG into memory. Each image becomes one centred page. In
' Separate mode each page is saved as its own PDF; in Combine mode one shared document collects
' every page and is saved after the loop. Progress goes from 0 to 10, then rises per image up to
' 90, and ends at 100.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports Aspose.Pdf
Imports Kaliko.ImageLibrary
Namespace Processors

    Partial Public Class ImageToPDF


        Public Function Convert(options As Options, _
                                    onProgressChangedDelegate As ProgressChangedDelegate, _
                                    Optional onDebugDelegate As DebugDelegate = Nothing, _
                                    Optional ByVal onTrackDelegate As TrackDelegate = Nothing) As ProcessResult
            m_debugDelegate = onDebugDelegate

            Dim processorResult As New ProcessResult
            ' The output path is resolved once so the cloud path, the Combine save and the result
            ' all use the same file.
            options.OutputFile = options.GetOutputFile
            processorResult.ConvertPriority = options.ConvertPriority
            ' With BalanceSpeed the cloud converter runs first; any state other than Success falls
            ' through to local conversion, which keeps using the result object the cloud call
            ' returned.
            If options.ConvertPriority = enumConvertPriority.BalanceSpeed Then
                Dim cloudOptions = New CloudPDFConvert.Options With _
                    {.InputFiles = options.InputFiles, .OutputDir = options.OutputDir, .ActionType = Actions.enumActionType.ImageToPdf, .InnerOptions = options}
                processorResult = CloudPDFConvert.Instance.Convert(cloudOptions, onProgressChangedDelegate, , onTrackDelegate)
                If processorResult.State = EnumState.Success Then
                    processorResult.EndTime = Now
                    processorResult.InputOptions = options
                    BaseProcessor.SaveAsposePdfFile(options.OutputFile, "")
                    Return processorResult
                End If
            End If
            ' Marks that the local path produced the result, even when BalanceSpeed was requested.
            processorResult.ConvertPriority = enumConvertPriority.Speed
            CallbackProgressDelegate(onProgressChangedDelegate, 0, 100)

            ' Called once per image in Separate mode and once overall in Combine mode, so each
            ' Separate PDF starts from a fresh document with the same page setup.
            Dim _getDoc = New Func(Of Document)(Function()
                                                    Dim pdfDoc As Document = BaseProcessor.GetAsposePdfDocument(Nothing, "")
                                                    ' Starts at zero size, but the three cases below
                                                    ' cover every enumPageSize value.
                                                    Dim pageSize As New Aspose.Pdf.PageSize(0, 0)
                                                    Select Case options.PageSize
                                                        Case enumPageSize.A3
                                                            pageSize = Aspose.Pdf.PageSize.A3
                                                        Case enumPageSize.Letter
                                                            pageSize = Aspose.Pdf.PageSize.PageLetter
                                                        Case enumPageSize.A4
                                                            pageSize = Aspose.Pdf.PageSize.A4
                                                    End Select
                                                    ' Landscape swaps the chosen size's width and
                                                    ' height, so a W by H portrait size becomes H by W.
                                                    If options.Orientation = enumOrientation.Landscape Then
                                                        pdfDoc.PageInfo.IsLandscape = True
                                                        pdfDoc.PageInfo.Width = pageSize.Height
                                                        pdfDoc.PageInfo.Height = pageSize.Width
                                                    Else
                                                        pdfDoc.PageInfo.Width = pageSize.Width
                                                        pdfDoc.PageInfo.Height = pageSize.Height
                                                    End If
                                                    Return pdfDoc
                                                End Function)
            CallbackProgressDelegate(onProgressChangedDelegate, 10, 100)

            Dim cur = 0
            Dim progressStep = 1
            Dim outputFormat = options.OutputFormat
            Dim imageIndex = 0
            Dim doc As Document = Nothing
            For Each imageFile In options.InputFiles
                ' A positive LimitedPagesCount caps the pages produced. imageIndex only grows when
                ' an image succeeds, so with a limit of 2 and three files where the second fails,
                ' files 1 and 3 are converted.
                If options.LimitedPagesCount > 0 AndAlso imageIndex >= options.LimitedPagesCount Then Exit For
                If outputFormat = enumOutputFormat.Separate Then
                    doc = _getDoc()
                    'create new doc if doc is nothing
                ElseIf doc Is Nothing Then
                    doc = _getDoc()
                End If
                ' The page size in points is converted to pixels so the scaled bitmap matches the
                ' page it will fill.
                Dim pageSize As New Size(Helper.GetPixelFromPoint(doc.PageInfo.Width), Helper.GetPixelFromPoint(doc.PageInfo.Height))
                ' With 4 files this gives 22.5, 45, 67.5 and 90 before being stored in the Integer
                ' cur. The 0.9 factor keeps the loop at or below 90 so the final call can report
                ' 100.
                cur = (progressStep / options.InputFiles.Count() * 100 * 0.9)

                Dim fileName As String = imageFile.FileName
                If fileName.EndsWith(".heic", StringComparison.OrdinalIgnoreCase) OrElse _
                    fileName.EndsWith(".heif", StringComparison.OrdinalIgnoreCase) Then
                    ' HEIC and HEIF files are first converted to JPEG in the temp folder; if that
                    ' reports failure, the original path is restored and loading is attempted on
                    ' the source file.
                    If Not HeicHelper.ConvertHeicToJpeg(fileName, Path.GetTempPath(), fileName, 100, False) Then
                        fileName = imageFile.FileName
                    End If
                End If
                Try
                    Dim imageStream As New MemoryStream
                    Using ki As KalikoImage = New KalikoImage(fileName)
                        ' Rotation or flip is applied before scaling, so the padding fits the
                        ' image's final orientation.
                        If imageFile.ImageRotateFlip <> RotateFlipType.RotateNoneFlipNone Then
                            ki.RotateFlip(imageFile.ImageRotateFlip)
                        End If
                        ki.BackgroundColor = System.Drawing.Color.White
                        ' PadScaling fits the image inside the page's pixel box and fills the
                        ' remainder with the white background set on both images; the result is
                        ' encoded at JPEG quality 100 into imageStream.
                        Using ki2 = ki.Scale(New Scaling.PadScaling(pageSize.Width, pageSize.Height))
                            ki2.BackgroundColor = System.Drawing.Color.White
                            ki2.SaveJpg(imageStream, 100)
                        End Using
                    End Using

                    ' The page is added once the image is ready, so a failed image adds no blank
                    ' page. The new page is the last one, so later code reaches it through
                    ' Pages.Count, since Aspose numbers pages from 1.
                    doc.Pages.Add()
                    Dim imgAsposePdfImage = New Aspose.Pdf.Image With {.ImageStream = imageStream, .HorizontalAlignment = Aspose.Pdf.HorizontalAlignment.Center, .VerticalAlignment = Aspose.Pdf.VerticalAlignment.Center}
                    With doc.Pages.Item(doc.Pages.Count)
                        .PageInfo.Width = doc.PageInfo.Width
                        .PageInfo.Height = doc.PageInfo.Height
                        .PageInfo.Margin = New MarginInfo(options.Margin, options.Margin, options.Margin, options.Margin)
                        .Paragraphs.Add(imgAsposePdfImage)
                    End With
                    If outputFormat = enumOutputFormat.Separate Then
                        ' The file name comes from fileName, which is the path left after any HEIC
                        ' conversion, placed in OutputDir with a pdf extension.
                        Dim ofile = BaseOptions.GetOutputFile(fileName, options.OutputDir, "pdf", "", "")
                        doc.Save(ofile)
                        doc.Dispose()
                        processorResult.OutputFiles.Add(ofile)
                    End If
                    imageIndex += 1
                Catch ex As Exception
                    ' A Separate document whose image failed is released here.
                    If outputFormat = enumOutputFormat.Separate Then doc.Dispose()
                End Try
                ' progressStep advances for failed images too, so the progress value keeps moving.
                progressStep += 1
                CallbackProgressDelegate(onProgressChangedDelegate, cur, 100)
            Next
            ' doc is still Nothing only when no file was reached, so an empty input list writes
            ' nothing; if every image failed, the pageless Combine document is still saved.
            If doc IsNot Nothing AndAlso outputFormat = enumOutputFormat.Combine Then
                doc.Save(options.OutputFile)
                BaseProcessor.SaveAsposePdfFile(options.OutputFile, "")
                processorResult.OutputFiles.Add(options.OutputFile)
            End If

            ' Success is reported even when some images failed; those images are simply missing
            ' from the output.
            processorResult.State = EnumState.Success
            processorResult.EndTime = Now
            processorResult.InputOptions = options
            CallbackProgressDelegate(onProgressChangedDelegate, 100, 100)
            Return processorResult
        End Function
    End Class
End Namespace
