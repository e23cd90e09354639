Imports System.Threading
Imports Zenvitor.CommUtilities
Imports Newtonsoft.Json.Linq
Imports Ionic.Zip

Namespace Processors
Public Class CloudPDFConvert
    Inherits BaseProcessor

    ''' <summary>
    ''' Read once per process from the setting "CloudApiBaseUrl", with a built-in fallback. Every
    ''' request path below is appended directly to it, so it should not end with a slash.
    ''' </summary>
    Private Shared ReadOnly API_BASE_URL As String = Zenvitor.CommUtilities.Config.GetSetting("CloudApiBaseUrl", "http://api.pdfservice.example/api")

    ''' <summary>
    ''' Carries the client identity that SetClientInfo turns into request headers. IdToken is either
    ''' an identity token to exchange for an API token, or, when isApiToken is set, the API token
    ''' itself.
    ''' </summary>
    Public Structure ClientInfo
        Public Property brand As String
        Public Property appName As String
        Public Property appLangCode As String
        Public Property appVersion As String
        Public Property osGuid As String
        Public Property idToken As String
        Public Property isActivated As Boolean
        Public Property isApiToken As Boolean
    End Structure
    Public Delegate Function GetClientInfoDelegate(specialID As Boolean) As ClientInfo
    ''' <summary>
    ''' Shared hook that must be assigned before Instance or GetInstance is used, because every
    ''' instance is built from the ClientInfo it returns.
    ''' </summary>
    Public Shared GetClientInfo As GetClientInfoDelegate = Nothing

    ''' <summary>
    ''' Wraps the options of the conversion that would otherwise run locally (InnerOptions). It adds
    ''' the request body for the cloud task and merges the logging counters of both option sets.
    ''' </summary>
    Public Class Options
        Inherits BaseOptions

        Public Property InnerOptions As BaseOptions

        Public Overrides ReadOnly Property OutputFileExtension As String
            Get
                ' If with two arguments coalesces, so the base extension is used when InnerOptions
                ' is Nothing or its extension is Nothing.
                Return If(InnerOptions?.OutputFileExtension, MyBase.OutputFileExtension)
            End Get
        End Property

        Public Overrides ReadOnly Property LogsData As String
            Get
                ' Inner counters are copied first and the outer ones second, so on a duplicate key
                ' the outer options' value wins.
                Dim dict As New Dictionary(Of Object, Object)

                If InnerOptions IsNot Nothing Then
                    For Each kv As KeyValuePair(Of String, Long) In InnerOptions.m_logs_data
                        dict(kv.Key) = kv.Value
                    Next
                End If

                For Each kv As KeyValuePair(Of String, Long) In m_logs_data
                    dict(kv.Key) = kv.Value
                Next

                Return Utils.SerializeDictionaryToJsonString(dict)
            End Get
        End Property

        ''' <summary>
        ''' Builds the body for POST /tasks from the upload responses that Convert collected per
        ''' file name. Each file's task id is read from "data.id" in the stored upload response.
        ''' </summary>
        Public Function PostData(responses As Dictionary(Of String, Tuple(Of Integer, String))) As Dictionary(Of Object, Object)
            Try
                ' A missing dictionary key or an unparsable response throws here. The catch then
                ' returns an empty dictionary, which CreateTask treats as "no task", so
                ' OnUploadCompleted reports Failed.
                Dim input_files = InputFiles.Select(Function(f) New With {
                    .id = Utils.GetJsonValueFromKey(Utils.ParseJson(responses(f.FileName).Item2), "data", "id"),
                    .password = f.Password,
                    .filename = IO.Path.GetFileName(f.FileName),
                    .name = IO.Path.GetFileName(f.FileName)}).ToArray()
                ' "autostart" = 1 is sent with every task, and the service type comes from the
                ' wrapped action. InnerOptions must be set, or the Args access throws and the
                ' empty dictionary is returned.
                Return New Dictionary(Of Object, Object) From {{"autostart", 1},
                    {"service_type", Actions.GetActionName(ActionType)},
                    {"files", input_files},
                    {"args", InnerOptions.Args}}
            Catch ex As Exception
                Return New Dictionary(Of Object, Object)
            End Try
        End Function
    End Class
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Headers sent with every API call. SetClientInfo fills them, and CreateSession may add
    ''' Authorization to them later.
    ''' </summary>
    Private m_http_headers As New Zenvitor.CommUtilities.EasyHttp.HttpHeaders
    ''' <summary>
    ''' Starts as the identity token from ClientInfo. CreateSession replaces it with the API token
    ''' that the server returns.
    ''' </summary>
    Private m_api_token As String = String.Empty
    Private m_is_activated As Boolean = False
    Private m_progressChangedDelegate As ProgressChangedDelegate = Nothing

    ''' <summary>
    ''' Serializes GetInstance so that client-info lookup and header setup for concurrent callers do
    ''' not interleave.
    ''' </summary>
    Private Shared cloudLockObject As New Object()
    ''' <summary>
    ''' Each read creates a new instance with specialID False. It is not a cached singleton.
    ''' </summary>
    Public Shared ReadOnly Property Instance As CloudPDFConvert
        Get
            Return CloudPDFConvert.GetInstance()
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh, fully configured processor for each call. SpecialID is only passed through
    ''' to the GetClientInfo hook.
    ''' </summary>
    Public Shared Function GetInstance(Optional specialID As Boolean = False) As CloudPDFConvert
        SyncLock cloudLockObject
            Dim clientInfo As ClientInfo = GetClientInfo(specialID)
            Dim ins As New CloudPDFConvert()
            ins.SetClientInfo(clientInfo.brand, clientInfo.appName, clientInfo.appLangCode, clientInfo.appVersion, clientInfo.osGuid, clientInfo.idToken, clientInfo.isActivated, clientInfo.isApiToken)
            Return ins
        End SyncLock
    End Function

    Private Sub SetClientInfo(brand As String, appName As String, appLangCode As String, appVersion As String, osGuid As String, Optional idToken As String = "", Optional isActivated As Boolean = False, Optional isApiToken As Boolean = False)
        Try
            ' Existing extra headers are cleared first, so calling this again replaces the
            ' identity rather than adding duplicate headers. The ?. skips the clear when the
            ' collection is Nothing.
            Me.m_http_headers.AdditioanHeaders?.Clear()
            Me.m_http_headers.Add("Brand", brand)
            Me.m_http_headers.Add("App", appName)
            Me.m_http_headers.Add("App-Version", appVersion)
            Me.m_http_headers.Add("Cli-Os", My.Computer.Info.OSPlatform)
            Me.m_http_headers.Add("Cli-Os-Version", My.Computer.Info.OSVersion)
            Me.m_http_headers.Add("Cli-Id", osGuid)

            Dim http_accept_language As String = Utils.GetHttpAcceptLanguage(True)
            ' A Chinese UI language forces a fixed Chinese-first Accept-Language value instead of
            ' the system-derived one.
            If Lang.IsCurrentLanguageChinese(appLangCode, False) Then
                http_accept_language = "zh-CN,zh;q=0.9,en-US;q=0.8,en;q=0.7"
            End If
            Me.m_http_headers.Add("Accept-Language", http_accept_language)

            Me.m_api_token = idToken
            Me.m_is_activated = isActivated

            ' Authorization is set here only when the token is already an API token. Otherwise
            ' CreateSession adds it after exchanging the identity token. Any exception in this
            ' method is swallowed, which can leave the headers partly filled.
            If isApiToken AndAlso Not String.IsNullOrEmpty(Me.m_api_token) Then
                Me.m_http_headers.Add("Authorization", $"Bearer {Me.m_api_token}")
                Me.m_http_headers.Add("IsClientVip", If(Me.m_is_activated, 1, 0))
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Function HttpGet(urlPart As String) As Zenvitor.CommUtilities.EasyHttp.HttpResult
        ' Adds "from=client" with "&" or "?" depending on whether the path already has a query
        ' string. For example, "/tasks/7?_t=1" becomes "/tasks/7?_t=1&from=client".
        Return Zenvitor.CommUtilities.EasyHttp.Get($"{API_BASE_URL}{urlPart}{If(urlPart.Contains("?"), "&", "?")}from=client", Me.m_http_headers)
    End Function
    Private Function HttpPost(urlPart As String, postData As Dictionary(Of Object, Object)) As Zenvitor.CommUtilities.EasyHttp.HttpResult
        ' Unlike HttpGet, this always appends "?from=client", so urlPart must not carry its own
        ' query string.
        Dim url = $"{API_BASE_URL}{urlPart}?from=client"
        Dim json_data As String = Utils.SerializeDictionaryToJsonString(postData)
        DD($"HttpPost: {json_data}")

        Return Zenvitor.CommUtilities.EasyHttp.Post(url, json_data, Me.m_http_headers, "application/json")
    End Function

    ''' <summary>
    ''' Returns True without a request when an Authorization header already exists. Otherwise it
    ''' posts the identity token to /sessions and adopts "data.user.api_token" from the reply.
    ''' </summary>
    Private Function CreateSession() As Boolean
        If Me.m_http_headers?.AdditioanHeaders?("Authorization") IsNot Nothing Then
            Return True
        End If

        Dim create_session_data As New Dictionary(Of Object, Object) From {
            {"identity_token", Me.m_api_token}}

        Dim jsonObj As JObject = Utils.ParseJson(HttpPost("/sessions", create_session_data).Html)

        Me.m_api_token = Utils.GetJsonValueFromKey(jsonObj, "data", "user", "api_token")
        ' An empty or missing api_token leaves the headers unchanged and returns False, and
        ' Convert then fails the whole run.
        If Not String.IsNullOrEmpty(Me.m_api_token) Then
            Me.m_http_headers.Add("Authorization", $"Bearer {Me.m_api_token}")
            Me.m_http_headers.Add("IsClientVip", If(Me.m_is_activated, 1, 0))
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' An empty body, which is what PostData returns on error, skips the request and yields
    ''' Nothing. Otherwise the result is "data.task_id", and a reply without that key counts as a
    ''' failed task creation.
    ''' </summary>
    Private Function CreateTask(post_data As Dictionary(Of Object, Object)) As String
        If post_data.Count = 0 Then
            Return Nothing
        End If

        Dim result As Zenvitor.CommUtilities.EasyHttp.HttpResult = HttpPost("/tasks", post_data)

        DD($"CreateTask: {result.StatusCode}{Environment.NewLine}{result.Html}{Environment.NewLine}{result.Exception}")

        Return Utils.GetJsonValueFromKey(Utils.ParseJson(result.Html), "data", "task_id")
    End Function
    ''' <summary>
    ''' Asks the server for upload credentials for one file by its base name. The parsed reply is
    ''' returned only when it contains "data.access_id", and Nothing otherwise; Convert treats
    ''' Nothing as failure.
    ''' </summary>
    Private Function GetAuthentication(inputFile As String)
        Dim auth_data As New Dictionary(Of Object, Object)
        auth_data.Add("files", New String() {IO.Path.GetFileName(inputFile)})
        Dim jsonObj = Utils.ParseJson(HttpPost("/authentications", auth_data).Html)

        If Not String.IsNullOrEmpty(Utils.GetJsonValueFromKey(jsonObj, "data", "access_id")) Then
            Return jsonObj
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Copies the storage credentials, bucket and callback settings from the authentication reply
    ''' into the helper configuration, then starts the upload.
    ''' </summary>
    Private Sub UploadFile(inputFile As String, authObj As JObject, progressChangedDelegate As Action(Of AliyunOssHelper, AliyunOssHelper.UploadProgressChangedEventArgs), completedDelegate As Action(Of AliyunOssHelper, AliyunOssHelper.UploadCompletedEventArgs))

        Dim config As New AliyunOssHelper.Config()
        config.Endpoint = Utils.GetJsonValueFromKey(authObj, "data", "endpoint")
        config.AccessKeyId = Utils.GetJsonValueFromKey(authObj, "data", "access_id")
        config.AccessKeySecret = Utils.GetJsonValueFromKey(authObj, "data", "access_secret")
        config.SecurityToken = Utils.GetJsonValueFromKey(authObj, "data", "security_token")
        config.CallbackBody = Utils.GetJsonValueFromKey(authObj, "data", "callback_url", "callbackBody")
        config.CallbackUrl = Utils.GetJsonValueFromKey(authObj, "data", "callback_url", "callbackUrl")
        config.BucketName = Utils.GetJsonValueFromKey(authObj, "data", "bucket")
        ' The target object name is looked up under "data.objects" by the same base file name that
        ' GetAuthentication sent.
        config.ObjectName = Utils.GetJsonValueFromKey(authObj, "data", "objects", IO.Path.GetFileName(inputFile))

        Dim OssHelper As New AliyunOssHelper(config)

        ' Convert relies on completedDelegate being invoked once per upload, because that call
        ' signals its countdown.
        OssHelper.StartUpload(inputFile, progressChangedDelegate, completedDelegate)
    End Sub

    Private Enum TaskStatus
        Converting
        Completed
        Failed
    End Enum
    Private Class TaskResult
        ''' <summary>
        ''' Failed is only the default. QueryTask sets Converting before its first poll.
        ''' </summary>
        Public Property Status As TaskStatus = TaskStatus.Failed
        Public Property Progress As Integer = 0
        Public Property DownloadUrl As String = String.Empty
    End Class
    ''' <summary>
    ''' Polls the task every 3 seconds until the status leaves Converting. The callback runs after
    ''' every poll, including the final Completed or Failed one, on the calling thread.
    ''' </summary>
    Private Sub QueryTask(taskId As String, callback As Action(Of TaskResult))
        Dim result As New TaskResult()
        result.Status = TaskStatus.Converting
        ' An empty task id skips polling and reports a single Failed result.
        If Not String.IsNullOrEmpty(taskId) Then
            While result.Status = TaskStatus.Converting
                Thread.Sleep(3000)

                ' The timestamp gives each poll a distinct URL. Because the path now contains "?",
                ' HttpGet joins "from=client" with "&".
                Dim response As Zenvitor.CommUtilities.EasyHttp.HttpResult = Me.HttpGet($"/tasks/{taskId}?_t={Utils.GetTimestamp()}")
                Logger.Log.i($"Cloud task: QueryTask: {response}")

                Dim jsonObj As JObject = Utils.ParseJson(response.Html)
                Dim CloudStatus = Utils.GetJsonValueFromKey(jsonObj, "data", "status")
                ' Status "0" or "1" means still running. "2" means done and carries the download
                ' URL in "data.target_file.url". Any other value, including a missing one, is
                ' treated as failure.
                If CloudStatus = "0" OrElse CloudStatus = "1" Then
                    result.Status = TaskStatus.Converting
                    ' When progress is missing or not an integer, TryParse sets Progress to 0 for
                    ' that poll.
                    Integer.TryParse(Utils.GetJsonValueFromKey(jsonObj, "data", "progress"), result.Progress)
                ElseIf CloudStatus = "2" Then
                    result.Status = TaskStatus.Completed
                    result.Progress = 100
                    result.DownloadUrl = Utils.GetJsonValueFromKey(jsonObj, "data", "target_file", "url")
                Else
                    result.Status = TaskStatus.Failed
                End If

                callback(result)
            End While
        Else
            DD($"QueryTask: taskId Empty")
            result.Status = TaskStatus.Failed
            callback(result)
        End If
    End Sub

    Private Enum Steps
        CreateSession
        GetAuthentication
        Uploading
        Converting
        Downloading
        Finish
    End Enum
    ''' <summary>
    ''' Maps a 0–100 value within one step onto a slice of the overall 0–100 bar: session 0–4,
    ''' upload 5–19, conversion 20–79, download 80–94, finish 95–100. For example, Converting at 40
    ''' gives Round(23.6) + 20 = 44.
    ''' </summary>
    Private Sub CallbackProgress(currentStep As Steps, Optional value As Integer = 100)
        Dim v As Integer = 0
        Select Case currentStep
            Case Steps.CreateSession
                v = Math.Round(value * 0.04) + 0
            Case Steps.GetAuthentication
                ' The authentication step reports no progress of its own.
                Return
            Case Steps.Uploading
                v = Math.Round(value * 0.14) + 5
            Case Steps.Converting
                v = Math.Round(value * 0.59) + 20
            Case Steps.Downloading
                v = Math.Round(value * 0.14) + 80
            Case Steps.Finish
                v = Math.Round(value * 0.05) + 95
        End Select

        CallbackProgressDelegate(m_progressChangedDelegate, v, 100)
    End Sub

    ''' <summary>
    ''' Runs the whole cloud conversion synchronously. It creates a session, then authenticates and
    ''' uploads each input file. It waits for all uploads, then creates and polls the task,
    ''' downloads the result and unpacks it. Failures are recorded in the returned ProcessResult
    ''' instead of being thrown.
    ''' </summary>
    Public Function Convert(options As Options, onProgressChangedDelegate As ProgressChangedDelegate, Optional onDebugDelegate As DebugDelegate = Nothing, Optional onTrackDelegate As TrackDelegate = Nothing) As ProcessResult
        m_debugDelegate = onDebugDelegate
        m_trackDelegate = onTrackDelegate

        DD("Use cloud convert")

        Logger.Log.i("Cloud task: begin: " & options.ActionType & " : " & IO.Path.GetFileName(options.InputFile))
        options.AppendLogsData("client_cloud_begin_5")

        Dim processResult As New ProcessResult()
        processResult.State = EnumState.Checking
        processResult.ConvertPriority = enumConvertPriority.Quality

        Try
            m_progressChangedDelegate = onProgressChangedDelegate
            ' The inner options decide the output path when they exist, so the cloud result lands
            ' where a local conversion would have written it.
            options.OutputFile = If(options.InnerOptions?.GetOutputFile(), options.GetOutputFile())

            DD($"UID: {m_is_activated} :: {m_api_token}")
            DD($"Inputs: {options.InputFile} :: {options.OutputDir} :: {options.OutputFileExtension}")
            DD($"OutputFile: {options.OutputFile}")

            ' A value of 1 maps to Round(0.04) = 0, so this call reports 0%. The call after a
            ' successful session reports 4%.
            CallbackProgress(Steps.CreateSession, 1)
            If CreateSession() Then
                CallbackProgress(Steps.CreateSession)
                options.AppendLogsData("client_cloud_session_6")

                Dim dictResponse As New Dictionary(Of String, Tuple(Of Integer, String))
                ' One count per input file. Every branch of the loop below must signal exactly
                ' once, or the Wait that follows blocks forever.
                Dim uploadCompleteSignal As New CountdownEvent(options.InputFiles.Length)

                ' Every file is seeded with (0, "") so that the progress average divides over all
                ' files, even those whose upload has not started. Duplicate file names share a
                ' single entry.
                For Each f In options.InputFiles
                    If Not dictResponse.ContainsKey(f.FileName) Then
                        dictResponse.Add(f.FileName, New Tuple(Of Integer, String)(0, ""))
                    End If
                Next

                'GetAuthentication, UploadFile
                For Each f In options.InputFiles
                    ' After a failure, the remaining files are not uploaded, but each one still
                    ' signals so the countdown can reach zero.
                    If processResult.State <> EnumState.Failed Then
                        Dim inputFile = f.FileName
                        Dim authObj = GetAuthentication(inputFile)
                        If Not authObj Is Nothing Then
                            UploadFile(inputFile, authObj, Sub(s, e)
                                                               ' Locked because the progress and completion
                                                               ' callbacks update the same dictionary. For example,
                                                               ' two files at 100% and 40% give 140 / 2 = 70, which
                                                               ' is reported as Round(9.8) + 5 = 15%.
                                                               SyncLock dictResponse
                                                                   dictResponse(inputFile) = Tuple.Create(e.ProgressPercentage, dictResponse(inputFile).Item2)
                                                                   CallbackProgress(Steps.Uploading, dictResponse.Sum(Function(kv) kv.Value.Item1) / options.InputFiles.Length)
                                                               End SyncLock
                                                           End Sub, Sub(s, e)
                                                                        DD($"UploadFile.completedDelegate: {e.Response}")
                                                                        If Not e.Error Is Nothing Then
                                                                            ' A failed upload marks the whole run as failed. The
                                                                            ' stored response stays empty, and later files see
                                                                            ' the Failed state and skip uploading.
                                                                            processResult.State = EnumState.Failed
                                                                            processResult.Exception = e.Error
                                                                        Else
                                                                            SyncLock dictResponse
                                                                                dictResponse(inputFile) = Tuple.Create(dictResponse(inputFile).Item1, e.Response)
                                                                            End SyncLock
                                                                        End If
                                                                        Try
                                                                            ' Tracking failures are swallowed so that they can
                                                                            ' never prevent the signal below.
                                                                            Dim track_kvs = New Dictionary(Of String, String) From {
                                                                                {"id", "upload_oss_status"}, {"action", "文件上传OSS状态"},
                                                                                {"function", Actions.GetActionName(options.ActionType)}, {"status", IIf(e.Error Is Nothing, "true", "false")}}
                                                                            Me.Track(track_kvs)
                                                                        Catch ex As Exception
                                                                        End Try
                                                                        ' Signals on success and on error alike. This call
                                                                        ' is what releases the Wait in Convert.
                                                                        uploadCompleteSignal.Signal()
                                                                    End Sub)
                        Else
                            ' No credentials for this file: fail the run and account for the file
                            ' in the countdown.
                            processResult.State = EnumState.Failed
                            uploadCompleteSignal.Signal()
                        End If
                    Else
                        uploadCompleteSignal.Signal()
                    End If
                Next

                ' Blocks until every input file has signalled, whether by completion, by a failed
                ' authentication or by being skipped.
                uploadCompleteSignal.Wait()

                ' Reports the top of the upload slice (19%) whatever the individual results were.
                CallbackProgress(Steps.Uploading)
                options.AppendLogsData("client_cloud_upload_8")

                If processResult.State <> EnumState.Failed Then
                    ' Task creation and download run only when all uploads went through. The state
                    ' returned by OnUploadCompleted becomes the final state.
                    processResult.State = OnUploadCompleted(options, dictResponse, processResult)
                End If
            Else
                processResult.State = EnumState.Failed
            End If

        Catch ex As Exception
            ' An exception anywhere in the run is stored as the failure cause, and the method
            ' still returns normally.
            processResult.State = EnumState.Failed
            processResult.Exception = ex
            DD("Convert failed" & ex.ToString())
        End Try

        Logger.Log.i("Cloud task: end: " & options.ActionType & " : " & IO.Path.GetFileName(options.InputFile) & " : " & processResult.State)

        Return processResult
    End Function

    ''' <summary>
    ''' Creates the task from the stored upload responses, then polls it. QueryTask only returns
    ''' after the status leaves Converting. The download finishes in callbacks, so a one-count
    ''' countdown holds this method until a terminal state is reached. The result starts as
    ''' Downloading and is overwritten by the callbacks.
    ''' </summary>
    Private Function OnUploadCompleted(options As Options, response As Dictionary(Of String, Tuple(Of Integer, String)), processResult As ProcessResult) As EnumState
        Dim downloadState = EnumState.Downloading

        Dim taskId As String = CreateTask(options.PostData(response))
        If Not String.IsNullOrEmpty(taskId) Then
            Logger.Log.i("Cloud task: CreateTask: " & taskId)
            options.AppendLogsData("client_cloud_createtask_9")

            ' Only the Completed path (after the download callback) and the Failed path signal
            ' this countdown.
            Dim downloadCompleteSignal As New CountdownEvent(1)
            QueryTask(taskId, Sub(result)
                                  Select Case result.Status
                                      Case TaskStatus.Converting
                                          CallbackProgress(Steps.Converting, result.Progress)
                                      Case TaskStatus.Completed
                                          options.AppendLogsData("client_cloud_taskcomplete_110")
                                          CallbackProgress(Steps.Converting)
                                          '下载文件
                                          Dim dl As New Zenvitor.CommUtilities.EasyHttp()
                                          DD($"Download file from '{result.DownloadUrl}' to '{options.OutputFile}'")
                                          ' The download goes to options.OutputFile. The two
                                          ' lambdas report progress within the 80–94% slice and
                                          ' handle completion.
                                          dl.DownloadFileAsync(result.DownloadUrl,
                                                               Sub(s, ee)
                                                                   CallbackProgress(Steps.Downloading, ee.ProgressPercentage)
                                                               End Sub,
                                                               Sub(s, ee)
                                                                   DD($"DownloadFileAsync.CompletedDelegate: {ee.Response}")
                                                                   CallbackProgress(Steps.Downloading)
                                                                   ' A download error fails the run. Success is set
                                                                   ' only when the downloaded file exists, and the
                                                                   ' countdown is signalled in every case.
                                                                   If ee.Error IsNot Nothing Then
                                                                       downloadState = EnumState.Failed
                                                                       processResult.Exception = ee.Error
                                                                   ElseIf IO.File.Exists(ee.FileName) Then
                                                                       options.AppendLogsData("client_cloud_download_115")
                                                                       ' The result is unpacked into a folder beside the
                                                                       ' download, named after the input file. If that
                                                                       ' folder exists, " (1)", " (2)" and so on are tried
                                                                       ' in turn. For example, "report" becomes "report
                                                                       ' (1)".
                                                                       Dim baseName As String = IO.Path.GetFileNameWithoutExtension(options.InputFile)
                                                                       Dim outputDir As String = IO.Path.Combine(IO.Path.GetDirectoryName(ee.FileName), baseName)
                                                                       Dim index As Integer = 1
                                                                       While IO.Directory.Exists(outputDir)
                                                                           outputDir = IO.Path.Combine(IO.Path.GetDirectoryName(ee.FileName), baseName & " (" & index & ")")
                                                                           index += 1
                                                                       End While
                                                                       Try
                                                                           IO.Directory.CreateDirectory(outputDir)
                                                                       Catch ex As Exception
                                                                       End Try
                                                                       Try
                                                                           Using zip As ZipFile = ZipFile.Read(ee.FileName)
                                                                               ' A trailing separator is appended so that a sibling
                                                                               ' folder sharing the prefix, such as "report (1)x",
                                                                               ' cannot pass the check below.
                                                                               Dim outputDirFull As String = IO.Path.GetFullPath(outputDir).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                                                                               For Each entry As ZipEntry In zip
                                                                                   ' Only the text after the last "-" is kept, so
                                                                                   ' "a1-page1.docx" becomes "page1.docx". A name
                                                                                   ' without "-" is kept whole, because LastIndexOf
                                                                                   ' returns -1.
                                                                                   Dim entryName As String = entry.FileName.Substring(entry.FileName.LastIndexOf("-") + 1)
                                                                                   Dim outputFile As String = IO.Path.Combine(outputDir, entryName)
                                                                                   ' Entries whose resolved path falls outside the
                                                                                   ' output folder are skipped and not listed as
                                                                                   ' outputs.
                                                                                   If Not IO.Path.GetFullPath(outputFile).StartsWith(outputDirFull, StringComparison.OrdinalIgnoreCase) Then
                                                                                       Continue For
                                                                                   End If
                                                                                   Using fs As New IO.FileStream(outputFile, IO.FileMode.Create)
                                                                                       entry.Extract(fs)
                                                                                   End Using
                                                                                   processResult.OutputFiles.Add(outputFile)
                                                                               Next
                                                                           End Using
                                                                           options.AppendLogsData("client_cloud_unzip_118")
                                                                           Try
                                                                               ' The archive is deleted only after every entry has
                                                                               ' been extracted.
                                                                               IO.File.Delete(ee.FileName)
                                                                           Catch ex As Exception
                                                                           End Try
                                                                       Catch ex As Exception
                                                                           Try
                                                                               IO.Directory.Delete(outputDir, True)
                                                                           Catch ex2 As Exception
                                                                           End Try
                                                                           processResult.OutputFiles.Clear()
                                                                           processResult.OutputFiles.Add(ee.FileName)
                                                                       End Try
                                                                       downloadState = EnumState.Success
                                                                   End If
                                                                   downloadCompleteSignal.Signal()
                                                               End Sub, False, options.OutputFile, False, Nothing)
                                      Case TaskStatus.Failed
                                          ' A failed task signals immediately, so the Wait below
                                          ' returns without any download.
                                          downloadState = EnumState.Failed
                                          downloadCompleteSignal.Signal()
                                  End Select
                              End Sub)

            downloadCompleteSignal.Wait()
            ' Reports 100%, then posts the merged logging counters to the task's logs endpoint.
            ' This happens only when a task was created.
            CallbackProgress(Steps.Finish)
            options.AppendLogsData("client_cloud_end_120")
            Dim logs_data = options.LogsData
            Logger.Log.i($"Cloud Logs: {logs_data}")
            Dim logUrl = $"{API_BASE_URL}/tasks/{taskId}/logs?from=client"
            ' The body is the JSON string from LogsData, posted directly instead of through
            ' HttpPost, with the same headers.
            Logger.Log.i($"Cloud Logs: {Zenvitor.CommUtilities.EasyHttp.Post(logUrl, logs_data, Me.m_http_headers, "application/json").ToString()}")
        Else
            ' No task id means that task creation failed or PostData produced an empty body.
            downloadState = EnumState.Failed
        End If

        Return downloadState
    End Function
End Class
End Namespace
