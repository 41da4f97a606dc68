Namespace BRALATO
Module PathAscender
    ''' <summary>
    ''' 有効なディレクトリを探す関数
    ''' </summary>
    ''' <param name="primaryPath">優先的に使用されるパス</param>
    ''' <param name="fallbackPath">primaryPathが無効であった場合に使用されるパス</param>
    Public Function ResolveValidDirectory(primaryPath As String, Optional fallbackPath As String = Nothing) As String

        '★優先パスをチェック
        Dim resolvedPath As String = FindExistingDirectory(primaryPath)
        If (resolvedPath IsNot Nothing) Then
            Return resolvedPath
        End If

        '★フォールバックパスをチェック
        If Not String.IsNullOrWhiteSpace(fallbackPath) Then
            resolvedPath = FindExistingDirectory(fallbackPath)
            If resolvedPath IsNot Nothing Then
                Return resolvedPath
            End If
        End If

        '★どちらも見つからなかった場合
        return Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
    End Function

    ''' <summary>
    ''' 指定パスから親ディレクトリに向かって存在するディレクトリがあるか探す関数
    ''' </summary>
    ''' <param name="iPath">iniファイルに設定されているパス</param>
    ''' <returns>有効なディレクトリが見つかればそのパス、なければNothing</returns>
    Private Function FindExistingDirectory(iPath As String) As String
        ' Any exception while probing is treated as not found.
        Try
            Dim currentPath As String = iPath
            ' Climbs one level per pass, e.g. missing "C:\a\b\c" tries "C:\a\b" and then "C:\a".
            ' A climb stops before the drive root ("C:\" or "/"), for which GetDirectoryName gives
            ' Nothing, so the fallback path is tried; a root given itself is still found.
            While Not String.IsNullOrWhiteSpace(currentPath)
                If System.IO.Directory.Exists(currentPath) Then
                    Return currentPath
                End If
                currentPath = System.IO.Path.GetDirectoryName(currentPath)
                If System.IO.Path.GetDirectoryName(currentPath) Is Nothing Then Exit While
            End While
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

End Module
End Namespace
