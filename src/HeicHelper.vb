' Converts HEIC/HEIF images to JPEG files and thumbnails through native wrapper libraries, and
' reads or copies EXIF data with an external program named in Config. ConvertHeicToJpeg tries
' ConvertImage first. If that fails, it falls back to the struct-driven ConvertHeicToJpegEx, which
' works in Config.HeicProcessTempDir. GetHeicThumbnail likewise tries GetHeicThumbnailEx before
' falling back to a resized full conversion. Public methods swallow exceptions and report failure
' as False, Nothing or an empty string.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Zenvitor.CommUtilities
Imports System.IO

Public Class HeicHelper
    ''' <summary>
    ''' The structure is marshaled by value to ConvertHeicToJpg with sequential layout and Unicode
    ''' strings, so its field order and types must match the native structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure HeifToJpgStruct
        Public m_parcHeicPath As String
        Public m_parcJpgPath As String
        Public m_parcTmpDir As String
        Public m_iJpgQuality As Integer
        Public m_iKeepExif As Integer

        Public Sub New(heicFilePath As String, outputJpgPath As String, tempDir As String, quality As Integer, keepExif As Integer)
            ' VB turns True into -1, so CInt(True) from ConvertHeicToJpeg arrives as -1 here and
            ' is stored as 1, while 0 stays 0.
            If keepExif Then
                keepExif = 1
            End If
            m_parcHeicPath = heicFilePath
            m_parcJpgPath = outputJpgPath
            m_iJpgQuality = quality
            m_iKeepExif = keepExif
            m_parcTmpDir = tempDir
        End Sub
    End Structure

    ''' <summary>
    ''' Convert heic/heif file to jpeg file.
    ''' </summary>
    ''' <param name="inputFile">Input file to be read.</param>
    ''' <param name="outputFolder">Output folder</param>
    ''' <param name="outputFile">Convert data saved to.</param>
    Public Shared Function ConvertHeicToJpeg(inputFile As String, outputFolder As String, ByRef outputFile As String, Optional quality As Integer = 100, Optional keepExif As Boolean = True) As Boolean
        Try
            ' Setting outputFile first means the caller gets the chosen name even when both
            ' conversions fail. For example, input C:\in\IMG_1.heic with folder D:\out passes the
            ' candidate D:\out\IMG_1.jpg to Utils.GetNoDuplicateName.
            outputFile = Utils.GetNoDuplicateName(Path.Combine(outputFolder, Path.GetFileNameWithoutExtension(inputFile)) + ".jpg")

            ' Try code to convert.
            Try
                ' A True result alone is not enough: the file must also exist, otherwise control
                ' falls through to the struct-based converter.
                If ConvertImage(inputFile, outputFile) Then
                    If File.Exists(outputFile) Then
                        Return True
                    End If
                End If
            Catch ex As Exception
                ' Ignore.
            End Try

            Try
                Dim tempDir = Config.HeicProcessTempDir
                ' The native return code is ignored; success is judged only by whether the output
                ' file exists afterwards.
                ConvertHeicToJpegEx(New HeifToJpgStruct(inputFile, outputFile, tempDir, quality, CInt(keepExif)))
                Utils.DeleteDirectory(tempDir)
                If File.Exists(outputFile) Then
                    ' EXIF copying follows Config.ConvertKeepExif, not the keepExif argument,
                    ' which reaches only the native converter through the struct.
                    If Config.ConvertKeepExif Then
                        CopyExifInfo(inputFile, outputFile)
                    End If
                    Return True
                End If
            Catch ex As Exception
                ' Ignore.
            End Try

        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Shared Function GetHeicThumbnail(inputfile As String) As System.Drawing.Image
        Try
            Dim thumbName As String = $"{Path.GetFileName(inputfile)}-{Utils.GetFilenameFromTime}.jpg"
            Dim tempDir = Config.HeicProcessTempDir
            Dim outputThumb As String = Path.Combine(tempDir, thumbName)
            ' Only a result of 1 means a finished thumbnail was written to outputThumb; any other
            ' value triggers a full conversion instead.
            Dim result = HeicHelper.GetHeicThumbnailEx(inputfile, outputThumb, tempDir)
            Dim image As Image = Nothing
            ' See if the thumbnail could be created.
            If result = 1 Then
                image = Utils.GetImageFromFile(outputThumb)
            Else
                outputThumb = Path.ChangeExtension(outputThumb, "jpg")

                ' This fallback converts the whole image at quality 1 without EXIF, then shrinks
                ' it into a 320 by 240 box with a transparent fill.
                If HeicHelper.ConvertHeicToJpegEx(New HeicHelper.HeifToJpgStruct(inputfile, outputThumb, tempDir, 1, 0)) = 1 Then
                    image = Utils.GetImageFromFile(outputThumb)
                    Dim tmpImage = Utils.ResizeImage(image, True, 320, 240, Drawing.Color.Transparent)
                    ' The full-size image is disposed once the resized copy exists, so only
                    ' tmpImage goes back to the caller.
                    image.Dispose()
                    Utils.DeleteDirectory(tempDir)
                    Return tmpImage
                End If
            End If

            ' This line is reached on the native-thumbnail path, or when the fallback does not
            ' return 1, in which case image is still Nothing.
            Utils.DeleteDirectory(tempDir)
            Return image
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Shared Function GetExifInfo(inputfile) As String
        Try
            Dim arguments = $"""{inputfile}"""
            Dim log As Exception = Nothing
            Dim code As Integer = -1
            ' Runs the EXIF program with only the quoted file path and returns its trimmed output;
            ' any exception yields an empty string.
            Return Utils.GetProcessOutput(Config.FileZenvitorExifWrapper, arguments, log, code).Trim()
        Catch
        End Try
        Return String.Empty
    End Function

    Public Shared Sub CopyExifInfo(inputFile As String, outputFile As String)
        Try
            Dim arguments = $"-tagsfromfile ""{inputFile}"" -all ""{outputFile}"""
            Dim log As Exception = Nothing
            Dim code As Integer = -1
            Utils.GetProcessOutput(Config.FileZenvitorExifWrapper, arguments, log, code)
            ' Deletes the file named as the output plus an _original suffix once the program has
            ' run; errors in either step are swallowed.
            Utils.DeleteFile($"{outputFile}_original")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' This entry comes from a different native library than the two below and takes only the
    ''' source and destination paths, so quality and EXIF settings do not reach it.
    ''' </summary>
    <DllImport("ZenvitorHeicWrapper1.dll", EntryPoint:="?convert@api@@YA_NPB_W0@Z", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ConvertImage(src As String, dst As String) As Boolean
    End Function

    <DllImport("ZenvitorHeicWrapper.dll", EntryPoint:="ConvertHeicToJpg", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ConvertHeicToJpegEx(options As HeifToJpgStruct) As Integer
    End Function

    <DllImport("ZenvitorHeicWrapper.dll", EntryPoint:="GetHeicThmb", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetHeicThumbnailEx(heicFilePath As String, outputBmpPath As String, tempDir As String) As Integer
    End Function

End Class
