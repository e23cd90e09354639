' Stands in for the maker's Zenvitor.CommUtilities library (real behaviour, only the members the program calls).
Imports System.Configuration

Namespace Zenvitor.CommUtilities
' The App.config appSettings, with defaults. Relative paths resolve against the program folder.
Public NotInheritable Class Config
    ' default_value when the setting is missing or empty.
    Public Shared Function GetSetting(key As String, Optional default_value As String = "") As String
        Try
            Dim v = ConfigurationManager.AppSettings(key)
            If v <> "" Then Return v
        Catch
        End Try
        Return default_value
    End Function

    ' <ApplicationData>/name, created.
    Public Shared Function GetUserAppDataDir(name As String) As String
        Dim dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), name)
        Utils.CreateDirectory(dir)
        Return dir
    End Function

    Private Shared Function FullPath(p As String) As String
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p))
    End Function

    Public Shared ReadOnly Property LogFile As String
        Get
            Dim v = GetSetting("LogFile")
            Return If(v = "", Path.Combine(GetUserAppDataDir("FennoTix"), "fennotix.log"), FullPath(v))
        End Get
    End Property

    Public Shared ReadOnly Property AppVersion As String = GetSetting("AppVersion", If(Reflection.Assembly.GetEntryAssembly()?.GetName().Version?.ToString(), "1.0.0"))

    Public Shared ReadOnly Property Party3BinDir As String
        Get
            Return FullPath(GetSetting("Party3BinDir", "party3"))
        End Get
    End Property

    ' A new folder for one HEIC job, under <temp>/FennoTix/heic or the setting.
    Public Shared ReadOnly Property HeicProcessTempDir As String
        Get
            Dim dir = Path.Combine(FullPath(GetSetting("HeicProcessTempDir", Path.Combine(Path.GetTempPath(), "FennoTix", "heic"))), Guid.NewGuid().ToString("N"))
            Utils.CreateDirectory(dir)
            Return dir
        End Get
    End Property

    ' True unless the setting is false/0/no/off.
    Public Shared ReadOnly Property ConvertKeepExif As Boolean = Not {"false", "0", "no", "off"}.Contains(GetSetting("ConvertKeepExif").Trim().ToLowerInvariant())

    Public Shared ReadOnly Property FileZenvitorExifWrapper As String = GetSetting("FileZenvitorExifWrapper", "/usr/bin/exiftool")
End Class
End Namespace
