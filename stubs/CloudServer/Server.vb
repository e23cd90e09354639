' Stand-in server for the outside services FennoTix talks to, on this machine (127.0.0.1 only):
'  - the cloud conversion service of CloudPDFConvert (under /api): sessions, authentications, tasks,
'    a task's status, its download and its logs; and the Aliyun OSS bucket the uploads go to (PUT
'    under /oss, with OSS's upload callback);
'  - an ABBYY Cloud OCR SDK-style service: processImage, getTaskStatus and the result's download;
'  - an OCR.space-style service: parse/image.
' A plain stand-in: it issues tokens and checks no credentials. The work is real: a cloud task runs
' FennoTix.exe itself (priority speed, as an unactivated client, so the trial limit applies), and
' recognition runs Debian's tesseract (PDFs rasterised by pdftoppm first, pages joined by qpdf).
' Start: mono CloudServer.exe <port> <path to FennoTix.exe>. It logs each request and task to stdout.
' POST /fail-next?message=... makes the next task (cloud or OCR) fail with that message.
Friend Module Server
    Private Base, ExePath, WorkDir, FailNext As String
    Private LastId As Integer
    Private ReadOnly Issued As New Collections.Concurrent.ConcurrentDictionary(Of String, Boolean)  ' object keys handed out
    Private ReadOnly Uploads As New Collections.Concurrent.ConcurrentDictionary(Of String, String)  ' upload id -> stored file
    Private ReadOnly Jobs As New Collections.Concurrent.ConcurrentDictionary(Of String, Job)
    Private ReadOnly Installed As New Lazy(Of String())(Function() Run("tesseract", "--list-langs").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1).Select(Function(l) l.Trim()).ToArray())
    ' Tesseract's codes for ABBYY's language names and OCR.space's codes where the two differ.
    Private ReadOnly LangCodes As Dictionary(Of String, String) = ("English:eng German:deu ger:deu French:fra fre:fra Spanish:spa Italian:ita Dutch:nld dut:nld " &
        "Russian:rus Polish:pol Czech:ces cze:ces ChinesePRC:chi_sim chs:chi_sim ChineseTaiwan:chi_tra cht:chi_tra Japanese:jpn Korean:kor " &
        "Arabic:ara Bulgarian:bul Croatian:hrv Danish:dan Finnish:fin Greek:ell gre:ell Hungarian:hun Norwegian:nor PortugueseBrazilian:por " &
        "PortugueseStandard:por Slovenian:slv Swedish:swe Turkish:tur").Split(" "c).ToDictionary(Function(p) p.Split(":"c)(0), Function(p) p.Split(":"c)(1), StringComparer.OrdinalIgnoreCase)

    Private Class Job
        Public Status As Integer  ' 0 queued, 1 running, 2 done, 3 failed
        Public Progress As Integer
        Public Outputs As String()
        Public [Error] As String
    End Class

    Public Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: CloudServer.exe <port> <path to FennoTix.exe>")
            Environment.ExitCode = 2
            Return
        End If
        Base = "http://127.0.0.1:" & args(0)
        ExePath = Path.GetFullPath(args(1))
        WorkDir = Path.Combine(Path.GetTempPath(), "fennotix-cloudserver-" & args(0))
        If Directory.Exists(WorkDir) Then Directory.Delete(WorkDir, True)
        Dim listener As New HttpListener()
        listener.Prefixes.Add(Base & "/")
        listener.Start()
        Log($"listening on {Base}/, converting with {ExePath}")
        Do
            Threading.ThreadPool.QueueUserWorkItem(AddressOf Handle, listener.GetContext())
        Loop
    End Sub

    Private Sub Log(message As String)
        Console.WriteLine($"{Date.Now:HH:mm:ss} {message}")
    End Sub

    Private Function NewId() As String
        Return Threading.Interlocked.Increment(LastId).ToString()
    End Function

    Private Sub Handle(state As Object)
        Dim ctx = DirectCast(state, HttpListenerContext), req = ctx.Request, p = req.Url.AbsolutePath, query = req.QueryString
        Log($"{req.HttpMethod} {req.Url.PathAndQuery}")
        Try
            Dim task = Regex.Match(p, "/tasks/(\w+)(/logs)?$")
            If req.HttpMethod = "PUT" AndAlso p.StartsWith("/oss/") Then
                OssPut(ctx)
            ElseIf p.EndsWith("/sessions") Then
                Reply(ctx, New With {.data = New With {.user = New With {.api_token = Guid.NewGuid().ToString("N")}}})
            ElseIf p.EndsWith("/authentications") Then
                Dim objects As New Dictionary(Of String, String)
                For Each f In ReadJson(req)("files")
                    objects(CStr(f)) = $"uploads/{NewId()}/{Path.GetFileName(CStr(f))}"
                    Issued(objects(CStr(f))) = True
                Next
                Reply(ctx, New With {.data = New With {.access_id = "stand-in", .access_secret = "stand-in", .security_token = "stand-in",
                    .endpoint = Base & "/oss", .bucket = "fennotix", .objects = objects, .callback_url = New With {
                    .callbackUrl = Base & "/api/oss-callback", .callbackBody = "bucket=${bucket}&object=${object}&size=${size}"}}})
            ElseIf p.EndsWith("/oss-callback") Then
                Dim key = Web.HttpUtility.ParseQueryString(ReadText(req))("object")
                If Not Issued.ContainsKey(key) Then Throw New KeyNotFoundException()
                Dim id = NewId()
                Uploads(id) = Path.Combine(WorkDir, key)
                Reply(ctx, New With {.data = New With {.id = id}})
            ElseIf task.Success AndAlso task.Groups(2).Success Then
                Reply(ctx, New With {.data = New With {.accepted = True}})
            ElseIf task.Success Then
                Dim job = Jobs(task.Groups(1).Value)
                Reply(ctx, New With {.data = New With {.status = job.Status, .progress = job.Progress,
                    .target_file = New With {.url = If(job.Status = 2, $"{Base}/download/{task.Groups(1).Value}", "")}}})
            ElseIf p.EndsWith("/tasks") Then
                Dim body = ReadJson(req), func = CStr(body("service_type"))
                Dim files As New JArray(body("files").Select(Function(f) New JObject From {{"filename", Uploads(CStr(f("id")))}, {"password", If(CStr(f("password")), "")}}))
                Dim id = StartJob($"{func} of {String.Join(", ", files.Select(Function(f) Path.GetFileName(CStr(f("filename")))))}",
                                  Function(job, dir) RunProgram(job, func, files, body("args"), dir))
                Reply(ctx, New With {.data = New With {.task_id = id}})
            ElseIf p.StartsWith("/download/") Then
                Dim outputs = Jobs(p.Substring(10)).Outputs
                If outputs.Length = 1 Then
                    Reply(ctx, IO.File.ReadAllBytes(outputs(0)))
                Else
                    Using zip As New Ionic.Zip.ZipFile(), ms As New MemoryStream()
                        For Each f In outputs
                            zip.AddFile(f, "")
                        Next
                        zip.Save(ms)
                        Reply(ctx, ms.ToArray())
                    End Using
                End If
            ElseIf p.EndsWith("/processImage") Then
                Dim file = SaveUpload(req), format = If(query("exportFormat"), "").ToLowerInvariant(), lang = TessLang(query("language"))
                Reply(ctx, TaskXml(StartJob($"OCR to {format} of {Path.GetFileName(file)}", Function(job, dir) Recognise(file, If(query("pdfPassword"), ""), lang, format, job, dir))))
            ElseIf p.EndsWith("/getTaskStatus") Then
                Reply(ctx, TaskXml(query("taskId")))
            ElseIf p.EndsWith("/parse/image") Then
                Dim form As Dictionary(Of String, String) = Nothing
                ' OCR.space also takes the image as a url or base64Image field. This stub reads
                ' only a multipart file. Without one, SaveUpload throws and the answer is a 500
                ' with a plain message, not an OCR.space result object.
                Dim file = SaveUpload(req, form), failure = Threading.Interlocked.Exchange(FailNext, Nothing)
                Log($"OCR.space task: text of {Path.GetFileName(file)}" & If(failure Is Nothing, "", $": failed: {failure}"))
                If failure IsNot Nothing Then
                    Reply(ctx, New With {.OCRExitCode = 3, .IsErroredOnProcessing = True, .ErrorMessage = {failure}})
                Else
                    Dim lang = TessLang(If(form.ContainsKey("language"), form("language"), ""))
                    Reply(ctx, New With {.OCRExitCode = 1, .IsErroredOnProcessing = False, .ParsedResults = PageImages(file, "", Path.GetDirectoryName(file)).Select(
                        Function(img) New With {.FileParseExitCode = 1, .ParsedText = Run("tesseract", $"{Q(img)} stdout -l {lang}"), .ErrorMessage = ""}).ToArray()})
                End If
            ElseIf p = "/fail-next" Then
                FailNext = If(query("message"), "The task failed")
                Reply(ctx, New With {.fail_next = FailNext})
            Else
                Reply(ctx, New With {.message = "Not found"}, 404)
            End If
        Catch ex As Exception
            Log($"  {ex.GetType().Name}: {ex.Message}")
            Try
                Reply(ctx, New With {.message = ex.Message}, If(TypeOf ex Is KeyNotFoundException, 404, 500))
            Catch
            End Try
        End Try
    End Sub

    Private Function ReadText(req As HttpListenerRequest) As String
        Using r As New StreamReader(req.InputStream, Encoding.UTF8)
            Return r.ReadToEnd()
        End Using
    End Function

    Private Function ReadJson(req As HttpListenerRequest) As JObject
        Return JObject.Parse(ReadText(req))
    End Function

    ' Answers with bytes as they are, a string (JSON or XML) as it is, anything else as JSON.
    Private Sub Reply(ctx As HttpListenerContext, body As Object, Optional status As Integer = 200)
        Dim text = If(TryCast(body, String), Newtonsoft.Json.JsonConvert.SerializeObject(body))
        Dim bytes = If(TryCast(body, Byte()), Encoding.UTF8.GetBytes(text))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = If(TypeOf body Is Byte(), "application/octet-stream", If(text.StartsWith("<"), "text/xml", "application/json") & "; charset=utf-8")
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    ' The OSS upload: stores the file under its object key, then makes OSS's upload callback and
    ' answers with the callback's answer.
    Private Sub OssPut(ctx As HttpListenerContext)
        Dim parts = ctx.Request.Url.AbsolutePath.Split({"/"c}, 4), key = Uri.UnescapeDataString(parts(3))
        If Not Issued.ContainsKey(key) Then Throw New KeyNotFoundException($"No such object: {key}")
        Dim file = Path.Combine(WorkDir, key)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using fs = IO.File.Create(file)
            ctx.Request.InputStream.CopyTo(fs)
        End Using
        Log($"stored {key}")
        Dim header = ctx.Request.Headers("x-oss-callback")
        If String.IsNullOrEmpty(header) Then Reply(ctx, "{}") : Return
        Dim cb = JObject.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(header)))
        ' Only ${bucket}, ${object} and ${size} are filled into the callback body here. Real OSS
        ' also fills variables such as ${etag}, ${mimeType} and custom ${x:...} ones, and in this
        ' stub those would reach the callback unreplaced.
        Dim body = CStr(cb("callbackBody")).Replace("${bucket}", parts(2)).Replace("${object}", Uri.EscapeDataString(key)).Replace("${size}", New FileInfo(file).Length.ToString())
        Using wc As New WebClient() With {.Proxy = Nothing}
            wc.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            ' If the callback request fails, WebClient throws and Handle answers 500. Real OSS
            ' instead keeps the stored object and answers 203 with a CallbackFailed error.
            Reply(ctx, wc.UploadString(CStr(cb("callbackUrl")), body))
        End Using
    End Sub

    ' Starts a task in the background: work gets the task and a folder of its own and gives the outputs.
    Private Function StartJob(what As String, work As Func(Of Job, String, String())) As String
        Dim id = NewId(), job As New Job(), failure = Threading.Interlocked.Exchange(FailNext, Nothing)
        Jobs(id) = job
        Log($"task {id}: {what}")
        Threading.ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    If failure IsNot Nothing Then Throw New Exception(failure)
                    job.Status = 1
                    job.Outputs = work(job, Directory.CreateDirectory(Path.Combine(WorkDir, "tasks", id)).FullName)
                    job.Status = 2
                    Log($"task {id}: done: {String.Join(", ", job.Outputs.Select(AddressOf Path.GetFileName))}")
                Catch ex As Exception
                    job.Error = ex.Message
                    job.Status = 3
                    Log($"task {id}: failed: {ex.Message}")
                End Try
            End Sub)
        Return id
    End Function

    ' The ABBYY-style answer about a task.
    Private Function TaskXml(id As String) As String
        Dim job As Job = Nothing
        If Not Jobs.TryGetValue(If(id, ""), job) Then Return <error><message>No such task</message></error>.ToString()
        ' Only four task states can come out here, from Job.Status 0 to 3. The ABBYY service also
        ' reports states such as Submitted, Deleted and NotEnoughCredits, and its task element
        ' carries more attributes than id, status, resultUrl and error.
        Return <response><task id=<%= id %> status=<%= {"Queued", "InProgress", "Completed", "ProcessingFailed"}(job.Status) %>
                   resultUrl=<%= If(job.Status = 2, $"{Base}/download/{id}", Nothing) %> error=<%= job.Error %>/></response>.ToString()
    End Function

    ' Runs the program itself on files with priority speed and gives what it wrote to its output folder.
    Private Function RunProgram(job As Job, func As String, files As JArray, args As JToken, dir As String) As String()
        Dim outDir = Path.Combine(dir, "out"), taskFile = Path.Combine(dir, "task.json"), mono = Type.GetType("Mono.Runtime") IsNot Nothing
        IO.File.WriteAllText(taskFile, New JObject From {{"function", func}, {"files", files}, {"output_dir", outDir}, {"priority", "speed"},
                                                           {"args", If(TryCast(args, JObject), New JObject())}}.ToString())
        Run(If(mono, "mono", ExePath), If(mono, Q(ExePath) & " ", "") & Q(taskFile),
            Sub(line)
                Dim m = Regex.Match(line, "Progress: (\d+)%")
                If m.Success Then job.Progress = CInt(m.Groups(1).Value)
            End Sub)
        Dim outputs = If(Directory.Exists(outDir), Directory.GetFiles(outDir, "*", SearchOption.AllDirectories).OrderBy(Function(f) f).ToArray(), New String() {})
        If outputs.Length = 0 Then Throw New Exception("The conversion gave no output")
        Return outputs
    End Function

    ' ABBYY-style recognition: txt, a searchable PDF (pdfsearchable), or docx, rtf, xlsx or pptx made
    ' from that PDF by the program.
    Private Function Recognise(file As String, password As String, lang As String, format As String, job As Job, dir As String) As String()
        ' The ABBYY service offers more export formats than these six, for example xml and pdfa.
        ' This stub accepts any format at submission and only rejects an unknown one when the task
        ' runs, so the client sees it as ProcessingFailed through getTaskStatus.
        If Not {"txt", "pdfsearchable", "docx", "rtf", "xlsx", "pptx"}.Contains(format) Then Throw New Exception($"Unsupported export format: {format}")
        Dim pages = PageImages(file, password, dir), name = Path.Combine(dir, Path.GetFileNameWithoutExtension(file))
        If format = "txt" Then
            IO.File.WriteAllText(name & ".txt", String.Join(vbFormFeed, pages.Select(Function(img) Run("tesseract", $"{Q(img)} stdout -l {lang}"))))
            Return {name & ".txt"}
        End If
        For i = 0 To pages.Length - 1
            Run("tesseract", $"{Q(pages(i))} {Q($"{name}-{i + 1}")} -l {lang} pdf")
            job.Progress = (i + 1) * 50 \ pages.Length
        Next
        Run("qpdf", "--empty --pages " & String.Join(" ", pages.Select(Function(img, i) Q($"{name}-{i + 1}.pdf"))) & " -- " & Q(name & ".pdf"))
        If format = "pdfsearchable" Then Return {name & ".pdf"}
        Dim func = If(format = "xlsx", "pdf-to-excel", If(format = "pptx", "pdf-to-ppt", "pdf-to-word"))
        Return RunProgram(job, func, New JArray(New JObject From {{"filename", name & ".pdf"}, {"password", ""}}), New JObject From {{"format", format}}, dir).
            Where(Function(f) f.EndsWith("." & format)).ToArray()
    End Function

    ' The page images of an input: a PDF rasterised by pdftoppm (300 dpi) into dir, an image as it is.
    Private Function PageImages(file As String, password As String, dir As String) As String()
        If Not Path.GetExtension(file).Equals(".pdf", StringComparison.OrdinalIgnoreCase) Then Return {file}
        Run("pdftoppm", $"-r 300 -png {If(password = "", "", "-upw " & Q(password))} {Q(file)} {Q(Path.Combine(dir, "page"))}")
        Return Directory.GetFiles(dir, "page*.png").OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
    End Function

    ' Tesseract's codes (joined by +) for a list of language names, those with a pack installed; else eng.
    Private Function TessLang(names As String) As String
        Dim codes = If(names, "").Split(","c, "+"c).Select(Function(n) If(LangCodes.ContainsKey(n.Trim()), LangCodes(n.Trim()), n.Trim())).
            Where(Function(c) Installed.Value.Contains(c)).Distinct().ToArray()
        Return If(codes.Length > 0, String.Join("+", codes), "eng")
    End Function

    ' Saves the file of a multipart/form-data upload in a folder of its own; the other fields go to form.
    Private Function SaveUpload(req As HttpListenerRequest, Optional ByRef form As Dictionary(Of String, String) = Nothing) As String
        Dim latin = Encoding.GetEncoding(28591), file As String = Nothing, body As String
        form = New Dictionary(Of String, String)
        Using ms As New MemoryStream()
            req.InputStream.CopyTo(ms)
            body = latin.GetString(ms.ToArray())
        End Using
        For Each part In body.Split({"--" & Regex.Match(req.ContentType, "boundary=""?([^"";]+)").Groups(1).Value}, StringSplitOptions.None)
            Dim at = part.IndexOf(vbCrLf & vbCrLf)
            If at < 0 Then Continue For
            Dim head = part.Substring(0, at), data = latin.GetBytes(part.Substring(at + 4, Math.Max(0, part.Length - at - 6)))
            Dim fileName = Regex.Match(head, "filename=""([^""]+)""")
            If fileName.Success Then
                file = Path.Combine(WorkDir, "ocr", NewId(), Path.GetFileName(Encoding.UTF8.GetString(latin.GetBytes(fileName.Groups(1).Value))))
                Directory.CreateDirectory(Path.GetDirectoryName(file))
                IO.File.WriteAllBytes(file, data)
            Else
                form(Regex.Match(head, "\bname=""([^""]*)""").Groups(1).Value) = Encoding.UTF8.GetString(data)
            End If
        Next
        If file Is Nothing Then Throw New Exception("No file in the upload")
        Return file
    End Function

    ' Runs a program and gives its standard output (each line also to onLine); throws when it fails.
    Private Function Run(exe As String, args As String, Optional onLine As Action(Of String) = Nothing) As String
        Dim psi As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .StandardOutputEncoding = Encoding.UTF8}
        Dim out As New StringBuilder(), err As New StringBuilder()
        Using proc = Process.Start(psi)
            AddHandler proc.ErrorDataReceived, Sub(s, e) err.AppendLine(e.Data)
            proc.BeginErrorReadLine()
            Dim line = proc.StandardOutput.ReadLine()
            While line IsNot Nothing
                out.AppendLine(line)
                onLine?.Invoke(line)
                line = proc.StandardOutput.ReadLine()
            End While
            proc.WaitForExit()
            If proc.ExitCode <> 0 Then
                Dim text = (err.ToString() & out.ToString()).Trim(), report = text.LastIndexOf("""State_""")  ' the program's report
                text = If(report >= 0, text.Substring(report, Math.Min(200, text.Length - report)), text.Substring(Math.Max(0, text.Length - 400)))
                Throw New Exception($"{Path.GetFileName(exe)} {args} failed ({proc.ExitCode}): {text}")
            End If
        End Using
        Return out.ToString()
    End Function

    Private Function Q(s As String) As String
        Return """" & s.Replace("""", "\""") & """"
    End Function
End Module
