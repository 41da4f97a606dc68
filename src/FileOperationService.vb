Imports System.IO

Namespace BRALATO
''' <summary>
''' Moves a file or folder to the recycle bin and reports failure through a Boolean and an error
''' message instead of throwing. On Win32NT platforms it uses the Visual Basic file system with the
''' recycle option. Elsewhere MoveToTrash builds a freedesktop trash entry, writing an info file
''' first and then moving the item. Existence is checked before anything else, so a missing path
''' fails without touching the trash.
''' </summary>
Friend Module FileOperationService

    ''' <summary>ファイルをゴミ箱へ移動する。失敗時は False と、その理由を errorMessage に返す。</summary>
    Public Function MoveFileToRecycleBin(path As String, ByRef errorMessage As String) As Boolean
        If Not File.Exists(path) Then
            errorMessage = $"ファイルが存在しません: {path}"
            Return False
        End If
        Try
            If IsWindows() Then
                ' Failures here raise exceptions, and the Catch below turns them into
                ' errorMessage.
                FileIO.FileSystem.DeleteFile(path, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
            Else
                MoveToTrash(path, False)
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>フォルダ（中身ごと）をゴミ箱へ移動する。失敗時は False と、その理由を errorMessage に返す。</summary>
    Public Function MoveDirectoryToRecycleBin(path As String, ByRef errorMessage As String) As Boolean
        If Not Directory.Exists(path) Then
            errorMessage = $"フォルダが存在しません: {path}"
            Return False
        End If
        Try
            If IsWindows() Then
                FileIO.FileSystem.DeleteDirectory(path, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
            Else
                MoveToTrash(path, True)
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function IsWindows() As Boolean
        ' Win32NT covers the NT-based Windows versions. Any other platform value takes the trash
        ' path.
        Return Environment.OSVersion.Platform = PlatformID.Win32NT
    End Function

    ''' <summary>
    ''' Windows のごみ箱が無い環境（Mono on Linux）では、デスクトップのゴミ箱（freedesktop の Trash:
    ''' $XDG_DATA_HOME/Trash、無ければ ~/.local/share/Trash）へ移動する。
    ''' Trash/files/&lt;名前&gt; に本体、Trash/info/&lt;名前&gt;.trashinfo に元の場所と削除日時を書く。
    ''' </summary>
    Private Sub MoveToTrash(path As String, isDirectory As Boolean)
        ' このアプリのパスは "\" 区切りのことがある（MONO_IOMAP）ので "/" にそろえる
        Dim fullPath As String = IO.Path.GetFullPath(path.Replace("\"c, "/"c)).TrimEnd("/"c)

        Dim dataHome As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        ' When XDG_DATA_HOME is unset or empty, the trash sits under ~/.local/share.
        If String.IsNullOrEmpty(dataHome) Then
            dataHome = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".local", "share")
        End If
        Dim filesDir As String = IO.Path.Combine(dataHome, "Trash", "files")
        Dim infoDir As String = IO.Path.Combine(dataHome, "Trash", "info")
        ' CreateDirectory does nothing when the folder already exists, so this is harmless on
        ' every call.
        Directory.CreateDirectory(filesDir)
        Directory.CreateDirectory(infoDir)

        ' 同じ名前が既にあるときは "名前.2.拡張子" のように番号を付ける
        Dim baseName As String = IO.Path.GetFileName(fullPath)
        Dim trashName As String = baseName
        Dim n As Integer = 1
        ' A name counts as taken if a file or folder of that name is in files, or its .trashinfo
        ' is in info. For example, "notes.md" becomes "notes.2.md", then "notes.3.md".
        While File.Exists(IO.Path.Combine(filesDir, trashName)) OrElse Directory.Exists(IO.Path.Combine(filesDir, trashName)) OrElse
              File.Exists(IO.Path.Combine(infoDir, trashName & ".trashinfo"))
            n += 1
            trashName = IO.Path.GetFileNameWithoutExtension(baseName) & "." & n & IO.Path.GetExtension(baseName)
        End While

        ' Path= は URL と同じ形でエスケープする（"/" はそのまま）
        Dim escapedPath As String = String.Join("/", fullPath.Split("/"c).Select(Function(s) Uri.EscapeDataString(s)))
        Dim infoPath As String = IO.Path.Combine(infoDir, trashName & ".trashinfo")
        ' The info file is written before the move. Its date is local time in a fixed
        ' culture-invariant format.
        File.WriteAllText(infoPath,
                          "[Trash Info]" & vbLf &
                          "Path=" & escapedPath & vbLf &
                          "DeletionDate=" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture) & vbLf)
        ' If the move fails, the info file is deleted and the exception rethrown, so no orphan
        ' entry remains and the caller reports the error.
        Try
            If isDirectory Then
                Directory.Move(fullPath, IO.Path.Combine(filesDir, trashName))
            Else
                File.Move(fullPath, IO.Path.Combine(filesDir, trashName))
            End If
        Catch
            ' 移動できなかったときは情報ファイルも消す
            File.Delete(infoPath)
            Throw
        End Try
    End Sub

End Module
End Namespace
