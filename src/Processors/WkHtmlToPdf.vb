' Runs the wkhtmltopdf executable to render HTML into a PDF at a given page size with zero
' margins. The first CreatePdf builds the command line for an existing HTML file and runs it
' through EasyProcess. The second writes HTML text to a randomly named file under TempDir, calls
' the first, and returns the PDF path or an empty string. ExitSuccess judges success from the exit
' code or the error output.
Imports Zenvitor.CommUtilities
Imports System.Drawing
Imports System.IO

Namespace Processors
    Public Class WkHtmlToPdf
        Public Shared ReadOnly Property Version As String = "0.12.5"

        Public Shared ReadOnly Property ExecFile As String
            Get
                ' The executable lives in the third-party binary folder from Config, and CacheDir
                ' and TempDir are named after it.
                Return Path.Combine(Config.Party3BinDir, "wkhtmltox\wkhtmltopdf.exe")
            End Get
        End Property

        Public Shared ReadOnly Property CacheDir As String
            Get
                ' Uses the executable's name without its extension, so the cache and temp folders
                ' share one per-user app data folder.
                Return Path.Combine(Zenvitor.CommUtilities.Config.GetUserAppDataDir(Path.GetFileNameWithoutExtension(ExecFile)), "cache")
            End Get
        End Property

        Public Shared ReadOnly Property TempDir As String
            Get
                Return Path.Combine(Zenvitor.CommUtilities.Config.GetUserAppDataDir(Path.GetFileNameWithoutExtension(ExecFile)), "temp")
            End Get
        End Property


        Public Shared Function CreatePdf(inputHtmlFile As String, outputPdfFile As String, pageSize As Size) As EasyProcess.ProcessResult

            ' Example: a Size of 794 by 1123 gives "--page-width 794px --page-height 1123px".
            Dim args = $"--page-width {pageSize.Width}px --page-height {pageSize.Height}px"
            ' Every path is wrapped in quotes so that spaces survive. Margins are zero on all
            ' sides, smart shrinking is off and the dpi is set to 96.
            Dim params = $"{args} --disable-smart-shrinking --dpi 96 --margin-bottom 0px --margin-left 0px  --margin-right 0px  --margin-top 0px --cache-dir ""{CacheDir}"" ""{inputHtmlFile}"" ""{outputPdfFile}"""
            ' 60 * 30, that is 1800, is passed as the third argument of RunProcess.
            Return EasyProcess.RunProcess(ExecFile, params, 60 * 30)

        End Function

        ''' <summary>
        ''' 直接使用html 内容生成pdf
        ''' </summary>
        ''' <param name="htmlContent"></param>
        ''' <returns>返回生成的文件结果</returns>
        Public Shared Function CreatePdf(htmlContent As String, pageSize As Size) As String
            Dim tmp_html As String = Utils.GetRandomFileName(TempDir, "html")
            ' The PDF goes next to the HTML file under the same random base name, differing only
            ' in extension.
            Dim tmp_pdf As String = Path.ChangeExtension(tmp_html, "pdf")

            Utils.WriteFile(tmp_html, htmlContent)


            ' Failure does not throw here; it returns String.Empty, so callers must check for an
            ' empty path.
            If (ExitSuccess(CreatePdf(tmp_html, tmp_pdf, pageSize))) Then
                Return tmp_pdf
            End If
            Return String.Empty
        End Function

        Public Shared Function ExitSuccess(ByVal out As EasyProcess.ProcessResult) As Boolean
            If (out.ExitCode = 0) Then Return True

            ' A non-zero exit still counts as success when the error output contains "operation
            ' succeeded".
            If (out.StandardError.Contains("operation succeeded")) Then Return True

            Return False
        End Function
    End Class
End Namespace
