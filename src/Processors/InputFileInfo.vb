' Holds one input file's name, password, ID, processing state, any exception and its FileInfo.
' Each property starts as an empty string, Success or Nothing.
Imports System.IO
Namespace Processors
    Public Class InputFileInfo

        ''' <summary>
        ''' 输入文件
        ''' </summary>
        Public Property FileName As String = String.Empty


        Public Property Password As String = String.Empty

        Public Property ID As String = String.Empty
        ''' <summary>
        ''' 处理状态
        ''' </summary>
        Public Property State As EnumState = EnumState.Success

        ''' <summary>
        ''' Stays Nothing unless a caller sets it. Nothing here keeps it in step with State.
        ''' </summary>
        Public Property Exception As Exception = Nothing
        ''' <summary>
        ''' 输入文件信息
        ''' </summary>
        Public Property Info As FileInfo = Nothing
    End Class
End Namespace
