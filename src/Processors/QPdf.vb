' Locates the qpdf executable under Config.Party3BinDir and offers the same success test as CPdf;
' nothing in this class starts the tool.
Imports System.IO
Imports Zenvitor.CommUtilities

Namespace Processors

    Public Class QPdf

        Private Shared _Version As String = "8.1"
        Public Shared ReadOnly Property Version() As String
            Get
                Return _Version
            End Get
        End Property

        Public Shared ReadOnly Property ExecFile() As String
            Get
                Return Path.Combine(Config.Party3BinDir, "qpdf\qpdf.exe")
            End Get
        End Property

        ''' <summary>
        ''' True for exit code 0, or for any exit code when standard error contains "operation
        ''' succeeded".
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

    End Class

End Namespace
