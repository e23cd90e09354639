' Runs an OCR conversion of a PDF by sending it to the cloud converter with the OCR2 action, after
' working out the output path and creating its folder. Convert gets a working input from
' GetAsposePdfFile, which may be a decrypted temporary copy, and passes it to CloudPDFConvert with
' the caller's options nested inside. It returns the cloud result with the end time and options
' stamped on it. The nested Options class turns command arguments into an output extension, a page
' range, a format name and a language list that always ends in a comma.
Imports Zenvitor.CommUtilities
Imports System.IO

'''<summary>
''' converter ocr
'''</summary>
Public Class OCR2
    Inherits Processors.BaseProcessor


    ''' <summary>
    ''' Holds the single instance behind Instance. The first read of Instance creates it and later
    ''' reads reuse it; it is typed Object, so the getter returns it through an implicit conversion
    ''' to OCR2.
    ''' </summary>
    Private Shared m_instance As Object = Nothing
    Public Shared ReadOnly Property Instance() As OCR2
        Get
            If m_instance Is Nothing Then
                m_instance = New OCR2()
            End If
            Return m_instance
        End Get
    End Property


    ''' <summary>
    ''' Changes the options object in place: OutputFile and ConvertPriority are overwritten, so a
    ''' caller that reuses the object sees the new values.
    ''' </summary>
    Public Function Convert(options As Options,
                            ByVal onProgressChangedDelegate As ProgressChangedDelegate,
                            Optional ByVal onDebugDelegate As DebugDelegate = Nothing,
                            Optional ByVal onTrackDelegate As TrackDelegate = Nothing) As Processors.ProcessResult
        Dim processResult As New Processors.ProcessResult
        ' The debug delegate is stored on the shared instance, so DD calls made afterwards report
        ' to the delegate from the most recent Convert call.
        m_debugDelegate = onDebugDelegate

        '设置输出文件
        Dim is_pdf = (options.OutputFileExtension = "pdf")
        ' PDF output takes its path from the shared BaseOptions.GetOutputFile helper, called with
        ' an "_ocr" argument; every other format uses the options' own GetOutputFile.
        options.OutputFile = If(is_pdf, Processors.BaseOptions.GetOutputFile(options.InputFile, options.OutputDir, options.OutputFileExtension, "", "_ocr"), options.GetOutputFile)

        ' The output folder is created before any step writes into it.
        Utils.CreateDirectory(Path.GetDirectoryName(options.OutputFile), "")
        DD("OutputFile: " & options.OutputFile)


        processResult.EndTime = Now
        processResult.InputOptions = options


        ' This returns at once only if a new ProcessResult already reports Success; otherwise the
        ' conversion below runs.
        If processResult.State = EnumState.Success Then
            Return processResult
        End If

        Dim isDecrypted = False
        ' isDecrypted is set ByRef. When it comes back True, inputFile is a decrypted temporary
        ' copy, and the cloud is given an empty password for it.
        Dim inputFile = Processors.BaseProcessor.GetAsposePdfFile(options.InputFile, options.InputPassword, isDecrypted, False, True, "-2")


        ' Priority is forced to Quality whatever the caller set, so the cloud branch below is
        ' always taken.
        options.ConvertPriority = enumConvertPriority.Quality
        processResult.ConvertPriority = options.ConvertPriority
        '尝试使用Cloud转换
        If options.ConvertPriority = enumConvertPriority.Quality Then
            ' The caller's whole options object goes along as InnerOptions, so its format, ranges
            ' and language arguments travel with the file.
            Dim cloudOptions As New Processors.CloudPDFConvert.Options() With {
                .InputFiles = {New Processors.FileMetaInfo() With {.FileName = inputFile, .Password = If(isDecrypted, "", options.InputPassword)}},
                .OutputDir = options.OutputDir,
                .ActionType = Processors.Actions.enumActionType.OCR2,
                 .InnerOptions = options
            }
            ' The cloud result replaces the local one, so its State decides the early return
            ' below; no debug delegate is passed on.
            processResult = Processors.CloudPDFConvert.Instance.Convert(cloudOptions, onProgressChangedDelegate, Nothing, onTrackDelegate)

            If isDecrypted Then Utils.DeleteFile(inputFile)


            If processResult.State = EnumState.Success Then

                processResult.EndTime = Now
                processResult.InputOptions = options
                Return processResult
            End If
        End If


        DD("USE Aspose......")

        ' Reached only when the cloud call did not succeed; the working copy is deleted here if it
        ' was a decrypted temporary.
        If isDecrypted Then Utils.DeleteFile(inputFile)

        processResult.EndTime = Now
        processResult.InputOptions = options
        ' The output path is listed only when the state is Success and the file exists on disk.
        If processResult.State = EnumState.Success AndAlso File.Exists(options.OutputFile) Then processResult.OutputFiles.Add(options.OutputFile)

        Return processResult

    End Function


    Public Class Options
        Inherits Processors.BaseOptions

        Public Overrides ReadOnly Property OutputFileExtension As String
            Get
                ' Example: an output-format argument of " DOCX " gives "docx". "jpg" is not in the
                ' list, so it gives "pdf", as does a missing argument.
                Dim output_type = GetArg("output-format", "pdf").Trim().ToLower()
                If (Utils.InArray(output_type, New String() {"pdf", "xlsx", "pptx", "docx", "txt", "xml", "html"})) Then
                    Return output_type
                End If
                Return "pdf"
            End Get
        End Property

        Public Overrides Property PageRange As String
            Get

                ' The setter discards any value, so the range always comes from the ranges
                ' argument. A blank argument trims to empty and falls back to "0".
                Dim pageRegion As String = GetArg("ranges", "0").Trim
                If Not String.IsNullOrEmpty(pageRegion) Then Return pageRegion Else Return "0"
            End Get
            Set(value As String)
            End Set
        End Property

        Public ReadOnly Property OutputFormat As String
            Get
                ' Example: docx maps to "word" and xlsx to "excel"; pdf, pptx, txt, xml and html
                ' pass through unchanged.
                Select Case OutputFileExtension
                    Case "docx"
                        Return "word"
                    Case "xlsx"
                        Return "excel"
                    Case Else
                        Return OutputFileExtension
                End Select
            End Get
        End Property

        Public ReadOnly Property Languages As String
            Get
                Dim language_val As String = GetArg("language", "English").Trim

                Dim langs = New List(Of String)
                ' Example: "English, ,ChinesePRC" splits into three parts, the blank one is
                ' skipped, and the result is "English,ChinesePRC,". Every returned value carries
                ' that trailing comma.
                Dim parts As String() = language_val.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                For Each lang In parts
                    If Not String.IsNullOrWhiteSpace(lang.Trim) Then langs.Add(lang.Trim)
                Next

                ' When every part is blank, for example ",,", English and ChinesePRC are both
                ' used. A missing argument defaults to English alone.
                If langs.Count = 0 Then
                    langs.Add("English")
                    langs.Add("ChinesePRC")
                End If

                Return String.Join(",", langs.ToArray) & ","
            End Get
        End Property
    End Class


End Class
