' Stands in for the maker's Zenvitor.CommUtilities library (real behaviour, only the members the program calls).
Imports System.Collections.Specialized
Imports System.Net

Namespace Zenvitor.CommUtilities
' HTTP with timeouts. Nothing throws: errors go into the results; callbacks run once.
Public Class EasyHttp
    Friend Const TimeoutMs As Integer = 30000

    Public Class HttpHeaders
        Public ReadOnly Property AdditioanHeaders As New NameValueCollection()
        ' Sets (replaces) header name.
        Public Sub Add(name As String, value As Object)
            AdditioanHeaders(name) = System.Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Sub
    End Class

    Public Class HttpResult
        Public Property Html As String = "" ' the body, also of a non-2xx answer
        Public Property StatusCode As Integer ' 0 without an answer
        Public Property Exception As Exception ' a non-2xx answer gives a WebException
        Public Overrides Function ToString() As String
            Return $"{StatusCode} {Html}" & If(Exception Is Nothing, "", $" ({Exception.Message})")
        End Function
    End Class

    Public Class ProgressEventArgs
        Public Property ProgressPercentage As Integer
    End Class

    Public Class CompletedEventArgs
        Public Property [Error] As Exception ' a non-2xx answer gives a WebException
        Public Property Response As String = "" ' for a saved download: its status line
        Public Property FileName As String ' the file written or sent
    End Class

    Public Shared Function [Get](url As String, Optional headers As HttpHeaders = Nothing) As HttpResult
        Return Send(url, "GET", headers, Nothing, Nothing)
    End Function

    Public Shared Function Post(url As String, data As String, Optional headers As HttpHeaders = Nothing, Optional contentType As String = "application/x-www-form-urlencoded") As HttpResult
        Return Send(url, "POST", headers, contentType, Text.Encoding.UTF8.GetBytes(If(data, "")))
    End Function

    Private Shared Function Send(url As String, method As String, headers As HttpHeaders, contentType As String, body As Byte()) As HttpResult
        Dim result As New HttpResult(), err As Exception = Nothing
        result.Exception = Safe(
            Sub()
                Dim req = CreateRequest(url, method, headers)
                If body IsNot Nothing Then req.ContentType = contentType
                Using resp = Exchange(req, If(body Is Nothing, Nothing, New MemoryStream(body)), {}, {}, Nothing, err)
                    result.StatusCode = CInt(resp.StatusCode)
                    result.Html = ReadText(resp)
                End Using
            End Sub)
        If err IsNot Nothing Then result.Exception = err
        Return result
    End Function

    ' Background download to outputFile (else to a free "name (n)" when not overwrite); a failed
    ' download's file is deleted unless keepPartialFile.
    Public Sub DownloadFileAsync(url As String, onProgress As Action(Of Object, ProgressEventArgs), onCompleted As Action(Of Object, CompletedEventArgs),
        overwrite As Boolean, outputFile As String, keepPartialFile As Boolean, headers As HttpHeaders)
        Dim e As New CompletedEventArgs With {.FileName = outputFile}
        Run(e, onCompleted,
            Sub()
                Dim err As Exception = Nothing
                Using resp = Exchange(CreateRequest(url, "GET", headers), Nothing, Nothing, Nothing, Nothing, err)
                    If err IsNot Nothing Then e.Response = ReadText(resp) : Throw err
                    Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(outputFile)))
                    If Not overwrite Then e.FileName = Utils.GetNoDuplicateName(outputFile)
                    Try
                        Using src = resp.GetResponseStream(), dst As New FileStream(e.FileName, FileMode.Create)
                            Copy(src, dst, resp.ContentLength, Sub(p) onProgress?.Invoke(Me, New ProgressEventArgs With {.ProgressPercentage = p}))
                        End Using
                    Catch When Not keepPartialFile
                        Utils.DeleteFile(e.FileName)
                        Throw
                    End Try
                    e.Response = $"{CInt(resp.StatusCode)} {resp.StatusDescription}"
                End Using
            End Sub)
    End Sub

    ' Background multipart/form-data POST of the postData fields and file (as uploadKey).
    Public Sub UploadFileAsync(url As String, postData As NameValueCollection, uploadKey As String, file As String, headers As HttpHeaders,
        onProgress As Action(Of Object, ProgressEventArgs), onCompleted As Action(Of Object, CompletedEventArgs))
        Dim e As New CompletedEventArgs With {.FileName = file}
        Run(e, onCompleted,
            Sub()
                Dim b = "----Zenvitor" & Guid.NewGuid().ToString("N"), head = "", err As Exception = Nothing
                For Each k As String In If(postData?.AllKeys, {})
                    head &= $"--{b}{vbCrLf}Content-Disposition: form-data; name=""{k}""{vbCrLf}{vbCrLf}{postData(k)}{vbCrLf}"
                Next
                head &= $"--{b}{vbCrLf}Content-Disposition: form-data; name=""{uploadKey}""; filename=""{Path.GetFileName(file)}""{vbCrLf}" &
                    $"Content-Type: {Web.MimeMapping.GetMimeMapping(file)}{vbCrLf}{vbCrLf}"
                Dim req = CreateRequest(url, "POST", headers, 10 * 60 * 1000)
                req.ContentType = "multipart/form-data; boundary=" & b
                Using fs As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read),
                      resp = Exchange(req, fs, Text.Encoding.UTF8.GetBytes(head), Text.Encoding.UTF8.GetBytes($"{vbCrLf}--{b}--{vbCrLf}"),
                                      Sub(p) onProgress?.Invoke(Me, New ProgressEventArgs With {.ProgressPercentage = p}), err)
                    e.Response = ReadText(resp)
                    If err IsNot Nothing Then Throw err
                End Using
            End Sub)
    End Sub

    ' Runs work in the background, then onCompleted with its exception in e.Error.
    Private Sub Run(e As CompletedEventArgs, onCompleted As Action(Of Object, CompletedEventArgs), work As Action)
        Background(Sub()
                       e.Error = Safe(work)
                       Safe(Sub() onCompleted?.Invoke(Me, e))
                   End Sub)
    End Sub

    ' Other restricted headers (Date, Host...) are not copied: the request sets them itself.
    Friend Shared Function CreateRequest(url As String, method As String, headers As HttpHeaders, Optional timeout As Integer = TimeoutMs) As HttpWebRequest
        Dim req = DirectCast(WebRequest.Create(url), HttpWebRequest)
        req.Method = method
        req.Timeout = timeout
        req.ReadWriteTimeout = TimeoutMs
        req.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        Dim h = headers?.AdditioanHeaders
        For Each k As String In If(h?.AllKeys, {})
            Select Case k.ToLowerInvariant()
                Case "content-type" : req.ContentType = h(k)
                Case "user-agent" : req.UserAgent = h(k)
                Case "accept" : req.Accept = h(k)
                Case Else : If Not WebHeaderCollection.IsRestricted(k) Then req.Headers(k) = h(k)
            End Select
        Next
        Return req
    End Function

    ' Sends prefix + body + suffix; returns the answer, also a non-2xx one (then err is set).
    Friend Shared Function Exchange(req As HttpWebRequest, body As Stream, prefix As Byte(), suffix As Byte(), progress As Action(Of Integer), ByRef err As Exception) As HttpWebResponse
        If body IsNot Nothing Then
            req.ContentLength = prefix.Length + body.Length + suffix.Length
            req.AllowWriteStreamBuffering = False
            Using s = req.GetRequestStream()
                s.Write(prefix, 0, prefix.Length)
                Copy(body, s, body.Length, progress)
                s.Write(suffix, 0, suffix.Length)
            End Using
        End If
        Try
            Return DirectCast(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            err = ex
            Return DirectCast(ex.Response, HttpWebResponse)
        End Try
    End Function

    ' Reports each new whole percentage (if total is known) and 100 at the end.
    Friend Shared Sub Copy(src As Stream, dst As Stream, total As Long, progress As Action(Of Integer))
        Dim buf(81919) As Byte, done = 0L, last = -1, n = 0
        Do
            n = src.Read(buf, 0, buf.Length)
            dst.Write(buf, 0, n)
            done += n
            Dim pct = If(n = 0, 100, If(total > 0, CInt(Math.Min(100L, done * 100L \ total)), last))
            If pct <> last Then last = pct : Safe(Sub() progress?.Invoke(pct))
        Loop While n > 0
    End Sub

    Friend Shared Function ReadText(resp As HttpWebResponse) As String
        Using r As New StreamReader(resp.GetResponseStream(), Text.Encoding.UTF8)
            Return r.ReadToEnd()
        End Using
    End Function

    ' Runs a; returns its exception or Nothing.
    Friend Shared Function Safe(a As Action) As Exception
        Try
            a()
            Return Nothing
        Catch ex As Exception
            Return ex
        End Try
    End Function

    Friend Shared Sub Background(a As Action)
        Dim t As New Threading.Thread(Sub() a()) With {.IsBackground = True}
        t.Start()
    End Sub
End Class
End Namespace
