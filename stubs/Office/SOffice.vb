' Shared helper of the stand-ins for Aspose.Words, Aspose.Slides and Aspose.Cells (and other
' stand-ins): SOffice hands file conversions on to Debian's LibreOffice (soffice --headless);
' OfficeFile holds the file checks, decryption, property reading and PDF page handling they share.
Imports System.Diagnostics
Imports System.Text
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace Stubs.Office

    Friend Module SOffice
        Private ReadOnly Gate As New Object()
        Private m_profile As String

        ''' <summary>Longest time one soffice run may take before it is killed.</summary>
        Friend Property TimeoutSeconds As Integer = 300

        ''' <summary>
        ''' Converts inputFile with `soffice --headless [--infilter=..] --convert-to targetFormat`
        ''' (e.g. "pdf", "rtf", "docx", or "pdf:impress_pdf_Export:{json options}") and returns the
        ''' path of the output file, alone in a new temporary folder that the caller removes.
        ''' Calls run one at a time, with a profile private to this process.
        ''' </summary>
        Friend Function Convert(inputFile As String, targetFormat As String, Optional infilter As String = Nothing) As String
            If Not File.Exists(inputFile) Then Throw New FileNotFoundException("File not found: " & inputFile, inputFile)
            Dim outDir = Path.Combine(Path.GetTempPath(), "soffice-out-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(outDir)
            Dim log As New StringBuilder()
            SyncLock Gate
                If m_profile Is Nothing Then
                    m_profile = Path.Combine(Path.GetTempPath(), "soffice-profile-" & Process.GetCurrentProcess().Id)
                    AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() DeleteFolder(m_profile)
                End If
                Dim args As New StringBuilder("--headless --norestore --nolockcheck ")
                args.Append(Quote("-env:UserInstallation=" & New Uri(m_profile & "/").AbsoluteUri.TrimEnd("/"c)))
                If Not String.IsNullOrEmpty(infilter) Then args.Append(" " & Quote("--infilter=" & infilter))
                args.Append(" --convert-to " & Quote(targetFormat) & " --outdir " & Quote(outDir) & " " & Quote(Path.GetFullPath(inputFile)))
                Using p As New Process()
                    p.StartInfo = New ProcessStartInfo("soffice", args.ToString()) With {
                        .UseShellExecute = False, .CreateNoWindow = True,
                        .RedirectStandardOutput = True, .RedirectStandardError = True}
                    Dim collect As DataReceivedEventHandler = Sub(s, e)
                                                                  If e.Data IsNot Nothing Then SyncLock log : log.AppendLine(e.Data) : End SyncLock
                                                              End Sub
                    AddHandler p.OutputDataReceived, collect
                    AddHandler p.ErrorDataReceived, collect
                    p.Start()
                    p.BeginOutputReadLine()
                    p.BeginErrorReadLine()
                    If Not p.WaitForExit(TimeoutSeconds * 1000) Then
                        KillProfileProcesses(m_profile)
                        Try : p.Kill() : Catch : End Try
                        DeleteFolder(outDir)
                        Throw New TimeoutException(String.Format("soffice did not convert {0} within {1} s.", Path.GetFileName(inputFile), TimeoutSeconds))
                    End If
                    p.WaitForExit()
                End Using
            End SyncLock
            Dim outFiles = Directory.GetFiles(outDir)
            If outFiles.Length = 0 Then
                DeleteFolder(outDir)
                Throw New IOException(String.Format("soffice could not convert {0} to {1}. {2}", Path.GetFileName(inputFile), targetFormat, log.ToString().Trim()))
            End If
            Return outFiles(0)
        End Function

        ''' <summary>Converts a file held in memory (written with the extension ext) and returns the output's bytes.</summary>
        Friend Function ConvertBytes(data As Byte(), ext As String, targetFormat As String, Optional infilter As String = Nothing) As Byte()
            Dim inDir = Path.Combine(Path.GetTempPath(), "soffice-in-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(inDir)
            Try
                Dim inFile = Path.Combine(inDir, "document" & ext)
                File.WriteAllBytes(inFile, data)
                Dim outFile = Convert(inFile, targetFormat, infilter)
                Try
                    Return File.ReadAllBytes(outFile)
                Finally
                    DeleteFolder(Path.GetDirectoryName(outFile))
                End Try
            Finally
                DeleteFolder(inDir)
            End Try
        End Function

        Private Function Quote(s As String) As String
            Return """" & s.Replace("""", "\""") & """"
        End Function

        Private Sub DeleteFolder(folder As String)
            Try
                If Directory.Exists(folder) Then Directory.Delete(folder, True)
            Catch
            End Try
        End Sub

        ' The soffice wrapper starts soffice.bin as a child; on a timeout every process started
        ' with this process's private profile is ended.
        Private Sub KillProfileProcesses(profile As String)
            For Each d In Directory.GetDirectories("/proc")
                Dim pid As Integer
                If Not Integer.TryParse(Path.GetFileName(d), pid) Then Continue For
                Try
                    If File.ReadAllText(Path.Combine(d, "cmdline")).Contains(profile & vbNullChar) Then Process.GetProcessById(pid).Kill()
                Catch
                End Try
            Next
        End Sub

    End Module

    ''' <summary>A wrong or missing password.</summary>
    Friend Class PasswordException
        Inherits Exception
        Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Friend Module OfficeFile
        Friend Const DamagedMessage As String = "The file is damaged or is not a valid document."

        Friend Function Damaged(inner As Exception) As Exception
            Return New InvalidDataException(DamagedMessage, inner)
        End Function

        Friend Function PasswordMissing() As Exception
            Return New PasswordException("The document is password protected: a password is required to open it.")
        End Function

        Friend Function StartsWith(data As Byte(), ParamArray head As Byte()) As Boolean
            If data.Length < head.Length Then Return False
            For i = 0 To head.Length - 1
                If data(i) <> head(i) Then Return False
            Next
            Return True
        End Function

        Friend Function IsZip(data As Byte()) As Boolean
            Return StartsWith(data, &H50, &H4B, 3, 4)
        End Function

        Friend Function IsOle(data As Byte()) As Boolean
            Return StartsWith(data, &HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1)
        End Function

        Friend Function ReadAll(stream As Stream) As Byte()
            If stream.CanSeek Then stream.Position = 0
            Using ms As New MemoryStream()
                stream.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Opens an Office Open XML package kept encrypted in an OLE file (as Office writes a
        ''' password-protected .docx/.pptx/.xlsx) with NPOI; any other data comes back unchanged.
        ''' </summary>
        Friend Function Decrypt(data As Byte(), password As String) As Byte()
            If Not IsOle(data) Then Return data
            Dim fs As New NPOI.POIFS.FileSystem.POIFSFileSystem(New MemoryStream(data))
            If Not fs.Root.HasEntry("EncryptionInfo") Then Return data
            If String.IsNullOrEmpty(password) Then Throw PasswordMissing()
            Dim dec = NPOI.POIFS.Crypt.Decryptor.GetInstance(New NPOI.POIFS.Crypt.EncryptionInfo(fs))
            If Not dec.VerifyPassword(password) Then Throw New PasswordException("The password is incorrect.")
            Return ReadAll(dec.GetDataStream(fs))
        End Function

        Friend Sub AddProp(list As List(Of KeyValuePair(Of String, Object)), name As String, value As Object)
            If value Is Nothing OrElse TypeOf value Is String AndAlso String.IsNullOrEmpty(CStr(value)) Then Return
            If list.Any(Function(kv) kv.Key = name) Then Return
            list.Add(New KeyValuePair(Of String, Object)(name, value))
        End Sub

        ''' <summary>Core and extended properties of an Office Open XML package (only those it has).</summary>
        Friend Function PackageProps(pkg As DocumentFormat.OpenXml.Packaging.OpenXmlPackage,
                                     ext As DocumentFormat.OpenXml.Packaging.ExtendedFilePropertiesPart) As List(Of KeyValuePair(Of String, Object))
            Dim r As New List(Of KeyValuePair(Of String, Object))
            Dim core = pkg.PackageProperties
            AddProp(r, "Title", core.Title)
            AddProp(r, "Subject", core.Subject)
            AddProp(r, "Author", core.Creator)
            AddProp(r, "Keywords", core.Keywords)
            AddProp(r, "Comments", core.Description)
            AddProp(r, "Category", core.Category)
            AddProp(r, "ContentStatus", core.ContentStatus)
            AddProp(r, "LastSavedBy", core.LastModifiedBy)
            AddProp(r, "RevisionNumber", core.Revision)
            AddProp(r, "CreatedTime", core.Created)
            AddProp(r, "LastSavedTime", core.Modified)
            AddProp(r, "LastPrinted", core.LastPrinted)
            Dim x = If(ext Is Nothing, Nothing, ext.Properties)
            If x IsNot Nothing Then
                If x.Company IsNot Nothing Then AddProp(r, "Company", x.Company.Text)
                If x.Manager IsNot Nothing Then AddProp(r, "Manager", x.Manager.Text)
                If x.PresentationFormat IsNot Nothing Then AddProp(r, "PresentationFormat", x.PresentationFormat.Text)
                If x.Application IsNot Nothing Then AddProp(r, "NameOfApplication", x.Application.Text)
            End If
            Return r
        End Function

        ''' <summary>Properties of an OLE (97-2003) file from its summary information streams.</summary>
        Friend Function OleProps(si As NPOI.HPSF.SummaryInformation, dsi As NPOI.HPSF.DocumentSummaryInformation) As List(Of KeyValuePair(Of String, Object))
            Dim r As New List(Of KeyValuePair(Of String, Object))
            If si IsNot Nothing Then
                AddProp(r, "Title", si.Title)
                AddProp(r, "Subject", si.Subject)
                AddProp(r, "Author", si.Author)
                AddProp(r, "Keywords", si.Keywords)
                AddProp(r, "Comments", si.Comments)
                AddProp(r, "LastSavedBy", si.LastAuthor)
                AddProp(r, "RevisionNumber", si.RevNumber)
                AddProp(r, "CreatedTime", si.CreateDateTime)
                AddProp(r, "LastSavedTime", si.LastSaveDateTime)
                AddProp(r, "LastPrinted", si.LastPrinted)
                AddProp(r, "NameOfApplication", si.ApplicationName)
            End If
            If dsi IsNot Nothing Then
                AddProp(r, "Category", dsi.Category)
                AddProp(r, "Company", dsi.Company)
                AddProp(r, "Manager", dsi.Manager)
                AddProp(r, "PresentationFormat", dsi.PresentationFormat)
            End If
            Return r
        End Function

        ''' <summary>Reads a property set stream of an OLE file; Nothing when it is missing or unreadable.</summary>
        Friend Function OlePropertySet(fs As NPOI.POIFS.FileSystem.POIFSFileSystem, name As String) As Object
            Try
                If Not fs.Root.HasEntry(name) Then Return Nothing
                Return NPOI.HPSF.PropertySetFactory.Create(fs.Root, name)
            Catch
                Return Nothing
            End Try
        End Function

        Friend Function OpenPdf(data As Byte()) As PdfDocument
            Return PdfReader.Open(New MemoryStream(data), PdfDocumentOpenMode.Import)
        End Function

        ''' <summary>Writes the given pages (from documents opened with OpenPdf) as a new PDF.</summary>
        Friend Function SavePdf(pages As IEnumerable(Of PdfPage), Optional version As Integer = 0, Optional compress As Boolean = True) As Byte()
            Using doc As New PdfDocument()
                If version > 0 Then doc.Version = version
                doc.Options.CompressContentStreams = compress
                For Each pg In pages
                    doc.AddPage(pg)
                Next
                Using ms As New MemoryStream()
                    doc.Save(ms, False)
                    Return ms.ToArray()
                End Using
            End Using
        End Function

    End Module

End Namespace
