' Password-protects a PDF. With Quality priority it first asks CloudPDFConvert and returns that
' result on success. Otherwise it opens the input through Aspose, encrypts it when a password is
' given and saves it to Options.OutputFile. With an empty password the document is saved
' unencrypted. Exceptions from opening or saving are not caught here.
Imports System.IO
Imports Aspose
Imports Zenvitor.CommUtilities

Namespace Processors
    Public Class ProtectPDF
        Inherits BaseProcessor
        Private Shared m_instance = Nothing
        Public Shared ReadOnly Property Instance() As ProtectPDF
            Get
                If (m_instance Is Nothing) Then m_instance = New ProtectPDF
                Return m_instance
            End Get
        End Property

        Public Function Convert(options As Options, onProgressChangedDelegate As BaseProcessor.ProgressChangedDelegate, Optional onDebugDelegate As BaseProcessor.DebugDelegate = Nothing, Optional onTrackDelegate As BaseProcessor.TrackDelegate = Nothing) As ProcessResult
            Dim result As New ProcessResult

            ' Set before the cloud attempt, which receives this same options object as
            ' InnerOptions.
            options.OutputFile = options.GetOutputFile
            result.ConvertPriority = options.ConvertPriority
            If options.ConvertPriority = enumConvertPriority.Quality Then
                Dim cloudOptions As New CloudPDFConvert.Options With {.InputFiles = options.InputFiles, .OutputDir = options.OutputDir, .ActionType = Actions.enumActionType.ProtectPdf, .InnerOptions = options}
                result = CloudPDFConvert.Instance.Convert(cloudOptions, onProgressChangedDelegate, Nothing, onTrackDelegate)
                If result.State = EnumState.Success Then
                    result.EndTime = Now
                    result.InputOptions = options
                    Return result
                End If
            End If

            ' A failed cloud attempt leaves its result object in place; only the priority is reset
            ' here, and State is overwritten to Success further down.
            result.ConvertPriority = enumConvertPriority.Speed

            CallbackProgressDelegate(onProgressChangedDelegate, 0, 100)

            Using pdfDoc As Pdf.Document = BaseProcessor.GetAsposePdfDocument(options.InputFile, options.InputPassword)

                Dim password = options.Password
                If Not String.IsNullOrEmpty(password) Then
                    ' Starts from every permission denied and allows only screen readers back. The
                    ' same password serves as both user and owner password, with 128-bit AES.
                    Dim documentPrivilege = Pdf.Facades.DocumentPrivilege.ForbidAll
                    documentPrivilege.AllowScreenReaders = True
                    pdfDoc.Encrypt(password, password _
                                    , documentPrivilege _
                                    , Pdf.CryptoAlgorithm.AESx128, False)
                End If
                pdfDoc.Save(options.OutputFile)
            End Using

            CallbackProgressDelegate(onProgressChangedDelegate, 100, 100)
            result.EndTime = Now
            result.State = EnumState.Success
            result.InputOptions = options
            ' State was just set to Success, so the output is added whenever the saved file
            ' exists.
            If result.State = EnumState.Success AndAlso File.Exists(options.OutputFile) Then result.OutputFiles.Add(options.OutputFile)
            Return result
        End Function

        Public Class Options
            Inherits BaseOptions

            Public ReadOnly Property Password() As String
                Get
                    Return GetArg("password", "")
                End Get
            End Property
        End Class
    End Class
End Namespace
