Imports FennoTix.Processors.BaseProcessor
Imports System.Drawing
Imports CADImport.Export

Namespace Processors
''' <summary>
''' Converts a CAD drawing to PDF. It returns a ProcessResult with its state, end time, options and
''' any output file that exists.
''' </summary>
Public Class CadToPDF
    Inherits FennoTix.Processors.BaseProcessor


#Region "Properties"
    ''' <summary>
    ''' Held as Object and cast back to CadToPDF in the getter.
    ''' </summary>
    Private Shared m_instance As Object = Nothing
    ''' <summary>
    ''' The Synchronized getter of a Shared property locks on the type, so two threads calling it at
    ''' the same time get one shared instance.
    ''' </summary>
    Public Shared ReadOnly Property Instance As CadToPDF
        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)> Get
            If m_instance Is Nothing Then
                m_instance = New CadToPDF
            End If
            Return CType(m_instance, CadToPDF)
        End Get
    End Property

    ''' <summary>
    ''' Registers the CADImport library when the object is built, so through Instance it runs only
    ''' on first access.
    ''' </summary>
    Public Sub New()
        'Register CADImport
        CADImport.Protection.Register("LICENSE_USER", "user@example.com", "LICENSE_KEY", False)
    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' Convert cad to pdf
    ''' </summary>
    ''' <param name="options"></param>
    ''' <param name="onProgressChangedDelegate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Convert(ByVal options As Options, ByVal onProgressChangedDelegate As BaseProcessor.ProgressChangedDelegate, Optional ByVal onDebugDelegate As BaseProcessor.DebugDelegate = Nothing, Optional ByVal onTrackDelegate As BaseProcessor.TrackDelegate = Nothing) As ProcessResult
        Dim result As New ProcessResult
        options.OutputFile = options.GetOutputFile
        m_debugDelegate = onDebugDelegate

        '0. cloud first
        result.ConvertPriority = options.ConvertPriority
        ' With Accuracy priority, the cloud converter is tried first. If its state is not Success,
        ' its result object is kept and the local path below overwrites its priority, state and
        ' end time.
        If options.ConvertPriority = Helper.enumConvertPriority.Accuracy Then
            Dim opt As New FennoTix.Processors.CloudPDFConvert.Options
            With opt
                .InputFiles = options.InputFiles
                .OutputDir = options.OutputDir
                .ActionType = Actions.enumActionType.CadToPdf
                .InnerOptions = options
            End With
            result = FennoTix.Processors.CloudPDFConvert.Instance.Convert(opt, onProgressChangedDelegate, Nothing, onTrackDelegate)
            If result.State = EnumState.Success Then
                'Save As PDF
                result.OutputFiles.ForEach(Sub(file)
                                               If System.IO.File.Exists(file) Then
                                                   SaveAsposePdfFile(options.OutputFile, "")
                                               End If
                                           End Sub)
                result.EndTime = Now
                result.InputOptions = options
                Return result
            End If
        End If

        '1. prepare 
        result.ConvertPriority = Helper.enumConvertPriority.Speed
        Try
            ' CreateImageByExtension picks the loader from the input file's extension. Both Using
            ' blocks dispose the image and exporter even when saving throws.
            Using img As CADImport.CADImage = CADImport.CADImage.CreateImageByExtension(options.InputFile)
                img.LoadFromFile(options.InputFile)
                Using cad2pdf As New CADImport.Export.CADToPDF(img)
                    cad2pdf.SaveToFile(options.OutputFile)
                End Using
            End Using
            result.State = EnumState.Success
        Catch ex As Exception
            result.State = EnumState.Failed
            result.Exception = ex
        End Try
        
        result.EndTime = Now
        result.InputOptions = options

        ' The output is listed only when conversion succeeded and the file is really on disk.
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
    End Class

End Class
End Namespace
