' Stands in for the maker's Zenvitor.CommUtilities library (real behaviour, only the members the program calls).
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Zenvitor.CommUtilities
Public NotInheritable Class Utils
    ' JSON object of s; Nothing when empty or invalid. Date strings stay strings.
    Public Shared Function ParseJson(s As String) As JObject
        Try
            Using r As New JsonTextReader(New StringReader(s)) With {.DateParseHandling = DateParseHandling.None}
                Return TryCast(JToken.ReadFrom(r), JObject)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ' Walks keys (skipping empty ones): a value's string, an object/array's JToken, or Nothing.
    Public Shared Function GetJsonValueFromKey(obj As Object, ParamArray keys As String()) As Object
        Dim t = TryCast(obj, JToken)
        For Each k In If(keys, {})
            If k = "" Then Continue For
            t = TryCast(t, JObject)?(k)
        Next
        Return TokenValue(t)
    End Function

    ' One key; default_value when obj or the key is missing.
    Public Shared Function GetJsonValueFromKey(obj As Object, key As String, default_value As Object) As Object
        Dim t = TryCast(obj, JObject)?(key)
        Return If(t Is Nothing, default_value, TokenValue(t))
    End Function

    Private Shared Function TokenValue(t As JToken) As Object
        Dim v = TryCast(t, JValue)
        If v Is Nothing Then Return t ' object, array or Nothing
        Return If(v.Value Is Nothing, Nothing, System.Convert.ToString(v.Value, CultureInfo.InvariantCulture))
    End Function

    ' Indented JSON; a NameValueCollection becomes an object of its keys and values.
    Public Shared Function SerializeObjectToJsonString(obj As Object) As String
        Dim nvc = TryCast(obj, Specialized.NameValueCollection)
        If nvc IsNot Nothing Then obj = nvc.AllKeys.ToDictionary(Function(k) If(k, ""), Function(k) nvc(k))
        Try
            Return JsonConvert.SerializeObject(obj, Newtonsoft.Json.Formatting.Indented, New JsonSerializerSettings With {.ReferenceLoopHandling = ReferenceLoopHandling.Ignore})
        Catch
            Return obj.ToString()
        End Try
    End Function

    Public Shared Function SerializeDictionaryToJsonString(dict As Dictionary(Of Object, Object)) As String
        Return SerializeObjectToJsonString(dict)
    End Function

    ' These file helpers never throw; False on failure.
    Public Shared Function CreateDirectory(dir As String, Optional child As String = "") As Boolean
        Return Try_(Sub() Directory.CreateDirectory(Path.Combine(dir, If(child, ""))))
    End Function

    Public Shared Function DeleteFile(file As String) As Boolean
        Return Try_(Sub() If IO.File.Exists(file) Then IO.File.Delete(file))
    End Function

    Public Shared Function DeleteDirectory(dir As String) As Boolean
        Return Try_(Sub() If Directory.Exists(dir) Then Directory.Delete(dir, True))
    End Function

    ' UTF-8 without BOM; creates the folder.
    Public Shared Function WriteFile(file As String, content As String) As Boolean
        Return Try_(Sub()
                        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(file)))
                        IO.File.WriteAllText(file, content, New Text.UTF8Encoding(False))
                    End Sub)
    End Function

    Private Shared Function Try_(a As Action) As Boolean
        Try
            a()
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Shared Function GetFileLength(file As String) As Long
        Return If(IO.File.Exists(file), New FileInfo(file).Length, 0L)
    End Function

    ' dir/<random>.ext (dir is created).
    Public Shared Function GetRandomFileName(dir As String, ext As String) As String
        CreateDirectory(dir)
        Return Path.Combine(dir, Guid.NewGuid().ToString("N") & "." & ext.TrimStart("."c))
    End Function

    ' A free path: "a.pdf" taken gives "a (1).pdf", then "a (2).pdf"...
    Public Shared Function GetNoDuplicateName(file As String) As String
        Dim p = file, i = 0
        While IO.File.Exists(p) OrElse Directory.Exists(p)
            i += 1
            p = Path.Combine(Path.GetDirectoryName(file), $"{Path.GetFileNameWithoutExtension(file)} ({i}){Path.GetExtension(file)}")
        End While
        Return p
    End Function

    Public Shared Function GetFilenameFromTime() As String
        Return $"{DateTime.Now:yyyyMMddHHmmssfff}"
    End Function

    ' "#fff", "#ffffff", "fff", "#aarrggbb" or an HTML colour name; Black when unreadable.
    Public Shared Function ColorHx16toRGB(hex As String) As Color
        Dim s = If(hex, "").Trim().TrimStart("#"c), n As Integer
        If s.Length = 3 Then s = String.Concat(s.Select(Function(c) c & c))
        If (s.Length = 6 OrElse s.Length = 8) AndAlso Integer.TryParse(s, NumberStyles.HexNumber, CultureInfo.InvariantCulture, n) Then
            Return Color.FromArgb(If(s.Length = 6, n Or &HFF000000, n))
        End If
        Try
            Return ColorTranslator.FromHtml(hex.Trim())
        Catch
            Return Color.Black
        End Try
    End Function

    Public Shared Function ColorRGBtoHx16(c As Color) As String
        Return $"#{c.R:X2}{c.G:X2}{c.B:X2}"
    End Function

    ' Unix time of d (default: now; local time converted to UTC).
    Public Shared Function GetTimestamp(Optional d As DateTime = Nothing, Optional milliseconds As Boolean = False) As Long
        If d = DateTime.MinValue Then d = DateTime.UtcNow
        Dim span = d.ToUniversalTime() - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Return CLng(Math.Floor(If(milliseconds, span.TotalMilliseconds, span.TotalSeconds)))
    End Function

    Public Shared Function GetTotalMilliseconds(d As DateTime) As Long
        Return GetTimestamp(d, True)
    End Function

    ' First match of pattern in input, or "".
    Public Shared Function RegexGet(input As String, pattern As String, Optional ignoreCase As Boolean = False) As String
        Return Regex.Match(If(input, ""), pattern, If(ignoreCase, RegexOptions.IgnoreCase, RegexOptions.None)).Value
    End Function

    Public Shared Function InArray(value As Object, array As IEnumerable) As Boolean
        Return array IsNot Nothing AndAlso array.Cast(Of Object)().Any(Function(x) Object.Equals(x, value))
    End Function

    Public Shared Function GetXMLNodeInnerText(node As XmlNode, childName As String, default_value As String) As String
        Return If(node?(childName)?.InnerText, default_value)
    End Function

    Public Shared Function GetXMLNodeAttributeValue(node As XmlNode, attrName As String, default_value As String) As String
        Return If(node?.Attributes?(attrName)?.Value, default_value)
    End Function

    ' Standard output (10 minute limit); a failure or nonzero exit sets exception.
    Public Shared Function GetProcessOutput(file As String, args As String, ByRef exception As Exception, ByRef exitCode As Integer) As String
        Dim r = EasyProcess.RunProcess(file, args, 600)
        exitCode = r.ExitCode
        exception = If(r.Exception, If(r.ExitCode = 0, Nothing, New Exception($"Exit code {r.ExitCode}: {r.StandardError}")))
        Return r.StandardOutput
    End Function

    ' Loaded from memory, so the file is not kept locked.
    Public Shared Function GetImageFromFile(file As String) As Image
        Return Image.FromStream(New MemoryStream(IO.File.ReadAllBytes(file)))
    End Function

    ' img stretched, or (keepRatio) fitted and centred, on background.
    Public Shared Function ResizeImage(img As Image, keepRatio As Boolean, width As Integer, height As Integer, background As Color) As Image
        Dim k = Math.Min(width / img.Width, height / img.Height), w = width, h = height
        If keepRatio Then w = Math.Max(1, CInt(img.Width * k)) : h = Math.Max(1, CInt(img.Height * k))
        Dim bmp As New Bitmap(width, height)
        Using g = Graphics.FromImage(bmp)
            g.Clear(background)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(img, (width - w) \ 2, (height - h) \ 2, w, h)
        End Using
        Return bmp
    End Function

    ' From the UI culture, e.g. "en-US,en;q=0.9" (",en;q=0.9" only when withNeutral).
    Public Shared Function GetHttpAcceptLanguage(withNeutral As Boolean) As String
        Dim c = CultureInfo.CurrentUICulture
        If c.Name = "" Then c = New CultureInfo("en-US")
        Return c.Name & If(withNeutral AndAlso Not c.IsNeutralCulture, $",{c.TwoLetterISOLanguageName};q=0.9", "")
    End Function
End Class
End Namespace
