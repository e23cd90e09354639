Imports FennoTix.Processors

Namespace Processors

    ''' <summary>
    ''' extract resources from pdf to images or other resources
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ExtractPDFResource
        Inherits FennoTix.Processors.BaseProcessor


#Region "Properties"
        ''' <summary>
        ''' Convert only extracts for Image. Form and Text produce no files but still report
        ''' Success.
        ''' </summary>
        Public Enum ResourceType
            Image = 0
            Form = 1
            Text = 2
        End Enum

        Private Shared m_instance As Object = Nothing
        Public Shared ReadOnly Property Instance As ExtractPDFResource
            Get
                If m_instance Is Nothing Then
                    m_instance = New ExtractPDFResource
                End If
                Return m_instance
            End Get
        End Property
#End Region

#Region "Constructors"
        Public Sub New()
            MyBase.New()
        End Sub
#End Region

#Region "Functions"
        Public Function Convert(ByVal options As Options, ByVal onProgressChangedDelegate As BaseProcessor.ProgressChangedDelegate, Optional ByVal onDebugDelegate As BaseProcessor.DebugDelegate = Nothing, Optional ByVal onTrackDelegate As BaseProcessor.TrackDelegate = Nothing) As ProcessResult
            Dim result As New ProcessResult
            m_debugDelegate = onDebugDelegate
            Dim aspose_doc As Aspose.Pdf.Document = GetAsposePdfDocument(options.InputFile, options.InputPassword)

            Dim selectedType = options.Type
            Dim outputFormat As Imaging.ImageFormat = options.OutputImageFormat

            ' The counter rises once per saved image, not per page. So LimitedPagesCount caps the
            ' total number of images. With a limit of 2 and 3 images on page 1, two are saved, and
            ' the outer loop stops at page 2. Zero or less means no cap.
            Dim pageIndex As Integer = 0
            For Each page As Aspose.Pdf.Page In aspose_doc.Pages
                '' page number
                If options.LimitedPagesCount > 0 AndAlso pageIndex >= options.LimitedPagesCount Then
                    Exit For
                End If

                '' extract
                Select Case selectedType
                    Case ResourceType.Image
                        For Each ximage As Aspose.Pdf.XImage In page.Resources.Images
                            ' Repeated inside the image loop so the cap can stop partway through a
                            ' page.
                            If options.LimitedPagesCount > 0 AndAlso pageIndex >= options.LimitedPagesCount Then
                                Exit For
                            End If
                            Dim outputFile As String = options.GetOutputFile
                            '' save image
                            Using fs As New IO.FileStream(outputFile, IO.FileMode.Create)
                                ximage.Save(fs, outputFormat)
                            End Using
                            result.OutputFiles.Add(outputFile)

                            pageIndex += 1
                        Next
                End Select
            Next
            ' The document is disposed only on the success path. An exception while saving images
            ' skips this and propagates.
            aspose_doc.Dispose()

            result.State = EnumState.Success
            result.EndTime = Now
            result.InputOptions = options

            Return result
        End Function
#End Region

        Public Class Options
            Inherits BaseOptions


            Public ReadOnly Property Type As ResourceType
                Get
                    ' Compared in lower case. Any value other than "form" or "text", including a
                    ' missing one, means Image.
                    Select Case GetArg("type", "image").ToLower
                        Case "form"
                            Return ResourceType.Form
                        Case "text"
                            Return ResourceType.Text
                        Case Else
                            Return ResourceType.Image
                    End Select
                End Get
            End Property

            Public ReadOnly Property OutputImageFormat As Drawing.Imaging.ImageFormat
                Get
                    ' Compared exactly as given, unlike type. So "PNG" or an unknown value falls
                    ' back to JPEG.
                    Select Case GetArg("format", "jpg")
                        Case "bmp"
                            Return Drawing.Imaging.ImageFormat.Bmp
                        Case "png"
                            Return Drawing.Imaging.ImageFormat.Png
                        Case "gif"
                            Return Drawing.Imaging.ImageFormat.Gif
                        Case "tiff"
                            Return Drawing.Imaging.ImageFormat.Tiff
                        Case Else
                            Return Drawing.Imaging.ImageFormat.Jpeg
                    End Select
                End Get
            End Property

            Public Overrides ReadOnly Property OutputFileExtension As String
                Get
                    ' Built from the format's name, so Png gives "png" and Tiff gives "tiff". Jpeg
                    ' gives "jpeg", which is shortened to "jpg".
                    Dim s As String = OutputImageFormat.ToString.ToLower
                    If s = "jpeg" Then
                        s = "jpg"
                    End If
                    Return s
                End Get
            End Property
        End Class
    End Class
End Namespace
