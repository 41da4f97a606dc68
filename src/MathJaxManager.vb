' Keeps a pinned MathJax 3.2.2 copy in a js\mathjax\es5 folder beside the file that
' IniFileUtil.GetIniPath returns, and tells callers which script URL to load: the local copy once
' it is complete, otherwise the public CDN. InitializeAsync is the only path that installs; under
' a named semaphore it reads the npm registry metadata, downloads the tarball with retries, checks
' its SHA-512 against the registry's integrity value, extracts it into a temporary sibling folder,
' validates the required files, writes a version marker and swaps the folder into place.
' GetScriptUrl, IsReady and InitializeAsync all decide through IsValidInstallation, so a folder
' counts only once its marker matches and all required files are non-empty.
Imports System.Formats.Tar
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading

Namespace BRALATO
Public Module MathJaxManager

    Private Const VirtualHostName As String = "local.mathjax"
    ''' <summary>
    ''' Written into the marker file after a successful install and compared ordinally with the
    ''' trimmed marker text, so a folder marked with any other version is treated as not installed
    ''' and is replaced on the next InitializeAsync.
    ''' </summary>
    Private Const CurrentVersion As String = "3.2.2"
    Private Const MainFileName As String = "tex-mml-chtml.js"
    Private Const MathJaxFolder As String = "es5"
    Private Const VersionMarkerFileName As String = ".bralato-mathjax-version"
    ''' <summary>
    ''' The "Local\" prefix makes this a Windows named semaphore shared by all processes in the same
    ''' session, so two running instances never install into the same folder at once.
    ''' </summary>
    Private Const InstallSemaphoreName As String = "Local\BRALATO.MathJax.3_2_2"
    Private Const RegistryMetadataUrl As String = "https://registry.npmjs.org/mathjax/3.2.2"
    Private Const CdnScriptUrl As String = "https://cdn.jsdelivr.net/npm/mathjax@3.2.2/es5/tex-mml-chtml.js"

    ''' <summary>
    ''' Checked twice: against the extracted staging folder before the swap, and against the live
    ''' folder by IsValidInstallation. Path.Combine inserts the platform separator.
    ''' </summary>
    Private ReadOnly RequiredRelativePaths As String() = {
        "tex-mml-chtml.js",
        Path.Combine("output", "chtml", "fonts", "woff-v2", "MathJax_Zero.woff"),
        Path.Combine("output", "chtml", "fonts", "woff-v2", "MathJax_Main-Regular.woff"),
        Path.Combine("output", "chtml", "fonts", "woff-v2", "MathJax_Math-Italic.woff"),
        Path.Combine("output", "chtml", "fonts", "woff-v2", "MathJax_Size2-Regular.woff"),
        Path.Combine("output", "chtml", "fonts", "woff-v2", "MathJax_Size4-Regular.woff")
    }

    ''' <summary>
    ''' Created once when the module is first used and shared by every request for the process
    ''' lifetime.
    ''' </summary>
    Private ReadOnly DownloadClient As HttpClient = CreateHttpClient()

    Public Function GetVirtualHostName() As String

        Return VirtualHostName

    End Function

    ''' <summary>
    ''' Returns an empty string when there is no ini path, which makes InitializeAsync do nothing
    ''' and GetScriptUrl fall back to the CDN. For an ini file at D:\App\app.ini the result is
    ''' D:\App\js\mathjax\es5.
    ''' </summary>
    Public Function GetRootPath() As String

        Dim iniPath As String = IniFileUtil.GetIniPath()

        If String.IsNullOrWhiteSpace(iniPath) Then
            Return ""
        End If

        Return Path.Combine(
            Path.GetDirectoryName(iniPath),
            "js",
            "mathjax",
            MathJaxFolder
        )

    End Function

    Public Function GetScriptUrl(Optional isForBrowser As Boolean = False) As String

        Dim rootPath As String = GetRootPath()

        If IsValidInstallation(rootPath) Then

            Dim scriptPath As String = Path.Combine(rootPath, MainFileName)

            If isForBrowser Then
                Return New Uri(scriptPath).AbsoluteUri
            End If

            Return $"https://{VirtualHostName}/{MainFileName}"

        End If

        Return CdnScriptUrl

    End Function

    Public Function IsReady() As Boolean

        Return IsValidInstallation(GetRootPath())

    End Function

    Public Async Function InitializeAsync(Optional cancellationToken As CancellationToken = Nothing) As Task

        Dim rootPath As String = GetRootPath()

        ' Nothing can be installed without a root folder, and a matching marker with all required
        ' files means the work is already done.
        If String.IsNullOrWhiteSpace(rootPath) OrElse IsValidInstallation(rootPath) Then
            Return
        End If

        Using installSemaphore As New Threading.Semaphore(1, 1, InstallSemaphoreName)

            ' WaitOne blocks, so the wait runs on a pool thread to keep the caller's thread free.
            ' A Semaphore, unlike a Mutex, has no thread affinity, so releasing it after the
            ' awaits below from another thread is allowed.
            Dim acquireTask As Task(Of Boolean) = Task.Run(
                Function()
                    Return installSemaphore.WaitOne(TimeSpan.FromMinutes(3))
                End Function
            )

            Dim acquired As Boolean = Await acquireTask.ConfigureAwait(False)

            ' After three minutes without the semaphore the method gives up without installing;
            ' GetScriptUrl keeps returning the CDN URL.
            If Not acquired Then
                Return
            End If

            Try

                ' Checked again after acquiring, because another process may have finished the
                ' install while this one was waiting.
                If IsValidInstallation(rootPath) Then
                    Return
                End If

                Await DownloadAndInstallAsync(
                    rootPath,
                    cancellationToken
                ).ConfigureAwait(False)

            Catch ex As OperationCanceledException

            Catch ex As Exception

            Finally
                ' Runs only on paths where WaitOne succeeded, so each acquisition is matched by
                ' exactly one release.
                installSemaphore.Release()

            End Try

        End Using

    End Function

    Private Async Function DownloadAndInstallAsync(
        rootPath As String,
        cancellationToken As CancellationToken) As Task

        Dim parentPath As String = Path.GetDirectoryName(rootPath)

        Directory.CreateDirectory(parentPath)

        ' The temporary folder sits next to the final es5 folder, in the same parent, so the later
        ' Directory.Move stays on one volume, which Directory.Move requires.
        Dim tempRootPath As String = Path.Combine(
            parentPath,
            ".mathjax-" & Guid.NewGuid().ToString("N")
        )

        Dim archivePath As String = Path.Combine(tempRootPath, "mathjax.tgz")

        Dim extractPath As String = Path.Combine(tempRootPath, "extract")

        Directory.CreateDirectory(tempRootPath)
        Directory.CreateDirectory(extractPath)

        Try

            ' The tarball URL and the expected hash both come from the same registry response for
            ' the pinned version.
            Dim packageInfo As (TarballUrl As String, Integrity As String) =
                Await GetPackageInfoAsync(cancellationToken).ConfigureAwait(False)

            Await DownloadFileWithRetryAsync(
                packageInfo.TarballUrl,
                archivePath,
                cancellationToken
            ).ConfigureAwait(False)

            ' Runs before any extraction, so a tarball whose SHA-512 does not match is never
            ' unpacked.
            Await VerifySha512Async(
                archivePath,
                packageInfo.Integrity,
                cancellationToken
            ).ConfigureAwait(False)

            Using archiveStream As New FileStream(
                archivePath,
                FileMode.Open,
                FileAccess.Read,
                FileShare.Read,
                81920,
                FileOptions.SequentialScan Or FileOptions.Asynchronous
            )

                Using gzipStream As New GZipStream(
                    archiveStream,
                    CompressionMode.Decompress
                )

                    ' The archive is gunzipped on the fly and its entries are unpacked straight
                    ' from the decompressed stream; False means an existing file is never
                    ' overwritten.
                    Await TarFile.ExtractToDirectoryAsync(
                        gzipStream,
                        extractPath,
                        False,
                        cancellationToken
                    ).ConfigureAwait(False)

                End Using

            End Using

            ' npm tarballs place their contents under a top-level "package" folder, so the es5
            ' build is at extract\package\es5.
            Dim stagingRootPath As String = Path.Combine(
                extractPath,
                "package",
                MathJaxFolder
            )

            ValidateInstallationFiles(stagingRootPath)

            ' The marker is written only after every required file has been validated, so
            ' IsValidInstallation cannot accept a half-extracted folder.
            File.WriteAllText(
                Path.Combine(stagingRootPath, VersionMarkerFileName),
                CurrentVersion
            )

            ReplaceDirectory(stagingRootPath, rootPath)

        Finally
            ' Removes the archive and whatever is left of the extraction; after a successful swap
            ' the staging folder has already moved out, so the new install is not touched.
            TryDeleteDirectory(tempRootPath)

        End Try

    End Function

    ''' <summary>
    ''' The dist element of the registry response carries "tarball" and "integrity". A missing
    ''' property makes GetProperty throw, and a JSON null gives Nothing from GetString, which is
    ''' rejected below.
    ''' </summary>
    Private Async Function GetPackageInfoAsync(
        cancellationToken As CancellationToken) _
        As Task(Of (TarballUrl As String, Integrity As String))

        Dim json As String = Await GetStringWithRetryAsync(
            RegistryMetadataUrl,
            cancellationToken
        ).ConfigureAwait(False)

        Using document As JsonDocument = JsonDocument.Parse(json)

            Dim distElement As JsonElement = document.RootElement.GetProperty("dist")
            Dim tarballUrl As String = distElement.GetProperty("tarball").GetString()
            Dim integrity As String = distElement.GetProperty("integrity").GetString()

            If String.IsNullOrWhiteSpace(tarballUrl) OrElse
               String.IsNullOrWhiteSpace(integrity) Then
                Throw New InvalidDataException("MathJax package metadata is incomplete.")
            End If

            Return (tarballUrl, integrity)

        End Using

    End Function

    Private Async Function GetStringWithRetryAsync(
        url As String,
        cancellationToken As CancellationToken) As Task(Of String)

        Dim lastException As Exception = Nothing

        ' Three attempts with waits of 2 s and then 4 s, and no wait after the last. Cancellation
        ' by the token is excluded from the filter, so it ends the loop at once; a client timeout
        ' also arrives as a cancellation, with the token not cancelled, and is retried.
        For attempt As Integer = 1 To 3

            Dim shouldRetry As Boolean = False

            Try

                Using response As HttpResponseMessage =
                        Await DownloadClient.GetAsync(
                            url,
                            HttpCompletionOption.ResponseHeadersRead,
                            cancellationToken
                        ).ConfigureAwait(False)

                    response.EnsureSuccessStatusCode()

                    Return Await response.Content.ReadAsStringAsync().ConfigureAwait(False)

                End Using

            Catch ex As Exception When Not (TypeOf ex Is OperationCanceledException AndAlso cancellationToken.IsCancellationRequested)

                lastException = ex

                shouldRetry = attempt < 3

            End Try

            If shouldRetry Then
                Await Task.Delay(
                    TimeSpan.FromSeconds(attempt * 2),
                    cancellationToken
                ).ConfigureAwait(False)
            End If

        Next

        Throw New HttpRequestException(
            "MathJax metadata download failed.",
            lastException
        )

    End Function

    Private Async Function DownloadFileWithRetryAsync(
        url As String,
        destination As String,
        cancellationToken As CancellationToken) As Task

        Dim lastException As Exception = Nothing

        ' Retries on the same schedule as GetStringWithRetryAsync: three attempts, waits of 2 s
        ' and 4 s, and cancellation by the token ends the loop at once.
        For attempt As Integer = 1 To 3

            Dim shouldRetry As Boolean = False

            Try

                ' FileMode.CreateNew below fails if the file exists, so a partial file left by a
                ' failed attempt is removed first.
                If File.Exists(destination) Then
                    File.Delete(destination)
                End If

                Using response As HttpResponseMessage =
                        Await DownloadClient.GetAsync(
                            url,
                            HttpCompletionOption.ResponseHeadersRead,
                            cancellationToken
                        ).ConfigureAwait(False)

                    response.EnsureSuccessStatusCode()

                    Using sourceStream As Stream =
                            Await response.Content.ReadAsStreamAsync().ConfigureAwait(False)

                        Using destinationStream As New FileStream(
                            destination,
                            FileMode.CreateNew,
                            FileAccess.Write,
                            FileShare.None,
                            81920,
                            FileOptions.SequentialScan Or FileOptions.Asynchronous
                        )

                            Await sourceStream.CopyToAsync(
                                destinationStream,
                                81920,
                                cancellationToken
                            ).ConfigureAwait(False)

                            Await destinationStream.FlushAsync(
                                cancellationToken
                            ).ConfigureAwait(False)

                        End Using

                    End Using

                End Using

                ' An empty body counts as a failure; the IOException passes the filter below and
                ' the download is retried.
                If Not IsValidFile(destination) Then
                    Throw New IOException("Downloaded MathJax package is empty.")
                End If

                Return

            Catch ex As Exception When Not (TypeOf ex Is OperationCanceledException AndAlso cancellationToken.IsCancellationRequested)

                lastException = ex

                shouldRetry = attempt < 3

            End Try

            If shouldRetry Then
                Await Task.Delay(
                    TimeSpan.FromSeconds(attempt * 2),
                    cancellationToken
                ).ConfigureAwait(False)
            End If

        Next

        Throw New HttpRequestException(
            "MathJax package download failed.",
            lastException
        )

    End Function

    Private Async Function VerifySha512Async(
        archivePath As String,
        integrity As String,
        cancellationToken As CancellationToken) As Task

        ' The integrity value has the form "sha512-" followed by Base64; the prefix check ignores
        ' case, and any other algorithm is rejected. Invalid Base64 makes FromBase64String throw,
        ' and that exception is passed on to the caller.
        If Not integrity.StartsWith("sha512-", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException(
                "Unsupported MathJax integrity format."
            )
        End If

        Dim expectedHash() As Byte = Convert.FromBase64String(
            integrity.Substring("sha512-".Length)
        )

        Dim actualHash() As Byte

        Using sha512 As SHA512 = SHA512.Create()

            Using archiveStream As New FileStream(
                archivePath,
                FileMode.Open,
                FileAccess.Read,
                FileShare.Read,
                81920,
                FileOptions.SequentialScan Or FileOptions.Asynchronous
            )

                ' The token is passed only to Task.Run, so it can stop the hash from starting but
                ' not interrupt it once running.
                actualHash = Await Task.Run(
                    Function() sha512.ComputeHash(archiveStream),
                    cancellationToken
                ).ConfigureAwait(False)

            End Using

        End Using

        ' A SHA-512 digest is 64 bytes, so an expected value that decodes to any other length
        ' fails through the length check.
        If Not FixedTimeEquals(
            expectedHash,
            actualHash
            ) Then
            Throw New InvalidDataException(
                "MathJax package SHA-512 verification failed."
            )
        End If

    End Function

    Private Sub ValidateInstallationFiles(rootPath As String)

        If Not Directory.Exists(rootPath) Then
            Throw New InvalidDataException(
                "MathJax es5 folder was not found."
            )
        End If

        For Each relativePath As String In RequiredRelativePaths

            If Not IsValidFile(Path.Combine(rootPath, relativePath)) Then
                Throw New InvalidDataException(
                    "Required MathJax resource is missing: " & relativePath
                )
            End If

        Next

    End Sub

    Private Sub ReplaceDirectory(stagingRootPath As String, rootPath As String)

        ' A random suffix keeps the backup name from clashing with leftovers of earlier runs.
        Dim backupPath As String = rootPath & ".backup-" & Guid.NewGuid().ToString("N")
        Dim backupCreated As Boolean = False

        Try

            If Directory.Exists(rootPath) Then
                Directory.Move(rootPath, backupPath)
                backupCreated = True
            End If

            Directory.Move(stagingRootPath, rootPath)

            ' A backup that cannot be deleted is left behind; the new install is already in place.
            If backupCreated Then
                TryDeleteDirectory(backupPath)
            End If

        Catch

            ' When the failure follows the backup rename, anything now at rootPath is removed and
            ' the backup is moved back, then the original exception is rethrown.
            If Directory.Exists(rootPath) Then
                TryDeleteDirectory(rootPath)
            End If

            If backupCreated AndAlso Directory.Exists(backupPath) Then
                Directory.Move(backupPath, rootPath)
            End If

            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Returns False rather than throwing for any I/O error, such as an unreadable marker, so
    ''' callers treat such a folder as not installed.
    ''' </summary>
    Private Function IsValidInstallation(rootPath As String) As Boolean

        Try

            If String.IsNullOrWhiteSpace(rootPath) OrElse
               Not Directory.Exists(rootPath) Then
                Return False
            End If

            Dim versionPath As String = Path.Combine(
                rootPath,
                VersionMarkerFileName
            )

            If Not File.Exists(versionPath) OrElse
               Not String.Equals(
                   File.ReadAllText(versionPath).Trim(),
                   CurrentVersion,
                   StringComparison.Ordinal
                   ) Then
                Return False
            End If

            For Each relativePath As String In RequiredRelativePaths

                If Not IsValidFile(Path.Combine(rootPath, relativePath)) Then
                    Return False
                End If

            Next

            Return True

        Catch

            Return False

        End Try

    End Function

    ''' <summary>
    ''' A zero-length file counts as missing, which rejects truncated downloads and extractions.
    ''' </summary>
    Private Function IsValidFile(filePath As String) As Boolean

        Try
            Return File.Exists(filePath) AndAlso
                   New FileInfo(filePath).Length > 0
        Catch

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Recursive delete whose errors are ignored, so cleanup never hides the exception that led to
    ''' it.
    ''' </summary>
    Private Sub TryDeleteDirectory(directoryPath As String)

        Try
            If Directory.Exists(directoryPath) Then
                Directory.Delete(directoryPath, True)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Function CreateHttpClient() As HttpClient

        ' The three-minute timeout applies to each request. A timeout is raised as a cancellation
        ' while the token is not cancelled, so the retry loops treat it as an ordinary failure.
        Dim client As New HttpClient With {
            .Timeout = TimeSpan.FromMinutes(3)
        }

        client.DefaultRequestHeaders.UserAgent.ParseAdd("BRALATO/1.0")

        Return client

    End Function

    ' Compares every byte, whatever differs first, so the time taken does not tell where the
    ' hashes part (CryptographicOperations.FixedTimeEquals is not in .NET Framework 4.8).
    Private Function FixedTimeEquals(left As Byte(), right As Byte()) As Boolean
        ' Different lengths end the comparison at once; for equal lengths every byte pair is XORed
        ' into diff, which stays 0 only if all pairs match.
        If left.Length <> right.Length Then Return False
        Dim diff As Integer = 0
        For i As Integer = 0 To left.Length - 1
            diff = diff Or (left(i) Xor right(i))
        Next
        Return diff = 0
    End Function

End Module
End Namespace
