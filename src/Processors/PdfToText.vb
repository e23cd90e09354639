' Extracts plain text from a PDF into a .txt file. Under Quality priority it tries the cloud
' converter first; otherwise it reads each page locally with Aspose's TextAbsorber. The local path
' collects every page's text in memory, separated by blank lines, and reports progress after each
' page. It writes the file once, after the last page. The nested Options fixes the extension to
' txt.
Imports Aspose.Pdf.Text
Imports Zenvitor.CommUtilities
Imports System.IO


Namespace Processors

    Public Class PdfToText
        Inherits BaseProcessor

        ''' <summary>
        ''' Single shared instance, created on the first read of Instance and returned through an
        ''' implicit conversion from Object.
        ''' </summary>
        Private Shared m_instance As Object = Nothing
        Public Shared ReadOnly Property Instance() As PdfToText
            Get
                If m_instance Is Nothing Then
                    m_instance = New PdfToText()
                End If
                Return m_instance
            End Get
        End Property

        Public Function Convert(options As Options,
                                ByVal onProgressChangedDelegate As ProgressChangedDelegate,
                                Optional ByVal onDebugDelegate As DebugDelegate = Nothing,
                                Optional ByVal onTrackDelegate As TrackDelegate = Nothing) As ProcessResult
            m_debugDelegate = onDebugDelegate
            Dim processResult As New ProcessResult


            options.OutputFile = options.GetOutputFile


            If processResult.State = EnumState.Success Then
                Return processResult
            End If

            Dim isDecrypted = False
            ' If isDecrypted comes back True, inputFile is a temporary copy that is deleted on
            ' every successful exit. The cloud then gets an empty password.
            Dim inputFile = GetAsposePdfFile(options.InputFile, options.InputPassword, isDecrypted, False, True, "")

            processResult.ConvertPriority = options.ConvertPriority

            '尝试使用Cloud转换
            If options.ConvertPriority = enumConvertPriority.Quality Then
                Dim cloudOptions As New CloudPDFConvert.Options() With {
                    .InputFiles = {New FileMetaInfo() With {.FileName = inputFile, .Password = If(isDecrypted, "", options.InputPassword)}},
                    .OutputDir = options.OutputDir,
                    .ActionType = Actions.enumActionType.PdfToText,
                    .InnerOptions = options
                }
                ' A failed cloud result object is kept and reused for the local extraction below.
                processResult = CloudPDFConvert.Instance.Convert(cloudOptions, onProgressChangedDelegate, Nothing, onTrackDelegate)
                If processResult.State = EnumState.Success Then
                    If isDecrypted Then Utils.DeleteFile(inputFile)
                    processResult.EndTime = Now
                    processResult.InputOptions = options
                    Return processResult
                End If
            End If
            processResult.ConvertPriority = enumConvertPriority.Speed

            Using pdf = GetAsposePdfDocument(inputFile, options.InputPassword)
                Dim total As Integer = 0
                Dim sb As New System.Text.StringBuilder()
                For Each page As Aspose.Pdf.Page In pdf.Pages
                    ' A new absorber for each page keeps each page's Text limited to that page;
                    ' Pure formatting mode is set on each one.
                    Dim text_absorber As New TextAbsorber
                    text_absorber.ExtractionOptions.FormattingMode = TextExtractionOptions.TextFormattingMode.Pure
                    page.Accept(text_absorber)
                    Dim page_text As String = text_absorber.Text
                    ' Each page adds its text and a line break, then three CRLF pairs and one more
                    ' line break. Every page, the last one included, is followed by these blank
                    ' lines.
                    sb.AppendLine(page_text)
                    sb.AppendLine(vbCrLf & vbCrLf & vbCrLf)
                    total += 1
                    ' Example: a 3-page file reports 1 of 3, 2 of 3 and 3 of 3, each after that
                    ' page has been absorbed.
                    CallbackProgressDelegate(onProgressChangedDelegate, total, pdf.Pages.Count)
                Next
                ' Written only after the loop, so nothing is written in this call if any page
                ' throws.
                Utils.WriteFile(options.OutputFile, sb.ToString)
            End Using


            ' Runs after the document has been disposed at the end of the Using block.
            If isDecrypted Then Utils.DeleteFile(inputFile)


            processResult.State = EnumState.Success
            processResult.EndTime = Now
            processResult.InputOptions = options
            If processResult.State = EnumState.Success AndAlso File.Exists(options.OutputFile) Then processResult.OutputFiles.Add(options.OutputFile)

            Return processResult

        End Function

        Public Class Options
            Inherits BaseOptions

            Public Overrides ReadOnly Property OutputFileExtension As String
                Get
                    Return "txt"
                End Get
            End Property

        End Class

    End Class

End Namespace
