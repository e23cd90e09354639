' Stand-in for Aspose.Slides (Presentation, LoadOptions, SlideCollection, DocumentProperties and
' Export.SaveFormat/PdfOptions/PdfTextCompression/PdfCompliance). A .pptx is read with
' DocumentFormat.OpenXml, a .ppt with NPOI; slides are saved to PDF by Debian's LibreOffice
' (soffice) and the chosen ones kept with PDFsharp.
Imports Stubs.Office

Namespace Aspose.Slides

    Public Class LoadOptions
        Public Property Password As String
    End Class

    Public Class SlideCollection
        Private ReadOnly m_count As Func(Of Integer)

        Friend Sub New(count As Func(Of Integer))
            m_count = count
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_count()
            End Get
        End Property
    End Class

    Public Class DocumentProperties
        Public Property Title As String
        Public Property Author As String
        Public Property Subject As String
        Public Property Keywords As String
        Public Property Comments As String
        Public Property Category As String
        Public Property ContentStatus As String
        Public Property Manager As String
        Public Property PresentationFormat As String
        Public Property LastSavedBy As String
        Public Property CreatedTime As DateTime
        Public Property LastSavedTime As DateTime
        Public Property LastPrinted As DateTime
    End Class

    Public Class Presentation
        Implements IDisposable
        Private m_file As Byte(), m_ext As String, m_count As Integer = -1

        Public Sub New(file As String)
            Me.New(file, Nothing)
        End Sub

        Public Sub New(file As String, loadOptions As LoadOptions)
            If Not IO.File.Exists(file) Then Throw New FileNotFoundException("File not found: " & file, file)
            Slides = New SlideCollection(AddressOf CountSlides)
            DocumentProperties = New DocumentProperties()
            Dim password = If(loadOptions Is Nothing, Nothing, loadOptions.Password)
            Dim props As List(Of KeyValuePair(Of String, Object))
            Try
                m_file = OfficeFile.Decrypt(IO.File.ReadAllBytes(file), password)
                If OfficeFile.IsZip(m_file) Then
                    Using p = DocumentFormat.OpenXml.Packaging.PresentationDocument.Open(New MemoryStream(m_file), False)
                        Dim ids = p.PresentationPart.Presentation.SlideIdList
                        m_count = If(ids Is Nothing, 0, ids.ChildElements.Count)
                        props = OfficeFile.PackageProps(p, p.ExtendedFilePropertiesPart)
                    End Using
                    m_ext = ".pptx"
                ElseIf OfficeFile.IsOle(m_file) Then
                    Dim fs = OfficeFile.Ole(m_file)
                    If Not fs.Root.HasEntry("PowerPoint Document") Then Throw New InvalidDataException("No PowerPoint document stream.")
                    ' An encrypted .ppt is refused here even with the right password, while
                    ' Aspose.Slides opens it when LoadOptions.Password is correct.
                    If fs.Root.HasEntry("EncryptedSummary") Then Throw OfficeFile.PasswordError(password, "This password-protected PowerPoint 97-2003 presentation cannot be decrypted.")
                    props = OfficeFile.OleProps(fs)
                    m_ext = ".ppt"
                Else
                    Throw New InvalidDataException("Not a .pptx or .ppt file.")
                End If
            Catch ex As Exception When Not TypeOf ex Is PasswordException
                Throw OfficeFile.Damaged(ex)
            End Try
            For Each kv In props
                Dim prop = GetType(DocumentProperties).GetProperty(kv.Key)
                If prop IsNot Nothing Then prop.SetValue(DocumentProperties, If(prop.PropertyType Is GetType(DateTime), CDate(kv.Value), CStr(kv.Value)))
            Next
        End Sub

        Public ReadOnly Property Slides As SlideCollection
        Public ReadOnly Property DocumentProperties As DocumentProperties

        ' A .ppt is counted on its PDF (hidden slides included).
        Private Function CountSlides() As Integer
            If m_count < 0 Then m_count = OfficeFile.OpenPdf(ToPdf(New Export.PdfOptions())).PageCount
            Return m_count
        End Function

        Private Function ToPdf(options As Export.PdfOptions) As Byte()
            Dim filter = String.Format("pdf:impress_pdf_Export:{{""ExportHiddenSlides"":{{""type"":""boolean"",""value"":""true""}}," &
                                       """Quality"":{{""type"":""long"",""value"":""{0}""}},""SelectPdfVersion"":{{""type"":""long"",""value"":""{1}""}}}}",
                                       Math.Max(1, Math.Min(100, CInt(options.JpegQuality))), If(options.Compliance = Export.PdfCompliance.Pdf15, 15, 0))
            Try
                Return SOffice.ConvertBytes(m_file, m_ext, filter)
            Catch ex As IOException
                Throw OfficeFile.Damaged(ex)
            End Try
        End Function

        ''' <summary>Saves the given slides (numbered from 1, in the given order) as a PDF.</summary>
        Public Sub Save(fname As String, slides As Integer(), format As Export.SaveFormat, options As Export.PdfOptions)
            If slides Is Nothing Then Throw New ArgumentNullException("slides")
            options = If(options, New Export.PdfOptions())
            Dim count = Me.Slides.Count
            For Each n In slides
                If n < 1 OrElse n > count Then Throw New ArgumentOutOfRangeException("slides", n, String.Format("Slide number {0} is outside 1..{1}.", n, count))
            Next
            Dim pdf = OfficeFile.OpenPdf(ToPdf(options))
            ' Pages are picked by slide number, so in this stub a layout whose page count differs
            ' from the slide count is an error, a failure Aspose.Slides does not have.
            If pdf.PageCount <> count Then Throw New InvalidOperationException(String.Format("{0} slides were laid out on {1} pages.", count, pdf.PageCount))
            File.WriteAllBytes(fname, OfficeFile.SavePdf(slides.Select(Function(n) pdf.Pages(n - 1)), If(options.Compliance = Export.PdfCompliance.Pdf15, 15, 0),
                                                          options.TextCompression = Export.PdfTextCompression.Flate))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_file = Nothing
        End Sub

    End Class

End Namespace

Namespace Aspose.Slides.Export

    Public Enum SaveFormat
        Pdf
    End Enum

    Public Enum PdfTextCompression
        None
        Flate
    End Enum

    ''' <summary>
    ''' Only Pdf15 exists here; the PdfCompliance of Aspose.Slides has many more levels, PDF/A ones
    ''' among them.
    ''' </summary>
    Public Enum PdfCompliance
        Pdf15
    End Enum

    Public Class PdfOptions
        ''' <summary>JPEG quality (1-100) of pictures.</summary>
        Public Property JpegQuality As Byte = 90
        ''' <summary>Accepted; LibreOffice keeps metafiles as vector graphics.</summary>
        Public Property SaveMetafilesAsPng As Boolean
        Public Property TextCompression As PdfTextCompression = PdfTextCompression.Flate
        Public Property Compliance As PdfCompliance = PdfCompliance.Pdf15
    End Class

End Namespace
