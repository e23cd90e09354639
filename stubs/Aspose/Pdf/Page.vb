' Stand-in for Aspose.Pdf.Page and Aspose.Pdf.PageCollection (the paid Aspose.Pdf library): the
' pages of the PDFsharp document behind a Document, addressed by position (1-based).
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Namespace Aspose.Pdf

    ''' <summary>
    ''' Pages are kept as wrappers that hold only their owner Document and a zero-based index, so
    ''' every read goes through the owner's Doc and every change goes through Edit(), which drops
    ''' the owner's cached bytes, import copy and PdfPig copy. Each Add appends one PDFsharp page
    ''' and one wrapper with the next index.
    ''' </summary>
    Public Class PageCollection
        Implements IEnumerable(Of Page)

        Private ReadOnly _owner As Document
        Private ReadOnly _items As New List(Of Page)

        Friend Sub New(owner As Document, count As Integer)
            _owner = owner
            For i = 0 To count - 1
                _items.Add(New Page(owner, i))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Page
            Get
                If index < 1 OrElse index > _items.Count Then Throw New IndexOutOfRangeException($"Page {index} is out of range 1..{_items.Count}.")
                Return _items(index - 1)
            End Get
        End Property

        ' A new blank page, sized from the document's PageInfo.
        Public Function Add() As Page
            Dim p = _owner.Edit().AddPage()
            p.MediaBox = New PdfRectangle(New XPoint(0, 0), New XSize(_owner.PageInfo.Width, _owner.PageInfo.Height))
            Return Append()
        End Function

        ' A copy of a page of this or another document.
        Public Function Add(page As Page) As Page
            Dim src = page.Owner.ImportCopy().Pages(page.Index)
            _owner.Edit().AddPage(src)
            Return Append()
        End Function

        Public Sub Add(pages As PageCollection)
            For Each p In pages.ToList()
                Add(p)
            Next
        End Sub

        Private Function Append() As Page
            _items.Add(New Page(_owner, _items.Count))
            Return _items(_items.Count - 1)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Page) Implements IEnumerable(Of Page).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public Class Page
        Implements IDisposable

        Friend ReadOnly Owner As Document
        Friend ReadOnly Index As Integer
        Private _info As PageInfo

        Friend Sub New(owner As Document, index As Integer)
            Me.Owner = owner
            Me.Index = index
        End Sub

        ' The PDFsharp page, for reading.
        Friend ReadOnly Property P As PdfPage
            Get
                Return Owner.Doc.Pages(Index)
            End Get
        End Property

        ' The PDFsharp page, for changing it.
        Friend Function EditPage() As PdfPage
            Return Owner.Edit().Pages(Index)
        End Function

        Public ReadOnly Property Number As Integer
            Get
                Return Index + 1
            End Get
        End Property

        Public Property Rotate As Rotation
            Get
                Return CType(((P.Rotate Mod 360 + 360) Mod 360) \ 90, Rotation)
            End Get
            Set(value As Rotation)
                EditPage().Rotate = CInt(value) * 90
            End Set
        End Property

        Public ReadOnly Property Rect As Rectangle
            Get
                Dim b = P.MediaBox
                Return New Rectangle(b.X1, b.Y1, b.X2, b.Y2)
            End Get
        End Property

        Public ReadOnly Property PageInfo As PageInfo
            Get
                If _info Is Nothing Then _info = New PageInfo(Me)
                Return _info
            End Get
        End Property

        Friend Sub Resize(width As Double, height As Double)
            Dim pg = EditPage(), b = pg.MediaBox
            pg.MediaBox = New PdfRectangle(New XPoint(b.X1, b.Y1), New XSize(width, height))
        End Sub

        ' Puts this page's text into the absorber. All formatting modes give the text in content
        ' order, one line of the page per line, lines separated by CRLF.
        Public Sub Accept(absorber As Text.TextAbsorber)
            Dim t = UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor.ContentOrderTextExtractor.GetText(Owner.Pig().GetPage(Number), False)
            absorber.Text = String.Join(vbCrLf, t.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None))
        End Sub

        Public Sub AddStamp(stamp As Stamp)
            stamp.Put(Me)
        End Sub

        ' Nothing is held per page.
        Public Sub FreeMemory()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
