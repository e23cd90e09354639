' Converts a PDF to an Excel workbook. Under Quality priority it tries the cloud converter first;
' without Quality, or after a cloud failure, it saves locally with Aspose.Pdf. After a failed
' cloud call, Convert keeps the returned result object, marks it Speed and saves with
' ExcelSaveOptions. The nested Options reads the format argument once into a cached OutputType,
' which also sets the file extension.
Imports Zenvitor.CommUtilities
Imports System.IO

Namespace Processors

    Public Class PdfToExcel
        Inherits BaseProcessor

        ''' <summary>
        ''' Single shared instance, created on the first read of Instance and returned through an
        ''' implicit conversion from Object.
        ''' </summary>
        Private Shared m_instance As Object = Nothing
        Public Shared ReadOnly Property Instance() As PdfToExcel
            Get
                If m_instance Is Nothing Then
                    m_instance = New PdfToExcel()
                End If
                Return m_instance
            End Get
        End Property

        Public Function Convert(options As Options,
                                ByVal onProgressChangedDelegate As ProgressChangedDelegate,
                                Optional ByVal onDebugDelegate As DebugDelegate = Nothing,
                                Optional ByVal onTrackDelegate As TrackDelegate = Nothing) As ProcessResult
            Dim processResult As New ProcessResult
            ' Stored on the shared instance, so this delegate stays in effect for DD calls until
            ' the next Convert call replaces it.
            m_debugDelegate = onDebugDelegate

            options.OutputFile = options.GetOutputFile

            If processResult.State = EnumState.Success Then
                Return processResult
            End If

            Dim isDecrypted = False
            ' When isDecrypted comes back True, the returned file is treated as a temporary
            ' copy. It is deleted on both the cloud success path and after the local save, failed or not.
            Dim inputFile = GetAsposePdfFile(options.InputFile, options.InputPassword, isDecrypted, False, True, "")

            ' Records the requested priority before the cloud attempt; if that attempt fails, the
            ' result is relabelled Speed below.
            processResult.ConvertPriority = options.ConvertPriority

            '尝试使用Cloud转换
            If options.ConvertPriority = enumConvertPriority.Quality Then
                Dim cloudOptions As New CloudPDFConvert.Options() With {
                    .InputFiles = {New FileMetaInfo() With {.FileName = inputFile, .Password = If(isDecrypted, "", options.InputPassword)}},
                    .OutputDir = options.OutputDir,
                    .ActionType = Actions.enumActionType.PdfToExcel,
                     .InnerOptions = options
                }
                ' On failure the cloud's result object is kept, so the State, EndTime and
                ' OutputFiles set further down go onto it rather than onto a new result.
                processResult = CloudPDFConvert.Instance.Convert(cloudOptions, onProgressChangedDelegate, Nothing, onTrackDelegate)

                If processResult.State = EnumState.Success Then
                    If isDecrypted Then Utils.DeleteFile(inputFile)
                    processResult.EndTime = Now
                    processResult.InputOptions = options
                    Return processResult
                End If
            End If
            processResult.ConvertPriority = enumConvertPriority.Speed

            Try
                Using pdf = GetAsposePdfDocument(inputFile, options.InputPassword)
                    Dim aspose_options = New Aspose.Pdf.ExcelSaveOptions()
                    ' Xls saves in the XML Spreadsheet 2003 format, but the file still gets the
                    ' .xls extension from OutputFileExtension; any other type saves as XLSX.
                    If options.OutputType = OutputType.Xls Then
                        aspose_options.Format = Aspose.Pdf.ExcelSaveOptions.ExcelFormat.XMLSpreadSheet2003
                    Else
                        aspose_options.Format = Aspose.Pdf.ExcelSaveOptions.ExcelFormat.XLSX
                    End If
                    pdf.Save(options.OutputFile, aspose_options)
                End Using
            Finally
                ' Runs after the Using block, so the document is disposed before its file is deleted,
                ' whether the conversion succeeded or failed.
                If isDecrypted Then Utils.DeleteFile(inputFile)
            End Try


            ' Reached only when Save returned normally. An exception from Save leaves Convert
            ' after the Finally block, and no result is returned.
            processResult.State = EnumState.Success
            processResult.EndTime = Now
            processResult.InputOptions = options
            If processResult.State = EnumState.Success AndAlso File.Exists(options.OutputFile) Then processResult.OutputFiles.Add(options.OutputFile)

            Return processResult

        End Function

        Public Class Options
            Inherits BaseOptions

            ''' <summary>
            ''' Default (-1) marks the type as not yet read from the arguments.
            ''' </summary>
            Private m_output_type As PdfToExcel.OutputType = PdfToExcel.OutputType.Default
            Public Property OutputType As PdfToExcel.OutputType
                Get
                    ' Example: format "XLS" gives Xls and the extension "xls"; "xlsx", "csv" or no
                    ' argument give XlsX and "xlsx". The value is cached, so it is read again only
                    ' if the setter stores Default.
                    If m_output_type = PdfToExcel.OutputType.Default Then
                        Dim format = GetArg("format", "xlsx").ToLower()
                        If format = "xls" Then
                            m_output_type = PdfToExcel.OutputType.Xls
                        Else
                            m_output_type = PdfToExcel.OutputType.XlsX
                        End If
                    End If
                    Return m_output_type
                End Get
                Set(value As PdfToExcel.OutputType)
                    m_output_type = value
                End Set
            End Property

            Public Overrides ReadOnly Property OutputFileExtension As String
                Get
                    ' The enum member's name becomes the extension, so renaming a member changes
                    ' output file names.
                    Return Me.OutputType.ToString().ToLower()
                End Get
            End Property

        End Class

        Public Enum OutputType
            [Default] = -1
            Xls = 0
            XlsX = 1
        End Enum

    End Class

End Namespace
