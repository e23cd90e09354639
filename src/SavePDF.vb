''' <summary>
''' Single shared processor, created on first access, whose Convert sets the output file path from
''' the options, creates the output directory, and returns a result stamped with the end time and
''' the options used.
''' </summary>
Public Class SavePDF
    Inherits Processors.BaseProcessor

    Private Shared m_instance = Nothing
    Public Shared ReadOnly Property Instance As SavePDF
        Get
            If m_instance Is Nothing Then
                m_instance = New SavePDF()
            End If
            Return m_instance
        End Get
    End Property

    Public Overloads Function Convert(options As Options, onProgressChangedDelegate As Processors.BaseProcessor.ProgressChangedDelegate, Optional onDebugDelegate As DebugDelegate = Nothing) As Processors.ProcessResult

        Dim tmpResult As New Processors.ProcessResult

        ' The delegate is stored on the single shared instance, so each call replaces the one set
        ' by any earlier call.
        m_debugDelegate = onDebugDelegate

        options.OutputFile = options.GetOutputFile

        Zenvitor.CommUtilities.Utils.CreateDirectory(options.OutputDir, "")


        tmpResult.EndTime = Now
        tmpResult.InputOptions = options
        Return tmpResult
    End Function

    Public Class Options
        Inherits Processors.BaseOptions

    End Class
End Class
