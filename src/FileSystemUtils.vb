' Reports whether a path names a drive root.
Namespace BRALATO
Friend Module FileSystemUtils
    Public Function IsDriveRoot(iPath As String) As Boolean
        If String.IsNullOrWhiteSpace(iPath) Then Return False

        ' フルパスに変換して安定化
        Dim tFullPath As String = IO.Path.GetFullPath(iPath)

        ' ルートパス（親ディレクトリ）がなければ、ドライブルートと判断
        Dim tParent As String = IO.Path.GetDirectoryName(tFullPath)

        ' GetDirectoryName returns Nothing for a root, so "C:\" gives True and "C:\docs" gives
        ' False.
        Return (tParent Is Nothing OrElse
            String.Equals(tParent, tFullPath, StringComparison.OrdinalIgnoreCase))
    End Function
End Module
End Namespace
