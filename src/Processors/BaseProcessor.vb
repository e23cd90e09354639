Imports Zenvitor.CommUtilities

Namespace Processors
    ''' <summary>
    ''' Base of every processor: the callbacks a processor reports through, the mapping of errors to
    ''' states, and the document helpers the processors share.
    ''' </summary>
    Public MustInherit Class BaseProcessor
        Public Delegate Sub ProgressChangedDelegate(sender As Object, e As ProgressEventArgs)
        Public Delegate Sub DebugDelegate(message As Object)
        Public Delegate Sub TrackDelegate(values As Dictionary(Of String, String))

        Protected m_debugDelegate As DebugDelegate = Nothing
        Protected m_trackDelegate As TrackDelegate = Nothing

        Protected Sub DD(message As Object)
            m_debugDelegate?.Invoke(message)
        End Sub

        Protected Sub Track(values As Dictionary(Of String, String))
            m_trackDelegate?.Invoke(values)
        End Sub

        ''' <summary>
        ''' Reports value out of max as a percentage from 0 to 100.
        ''' </summary>
        Protected Shared Sub CallbackProgressDelegate(callback As ProgressChangedDelegate, value As Double, max As Double)
            If callback Is Nothing Then Return
            Dim percent As Integer = If(max > 0, CInt(Math.Round(value / max * 100)), 0)
            callback(Nothing, New ProgressEventArgs With {.Progress = Math.Max(0, Math.Min(100, percent))})
        End Sub

        ''' <summary>
        ''' A message about a password gives InvalidPassword, an unreadable or damaged file
        ''' InvalidFileFormat, a missing file InvalidInputFile, anything else Failed.
        ''' </summary>
        Public Shared Function GetStateFromException(message As String) As EnumState
            Dim m As String = If(message, "").ToLower()
            If m.Contains("password") Then Return EnumState.InvalidPassword
            For Each word In {"could not find", "not found", "does not exist", "no such file"}
                If m.Contains(word) Then Return EnumState.InvalidInputFile
            Next
            For Each word In {"damaged", "corrupt", "not a valid", "invalid file", "unreadable", "unsupported file", "file format"}
                If m.Contains(word) Then Return EnumState.InvalidFileFormat
            Next
            Return EnumState.Failed
        End Function

        ''' <summary>
        ''' Returns the PDF to work on. When the input has a password, a decrypted temporary copy is
        ''' returned and isDecrypted is set; the caller deletes it. forceCopy copies an input without
        ''' a password too. keepFileName names the copy after the input (plus postfix), so the
        ''' cloud's output is named after it; otherwise the copy gets a random name.
        ''' </summary>
        Public Shared Function GetAsposePdfFile(inputFile As String, password As String, ByRef isDecrypted As Boolean, Optional forceCopy As Boolean = False, Optional keepFileName As Boolean = True, Optional postfix As String = "") As String
            isDecrypted = False
            If String.IsNullOrEmpty(password) AndAlso Not forceCopy Then Return inputFile
            Using doc = GetAsposePdfDocument(inputFile, password)
                If Not doc.IsEncrypted AndAlso Not forceCopy Then Return inputFile
                doc.Decrypt()
                Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "FennoTix", Utils.GetFilenameFromTime() & IO.Path.GetRandomFileName())
                Utils.CreateDirectory(dir, "")
                Dim name = If(keepFileName, IO.Path.GetFileNameWithoutExtension(inputFile), IO.Path.GetFileNameWithoutExtension(IO.Path.GetRandomFileName()))
                Dim copy = IO.Path.Combine(dir, name & postfix & ".pdf")
                doc.Save(copy)
                isDecrypted = True
                Return copy
            End Using
        End Function

        ''' <summary>
        ''' Opens a PDF from a path or a stream, or makes a new document for Nothing. The password
        ''' is ignored for a file that has none.
        ''' </summary>
        Public Shared Function GetAsposePdfDocument(source As Object, password As String) As Aspose.Pdf.Document
            If source Is Nothing Then Return New Aspose.Pdf.Document()
            If TypeOf source Is IO.Stream Then
                Dim stream = DirectCast(source, IO.Stream)
                If stream.CanSeek Then stream.Position = 0
                Return New Aspose.Pdf.Document(stream, If(password, ""))
            End If
            Return New Aspose.Pdf.Document(CStr(source), If(password, ""))
        End Function

        ''' <summary>
        ''' Saves a PDF result once more through Aspose.Pdf, in place. Returns False when the file is
        ''' missing or cannot be read.
        ''' </summary>
        Public Shared Function SaveAsposePdfFile(file As String, password As String) As Boolean
            Try
                If Not IO.File.Exists(file) Then Return False
                Using doc = GetAsposePdfDocument(New IO.MemoryStream(IO.File.ReadAllBytes(file)), password)
                    doc.Save(file)
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The trial version's ads page: it tells that the file was made with the trial version,
        ''' with Settings.AppPurchaseUrl when set.
        ''' </summary>
        Public Shared Function GetAsposeAdsPdfPage(adsText As String) As Aspose.Pdf.Page
            If String.IsNullOrEmpty(adsText) Then
                adsText = "This file was created with the trial version of FennoTix."
            End If
            Dim doc = GetAsposePdfDocument(Nothing, "")
            Dim page = doc.Pages.Add()
            Dim lines As New List(Of String) From {adsText}
            If Not String.IsNullOrEmpty(Settings.AppPurchaseUrl) Then lines.Add("Buy the full version: " & Settings.AppPurchaseUrl)
            Dim y As Integer = 0
            For Each line In lines
                Dim stamp As New Aspose.Pdf.TextStamp(line) With {
                    .HorizontalAlignment = Aspose.Pdf.HorizontalAlignment.Center,
                    .YIndent = page.Rect.Height - 200 - y}
                stamp.TextState.FontSize = 16
                page.AddStamp(stamp)
                y += 30
            Next
            Return page
        End Function

        Public Shared Function GetAsposeWordDocument(source As Object, password As String) As Aspose.Words.Document
            If source Is Nothing Then Return New Aspose.Words.Document()
            If TypeOf source Is IO.Stream Then
                Dim stream = DirectCast(source, IO.Stream)
                If stream.CanSeek Then stream.Position = 0
                Return New Aspose.Words.Document(stream)
            End If
            Dim loadOptions As New Aspose.Words.LoadOptions
            If Not String.IsNullOrEmpty(password) Then loadOptions.Password = password
            Return New Aspose.Words.Document(CStr(source), loadOptions)
        End Function

        Public Shared Function GetAsposeSlidesPresentation(file As String, password As String) As Aspose.Slides.Presentation
            Dim loadOptions As New Aspose.Slides.LoadOptions
            If Not String.IsNullOrEmpty(password) Then loadOptions.Password = password
            Return New Aspose.Slides.Presentation(file, loadOptions)
        End Function
    End Class
End Namespace
