' Builds highlight.js CDN URLs for theme stylesheets and scripts, and caches each base URL in a
' module field after its first use. The version comes from the GitHub latest-release API. If that
' lookup returns nothing, the code falls back to 11.7.0. The theme base is also stored in the INI
' file with today's date, so later runs on the same day skip the network call. The script base is
' cached only in memory.
Imports System.Net.Http
Imports System.Text.Json

Namespace BRALATO
Module HighlightJsHelper
    'Highlightjsのバージョン/v11.7.0/styles/ghcolors.min.css
    'Highlightjsのバージョン/v11.7.0/highlight.min.js
    'Highlightjsのバージョン/v11.7.0/languages/plaintext.min.js
    Private _themeBaseUrl As String = Nothing
    Private _scriptBaseUrl As String = Nothing
    Public Function GetHighlightJsThemeUrl(ByVal themeName As String) As String
        ' A set field means an earlier call in this process already resolved the base, so no INI
        ' read or HTTP request happens.
        If _themeBaseUrl IsNot Nothing Then
            Return _themeBaseUrl & themeName
        End If

        Dim hljsDate As String = IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "HTML", "HighLightJsTheme.Date", "")
        Dim hljsURL As String = IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "HTML", "HighLightJsTheme.URL", "")

        Dim nowDate As String = Today.ToString("yyyyMMdd")
        ' The stored URL is reused only when it is stamped with today's yyyyMMdd date; a stamp
        ' from any other day forces a fresh lookup that overwrites both keys.
        If hljsDate = nowDate AndAlso Not String.IsNullOrEmpty(hljsURL) Then
            _themeBaseUrl = hljsURL
            Return _themeBaseUrl & themeName
        End If

        Dim hljsVersion As String = GetLatestHighlightJsVersionSync()

        If String.IsNullOrEmpty(hljsVersion) Then
            hljsVersion = "11.7.0"
        End If

        _themeBaseUrl = $"https://cdnjs.cloudflare.com/ajax/libs/highlight.js/{hljsVersion}/styles/"

        ' This runs even after the fallback version was chosen, so a failed lookup is cached for
        ' the rest of the day.
        IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "HTML", "HighLightJsTheme.Date", nowDate)
        IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "HTML", "HighLightJsTheme.URL", _themeBaseUrl)

        Return _themeBaseUrl & themeName
    End Function
    Public Function GetHighlightJsScriptUrl(ByVal relativePath As String) As String
        ' The script base does not use the INI cache, so the first call in each process always
        ' queries GitHub.
        If _scriptBaseUrl Is Nothing Then
            'バージョンの取得に失敗した場合は11.7.0を使用
            Dim hljsVersion As String = GetLatestHighlightJsVersionSync()
            If String.IsNullOrEmpty(hljsVersion) Then
                hljsVersion = "11.7.0"
            End If
            _scriptBaseUrl = $"https://cdnjs.cloudflare.com/ajax/libs/highlight.js/{hljsVersion}/"
        End If
        Return _scriptBaseUrl & relativePath
    End Function
    ''' <summary>
    ''' Blocks the caller on the HTTP request; any exception or non-success status ends at the final
    ''' Return Nothing.
    ''' </summary>
    Private Function GetLatestHighlightJsVersionSync() As String
        Using client As New HttpClient()
            ' GitHub APIは User-Agent ヘッダーが必要です
            client.DefaultRequestHeaders.UserAgent.ParseAdd("MyApp/1.0")
            Try
                ' このAPIは最新のリリース情報を返します
                Dim response As HttpResponseMessage = client.GetAsync("https://api.github.com/repos/highlightjs/highlight.js/releases/latest").GetAwaiter().GetResult()

                If response.IsSuccessStatusCode Then
                    Dim json As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    Using doc As JsonDocument = JsonDocument.Parse(json)
                        ' タグ名から "v" のプレフィックスを除去してバージョンを取得します
                        Dim tagElement As JsonElement = Nothing
                        If doc.RootElement.TryGetProperty("tag_name", tagElement) Then
                            Dim tagName As String = tagElement.GetString()
                            ' For example, "v11.9.0" becomes "11.9.0". A tag without the prefix is
                            ' returned unchanged, and a null or empty tag is passed back so
                            ' callers use the fallback.
                            If Not String.IsNullOrEmpty(tagName) AndAlso tagName.StartsWith("v") Then
                                Return tagName.Substring(1)
                            Else
                                Return tagName
                            End If
                        End If
                    End Using
                End If
            Catch ex As Exception

            End Try
        End Using

        Return Nothing
    End Function
End Module
End Namespace
