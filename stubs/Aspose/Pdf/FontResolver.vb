' Font source for the Aspose.Pdf stand-in (the paid Aspose.Pdf library): PDFsharp draws text only
' through a font resolver; every family name is served from Debian's DejaVu Sans files.
Imports PdfSharp.Fonts

Namespace Aspose.Pdf

    Friend Class DejaVuFontResolver
        Implements IFontResolver

        Private Const Folder As String = "/usr/share/fonts/truetype/dejavu/"
        Private Shared ReadOnly Gate As New Object()

        ' Installs the resolver before the first drawing, unless one is installed already.
        Friend Shared Sub Ensure()
            SyncLock Gate
                If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New DejaVuFontResolver()
            End SyncLock
        End Sub

        Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo("DejaVuSans" & If(bold OrElse italic, "-", "") & If(bold, "Bold", "") & If(italic, "Oblique", ""))
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Return File.ReadAllBytes(Folder & faceName & ".ttf")
        End Function
    End Class

End Namespace
