Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Zenvitor.CommUtilities
Imports FennoTix.Processors

''' <summary>
''' The program's start: FennoTix.exe task.json runs the one task the file describes, prints its
''' progress and the JSON report, and exits 0 on Success, 1 otherwise.
''' </summary>
Public Module Program

    ''' <summary>
    ''' With no argument the task path is the empty string, so reading it fails inside RunTask and
    ''' the run ends as InvalidTaskFile. Only a Success state gives exit code 0; every other state
    ''' gives 1.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        Dim result As ProcessResult = RunTask(If(args.Length > 0, args(0), ""))
        Console.WriteLine(result.ToString())
        Return If(result.State = EnumState.Success, 0, 1)
    End Function

    ''' <summary>
    ''' Reads the task file, checks the inputs and runs the function's processor.
    ''' </summary>
    Public Function RunTask(taskFile As String) As ProcessResult
        Dim startTime As DateTime = Now
        Dim result As New ProcessResult()
        Dim task As JObject
        ' Quality is kept when the task has no priority key or an empty one; CStr of a missing key
        ' gives Nothing, which IsNullOrEmpty treats as empty.
        Dim priority As enumConvertPriority = enumConvertPriority.Quality
        Try
            ' This Try covers three ways the task file can be unusable: a missing or unreadable
            ' file, text that is not a JSON object, or a priority name that matches no
            ' enumConvertPriority member (matched ignoring case). Each ends the run as
            ' InvalidTaskFile before a processor is chosen.
            task = JObject.Parse(File.ReadAllText(taskFile))
            Dim priorityName As String = CStr(task("priority"))
            If Not String.IsNullOrEmpty(priorityName) Then
                priority = [Enum].Parse(GetType(enumConvertPriority), priorityName, True)
            End If
        Catch ex As Exception
            result.State = EnumState.InvalidTaskFile
            result.Exception = ex
            Return result
        End Try

        Dim functionName As String = If(CStr(task("function")), "")
        Dim action = Functions.GetID(functionName)
        Dim options As BaseOptions = Nothing
        ' GetProcessor returns an Options object through options and a closure over that same
        ' object. The values written into options below, after this call but before convert()
        ' runs, are therefore the ones the processor sees.
        Dim convert As Func(Of ProcessResult) = GetProcessor(action, options)
        ' An unknown function leaves options as Nothing, so this return must come before any
        ' options field is written.
        If convert Is Nothing Then
            result.State = EnumState.InvalidAction
            result.Exception = New Exception($"Unknown function: {functionName}")
            Return result
        End If

        options.ActionType = action
        options.ConvertPriority = priority
        ' Relative paths resolve against the current directory; without output_dir, the output
        ' directory is the full path of the current directory.
        options.OutputDir = Path.GetFullPath(If(CStr(task("output_dir")), "."))
        ' A missing args key, or one holding an array or a plain value, gives an empty JObject, so
        ' options.Args is never Nothing.
        options.Args = If(TryCast(task("args"), JObject), New JObject())
        ' page_range is written only when it is a non-empty string; otherwise the default in the
        ' Options object stays.
        If Not String.IsNullOrEmpty(CStr(task("page_range"))) Then options.PageRange = CStr(task("page_range"))
        Dim inputs As New List(Of FileMetaInfo)
        ' Each entry of files is cast to JObject and needs a filename; this loop is outside both
        ' Try blocks, so a non-object entry or a missing filename throws out of RunTask. A missing
        ' or non-array files key gives no inputs.
        For Each file As JObject In If(TryCast(task("files"), JArray), New JArray())
            ' IDs are the 1-based position in files, as strings: the third entry gets "3". A
            ' missing password becomes the empty string.
            Dim meta As New FileMetaInfo With {
                .ID = (inputs.Count + 1).ToString(),
                .FileName = Path.GetFullPath(CStr(file("filename"))),
                .Password = If(CStr(file("password")), "")}
            If Not String.IsNullOrEmpty(CStr(file("rotate_flip"))) Then
                ' Parsed by RotateFlipType member name, ignoring case: "rotate90flipnone" gives
                ' Rotate90FlipNone, and an unknown name throws.
                meta.ImageRotateFlip = [Enum].Parse(GetType(RotateFlipType), CStr(file("rotate_flip")), True)
            End If
            inputs.Add(meta)
        Next
        options.InputFiles = inputs.ToArray()

        ' Every input is checked before anything is converted.
        Dim checkStart As DateTime = Now
        ' Every input is checked, even after one has failed, so each FileMetaInfo in the report
        ' carries its own state, exception and info.
        For Each meta In inputs
            Dim checkException As Exception = Nothing
            meta.State = Processors.FileInfo.CheckFileState(meta.FileName, meta.Password, checkException)
            meta.Exception = checkException
            meta.Info = Processors.FileInfo.GetInfo(meta.FileName, meta.Password)
        Next
        Dim checkStatistics = ProcessResult.GetStatisticsInfo(checkStart, Now)
        ' The first failing input in list order decides the run's state. With inputs in the states
        ' Success, InvalidPassword and InvalidFileFormat, the run ends as InvalidPassword and the
        ' processor is not called.
        Dim failedInput = inputs.FirstOrDefault(Function(f) f.State <> EnumState.Success)

        If failedInput IsNot Nothing Then
            result.State = failedInput.State
            result.Exception = failedInput.Exception
        Else
            ' These settings and the client-info hook are set only when every input passed, right
            ' before the conversion, so they hold for the whole processor run.
            Settings.AppPurchaseUrl = Config.GetSetting("AppPurchaseUrl", "")
            Settings.AppLanguageCode = Config.GetSetting("AppLanguageCode", "en")
            CloudPDFConvert.GetClientInfo = AddressOf GetClientInfo
            Try
                result = convert()
            Catch ex As Exception
                Logger.e(ex)
                ' The state is read from the message text, and the password test comes first. A
                ' message such as "Invalid file password" gives InvalidPassword, even though it
                ' also contains "invalid file".
                result.State = BaseProcessor.GetStateFromException(ex.Message)
                result.Exception = ex
            End Try
        End If
        ' These fields are written on every path past the function check and overwrite any the
        ' processor set; the earlier InvalidTaskFile and InvalidAction returns carry none of them.
        result.InputFiles = inputs
        result.CheckStatistics = checkStatistics
        result.TotalStatistics = ProcessResult.GetStatisticsInfo(startTime, Now)
        Return result
    End Function

    ''' <summary>
    ''' The client info the cloud service is told; isActivated follows Settings.AppActivated.
    ''' </summary>
    Public Function GetClientInfo(specialID As Boolean) As CloudPDFConvert.ClientInfo
        ' Each field falls back to a fixed default when Config has no setting, with MachineId
        ' falling back to the machine name; isApiToken is always False.
        Return New CloudPDFConvert.ClientInfo With {
            .brand = Config.GetSetting("Brand", "FennoTix"),
            .appName = Config.GetSetting("AppName", "FennoTix"),
            .appLangCode = Settings.AppLanguageCode,
            .appVersion = Config.AppVersion,
            .osGuid = Config.GetSetting("MachineId", Environment.MachineName),
            .idToken = Config.GetSetting("IdentityToken", ""),
            .isActivated = Settings.AppActivated,
            .isApiToken = False}
    End Function

    Private Sub OnProgress(sender As Object, e As ProgressEventArgs)
        Logger.StdOut($"Progress: {e.Progress}%")
    End Sub

    Private Sub OnDebug(message As Object)
        Logger.StdOut(message, ConsoleColor.Gray)
    End Sub

    Private Sub OnTrack(values As Dictionary(Of String, String))
        Logger.Log.i("Track: " & Utils.SerializeObjectToJsonString(values))
    End Sub

    ''' <summary>
    ''' The processor of a function with its own Options class, or Nothing for a function that
    ''' has none.
    ''' </summary>
    Private Function GetProcessor(action As Functions.enumActionType, ByRef options As BaseOptions) As Func(Of ProcessResult)
        Dim progress As BaseProcessor.ProgressChangedDelegate = AddressOf OnProgress
        Dim debug As BaseProcessor.DebugDelegate = AddressOf OnDebug
        Dim track As BaseProcessor.TrackDelegate = AddressOf OnTrack
        ' Each case makes a fresh Options of that processor's own type, hands it out through
        ' options, and returns a closure over it. Nothing is converted until RunTask calls the
        ' closure.
        Select Case action
            Case Functions.enumActionType.PdfToWord
                Dim o As New PdfToWord.Options : options = o
                Return Function() PdfToWord.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.PdfToExcel
                Dim o As New PdfToExcel.Options : options = o
                Return Function() PdfToExcel.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.PdfToPPT
                Dim o As New PdfToPPT.Options : options = o
                Return Function() PdfToPPT.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.PdfToHtml
                Dim o As New PdfToHtml.Options : options = o
                Return Function() PdfToHtml.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.PdfToText
                Dim o As New PdfToText.Options : options = o
                Return Function() PdfToText.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.PdfToData
                Dim o As New ExtractPDFResource.Options : options = o
                Return Function() ExtractPDFResource.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.PdfToImage
                Dim o As New PdfToImage.Options : options = o
                Return Function() PdfToImage.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.MergePdf
                Dim o As New MergePDF.Options : options = o
                Return Function() MergePDF.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.ImageToPdf
                Dim o As New ImageToPDF.Options : options = o
                Return Function() ImageToPDF.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.SplitPdf
                Dim o As New SplitPDF.Options : options = o
                Return Function() SplitPDF.Instance.Convert(o, progress, debug, track)
            ' Signing and watermarking share StampPdf and its Options; the ActionType that RunTask
            ' writes into the Options records which of the two was asked for.
            Case Functions.enumActionType.SignPdf, Functions.enumActionType.WatermarkPdf
                Dim o As New StampPdf.Options : options = o
                Return Function() StampPdf.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.ProtectPdf
                Dim o As New ProtectPDF.Options : options = o
                Return Function() ProtectPDF.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.UnlockPdf
                Dim o As New UnlockPDF.Options : options = o
                Return Function() UnlockPDF.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.CompressPdf
                Dim o As New CompressPDF.Options : options = o
                Return Function() CompressPDF.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.RotatePdf
                Dim o As New RotatePDF.Options : options = o
                Return Function() RotatePDF.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.WordToPdf
                Dim o As New WordToPdf.Options : options = o
                Return Function() WordToPdf.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.PPTToPdf
                Dim o As New PPTToPDF.Options : options = o
                Return Function() PPTToPDF.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.EditPdf
                Dim o As New EditPDF.Options : options = o
                Return Function() EditPDF.Instance.Convert(o, progress, debug, track)
            Case Functions.enumActionType.OCR
                Dim o As New Processors.OCR.Options : options = o
                Return Function() Processors.OCR.Instance.Convert(o, progress, debug, track)
        End Select
        ' Any other action gets no processor and leaves options as Nothing, which RunTask reports
        ' as InvalidAction.
        Return Nothing
    End Function
End Module
