' Prepares output folders for PDF parsing and returns a result stamped with the end time and the
' options. Convert does no conversion itself: it creates OutputDir with img and font subfolders
' and leaves State as ProcessResult sets it. The nested Options adds nothing to BaseOptions.
Imports Zenvitor.CommUtilities
Imports System.IO

Public Class ParsePDF
    Inherits Processors.BaseProcessor

    Private Shared m_instance As Object = Nothing
    Public Shared ReadOnly Property Instance() As ParsePDF
        Get
            If m_instance Is Nothing Then
                m_instance = New ParsePDF()
            End If
            Return m_instance
        End Get
    End Property

    Public Function Convert(options As Options, ByVal onProgressChangedDelegate As ProgressChangedDelegate, Optional ByVal onDebugDelegate As DebugDelegate = Nothing) As Processors.ProcessResult
        Dim processResult As New Processors.ProcessResult
        m_debugDelegate = onDebugDelegate

        'output dir
        Utils.CreateDirectory(options.OutputDir, "")
        ' The img and font subfolders sit inside OutputDir, which is why OutputDir is created
        ' first.
        Utils.CreateDirectory(Path.Combine(options.OutputDir, "img"), "")
        Utils.CreateDirectory(Path.Combine(options.OutputDir, "font"), "")


        processResult.EndTime = Now
        processResult.InputOptions = options

        Return processResult


    End Function

    Public Class Options
        Inherits Processors.BaseOptions

    End Class

End Class
