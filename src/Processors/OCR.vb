' Converts an input file into an editable or searchable document by sending it to one of two
' remote recognition services and saving what comes back as the output file. Options turns the
' command-line arguments into an output format, a service choice and a language value whose shape
' depends on that service. Convert is the single entry point. It stores the options and progress
' callback in instance fields that UploadFile, ParseTaskResponse and CallbackProgress read, so
' those fields must be set before any of those methods run. The OCRSDK_ABBYY path uploads, polls
' the task and downloads the result; the OCRSPACE path uploads once and writes the returned text
' itself.
Imports System.IO
Imports System.Threading
Imports Zenvitor.CommUtilities
Imports System.Xml
Imports Newtonsoft.Json.Linq
Namespace Processors
    ''' <summary>
    ''' Per-call state (options, progress callback, step percentages) lives in instance fields, and
    ''' Instance hands out one shared object, so each Convert call overwrites the state left by the
    ''' previous one.
    ''' </summary>
    Public Class OCR
        Inherits BaseProcessor

        Public Class Options
            Inherits BaseOptions

            ''' <summary>
            ''' The service follows from the normalised format: only "txt" selects OCRSPACE. Every
            ''' other value selects OCRSDK_ABBYY, including unknown formats, which OutputFormat has
            ''' already turned into "docx". For example, an argument of "PDF" becomes
            ''' "pdfSearchable" and so goes to OCRSDK_ABBYY.
            ''' </summary>
            Public ReadOnly Property Processor As enumProcessor
                Get
                    If OutputFormat = "txt" Then
                        Return enumProcessor.OCRSPACE
                    Else
                        Return enumProcessor.OCRSDK_ABBYY
                    End If
                End Get
            End Property

            Public ReadOnly Property OutputFormat As String
                Get
                    ' The argument is lowercased and trimmed before matching, so " XLSX " yields
                    ' "xlsx". The five listed formats pass through unchanged, "pdf" is renamed to
                    ' the export name used in the processImage query, and anything else falls back
                    ' to "docx".
                    Dim format As String = GetArg("output-format", "docx").ToLower().Trim()
                    If Utils.InArray(format, New String() {"rtf", "xlsx", "pptx", "docx", "txt"}) Then
                        Return format
                    ElseIf format = "pdf" Then
                        Return "pdfSearchable"
                    Else
                        Return "docx"
                    End If
                End Get
            End Property

            Public Overrides ReadOnly Property OutputFileExtension As String
                Get
                    ' Turns the export name back into a file extension: "pdfSearchable" contains
                    ' "pdf" and becomes "pdf", while "docx" or "txt" stay as they are.
                    Dim result As String = OutputFormat
                    If result.Contains("pdf") Then result = "pdf"
                    Return result
                End Get
            End Property

            Public ReadOnly Property Languages As String
                Get
                    ' The returned shape depends on Processor. OCRSDK_ABBYY gets a comma-separated
                    ' list of language names, while OCRSPACE gets a single three-letter code.
                    Dim langs As String = GetArg("language", "English").Trim()

                    If Processor = OCR.enumProcessor.OCRSDK_ABBYY Then
                        Dim availableLanguages As String() = {"Abkhaz", "Adyghe", "Afrikaans", "Agul", "Albanian", "Altaic", "Arabic", "ArmenianEastern", "ArmenianGrabar", "ArmenianWestern", "Awar", "Aymara", "AzeriCyrillic", "AzeriLatin", "Bashkir", "Basque", "Belarusian", "Bemba", "Blackfoot", "Breton", "Bugotu", "Bulgarian", "Buryat", "Catalan", "Chamorro", "Chechen", "ChinesePRC", "ChineseTaiwan", "Chukcha", "Chuvash", "CMC7", "Corsican", "CrimeanTatar", "Croatian", "Crow", "Czech", "Danish", "Dargwa", "Digits", "Dungan", "Dutch", "DutchBelgian", "E13B", "English", "EskimoCyrillic", "EskimoLatin", "Esperanto", "Estonian", "Even", "Evenki", "Farsi", "Faeroese", "Fijian", "Finnish", "French", "Frisian", "Friulian", "GaelicScottish", "Gagauz", "Galician", "Ganda", "German", "GermanLuxembourg", "GermanNewSpelling", "Greek", "Guarani", "Hani", "Hausa", "Hawaiian", "Hebrew", "Hungarian", "Icelandic", "Ido", "Indonesian", "Ingush", "Interlingua", "Irish", "Italian", "Japanese", "Kabardian", "Kalmyk", "KarachayBalkar", "Karakalpak", "Kasub", "Kawa", "Kazakh", "Khakas", "Khanty", "Kikuyu", "Kirgiz", "Kongo", "Korean", "KoreanHangul", "Koryak", "Kpelle", "Kumyk", "Kurdish", "Lak", "Lappish", "Latin", "Latvian", "LatvianGothic", "Lezgin", "Lithuanian", "Luba", "Macedonian", "Malagasy", "Malay", "Malinke", "Maltese", "Mansi", "Maori", "Mari", "Maya", "Miao", "Minankabaw", "Mohawk", "Mongol", "Mordvin", "Nahuatl", "Nenets", "Nivkh", "Nogay", "Norwegian", "NorwegianBokmal", "NorwegianNynorsk", "Nyanja", "Occidental", "Ojibway", "OldEnglish", "OldFrench", "OldGerman", "OldItalian", "OldSlavonic", "OldSpanish", "Ossetic", "Papiamento", "PidginEnglish", "Polish", "PortugueseBrazilian", "PortugueseStandard", "Provencal", "Quechua", "RhaetoRomanic", "Romanian", "RomanianMoldavia", "Romany", "Ruanda", "Rundi", "RussianOldSpelling", "Russian", "Samoan", "Selkup", "SerbianCyrillic", "SerbianLatin", "Shona", "Sioux", "Slovak", "Slovenian", "Somali", "Sorbian", "Sotho", "Spanish", "Sunda", "Swahili", "Swazi", "Swedish", "Tabassaran", "Tagalog", "Tahitian", "Tajik", "Tatar", "Thai", "Tinpo", "Tongan", "Tswana", "Tun", "Turkish", "Turkmen", "Tuvin", "Udmurt", "UighurCyrillic", "UighurLatin", "Ukrainian", "UzbekCyrillic", "UzbekLatin", "Vietnamese", "Visayan", "Welsh", "Wolof", "Xhosa", "Yakut", "Yiddish", "Zapotec", "Zulu"}
                        Dim result As New List(Of String)
                        ' Each comma-separated entry is trimmed and kept only if it is in the
                        ' accepted list. For example, "German, French,Foo" becomes
                        ' "German,French". If no entry survives, the value falls back to
                        ' "English", so the server query never gets an empty language.
                        Dim ls As String() = langs.Split(",")
                        For Each l As String In ls
                            l = l.Trim()
                            If Utils.InArray(l, availableLanguages) Then
                                result.Add(l)
                            End If
                        Next

                        If result.Count = 0 Then
                            result.Add("English")
                        End If

                        Return String.Join(",", result.ToArray())
                    Else
                        ' This service takes one language, so only the first comma-separated entry
                        ' is looked up, and it is not trimmed. For example, "German,French" gives
                        ' "ger", while "German ,French" looks up "German " and falls through to
                        ' "eng".
                        Dim langMap As New Dictionary(Of String, String) From {
                        {"Arabic", "ara"},
                        {"Bulgarian", "bul"},
                        {"ChinesePRC", "chs"},
                        {"ChineseTaiwan", "cht"},
                        {"Croatian", "hrv"},
                        {"Czech", "cze"},
                        {"Danish", "dan"},
                        {"Dutch", "dut"},
                        {"English", "eng"},
                        {"Finnish", "fin"},
                        {"French", "fre"},
                        {"German", "ger"},
                        {"Greek", "gre"},
                        {"Hungarian", "hun"},
                        {"Korean", "kor"},
                        {"Italian", "ita"},
                        {"Japanese", "jpn"},
                        {"Norwegian", "nor"},
                        {"Polish", "pol"},
                        {"PortugueseBrazilian", "por"},
                        {"Russian", "rus"},
                        {"Slovenian", "slv"},
                        {"Spanish", "spa"},
                        {"Swedish", "swe"},
                        {"Turkish", "tur"}
                    }
                        Dim ls As String() = langs.Split(",")
                        ' A lookup that throws is swallowed, and the code falls through to the
                        ' "eng" default below.
                        Try
                            Dim l As String = ls(0)
                            If langMap.ContainsKey(l) Then
                                Return langMap(l)
                            End If
                        Catch ex As Exception

                        End Try

                        Return "eng"
                    End If
                End Get
            End Property
        End Class

        Public Enum enumProcessor
            OCRSPACE
            OCRSDK_ABBYY
        End Enum


        ''' <summary>
        ''' Each step contributes one third of the overall progress figure that CallbackProgress
        ''' reports.
        ''' </summary>
        Private Enum Steps
            Uploading
            Processing
            Downloading
        End Enum

        ''' <summary>
        ''' Carries a parsed server task (id, status, result URL) on the OCRSDK_ABBYY path, or the
        ''' raw upload completion on the OCRSPACE path. A non-null Error is what callers test to
        ''' detect failure.
        ''' </summary>
        Private Class TaskStatus
            Public Property TaskID As String = String.Empty
            Public Property ResultUrl As String = String.Empty
            Public Property Status As enumTaskStatus = enumTaskStatus.Unknown
            Public Property [Error] As Exception = Nothing
            Public Property Description As String = String.Empty
            Public Property HttpResult As EasyHttp.CompletedEventArgs = Nothing
        End Class

        Public Enum enumTaskStatus
            Unknown
            Submitted
            Queued
            InProgress
            Completed
            ProcessingFailed
            Deleted
            NotEnoughCredits
            [Error]
        End Enum

        Private m_options As Options = Nothing
        ''' <summary>
        ''' Every OCRSDK_ABBYY endpoint (processImage, getTaskStatus) is appended to this base URL,
        ''' which comes from configuration with a built-in default.
        ''' </summary>
        Private m_serverUrl As String = Config.GetSetting("OcrSdkServerUrl", "https://cloud.ocrsdk.com")
        Private m_progressChangedDelegate As ProgressChangedDelegate = Nothing

        Private Shared m_instance As Object = Nothing
        Public Shared ReadOnly Property Instance As OCR
            Get
                ' Created lazily on the first read. Later reads return the same object.
                If m_instance Is Nothing Then
                    m_instance = New OCR()
                End If
                Return m_instance
            End Get
        End Property

        Private Function GetHttpAuthorizationHeader() As EasyHttp.HttpHeaders
            Dim username As String = "YOUR_OCRSDK_APP_ID"
            Dim password As String = "YOUR_OCRSDK_PASSWORD"

            ' Standard HTTP Basic authentication: "id:password" is encoded as ISO-8859-1 bytes,
            ' Base64-encoded and prefixed with "Basic ". A new header collection is built on each
            ' call.
            Dim encoding As Text.Encoding = Text.Encoding.GetEncoding("iso-8859-1")
            Dim origin As String = String.Format("{0}:{1}", username, password)
            Dim encodingStr As String = System.Convert.ToBase64String(encoding.GetBytes(origin))
            Dim header As New EasyHttp.HttpHeaders()
            header.Add("Authorization", "Basic " + encodingStr)

            Return header
        End Function

        Private Function GetTaskStatus(taskID As String) As TaskStatus
            ' A blocking GET. The XML body goes through ParseTaskResponse, which only parses while
            ' m_options selects OCRSDK_ABBYY, so this is meaningful only during an OCRSDK_ABBYY
            ' Convert.
            Dim url As String = String.Format("{0}/getTaskStatus?taskId={1}", m_serverUrl, taskID)
            Dim header As EasyHttp.HttpHeaders = GetHttpAuthorizationHeader()
            Dim result As EasyHttp.HttpResult = EasyHttp.Get(url, header)
            Return ParseTaskResponse(result.Html)
        End Function


        Private Function ParseTaskResponse(xml As String) As TaskStatus
            ' On the OCRSPACE path this returns an empty status (Unknown, no error). Any XML or
            ' lookup failure is stored in Error instead of being thrown, so callers see failure
            ' only through that property.
            Dim result As New TaskStatus()
            If m_options.Processor = enumProcessor.OCRSDK_ABBYY Then
                Try
                    Dim doc As New XmlDocument()
                    ' Clearing the resolver stops LoadXml from fetching external DTDs or entities
                    ' named in the server's reply.
                    doc.XmlResolver = Nothing
                    doc.LoadXml(xml)

                    ' The server answers either with a task element under /response or with an
                    ' /error root holding a message child. The error form returns at once with
                    ' status Error and that message.
                    Dim task As XmlNode = doc.SelectSingleNode("/response/task")
                    If task Is Nothing Then
                        task = doc.SelectSingleNode("/error")
                        If task IsNot Nothing Then
                            result.Error = New Exception(Utils.GetXMLNodeInnerText(task, "message", ""))
                            result.Status = enumTaskStatus.[Error]
                            Return result
                        End If
                    End If

                    result.TaskID = Utils.GetXMLNodeAttributeValue(task, "id", "")

                    ' The server's error text is stored first, so the failure statuses below add
                    ' their generic message only when the server gave none.
                    Dim errstr As String = Utils.GetXMLNodeAttributeValue(task, "error", "")
                    If Not String.IsNullOrEmpty(errstr) Then
                        result.Error = New Exception(errstr)
                    End If

                    result.Description = Utils.GetXMLNodeAttributeValue(task, "description", "")
                    ' LoadXml already decodes one level of escaping in attribute values. This
                    ' turns any remaining literal "&amp;" into "&" so the query string of the
                    ' download URL stays intact.
                    result.ResultUrl = Utils.GetXMLNodeAttributeValue(task, "resultUrl", "").Replace("&amp;", "&")

                    ' Lowercasing lets "InProgress" match "inprogress". A missing or unrecognised
                    ' status becomes Unknown, which the polling loop in Convert treats as still
                    ' waiting.
                    Dim t As String = Utils.GetXMLNodeAttributeValue(task, "status", "").ToLower()
                    Select Case t
                        Case "submitted"
                            result.Status = enumTaskStatus.Submitted
                        Case "queued"
                            result.Status = enumTaskStatus.Queued
                        Case "inprogress"
                            result.Status = enumTaskStatus.InProgress
                        Case "completed"
                            result.Status = enumTaskStatus.Completed
                        Case "processingfailed"
                            result.Status = enumTaskStatus.ProcessingFailed
                            If result.Error Is Nothing Then
                                result.Error = New Exception("ProcessingFailed")
                            End If
                        Case "deleted"
                            result.Status = enumTaskStatus.Deleted
                            If result.Error Is Nothing Then
                                result.Error = New Exception("Deleted")
                            End If
                        Case "notenoughcredits"
                            result.Status = enumTaskStatus.NotEnoughCredits
                            If result.Error Is Nothing Then
                                result.Error = New Exception("NotEnoughCredits")
                            End If
                        Case Else
                            result.Status = enumTaskStatus.Unknown
                    End Select
                Catch ex As Exception
                    result.Error = ex
                End Try
            End If

            Return result
        End Function

        ''' <summary>
        ''' Each field holds the latest percentage reported for its step.
        ''' </summary>
        Private progress_uploading As Integer = 0
        Private progress_processing As Integer = 0
        Private progress_downloading As Integer = 0


        Private Sub CallbackProgress(currentStep As Steps, value As Integer)
            Select Case currentStep
                Case Steps.Uploading
                    progress_uploading = value
                Case Steps.Processing
                    progress_processing = value
                Case Steps.Downloading
                    progress_downloading = value
            End Select

            ' Overall progress is the integer average of the three steps. For example, upload 100,
            ' processing 30 and download 0 give 130 / 3 = 43.33, which CInt rounds to 43, reported
            ' out of 100.
            CallbackProgressDelegate(m_progressChangedDelegate, CInt((progress_uploading + progress_processing + progress_downloading) / 3), 100)
        End Sub

        Private Function DownloadFile(url As String, outputFile As String) As EasyHttp.CompletedEventArgs
            ' Turns the asynchronous download into a blocking call. The completion handler stores
            ' its arguments and then signals the countdown, so Wait returns only after result has
            ' been assigned.
            Dim downloadCompleteSignal As New CountdownEvent(1)
            Dim result As EasyHttp.CompletedEventArgs = Nothing
            Dim http As New EasyHttp()
            http.DownloadFileAsync(url, Sub(sender, e) CallbackProgress(Steps.Downloading, e.ProgressPercentage), Sub(sender, e)
                                                                                                                      result = e
                                                                                                                      downloadCompleteSignal.Signal()
                                                                                                                  End Sub, True, outputFile, False, Nothing)
            downloadCompleteSignal.Wait()
            Return result
        End Function
        Private Function UploadFile(url As String, header As EasyHttp.HttpHeaders, file As String, Optional uploadKey As String = "upload", Optional postData As Specialized.NameValueCollection = Nothing) As TaskStatus
            ' Uses the same blocking pattern as DownloadFile. Because status is a captured local,
            ' replacing it inside the completion handler is what the Return after Wait sees.
            Dim status As New TaskStatus()
            Dim uploadCompleteSignal As New CountdownEvent(1)
            Dim http As New EasyHttp()
            http.UploadFileAsync(url, postData, uploadKey, file, header,
                               Sub(sender, e) CallbackProgress(Steps.Uploading, e.ProgressPercentage),
                               Sub(sender, e)
                                   ' A transport error wins. Otherwise OCRSPACE keeps the raw
                                   ' completion for Convert to read as JSON, while OCRSDK_ABBYY
                                   ' parses the XML reply to obtain the task id.
                                   If e.[Error] IsNot Nothing Then
                                       status.Error = e.[Error]
                                   Else
                                       If m_options.Processor = enumProcessor.OCRSPACE Then
                                           status.HttpResult = e
                                       Else
                                           status = ParseTaskResponse(e.Response)
                                       End If
                                   End If
                                   uploadCompleteSignal.Signal()
                               End Sub)

            uploadCompleteSignal.Wait()
            Return status
        End Function

        Public Function Convert(options As Options, onProgressChangedDelegate As ProgressChangedDelegate, Optional onDebugDelegate As DebugDelegate = Nothing, Optional onTrackDelegate As BaseProcessor.TrackDelegate = Nothing) As ProcessResult
            ' These fields must be set before UploadFile and GetTaskStatus run, because those
            ' methods read m_options and the progress delegate.
            m_options = options
            m_debugDelegate = onDebugDelegate
            Dim result As New ProcessResult()
            m_progressChangedDelegate = onProgressChangedDelegate
            ' The output path is resolved once, so the upload branch, the download, the text write
            ' and the final existence check all use the same file.
            options.OutputFile = options.GetOutputFile()

            ' The export format and languages are inserted as they stand, since both come only
            ' from fixed lists. The password is free text, so it is URL-escaped.
            If options.Processor = enumProcessor.OCRSDK_ABBYY Then
                '上传文件
                Dim uploadUrl As String = String.Format("{0}/processImage?exportFormat={1}&language={2}&pdfPassword={3}", m_serverUrl, options.OutputFormat, options.Languages, Uri.EscapeDataString(options.InputPassword))
                Dim header As EasyHttp.HttpHeaders = GetHttpAuthorizationHeader()
                Dim uploadResult As TaskStatus = UploadFile(uploadUrl, header, options.InputFile, "upload", Nothing)

                ' If the upload failed, polling is skipped. If there is no error but also no task
                ' id, nothing further happens, and the missing output file makes the result
                ' Failed.
                If uploadResult.Error IsNot Nothing Then
                    result.Exception = uploadResult.Error
                ElseIf Not String.IsNullOrEmpty(uploadResult.TaskID) Then
                    Dim fileUrl As String = String.Empty
                    ' Processing progress jumps to 30 before polling starts and to 100 after the
                    ' loop, whatever the outcome.
                    CallbackProgress(Steps.Processing, 30)
                    ' Up to 29 polls, each preceded by a 3-second sleep, so about 87 seconds of
                    ' waiting plus request time. Statuses other than Completed, ProcessingFailed
                    ' and Error keep the loop going. If the loop runs out, fileUrl stays empty,
                    ' nothing is downloaded, and the result ends Failed with no exception set.
                    For i As Integer = 1 To 30 - 1
                        System.Threading.Thread.Sleep(3000)
                        Dim rt As TaskStatus = GetTaskStatus(uploadResult.TaskID)
                        If rt.Status = enumTaskStatus.Completed Then
                            If Not String.IsNullOrEmpty(rt.ResultUrl) Then
                                fileUrl = rt.ResultUrl
                                Exit For
                            Else
                                ' A finished task without a download location counts as an error,
                                ' because there is nothing to fetch.
                                result.Exception = New Exception("Invalid file url")
                                Exit For
                            End If
                        ElseIf rt.Status = enumTaskStatus.ProcessingFailed OrElse rt.Status = enumTaskStatus.[Error] Then
                            Dim ex As Exception = rt.[Error]
                            If ex Is Nothing Then
                                ex = New Exception("Processing Failed")
                            End If
                            result.Exception = ex
                            Exit For
                        End If
                    Next

                    CallbackProgress(Steps.Processing, 100)
                    If Not String.IsNullOrEmpty(fileUrl) Then
                        '下载文件
                        Dim rt As EasyHttp.CompletedEventArgs = DownloadFile(fileUrl, options.OutputFile)
                        ' The download error is recorded, but the final state below still depends
                        ' only on whether the output file exists.
                        If rt.[Error] IsNot Nothing Then
                            result.Exception = rt.[Error]
                        End If
                    End If
                End If

            Else
                'ocr space
                Dim uploadUrl As String = Config.GetSetting("OcrSpaceUrl", "https://apipro3.ocr.space/parse/image")
                ' This service authenticates with an apikey header instead of Basic
                ' authentication. The file is sent under the form key "file", not "upload".
                Dim header As New EasyHttp.HttpHeaders()
                header.Add("apikey", "YOUR_OCRSPACE_API_KEY")
                Dim postData As New Specialized.NameValueCollection()
                ' The language is the single three-letter code from Languages. isOverlayRequired
                ' is false, so only plain text is requested.
                postData.Add("language", options.Languages)
                postData.Add("isOverlayRequired", "false")


                DD("Post Data:")
                DD(Utils.SerializeObjectToJsonString(postData))

                ' Collects the recognised text of every parsed result before it is written to the
                ' output file.
                Dim sb As New Text.StringBuilder()
                Dim uploadResult As TaskStatus = UploadFile(uploadUrl, header, options.InputFile, "file", postData)
                DD("Upload Result:")
                DD(uploadResult)

                If uploadResult.Error IsNot Nothing Then
                    result.Exception = uploadResult.Error
                ElseIf uploadResult.HttpResult IsNot Nothing Then
                    ' ParsedResults is an array with one entry per parsed page or image. Each
                    ' ParsedText is appended with a line break, so two pages "a" and "b" produce
                    ' "a", newline, "b", newline. A missing ParsedText adds an empty line.
                    Dim reply As JObject = Utils.ParseJson(uploadResult.HttpResult.Response)
                    Dim json As Object = Utils.GetJsonValueFromKey(reply, "ParsedResults")
                    If TypeOf (json) Is Newtonsoft.Json.Linq.JArray Then
                        For Each item In json
                            Dim t As Object = Utils.GetJsonValueFromKey(CType(item, Newtonsoft.Json.Linq.JObject), "ParsedText", "")
                            sb.AppendLine(t)
                        Next
                    Else
                        ' An error reply has no ParsedResults; its ErrorMessage is a list of texts.
                        Dim message As Object = Utils.GetJsonValueFromKey(reply, "ErrorMessage")
                        ' If ErrorMessage is an array, its texts are joined with spaces, so ["Bad
                        ' file","Timeout"] becomes "Bad file Timeout". Otherwise its string value
                        ' is used, or the raw response body when that value is null.
                        result.Exception = New Exception(If(TypeOf message Is JArray, String.Join(" ", CType(message, JArray).Values(Of String)()), If(CStr(message), uploadResult.HttpResult.Response)))
                    End If
                End If

                ' If the upload or the service failed, no file is written, so the existence
                ' check below reports Failed.
                If result.Exception Is Nothing Then Utils.WriteFile(options.OutputFile, sb.ToString())
            End If

            result.InputOptions = options

            ' Success depends only on the output file existing. An exception recorded earlier does
            ' not by itself set Failed, and a missing file sets Failed even when no exception was
            ' recorded.
            If File.Exists(options.OutputFile) Then
                Dim meta As New FileMetaInfo()
                ' A recognised file type gets its full metadata from FileInfo.GetInfo. Any other
                ' file is reported with a page count of 1.
                If FileInfo.GetFileType(options.OutputFile) <> EnumFileType.Unknown Then
                    meta.FileName = options.OutputFile
                    meta.Info = FileInfo.GetInfo(options.OutputFile, "")
                    result.OutputFiles.Add(meta)
                Else
                    meta.FileName = options.OutputFile
                    meta.Info = New FileInfo() With {
                    .PageCount = 1
                }
                    result.OutputFiles.Add(meta)
                End If
                result.State = EnumState.Success
            Else
                result.State = EnumState.Failed
            End If
            result.EndTime = Now

            result.InputOptions = options
            Return result
        End Function

    End Class
End Namespace
