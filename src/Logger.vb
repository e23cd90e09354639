' Writes timestamped messages to the console, serializing any non-string object to JSON first, and
' sends errors to standard error in dark red. It also lazily creates one shared Log from Config
' settings.
Imports Zenvitor.CommUtilities

Public Class Logger
    Private Shared m_log As Log = Nothing

    Private Shared Function GetTime() As String
        Return Now.ToString("yyyy/MM/dd HH:mm:ss")
    End Function

    Private Shared Sub WriteLine(obj As Object, isError As Boolean, Optional color As ConsoleColor = ConsoleColor.White)
        If Not TypeOf obj Is String Then
            obj = Utils.SerializeObjectToJsonString(obj)
        End If
        Dim content = $"{GetTime} -> {obj}"

        If isError Then
            Console.ForegroundColor = ConsoleColor.DarkRed
            System.Console.Error.WriteLine(content)
            Console.ResetColor()
        ElseIf color <> ConsoleColor.Black Then
            Console.ForegroundColor = color
            Console.WriteLine(content)
            Console.ResetColor()
        Else
            Console.WriteLine(content)
        End If
        Console.Out.Flush()
        Console.Error.Flush()
    End Sub

    Public Shared Sub StdOut(obj As Object, Optional color As ConsoleColor = ConsoleColor.White)
        WriteLine(obj, False, color)
    End Sub

    Public Shared Sub StdErr(obj As Object)
        WriteLine(obj, True)
    End Sub

    Public Shared Sub e(ex As Exception)
        StdErr(ex.ToString)
    End Sub

    Public Shared ReadOnly Property Log As Log
        Get
            ' The Log is created and checked on first access only; later reads return the same
            ' instance.
            If m_log Is Nothing Then
                m_log = New Log(Config.LogFile, Config.AppVersion)
                m_log.Check()
            End If
            Return m_log
        End Get
    End Property
End Class
