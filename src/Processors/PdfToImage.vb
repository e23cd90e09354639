' Renders selected pages of a PDF to image files, one file per page, in the format chosen by the
' options. The input first goes through GetAsposePdfFile; with Quality priority the cloud
' converter is tried and its result returned on success, otherwise each page in the requested
' range is rendered locally with Aspose.Pdf devices at a resolution derived from ImageQuality. The
' nested Options class turns the format and image-quality arguments into the output type and that
' resolution.
Imports Aspose.Pdf.Devices
Imports System.Linq

Namespace Processors
Public Class PdfToImage
    Inherits BaseProcessor

    ''' <summary>
    ''' Shared instance, created by the first read of Instance and returned from then on.
    ''' </summary>
    Private Shared m_instance As Object = Nothing

    Sub New()
    End Sub

    Public Shared ReadOnly Property Instance() As PdfToImage
        Get
            If m_instance Is Nothing Then
                m_instance = New PdfToImage
            End If
            Return m_instance
        End Get
    End Property

    Public Enum OutputType
        Unknown
        Bmp
        Jpeg
        Png
        Tiff
        Gif
    End Enum

    Public Overloads Function Convert(options As Options, onProgressChangedDelegate As ProgressChangedDelegate, Optional onDebugDelegate As DebugDelegate = Nothing, Optional onTrackDelegate As TrackDelegate = Nothing) As ProcessResult
        Dim result As New ProcessResult()
        m_debugDelegate = onDebugDelegate

        Zenvitor.CommUtilities.Utils.CreateDirectory(options.OutputDir, "")
        If result.State = EnumState.Success Then
            Return result
        End If

        Dim isDecrypted As Boolean = False
        ' isDecrypted tells whether asposePdfFile is a prepared copy, which is deleted when
        ' conversion ends on either the cloud or the local path.
        Dim asposePdfFile = GetAsposePdfFile(options.InputFile, options.InputPassword, isDecrypted, False, True, "")
        result.ConvertPriority = options.ConvertPriority
        ' The cloud step gets the prepared file, with an empty password when that file is already
        ' decrypted and the caller's password otherwise; a failed cloud run falls through to local
        ' rendering.
        If (options.ConvertPriority = enumConvertPriority.Quality) Then

            '#Region "使用在线转换程序转换"
            Dim cloudOptions As New CloudPDFConvert.Options() With {
                .InputFiles = New FileMetaInfo() {New FileMetaInfo With {.FileName = asposePdfFile, .Password = If(isDecrypted, "", options.InputPassword)}},
                .OutputDir = options.OutputDir,
                .ActionType = Actions.enumActionType.PdfToImage,
                .InnerOptions = options
                }
            result = CloudPDFConvert.Instance.Convert(cloudOptions, onProgressChangedDelegate, Nothing, onTrackDelegate)

            '进行容错处理，如果在线转换失败，再进行本地转换
            If result.State = EnumState.Success Then
                If isDecrypted Then
                    Zenvitor.CommUtilities.Utils.DeleteFile(asposePdfFile)
                End If
                result.EndTime = Now()
                result.InputOptions = options
                Return result
            End If
            '#End Region

        End If

        ' Local rendering is recorded as Speed.
        result.ConvertPriority = enumConvertPriority.Speed

        Using asposeDocument As Aspose.Pdf.Document = GetAsposePdfDocument(asposePdfFile, options.InputPassword)

            ' The page count bounds the range from GetRangeList; range values above it are skipped
            ' in the loop.
            Dim page_count As Integer = asposeDocument.Pages.Count
            ' get range
            Dim page_list As ArrayList = options.GetRangeList(page_count)

            ' One resolution from ImageQuality, between 40 and 300, is shared by all devices; JPEG
            ' is always written at quality 100.
            Dim pageResolution As New Resolution(options.ImageQuality)
            Dim bmpDevice As New Aspose.Pdf.Devices.BmpDevice(pageResolution)
            Dim gifDevice As New Aspose.Pdf.Devices.GifDevice(pageResolution)
            Dim jpegDevice As New Aspose.Pdf.Devices.JpegDevice(pageResolution, 100)
            Dim pngDevice As New Aspose.Pdf.Devices.PngDevice(pageResolution)
            Dim tiffDevice As New Aspose.Pdf.Devices.TiffDevice(pageResolution)
            For Each i In page_list
                If (i <= page_count) Then
                    ' Names join the input's base name, the page number padded to four digits and
                    ' the lower-cased enum name, so page 7 of report.pdf as JPEG gives
                    ' report-0007.jpeg.
                    Dim outputFile As String = IO.Path.Combine(options.OutputDir, String.Format("{0}-{1:0000}.{2}", IO.Path.GetFileNameWithoutExtension(options.InputFile), i, options.OutputType.ToString.ToLower))
                    ' Aspose.Pdf page indexes start at 1, matching the range values.
                    Using asposePage As Aspose.Pdf.Page = asposeDocument.Pages(CType(i, Integer))
                        Select Case options.OutputType
                            Case OutputType.Jpeg
                                jpegDevice.Process(asposePage, outputFile)
                            Case OutputType.Bmp
                                bmpDevice.Process(asposePage, outputFile)
                            Case OutputType.Gif
                                gifDevice.Process(asposePage, outputFile)
                            Case OutputType.Png
                                pngDevice.Process(asposePage, outputFile)
                            Case OutputType.Tiff
                                ' The TIFF device renders a page range of the document, here just page i.
                                tiffDevice.Process(asposeDocument, i, i, outputFile)
                        End Select
                        ' Releases the page's cached resources before the next page is rendered.
                        asposePage.FreeMemory()
                    End Using
                    ' Only files that were actually written are reported.
                    If (IO.File.Exists(outputFile)) Then
                        result.OutputFiles.Add(outputFile)
                    End If
                End If
            Next

            '转换结束标记
        End Using

        If isDecrypted Then
            Zenvitor.CommUtilities.Utils.DeleteFile(asposePdfFile)
        End If
        result.State = EnumState.Success
        result.EndTime = Now()
        options.OutputFiles = Nothing
        result.InputOptions = options

        Return result
    End Function

    Public Class Options
        Inherits BaseOptions
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Unknown means not yet resolved; the getter fills it from the format argument on first
        ''' read, and a later Set overrides it.
        ''' </summary>
        Private m_output_type As OutputType = OutputType.Unknown
        Public Property OutputType As OutputType
            Get
                If m_output_type = PdfToImage.OutputType.Unknown Then
                    ' The default "jpg" and any value not listed, including "jpeg", give Jpeg.
                    Select Case GetArg("format", "jpg")
                        Case "bmp"
                            m_output_type = PdfToImage.OutputType.Bmp
                        Case "png"
                            m_output_type = PdfToImage.OutputType.Png
                        Case "gif"
                            m_output_type = PdfToImage.OutputType.Gif
                        Case "tiff"
                            m_output_type = PdfToImage.OutputType.Tiff
                        Case Else
                            m_output_type = PdfToImage.OutputType.Jpeg
                    End Select
                End If
                Return m_output_type
            End Get
            Set(ByVal value As OutputType)
                m_output_type = value
            End Set
        End Property
        ''' <summary>
        ''' Jpeg maps to "jpg" here, while every other type uses its lower-cased enum name.
        ''' </summary>
        Public Overrides ReadOnly Property OutputFileExtension As String
            Get
                If Me.OutputType = PdfToImage.OutputType.Jpeg Then
                    Return "jpg"
                Else
                    Return Me.OutputType.ToString.ToLower
                End If
            End Get
        End Property

        ''' <summary>
        ''' Clamps the image-quality argument to 0-100 and maps it onto a resolution via
        ''' quality*2.6+40: 0 gives 40, 50 gives 170 and 100 gives 300. Text that does not parse
        ''' leaves TryParse's result at 0, so it gives 40.
        ''' </summary>
        Public ReadOnly Property ImageQuality() As Integer
            Get
                Dim quality As Double = 100
                Double.TryParse(GetArg("image-quality", 100), quality)
                If quality < 0 Then
                    quality = 0
                End If
                If quality > 100 Then
                    quality = 100
                End If

                Return CInt(quality * 2.6 + 40)
            End Get
        End Property


    End Class

End Class
End Namespace
