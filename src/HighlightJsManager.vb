Imports System.IO
Imports System.Net.Http
Imports System.Text.Json

Namespace BRALATO
''' <summary>
''' Keeps local copies of the highlight.js scripts and themes in folders beside the ini file and
''' builds https URLs for them under two virtual host names. At startup it fetches missing files,
''' and at most once per CheckIntervalDays it asks the npm registry for a newer release.
''' </summary>
Public Module HighlightJsManager
    ''' <summary>
    ''' These host names are used only to build the URLs returned by GetScriptUrl and GetThemeUrl;
    ''' nothing in this module sends a request to them.
    ''' </summary>
    Private Const ScriptVirtualHostName As String = "local.highlight"
    Private Const ThemeVirtualHostName As String = "local.highlight.css"
    ''' <summary>
    ''' This is the minimum number of days between update checks, compared with the LastCheck ini
    ''' value in IsUpdateCheckRequired.
    ''' </summary>
    Private Const CheckIntervalDays As Integer = 30
    Private Const IniSection As String = "HighlightJs"
    Private Const IniKeyVersion As String = "Version"
    Private Const IniKeyLastCheck As String = "LastCheck"
    ''' <summary>
    ''' This version is used when the ini has a blank or missing Version entry, and when a download
    ''' routine receives a blank version.
    ''' </summary>
    Private Const CurrentVersion As String = "11.11.1"
    ''' <summary>
    ''' The version and a relative path are appended to this prefix, so CurrentVersion plus
    ''' "languages/vbnet.min.js" becomes the prefix, then 11.11.1, then /languages/vbnet.min.js.
    ''' </summary>
    Private Const CdnBaseUrl As String = "https://cdn.jsdelivr.net/npm/@highlightjs/cdn-assets@"

    ''' <summary>
    ''' These paths are relative both to the local script folder and to the CDN package root; the
    ''' languages entries need the languages subfolder to exist before writing.
    ''' </summary>
    Private ReadOnly RequiredFiles As String() = {
        "highlight.min.js",
        "languages/vbnet.min.js",
        "languages/powershell.min.js",
        "languages/delphi.min.js"
    }
    ''' <summary>
    ''' Theme files are stored flat in the theme folder but are fetched from the package's styles/
    ''' folder.
    ''' </summary>
    Private ReadOnly ThemeFiles As String() = {
        "vs.min.css",
        "vs2015.min.css",
        "github.min.css",
        "github-dark.min.css",
        "atom-one-dark.min.css",
        "atom-one-light.min.css",
        "default.min.css",
        "monokai.min.css",
        "stackoverflow-dark.min.css",
        "stackoverflow-light.min.css"
    }

    Public Function GetScriptVirtualHostName() As String
        Return ScriptVirtualHostName
    End Function

    Public Function GetThemeVirtualHostName() As String
        Return ThemeVirtualHostName
    End Function

    ''' <summary>
    ''' When GetIniPath returns null or empty, this returns "", so the root paths below become
    ''' relative paths such as css\HighlightThemes.
    ''' </summary>
    Private Function GetBasePath() As String
        Dim iniPath As String = IniFileUtil.GetIniPath()
        If String.IsNullOrEmpty(iniPath) Then
            Return ""
        End If
        Return Path.GetDirectoryName(iniPath)
    End Function

    Public Function GetHighlightThemeRootPath() As String
        Return Path.Combine(GetBasePath(), "css", "HighlightThemes")
    End Function

    Public Function GetHighlightScriptRootPath() As String

        Return Path.Combine(GetBasePath(), "js", "highlight")
    End Function

    Public Function GetVirtualHostName() As String
        Return ScriptVirtualHostName
    End Function

    ''' <summary>
    ''' A blank name falls back to vs.min.css; any other name is inserted unchanged after the theme
    ''' host, so "github.min.css" yields the theme host followed by /github.min.css.
    ''' </summary>
    Public Function GetThemeUrl(themeName As String) As String
        If String.IsNullOrWhiteSpace(themeName) Then
            themeName = "vs.min.css"
        End If
        Return $"https://{ThemeVirtualHostName}/{themeName}"
    End Function

    ''' <summary>
    ''' Backslashes become forward slashes, so "languages\vbnet.min.js" maps to the URL path
    ''' languages/vbnet.min.js; blank input returns "" rather than a host-only URL.
    ''' </summary>
    Public Function GetScriptUrl(relativePath As String) As String
        If String.IsNullOrWhiteSpace(relativePath) Then
            Return ""
        End If
        Return $"https://{ScriptVirtualHostName}/{relativePath.Replace("\", "/")}"
    End Function

    ''' <summary>
    ''' CreateDirectory does nothing for folders that already exist, so this can run on every start;
    ''' the languages subfolder must exist before language scripts are written there.
    ''' </summary>
    Public Sub EnsureDirectories()
        Directory.CreateDirectory(GetHighlightThemeRootPath())
        Directory.CreateDirectory(GetHighlightScriptRootPath())
        Directory.CreateDirectory(Path.Combine(GetHighlightScriptRootPath(), "languages"))
    End Sub

    ''' <summary>
    ''' This checks only that each script and theme file exists, not its size or version; one
    ''' missing file makes the result False.
    ''' </summary>
    Public Function IsInstalled() As Boolean
        If Not File.Exists(Path.Combine(GetHighlightScriptRootPath(), "highlight.min.js")) Then Return False
        For Each fileName As String In RequiredFiles
            If Not File.Exists(Path.Combine(GetHighlightScriptRootPath(), fileName)) Then Return False
        Next
        For Each themeFile As String In ThemeFiles
            If Not File.Exists(Path.Combine(GetHighlightThemeRootPath(), themeFile)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Order matters here: create the folders, repair missing files for the recorded version, then
    ''' check for updates. Any exception is swallowed, so a failure here does not stop the caller.
    ''' </summary>
    Public Async Function InitializeAsync() As Task
        Try
            EnsureDirectories()

            ' Installed version from the ini (no network required)
            Dim installedVersion As String =
            IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), IniSection, IniKeyVersion, CurrentVersion)

            If String.IsNullOrWhiteSpace(installedVersion) Then
                installedVersion = CurrentVersion ' Fallback for backward compatibility
            End If

            ' If files are missing, retrieve them individually on first launch (even if offline)
            Await DownloadMissingFilesAsync(installedVersion)

            ' Check for updates (update only if newer version available)
            ' Failure is completely ignored
            If IsUpdateCheckRequired() Then
                Await CheckForUpdateAsync()
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' A missing or unparseable LastCheck forces a check; otherwise a last check 31 days ago gives
    ''' 31 &gt;= 30 and returns True, while 29 days returns False.
    ''' </summary>
    Private Function IsUpdateCheckRequired() As Boolean
        Dim lastCheckStr As String =
        IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), IniSection, IniKeyLastCheck, "")

        Dim lastCheck As DateTime
        If Not DateTime.TryParse(lastCheckStr, lastCheck) Then
            Return True
        End If

        Return (DateTime.Now - lastCheck) >= TimeSpan.FromDays(CheckIntervalDays)
    End Function

    ''' <summary>
    ''' LastCheck is written only after GetLatestVersionAsync returns without throwing, so an
    ''' offline start leaves it unchanged and the next start checks again.
    ''' </summary>
    Private Async Function CheckForUpdateAsync() As Task
        Try
            Dim latestVersion As String = Await GetLatestVersionAsync()

            ' Successful connection to npm → Record the time of the last check
            IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), IniSection, IniKeyLastCheck,
                               DateTime.Now.ToString("yyyy-MM-dd"))

            If String.IsNullOrEmpty(latestVersion) Then Exit Function

            Dim installedVersion As String =
            IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), IniSection, IniKeyVersion,
                                   CurrentVersion)

            ' The installed version comes from the ini, defaulting to CurrentVersion; a download
            ' starts only when the registry version is strictly newer.
            If IsNewerVersion(latestVersion, installedVersion) Then
                Await DownloadVersionAsync(latestVersion)
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' This reads the version field of the registry's latest document. HTTP failures, the 15 second
    ''' timeout, bad JSON or a missing version property all throw to CheckForUpdateAsync, which
    ''' ignores them.
    ''' </summary>
    Private Async Function GetLatestVersionAsync() As Task(Of String)
        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(15)
            client.DefaultRequestHeaders.UserAgent.ParseAdd("BRALATO/1.0")

            Dim json As String =
            Await client.GetStringAsync(
                "https://registry.npmjs.org/@highlightjs/cdn-assets/latest")

            Using doc As JsonDocument = JsonDocument.Parse(json)
                Return doc.RootElement.GetProperty("version").GetString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Version.TryParse needs two to four numeric parts, so a tag such as 11.12.0-beta returns
    ''' False. An unparseable installed value counts as older, and 11.11.1 against 11.10.0 returns
    ''' True.
    ''' </summary>
    Private Function IsNewerVersion(latestVersion As String, installedVersion As String) As Boolean
        Dim latest As Version
        If Not Version.TryParse(latestVersion, latest) Then Return False

        Dim installed As Version
        If Not Version.TryParse(installedVersion, installed) Then Return True

        Return latest > installed
    End Function

    ''' <summary>
    ''' The whole set is downloaded into a fresh temp folder first, so a failed run leaves the
    ''' installed files untouched. Installed files are replaced only if at least one file, including
    ''' highlight.min.js, arrived.
    ''' </summary>
    Private Async Function DownloadVersionAsync(version As String) As Task
        If String.IsNullOrWhiteSpace(version) Then
            version = CurrentVersion
        End If

        Dim tempRoot As String =
        Path.Combine(Path.GetTempPath(),
                     "BRALATO_HighlightJs_" & Guid.NewGuid().ToString("N"))

        Dim successCount As Integer = 0
        Dim failedFiles As New List(Of String)()

        Try
            Directory.CreateDirectory(tempRoot)
            Directory.CreateDirectory(Path.Combine(tempRoot, "languages"))

            For Each fileName As String In RequiredFiles
                ' Backslashes are normalised so the relative path forms a valid URL path under the
                ' versioned package root.
                Dim cdnUrl As String = $"{CdnBaseUrl}{version}/{fileName.Replace("\", "/")}"
                Dim localPath As String = Path.Combine(tempRoot, fileName)

                If Await DownloadFileAsync(cdnUrl, localPath) Then
                    successCount += 1
                Else
                    failedFiles.Add(fileName)
                End If
            Next

            For Each themeFile As String In ThemeFiles
                Dim cdnUrl As String =
                $"{CdnBaseUrl}{version}/styles/{themeFile}"
                Dim localPath As String =
                Path.Combine(tempRoot, themeFile)

                If Await DownloadFileAsync(cdnUrl, localPath) Then
                    successCount += 1
                Else
                    ' Theme failures are recorded with their styles/ prefix so they match the CDN
                    ' path that failed.
                    failedFiles.Add($"styles/{themeFile}")
                End If
            Next

            Dim failedCount As Integer = failedFiles.Count

            ' Either throw skips the copy and the ini update; the exception passes through Finally
            ' and is ignored by CheckForUpdateAsync.
            If successCount = 0 Then
                Throw New IOException("No Highlight.js files could be downloaded.")
            End If

            If Not File.Exists(Path.Combine(tempRoot, "highlight.min.js")) Then
                Throw New IOException(
                    "The required file highlight.min.js could not be downloaded.")
            End If

            ' Files that failed are absent from the temp folder and are skipped during the copy,
            ' so their previous copies stay in place.
            ReplaceInstalledFiles(tempRoot)

            ' After a partial update, Version keeps the old value, so the next check sees the same
            ' newer release and downloads it again.
            If failedCount = 0 Then
                ' Only update version in INI if all files are fully updated
                IniFileUtil.SetIniData(
                    IniFileUtil.GetIniPath(),
                    IniSection,
                    IniKeyVersion,
                    version
                )
            End If

        Finally
            ' Cleanup errors are caught here so they cannot replace an exception thrown from the
            ' Try block.
            Try
                If Directory.Exists(tempRoot) Then
                    Directory.Delete(tempRoot, True)
                End If
            Catch ex As Exception

            End Try
        End Try
    End Function

    ''' <summary>
    ''' This returns False instead of throwing for any status error, timeout, empty body or write
    ''' error. Each call uses its own HttpClient with a 30 second timeout.
    ''' </summary>
    Private Async Function DownloadFileAsync(url As String, destination As String) As Task(Of Boolean)
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(30)
                client.DefaultRequestHeaders.UserAgent.ParseAdd("BRALATO/1.0")

                Using response As HttpResponseMessage = Await client.GetAsync(url)
                    response.EnsureSuccessStatusCode()

                    Dim bytes As Byte() = Await response.Content.ReadAsByteArrayAsync()
                    ' An empty body counts as a failure, so no zero-byte file is written;
                    ' IsValidLocalFile also treats zero-length files as missing.
                    If bytes.Length = 0 Then
                        Throw New IOException("Downloaded file is empty.")
                    End If

                    Dim directoryPath As String =
                    Path.GetDirectoryName(destination)

                    ' This creates the parent folder, such as languages, when writing directly
                    ' into the install folders.
                    If Not String.IsNullOrEmpty(directoryPath) Then
                        Directory.CreateDirectory(directoryPath)
                    End If

                    ' The whole buffer is written in one call on a pool thread, overwriting any
                    ' existing file.
                    Await Task.Run(Sub() File.WriteAllBytes(
                    destination, bytes))
                End Using
            End Using

            Return True
        Catch ex As Exception

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each downloaded file is copied over its installed counterpart. A copy error, such as a
    ''' locked file, skips only that file and leaves the old copy in place.
    ''' </summary>
    Private Sub ReplaceInstalledFiles(tempRoot As String)
        Dim scriptRoot As String = GetHighlightScriptRootPath()
        Dim themeRoot As String = GetHighlightThemeRootPath()

        Directory.CreateDirectory(scriptRoot)
        Directory.CreateDirectory(themeRoot)

        For Each fileName As String In RequiredFiles
            Dim source As String = Path.Combine(tempRoot, fileName)
            If Not File.Exists(source) Then
                Continue For
            End If

            Dim destination As String =
            Path.Combine(scriptRoot, fileName)
            ' Script entries may sit in a subfolder, so the destination's parent folder is created
            ' before copying.
            Dim directoryPath As String = Path.GetDirectoryName(destination)
            If Not String.IsNullOrEmpty(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            Try
                File.Copy(source, destination, True)
            Catch ex As Exception

            End Try
        Next

        For Each themeFile As String In ThemeFiles
            Dim source As String =
            Path.Combine(tempRoot, themeFile)

            If Not File.Exists(source) Then
                Continue For
            End If

            Dim destination As String =
            Path.Combine(themeRoot, themeFile)

            Try
                File.Copy(source, destination, True)
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Only missing or empty files are fetched, each written straight to its final location without
    ''' a temp folder. Failures are not reported, so a file that cannot be fetched offline is
    ''' retried at the next start.
    ''' </summary>
    Private Async Function DownloadMissingFilesAsync(version As String) As Task
        If String.IsNullOrWhiteSpace(version) Then
            version = CurrentVersion
        End If

        Dim successCount As Integer = 0
        Dim failedFiles As New List(Of String)()

        ' Individual file download on first startup
        For Each fileName As String In RequiredFiles
            Dim localPath As String =
            Path.Combine(GetHighlightScriptRootPath(), fileName)

            If IsValidLocalFile(localPath) Then
                Continue For
            End If

            Dim cdnUrl As String =
            $"{CdnBaseUrl}{version}/{fileName.Replace("\", "/")}"

            If Await DownloadFileAsync(cdnUrl, localPath) Then
                successCount += 1
            Else
                failedFiles.Add(fileName)
            End If
        Next

        For Each themeFile As String In ThemeFiles
            Dim localPath As String =
            Path.Combine(GetHighlightThemeRootPath(), themeFile)

            If IsValidLocalFile(localPath) Then
                Continue For
            End If

            Dim cdnUrl As String =
            $"{CdnBaseUrl}{version}/styles/{themeFile}"

            If Await DownloadFileAsync(cdnUrl, localPath) Then
                successCount += 1
            Else
                failedFiles.Add($"styles/{themeFile}")
            End If
        Next

    End Function

    ''' <summary>
    ''' Any error while reading the file's metadata counts as invalid, which makes the caller
    ''' download the file again.
    ''' </summary>
    Private Function IsValidLocalFile(filePath As String) As Boolean
        Try
            If Not File.Exists(filePath) Then
                Return False
            End If

            Dim info As New FileInfo(filePath)

            Return info.Length > 0
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module
End Namespace
