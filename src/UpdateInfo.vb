''' <summary>
''' Plain holder of one update's settings: download address, product and version texts, paths,
''' language, install type, MD5 hash, full-update flag and downloaded file paths, with no behaviour
''' of its own.
''' </summary>
Public Class UpdateInfo
    Public DownloadURL As String
    Public ProductName As String
    Public AvalibleVersion As String
    Public InstalledVersion As String
    Public ExecutablePath As String
    Public Zip7Path As String
    Public DisplayLanguageName As String
    Public DisplayLanguageCode As String
    Public Advertisement As String
    Public InstallType As String
    Public MD5 As String
    Public FullUpdate As Boolean
    Public DownloadedFile As String
    Public DownloadedTempFile As String
End Class
