' Converts a PDF to DOC, DOCX or RTF. Under Quality priority it tries the cloud converter first
' and falls back to a local Aspose.Pdf save in Flow recognition mode. RTF is not saved directly:
' the file is first written as DOCX at the .rtf path, then loaded through Aspose.Words and
' rewritten as RTF at the same path. The nested Options caches the type requested by the format
' argument, which also sets the extension, and exposes an optional watermark image path.
Imports Zenvitor.CommUtilities
Imports System.IO

Namespace Processors

    Public Class PdfToWord
        Inherits BaseProcessor

        ''' <summary>
        ''' Single shared instance, created on the first read of Instance and returned through an
        ''' implicit conversion from Object.
        ''' </summary>
        Private Shared m_instance As Object = Nothing
        Public Shared ReadOnly Property Instance() As PdfToWord
            Get
                If m_instance Is Nothing Then
                    m_instance = New PdfToWord()
                End If
                Return m_instance
            End Get
        End Property

        Public Function Convert(options As Options,
                                ByVal onProgressChangedDelegate As ProgressChangedDelegate,
                                Optional ByVal onDebugDelegate As DebugDelegate = Nothing,
                                Optional ByVal onTrackDelegate As TrackDelegate = Nothing) As ProcessResult
            Dim processResult As New ProcessResult
            m_debugDelegate = onDebugDelegate

            options.OutputFile = options.GetOutputFile

            If processResult.State = EnumState.Success Then
                Return processResult
            End If

            Dim isDecrypted = False
            ' If isDecrypted comes back True, inputFile is a temporary copy that is deleted on
            ' every exit, a failed local conversion too. The cloud then gets an empty password.
            Dim inputFile = GetAsposePdfFile(options.InputFile, options.InputPassword, isDecrypted, False, True, "")

            ' Rewrites the file at filePath as RTF. The whole file is read into memory and its
            ' stream closed first, so the Word save can then overwrite the same path.
            Dim convertToRtf = Sub(filePath As String)
                                   Try
                                       Using ms As New MemoryStream()
                                           Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
                                               fs.CopyTo(ms)
                                               fs.Close()
                                           End Using
                                           ' An exception here is passed on, so Convert does not
                                           ' report a .rtf file that holds DOCX content.
                                           GetAsposeWordDocument(ms, "").Save(filePath, Aspose.Words.SaveFormat.Rtf)
                                       End Using
                                   Catch ex As Exception
                                       Throw
                                   End Try
                               End Sub

            ' The chosen priority, the cloud result and the fallback are logged through the
            ' delegate stored above.
            DD(String.Format("Convert Priority: {0}", options.ConvertPriority.ToString()))
            processResult.ConvertPriority = options.ConvertPriority

            '尝试使用Cloud转换
            If options.ConvertPriority = enumConvertPriority.Quality Then
                Dim cloudOptions As New CloudPDFConvert.Options() With {
                    .InputFiles = {New FileMetaInfo() With {.FileName = inputFile, .Password = If(isDecrypted, "", options.InputPassword)}},
                    .OutputDir = options.OutputDir,
                    .ActionType = Actions.enumActionType.PdfToWord,
                    .InnerOptions = options
                }
                ' On failure this result object is kept and reused, so the local attempt below
                ' overwrites its fields.
                processResult = CloudPDFConvert.Instance.Convert(cloudOptions, onProgressChangedDelegate, Nothing, onTrackDelegate)
                DD(String.Format("Cloud convert: {0}", processResult.ToString()))
                If processResult.State = EnumState.Success Then
                    If isDecrypted Then Utils.DeleteFile(inputFile)
                    processResult.EndTime = Now
                    processResult.InputOptions = options
                    Return processResult
                End If
            End If

            DD("Failover to local convert")
            processResult.ConvertPriority = enumConvertPriority.Speed

            Try
                Using pdf = GetAsposePdfDocument(inputFile, options.InputPassword)
                    ' Flow mode is used for the local save, and TotalProgress events go to the
                    ' caller as value and maximum.
                    Dim aspose_options = New Aspose.Pdf.DocSaveOptions() With {.Mode = Aspose.Pdf.DocSaveOptions.RecognitionMode.Flow,
                                                                               .CustomProgressHandler = (Sub(info)
                                                                                                             If info.EventType = Aspose.Pdf.ProgressEventType.TotalProgress Then
                                                                                                                 CallbackProgressDelegate(onProgressChangedDelegate, info.Value, info.MaxValue)
                                                                                                             End If
                                                                                                         End Sub)
                                                                               }
                    ' Doc saves as DOC, while DocX and Rtf both save as DOCX here. Example: format
                    ' "rtf" first writes DOCX content to a .rtf path, which convertToRtf then
                    ' replaces.
                    If options.OutputType = OutputType.Doc Then
                        aspose_options.Format = Aspose.Pdf.DocSaveOptions.DocFormat.Doc
                    Else
                        aspose_options.Format = Aspose.Pdf.DocSaveOptions.DocFormat.DocX
                    End If
                    pdf.Save(options.OutputFile, aspose_options)
                End Using

                ' Runs after the document is disposed and still inside the Try, so the temporary
                ' input is deleted even if the RTF step throws.
                If options.OutputType = OutputType.Rtf Then
                    convertToRtf(options.OutputFile)
                End If
            Finally
                ' The temporary copy is deleted once the output is complete or has failed.
                If isDecrypted Then Utils.DeleteFile(inputFile)
            End Try


            ' Reached only when the save and any RTF step returned normally.
            processResult.State = EnumState.Success
            processResult.EndTime = Now
            processResult.InputOptions = options
            If processResult.State = EnumState.Success AndAlso File.Exists(options.OutputFile) Then processResult.OutputFiles.Add(options.OutputFile)

            Return processResult

        End Function

        Public Class Options
            Inherits BaseOptions

            ''' <summary>
            ''' Default (0) marks the type as not yet read; after the first read the stored value is
            ''' kept.
            ''' </summary>
            Private m_output_type As PdfToWord.OutputType = PdfToWord.OutputType.Default
            Public Property OutputType As PdfToWord.OutputType
                Get
                    ' Example: "DOC" gives Doc, "rtf" gives Rtf, and "docx", "pdf" or no argument
                    ' give DocX.
                    If m_output_type = PdfToWord.OutputType.Default Then
                        Dim format = GetArg("format", "docx").ToLower()
                        Select Case format
                            Case "doc"
                                m_output_type = PdfToWord.OutputType.Doc
                            Case "rtf"
                                m_output_type = PdfToWord.OutputType.Rtf
                            Case Else
                                m_output_type = PdfToWord.OutputType.DocX
                        End Select
                    End If
                    Return m_output_type
                End Get
                Set(value As PdfToWord.OutputType)
                    m_output_type = value
                End Set
            End Property

            Public Overrides ReadOnly Property OutputFileExtension As String
                Get
                    ' Example: Doc gives "doc", DocX gives "docx" and Rtf gives "rtf".
                    Return Me.OutputType.ToString().ToLower()
                End Get
            End Property

            Public ReadOnly Property ImageWatermarkFile As String
                Get
                    Dim watermarkFile As String = GetArg("watermark-image", "")
                    ' Returns the watermark-image argument only when it is non-empty and names an
                    ' existing file; otherwise String.Empty. And evaluates both sides.
                    If Not String.IsNullOrEmpty(watermarkFile) And File.Exists(watermarkFile) Then
                        Return watermarkFile
                    End If
                    Return String.Empty
                End Get
            End Property

        End Class

        Public Enum OutputType
            [Default] = 0
            Rtf = 1
            Doc = 3
            DocX = 4
        End Enum

    End Class

End Namespace
