' Stand-in for the Aspose.Pdf conversion, rendering, image and layout types (the paid Aspose.Pdf
' library). Compile-only: the members exist so the program builds, and they throw until a later
' stand-in does the work.
Namespace Aspose.Pdf

    Public Enum ProgressEventType
        TotalProgress
    End Enum

    Public Class ProgressInfo
        Public Property EventType As ProgressEventType
        Public Property Value As Integer
        Public Property MaxValue As Integer
    End Class

    Public Delegate Sub ProgressHandler(info As ProgressInfo)

    Public MustInherit Class SaveOptions
        Public Property CustomProgressHandler As ProgressHandler
    End Class

    Public Class DocSaveOptions
        Inherits SaveOptions

        Public Enum RecognitionMode
            Textbox
            Flow
        End Enum

        Public Enum DocFormat
            Doc
            DocX
        End Enum

        Public Property Mode As RecognitionMode
        Public Property Format As DocFormat
    End Class

    Public Class ExcelSaveOptions
        Inherits SaveOptions

        Public Enum ExcelFormat
            XMLSpreadSheet2003
            XLSX
        End Enum

        Public Property Format As ExcelFormat
    End Class

    Public Class PptxSaveOptions
        Inherits SaveOptions
    End Class

    Public Class HtmlSaveOptions
        Inherits SaveOptions

        Public Enum PartsEmbeddingModes
            EmbedAllIntoHtml
        End Enum

        Public Enum RasterImagesSavingModes
            AsEmbeddedPartsOfPngPageBackground
        End Enum

        Public Property PartsEmbeddingMode As PartsEmbeddingModes
        Public Property RasterImagesSavingMode As RasterImagesSavingModes
    End Class

    Partial Public Class Document
        Public Sub Save(path As String, options As SaveOptions)
            Throw New NotSupportedException("not in this stand-in yet")
        End Sub
    End Class

    Partial Public Class Page
        Public ReadOnly Property Resources As New Resources()
    End Class

    Public Class Resources
        Public ReadOnly Property Images As IEnumerable(Of XImage)
            Get
                Throw New NotSupportedException("not in this stand-in yet")
            End Get
        End Property
    End Class

    Public Class XImage
        Public Sub Save(stream As Stream, format As System.Drawing.Imaging.ImageFormat)
            Throw New NotSupportedException("not in this stand-in yet")
        End Sub
    End Class

End Namespace

Namespace Aspose.Pdf.Devices

    Public Class Resolution
        Public Sub New(dpi As Integer)
            Me.Dpi = dpi
        End Sub

        Public ReadOnly Property Dpi As Integer
    End Class

    Public MustInherit Class PageDevice
        Protected Sub New(resolution As Resolution)
            Me.Resolution = resolution
        End Sub

        Public ReadOnly Property Resolution As Resolution

        Public Sub Process(page As Page, outputFile As String)
            Throw New NotSupportedException("not in this stand-in yet")
        End Sub
    End Class

    Public Class BmpDevice
        Inherits PageDevice
        Public Sub New(resolution As Resolution)
            MyBase.New(resolution)
        End Sub
    End Class

    Public Class GifDevice
        Inherits PageDevice
        Public Sub New(resolution As Resolution)
            MyBase.New(resolution)
        End Sub
    End Class

    Public Class PngDevice
        Inherits PageDevice
        Public Sub New(resolution As Resolution)
            MyBase.New(resolution)
        End Sub
    End Class

    Public Class JpegDevice
        Inherits PageDevice

        Public Sub New(resolution As Resolution, quality As Integer)
            MyBase.New(resolution)
            Me.Quality = quality
        End Sub

        Public ReadOnly Property Quality As Integer
    End Class

End Namespace
