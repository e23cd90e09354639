' Stand-in for Aspose.Pdf.Text (the paid Aspose.Pdf library): the text absorber filled by
' Page.Accept (PdfPig), and the font/state types the text stamp uses.
Namespace Aspose.Pdf.Text

    Public Class TextAbsorber
        Public Property ExtractionOptions As New TextExtractionOptions(TextExtractionOptions.TextFormattingMode.Pure)
        Public Property Text As String = ""
    End Class

    Public Class TextExtractionOptions
        Public Enum TextFormattingMode
            Pure
            Raw
            Flatten
        End Enum

        Public Sub New(formattingMode As TextFormattingMode)
            Me.FormattingMode = formattingMode
        End Sub

        Public Property FormattingMode As TextFormattingMode
    End Class

    Public Class TextState
        Public Property Font As Font
        Public Property FontSize As Double = 14
        Public Property ForegroundColor As Color = Color.FromRgb(System.Drawing.Color.Black)
    End Class

    ' A font by family name; drawing maps every family to DejaVu Sans (see FontResolver.vb).
    Public Class Font
        Friend Sub New(fontName As String)
            Me.FontName = fontName
        End Sub

        Public ReadOnly Property FontName As String
    End Class

    Public NotInheritable Class FontRepository
        Public Shared Function FindFont(fontName As String) As Font
            Return New Font(fontName)
        End Function
    End Class

End Namespace
