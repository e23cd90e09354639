Imports Newtonsoft.Json.Linq
Imports UglyToad.PdfPig

''' <summary>
''' Runs tasks through the program's start (Program.RunTask) in a fresh folder, and reads PDFs
''' back with PdfPig.
''' </summary>
Public Module TestHelper
    Public ReadOnly DataDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")

    ''' <summary>A new folder holding copies of the named files from tests/data.</summary>
    Public Function NewWorkDir(ParamArray dataFiles As String()) As String
        Dim dir = Path.Combine(Path.GetTempPath(), "fennotix-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        For Each f In dataFiles
            File.Copy(Path.Combine(DataDir, f), Path.Combine(dir, f))
        Next
        Return dir
    End Function

    ''' <summary>
    ''' Writes task.json in dir and runs it. files holds names in dir, each optionally
    ''' "name|password" or "name|password|rotate_flip".
    ''' </summary>
    Public Function RunJob(dir As String, func As String, files As String(), Optional args As Object = Nothing, Optional priority As String = "speed", Optional pageRange As String = Nothing) As ProcessResult
        Dim task As New JObject From {
            {"function", func},
            {"files", New JArray(files.Select(Function(f) New JObject From {
                {"filename", Path.Combine(dir, f.Split("|"c)(0))},
                {"password", If(f.Contains("|"), f.Split("|"c)(1), "")},
                {"rotate_flip", If(f.Split("|"c).Length > 2, f.Split("|"c)(2), "")}}))},
            {"output_dir", Path.Combine(dir, "out")},
            {"priority", priority},
            {"args", If(args Is Nothing, New JObject(), JObject.FromObject(args))}}
        If pageRange IsNot Nothing Then task("page_range") = pageRange
        Dim taskFile = Path.Combine(dir, "task.json")
        File.WriteAllText(taskFile, task.ToString())
        Return Program.RunTask(taskFile)
    End Function

    Public Function OutputFiles(result As ProcessResult) As String()
        Return result.OutputFiles.Select(Function(o) If(TypeOf o Is FileMetaInfo, DirectCast(o, FileMetaInfo).FileName, CStr(o))).ToArray()
    End Function

    ''' <summary>The text of each page of a PDF.</summary>
    Public Function PdfPageTexts(file As String, Optional password As String = "") As String()
        Using doc = PdfDocument.Open(file, New ParsingOptions With {.Password = password})
            Return doc.GetPages().Select(Function(p) p.Text).ToArray()
        End Using
    End Function
End Module
