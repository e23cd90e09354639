' Stand-in for Aspose.Words (Document, Node, CompositeNode, DocumentBase, NodeCollection,
' LoadOptions, SaveFormat, ImportFormatMode, Properties). A document is laid out to PDF by Debian's
' LibreOffice (soffice) when first needed; each child node of a document is one laid-out page,
' carried as a one-page PDF, and a document made of imported nodes saves as a PDF of those pages
' (PDFsharp). Loading checks the file: .docx with DocumentFormat.OpenXml, .doc with NPOI, .rtf by
' its header.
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

    ''' <summary>One laid-out page; its one-page PDF is cut from the source's layout when first needed.</summary>
    Friend NotInheritable Class PageNode
        Inherits Node
        Private m_pdf As Byte()
        Private ReadOnly m_source As Document, m_index As Integer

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
        Inherits ObjectModel.ReadOnlyCollection(Of Node)
        Friend Sub New(list As List(Of Node))
            MyBase.New(list)
        End Sub
    End Class

    Public MustInherit Class CompositeNode
        Inherits Node
        Friend ReadOnly m_children As New List(Of Node)

        ''' <summary>Makes the children when first needed (discard: they are about to be removed).</summary>
        Friend Overridable Sub EnsureChildren(discard As Boolean)
        End Sub

        Friend Overridable Sub ChildrenChanged()
        End Sub

        Public ReadOnly Property ChildNodes As NodeCollection
            Get
                EnsureChildren(False)
                Return New NodeCollection(m_children)
            End Get
        End Property

        Public Sub RemoveAllChildren()
            EnsureChildren(True)
            m_children.Clear()
            ChildrenChanged()
        End Sub

        Public Function AppendChild(newChild As Node) As Node
            If newChild Is Nothing Then Throw New ArgumentNullException("newChild")
            If newChild.Document IsNot Me.Document Then Throw New ArgumentException("The newChild node was created from a different document.")
            EnsureChildren(False)
            m_children.Add(newChild)
            ChildrenChanged()
            Return newChild
        End Function
    End Class

    Public MustInherit Class DocumentBase
        Inherits CompositeNode

        ''' <summary>Copies a child node (page) of another document for AppendChild.</summary>
        Public Function ImportNode(srcNode As Node, isImportChildren As Boolean, importFormatMode As ImportFormatMode) As Node
            ' Only pages can be imported, and isImportChildren and importFormatMode are ignored
            ' because the page is copied whole as its PDF. Aspose.Words imports any node and
            ' honours both arguments.
            Dim page = TryCast(srcNode, PageNode)
            If page Is Nothing Then Throw New NotSupportedException("Only the child nodes (pages) of a document can be imported.")
            Return New PageNode(Me, page.Pdf)
        End Function
    End Class

    Public Class Document
        Inherits DocumentBase
        Private m_file As Byte(), m_ext As String    ' the loaded file (decrypted) and its kind
        Private m_layout As Byte(), m_reader As PdfSharp.Pdf.PdfDocument
        Private m_filled, m_changed As Boolean
        Private ReadOnly m_props As New List(Of Properties.DocumentProperty)

        ''' <summary>An empty document.</summary>
        Public Sub New()
            ' A new document has no child nodes here, whereas Aspose.Words starts a new Document
            ' with one section holding an empty paragraph.
            m_owner = Me
            m_filled = True
        End Sub

        Public Sub New(fileName As String)
            Me.New(fileName, Nothing)
        End Sub

        Public Sub New(fileName As String, loadOptions As LoadOptions)
            Me.New()
            If Not File.Exists(fileName) Then Throw New FileNotFoundException("File not found: " & fileName, fileName)
            Load(File.ReadAllBytes(fileName), loadOptions)
        End Sub

        Public Sub New(stream As Stream)
            Me.New(stream, Nothing)
        End Sub

        Public Sub New(stream As Stream, loadOptions As LoadOptions)
            Me.New()
            Load(OfficeFile.ReadAll(stream), loadOptions)
        End Sub

        Private Sub Load(data As Byte(), loadOptions As LoadOptions)
            Dim password = If(loadOptions Is Nothing, Nothing, loadOptions.Password)
            Dim props As List(Of KeyValuePair(Of String, Object))
            Try
                data = OfficeFile.Decrypt(data, password)
                If OfficeFile.IsZip(data) Then
                    Using w = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(New MemoryStream(data), False)
                        If w.MainDocumentPart.Document.Body Is Nothing Then Throw New InvalidDataException("No document body.")
                        props = OfficeFile.PackageProps(w, w.ExtendedFilePropertiesPart)
                    End Using
                    m_ext = ".docx"
                ElseIf OfficeFile.IsOle(data) Then
                    Dim fs = OfficeFile.Ole(data), fib(11) As Byte
                    Using s = fs.CreateDocumentInputStream("WordDocument")
                        ' Right after this check, an encrypted .doc is refused even with the right
                        ' password, whereas Aspose.Words opens it when LoadOptions.Password is
                        ' correct.
                        If s.Read(fib, 0, 12) < 12 OrElse fib(0) <> &HEC OrElse fib(1) <> &HA5 Then Throw New InvalidDataException("No Word document stream.")
                    End Using
                    ' fEncrypted: LibreOffice cannot be handed a password.
                    If (fib(11) And 1) <> 0 Then Throw OfficeFile.PasswordError(password, "This password-protected Word 97-2003 document cannot be decrypted.")
                    props = OfficeFile.OleProps(fs)
                    m_ext = ".doc"
                ElseIf OfficeFile.StartsWith(data, &H7B, &H5C, &H72, &H74, &H66) Then ' {\rtf
                    props = New List(Of KeyValuePair(Of String, Object))
                    Dim names As New Dictionary(Of String, String) From {{"title", "Title"}, {"subject", "Subject"}, {"author", "Author"},
                        {"keywords", "Keywords"}, {"doccomm", "Comments"}, {"category", "Category"}, {"operator", "LastSavedBy"}}
                    For Each m As Match In Regex.Matches(Text.Encoding.GetEncoding(28591).GetString(data, 0, Math.Min(data.Length, 65536)),
                                                         "\{\\(title|subject|author|keywords|doccomm|category|operator) ?([^{}\\]*)\}")
                        OfficeFile.AddProp(props, names(m.Groups(1).Value), m.Groups(2).Value.Trim())
                    Next
                    m_ext = ".rtf"
                Else
                    Throw New InvalidDataException("Not a .docx, .doc or .rtf file.")
                End If
            Catch ex As Exception When Not TypeOf ex Is PasswordException
                Throw OfficeFile.Damaged(ex)
            End Try
            m_props.AddRange(props.Select(Function(kv) New Properties.DocumentProperty(kv.Key, kv.Value)))
            m_file = data
            m_filled = False
        End Sub

        ''' <summary>The built-in properties the file has (title, author, dates, ...).</summary>
        Public ReadOnly Property BuiltInDocumentProperties As Properties.BuiltInDocumentProperties
            Get
                ' Only the properties found in the file are listed, read-only and by position.
                ' Aspose.Words offers named members such as Author and Title that can be set.
                Return New Properties.BuiltInDocumentProperties(m_props)
            End Get
        End Property

        ''' <summary>Pages of the laid-out document (of its child nodes, once they are changed).</summary>
        Public ReadOnly Property PageCount As Integer
            Get
                Return If(m_file Is Nothing OrElse m_changed, ChildNodes.Count, Layout().PageCount)
            End Get
        End Property

        Private Function Layout() As PdfSharp.Pdf.PdfDocument
            If m_reader Is Nothing Then
                Try
                    m_layout = SOffice.ConvertBytes(m_file, m_ext, "pdf")
                    m_reader = OfficeFile.OpenPdf(m_layout)
                Catch ex As IOException ' soffice could not convert it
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
            ' Child nodes are laid-out pages here, while in Aspose.Words the children of a
            ' Document are Section nodes.
            If Not discard Then m_children.AddRange(Enumerable.Range(0, Layout().PageCount).Select(Function(i) New PageNode(Me, Nothing, Me, i)))
        End Sub

        Friend Overrides Sub ChildrenChanged()
            m_changed = True
        End Sub

        Public Sub Save(fileName As String, saveFormat As SaveFormat)
            File.WriteAllBytes(fileName, Render(saveFormat))
        End Sub

        Public Sub Save(stream As Stream, saveFormat As SaveFormat)
            Dim data = Render(saveFormat)
            stream.Write(data, 0, data.Length)
        End Sub

        Private Function Render(fmt As SaveFormat) As Byte()
            Dim loaded = m_file IsNot Nothing AndAlso Not m_changed
            If fmt = SaveFormat.Pdf AndAlso loaded Then Layout() : Return m_layout
            If fmt = SaveFormat.Pdf Then Return OfficeFile.SavePdf(m_children.Select(Function(n) OfficeFile.OpenPdf(DirectCast(n, PageNode).Pdf).Pages(0)))
            If Not loaded Then Throw New NotSupportedException("Only a loaded, unchanged document can be saved as RTF.")
            Return If(m_ext = ".rtf", m_file, SOffice.ConvertBytes(m_file, m_ext, "rtf"))
        End Function

    End Class

End Namespace

Namespace Aspose.Words.Properties

    Public Class DocumentProperty
        Friend Sub New(name As String, value As Object)
            Me.Name = name : Me.Value = value
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object
    End Class

    Public Class BuiltInDocumentProperties
        Inherits ObjectModel.ReadOnlyCollection(Of DocumentProperty)
        Friend Sub New(list As List(Of DocumentProperty))
            MyBase.New(list)
        End Sub
    End Class

End Namespace
