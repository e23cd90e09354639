' Shared helper of the stand-ins for Aspose.Words, Aspose.Slides, Aspose.Cells and others:
' SOffice hands conversions on to Debian's LibreOffice (soffice --headless); OfficeFile holds the
' file checks, decryption, property reading and PDF page handling they share.
Imports System.Diagnostics
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace Stubs.Office

    Friend Module SOffice
        Private ReadOnly Gate As New Object()
        Private m_profile As String

        ''' <summary>Longest time one soffice run may take before it is killed.</summary>
        Friend Property TimeoutSeconds As Integer = 300

        ''' <summary>
        ''' Runs `soffice --headless [--infilter=..] --convert-to targetFormat` (e.g. "pdf", "rtf",
        ''' "docx", "pdf:impress_pdf_Export:{json}") and returns the output file's path, alone in a
        ''' new temporary folder that the caller removes. One call at a time, with a profile private
        ''' to this process.
        ''' </summary>
        Friend Function Convert(inputFile As String, targetFormat As String, Optional infilter As String = Nothing) As String
            If Not File.Exists(inputFile) Then Throw New FileNotFoundException("File not found: " & inputFile, inputFile)
            Dim outDir = NewTempFolder("soffice-out-")
            Dim log As New Text.StringBuilder()
            SyncLock Gate
                If m_profile Is Nothing Then
                    For Each old In Directory.GetDirectories(Path.GetTempPath(), "soffice-profile-*") ' left by ended processes
                        If Not Directory.Exists("/proc/" & old.Substring(old.LastIndexOf("-"c) + 1)) Then DeleteFolder(old)
                    Next
                    m_profile = Path.Combine(Path.GetTempPath(), "soffice-profile-" & Process.GetCurrentProcess().Id)
                    AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() DeleteFolder(m_profile)
                End If
                Dim args = "--headless --norestore --nolockcheck " & Quote("-env:UserInstallation=" & New Uri(m_profile & "/").AbsoluteUri.TrimEnd("/"c)) &
                    If(String.IsNullOrEmpty(infilter), "", " " & Quote("--infilter=" & infilter)) &
                    " --convert-to " & Quote(targetFormat) & " --outdir " & Quote(outDir) & " " & Quote(Path.GetFullPath(inputFile))
                Using p As New Process()
                    p.StartInfo = New ProcessStartInfo("soffice", args) With {
                        .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
                    Dim collect As DataReceivedEventHandler = Sub(s, e)
                                                                  SyncLock log : log.AppendLine(e.Data) : End SyncLock
                                                              End Sub
                    AddHandler p.OutputDataReceived, collect
                    AddHandler p.ErrorDataReceived, collect
                    p.Start()
                    p.BeginOutputReadLine()
                    p.BeginErrorReadLine()
                    If Not p.WaitForExit(TimeoutSeconds * 1000) Then
                        KillProfileProcesses()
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

        ''' <summary>Converts data (written to a file with extension ext) and returns the output's bytes.</summary>
        Friend Function ConvertBytes(data As Byte(), ext As String, targetFormat As String, Optional infilter As String = Nothing) As Byte()
            Dim inDir = NewTempFolder("soffice-in-")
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

        Private Function NewTempFolder(prefix As String) As String
            Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), prefix & Guid.NewGuid().ToString("N"))).FullName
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

        ' soffice runs soffice.bin as a child: end every process started with this profile.
        Private Sub KillProfileProcesses()
            For Each d In Directory.GetDirectories("/proc")
                Dim pid As Integer
                Try
                    If Integer.TryParse(Path.GetFileName(d), pid) AndAlso File.ReadAllText(d & "/cmdline").Contains(m_profile & vbNullChar) Then
                        Dim pr = Process.GetProcessById(pid)
                        pr.Kill()
                        pr.WaitForExit(5000)
                    End If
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

        ''' <summary>
        ''' Aspose.Words reports an unreadable file with its own FileCorruptedException. In this
        ''' stub such files come as InvalidDataException, with the cause as the inner exception.
        ''' </summary>
        Friend Function Damaged(inner As Exception) As Exception
            Return New InvalidDataException("The file is damaged or is not a valid document.", inner)
        End Function

        ''' <summary>
        ''' Aspose.Words raises its own IncorrectPasswordException for a wrong password. This stub
        ''' uses the one PasswordException class for both a missing and a wrong password, and only
        ''' the message tells the two apart.
        ''' </summary>
        Friend Function PasswordError(password As String, Optional message As String = "The password is incorrect.") As Exception
            Return New PasswordException(If(String.IsNullOrEmpty(password), "The document is password protected: a password is required to open it.", message))
        End Function

        Friend Function StartsWith(data As Byte(), ParamArray head As Byte()) As Boolean
            Return data.Length >= head.Length AndAlso head.Select(Function(b, i) data(i) = b).All(Function(x) x)
        End Function

        Friend Function IsZip(data As Byte()) As Boolean
            Return StartsWith(data, &H50, &H4B, 3, 4)
        End Function

        Friend Function IsOle(data As Byte()) As Boolean
            Return StartsWith(data, &HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1)
        End Function

        Friend Function ReadAll(stream As Stream) As Byte()
            Using ms As New MemoryStream()
                stream.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Function

        Friend Function Ole(data As Byte()) As NPOI.POIFS.FileSystem.POIFSFileSystem
            Return New NPOI.POIFS.FileSystem.POIFSFileSystem(New MemoryStream(data))
        End Function

        ''' <summary>
        ''' Decrypts (NPOI) an Office Open XML package that Office kept encrypted in an OLE file, as
        ''' it does with a password; any other data comes back unchanged.
        ''' </summary>
        Friend Function Decrypt(data As Byte(), password As String) As Byte()
            ' Only an Office Open XML package wrapped in an OLE file with an EncryptionInfo stream
            ' is decrypted here. A password-protected 97-2003 binary file comes back unchanged and
            ' still encrypted, whereas Aspose opens such files when given the password.
            If Not IsOle(data) Then Return data
            Dim fs = Ole(data)
            If Not fs.Root.HasEntry("EncryptionInfo") Then Return data
            If String.IsNullOrEmpty(password) Then Throw PasswordError(password)
            ' NPOI looks the agile builder up among loaded assemblies: load NPOI.OOXML first.
            Dim ooxml = GetType(NPOI.POIFS.Crypt.Agile.AgileEncryptionInfoBuilder).Assembly
            Dim dec = NPOI.POIFS.Crypt.Decryptor.GetInstance(New NPOI.POIFS.Crypt.EncryptionInfo(fs))
            If Not dec.VerifyPassword(password) Then Throw PasswordError(password)
            Return ReadAll(dec.GetDataStream(fs))
        End Function

        Friend Sub AddProp(list As List(Of KeyValuePair(Of String, Object)), name As String, value As Object)
            If value Is Nothing OrElse TypeOf value Is String AndAlso CStr(value) = "" Then Return
            If TypeOf value Is DateTime AndAlso CDate(value).Year <= 1601 Then Return ' unset OLE date
            If Not list.Any(Function(kv) kv.Key = name) Then list.Add(New KeyValuePair(Of String, Object)(name, value))
        End Sub

        ''' <summary>Properties an Office Open XML package has (core and extended).</summary>
        Friend Function PackageProps(pkg As DocumentFormat.OpenXml.Packaging.OpenXmlPackage,
                                     ext As DocumentFormat.OpenXml.Packaging.ExtendedFilePropertiesPart) As List(Of KeyValuePair(Of String, Object))
            Dim r As New List(Of KeyValuePair(Of String, Object))
            With pkg.PackageProperties
                For Each kv In {"Title", .Title, "Subject", .Subject, "Author", .Creator, "Keywords", .Keywords,
                                "Comments", .Description, "Category", .Category, "ContentStatus", .ContentStatus,
                                "LastSavedBy", .LastModifiedBy, "CreatedTime", .Created, "LastSavedTime", .Modified, "LastPrinted", .LastPrinted}.Pairs()
                    AddProp(r, kv.Key, kv.Value)
                Next
            End With
            Dim x = If(ext Is Nothing, Nothing, ext.Properties)
            If x IsNot Nothing Then
                If x.Manager IsNot Nothing Then AddProp(r, "Manager", x.Manager.Text)
                If x.Company IsNot Nothing Then AddProp(r, "Company", x.Company.Text)
                If x.PresentationFormat IsNot Nothing Then AddProp(r, "PresentationFormat", x.PresentationFormat.Text)
            End If
            Return r
        End Function

        ''' <summary>Properties of an OLE (97-2003) file from its summary information streams.</summary>
        Friend Function OleProps(fs As NPOI.POIFS.FileSystem.POIFSFileSystem) As List(Of KeyValuePair(Of String, Object))
            Dim r As New List(Of KeyValuePair(Of String, Object))
            Dim si = TryCast(PropertySet(fs, NPOI.HPSF.SummaryInformation.DEFAULT_STREAM_NAME), NPOI.HPSF.SummaryInformation)
            Dim dsi = TryCast(PropertySet(fs, NPOI.HPSF.DocumentSummaryInformation.DEFAULT_STREAM_NAME), NPOI.HPSF.DocumentSummaryInformation)
            If si IsNot Nothing Then
                For Each kv In {"Title", si.Title, "Subject", si.Subject, "Author", si.Author, "Keywords", si.Keywords, "Comments", si.Comments,
                                "LastSavedBy", si.LastAuthor, "CreatedTime", si.CreateDateTime, "LastSavedTime", si.LastSaveDateTime, "LastPrinted", si.LastPrinted}.Pairs()
                    AddProp(r, kv.Key, kv.Value)
                Next
            End If
            If dsi IsNot Nothing Then
                For Each kv In {"Category", dsi.Category, "Manager", dsi.Manager, "Company", dsi.Company, "PresentationFormat", dsi.PresentationFormat}.Pairs()
                    AddProp(r, kv.Key, kv.Value)
                Next
            End If
            Return r
        End Function

        <Runtime.CompilerServices.Extension>
        Private Function Pairs(flat As Object()) As IEnumerable(Of KeyValuePair(Of String, Object))
            Return Enumerable.Range(0, flat.Length \ 2).Select(Function(i) New KeyValuePair(Of String, Object)(CStr(flat(2 * i)), flat(2 * i + 1)))
        End Function

        Private Function PropertySet(fs As NPOI.POIFS.FileSystem.POIFSFileSystem, name As String) As Object
            Try
                Return If(fs.Root.HasEntry(name), NPOI.HPSF.PropertySetFactory.Create(fs.Root, name), Nothing)
            Catch
                Return Nothing
            End Try
        End Function

        Friend Function OpenPdf(data As Byte()) As PdfDocument
            Return PdfReader.Open(New MemoryStream(data), PdfDocumentOpenMode.Import)
        End Function

        ''' <summary>Writes pages of documents opened with OpenPdf as a new PDF.</summary>
        Friend Function SavePdf(pages As IEnumerable(Of PdfPage), Optional version As Integer = 0, Optional compress As Boolean = True) As Byte()
            Using doc As New PdfDocument(), ms As New MemoryStream()
                If version > 0 Then doc.Version = version
                doc.Options.CompressContentStreams = compress
                For Each pg In pages
                    doc.AddPage(pg)
                Next
                doc.Save(ms, False)
                Return ms.ToArray()
            End Using
        End Function

    End Module

End Namespace
