''' <summary>
''' Starts the stand-in server (stubs/CloudServer) on the port tests/App.config points the program's
''' services at, and stops it after the class's tests. Log is what the server has printed.
''' </summary>
Public Class CloudServerFixture
    Implements IDisposable
    ''' <summary>
    ''' The server process, started under mono once for the whole test class and killed in Dispose;
    ''' every test in the class talks to this same process.
    ''' </summary>
    Private ReadOnly server As Diagnostics.Process
    ''' <summary>
    ''' Collects each line the server writes to standard output. OutputDataReceived fires on another
    ''' thread, so every write here and every read in Log takes a lock on this builder.
    ''' </summary>
    Private ReadOnly output As New Text.StringBuilder()

    ''' <summary>
    ''' Launches the server, then polls Log for "listening on" 100 times at 100 ms, about 10 seconds
    ''' in all, before giving up. Tests therefore only start once the server has said it is
    ''' listening.
    ''' </summary>
    Public Sub New()
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        ' Arguments are the server executable, port 47651 and the path to FennoTix.exe. Each path
        ' is quoted so a base directory with spaces stays one argument. UseShellExecute must be
        ' False for RedirectStandardOutput to work.
        server = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono",
            $"""{Path.Combine(dir, "CloudServer.exe")}"" 47651 ""{Path.Combine(dir, "FennoTix.exe")}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' When the stream ends, e.Data is Nothing and AppendLine adds only a line break, so the
        ' log stays valid.
        AddHandler server.OutputDataReceived, Sub(s, e)
                                                  SyncLock output
                                                      output.AppendLine(e.Data)
                                                  End SyncLock
                                              End Sub
        ' The handler is attached before reading starts, so no early line is raised without a
        ' subscriber.
        server.BeginOutputReadLine()
        For i = 1 To 100
            If Log.Contains("listening on") Then Return
            Threading.Thread.Sleep(100)
        Next
        ' Reached only when the marker never appeared. The message carries whatever the server
        ' printed, to show why it failed.
        Throw New Exception("The stand-in server did not start: " & Log)
    End Sub

    ''' <summary>
    ''' Returns a snapshot taken under the lock, so callers can search it while the server keeps
    ''' writing.
    ''' </summary>
    Public ReadOnly Property Log As String
        Get
            SyncLock output
                Return output.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>Makes the server's next task fail with message.</summary>
    Public Sub FailNextTask(message As String)
        Using client As New Net.WebClient() With {.Proxy = Nothing}
            client.UploadString("http://127.0.0.1:47651/fail-next?message=" & Uri.EscapeDataString(message), "")
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill is followed by WaitForExit so the process has really ended before its handle is
        ' released.
        server.Kill()
        server.WaitForExit()
        server.Dispose()
    End Sub
End Class

''' <summary>
''' The cloud path (priority quality) through the program's start against the stand-in server.
''' </summary>
Public Class CloudTests
    Implements IClassFixture(Of CloudServerFixture)
    Private ReadOnly server As CloudServerFixture

    ''' <summary>
    ''' xUnit builds the fixture once per class and hands the same instance to each test object.
    ''' Tests within one class run one after another, so a FailNextTask call only reaches the job
    ''' that follows it.
    ''' </summary>
    Public Sub New(server As CloudServerFixture)
        Me.server = server
    End Sub

    <Fact>
    Public Sub PdfToTextComesFromTheCloud()
        Dim dir = NewWorkDir("two-pages.pdf")
        ' Priority "quality" asks for the cloud path. ConvertPriority staying Quality shows the
        ' server did the work rather than the local engine.
        Dim result = RunJob(dir, "pdf-to-text", {"two-pages.pdf"}, priority:="quality")
        Assert.Equal(EnumState.Success, result.State)
        Assert.Equal(enumConvertPriority.Quality, result.ConvertPriority)
        Assert.Matches("task \d+: pdf-to-text of two-pages.pdf", server.Log)
        Assert.Contains("Alpha page one", File.ReadAllText(OutputFiles(result).Single()))
    End Sub

    <Fact>
    Public Sub AFailedCloudTaskFallsBackToLocal()
        Dim dir = NewWorkDir("three-pages.pdf")
        ' Armed before RunJob, so the task this job sends is the one that fails.
        server.FailNextTask("Stand-in failure")
        Dim result = RunJob(dir, "pdf-to-text", {"three-pages.pdf"}, priority:="quality")
        Assert.Equal(EnumState.Success, result.State)
        ' Speed here shows the job fell back to the local engine after the cloud failure and still
        ' produced the text.
        Assert.Equal(enumConvertPriority.Speed, result.ConvertPriority)
        Assert.Matches("task \d+: failed: Stand-in failure", server.Log)
        Assert.Contains("Charlie first", File.ReadAllText(OutputFiles(result).Single()))
    End Sub

    <Fact>
    Public Sub PdfToImageUnzipsEachPageIntoTheOutputFolder()
        Dim dir = NewWorkDir("three-pages.pdf")
        ' Arguments are positional here: the anonymous object is the job's args and "quality" is
        ' the priority.
        Dim result = RunJob(dir, "pdf-to-image", {"three-pages.pdf"}, New With {.format = "png"}, "quality")
        Assert.Equal(EnumState.Success, result.State)
        Assert.Equal(enumConvertPriority.Quality, result.ConvertPriority)
        Dim images = OutputFiles(result)
        ' One image per page of three-pages.pdf, each unpacked under dir/out and each non-empty.
        Assert.Equal(3, images.Length)
        Assert.All(images, Sub(f) Assert.True(f.StartsWith(Path.Combine(dir, "out")) AndAlso New IO.FileInfo(f).Length > 0, f))
    End Sub
End Class
