' Stand-in for Aspose.Words (Document, Node, CompositeNode, DocumentBase, NodeCollection,
' LoadOptions, SaveFormat, ImportFormatMode, Properties.DocumentProperty). A document is laid out
' to PDF by Debian's LibreOffice (soffice); each child node of a document is one laid-out page,
' carried as a one-page PDF, and a document made of imported nodes saves as a PDF of those pages
' (PDFsharp). Files are checked on loading with DocumentFormat.OpenXml (.docx), NPOI (.doc) or
' their header (.rtf).
Imports System.Text.RegularExpressions
Imports Stubs.Office

Namespace Aspose.Words

    Public Enum SaveFormat
        Pdf
        Rtf
    End Enum

    Public Enum ImportFormatMode
        KeepSourceFormatting
    End Enum

    Public Class LoadOptions
        Public Property Password As String
    End Class

    Public MustInherit Class Node
        Friend m_owner As DocumentBase

        ''' <summary>The document this node belongs to.</summary>
        Public ReadOnly Property Document As DocumentBase
            Get
                Return m_owner
            End Get
        End Property
    End Class

    ''' <summary>One laid-out page; its one-page PDF is cut from the owner's layout when first needed.</summary>
    Friend NotInheritable Class PageNode
        Inherits Node
        Private m_pdf As Byte()
        Private ReadOnly m_source As Document
        Private ReadOnly m_index As Integer

        Sub New(owner As DocumentBase, pdf As Byte(), Optional source As Document = Nothing, Optional index As Integer = 0)
            m_owner = owner : m_pdf = pdf : m_source = source : m_index = index
        End Sub

        Friend ReadOnly Property Pdf As Byte()
            Get
                If m_pdf Is Nothing Then m_pdf = m_source.CutPage(m_index)
                Return m_pdf
            End Get
        End Property
    End Class

    Public Class NodeCollection
        Implements IEnumerable(Of Node)
        Friend ReadOnly Items As New List(Of Node)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Node
            Get
                Return Items(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Node) Implements IEnumerable(Of Node).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public MustInherit Class CompositeNode
        Inherits Node
        Private ReadOnly m_children As New NodeCollection()

        ''' <summary>Fills the children when they are first needed (discard: they are about to be removed).</summary>
        Friend Overridable Sub EnsureChildren(discard As Boolean)
        End Sub

        Friend Overridable Sub ChildrenChanged()
        End Sub

        Public ReadOnly Property ChildNodes As NodeCollection
            Get
                EnsureChildren(False)
                Return m_children
            End Get
        End Property

        Public Sub RemoveAllChildren()
            EnsureChildren(True)
            m_children.Items.Clear()
            ChildrenChanged()
        End Sub

        Public Function AppendChild(newChild As Node) As Node
            If newChild Is Nothing Then Throw New ArgumentNullException("newChild")
            If newChild.Document IsNot Me.Document Then Throw New ArgumentException("The newChild node was created from a different document.")
            EnsureChildren(False)
            m_children.Items.Add(newChild)
            ChildrenChanged()
            Return newChild
        End Function
    End Class

    Public MustInherit Class DocumentBase
        Inherits CompositeNode

        ''' <summary>Copies a node (a page) of another document into this one; AppendChild then adds it.</summary>
        Public Function ImportNode(srcNode As Node, isImportChildren As Boolean, importFormatMode As ImportFormatMode) As Node
            Dim page = TryCast(srcNode, PageNode)
            If page Is Nothing Then Throw New NotSupportedException("Only the child nodes (pages) of a document can be imported.")
            Return New PageNode(Me, page.Pdf)
        End Function
    End Class

    Public Class Document
        Inherits DocumentBase
        Private m_file As Byte()         ' the loaded file (decrypted)
        Private m_ext As String          ' its kind: .docx, .doc or .rtf
        Private m_layout As Byte()       ' the whole file laid out as PDF
        Private m_reader As PdfSharp.Pdf.PdfDocument
        Private m_filled As Boolean      ' children made (or dropped)
        Private m_changed As Boolean     ' children removed or added
        Private ReadOnly m_props As New Properties.BuiltInDocumentProperties()

        ''' <summary>An empty document.</summary>
        Public Sub New()
            m_owner = Me
            m_filled = True
        End Sub

        Public Sub New(fileName As String)
            Me.New(fileName, Nothing)
        End Sub

        Public Sub New(fileName As String, loadOptions As LoadOptions)
            Me.New()
            If fileName Is Nothing Then Throw New ArgumentNullException("fileName")
            If Not File.Exists(fileName) Then Throw New FileNotFoundException("File not found: " & fileName, fileName)
            Load(File.ReadAllBytes(fileName), loadOptions)
        End Sub

        Public Sub New(stream As Stream)
            Me.New(stream, Nothing)
        End Sub

        Public Sub New(stream As Stream, loadOptions As LoadOptions)
            Me.New()
            If stream Is Nothing Then Throw New ArgumentNullException("stream")
            Load(OfficeFile.ReadAll(stream), loadOptions)
        End Sub

        Private Sub Load(data As Byte(), loadOptions As LoadOptions)
            Dim password = If(loadOptions Is Nothing, Nothing, loadOptions.Password)
            Try
                data = OfficeFile.Decrypt(data, password)
                If OfficeFile.IsZip(data) Then
                    Using w = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(New MemoryStream(data), False)
                        If w.MainDocumentPart.Document.Body Is Nothing Then Throw New InvalidDataException("No document body.")
                        m_props.AddRange(OfficeFile.PackageProps(w, w.ExtendedFilePropertiesPart))
                    End Using
                    m_ext = ".docx"
                ElseIf OfficeFile.IsOle(data) Then
                    Dim fs As New NPOI.POIFS.FileSystem.POIFSFileSystem(New MemoryStream(data))
                    Dim fib(11) As Byte
                    Using s = fs.CreateDocumentInputStream("WordDocument")
                        If s.Read(fib, 0, 12) < 12 OrElse fib(0) <> &HEC OrElse fib(1) <> &HA5 Then Throw New InvalidDataException("No Word document stream.")
                        ' fEncrypted (FIB flags at offset 10): LibreOffice is given no password.
                        If (fib(11) And 1) <> 0 Then
                            If String.IsNullOrEmpty(password) Then Throw OfficeFile.PasswordMissing()
                            Throw New PasswordException("This password-protected Word 97-2003 document cannot be decrypted.")
                        End If
                        m_props.AddRange(OfficeFile.OleProps(OfficeFile.OlePropertySet(fs, NPOI.HPSF.SummaryInformation.DEFAULT_STREAM_NAME),
                                                             OfficeFile.OlePropertySet(fs, NPOI.HPSF.DocumentSummaryInformation.DEFAULT_STREAM_NAME)))
                    End Using
                    m_ext = ".doc"
                ElseIf OfficeFile.StartsWith(data, AscW("{"c), AscW("\"c), AscW("r"c), AscW("t"c), AscW("f"c)) Then
                    m_props.AddRange(RtfProps(System.Text.Encoding.GetEncoding(28591).GetString(data, 0, Math.Min(data.Length, 65536))))
                    m_ext = ".rtf"
                Else
                    Throw New InvalidDataException("Not a .docx, .doc or .rtf file.")
                End If
            Catch ex As Exception When Not TypeOf ex Is PasswordException
                Throw OfficeFile.Damaged(ex)
            End Try
            m_file = data
            m_filled = False
        End Sub

        ' The \info group of an RTF file: {\title ..}, {\creatim\yr..\mo..} and so on.
        Private Shared Function RtfProps(rtf As String) As List(Of KeyValuePair(Of String, Object))
            Dim r As New List(Of KeyValuePair(Of String, Object))
            Dim names As New Dictionary(Of String, String) From {
                {"title", "Title"}, {"subject", "Subject"}, {"author", "Author"}, {"keywords", "Keywords"},
                {"doccomm", "Comments"}, {"category", "Category"}, {"operator", "LastSavedBy"},
                {"creatim", "CreatedTime"}, {"revtim", "LastSavedTime"}, {"printim", "LastPrinted"}}
            For Each m As Match In Regex.Matches(rtf, "\{\\(title|subject|author|keywords|doccomm|category|operator|creatim|revtim|printim)\b ?([^{}]*)\}")
                Dim key = m.Groups(1).Value, text = m.Groups(2).Value
                If key.EndsWith("tim") Then
                    Dim f = Regex.Matches(text, "\\(yr|mo|dy|hr|min)(\d+)").Cast(Of Match)().ToDictionary(Function(x) x.Groups(1).Value, Function(x) CInt(x.Groups(2).Value))
                    If f.ContainsKey("yr") AndAlso f.ContainsKey("mo") AndAlso f.ContainsKey("dy") Then
                        Try
                            OfficeFile.AddProp(r, names(key), New DateTime(f("yr"), f("mo"), f("dy"), If(f.ContainsKey("hr"), f("hr"), 0), If(f.ContainsKey("min"), f("min"), 0), 0))
                        Catch
                        End Try
                    End If
                Else
                    text = Regex.Replace(text, "\\'([0-9a-fA-F]{2})", Function(x) ChrW(System.Convert.ToInt32(x.Groups(1).Value, 16)))
                    text = Regex.Replace(text, "\\u(-?\d+)\??", Function(x) ChrW(CInt(x.Groups(1).Value) And &HFFFF))
                    text = Regex.Replace(text, "\\([\\{}])", "$1")
                    OfficeFile.AddProp(r, names(key), text.Trim())
                End If
            Next
            Return r
        End Function

        ''' <summary>Built-in properties the file has (title, author, dates, ...).</summary>
        Public ReadOnly Property BuiltInDocumentProperties As Properties.BuiltInDocumentProperties
            Get
                Return m_props
            End Get
        End Property

        ''' <summary>Pages of the laid-out document (of its child nodes, once they are changed).</summary>
        Public ReadOnly Property PageCount As Integer
            Get
                If m_file Is Nothing OrElse m_changed Then Return ChildNodes.Count
                Return Layout().PageCount
            End Get
        End Property

        Private Function Layout() As PdfSharp.Pdf.PdfDocument
            If m_reader Is Nothing Then
                Try
                    m_layout = SOffice.ConvertBytes(m_file, m_ext, "pdf")
                    m_reader = OfficeFile.OpenPdf(m_layout)
                Catch ex As Exception When Not TypeOf ex Is TimeoutException
                    Throw OfficeFile.Damaged(ex)
                End Try
            End If
            Return m_reader
        End Function

        Friend Function CutPage(index As Integer) As Byte()
            Return OfficeFile.SavePdf({Layout().Pages(index)})
        End Function

        Friend Overrides Sub EnsureChildren(discard As Boolean)
            If m_filled Then Return
            m_filled = True
            If discard Then Return
            For i = 0 To Layout().PageCount - 1
                ChildNodes.Items.Add(New PageNode(Me, Nothing, Me, i))
            Next
        End Sub

        Friend Overrides Sub ChildrenChanged()
            m_changed = True
        End Sub

        Public Sub Save(fileName As String, saveFormat As SaveFormat)
            Dim data = Render(saveFormat)
            File.WriteAllBytes(fileName, data)
        End Sub

        Public Sub Save(stream As Stream, saveFormat As SaveFormat)
            Dim data = Render(saveFormat)
            stream.Write(data, 0, data.Length)
        End Sub

        Private Function Render(saveFormat As SaveFormat) As Byte()
            Select Case saveFormat
                Case SaveFormat.Pdf
                    If m_file IsNot Nothing AndAlso Not m_changed Then Layout() : Return m_layout
                    Return OfficeFile.SavePdf(ChildNodes.Items.Select(Function(n) OfficeFile.OpenPdf(DirectCast(n, PageNode).Pdf).Pages(0)))
                Case SaveFormat.Rtf
                    If m_file Is Nothing OrElse m_changed Then Throw New NotSupportedException("Only a loaded, unchanged document can be saved as RTF.")
                    If m_ext = ".rtf" Then Return m_file
                    Return SOffice.ConvertBytes(m_file, m_ext, "rtf")
                Case Else
                    Throw New NotSupportedException("Save format " & saveFormat.ToString() & " is not supported.")
            End Select
        End Function

    End Class

End Namespace

Namespace Aspose.Words.Properties

    Public Class DocumentProperty
        Sub New(name As String, value As Object)
            Me.Name = name : Me.Value = value
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object
    End Class

    Public Class BuiltInDocumentProperties
        Implements IEnumerable(Of DocumentProperty)
        Private ReadOnly m_items As New List(Of DocumentProperty)

        Friend Sub AddRange(props As IEnumerable(Of KeyValuePair(Of String, Object)))
            For Each kv In props
                If Not m_items.Any(Function(p) p.Name = kv.Key) Then m_items.Add(New DocumentProperty(kv.Key, kv.Value))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of DocumentProperty) Implements IEnumerable(Of DocumentProperty).GetEnumerator
            Return m_items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_items.GetEnumerator()
        End Function
    End Class

End Namespace
