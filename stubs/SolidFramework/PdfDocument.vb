' Stand-in for SolidFramework.Pdf.PdfDocument. Compile-only: the program only declares a field of
' this type.
Namespace SolidFramework.Pdf

    Public Class PdfDocument
    End Class

End Namespace
