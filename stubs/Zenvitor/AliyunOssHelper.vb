' Stands in for the maker's Zenvitor.CommUtilities library (real behaviour, only the members the program calls).
Imports System.Security.Cryptography

Namespace Zenvitor.CommUtilities
' One file to Aliyun OSS: a signed PUT with an STS token and an upload callback.
Public Class AliyunOssHelper
    Public Class Config
        Public Property Endpoint As String
        Public Property AccessKeyId As String
        Public Property AccessKeySecret As String
        Public Property SecurityToken As String
        Public Property CallbackBody As String
        Public Property CallbackUrl As String
        Public Property BucketName As String
        Public Property ObjectName As String
    End Class

    Public Class UploadProgressChangedEventArgs
        Public Property ProgressPercentage As Integer
    End Class

    Public Class UploadCompletedEventArgs
        Public Property [Error] As Exception ' a non-2xx answer gives a WebException
        Public Property Response As String = "" ' with a callback: the callback's answer
    End Class

    Private ReadOnly m_config As Config

    Public Sub New(config As Config)
        m_config = config
    End Sub

    ' Background PUT to {Endpoint}/{BucketName}/{ObjectName}; onCompleted runs once.
    Public Sub StartUpload(file As String, onProgress As Action(Of AliyunOssHelper, UploadProgressChangedEventArgs), onCompleted As Action(Of AliyunOssHelper, UploadCompletedEventArgs))
        EasyHttp.Background(
            Sub()
                Dim e As New UploadCompletedEventArgs()
                e.Error = EasyHttp.Safe(Sub() Upload(file, e, Sub(p) onProgress?.Invoke(Me, New UploadProgressChangedEventArgs With {.ProgressPercentage = p})))
                EasyHttp.Safe(Sub() onCompleted?.Invoke(Me, e))
            End Sub)
    End Sub

    Private Sub Upload(file As String, e As UploadCompletedEventArgs, progress As Action(Of Integer))
        Dim c = m_config, d = DateTime.UtcNow
        d = d.AddTicks(-(d.Ticks Mod TimeSpan.TicksPerSecond))
        Dim endpoint = c.Endpoint.Trim().TrimEnd("/"c), objectName = c.ObjectName.TrimStart("/"c)
        If Not endpoint.Contains("://") Then endpoint = "http://" & endpoint
        Dim contentType = Web.MimeMapping.GetMimeMapping(file)
        Dim ossHeaders As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
        If c.SecurityToken <> "" Then ossHeaders("x-oss-security-token") = c.SecurityToken
        If c.CallbackUrl <> "" Then
            Dim cb = Newtonsoft.Json.JsonConvert.SerializeObject(New With {.callbackUrl = c.CallbackUrl, .callbackBody = c.CallbackBody})
            ossHeaders("x-oss-callback") = System.Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(cb))
        End If
        ' OSS signature V1 (the x-oss-* headers are signed too).
        Dim toSign = $"PUT{vbLf}{vbLf}{contentType}{vbLf}{d:r}{vbLf}" & String.Concat(ossHeaders.Select(Function(kv) $"{kv.Key}:{kv.Value}{vbLf}")) & $"/{c.BucketName}/{objectName}"
        Dim headers As New EasyHttp.HttpHeaders()
        Using hmac As New HMACSHA1(Text.Encoding.UTF8.GetBytes(c.AccessKeySecret))
            headers.Add("Authorization", $"OSS {c.AccessKeyId}:{System.Convert.ToBase64String(hmac.ComputeHash(Text.Encoding.UTF8.GetBytes(toSign)))}")
        End Using
        For Each kv In ossHeaders
            headers.Add(kv.Key, kv.Value)
        Next
        Dim url = $"{endpoint}/{c.BucketName}/{String.Join("/", objectName.Split("/"c).Select(AddressOf Uri.EscapeDataString))}"
        Dim req = EasyHttp.CreateRequest(url, "PUT", headers, 10 * 60 * 1000), err As Exception = Nothing
        req.ContentType = contentType
        req.Date = d
        Using fs As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read), resp = EasyHttp.Exchange(req, fs, {}, {}, progress, err)
            e.Response = EasyHttp.ReadText(resp)
            If err IsNot Nothing Then Throw err
        End Using
    End Sub
End Class
End Namespace
