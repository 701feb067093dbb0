' Builds escaped feed addresses from a main and a backup base URI. Both base URIs are read from
' appSettings once, when the module is first used, with a fixed default for any missing key.
Imports System.Configuration
Imports System.Globalization

Module WebSourceHelper
    ''' <summary>
    ''' Read once at module initialization, so later changes to the settings are not picked up.
    ''' </summary>
    Private ReadOnly _mainElitePlusUri As String = GetSetting("MainElitePlusUri")

    Public ReadOnly _backupElitePlusUri As String = GetSetting("BackupElitePlusUri")


    Public Function FormatUriEncoded(uriFormat As String, ParamArray args As String()) As String
        ' Works on a clone so the caller's array is untouched; null or empty arguments become
        ' empty, and others are percent-escaped.
        Dim encoded = CType(args.Clone(), String())
        For i As Integer = 0 To encoded.Length - 1
            encoded(i) = If(String.IsNullOrEmpty(encoded(i)), String.Empty, Uri.EscapeDataString(encoded(i)))
        Next
        Return String.Format(CultureInfo.InvariantCulture, uriFormat, encoded)
    End Function

    Public Function ContainsSetting(key As String) As Boolean
        Dim dummy = ConfigurationManager.AppSettings ' Need to "prime" the appsettings
        Return ConfigurationManager.AppSettings.AllKeys.Contains(key)
    End Function

    Public Function GetSetting(key As String) As String
        ' If either key is missing, that base falls back to the same fixed default, so both
        ' addresses can come out identical.
        If ContainsSetting(key) Then
            Return ConfigurationManager.AppSettings(key)
        Else
            Return "http://feeds.example/plus/feed.php?"
        End If
    End Function

    ''' <summary>
    ''' The base is joined to the format before formatting, so both addresses get the same escaped
    ''' arguments; the main address comes first.
    ''' </summary>
    Public Function FormatUriEncodedWithBackup(uriFormat As String, ParamArray args As String()) As IEnumerable(Of String)
        Dim mainElitePlusUri = FormatUriEncoded(_mainElitePlusUri + uriFormat, args)
        Dim backupElitePlusUri = FormatUriEncoded(_backupElitePlusUri + uriFormat, args)

        Return {mainElitePlusUri, backupElitePlusUri}
    End Function

End Module
