Imports FennoTix.Processors.BaseProcessor
Imports System.Drawing

Namespace Processors
Public Class EditPDF
    Inherits FennoTix.Processors.BaseProcessor

#Region "Properties"
    Private Shared m_instance As Object = Nothing
    Public Shared ReadOnly Property Instance As EditPDF
        Get
            If m_instance Is Nothing Then
                m_instance = New EditPDF
            End If
            Return m_instance
        End Get
    End Property
#End Region

#Region "Functions"
    ''' <summary>
    ''' Stamp edited content on pdf pages
    ''' </summary>
    ''' <param name="options"></param>
    ''' <param name="onProgressChangedDelegate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Convert(ByVal options As Options, ByVal onProgressChangedDelegate As BaseProcessor.ProgressChangedDelegate, Optional ByVal onDebugDelegate As BaseProcessor.DebugDelegate = Nothing, Optional ByVal onTrackDelegate As BaseProcessor.TrackDelegate = Nothing) As ProcessResult
        Dim result As New ProcessResult
        m_debugDelegate = onDebugDelegate
        ' Progress runs in three phases. It is 0 at start and 10 after the document opens. During
        ' edits it climbs up to 90, then reaches 100 after saving.
        CallbackProgressDelegate(onProgressChangedDelegate, 0, 100)

        options.OutputFile = options.GetOutputFile
        Dim doc As Aspose.Pdf.Document = GetAsposePdfDocument(options.InputFile, options.InputPassword)

        Dim pageSize As Drawing.Size
        ' Only the first page's rectangle is measured and converted from points to pixels. That
        ' size is used for the HTML and PDF of every edit, whatever page it targets.
        With doc.Pages(1).Rect
            pageSize = New Drawing.Size(Helper.GetPixelFromPoint(.Width), Helper.GetPixelFromPoint(.Height))
        End With
        CallbackProgressDelegate(onProgressChangedDelegate, 10, 100)

        '' edit
        Dim editInfos As Options.EditInfo() = options.GetEditInfos
        ' Progress is idx / count * 90. With 3 edits it reports 30, 60, 90. idx only advances for
        ' in-range edits, so skipped edits leave progress short of 90.
        If editInfos IsNot Nothing AndAlso editInfos.Count > 0 Then
            Dim idx As Integer = 1
            For Each editInfo As Options.EditInfo In editInfos
                ' Edits whose PageIndex is past the last page are skipped. GetEditInfos already
                ' guarantees an index of at least 1, matching Aspose's 1-based Pages.
                If editInfo.PageIndex <= doc.Pages.Count Then
                    '' convert html to pdf
                    Dim pdfPage As String = WkHtmlToPdf.CreatePdf(options.GetHtml(editInfo.Content, pageSize), pageSize)
                    CallbackProgressDelegate(onProgressChangedDelegate, CInt(idx / editInfos.Count * 90), 100)

                    '' the convert result
                    If Not String.IsNullOrEmpty(pdfPage) Then
                        Dim stampDoc As Aspose.Pdf.Document = GetAsposePdfDocument(pdfPage, "")

                        '' add as stamp
                        Dim pageStamp As Aspose.Pdf.PdfPageStamp = New Aspose.Pdf.PdfPageStamp(stampDoc.Pages(1))
                        With pageStamp
                            .Background = False
                            .XIndent = 0
                            .YIndent = 0
                            .HorizontalAlignment = Aspose.Pdf.HorizontalAlignment.Left
                            .VerticalAlignment = Aspose.Pdf.VerticalAlignment.Top
                        End With
                        doc.Pages(editInfo.PageIndex).AddStamp(pageStamp)
                        stampDoc.Dispose()
                    End If

                    Zenvitor.CommUtilities.Utils.DeleteFile(pdfPage)

                    idx += 1
                End If
            Next
        End If


        '' Save
        doc.Save(options.OutputFile)
        doc.Dispose()

        CallbackProgressDelegate(onProgressChangedDelegate, 100, 100)

        ' There is no Try here, so a failure to load, convert or save propagates to the caller
        ' instead of setting Failed.
        result.State = EnumState.Success
        result.InputOptions = options
        If result.State = EnumState.Success Then
            If System.IO.File.Exists(options.OutputFile) Then
                result.OutputFiles.Add(options.OutputFile)
            End If
        End If

        Return result
    End Function
#End Region

    Public Class Options
        Inherits BaseOptions


        Public Sub New()
            MyBase.New()
        End Sub


        ''' <summary>
        ''' GetHtml
        ''' </summary>
        ''' <param name="body"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function GetHtml(ByVal body As String, ByVal pageSize As Size) As String
            ' Width and height are converted to strings implicitly, e.g. 816 becomes "816". BODY
            ' is replaced first, so placeholder text inside the body is also substituted.
            Dim dic As New Dictionary(Of String, String) From { _
                        {"{BODY}", body}, _
                        {"{WIDTH}", pageSize.Width}, _
                        {"{HEIGHT}", pageSize.Height}}
            Dim html As String = My.Resources.HtmlTemplate
            For Each item As KeyValuePair(Of String, String) In dic
                html = html.Replace(item.Key, item.Value)
            Next
            Return html.Trim
        End Function


        ''' <summary>
        ''' Defaults to empty content on page 1.
        ''' </summary>
        Public Class EditInfo
            Public Sub New()
                Content = String.Empty
                PageIndex = 1
            End Sub

            Public Property Content As String
            Public Property PageIndex As Integer
        End Class

        ''' <summary>
        ''' Reads the "pages" argument as JSON objects with "content" and "range". The range must be
        ''' numeric and positive. "3" targets page 3, while "0" and "1-3" are dropped. "2.5" becomes
        ''' page 2 because CInt rounds half to even. With no pages, it returns an empty array.
        ''' </summary>
        Friend Function GetEditInfos() As EditInfo()
            Dim result As New List(Of EditInfo)
            Dim pages = GetArgs("pages")
            If pages IsNot Nothing Then
                For Each jpage As Newtonsoft.Json.Linq.JObject In pages
                    Dim pageContent As String = GetArg(jpage, "content", "")
                    Dim _range As String = GetArg(jpage, "range", "")
                    If IsNumeric(_range) AndAlso CInt(_range) > 0 Then
                        result.Add(New EditInfo With {.Content = pageContent, .PageIndex = CInt(_range)})
                    End If
                Next
            End If
            Return result.ToArray
        End Function
    End Class
End Class
End Namespace
