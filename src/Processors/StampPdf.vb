' Adds a text or image stamp to chosen pages of a PDF and saves the result, using Aspose.Pdf for
' the document work. Convert opens the input, asks Options.GetStampSettings for one StampSetting
' per entry of a "pages" array, or a single one built from the top-level arguments, and stamps
' each setting's page range in turn. A text stamp is rendered as HTML into a one-page PDF through
' WkHtmlToPdf, and that page is laid over or under the target pages, while an image stamp is
' placed directly. The shared Instance keeps the progress delegate and a loop counter, and Convert
' resets both at its start, so every call on the instance shares that state.
Imports Aspose.Pdf
Imports System.IO
Imports Zenvitor.CommUtilities
Imports Newtonsoft.Json.Linq

Namespace Processors
    Public Class StampPdf
        Inherits BaseProcessor

        ''' <summary>
        ''' Chosen from Options.StampType; Text selects the HTML path in Convert and Image the
        ''' ImageStamp path.
        ''' </summary>
        Public Enum StampType
            Text
            Image
        End Enum
        ''' <summary>
        ''' Absolute is the fallback for any position string that matches no named case, and it uses
        ''' the X and Y indents instead of alignment.
        ''' </summary>
        Public Enum StampPosition
            Center
            Top
            TopLeft
            TopRight
            Left
            BottomLeft
            Bottom
            BottomRight
            Right
            Diagonal
            ReverseDiagonal
            Absolute
        End Enum

        ''' <summary>
        ''' Member names are lowercase because ToString writes them straight into the CSS of the
        ''' stamp template.
        ''' </summary>
        Private Enum CssTextAlign
            left
            right
            center
        End Enum
        Private Enum CssVerticalAlign
            top
            middle
            bottom
        End Enum

        ''' <summary>
        ''' Result of parsing the "position" argument. The default indents of 100 stay in effect for
        ''' an absolute position unless an "x,y" pair with exactly two parts is given.
        ''' </summary>
        Public Class PositionInfo
            Public Property Position As StampPosition = StampPosition.Center
            Public Property HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Center
            Public Property VerticalAlignment As VerticalAlignment = VerticalAlignment.Center
            Public Property XIndent As Integer = 100
            Public Property YIndent As Integer = 100
        End Class
        Public Class Options
            Inherits BaseOptions


            Public ReadOnly Property StampType As StampPdf.StampType
                Get
                    ' Text comes back only for a WatermarkPdf action whose "type" argument is
                    ' "text", which is also the default when the argument is absent. Any other
                    ' action, or any other type value, yields Image.
                    If ActionType = Actions.enumActionType.WatermarkPdf AndAlso GetArg("type", "text").ToLower.Trim = "text" Then
                        Return StampPdf.StampType.Text
                    Else
                        Return StampPdf.StampType.Image
                    End If
                End Get
            End Property


            ''' <summary>
            ''' Reads one stamp's settings from a JSON object. Each property parses its value again
            ''' on every access, falling back to a default when the value is missing or unusable.
            ''' </summary>
            Public Class StampSetting
                Private m_args As Object = Nothing
                ''' <summary>
                ''' Page count of the document being stamped, given at construction so that Range
                ''' can resolve a page range against it.
                ''' </summary>
                Private m_totalPageCount As Integer = 0
                ''' <summary>
                ''' Looks a key up in the held JSON object and returns the default when the found
                ''' value is null or an empty string, so callers never see an empty value in place
                ''' of their default.
                ''' </summary>
                Friend Function GetArg(key As String, Optional default_value As Object = "") As String
                    Dim value As Object = Utils.GetJsonValueFromKey(DirectCast(Me.m_args, JObject), key, default_value)
                    If Not String.IsNullOrEmpty(value) Then
                        Return value
                    Else
                        Return default_value
                    End If
                End Function

                Public ReadOnly Property StampLayoutBackground() As Boolean
                    Get
                        ' The stamp goes under the page content only when "layout" is "under"; the
                        ' default "on", like any other value, puts it on top.
                        Return GetArg("layout", "on").ToLower.Trim = "under"
                    End Get
                End Property


                Public ReadOnly Property StampText() As String
                    Get
                        ' With no "text" argument, the current date and time, in the current
                        ' culture's format, is stamped.
                        Return GetArg("text", DateTime.Now.ToString())
                    End Get
                End Property
                Public ReadOnly Property StampRotation() As Aspose.Pdf.Rotation
                    Get
                        Return Aspose.Pdf.Rotation.None
                    End Get
                End Property
                Public ReadOnly Property StampTextFontColor() As System.Drawing.Color
                    Get
                        Return Utils.ColorHx16toRGB(GetArg("font-color", "#000000"))
                    End Get
                End Property
                Public ReadOnly Property StampTextBackgroundColor() As System.Drawing.Color
                    Get
                        ' An empty or missing colour means no background, and Transparent is also
                        ' how GetTextStampHtml knows to leave out the background rule.
                        Dim color_hx16 As String = GetArg("background-color", "")
                        If String.IsNullOrEmpty(color_hx16) Then
                            Return System.Drawing.Color.Transparent
                        Else
                            Return Utils.ColorHx16toRGB(color_hx16)
                        End If
                    End Get
                End Property

                Public ReadOnly Property StampTextFontSize() As Integer
                    Get
                        Dim font_size As Integer = 20
                        ' TryParse leaves 0 on text it cannot read, so unreadable, zero and
                        ' negative sizes all end up at the default of 20.
                        Integer.TryParse(GetArg("font-size", 20), font_size)
                        If font_size > 0 Then
                            Return font_size
                        Else
                            Return 20
                        End If
                    End Get
                End Property

                Public ReadOnly Property StampTextFont() As String
                    Get
                        Return GetArg("font-family", "Arial")
                    End Get
                End Property

                Public ReadOnly Property StampOpacity() As Double
                    Get
                        Dim opacity As Double = 1
                        ' Parsed with the invariant culture so that "0.5" reads the same on any
                        ' machine; a value outside 0 to 1, such as 1.5, falls back to fully
                        ' opaque.
                        Double.TryParse(GetArg("opacity", 1.0), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, opacity)
                        If opacity >= 0 AndAlso opacity <= 1 Then
                            Return opacity
                        Else
                            Return 1
                        End If
                    End Get
                End Property


                Public ReadOnly Property StampPosition As PositionInfo
                    Get
                        Dim pos As New PositionInfo
                        ' Lowercased with spaces removed, so "Top Left" matches "topleft". The
                        ' reverse diagonal keeps its hyphen and must be written
                        ' "reverse-diagonal".
                        Dim position_string As String = GetArg("position", "center").ToLower.Replace(" ", "").Trim
                        Select Case position_string
                            Case "top"
                                pos.HorizontalAlignment = HorizontalAlignment.Center
                                pos.VerticalAlignment = VerticalAlignment.Top
                                pos.Position = StampPdf.StampPosition.Top
                            Case "topleft"
                                pos.HorizontalAlignment = HorizontalAlignment.Left
                                pos.VerticalAlignment = VerticalAlignment.Top
                                pos.Position = StampPdf.StampPosition.TopLeft
                            Case "topright"
                                pos.HorizontalAlignment = HorizontalAlignment.Right
                                pos.VerticalAlignment = VerticalAlignment.Top
                                pos.Position = StampPdf.StampPosition.TopRight
                            Case "left"
                                pos.HorizontalAlignment = HorizontalAlignment.Left
                                pos.VerticalAlignment = VerticalAlignment.Center
                                pos.Position = StampPdf.StampPosition.Left
                            Case "bottomleft"
                                pos.HorizontalAlignment = HorizontalAlignment.Left
                                pos.VerticalAlignment = VerticalAlignment.Bottom
                                pos.Position = StampPdf.StampPosition.BottomLeft
                            Case "bottom"
                                pos.HorizontalAlignment = HorizontalAlignment.Center
                                pos.VerticalAlignment = VerticalAlignment.Bottom
                                pos.Position = StampPdf.StampPosition.Bottom
                            Case "bottomright"
                                pos.HorizontalAlignment = HorizontalAlignment.Right
                                pos.VerticalAlignment = VerticalAlignment.Bottom
                                pos.Position = StampPdf.StampPosition.BottomRight
                            Case "right"
                                pos.HorizontalAlignment = HorizontalAlignment.Right
                                pos.VerticalAlignment = VerticalAlignment.Center
                                pos.Position = StampPdf.StampPosition.Right
                            Case "diagonal"
                                pos.HorizontalAlignment = HorizontalAlignment.Center
                                pos.VerticalAlignment = VerticalAlignment.Center
                                pos.Position = StampPdf.StampPosition.Diagonal
                            Case "reverse-diagonal"
                                pos.HorizontalAlignment = HorizontalAlignment.Center
                                pos.VerticalAlignment = VerticalAlignment.Center
                                pos.Position = StampPdf.StampPosition.ReverseDiagonal
                            Case "center"
                                pos.HorizontalAlignment = HorizontalAlignment.Center
                                pos.VerticalAlignment = VerticalAlignment.Center
                                pos.Position = StampPdf.StampPosition.Center
                            ' Any unmatched string becomes an absolute position measured from the
                            ' top left. For example, "50, 80" becomes "50,80" and gives X 50 and Y
                            ' 80, a part that is not a number gives 0, and a string without
                            ' exactly one comma keeps the default indents of 100.
                            Case Else
                                pos.Position = StampPdf.StampPosition.Absolute
                                pos.HorizontalAlignment = HorizontalAlignment.Left
                                pos.VerticalAlignment = VerticalAlignment.Top

                                If position_string.Contains(",") Then
                                    Dim position_ary() As String = position_string.Split(New Char() {","})
                                    If position_ary.Count = 2 Then
                                        Dim xindent As Integer = 0
                                        Dim yindent As Integer = 0
                                        Integer.TryParse(position_ary(0), xindent)
                                        Integer.TryParse(position_ary(1), yindent)

                                        pos.XIndent = xindent
                                        pos.YIndent = yindent
                                    End If
                                End If
                        End Select

                        Return pos
                    End Get
                End Property

                Public ReadOnly Property StampImage As String
                    Get
                        Dim file_path As String = GetArg("file", "")
                        ' Missing or nonexistent paths come back as an empty string, and Convert
                        ' skips the image branch for such a setting.
                        If File.Exists(file_path) Then
                            Return file_path
                        Else
                            Return String.Empty
                        End If
                    End Get

                End Property

                Public ReadOnly Property Range As ArrayList
                    Get
                        ' Reuses the range parsing of Options by building a temporary instance
                        ' that carries only this setting's "range" string, resolved against the
                        ' page count given at construction.
                        Dim op As New StampPdf.Options With {
                            .PageRange = GetArg("range", "")
                        }
                        Return op.GetRangeList(m_totalPageCount)
                    End Get
                End Property

                Public ReadOnly Property PageSize As System.Drawing.Size
                    Get
                        ' "size" takes precedence, and "page-size" is read only when "size" is
                        ' empty.
                        Dim page_size_string As String = GetArg("size", "")
                        If String.IsNullOrEmpty(page_size_string) Then
                            page_size_string = GetArg("page-size", "")
                        End If
                        If Not String.IsNullOrEmpty(page_size_string) Then
                            ' Expects width and height separated by a lowercase "x". For example,
                            ' "800x600" gives 800 by 600, while a missing, unreadable or
                            ' non-positive part gives Size.Empty.
                            If page_size_string.Contains("x") Then
                                Dim page_size_ary As String() = page_size_string.Split(New Char() {"x"})
                                Dim width As Integer = 0
                                Dim height As Integer = 0
                                Integer.TryParse(page_size_ary(0), width)
                                Integer.TryParse(page_size_ary(1), height)

                                If width > 0 AndAlso height > 0 Then
                                    Return New System.Drawing.Size(width, height)
                                End If
                            End If
                        End If
                        Return System.Drawing.Size.Empty
                    End Get
                End Property
                ''' <summary>
                ''' Builds the HTML page that WkHtmlToPdf renders for a text stamp. The position
                ''' picks the CSS text-align and vertical-align values, the other settings fill
                ''' three style lists, and all of these replace placeholders in the StampBody
                ''' resource, which is then placed into HtmlTemplate.
                ''' </summary>
                Friend Function GetTextStampHtml(page_size As System.Drawing.Size) As String
                    Dim padding As Integer = 10
                    Dim text_align As CssTextAlign = CssTextAlign.center
                    Dim vertical_align As CssVerticalAlign = CssVerticalAlign.middle
                    Dim align_style As String = String.Empty
                    Dim inner_style_list As New List(Of String)
                    Dim outer_style_list As New List(Of String)
                    Dim middle_style_list As New List(Of String)
                    Select Case StampPosition.Position
                        Case StampPdf.StampPosition.Top
                            text_align = CssTextAlign.center
                            vertical_align = CssVerticalAlign.top
                        Case StampPdf.StampPosition.TopLeft
                            text_align = CssTextAlign.left
                            vertical_align = CssVerticalAlign.top
                        Case StampPdf.StampPosition.TopRight
                            text_align = CssTextAlign.right
                            vertical_align = CssVerticalAlign.top
                        Case StampPdf.StampPosition.Left
                            text_align = CssTextAlign.left
                            vertical_align = CssVerticalAlign.middle
                        Case StampPdf.StampPosition.BottomLeft
                            text_align = CssTextAlign.left
                            vertical_align = CssVerticalAlign.bottom
                        Case StampPdf.StampPosition.Bottom
                            text_align = CssTextAlign.center
                            vertical_align = CssVerticalAlign.bottom
                        Case StampPdf.StampPosition.BottomRight
                            text_align = CssTextAlign.right
                            vertical_align = CssVerticalAlign.bottom
                        Case StampPdf.StampPosition.Right
                            text_align = CssTextAlign.right
                            vertical_align = CssVerticalAlign.middle
                        Case StampPdf.StampPosition.Diagonal
                            ' The rotation follows the page's diagonal in degrees. For an 800 by
                            ' 600 size, Atan2(600, 800) is about 36.87 degrees, and an empty size
                            ' gives Atan2(0, 0), which is 0 and so no rotation.
                            Dim angle As Double = Math.Atan2(page_size.Height, page_size.Width) * 180 / Math.PI
                            text_align = CssTextAlign.center
                            vertical_align = CssVerticalAlign.middle
                            ' The angle is written with the invariant culture so that the decimal
                            ' point stays a dot inside the CSS.
                            inner_style_list.Add($"-webkit-transform: translateY(-50%) rotate({angle.ToString(Globalization.CultureInfo.InvariantCulture)}deg);")
                        Case StampPdf.StampPosition.ReverseDiagonal
                            ' Same angle as the diagonal case but negated, so the text tilts the
                            ' other way.
                            Dim angle As Double = -(Math.Atan2(page_size.Height, page_size.Width) * 180 / Math.PI)
                            text_align = CssTextAlign.center
                            vertical_align = CssVerticalAlign.middle
                            inner_style_list.Add($"-webkit-transform: translateY(-50%) rotate({angle.ToString(Globalization.CultureInfo.InvariantCulture)}deg);")
                        Case Else
                            text_align = CssTextAlign.center
                            vertical_align = CssVerticalAlign.middle
                    End Select
                    ' The same opacity rule goes into the outer, middle and inner style lists.
                    Dim common_style As String = $"opacity: {StampOpacity.ToString(Globalization.CultureInfo.InvariantCulture)};"
                    outer_style_list.Add(common_style)
                    outer_style_list.Add($"width: {page_size.Width}px;")
                    outer_style_list.Add($"height: {page_size.Height}px;")
                    middle_style_list.Add(common_style)
                    If Not String.IsNullOrEmpty(StampTextFont) Then
                        ' The font name is HTML-encoded before it goes into the style, and Arial
                        ' and sans-serif are appended as fallbacks.
                        inner_style_list.Add($"font-family: {System.Net.WebUtility.HtmlEncode(StampTextFont)},Arial,sans-serif;")
                    End If
                    If StampTextBackgroundColor <> System.Drawing.Color.Transparent Then inner_style_list.Add($"background: {Utils.ColorRGBtoHx16(StampTextBackgroundColor)};")
                    If StampTextFontColor <> System.Drawing.Color.Transparent Then inner_style_list.Add($"color: {Utils.ColorRGBtoHx16(StampTextFontColor)};")
                    inner_style_list.Add(common_style)
                    inner_style_list.Add($"font-size: {StampTextFontSize}px;")

                    Dim stamp_body As String = My.Resources.StampBody
                    stamp_body = stamp_body.Replace("{PADDING}", padding & "px")
                    stamp_body = stamp_body.Replace("{TEXT-ALIGN}", text_align.ToString)
                    stamp_body = stamp_body.Replace("{VERTICAL-ALIGN}", vertical_align.ToString)
                    stamp_body = stamp_body.Replace("{INNER-STYLE}", String.Join(vbCrLf, inner_style_list))
                    stamp_body = stamp_body.Replace("{MIDDLE-STYLE}", String.Join(vbCrLf, middle_style_list))
                    stamp_body = stamp_body.Replace("{OUTER-STYLE}", String.Join(vbCrLf, outer_style_list))
                    ' The stamp text is HTML-encoded, so characters such as "<" and "&" appear
                    ' literally instead of being read as markup.
                    stamp_body = stamp_body.Replace("{BODY}", System.Net.WebUtility.HtmlEncode(StampText))


                    Return My.Resources.HtmlTemplate.Replace("{BODY}", stamp_body)
                End Function

                Public Sub New(arg As Object, totalPageCount As Integer)
                    Me.m_args = arg
                    Me.m_totalPageCount = totalPageCount
                End Sub
            End Class


            ''' <summary>
            ''' Returns one setting per element of a non-empty "pages" JSON array, each reading its
            ''' own object. Otherwise it returns a single setting built from the top-level
            ''' arguments, so the result always holds at least one entry.
            ''' </summary>
            Public Function GetStampSettings(totalPageCount As Integer) As StampSetting()
                Dim ls_stamp_setting As New List(Of StampSetting)
                Dim pages As Object = GetArgs("pages")

                If pages IsNot Nothing AndAlso TypeOf (pages) Is JArray AndAlso pages.count > 0 Then
                    For Each page In DirectCast(pages, IEnumerable)
                        Dim setting As New StampSetting(page, totalPageCount)
                        ls_stamp_setting.Add(setting)
                    Next
                Else
                    Dim setting As New StampSetting(Me.Args, totalPageCount)
                    ls_stamp_setting.Add(setting)
                End If

                Return ls_stamp_setting.ToArray
            End Function
        End Class


        ''' <summary>
        ''' Created lazily on first access and reused afterwards, so the progress state in the
        ''' fields below carries across calls on the same instance.
        ''' </summary>
        Public Shared ReadOnly Property Instance() As StampPdf
            Get
                If m_instance Is Nothing Then
                    m_instance = New StampPdf
                End If
                Return m_instance
            End Get
        End Property
        Private Shared m_instance As Object = Nothing
        Private m_progressChangedDelegate As ProgressChangedDelegate = Nothing
        Private m_currentLoopIndex As Integer = 1
        ''' <summary>
        ''' Maps stamped-page progress onto the range from 10 to 100. With 4 operations in total,
        ''' the first call reports 1/4*90+10 = 32.5 and the fourth call reports 100. It is called
        ''' only inside the page loops, so a total of zero never reaches the division.
        ''' </summary>
        Private Sub UpdateAddStampProgress(totalPageCount As Integer)
            CallbackProgressDelegate(m_progressChangedDelegate, m_currentLoopIndex / totalPageCount * 100 * 0.9 + 10, 100)
            m_currentLoopIndex += 1
        End Sub
        Public Function Convert(options As Options, onProgressChangedDelegate As ProgressChangedDelegate, Optional onDebugDelegate As DebugDelegate = Nothing, Optional onTrackDelegate As TrackDelegate = Nothing) As ProcessResult
            Me.m_debugDelegate = onDebugDelegate
            ' Reset here because the counter lives on the shared instance and would otherwise
            ' continue from the previous call.
            m_currentLoopIndex = 1

            Me.m_progressChangedDelegate = onProgressChangedDelegate
            CallbackProgressDelegate(onProgressChangedDelegate, 0, 100)

            Dim process_result As New ProcessResult()
            options.OutputFile = options.GetOutputFile
            Using pdf As Aspose.Pdf.Document = GetAsposePdfDocument(options.InputFile, options.InputPassword)
                ' Removes the document's encryption after it has been opened with the input
                ' password, so the saved output carries none.
                pdf.Decrypt()
                Dim all_setting As StampPdf.Options.StampSetting() = options.GetStampSettings(pdf.Pages.Count)

                ' Sums the page count of every setting's range, and this sum is the denominator of
                ' UpdateAddStampProgress. A setting whose image file is missing still counts here
                ' even though it stamps nothing.
                Dim total_operation_times = 0
                all_setting.ToList.ForEach(Sub(s)
                                               total_operation_times += s.Range.Count
                                           End Sub)
                For Each setting In all_setting
                    Dim page_size As System.Drawing.Size = setting.PageSize

                    If options.StampType = StampPdf.StampType.Text Then
                        If "wkhtmltopdf" = "wkhtmltopdf" Then
                            ' Renders the stamp HTML to a one-page PDF of the requested size and
                            ' opens it as a document, and the temporary file is removed once it
                            ' has been loaded.
                            Dim one_page_pdf_file As String = WkHtmlToPdf.CreatePdf(setting.GetTextStampHtml(page_size), page_size)
                            Dim one_page_pdf As Aspose.Pdf.Document = GetAsposePdfDocument(one_page_pdf_file, "")
                            Utils.DeleteFile(one_page_pdf_file)
                            ' The rendered page already carries the stamp's position, rotation and
                            ' styling, so it is placed at the top left with zero indents to cover
                            ' the target page as it is.
                            Dim page_stamp As New PdfPageStamp(one_page_pdf.Pages(1))
                            page_stamp.Background = setting.StampLayoutBackground
                            page_stamp.XIndent = 0
                            page_stamp.YIndent = 0
                            page_stamp.HorizontalAlignment = HorizontalAlignment.Left
                            page_stamp.VerticalAlignment = VerticalAlignment.Top
                            CallbackProgressDelegate(onProgressChangedDelegate, 10, 100)
                            ' Range values are used directly as page numbers in Aspose's
                            ' collection, which counts from 1. An exception on one page is caught,
                            ' and the loop goes on to the next page.
                            For Each page_number In setting.Range
                                Try
                                    UpdateAddStampProgress(total_operation_times)
                                    pdf.Pages(page_number).AddStamp(page_stamp)
                                Catch ex As Exception

                                End Try

                            Next
                            ' Disposed only after every page of the range has been stamped,
                            ' because the page stamp is built from this document's first page.
                            one_page_pdf.Dispose()
                        Else
                            Dim text_stamp As New TextStamp(setting.StampText)
                            text_stamp.Background = setting.StampLayoutBackground
                            Try
                                If Not String.IsNullOrEmpty(setting.StampTextFont) Then
                                    text_stamp.TextState.Font = Aspose.Pdf.Text.FontRepository.FindFont(setting.StampTextFont)
                                End If
                            Catch ex As Exception

                            End Try
                            text_stamp.TextState.FontSize = setting.StampTextFontSize
                            text_stamp.TextState.ForegroundColor = Aspose.Pdf.Color.FromRgb(setting.StampTextFontColor)
                            Dim position_info = setting.StampPosition
                            If position_info.Position <> StampPdf.StampPosition.Absolute Then
                                text_stamp.HorizontalAlignment = position_info.HorizontalAlignment
                                text_stamp.VerticalAlignment = position_info.VerticalAlignment
                            End If

                            Select Case position_info.Position
                                Case StampPdf.StampPosition.Diagonal
                                    Dim angle As Double = Math.Atan2(pdf.PageInfo.Height, pdf.PageInfo.Width) * 180 / Math.PI
                                    text_stamp.RotateAngle = angle
                                Case StampPdf.StampPosition.ReverseDiagonal
                                    Dim angle As Double = -(Math.Atan2(pdf.PageInfo.Height, pdf.PageInfo.Width) * 180 / Math.PI)
                                    text_stamp.RotateAngle = angle
                                Case StampPdf.StampPosition.Absolute
                                    text_stamp.XIndent = position_info.XIndent
                                    text_stamp.YIndent = position_info.YIndent
                            End Select


                            text_stamp.Opacity = setting.StampOpacity
                            CallbackProgressDelegate(onProgressChangedDelegate, 10, 100)
                            For Each page_number In setting.Range
                                Try
                                    UpdateAddStampProgress(total_operation_times)
                                    pdf.Pages(page_number).AddStamp(text_stamp)
                                Catch ex As Exception

                                End Try
                            Next
                        End If

                    ElseIf File.Exists(setting.StampImage) Then
                        ' Margins and outline are set to zero so that the image alone decides the
                        ' placement, and Zoom scales the image by Helper.PixelToPointRatio.
                        Dim image_stamp As New ImageStamp(setting.StampImage) With
                            {
                                .Background = setting.StampLayoutBackground,
                                .BottomMargin = 0,
                                .TopMargin = 0,
                                .LeftMargin = 0,
                                .RightMargin = 0,
                                .OutlineWidth = 0,
                                .Zoom = Helper.PixelToPointRatio
                            }

                        Dim position_info = setting.StampPosition
                        ' Absolute positions leave the alignment at its default and rely on the X
                        ' and Y indents set below.
                        If position_info.Position <> StampPdf.StampPosition.Absolute Then
                            image_stamp.HorizontalAlignment = position_info.HorizontalAlignment
                            image_stamp.VerticalAlignment = position_info.VerticalAlignment
                        End If

                        Select Case position_info.Position
                            Case StampPdf.StampPosition.Diagonal
                                ' The diagonal case uses the negated page-diagonal angle and the
                                ' reverse case the positive one, computed from the document's
                                ' PageInfo and not from the size setting.
                                Dim angle As Double = -(Math.Atan2(pdf.PageInfo.Height, pdf.PageInfo.Width) * 180 / Math.PI)
                                image_stamp.RotateAngle = angle
                            Case StampPdf.StampPosition.ReverseDiagonal
                                Dim angle As Double = Math.Atan2(pdf.PageInfo.Height, pdf.PageInfo.Width) * 180 / Math.PI
                                image_stamp.RotateAngle = angle
                            Case StampPdf.StampPosition.Absolute
                                ' The X value is taken from the left edge and converted from
                                ' pixels to points by Helper.GetPointFromPixel.
                                image_stamp.XIndent = Helper.GetPointFromPixel(position_info.XIndent)
                                ' A PDF measures YIndent up from the bottom, while the setting
                                ' measures y down from the top. For example, a page height of 1000, an
                                ' image height of 200 and a y of 100 give 1000 - 200 - 100 = 700
                                ' pixels from the bottom, before conversion to points. Without a size
                                ' the page height is the document's own.
                                image_stamp.YIndent = If(setting.PageSize.IsEmpty, pdf.PageInfo.Height, Helper.GetPointFromPixel(setting.PageSize.Height)) - Helper.GetPointFromPixel(CInt(image_stamp.Height)) - Helper.GetPointFromPixel(position_info.YIndent)
                        End Select
                        image_stamp.Opacity = setting.StampOpacity
                        CallbackProgressDelegate(onProgressChangedDelegate, 10, 100)
                        For Each page_number In setting.Range
                            Try
                                UpdateAddStampProgress(total_operation_times)
                                pdf.Pages(page_number).AddStamp(image_stamp)
                            Catch ex As Exception

                            End Try

                        Next
                    End If
                Next

                ' Saved only after every setting has been applied, so the output file is written
                ' once.
                pdf.Save(options.OutputFile)
            End Using
            ' The closing report of 100 also covers runs in which no page was stamped, for example
            ' when every range is empty.
            CallbackProgressDelegate(onProgressChangedDelegate, 100, 100)
            process_result.State = EnumState.Success
            process_result.EndTime = Now
            process_result.InputOptions = options

            ' The output path is listed only when the file actually exists after saving.
            If process_result.State = EnumState.Success AndAlso File.Exists(options.OutputFile) Then
                process_result.OutputFiles.Add(options.OutputFile)
            End If
            Return process_result
        End Function

    End Class
End Namespace
