' Holds the shared pieces of a conversion pipeline: application-wide settings, per-file metadata,
' a base options class and a result record. BaseOptions carries the input and output files, the
' JSON-style Args, a page range string and timestamped log entries. GetRangeList and GetRangeLists
' turn the PageRange text into page numbers, and GetOutputFile picks the target path.
' ProcessResult collects the state, the input and output files and the timing, and ToString
' serializes all of it to JSON. LimitedPagesCount reads the shared Settings values, so those must
' be assigned before any options are evaluated.
Imports Zenvitor.CommUtilities

Namespace Processors

    ''' <summary>
    ''' Process-wide values kept in Shared properties, so every options and result object reads the
    ''' same values. BaseOptions.LimitedPagesCount reads AppActivated and
    ''' AppTrialVersionConvertPagesCount.
    ''' </summary>
    Public Class Settings
        Public Shared Property SolidframeworkLicenseCode As String = String.Empty

        Public Shared Property AppPurchaseUrl As String = String.Empty
        Public Shared Property AppCouponPurchaseUrl As String = String.Empty
        Public Shared Property AppLanguageCode As String = String.Empty
        Public Shared Property AppActivated As Boolean = False

        ''' <summary>
        ''' The value LimitedPagesCount returns while AppActivated is False. With the defaults, an
        ''' unactivated run reports 1.
        ''' </summary>
        Public Shared Property AppTrialVersionConvertPagesCount As Integer = 1
        Public Shared Property AppendAdsPage As Boolean = True
        Public Shared Property IsClient As Boolean = False
    End Class

    ''' <summary>
    ''' Per-file record for inputs and outputs. State starts as Success, so an entry counts as
    ''' successful until a caller changes it. ProcessResult.ToString reads ID, FileName, Password,
    ''' State, Exception and Info.
    ''' </summary>
    Public Class FileMetaInfo

        Public Property FileName As String = String.Empty
        Public Property Password As String = String.Empty
        Public Property ID As String = String.Empty
        Public Property State As EnumState = EnumState.Success

        Public Property Exception As Exception = Nothing
        ''' <summary>
        ''' When set, ProcessResult.ToString reads its Size and PageCount into the JSON. When
        ''' Nothing, that entry's Info is written as Nothing.
        ''' </summary>
        Public Property Info As FileInfo = Nothing
        Public Property IsImage As Boolean = False
        Public Property ImageRotateFlip As System.Drawing.RotateFlipType = System.Drawing.RotateFlipType.RotateNoneFlipNone
    End Class

    Public MustInherit Class BaseOptions

        ''' <summary>
        ''' Maps a step name to the timestamp at which it was recorded. Writing by key means a
        ''' repeated name keeps only its latest time.
        ''' </summary>
        Public m_logs_data As New Dictionary(Of String, Long)()

        Public Property ConvertPriority As enumConvertPriority = enumConvertPriority.Quality

        ''' <summary>
        ''' Rebuilt on every read by copying the entries into a Dictionary(Of Object, Object), which
        ''' is the type handed to Utils.SerializeDictionaryToJsonString.
        ''' </summary>
        Public Overridable ReadOnly Property LogsData As String
            Get
                Dim obj_dic As New Dictionary(Of Object, Object)()
                For Each key_value As KeyValuePair(Of String, Long) In m_logs_data
                    obj_dic(key_value.Key) = key_value.Value
                Next

                Return Utils.SerializeDictionaryToJsonString(obj_dic)
            End Get
        End Property

        Public Sub AppendLogsData(ByVal name As String)
            m_logs_data(name) = Utils.GetTimestamp(DateTime.UtcNow, False)
        End Sub

        ''' <summary>
        ''' Merges another log dictionary into this one. Entries from dic replace any existing
        ''' entries with the same key.
        ''' </summary>
        Public Sub CopyLogs(ByVal dic As Dictionary(Of String, Long))
            For Each key_value As KeyValuePair(Of String, Long) In dic
                m_logs_data(key_value.Key) = key_value.Value
            Next
        End Sub

        ''' <summary>
        ''' Used by GetOutputFile when no SuggestedOutputFile is given. Derived classes override it
        ''' to change the target format.
        ''' </summary>
        Public Overridable ReadOnly Property OutputFileExtension As String
            Get
                Return "pdf"
            End Get
        End Property

        Public Property OutputFile As String

        Public Property ActionType As Actions.enumActionType = Actions.enumActionType.Unknown

        ''' <summary>
        ''' Reads only the first input entry. When InputFiles is set it must hold at least one
        ''' element, because element 0 is read without a length check.
        ''' </summary>
        Friend ReadOnly Property InputFile As String
            Get
                If InputFiles IsNot Nothing Then
                    Return InputFiles(0).FileName
                End If

                Return String.Empty
            End Get
        End Property

        Friend ReadOnly Property InputPassword As String
            Get
                If InputFiles IsNot Nothing Then
                    Return InputFiles(0).Password
                End If

                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Returns the trial page count while the app is not activated, and 0 once it is. With the
        ''' defaults, that is 1 before activation and 0 after.
        ''' </summary>
        Public ReadOnly Property LimitedPagesCount As Integer
            Get
                If Not Settings.AppActivated Then
                    Return Settings.AppTrialVersionConvertPagesCount
                End If

                Return 0
            End Get
        End Property

        Public Property OutputFiles As FileMetaInfo() = Nothing

        Public Property InputFiles As FileMetaInfo() = Nothing

        Public Property OutputDir As String = String.Empty

        Public Property SuggestedOutputFile As String = String.Empty

        ''' <summary>
        ''' The source that GetArg and GetArgs query through Utils.GetJsonValueFromKey.
        ''' </summary>
        Public Property Args As Object = Nothing

        ''' <summary>
        ''' Looks up one key in Args and returns the found value's ToString. Otherwise it returns
        ''' default_value through CStr, so a missing key gives "" unless a default is passed.
        ''' </summary>
        Friend Function GetArg(ByVal key As String, Optional ByVal default_value As Object = "") As String
            Dim v = GetArgs(New String() {key})
            If v IsNot Nothing Then
                Return v.ToString()
            End If

            Return CStr(default_value)
        End Function

        ''' <summary>
        ''' A Nothing key array returns Nothing without consulting Args. Otherwise the whole array
        ''' goes to Utils.GetJsonValueFromKey.
        ''' </summary>
        Friend Function GetArgs(Optional ByVal keys As String() = Nothing) As Object
            If keys Is Nothing Then
                Return Nothing
            End If

            Return Utils.GetJsonValueFromKey(Args, keys)
        End Function

        Friend Function GetArgs(ByVal key As String) As Object
            Return GetArgs(New String() {key})
        End Function

        ''' <summary>
        ''' Same lookup as the single-key GetArg, but it reads from the given JObject instead of
        ''' Args.
        ''' </summary>
        Friend Function GetArg(ByVal obj As Newtonsoft.Json.Linq.JObject, ByVal key As String, Optional ByVal default_value As Object = "") As String
            Dim v = GetArgs(obj, New String() {key}, "")
            If v IsNot Nothing Then
                Return v.ToString()
            End If

            Return CStr(default_value)
        End Function

        Friend Function GetArgs(ByVal obj As Newtonsoft.Json.Linq.JObject, ByVal keys As String(), Optional ByVal default_value As Object = "") As Object
            If keys Is Nothing Then
                Return Nothing
            End If

            Return Utils.GetJsonValueFromKey(obj, keys)
        End Function

        Private m_pagerange As String = String.Empty
        ''' <summary>
        ''' The setter strips spaces and keeps the text Utils.RegexGet returns for the pattern of
        ''' digits, commas, hyphens and "z". Only a non-empty match replaces the stored value, so
        ''' input with no such characters leaves the previous range in place.
        ''' </summary>
        Public Overridable Property PageRange() As String
            Set(value As String)
                value = value.Trim().Replace(" ", "")
                Dim match = Utils.RegexGet(value, "[\d\,\-z]+", True)
                If Not String.IsNullOrEmpty(match) Then
                    m_pagerange = match
                End If
            End Set
            Get
                Return m_pagerange
            End Get
        End Property


        ''' <summary>
        ''' Returns one flat, sorted list of distinct page numbers. Comma items are single pages or
        ''' "a-b" spans, and "z" stands for totalCount. Example: "5,1-3,2" with totalCount 4 adds 5,
        ''' then 1, 2, 3; the second 2 is skipped, sorting gives 1,2,3,5, and filtering drops 5 to
        ''' give 1,2,3.
        ''' </summary>
        Public Function GetRangeList(ByVal totalCount As Integer) As ArrayList
            If totalCount <= 0 Then
                totalCount = 1
            End If

            Dim arr As ArrayList = Nothing
            If Not String.IsNullOrEmpty(PageRange) Then
                Dim items = PageRange.Split(","c)
                arr = New ArrayList()

                For Each it As String In items
                    If IsNumeric(it) Then
                        If it > 0 AndAlso Not arr.Contains(Int32.Parse(it)) Then
                            arr.Add(Int32.Parse(it))
                        End If
                    Else
                        If it.Contains("-"c) Then '1-3
                            Dim s = it.Split("-"c)
                            Dim r1 = 0
                            Dim r2 = 0

                            ' "z" at either end becomes totalCount before parsing. A missing end
                            ' fails TryParse and stays 0, so "3-" with totalCount 10 yields 1
                            ' through 3.
                            If s(0) = "z" Then
                                s(0) = totalCount
                            End If

                            If s(1) = "z" Then
                                s(1) = totalCount
                            End If

                            Int32.TryParse(s(0), r1)
                            Int32.TryParse(s(1), r2)
                            ' The smaller end is clamped to 1 and the two ends may come in either
                            ' order. Example: "z-2" with totalCount 10 gives min 2 and max 10, so
                            ' pages 2 through 10.
                            Dim min = Math.Max(1, System.Math.Min(r1, r2))
                            Dim max = Math.Max(r1, r2)

                            For i = min To max
                                If Not arr.Contains(i) Then
                                    arr.Add(i)
                                End If
                            Next
                        End If
                    End If
                Next

                'sort numbers
                arr.Sort()
            End If

            ' An empty PageRange selects every page from 1 to totalCount. A non-empty range that
            ' yields no pages, such as "z", returns an empty list instead of all pages.
            If arr Is Nothing Then
                arr = New ArrayList()
                For i = 1 To totalCount
                    arr.Add(i)
                Next
            Else
                'filter invalid infos
                Dim d = New ArrayList()
                ' Drops pages above totalCount. The lower bound is already enforced by the "> 0"
                ' check and the clamp to 1.
                For Each n In arr
                    If n <= totalCount Then
                        d.Add(n)
                    End If
                Next

                Return d
            End If

            Return arr
        End Function

        ''' <summary>
        ''' Returns one sorted group per comma item, so duplicates are removed only within a group.
        ''' An item that yields no valid page still adds an empty group. Example: "1-3,2,9" with
        ''' totalCount 5 gives [1,2,3], [2], []. With no PageRange, the result is a single group of
        ''' every page.
        ''' </summary>
        Public Function GetRangeLists(ByVal totalCount As Integer) As ArrayList

            If totalCount <= 0 Then
                totalCount = 1
            End If

            Dim arr As ArrayList = Nothing
            If Not String.IsNullOrEmpty(PageRange) Then
                Dim items = PageRange.Split(","c)
                arr = New ArrayList()

                For Each it As String In items
                    Dim arr_grp = New ArrayList()
                    If IsNumeric(it) Then
                        If Not arr_grp.Contains(it) AndAlso it > 0 AndAlso it <= totalCount Then
                            arr_grp.Add(Int32.Parse(it))
                        End If
                    Else
                        If it.Contains("-"c) Then '1-3
                            Dim s = it.Split("-"c)
                            Dim r1 = 0
                            Dim r2 = 0

                            If s(0) = "z" Then
                                s(0) = totalCount
                            End If

                            If s(1) = "z" Then
                                s(1) = totalCount
                            End If

                            Int32.TryParse(s(0), r1)
                            Int32.TryParse(s(1), r2)
                            Dim min = Math.Max(1, System.Math.Min(r1, r2))
                            Dim max = Math.Max(r1, r2)

                            For i = min To max
                                ' Bounds are checked inside the loop here, unlike GetRangeList.
                                ' For example, "3-z" with totalCount 5 adds 3, 4, 5 and nothing
                                ' beyond totalCount.
                                If (Not arr_grp.Contains(i)) AndAlso i > 0 AndAlso i <= totalCount Then
                                    arr_grp.Add(i)
                                End If
                            Next
                        End If
                    End If

                    arr_grp.Sort()
                    arr.Add(arr_grp)
                Next

            End If

            If arr Is Nothing Then
                arr = New ArrayList()
                Dim d = New ArrayList()
                For i = 1 To totalCount
                    d.Add(i)
                Next

                arr.Add(d)
            End If

            Return arr
        End Function

        ''' <summary>
        ''' A non-blank SuggestedOutputFile wins; otherwise the name is derived from the first input
        ''' file. IIf evaluates both arguments, so the shared overload still runs, and
        ''' Utils.CreateDirectory is called on OutputDir, even when the suggested name is returned.
        ''' </summary>
        Public Function GetOutputFile() As String
            Return IIf(Not String.IsNullOrWhiteSpace(SuggestedOutputFile), SuggestedOutputFile, GetOutputFile(InputFile, OutputDir, OutputFileExtension, "", ""))
        End Function

        ''' <summary>
        ''' Creates outputDir, then builds prefix + input base name + postfix + "." + extension, and
        ''' passes the combined path through Utils.GetNoDuplicateName. Example: input "Report.docx",
        ''' extension ".PDF" and postfix "_1" give "Report_1.pdf" inside outputDir.
        ''' </summary>
        Friend Shared Function GetOutputFile(ByVal inputFile As String, ByVal outputDir As String, ByVal extension As String, Optional ByVal prefix As String = "", Optional ByVal postfix As String = "") As String
            Utils.CreateDirectory(outputDir, "")

            Dim name = IO.Path.GetFileNameWithoutExtension(inputFile)
            If Not String.IsNullOrEmpty(prefix) Then
                name = prefix & name
            End If

            If Not String.IsNullOrEmpty(postfix) Then
                name += postfix
            End If

            ' The extension is lowercased and trimmed, and its leading dots are removed, so "pdf",
            ' ".pdf" and " .PDF" all produce the same name.
            Dim output_filename = String.Format("{0}.{1}", name, (extension.ToLower().Trim()).TrimStart("."c))

            Return Utils.GetNoDuplicateName(IO.Path.Combine(outputDir, output_filename))
        End Function
    End Class


    ''' <summary>
    ''' Result record for one run. It holds the state, the files, the timing and optional
    ''' statistics, and ToString turns them into JSON.
    ''' </summary>
    Public Class ProcessResult

        Private m_state As EnumState = EnumState.Unknown
        ''' <summary>
        ''' Assigning Success clears Exception. An exception set before State becomes Success is
        ''' therefore lost, so assign the state first and the exception afterwards.
        ''' </summary>
        Public Property State() As EnumState
            Get
                Return m_state
            End Get
            Set(value As EnumState)
                m_state = value
                If State = EnumState.Success Then
                    Exception = Nothing
                End If
            End Set
        End Property

        Public ReadOnly Property StateDescription() As String
            Get
                Return State.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Created on first read, so the getter never returns Nothing even after Nothing is
        ''' assigned.
        ''' </summary>
        Private m_input_infos As List(Of FileMetaInfo)
        Public Property InputFiles() As List(Of FileMetaInfo)
            Get
                If m_input_infos Is Nothing Then
                    m_input_infos = New List(Of FileMetaInfo)()
                End If
                Return m_input_infos
            End Get
            Set(value As List(Of FileMetaInfo))
                m_input_infos = value
            End Set
        End Property


        ''' <summary>
        ''' Holds either FileMetaInfo entries or plain file name values. ToString handles both
        ''' kinds.
        ''' </summary>
        Private m_output_infos As List(Of Object)
        Public Property OutputFiles() As List(Of Object)
            Get
                If m_output_infos Is Nothing Then
                    m_output_infos = New List(Of Object)()
                End If
                Return m_output_infos
            End Get
            Set(value As List(Of Object))
                m_output_infos = value
            End Set
        End Property


        Public Property Exception() As Exception = Nothing


        ''' <summary>
        ''' Field initializers run in order, and the constructor then sets StartTime to Now again,
        ''' so StartTime is not earlier than the initial EndTime. ConvertStatistics stays Nothing
        ''' until EndTime is assigned a later time.
        ''' </summary>
        Public ReadOnly Property StartTime() As DateTime = Now
        Public Property EndTime() As DateTime = Now

        Private ReadOnly Property ConvertMilliseconds As Integer
            Get
                Dim milliseconds As Long = Utils.GetTotalMilliseconds(EndTime) - Utils.GetTotalMilliseconds(StartTime)
                Return CInt(milliseconds)
            End Get
        End Property


        Public Property CheckStatistics As Object = Nothing

        ''' <summary>
        ''' Recomputed from StartTime and EndTime on every read, so it changes whenever EndTime is
        ''' updated.
        ''' </summary>
        Public ReadOnly Property ConvertStatistics As Object
            Get
                Return GetStatisticsInfo(StartTime, EndTime)
            End Get
        End Property

        Public Property TotalStatistics As Object = Nothing


        Private m_input_options As BaseOptions = Nothing
        Friend Property InputOptions As BaseOptions
            Get
                Return m_input_options
            End Get
            Set(value As BaseOptions)
                m_input_options = value
            End Set
        End Property

        Public Property ConvertPriority As enumConvertPriority = enumConvertPriority.Speed

        Public Sub New()
            _StartTime = Now
        End Sub

        ''' <summary>
        ''' Returns Nothing unless endTime is later than startTime. TotalSeconds carries the
        ''' millisecond difference, so a 1.5 second run gives TotalSeconds = 1500.
        ''' </summary>
        Public Shared Function GetStatisticsInfo(ByVal startTime As DateTime, ByVal endTime As DateTime) As Object
            Dim milliseconds As Long = Utils.GetTotalMilliseconds(endTime) - Utils.GetTotalMilliseconds(startTime)
            If milliseconds <= 0 Then
                Return Nothing
            End If

            Return New With {
            .StartTime = startTime.ToString("yyyy/MM/dd HH:mm:ss.fff"),
            .EndTime = endTime.ToString("yyyy/MM/dd HH:mm:ss.fff"),
            .StartTimestamp = Utils.GetTimestamp(startTime, True),
            .EndTimestamp = Utils.GetTimestamp(endTime, True),
            .TotalSeconds = milliseconds
            }
        End Function

        Public Property ParsePdfInfo As Object

        ''' <summary>
        ''' Builds nested anonymous objects and serializes them. The input and output lists stay
        ''' Nothing when there is nothing to add, so they appear as null. Each input's Password is
        ''' copied into the JSON as it stands.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim input_files As List(Of Object) = Nothing
            If InputFiles IsNot Nothing Then
                For Each info In InputFiles
                    Dim _file As Object = Nothing
                    If info.Info IsNot Nothing Then
                        _file = New With {
                        .Size = info.Info.Size,
                        .PageCount = info.Info.PageCount
                    }
                    End If
                    Dim exception_message As String = String.Empty
                    If info.Exception IsNot Nothing Then
                        exception_message = info.Exception.Message
                    End If
                    If input_files Is Nothing Then
                        input_files = New List(Of Object)
                    End If

                    input_files.Add(New With {
                        .No_ = info.ID,
                        .FileName = info.FileName,
                        .Password = info.Password,
                        .State = New With {
                                                .Value = info.State,
                                                .Description = info.State.ToString(),
                                                .ExceptionMessage = exception_message
                                            },
                            .Info = _file
                    })
                Next
            End If

            Dim output_files As List(Of Object) = Nothing
            ' A FileMetaInfo entry contributes its FileName, plus Size and PageCount when Info is
            ' set. Any other entry is converted with CStr and gets no Info.
            If OutputFiles IsNot Nothing AndAlso OutputFiles.Count > 0 Then
                For Each _info In OutputFiles
                    Dim outputfile As String = String.Empty
                    Dim obj As Object = Nothing
                    If TypeOf _info Is FileMetaInfo Then
                        ' _info is typed Object, so this .Info access is late-bound and relies on
                        ' Option Strict being off.
                        If _info.Info IsNot Nothing Then
                            obj = New With {
                        .Size = _info.Info.Size,
                        .PageCount = _info.Info.PageCount
                    }
                        End If

                        outputfile = CType(_info, FileMetaInfo).FileName
                    Else
                        outputfile = CStr(_info)
                    End If

                    If output_files Is Nothing Then
                        output_files = New List(Of Object)()
                    End If
                    output_files.Add(New With {
                        .FileName = outputfile,
                        .Info = obj
                    })
                Next
            End If

            Dim exceptioninfo As String = String.Empty
            If Exception IsNot Nothing Then
                exceptioninfo = Exception.Message
            End If

            ' The two shapes differ only in the PdfInfo key, which is present only when
            ' ParsePdfInfo has been set.
            Dim re As Object
            If ParsePdfInfo IsNot Nothing Then
                re = New With {
                    Key .State_ = New With {
                    .Value = State,
                    .Description = State.ToString(),
                    .ExceptionMessage = exceptioninfo
                },
                    Key .Files = New With {
                    Key .InputFiles = input_files,
                    Key .OutputFiles = output_files
                },
                    Key .Statistics = New With {
                    Key .CheckStatistics = CheckStatistics,
                    Key .ConvertStatistics = ConvertStatistics,
                    Key .TotalStatistics = TotalStatistics
                },
                    Key .PdfInfo = ParsePdfInfo
                }
            Else
                re = New With {
                    Key .State_ = New With {
                    .Value = State,
                    .Description = State.ToString(),
                    .ExceptionMessage = exceptioninfo
                },
                    Key .Files = New With {
                    Key .InputFiles = input_files,
                    Key .OutputFiles = output_files
                },
                    Key .Statistics = New With {
                    Key .CheckStatistics = CheckStatistics,
                    Key .ConvertStatistics = ConvertStatistics,
                    Key .TotalStatistics = TotalStatistics
                }
                }
            End If

            Return Utils.SerializeObjectToJsonString(re)
        End Function

    End Class

    Public Class ProgressEventArgs
        Public Progress As Integer = 0
    End Class

    ''' <summary>
    ''' Pairs a SolidFramework PdfDocument with a state. The state starts as Success and the
    ''' document as Nothing.
    ''' </summary>
    Public Class SolidFrameworkPdfDocument
        Public Property Document As SolidFramework.Pdf.PdfDocument = Nothing
        Public Property State As EnumState = EnumState.Success
    End Class

End Namespace
