' Converts a PDF to a PowerPoint file. Under Quality priority it tries the cloud converter first;
' otherwise, or after a cloud failure, it saves locally with PptxSaveOptions. Aspose's overall
' progress is passed to the caller, the temporary decrypted copy is deleted after the save, and a
' success result listing the output file is returned. The nested Options fixes the extension to
' pptx.
Imports Zenvitor.CommUtilities
Imports System.IO

Namespace Processors

    Public Class PdfToPPT
        Inherits BaseProcessor

        ''' <summary>
        ''' Single shared instance, created on the first read of Instance and returned through an
        ''' implicit conversion from Object.
        ''' </summary>
        Private Shared m_instance As Object = Nothing
        Public Shared ReadOnly Property Instance() As PdfToPPT
            Get
                If m_instance Is Nothing Then
                    m_instance = New PdfToPPT()
                End If
                Return m_instance
            End Get
        End Property

        Public Function Convert(options As Options,
                                ByVal onProgressChangedDelegate As ProgressChangedDelegate,
                                Optional onDebugDelegate As DebugDelegate = Nothing,
                                Optional onTrackDelegate As TrackDelegate = Nothing) As ProcessResult
            Dim processResult As New ProcessResult
            m_debugDelegate = onDebugDelegate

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
                    .ActionType = Actions.enumActionType.PdfToPPT,
                     .InnerOptions = options
                }
                ' On failure the cloud's result object is reused, and the local attempt below
                ' overwrites its priority, state and times.
                processResult = CloudPDFConvert.Instance.Convert(cloudOptions, onProgressChangedDelegate, Nothing, onTrackDelegate)
                If processResult.State = EnumState.Success Then
                    If isDecrypted Then Utils.DeleteFile(inputFile)
                    processResult.EndTime = Now
                    processResult.InputOptions = options
                    Return processResult
                End If
            End If
            processResult.ConvertPriority = enumConvertPriority.Speed

            ' An exception from opening or saving leaves Convert straight away and skips the
            ' deletion below.
            Using pdf = GetAsposePdfDocument(inputFile, options.InputPassword)
                ' Only TotalProgress events reach the caller, passed as the current value and the
                ' maximum.
                Dim aspose_options = New Aspose.Pdf.PptxSaveOptions() With {.CustomProgressHandler = (Sub(info)
                                                                                                         If info.EventType = Aspose.Pdf.ProgressEventType.TotalProgress Then
                                                                                                             CallbackProgressDelegate(onProgressChangedDelegate, info.Value, info.MaxValue)
                                                                                                         End If
                                                                                                     End Sub)
                                                                           }
                pdf.Save(options.OutputFile, aspose_options)
            End Using


            ' Runs once the Using block has disposed the document.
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
                    ' The extension is fixed, so the output name does not depend on any argument.
                    Return "pptx"
                End Get
            End Property

        End Class

    End Class

End Namespace
