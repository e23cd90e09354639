' Stand-in for Aspose.Pdf.Document (the paid Aspose.Pdf library). The PDF is held and written by
' PDFsharp; PdfPig reads its text. Only the members the program calls are here.
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace Aspose.Pdf

    Partial Public Class Document
        Implements IDisposable

        ' PDFsharp can write a document only once. The state is therefore kept in _doc (editable)
        ' and/or _bytes (its last unencrypted serialisation, from which _doc is reopened on demand).
        Private _doc As PdfDocument
        Private _bytes As Byte()
        Private _import As PdfDocument
        Private _pig As UglyToad.PdfPig.PdfDocument
        Private _enc As Object() ' user password, owner password, privileges for the next save
        Private _info As DocumentInfo
        Private ReadOnly _source As Byte(), _password As String ' the file as given, for its info
        Public ReadOnly Property Pages As PageCollection
        Public ReadOnly Property PageInfo As New PageInfo()
        Public ReadOnly Property IsEncrypted As Boolean
        Public Property OptimizeSize As Boolean

        Public Sub New()
            _doc = New PdfDocument()
            Pages = New PageCollection(Me, 0)
        End Sub

        Public Sub New(path As String)
            Me.New(path, Nothing)
        End Sub

        Public Sub New(path As String, password As String)
            Me.New(File.ReadAllBytes(path), password)
        End Sub

        Public Sub New(stream As Stream)
            Me.New(stream, Nothing)
        End Sub

        Public Sub New(stream As Stream, password As String)
            Me.New(ReadAll(stream), password)
        End Sub

        Private Sub New(data As Byte(), password As String)
            Try
                _doc = Open(data, password, PdfDocumentOpenMode.Modify)
                IsEncrypted = _doc.SecurityHandler.Elements.ContainsKey("/Filter")
            Catch ex As PdfReaderException
                ' Opened with the user password (or none): PDFsharp edits only with the owner
                ' password, so the pages and the info are copied into a new document.
                Dim src = Open(data, password, PdfDocumentOpenMode.Import)
                _doc = New PdfDocument()
                For Each p As PdfPage In src.Pages
                    _doc.AddPage(p)
                Next
                For Each k In src.Info.Elements.Keys
                    If TypeOf src.Info.Elements(k) Is PdfString Then _doc.Info.Elements(k) = src.Info.Elements(k)
                Next
                IsEncrypted = True
            End Try
            _doc.SecurityHandler.SetEncryptionToNoneAndResetPasswords()
            _source = data
            _password = password
            Pages = New PageCollection(Me, _doc.PageCount)
            If _doc.PageCount > 0 Then
                PageInfo.Width = Pages(1).PageInfo.Width
                PageInfo.Height = Pages(1).PageInfo.Height
            End If
        End Sub

        Private Shared Function ReadAll(stream As Stream) As Byte()
            If stream.CanSeek Then stream.Position = 0
            Dim ms As New MemoryStream()
            stream.CopyTo(ms)
            Return ms.ToArray()
        End Function

        ' Opens with PDFsharp; a needed owner password is passed on as PDFsharp's own exception.
        Private Shared Function Open(data As Byte(), password As String, mode As PdfDocumentOpenMode) As PdfDocument
            Try
                Return PdfReader.Open(New MemoryStream(data), password, mode)
            Catch ex As PdfReaderException When ex.Message.Contains("owner password")
                Throw
            Catch ex As Exception When ex.Message.IndexOf("password", StringComparison.OrdinalIgnoreCase) >= 0
                Throw New UnauthorizedAccessException("Invalid password: the document is encrypted", ex)
            Catch ex As Exception
                Throw New InvalidDataException("The file is damaged or is not a valid PDF document", ex)
            End Try
        End Function

        ' The PDFsharp document, for reading.
        Friend ReadOnly Property Doc As PdfDocument
            Get
                If _doc Is Nothing Then _doc = PdfReader.Open(New MemoryStream(_bytes), PdfDocumentOpenMode.Modify)
                Return _doc
            End Get
        End Property

        ' The PDFsharp document, for changing it: the copies made for reading are dropped.
        Friend Function Edit() As PdfDocument
            Dim d = Doc
            _bytes = Nothing
            _import = Nothing
            If _pig IsNot Nothing Then _pig.Dispose()
            _pig = Nothing
            Return d
        End Function

        ' The current document as unencrypted PDF bytes.
        Friend Function PlainBytes() As Byte()
            If _bytes Is Nothing Then
                Compress(_doc, OptimizeSize)
                ' Optimised, no page gets the transparency group PDFsharp adds on writing.
                If OptimizeSize Then _doc.Options.ColorMode = PdfColorMode.Undefined
                Dim ms As New MemoryStream()
                _doc.Save(ms, False)
                _bytes = If(OptimizeSize, WithoutMetadata(ms.ToArray(), _doc), ms.ToArray())
                _doc = Nothing
            End If
            Return _bytes
        End Function

        ' A copy opened for PDFsharp's page import.
        Friend Function ImportCopy() As PdfDocument
            If _import Is Nothing Then _import = PdfReader.Open(New MemoryStream(PlainBytes()), PdfDocumentOpenMode.Import)
            Return _import
        End Function

        ' The current document opened with PdfPig.
        Friend Function Pig() As UglyToad.PdfPig.PdfDocument
            If _pig Is Nothing Then _pig = UglyToad.PdfPig.PdfDocument.Open(PlainBytes())
            Return _pig
        End Function

        Public ReadOnly Property Info As DocumentInfo
            Get
                ' Read from the file as given: PDFsharp sets ModDate when it opens a file for changes
                ' and rewrites Producer when it writes one.
                If _info Is Nothing Then _info = New DocumentInfo(If(_source Is Nothing, Doc.Info, Open(_source, _password, PdfDocumentOpenMode.Import).Info))
                Return _info
            End Get
        End Property

        Public Sub Decrypt()
            _enc = Nothing
        End Sub

        ' usePdf20 is not used: AES-128 is written as PDF 1.6 encryption.
        Public Sub Encrypt(userPassword As String, ownerPassword As String, privileges As Facades.DocumentPrivilege, algorithm As CryptoAlgorithm, usePdf20 As Boolean)
            _enc = {userPassword, ownerPassword, privileges}
        End Sub

        Public Sub Optimize()
            OptimizeSize = True
        End Sub

        Public Sub OptimizeResources(options As Optimization.OptimizationOptions)
            OptimizeSize = True
            Dim d = Edit()
            If options.RemovePrivateInfo Then
                d.Internals.Catalog.Elements.Remove("/PieceInfo")
                For Each p As PdfPage In d.Pages
                    p.Elements.Remove("/PieceInfo")
                Next
            End If
            Dim maxPx = 0.0
            For Each p As PdfPage In d.Pages
                maxPx = Math.Max(maxPx, Math.Max(p.MediaBox.Width, p.MediaBox.Height) / 72 * options.ImageCompressionOptions.MaxResolution)
            Next
            ' Soft masks stay as they are: their colour space must stay DeviceGray.
            Dim masks = d.Internals.GetAllObjects().OfType(Of PdfDictionary)().Select(Function(x) x.Elements.GetObject("/SMask")).ToList()
            For Each dict In d.Internals.GetAllObjects().OfType(Of PdfDictionary)()
                If options.ImageCompressionOptions.CompressImages AndAlso dict.Stream IsNot Nothing AndAlso $"{dict.Elements("/Subtype")}" = "/Image" AndAlso Not masks.Contains(dict) Then
                    Optimization.ImageCompressionOptions.Shrink(dict, options.ImageCompressionOptions, maxPx)
                End If
            Next
            ' Streams are (re)compressed on writing, and PDFsharp leaves out unreachable objects.
        End Sub

        ' Flate-compresses the unfiltered streams and, with all, recompresses the Flate ones. The
        ' zlib data is made here: PDFsharp's own leaves out the Adler-32 trailer under Mono.
        Private Shared Sub Compress(d As PdfDocument, all As Boolean)
            For Each dict In d.Internals.GetAllObjects().OfType(Of PdfDictionary)()
                If dict.Stream Is Nothing OrElse dict.Stream.Value Is Nothing Then Continue For
                Dim filter = dict.Elements("/Filter"), data = dict.Stream.Value
                Try
                    If filter Is Nothing Then
                        dict.Stream.Value = Zlib(data)
                        dict.Elements.SetName("/Filter", "/FlateDecode")
                    ElseIf all AndAlso $"{filter}" = "/FlateDecode" AndAlso Not dict.Elements.ContainsKey("/DecodeParms") Then
                        Dim raw As New MemoryStream()
                        Using z As New Compression.DeflateStream(New MemoryStream(data, 2, data.Length - 2), Compression.CompressionMode.Decompress)
                            z.CopyTo(raw)
                        End Using
                        Dim packed = Zlib(raw.ToArray())
                        If packed.Length <= data.Length + 4 Then dict.Stream.Value = packed
                    End If
                Catch ex As Exception
                    ' A stream that does not inflate is left as it is.
                End Try
            Next
        End Sub

        ' PDFsharp writes an XMP metadata stream of its own as the last object, just before the xref
        ' table: left out here, the catalog's reference blanked and the table one entry shorter.
        Private Shared Function WithoutMetadata(b As Byte(), d As PdfDocument) As Byte()
            Dim latin1 = System.Text.Encoding.GetEncoding(28591), s = latin1.GetString(b)
            Dim meta = d.Internals.Catalog.Elements.GetReference("/Metadata")
            Dim m = System.Text.RegularExpressions.Regex.Match(s, "startxref\s+(\d+)\s+%%EOF\s*$")
            If meta Is Nothing OrElse Not m.Success Then Return b
            Dim x = CInt(m.Groups(1).Value), n = meta.ObjectNumber
            Dim h = System.Text.RegularExpressions.Regex.Match(s.Substring(x), "^xref\s+0 (\d+)\s+")
            If Not h.Success OrElse CInt(h.Groups(1).Value) <> n + 1 Then Return b
            Dim entry = Function(i As Integer) CInt(s.Substring(x + h.Length + 20 * i, 10))
            Dim at = entry(n), key = $"/Metadata {n} 0 R", k = s.IndexOf(key, entry(d.Internals.Catalog.Reference.ObjectNumber))
            If Not s.Substring(at).StartsWith($"{n} 0 obj") OrElse k < 0 OrElse k > at Then Return b
            Dim trailer = s.Substring(x + h.Length + 20 * (n + 1)).Replace($"/Size {n + 1}", $"/Size {n}")
            trailer = trailer.Substring(0, trailer.LastIndexOf("startxref")) & $"startxref{vbLf}{at}{vbLf}%%EOF{vbLf}"
            Return latin1.GetBytes(s.Substring(0, k) & Space(key.Length) & s.Substring(k + key.Length, at - k - key.Length) &
                $"xref{vbLf}0 {n}{vbLf}" & s.Substring(x + h.Length, 20 * n) & trailer)
        End Function

        Private Shared Function Zlib(data As Byte()) As Byte()
            Dim ms As New MemoryStream()
            ms.Write({&H78, &HDA}, 0, 2)
            Using z As New Compression.DeflateStream(ms, Compression.CompressionLevel.Optimal, True)
                z.Write(data, 0, data.Length)
            End Using
            Dim a As UInteger = 1, b As UInteger = 0
            For Each x In data
                a = (a + x) Mod 65521UI
                b = (b + a) Mod 65521UI
            Next
            ms.Write({CByte(b >> 8), CByte(b And 255), CByte(a >> 8), CByte(a And 255)}, 0, 4)
            Return ms.ToArray()
        End Function

        Public Sub Save(path As String)
            File.WriteAllBytes(path, Output())
        End Sub

        Public Sub Save(path As String, format As SaveFormat)
            Save(path)
        End Sub

        Public Sub Save(stream As Stream)
            Dim b = Output()
            stream.Write(b, 0, b.Length)
        End Sub

        ' The bytes to write: the document, encrypted when Encrypt was called.
        Private Function Output() As Byte()
            Dim b = PlainBytes()
            If _enc Is Nothing Then Return b
            Dim d = PdfReader.Open(New MemoryStream(b), PdfDocumentOpenMode.Modify)
            d.SecurityHandler.SetEncryptionToV4UsingAES(True)
            Dim pr As Facades.DocumentPrivilege = _enc(2)
            With d.SecuritySettings
                .UserPassword = _enc(0)
                .OwnerPassword = If(String.IsNullOrEmpty(_enc(1)), _enc(0), _enc(1))
                .PermitPrint = pr.AllowPrint OrElse pr.AllowDegradedPrinting
                .PermitFullQualityPrint = pr.AllowPrint
                .PermitModifyDocument = pr.AllowModifyContents
                .PermitExtractContent = pr.AllowCopy
                .PermitAnnotations = pr.AllowModifyAnnotations
                .PermitFormsFill = pr.AllowFillIn
                .PermitAssembleDocument = pr.AllowAssembly
            End With
            ' AllowScreenReaders: PDFsharp always sets the accessibility bit, as PDF 2.0 requires.
            Dim ms As New MemoryStream()
            d.Save(ms, False)
            Return ms.ToArray()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _pig IsNot Nothing Then _pig.Dispose()
            _pig = Nothing
            _import = Nothing
        End Sub
    End Class

End Namespace
