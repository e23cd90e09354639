' Gathers facts about an existing document for a front end: GetFileType picks a family from the
' file extension alone, and CheckFileState and GetInfo then open the file with the matching Aspose
' library (Pdf, Words, Slides or Cells), either just to test it or to read its page count and
' built-in properties. Load failures are caught and kept on the result instead of being thrown to
' the caller. ToDictionary and ToString render a filled instance, so GetInfo, which sets
' InputFile, should run first. SetPdfInfo applies one PdfFileInfo to a batch of PDF paths.
Imports Aspose.Cells
Imports Aspose.Slides
Imports Aspose.Words
Imports Aspose.Words.Properties

Namespace Processors
Public Class FileInfo

    '文件信息类，可以用于获取已有文件的一些信息，并返回到前端

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Unknown until GetInfo sets it from the extension; it selects which library opens the file.
    ''' </summary>
    Public Property FileType As EnumFileType = EnumFileType.Unknown

    Public Property InputFile As FileMetaInfo = Nothing

    ''' <summary>
    ''' Pages for PDF and Word files, slides for presentations, worksheets for workbooks; stays 0
    ''' for unknown types or when loading fails.
    ''' </summary>
    Public Property PageCount As Integer = 0

    ''' <summary>
    ''' Byte length, read before the file is opened, so it is filled even when loading later fails.
    ''' </summary>
    Public Property Size As Long = 0


    ''' <summary>
    ''' Holds the failure caught by GetInfo; ToDictionary exposes only its message.
    ''' </summary>
    Public Property Exception As Exception = Nothing

    ''' <summary>
    ''' True only when the caught failure maps to EnumState.InvalidPassword, that is, the file could
    ''' not be opened with the given password.
    ''' </summary>
    Public Property PasswordProtected As Boolean = False

    ''' <summary>
    ''' Set only on the PDF path, from the encryption flag of a document that did open.
    ''' </summary>
    Public Property HasAuthentication As Boolean = False

    ''' <summary>
    ''' Keys are property names as the library reports them, or fixed labels for presentations; a
    ''' repeated key makes Add throw, which GetInfo records in Exception.
    ''' </summary>
    Public Property Properties As New Dictionary(Of String, String)

    ''' <summary>
    ''' Builds the map returned to the front end: file_type carries the enum value and
    ''' file_type_desc its lower-cased name, so Pdf gives "pdf". InputFile and HasAuthentication are
    ''' not included.
    ''' </summary>
    Public Function ToDictionary() As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object) From {
                                {"file_type", FileType},
                                {"file_type_desc", FileType.ToString.ToLower},
                                {"page_count", PageCount},
                                {"size", Size},
                                {"password_protectd", PasswordProtected}
    }
        ' An empty dictionary is sent as Nothing, so callers see a single value for "no
        ' properties".
        If Properties IsNot Nothing AndAlso Properties.Count > 0 Then
            result.Add("properties", Properties)
        Else
            result.Add("properties", Nothing)
        End If
        If Exception IsNot Nothing Then
            result.Add("exception", Exception.Message)
        Else
            result.Add("exception", Nothing)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Writes one line per field with a tab before each value; InputFile must be set, as GetInfo
    ''' does, or reading its FileName throws.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result As New System.Text.StringBuilder
        result.AppendLine(String.Format("File Name: {1}{0}", InputFile.FileName, vbTab))
        result.AppendLine(String.Format("File Size: {1}{0} Bytes", Size, vbTab))
        result.AppendLine(String.Format("Page Count: {1}{0}", PageCount, vbTab))
        ' The Encrypted line appears only when opening failed on the password.
        If PasswordProtected Then
            result.AppendLine(String.Format("Encrypted: {1}{0}", "Yes", vbTab))
        End If
        If Not Properties Is Nothing Then
            For Each kvp In Properties
                ' Each property becomes "Key: " followed by a tab and the value.
                result.AppendLine(String.Format("{1}: {0}{2}", vbTab, kvp.Key, kvp.Value))
            Next
        End If
        Return result.ToString
    End Function

    ''' <summary>
    ''' Decides the type from the extension alone, ignoring content and case: "Report.DOCX" gives
    ''' Doc, and a name with no extension yields an empty string and so Unknown.
    ''' </summary>
    Public Shared Function GetFileType(inputFile As String) As EnumFileType
        Dim result As EnumFileType
        Select Case IO.Path.GetExtension(inputFile).ToLower
            Case ".pdf"
                result = EnumFileType.Pdf
            Case ".doc", ".docx"
                result = EnumFileType.Doc
            Case ".ppt", ".pptx"
                result = EnumFileType.Ppt
            Case ".xls", ".xlsx"
                result = EnumFileType.Xls
            Case ".rtf"
                result = EnumFileType.Rtf
            Case Else
                result = EnumFileType.Unknown
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Tries to open the file with the library for its type and returns Success when that works; on
    ''' failure the exception goes back through the ByRef argument and its message is mapped to a
    ''' state by BaseProcessor.GetStateFromException. An Unknown type opens nothing and also returns
    ''' Success.
    ''' </summary>
    Public Shared Function CheckFileState(inputFile As String, Optional ByVal password As String = "", Optional ByRef [exception] As Exception = Nothing) As EnumState
        Dim result As EnumState
        Dim eFileType = GetFileType(inputFile)
        Try
            Select Case eFileType
                Case EnumFileType.Pdf
                    Dim doc As New Aspose.Pdf.Document(inputFile, password)
                    doc.Dispose()
                Case EnumFileType.Doc, EnumFileType.Rtf
                    Dim loadOptions As New Aspose.Words.LoadOptions
                    ' An empty password leaves the library's default load options untouched.
                    If Not String.IsNullOrEmpty(password) Then
                        loadOptions.Password = password
                    End If
                    Dim doc As New Aspose.Words.Document(inputFile, loadOptions)
                Case EnumFileType.Ppt
                    Dim loadOptions As New Aspose.Slides.LoadOptions
                    If Not String.IsNullOrEmpty(password) Then
                        loadOptions.Password = password
                    End If
                    Dim doc As New Aspose.Slides.Presentation(inputFile, loadOptions)
                    doc.Dispose()
                Case EnumFileType.Xls
                    Dim loadoptions As New Aspose.Cells.LoadOptions()
                    If Not String.IsNullOrEmpty(password) Then
                        loadoptions.Password = password
                    End If
                    Dim doc As New Aspose.Cells.Workbook(inputFile, loadoptions)
                    doc.Dispose()
            End Select
        Catch ex As Exception
            [exception] = ex
            Return BaseProcessor.GetStateFromException(ex.Message)
        End Try
        result = EnumState.Success
        Return result
    End Function

    ''' <summary>
    ''' Fills a FileInfo without throwing: size and type come first, then the file is opened for its
    ''' page count and properties; any failure is stored on the result, keeping whatever was read
    ''' before it.
    ''' </summary>
    Public Shared Function GetInfo(inputFile As String, Optional ByVal password As String = "") As FileInfo
        Dim result As New FileInfo
        result.InputFile = New FileMetaInfo
        result.InputFile.FileName = inputFile
        result.InputFile.Password = password
        result.Size = Zenvitor.CommUtilities.Utils.GetFileLength(inputFile)
        result.FileType = GetFileType(inputFile)
        Try
            Select Case result.FileType
                Case EnumFileType.Pdf
                    Using doc As New Aspose.Pdf.Document(inputFile, password)
                        result.PageCount = doc.Pages.Count
                        For Each kvp In doc.Info
                            result.Properties.Add(kvp.Key, kvp.Value)
                        Next
                        ' This reflects encryption of a file that did open. PasswordProtected is
                        ' set only when opening fails on the password.
                        result.HasAuthentication = doc.IsEncrypted
                    End Using
                ' RTF goes through the Words loader, the same as DOC and DOCX.
                Case EnumFileType.Doc, EnumFileType.Rtf
                    Dim loadOptions As New Aspose.Words.LoadOptions
                    If Not String.IsNullOrEmpty(password) Then
                        loadOptions.Password = password
                    End If
                    Dim doc As New Aspose.Words.Document(inputFile, loadOptions)
                    result.PageCount = doc.PageCount
                    For Each prop As DocumentProperty In doc.BuiltInDocumentProperties
                        result.Properties.Add(prop.Name, prop.Value)
                    Next
                Case EnumFileType.Ppt
                    Dim loadOptions As New Aspose.Slides.LoadOptions
                    If Not String.IsNullOrEmpty(password) Then
                        loadOptions.Password = password
                    End If
                    Using doc As New Aspose.Slides.Presentation(inputFile, loadOptions)
                        result.PageCount = doc.Slides.Count
                        ' Presentation properties are copied under fixed labels, some renamed:
                        ' Comments becomes Description, Manager becomes Supervisor and
                        ' ContentStatus becomes Status.
                        With doc.DocumentProperties
                            result.Properties.Add("Title", .Title)
                            result.Properties.Add("Author", .Author)
                            result.Properties.Add("Description", .Comments)
                            result.Properties.Add("KeyWords", .Keywords)
                            result.Properties.Add("Subject", .Subject)
                            result.Properties.Add("Category", .Category)
                            result.Properties.Add("Status", .ContentStatus)
                            result.Properties.Add("Supervisor", .Manager)
                            result.Properties.Add("Format", .PresentationFormat)
                            result.Properties.Add("Creation", .CreatedTime)
                            result.Properties.Add("Modified By", .LastSavedBy)
                            result.Properties.Add("Modified Date", .LastSavedTime)
                            result.Properties.Add("Print Date", .LastPrinted)
                        End With
                    End Using
                Case EnumFileType.Xls
                    Dim loadoptions As New Aspose.Cells.LoadOptions()
                    If Not String.IsNullOrEmpty(password) Then
                        loadoptions.Password = password
                    End If
                    Using doc As New Aspose.Cells.Workbook(inputFile, loadoptions)
                        ' For workbooks the page count is the number of worksheets.
                        result.PageCount = doc.Worksheets.Count
                        For Each prop In doc.BuiltInDocumentProperties
                            result.Properties.Add(prop.Name, prop.Value)
                        Next
                    End Using
            End Select
        Catch ex As Exception
            result.Exception = ex
            ' Only a password failure marks the file as protected; any other error leaves
            ' PasswordProtected False.
            If BaseProcessor.GetStateFromException(ex.Message) = EnumState.InvalidPassword Then
                result.PasswordProtected = True
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Passes pdfInfo to CPdf.SetInfo for each path that has a .pdf extension and exists; other
    ''' paths are skipped. An exception from any file ends the loop and is discarded, so the files
    ''' after it are left untouched.
    ''' </summary>
    Public Shared Sub SetPdfInfo(files() As String, pdfInfo As PdfFileInfo)
        Try
            If Not files Is Nothing AndAlso files.Count > 0 Then
                For Each f In files
                    If GetFileType(f) = EnumFileType.Pdf AndAlso IO.File.Exists(f) Then
                        CPdf.SetInfo(f, pdfInfo)
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
