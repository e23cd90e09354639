' Converts a presentation to PDF. When accuracy is requested it first tries CloudPDFConvert, and
' it falls back to local rendering with Aspose.Slides when accuracy isn't requested or the cloud
' result isn't a success. Instance hands out one lazily created processor, and Convert stores the
' debug callback on it before any work starts. On the local path, slide numbers come from the
' options' range list and go to Presentation.Save, then SaveAsposePdfFile processes the written
' PDF again. The returned ProcessResult records which priority produced the output, the end time,
' the options and the output file if it exists.
Imports System.IO
Imports Zenvitor.CommUtilities
Imports FennoTix.Processors.Actions

Namespace Processors

    Public Class PPTToPDF
        Inherits BaseProcessor

        ''' <summary>
        ''' The first read creates the processor and every later read returns that same object; the
        ''' backing field is typed Object and is converted to PPTToPDF on return.
        ''' </summary>
        Public Shared ReadOnly Property Instance() As PPTToPDF
            Get
                If m_instance Is Nothing Then
                    m_instance = New PPTToPDF()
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
            m_debugDelegate = onDebugDelegate
            ' The output path is resolved once, before the branch, so the cloud path and the local
            ' path both use the same target.
            options.OutputFile = options.GetOutputFile()
            ' Records the requested priority; the local path overwrites it with Speed, so callers
            ' can tell which method produced the file.
            result.ConvertPriority = options.ConvertPriority

            If (options.ConvertPriority = enumConvertPriority.Accuracy) Then
                '使用CloudPDFConvert处理
                Dim cloudOptions As New CloudPDFConvert.Options()
                cloudOptions.InputFiles = options.InputFiles
                cloudOptions.OutputDir = options.OutputDir
                cloudOptions.ActionType = enumActionType.PPTToPdf
                ' Passes the complete original options to the cloud converter through
                ' InnerOptions, along with the copied input and output fields.
                cloudOptions.InnerOptions = options

                '转换，如果失败则直接使用默认方法
                result = CloudPDFConvert.Instance.Convert(cloudOptions, _
                                                          onProgressChangedDelegate, _
                                                          Nothing, _
                                                          onTrackDelegate)

                ' Only a successful cloud result returns early; any other state falls through to
                ' the local conversion, which keeps using this same result object.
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

            ' Reached when accuracy wasn't requested or the cloud attempt didn't succeed.
            result.ConvertPriority = enumConvertPriority.Speed

            Dim presentation As Aspose.Slides.Presentation = GetAsposeSlidesPresentation(options.InputFile, options.InputPassword)

            'Set options
            Dim pdfOptions As New Aspose.Slides.Export.PdfOptions()
            ' Export settings: maximum JPEG quality, metafiles kept as PNG, Flate text compression
            ' and PDF 1.5 compliance.
            pdfOptions.JpegQuality = 100
            pdfOptions.SaveMetafilesAsPng = True
            pdfOptions.TextCompression = Aspose.Slides.Export.PdfTextCompression.Flate
            pdfOptions.Compliance = Aspose.Slides.Export.PdfCompliance.Pdf15

            'get the total page
            Dim totalPageCount As Integer = presentation.Slides.Count
            ' The count used to build the range is LimitedPagesCount when positive, else the slide
            ' count; for example, a limit of 3 on a 20-slide deck builds the range against 3, and
            ' a limit of 0 builds it against 20.
            Dim targetPageCount As Integer = If(options.LimitedPagesCount > 0,
                options.LimitedPagesCount,
                totalPageCount
            )
            ' Presentation.Save takes the slide numbers as an Integer array, so the ArrayList is
            ' copied into an Integer-typed Array; an element that can't be cast makes ToArray
            ' throw.
            Dim rangeValue As Array = options.GetRangeList(targetPageCount).ToArray(GetType(Integer))

            'Save the file to pdf file
            Try
                presentation.Save(options.OutputFile, rangeValue, Aspose.Slides.Export.SaveFormat.Pdf, pdfOptions)
            Finally
                ' The presentation is released before the output file is processed again, or when
                ' the save fails.
                presentation.Dispose()
            End Try
            ' The PDF written by the save is processed again with an empty second argument, the
            ' same call the cloud branch makes.
            SaveAsposePdfFile(options.OutputFile, "")

            result.State = EnumState.Success
            result.EndTime = Now
            result.InputOptions = options

            ' The output is listed only if the file exists on disk.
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
