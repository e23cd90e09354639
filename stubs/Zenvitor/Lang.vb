' Stands in for the maker's Zenvitor.CommUtilities library (real behaviour, only the members the program calls).
Namespace Zenvitor.CommUtilities
Public NotInheritable Class Lang
    ' langCode (if empty: the UI culture, or the current one if not useUiCulture) starts with "zh".
    Public Shared Function IsCurrentLanguageChinese(langCode As String, Optional useUiCulture As Boolean = True) As Boolean
        If String.IsNullOrWhiteSpace(langCode) Then langCode = If(useUiCulture, Globalization.CultureInfo.CurrentUICulture, Globalization.CultureInfo.CurrentCulture).Name
        Return langCode.Trim().StartsWith("zh", StringComparison.OrdinalIgnoreCase)
    End Function
End Class
End Namespace
