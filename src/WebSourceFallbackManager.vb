' Fills in files from a zip embedded in the assembly, extracting each file only where the
' destination copy is missing or zero bytes long. Files that exist and are non-empty are never
' overwritten, so repeated runs only fill gaps. Entries that would resolve outside the destination
' root stop the run with InvalidDataException.
Imports System.IO
Imports System.IO.Compression

Namespace BRALATO
''' <summary>
''' WebSource content fallback helper.
''' Restores runtime-required files from Resources/WebSource.zip
''' when the portable distribution only includes WebView2Loader.dll.
''' </summary>
Public NotInheritable Class WebSourceFallbackManager

    Private Const WebSourceResourceName As String = "BRALATO.WebSource.zip"

    Private Sub New()
    End Sub

    Public Shared Sub RestoreMissingFiles(destinationRoot As String)
        ' A missing resource gives a Nothing stream, which is turned into FileNotFoundException.
        Using zipStream = GetType(WebSourceFallbackManager).Assembly.GetManifestResourceStream(WebSourceResourceName)
            If zipStream Is Nothing Then
                Throw New FileNotFoundException($"埋め込みリソースが見つかりません: {WebSourceResourceName}")
            End If

            RestoreMissingFilesCore(zipStream, destinationRoot)
        End Using
    End Sub

    Private Shared Sub RestoreMissingFilesCore(zipStream As Stream, destinationRoot As String)
        Directory.CreateDirectory(destinationRoot)
        ' A trailing separator is appended so the prefix check matches whole folders; for example,
        ' root "C:\App" becomes "C:\App\", so "C:\AppX\a.js" fails the check.
        Dim destinationRootFull = Path.GetFullPath(destinationRoot).
            TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar

        Using archive As New ZipArchive(zipStream, ZipArchiveMode.Read, leaveOpen:=False)
            For Each entry In archive.Entries
                ' Entries with an empty Name are directory entries (FullName ends in "/"). Folders
                ' are created below as files need them.
                If String.IsNullOrEmpty(entry.Name) Then
                    ' ディレクトリエントリは作成不要
                    Continue For
                End If

                Dim normalizedPath = entry.FullName.Replace("/"c, Path.DirectorySeparatorChar)
                ' GetFullPath collapses "..", so an entry like "../x.js" resolves outside the root
                ' and fails the check.
                Dim destinationPath = Path.GetFullPath(Path.Combine(destinationRootFull, normalizedPath))

                ' Zip slip対策
                If Not destinationPath.StartsWith(destinationRootFull, StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException($"不正なZIPエントリです: {entry.FullName}")
                End If

                ' 既存の有効ファイルがある場合は保護（上書きしない）
                If IsValidExistingFile(destinationPath) Then
                    Continue For
                End If

                Dim destinationDirectory = Path.GetDirectoryName(destinationPath)
                If Not String.IsNullOrEmpty(destinationDirectory) Then
                    Directory.CreateDirectory(destinationDirectory)
                End If

                ' 0バイトファイル等の壊れた既存ファイルは削除してから上書き展開
                If File.Exists(destinationPath) Then
                    File.Delete(destinationPath)
                End If
                entry.ExtractToFile(destinationPath, overwrite:=False)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' ファイルが存在し、かつ最低限の内容（0バイトでない）があるかを確認します。
    ''' </summary>
    Private Shared Function IsValidExistingFile(filePath As String) As Boolean
        If Not File.Exists(filePath) Then
            Return False
        End If

        ' If the file's size cannot be read, the file is treated as not valid, so it is extracted
        ' again.
        Try
            Dim fileInfo = New FileInfo(filePath)
            Return fileInfo.Length > 0
        Catch
            Return False
        End Try
    End Function

    Public Shared Function GetWebSourceZipPath() As String
        ' Points to a zip under the application's base folder; RestoreMissingFiles reads the
        ' embedded copy instead.
        Return Path.Combine(AppContext.BaseDirectory, "Resources", "WebSource.zip")
    End Function

    Public Shared Function GetWebSourceRootPath(iPath As String) As String
        ' Returns the parent folder of iPath; for example, "C:\App\Resources\WebSource.zip" gives
        ' "C:\App\Resources".
        Return Path.GetDirectoryName(iPath)
    End Function


End Class
End Namespace
