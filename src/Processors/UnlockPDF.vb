' Removes encryption from a PDF, first trying the cloud converter when the priority is
' BalanceSpeed and falling back to local Aspose.Pdf processing otherwise. Locally, the input is
' opened with its password, decrypted and saved to the resolved output path. The output file is
' reported only if it exists on disk.
Namespace Processors

    Public Class UnlockPDF
        Inherits BaseProcessor
        Shared m_instance As Object = Nothing

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The first access creates the instance, and later calls return that same object.
        ''' </summary>
        Public Shared ReadOnly Property Instance() As UnlockPDF
            Get
                If m_instance Is Nothing Then
                    m_instance = New UnlockPDF
                End If
                Return m_instance
            End Get
        End Property

        Public Function Convert(options As Options, _
                                onProgressChangedDelegate As ProgressChangedDelegate, _
                                Optional onDebugDelegate As DebugDelegate = Nothing, _
                                Optional ByVal onTrackDelegate As TrackDelegate = Nothing) As ProcessResult
            Dim processorResult As New ProcessResult
            m_debugDelegate = onDebugDelegate
            options.OutputFile = options.GetOutputFile
            processorResult.ConvertPriority = options.ConvertPriority
            ' A non-successful cloud result falls through to local decryption, which continues
            ' with that returned result object.
            If options.ConvertPriority = enumConvertPriority.BalanceSpeed Then
                Dim cloudOptions = New CloudPDFConvert.Options With _
                    {.InputFiles = options.InputFiles, .OutputDir = options.OutputDir, .ActionType = Actions.enumActionType.UnlockPdf, .InnerOptions = options}
                processorResult = CloudPDFConvert.Instance.Convert(cloudOptions, onProgressChangedDelegate, , onTrackDelegate)
                If processorResult.State = EnumState.Success Then
                    processorResult.EndTime = Now
                    processorResult.InputOptions = options
                    Return processorResult
                End If
            End If
            processorResult.ConvertPriority = enumConvertPriority.Speed
            CallbackProgressDelegate(onProgressChangedDelegate, 0, 100)

            ' Opening needs InputPassword; Decrypt then strips the encryption so the saved copy
            ' can be opened without it.
            Dim doc As Aspose.Pdf.Document = BaseProcessor.GetAsposePdfDocument(options.InputFile, options.InputPassword)
            doc.Decrypt()
            doc.Save(options.OutputFile)

            CallbackProgressDelegate(onProgressChangedDelegate, 100, 100)
            processorResult.EndTime = Now
            processorResult.State = EnumState.Success
            processorResult.InputOptions = options

            ' The output is listed only when the file is actually present after saving.
            If processorResult.State = EnumState.Success AndAlso IO.File.Exists(options.OutputFile) Then
                processorResult.OutputFiles.Add(options.OutputFile)
            End If
            Return processorResult
        End Function


        ''' <summary>
        ''' Adds no settings of its own; every option comes from BaseOptions.
        ''' </summary>
        Public Class Options
            Inherits FennoTix.Processors.BaseOptions
        End Class


    End Class

End Namespace
