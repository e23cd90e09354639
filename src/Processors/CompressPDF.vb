' Compresses a PDF, first through CloudPDFConvert when the priority is Quality. If that does not
' succeed, local back-ends are tried in an order chosen by the "processer" argument. They share
' one ProcessResult: the working Proc_ methods return at once when State is already Success, so
' the first success decides the output and later ones do nothing. Before writing, those methods
' recompute Options.OutputFile. The APDCMPSDK back-end is a native library used through one shared
' instance, whose calls are serialized by a lock.
Imports System.Text
Imports System.Windows.Forms
Imports System.IO
Imports System.Threading
Imports Aspose
Imports Aspose.Pdf.Optimization
Imports Zenvitor.CommUtilities
Imports System.Runtime.InteropServices


Namespace Processors
    Public Class CompressPDF
        Inherits BaseProcessor
        Private Shared m_instance = Nothing
        Public Shared ReadOnly Property Instance() As CompressPDF
            Get
                If (m_instance Is Nothing) Then m_instance = New CompressPDF
                Return m_instance
            End Get
        End Property

        Public Function Convert(options As Options, onProgressChangedDelegate As BaseProcessor.ProgressChangedDelegate, Optional onDebugDelegate As BaseProcessor.DebugDelegate = Nothing, Optional onTrackDelegate As BaseProcessor.TrackDelegate = Nothing) As ProcessResult
            Dim result As New ProcessResult
            ' Stored in the base class field; the cloud call below receives Nothing as its debug
            ' delegate.
            m_debugDelegate = onDebugDelegate

            CallbackProgressDelegate(onProgressChangedDelegate, 0, 100)
            options.OutputFile = options.GetOutputFile

            ' Choosing solidframework forces Quality, so a cloud attempt comes first for it.
            If options.Processer = "solidframework" Then
                options.ConvertPriority = enumConvertPriority.Quality
            End If
            result.ConvertPriority = options.ConvertPriority
            If options.ConvertPriority = enumConvertPriority.Quality Then
                Dim cloudOptions As New CloudPDFConvert.Options With {.InputFiles = options.InputFiles, .OutputDir = options.OutputDir, .ActionType = Actions.enumActionType.CompressPdf, .InnerOptions = options}
                ' The cloud result replaces the local object; when it is not Success it is kept
                ' and reused by the local path below.
                result = CloudPDFConvert.Instance.Convert(cloudOptions, onProgressChangedDelegate, Nothing, onTrackDelegate)
                If result.State = EnumState.Success Then
                    result.EndTime = Now
                    result.InputOptions = options
                    Return result
                End If
            End If
            ' Resets the priority and state left by a failed or skipped cloud attempt, so the
            ' state describes only the local back-ends; any state other than Success lets the
            ' first working back-end run.
            result.ConvertPriority = enumConvertPriority.Speed
            result.State = EnumState.Unknown
            ' For example, processer "aspose" tries Aspose, then APDCMPSDK, then SolidFramework,
            ' then cpdf; an empty or unknown value starts with APDCMPSDK.
            Select Case options.Processer
                Case "solidframework"
                    Proc_SolidFramework(options, result)
                    Proc_APDCMPSDK(options, result)
                    Proc_Aspose(options, result)
                    Proc_Cpdf(options, result)
                Case "aspose"
                    Proc_Aspose(options, result)
                    Proc_APDCMPSDK(options, result)
                    Proc_SolidFramework(options, result)
                    Proc_Cpdf(options, result)
                Case "cpdf"
                    Proc_Cpdf(options, result)
                    Proc_APDCMPSDK(options, result)
                    Proc_SolidFramework(options, result)
                    Proc_Aspose(options, result)
                Case Else
                    Proc_APDCMPSDK(options, result)
                    Proc_SolidFramework(options, result)
                    Proc_Aspose(options, result)
                    Proc_Cpdf(options, result)
            End Select
            CallbackProgressDelegate(onProgressChangedDelegate, 100, 100)
            result.EndTime = Now
            result.InputOptions = options
            ' The output is reported only when a back-end succeeded and the file is actually on
            ' disk.
            If result.State = EnumState.Success AndAlso File.Exists(options.OutputFile) Then
                result.OutputFiles.Add(options.OutputFile)
            End If
            Return result
        End Function

        Private Sub Proc_SolidFramework(ByRef options As Options, ByRef result As ProcessResult)
        End Sub

        Private Sub Proc_Aspose(ByRef options As Options, ByRef result As ProcessResult)
            ' Skips when an earlier back-end already succeeded; Proc_Cpdf and Proc_APDCMPSDK open
            ' with the same guard.
            If result.State = EnumState.Success Then Exit Sub
            Logger.StdOut("Proc_Aspose", System.ConsoleColor.White)

            Try
                ' Opens with the input password; Decrypt then removes the encryption so the saved
                ' copy is written without it.
                Using doc As Pdf.Document = BaseProcessor.GetAsposePdfDocument(options.InputFile, options.InputPassword)
                    doc.Decrypt()
                    Dim opts As New OptimizationOptions
                    opts.LinkDuplcateStreams = True
                    opts.RemoveUnusedObjects = True
                    opts.RemoveUnusedStreams = True
                    opts.RemovePrivateInfo = True
                    opts.AllowReusePageContent = True
                    opts.ImageCompressionOptions.CompressImages = True
                    opts.ImageCompressionOptions.ImageQuality = options.ImageQuality
                    opts.ImageCompressionOptions.ResizeImages = True
                    ' The page width, rounded to an integer by CInt, is used as the cap on image
                    ' resolution.
                    opts.ImageCompressionOptions.MaxResolution = CInt(doc.PageInfo.Width)
                    doc.OptimizeResources(opts)
                    ' Recomputed right before saving, as the other working back-ends also do.
                    options.OutputFile = options.GetOutputFile
                    doc.Save(options.OutputFile)
                End Using
                result.State = EnumState.Success
            Catch ex As Exception
                ' A failure is recorded but not rethrown, so the next back-end in Convert's order
                ' still runs.
                result.State = EnumState.Failed
            End Try

        End Sub

        Private Sub Proc_Cpdf(ByRef options As Options, ByRef result As ProcessResult)
            If result.State = EnumState.Success Then Exit Sub
            Logger.StdOut("Proc_Cpdf", System.ConsoleColor.White)

            Try
                options.OutputFile = options.GetOutputFile
                ' A False return leaves State unchanged, so the next back-end still runs; only an
                ' exception marks it Failed.
                If CPdf.Squeezing(options.InputFile, options.InputPassword, options.OutputFile) Then
                    result.State = EnumState.Success
                End If
            Catch ex As Exception
                result.State = EnumState.Failed
            End Try


        End Sub

        Private Sub Proc_APDCMPSDK(ByRef options As Options, ByRef result As ProcessResult)
            If result.State = EnumState.Success Then Exit Sub
            Logger.StdOut("Proc_APDCMPSDK", System.ConsoleColor.White)

            Try
                options.OutputFile = options.GetOutputFile
                ' First use of Instance initializes the native library; RunProcess performs the
                ' call under a shared lock.
                If APDCMPSDK.Instance.RunProcess(options.InputFile, options.InputPassword, options.OutputFile) Then
                    result.State = EnumState.Success
                End If
            Catch ex As Exception
                result.State = EnumState.Failed
            End Try
        End Sub

        Public Class Options
            Inherits BaseOptions

            Public ReadOnly Property ImageQuality As Integer
                Get
                    ' Clamped to the range 1 to 100. TryParse sets result to 0 when parsing fails,
                    ' so a non-numeric value such as "abc" ends as 1, not 90. "150" becomes 100
                    ' and "0" becomes 1.
                    Dim defaultImageQuality As Integer = 90
                    Dim result As Integer = defaultImageQuality
                    Integer.TryParse(GetArg("image-quality", defaultImageQuality), result)
                    If result < 1 Then result = 1
                    If result > 100 Then result = 100
                    Return result
                End Get
            End Property

            Friend ReadOnly Property Processer() As String
                Get
                    ' Empty when the argument is absent, which selects Convert's Case Else order.
                    Return GetArg("processer", "")
                End Get
            End Property

        End Class


        ''' <summary>
        ''' Wraps the native PDFCompressor.dll. The constructor initializes its environment and
        ''' registers progress callbacks, RunProcess opens, optimizes and closes one document, and
        ''' Dispose frees the environment. Every import uses Cdecl and Unicode strings, except the
        ''' password, which is marshalled as an ANSI string.
        ''' </summary>
        Public Class APDCMPSDK
            Implements IDisposable

            <DllImport("PDFCompressor.dll", EntryPoint:="APDCMPSDK_InitEnv", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
            Private Shared Sub APDCMPSDK_InitEnv()
            End Sub
            <DllImport("PDFCompressor.dll", EntryPoint:="APDCMPSDK_FreeEnv", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
            Private Shared Sub APDCMPSDK_FreeEnv()
            End Sub
            <DllImport("PDFCompressor.dll", EntryPoint:="APDCMPSDK_SetProgressCallbacks", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
            Private Shared Sub APDCMPSDK_SetProgressCallbacks(callbacks As ASWD_PROGRESSCALLBACKS)
            End Sub

            <DllImport("PDFCompressor.dll", EntryPoint:="APDCMPSDK_NeedDocPassword", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
            Public Shared Function APDCMPSDK_NeedDocPassword(pszFile As String) As Integer
            End Function
            ''' <summary>
            ''' Returns a document handle, which RunProcess treats as open when non-zero and closes
            ''' in its Finally block.
            ''' </summary>
            <DllImport("PDFCompressor.dll", EntryPoint:="APDCMPSDK_OpenDocument", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
            Public Shared Function APDCMPSDK_OpenDocument(pszFile As String, <MarshalAs(UnmanagedType.LPStr)> pwd As String) As IntPtr
            End Function
            <DllImport("PDFCompressor.dll", EntryPoint:="APDCMPSDK_CloseDocument", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
            Public Shared Sub APDCMPSDK_CloseDocument(doc As IntPtr)
            End Sub
            <DllImport("PDFCompressor.dll", EntryPoint:="APDCMPSDK_DoOptimze", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
            Public Shared Function APDCMPSDK_DoOptimze(doc As IntPtr, pszComponent As String, pszDestFile As String) As Integer
            End Function

            ''' <summary>
            ''' Signatures of the native progress callbacks: a document handle with a maximum and a
            ''' position, plus a page count and page index for image compression.
            ''' </summary>
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Private Delegate Sub Progress2Handler(doc As IntPtr, nMax As Integer, nPos As Integer)
            <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
            Private Delegate Sub Progress4Handler(doc As IntPtr, nPages As Integer, iPage As Integer, nMax As Integer, nPos As Integer)

            Private Sub PostDocLevelProgress(doc As IntPtr, nMax As Integer, nPos As Integer)
            End Sub
            Private Sub PostPageLevelProgress(doc As IntPtr, nMax As Integer, nPos As Integer)
            End Sub
            Private Sub PostCreateFileProgress(doc As IntPtr, nMax As Integer, nPos As Integer)
            End Sub
            Private Sub PostImgCompressProgress(doc As IntPtr, nPages As Integer, iPage As Integer, nMax As Integer, nPos As Integer)
            End Sub

            ''' <summary>
            ''' Sequential layout fixes the four function pointers in declaration order, so
            ''' reordering the fields changes what the native side receives. Being a class, it is
            ''' passed to APDCMPSDK_SetProgressCallbacks as a pointer to these fields.
            ''' </summary>
            <StructLayout(LayoutKind.Sequential)>
            Private Class ASWD_PROGRESSCALLBACKS
                <MarshalAs(UnmanagedType.FunctionPtr)> Public PostDocLevelProgress As Progress2Handler
                <MarshalAs(UnmanagedType.FunctionPtr)> Public PostPageLevelProgress As Progress2Handler
                <MarshalAs(UnmanagedType.FunctionPtr)> Public PostImgCompressProgress As Progress4Handler
                <MarshalAs(UnmanagedType.FunctionPtr)> Public PostCreateFileProgress As Progress2Handler
            End Class

            ''' <summary>
            ''' Holding the delegates in an instance field keeps them reachable while the instance
            ''' lives. Function pointers marshalled from delegates stay valid only while those
            ''' delegates are not collected.
            ''' </summary>
            Private _Callbacks As New ASWD_PROGRESSCALLBACKS With {
                    .PostDocLevelProgress = New Progress2Handler(AddressOf PostDocLevelProgress),
                    .PostPageLevelProgress = New Progress2Handler(AddressOf PostPageLevelProgress),
                    .PostImgCompressProgress = New Progress4Handler(AddressOf PostImgCompressProgress),
                    .PostCreateFileProgress = New Progress2Handler(AddressOf PostCreateFileProgress)
                }

            Private ReadOnly Property Callbacks() As ASWD_PROGRESSCALLBACKS
                Get
                    Return _Callbacks
                End Get
            End Property

            ''' <summary>
            ''' Runs under the shared Mutex, so only one thread uses the native library at a time;
            ''' the same lock guards creation of the instance. The Return inside Try still runs
            ''' Finally, which closes the handle before the result leaves. A non-zero DoOptimze
            ''' result means True, and an exception is swallowed and ends in the Return False after
            ''' the lock.
            ''' </summary>
            Public Function RunProcess(inputFile As String, password As String, outputFile As String) As Boolean
                Dim doc As IntPtr = IntPtr.Zero
                SyncLock Mutex
                    Try
                        doc = APDCMPSDK_OpenDocument(inputFile, password)
                        Return APDCMPSDK_DoOptimze(doc, Component, outputFile) <> 0
                    Catch ex As Exception

                    Finally
                        If doc <> IntPtr.Zero Then
                            APDCMPSDK_CloseDocument(doc)
                        End If
                    End Try
                End SyncLock
                Return False
            End Function


            ''' <summary>
            ''' Path of improc.api in the application's start-up folder, passed as the component to
            ''' every DoOptimze call.
            ''' </summary>
            Private Shared _Component As String = Path.Combine(Application.StartupPath, "improc.api")
            Public Shared ReadOnly Property Component() As String
                Get
                    Return _Component
                End Get
            End Property
            ''' <summary>
            ''' InitEnv runs before the callbacks are registered; each construction repeats both,
            ''' and Instance limits construction to once.
            ''' </summary>
            Public Sub New()
                APDCMPSDK_InitEnv()
                APDCMPSDK_SetProgressCallbacks(Callbacks)
            End Sub

            Private Shared ReadOnly Mutex As New Object()
            Private Shared m_instance = Nothing
            ''' <summary>
            ''' Double-checked creation: the unlocked check skips the lock once the instance exists.
            ''' The second check inside the lock stops two threads that both saw Nothing from each
            ''' creating, and so each initializing, a native environment.
            ''' </summary>
            Public Shared ReadOnly Property Instance() As APDCMPSDK
                Get
                    If (m_instance Is Nothing) Then
                        SyncLock (Mutex)
                            Thread.MemoryBarrier()
                            If (m_instance Is Nothing) Then m_instance = New APDCMPSDK
                            Thread.MemoryBarrier()
                        End SyncLock
                    End If
                    Return m_instance
                End Get
            End Property

            ''' <summary>
            ''' Frees the environment set up by the constructor's InitEnv call.
            ''' </summary>
            Private Sub ReleaseUnmanagedResources()
                APDCMPSDK_FreeEnv()
            End Sub
            Protected Overridable Sub Dispose(disposing As Boolean)
                ReleaseUnmanagedResources()
            End Sub
            Public Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

        End Class
    End Class

End Namespace
