' Stands in for the maker's Zenvitor.CommUtilities library (real behaviour, only the members the program calls).
Namespace Zenvitor.CommUtilities
' A text log: one timestamped line per message. Thread-safe; never throws.
Public Class Log
    Private Shared ReadOnly Lock As New Object()
    Private ReadOnly m_file As String, m_version As String

    Public Sub New(file As String, version As String)
        m_file = file
        m_version = version
    End Sub

    ' Creates the folder and file; a log over 5 MB is first moved to "<file>.old".
    Public Sub Check()
        Write(Sub()
                  If Utils.GetFileLength(m_file) > 5 * 1024 * 1024 Then
                      Utils.DeleteFile(m_file & ".old")
                      File.Move(m_file, m_file & ".old")
                  End If
              End Sub)
    End Sub

    ' Appends "yyyy-MM-dd HH:mm:ss.fff [version] message".
    Public Sub i(message As String)
        Write(Sub() File.AppendAllText(m_file, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} [{m_version}] {message}{Environment.NewLine}"))
    End Sub

    Private Sub Write(a As Action)
        SyncLock Lock
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(m_file)))
                a()
                File.AppendAllText(m_file, "")
            Catch
            End Try
        End SyncLock
    End Sub
End Class
End Namespace
