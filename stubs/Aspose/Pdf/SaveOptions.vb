' Stand-in for Aspose.Pdf's save options and Document.Save(path, SaveOptions) (the paid Aspose.Pdf
' library): Word and PowerPoint through LibreOffice's PDF import (stubs/Office/SOffice.vb), Excel
' from PdfPig's words (NPOI for XLSX), HTML from pdftoppm's page images and PdfPig's text.
Imports <xmlns:office="urn:oasis:names:tc:opendocument:xmlns:office:1.0">
Imports <xmlns:text="urn:oasis:names:tc:opendocument:xmlns:text:1.0">
Imports <xmlns:draw="urn:oasis:names:tc:opendocument:xmlns:drawing:1.0">
Imports <xmlns:svg="urn:oasis:names:tc:opendocument:xmlns:svg-compatible:1.0">
Imports <xmlns:style="urn:oasis:names:tc:opendocument:xmlns:style:1.0">
Imports <xmlns:fo="urn:oasis:names:tc:opendocument:xmlns:xsl-fo-compatible:1.0">
Imports <xmlns:ss="urn:schemas-microsoft-com:office:spreadsheet">
Imports Word = UglyToad.PdfPig.Content.Word

Namespace Aspose.Pdf

    ''' <summary>
    ''' Only TotalProgress is defined here, and it is the only type this stub reports. Aspose's
    ''' ProgressEventType also has per-page event types.
    ''' </summary>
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

        Friend MustOverride Sub Write(doc As Document, path As String)

        Protected Sub Report(value As Integer, max As Integer)
            If CustomProgressHandler IsNot Nothing Then CustomProgressHandler.Invoke(New ProgressInfo With {.EventType = ProgressEventType.TotalProgress, .Value = value, .MaxValue = max})
        End Sub

        ' The words of a page in lines, top to bottom, each line left to right.
        Protected Shared Function TextLines(page As UglyToad.PdfPig.Content.Page) As List(Of List(Of Word))
            Dim lines As New List(Of List(Of Word))
            For Each w In page.GetWords().Where(Function(x) x.Text.Trim() <> "").OrderByDescending(Function(x) x.BoundingBox.Bottom)
                Dim line = lines.FirstOrDefault(Function(l) Math.Abs(l(0).BoundingBox.Bottom - w.BoundingBox.Bottom) < Math.Max(1, l(0).BoundingBox.Height / 2))
                If line Is Nothing Then
                    line = New List(Of Word)
                    lines.Add(line)
                End If
                line.Add(w)
            Next
            lines.ForEach(Sub(l) l.Sort(Function(a, b) a.BoundingBox.Left.CompareTo(b.BoundingBox.Left)))
            Return lines
        End Function
    End Class

    Partial Public Class Document
        Public Sub Save(path As String, options As SaveOptions)
            options.Write(Me, path)
        End Sub
    End Class

    Public Class DocSaveOptions
        Inherits SaveOptions

        ''' <summary>
        ''' Aspose's RecognitionMode also has EnhancedFlow, which this stub lacks. In Textbox mode,
        ''' LibreOffice's page-anchored frames are written as they are.
        ''' </summary>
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

        ' LibreOffice imports each piece of text as a page-anchored text frame (flat ODT). In Flow
        ' mode the frames' paragraphs become body text, a page's lines in order, each PDF page
        ' starting on a new page; then LibreOffice writes DOCX or DOC.
        Friend Overrides Sub Write(doc As Document, path As String)
            Report(0, 3)
            Dim x = XDocument.Load(New MemoryStream(Stubs.Office.SOffice.ConvertBytes(doc.PlainBytes(), ".pdf", "fodt", "writer_pdf_import")), LoadOptions.PreserveWhitespace)
            Report(1, 3)
            If Mode = RecognitionMode.Flow Then Flow(x, doc.Pages.Count)
            Report(2, 3)
            Dim ms As New MemoryStream()
            x.Save(ms, System.Xml.Linq.SaveOptions.DisableFormatting)
            File.WriteAllBytes(path, Stubs.Office.SOffice.ConvertBytes(ms.ToArray(), ".fodt", If(Format = DocFormat.Doc, "doc", "docx")))
            Report(3, 3)
        End Sub

        Private Shared Sub Flow(x As XDocument, pageCount As Integer)
            Dim body = x.Root.<office:body>.<office:text>.Single()
            x.Root.<office:automatic-styles>.Single().Add(<style:style style:name="PdfPageBreak" style:family="paragraph"><style:paragraph-properties fo:break-before="page"/></style:style>)
            Dim frames = body.<draw:frame>.Where(Function(f) f.@<text:anchor-type> = "page" AndAlso f.<draw:text-box>.Any()).ToList()
            frames.ForEach(Sub(f) f.Remove())
            Dim flowed As New List(Of XElement)
            For pageNo = 1 To Math.Max(1, pageCount)
                Dim n = pageNo, first = flowed.Count, lastY = Double.NaN
                For Each f In frames.Where(Function(e) Val(e.@<text:anchor-page-number>) = n).OrderBy(Function(e) Math.Round(Val(e.@svg:y), 2)).ThenBy(Function(e) Val(e.@svg:x))
                    Dim y = Val(f.@svg:y), paras = f.<draw:text-box>.<text:p>.ToList()
                    ' A frame on the line of the one before joins its paragraph.
                    If flowed.Count > first AndAlso paras.Count = 1 AndAlso Math.Abs(y - lastY) < 0.05 Then
                        flowed.Last().Add(" ", paras(0).Nodes())
                    Else
                        flowed.AddRange(paras.Select(Function(p) New XElement(p)))
                    End If
                    lastY = y
                Next
                If pageNo > 1 Then
                    If flowed.Count = first Then flowed.Add(<text:p/>)
                    Dim breaks = flowed(first)
                    breaks.@<text:style-name> = "PdfPageBreak"
                End If
            Next
            Dim decls = body.<text:sequence-decls>.FirstOrDefault()
            If decls Is Nothing Then body.AddFirst(flowed) Else decls.AddAfterSelf(flowed)
        End Sub
    End Class

    Public Class ExcelSaveOptions
        Inherits SaveOptions

        ''' <summary>
        ''' Only two output formats exist here. Aspose's ExcelSaveOptions also offers others, such
        ''' as CSV and ODS.
        ''' </summary>
        Public Enum ExcelFormat
            XMLSpreadSheet2003
            XLSX
        End Enum

        Public Property Format As ExcelFormat

        ' A worksheet per page, a row per line of text, a cell per word.
        Friend Overrides Sub Write(doc As Document, path As String)
            Dim pages = doc.Pig().GetPages().Select(Function(p) TextLines(p).Select(Function(l) l.Select(Function(w) w.Text).ToList()).ToList()).ToList()
            If Format = ExcelFormat.XMLSpreadSheet2003 Then
                Dim x = <?xml version="1.0"?>
                        <?mso-application progid="Excel.Sheet"?>
                        <ss:Workbook>
                            <%= pages.Select(Function(rows, i) <ss:Worksheet ss:Name=<%= "Sheet" & (i + 1) %>><ss:Table>
                                                                   <%= rows.Select(Function(r) <ss:Row><%= r.Select(Function(c) <ss:Cell><ss:Data ss:Type="String"><%= c %></ss:Data></ss:Cell>) %></ss:Row>) %>
                                                               </ss:Table></ss:Worksheet>) %>
                        </ss:Workbook>
                x.Save(path)
            Else
                Dim book As New NPOI.XSSF.UserModel.XSSFWorkbook()
                For i = 0 To pages.Count - 1
                    Dim sheet = book.CreateSheet("Sheet" & (i + 1))
                    For r = 0 To pages(i).Count - 1
                        Dim row = sheet.CreateRow(r)
                        For c = 0 To pages(i)(r).Count - 1
                            row.CreateCell(c).SetCellValue(pages(i)(r)(c))
                        Next
                    Next
                    Report(i + 1, pages.Count)
                Next
                Using fs As New FileStream(path, FileMode.Create)
                    book.Write(fs)
                End Using
            End If
            Report(1, 1)
        End Sub
    End Class

    Public Class PptxSaveOptions
        Inherits SaveOptions

        ' A slide per page, by LibreOffice's Impress PDF import.
        Friend Overrides Sub Write(doc As Document, path As String)
            Report(0, 1)
            File.WriteAllBytes(path, Stubs.Office.SOffice.ConvertBytes(doc.PlainBytes(), ".pdf", "pptx", "impress_pdf_import"))
            Report(1, 1)
        End Sub
    End Class

    Public Class HtmlSaveOptions
        Inherits SaveOptions

        Public Enum PartsEmbeddingModes
            EmbedAllIntoHtml
        End Enum

        Public Enum RasterImagesSavingModes
            AsEmbeddedPartsOfPngPageBackground
        End Enum

        ''' <summary>
        ''' Write reads neither mode. It always embeds everything into one HTML file with PNG page
        ''' backgrounds, whereas Aspose's enums also offer other embedding and image modes.
        ''' </summary>
        Public Property PartsEmbeddingMode As PartsEmbeddingModes
        Public Property RasterImagesSavingMode As RasterImagesSavingModes

        ' One file: each page's rendering (96 dpi, so a PDF point is 4/3 of a CSS pixel) as an
        ' embedded PNG background, its lines of text laid over it, transparent and selectable.
        Friend Overrides Sub Write(doc As Document, path As String)
            Dim pages As New List(Of XElement), count = doc.Pages.Count
            For n = 1 To count
                Dim png = Poppler.Render(doc.Pages(n), 96), pg = doc.Pig().GetPage(n), k = 96 / 72
                Dim w, h As Integer
                Using img = System.Drawing.Image.FromStream(New MemoryStream(png))
                    w = img.Width : h = img.Height
                End Using
                pages.Add(<div style=<%= $"position:relative;margin:8px auto;width:{w}px;height:{h}px;background:#fff url(data:image/png;base64,{Convert.ToBase64String(png)}) 0 0/100% 100% no-repeat" %>>
                              <%= TextLines(pg).Select(Function(l) <span style=<%= FormattableString.Invariant($"position:absolute;white-space:pre;color:transparent;left:{l(0).BoundingBox.Left * k:0.#}px;top:{(pg.Height - l.Max(Function(x) x.BoundingBox.Top)) * k:0.#}px;font-size:{l(0).Letters(0).PointSize * k:0.#}px") %>><%= String.Join(" ", l.Select(Function(x) x.Text)) %></span>) %>
                          </div>)
                Report(n, count)
            Next
            Dim html = <html><head><meta charset="utf-8"/><title><%= System.IO.Path.GetFileNameWithoutExtension(path) %></title></head>
                           <body style="margin:0;background:#888"><%= pages %></body></html>
            File.WriteAllText(path, "<!DOCTYPE html>" & vbLf & html.ToString())
        End Sub
    End Class

End Namespace
