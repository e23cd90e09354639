' Stands in for the maker's Zenvitor.CommUtilities library (real behaviour, only the members the program calls).
Imports System.Diagnostics

Namespace Zenvitor.CommUtilities
Public Class EasyProcess
    Public Class ProcessResult
        Public Property ExitCode As Integer = -1
        Public Property StandardOutput As String = ""
        Public Property StandardError As String = ""
        Friend Property Exception As Exception
    End Class

    ' "\" in file becomes the platform's separator. A timeout (process killed) or a file that cannot start
    ' gives ExitCode -1 and the error text in StandardError.
    Public Shared Function RunProcess(file As String, args As String, timeoutSeconds As Integer) As ProcessResult
        Dim r As New ProcessResult(), out As New Text.StringBuilder(), err As New Text.StringBuilder()
        file = If(file, "").Replace("\"c, Path.DirectorySeparatorChar)
        Try
            Using p As New Process()
                p.StartInfo = New ProcessStartInfo(file, args) With {.UseShellExecute = False, .CreateNoWindow = True,
                    .RedirectStandardOutput = True, .RedirectStandardError = True,
                    .StandardOutputEncoding = Text.Encoding.UTF8, .StandardErrorEncoding = Text.Encoding.UTF8}
                AddHandler p.OutputDataReceived, Sub(s, e) Append(out, e.Data)
                AddHandler p.ErrorDataReceived, Sub(s, e) Append(err, e.Data)
                p.Start()
                p.BeginOutputReadLine()
                p.BeginErrorReadLine()
                If p.WaitForExit(CInt(Math.Min(Integer.MaxValue, Math.Max(1L, timeoutSeconds) * 1000L))) Then
                    p.WaitForExit() ' lets the stream readers finish
                    r.ExitCode = p.ExitCode
                Else
                    Try : p.Kill() : Catch : End Try
                    Throw New TimeoutException($"Timed out after {timeoutSeconds} s")
                End If
            End Using
        Catch ex As Exception
            r.ExitCode = -1
            r.Exception = ex
            Append(err, $"{ex.Message}: {file}")
        End Try
        SyncLock out : r.StandardOutput = out.ToString() : End SyncLock
        SyncLock err : r.StandardError = err.ToString() : End SyncLock
        Return r
    End Function

    Private Shared Sub Append(sb As Text.StringBuilder, line As String)
        If line Is Nothing Then Return
        SyncLock sb : sb.AppendLine(line) : End SyncLock
    End Sub
End Class
End Namespace
