' Sets page rotations in a PDF from an "angle" argument whose property names are angles and whose
' values are page ranges. Convert opens the input with Aspose.Pdf, gets from the nested Options a
' dictionary that maps each rotation to page numbers, assigns Rotate on each listed page and saves
' to the resolved output path. Progress is reported as 0 of 100 before opening and as 100 of 100
' after saving. Instance hands out one lazily created processor, which keeps the debug callback
' from the latest Convert call.
Imports System.IO
Imports System.Collections.Generic
Imports Zenvitor.CommUtilities
Imports Newtonsoft.Json.Linq

Namespace Processors

    Public Class RotatePDF
        Inherits BaseProcessor

        Public Shared ReadOnly Property Instance() As RotatePDF
            Get
                If m_instance Is Nothing Then
                    m_instance = New RotatePDF()
                End If
                Return m_instance
            End Get
        End Property
        Private Shared m_instance As Object = Nothing


        Public Function Convert(options As Options, _
                                onProgressChangedDelegate As ProgressChangedDelegate, _
                                Optional onDebugDelegate As DebugDelegate = Nothing, _
                                Optional onTrackDelegate As TrackDelegate = Nothing) As ProcessResult

            'Debugging
            m_debugDelegate = onDebugDelegate

            Dim result As New ProcessResult()
            options.OutputFile = options.GetOutputFile()

            'start
            CallbackProgressDelegate(onProgressChangedDelegate, 0, 100)

            ' Using disposes the document even when parsing or saving throws; GetRotateArgs passes
            ' its exceptions on, so a parse error reaches the caller before anything is saved.
            Using mainDocument As Aspose.Pdf.Document = GetAsposePdfDocument(options.InputFile, options.InputPassword)

                Dim rotateDict = options.GetRotateArgs(mainDocument.Pages.Count)

                '通过遍历需要旋转的键（旋转角度）来对相应的页数进行旋转
                For Each pageSet As KeyValuePair(Of Aspose.Pdf.Rotation, ArrayList) In rotateDict

                    For pg As Integer = 1 To mainDocument.Pages.Count
                        ' ArrayList.Contains compares with Equals against a boxed Integer, so only
                        ' Integer entries equal to pg match.
                        If pageSet.Value.Contains((pg)) Then
                            ' Pages that are in no list keep their current rotation.
                            mainDocument.Pages(pg).Rotate = pageSet.Key
                        End If
                    Next

                Next


                mainDocument.Save(options.OutputFile)
            End Using

            ' Success is set once the save returns; a failure surfaces as an exception instead of
            ' a failed state.
            result.State = EnumState.Success
            result.InputOptions = options
            CallbackProgressDelegate(onProgressChangedDelegate, 100, 100)

            If result.State = EnumState.Success AndAlso File.Exists(options.OutputFile) Then
                result.OutputFiles.Add(options.OutputFile)
            End If

            Return result
        End Function

        Public Class Options
            Inherits BaseOptions

            Public Sub New()

            End Sub

            ''' <summary>
            ''' 解析并获取需要的旋转的页码，其数据结构为    KEY： 旋转角度     List 页面原始顺序
            ''' </summary>
            ''' <param name="totalPageCount">此参数目的在于如何像范围的范围中包含“-”字符，将被解释为最后一页。</param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Friend Function GetRotateArgs(totalPageCount As Integer) As Dictionary(Of Aspose.Pdf.Rotation, ArrayList)

                ' Only these three property names are used; any other name, such as "45", is
                ' skipped.
                Dim acceptedAngles As String() = {"90", "180", "270"}

                Dim rotateDict As New Dictionary(Of Aspose.Pdf.Rotation, ArrayList)

                ' An exception stops parsing and is passed on, so no file is saved with only some
                ' of the rotations.
                Try
                    ' If no angle argument is found, an empty dictionary is returned and Convert
                    ' saves the document without changes.
                    Dim jsonProperties = GetArgs(New String() {"angle"})
                    If jsonProperties Is Nothing Then
                        Return rotateDict
                    End If

                    For Each propertyObject As JProperty In jsonProperties

                        Dim propertyKey As String = propertyObject.Name

                        If Not Utils.InArray(propertyKey, acceptedAngles) Then
                            Continue For
                        End If

                        ' A temporary Options takes the property's value as its PageRange, so the
                        ' inherited GetRangeList parses each angle's pages with the same rules as
                        ' any other range.
                        Dim rangeObj As New Options With {.PageRange = CStr(propertyObject.Value)}
                        Dim rangeList As ArrayList = rangeObj.GetRangeList(totalPageCount)

                        ' An angle whose range yields no pages adds no entry to the dictionary.
                        If rangeList Is Nothing OrElse rangeList.Count = 0 Then
                            Continue For
                        End If

                        ' The initial value is always replaced, because the name check above
                        ' leaves only "90", "180" or "270".
                        Dim pdfRotation As Aspose.Pdf.Rotation = New Aspose.Pdf.Rotation
                        Select Case propertyKey
                            Case "90"
                                pdfRotation = Aspose.Pdf.Rotation.on90

                            Case "180"
                                pdfRotation = Aspose.Pdf.Rotation.on180

                            Case "270"
                                pdfRotation = Aspose.Pdf.Rotation.on270

                        End Select

                        ' For example, a property named "90" whose range gives pages 1 and 3 adds
                        ' on90 with a list of 1 and 3; Add would throw if the same rotation came
                        ' twice.
                        rotateDict.Add(pdfRotation, rangeList)

                    Next

                Catch ex As Exception
                    Throw
                End Try

                Return rotateDict

            End Function

        End Class

    End Class

End Namespace
