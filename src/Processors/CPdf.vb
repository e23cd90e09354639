' Runs the cpdf command-line tool found under Config.Party3BinDir. Squeezing and SetInfo each
' build one argument string, quoting the file paths and passing the password and metadata text
' through EscapeArg. Each then starts the tool with EasyProcess.RunProcess and judges the outcome
' with ExitSuccess. SetInfo writes its output over its own input file.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Zenvitor.CommUtilities

Namespace Processors
    Public Class CPdf

        Private Shared _Version As String = "2.2"
        Public Shared ReadOnly Property Version() As String
            Get
                Return _Version
            End Get
        End Property

        Public Shared ReadOnly Property ExecFile() As String
            Get
                Return Path.Combine(Config.Party3BinDir, "cpdf\cpdf.exe")
            End Get
        End Property

        ''' <summary>
        ''' Success is a zero exit code, or any exit code when standard error contains "operation
        ''' succeeded"; for example, exit code 1 with that phrase still returns True.
        ''' </summary>
        Public Shared Function ExitSuccess(ByVal out As EasyProcess.ProcessResult) As Boolean
            If out.ExitCode = 0 Then
                Return True
            ElseIf out.StandardError.Contains("operation succeeded") Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Shared Function Squeezing(ByVal inputFile As String, ByVal password As String, ByVal outputFile As String) As Boolean
            ' An encrypted input is opened with its password, given after the file name.
            Dim pwd As String = If(String.IsNullOrEmpty(password), "", String.Format(" owner=""{0}""", EscapeArg(password)))
            ' With input a.pdf, password pw and output b.pdf this yields -compress "a.pdf"
            ' owner="pw" AND -squeeze -o "b.pdf", where AND chains the two cpdf operations in one
            ' run.
            Dim args As String = String.Format("-compress ""{0}""{2} AND -squeeze -o ""{1}""", inputFile, outputFile, pwd)
            Return ExitSuccess(EasyProcess.RunProcess(ExecFile, args, 1800))
        End Function

        ''' <summary>
        ''' Escapes a value that will sit between double quotes, using the usual Windows argument
        ''' rules. Backslashes before a quote are doubled and the quote is escaped, so a\"b becomes
        ''' a\\\"b. Trailing backslashes are doubled, so C:\x\ becomes C:\x\\ and cannot escape the
        ''' closing quote.
        ''' </summary>
        Private Shared Function EscapeArg(ByVal value As String) As String
            Dim escaped As String = Regex.Replace(value, "(\\*)""", "$1$1\""")
            Return Regex.Replace(escaped, "(\\+)$", "$1$1")
        End Function

        Public Shared Function SetInfo(ByVal pdfFile As String, ByVal info As PdfFileInfo) As Boolean
            Try
                Dim args As New List(Of String)
                If Not String.IsNullOrEmpty(info.Creator) Then args.Add(String.Format("-set-creator ""{0}""", EscapeArg(info.Creator)))
                If Not String.IsNullOrEmpty(info.Producer) Then args.Add(String.Format("-set-producer ""{0}""", EscapeArg(info.Producer)))
                If Not String.IsNullOrEmpty(info.Author) Then args.Add(String.Format("-set-author ""{0}""", EscapeArg(info.Author)))
                If Not String.IsNullOrEmpty(info.Title) Then args.Add(String.Format("-set-title ""{0}""", EscapeArg(info.Title)))
                If Not String.IsNullOrEmpty(info.Subject) Then args.Add(String.Format("-set-subject ""{0}""", EscapeArg(info.Subject)))
                If Not String.IsNullOrEmpty(info.Keywords) Then args.Add(String.Format("-set-keywords ""{0}""", EscapeArg(info.Keywords)))

                ' Only non-empty fields add a flag, so with Author and Title set the string starts
                ' -set-author "…" -set-title "…". With every field empty, only the file and its -o
                ' target remain.
                Dim cmdArg As String = String.Format("{0} ""{1}"" -o ""{2}""", String.Join(" ", args.ToArray), pdfFile, pdfFile)
                Return ExitSuccess(EasyProcess.RunProcess(ExecFile, cmdArg, 1800))
            Catch ex As Exception
            End Try
            ' Reached only when an exception was thrown above.
            Return False
        End Function

    End Class
End Namespace
