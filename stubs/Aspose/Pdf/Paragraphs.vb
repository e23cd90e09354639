' Stand-in for Aspose.Pdf's page paragraphs and Image (the paid Aspose.Pdf library). Compile-only:
' the members exist so the program builds, and they throw until a later stand-in does the work.
Namespace Aspose.Pdf

    Partial Public Class Page
        Public ReadOnly Property Paragraphs As New Paragraphs()
    End Class

    Public Class Paragraphs
        Public Sub Add(paragraph As Image)
            Throw New NotSupportedException("not in this stand-in yet")
        End Sub
    End Class

    Public Class Image
        Public Property ImageStream As Stream
        Public Property HorizontalAlignment As HorizontalAlignment
        Public Property VerticalAlignment As VerticalAlignment
    End Class

End Namespace
