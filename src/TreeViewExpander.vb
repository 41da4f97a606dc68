' Shows a folder as a tree of subfolders and .md files and keeps it in step with the disk through
' a FileSystemWatcher. InitTreeViewWithWatcher remembers the selected file, rebuilds the nodes,
' reselects the file with ExpandToPath and replaces the watcher. Watcher events arrive off the UI
' thread, so handlers post to the SynchronizationContext captured at initialisation, where AddNode
' and RemoveNode patch single nodes found by their Tags, which hold full paths. One tree, root and
' watcher are kept at a time, and a watcher error with its root gone reinitialises on the nearest
' existing ancestor.
Imports System.IO
Imports System.Threading

Namespace BRALATO
Module TreeViewExpander

    Private watcher As FileSystemWatcher
    Private syncCtx As SynchronizationContext
    '-------------------
    Private currentRoot As String
    Private targetTree As TreeView
    ' フィールドに保存
    Private selectedFileBeforeReload As String = Nothing
    '--------------------

    ''' <summary>
    ''' ディレクトリをツリーに設定し、リアルタイム反映フォルダの監視を開始します。
    ''' </summary>
    ''' <param name="iTreeView">対象のツリービュー</param>
    ''' <param name="iRootDir">対象ディレクトリパス</param>
    ''' <returns>成否</returns>
    Public Function InitTreeViewWithWatcher(iTreeView As TreeView, iRootDir As String) As Boolean
        ' Under Mono a folder kept with a trailing "\" would give child paths like "/a\/b.md".
        If Path.DirectorySeparatorChar = "/"c Then iRootDir = iRootDir.TrimEnd("\"c)
        targetTree = iTreeView
        ' The watcher raises events on pool threads, and every callback posts through this context
        ' to reach the tree's thread.
        syncCtx = SynchronizationContext.Current
        selectedFileBeforeReload = Nothing

        ' ★更新前に選択済みファイルを検出
        If targetTree.SelectedNode IsNot Nothing Then
            ' TryCast gives Nothing for a non-string Tag, and File.Exists returns False for
            ' Nothing and for folders, so only a selected file is restored.
            Dim currentPath As String = TryCast(targetTree.SelectedNode.Tag, String)
            If File.Exists(currentPath) Then
                selectedFileBeforeReload = currentPath
            End If
        End If

        ' On failure the previous watcher keeps running because SetupWatcher is not reached.
        If Not LoadTreeView(targetTree, iRootDir) Then
            Return False
        End If

        ' ★更新後に選択状態を復元
        If Not String.IsNullOrEmpty(selectedFileBeforeReload) Then
            ExpandToPath(targetTree, selectedFileBeforeReload)
        End If

        SetupWatcher(iRootDir)
        Return True
    End Function

    ''' <summary>
    ''' Treeviewにディレクトリをロードする。
    ''' </summary>
    ''' <param name="iTreeView">対象のツリービュー</param>
    ''' <param name="iRootDir">表示するディレクトリのパス</param>
    Public Function LoadTreeView(iTreeView As TreeView, iRootDir As String) As Boolean
        ' Under Mono a folder kept with a trailing "\" would give child paths like "/a\/b.md".
        If Path.DirectorySeparatorChar = "/"c Then iRootDir = iRootDir.TrimEnd("\"c)
        If Not IO.Directory.Exists(iRootDir) Then
            AppMessageBox.Show("パスが無効です。" & ControlChars.Lf & iRootDir, My.Application.Info.AssemblyName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
            Return False
        End If

        currentRoot = iRootDir
        ' The label is the last path segment only, so "C:\docs" shows "docs"; every later lookup
        ' compares against the full path in the Tag.
        Dim rootNode As New System.Windows.Forms.TreeNode(Path.GetFileName(iRootDir)) With {.Tag = iRootDir}
        ' Mono keeps a removed node as SelectedNode after Clear, and a later reload would select it again.
        iTreeView.SelectedNode = Nothing
        iTreeView.Nodes.Clear()
        iTreeView.Nodes.Add(rootNode)
        LoadDirectory(iRootDir, rootNode, "*.md")
        rootNode.Expand()

        Return True
    End Function

    ''' <summary>
    ''' Treeviewにディレクトリをロードする。
    ''' </summary>
    ''' <param name="iPath">完全ディレクトリパス</param>
    ''' <param name="parentNode">親ノード</param>
    ''' <param name="searchPattern">対象ファイル。デフォルトは"*"</param>
    Private Sub LoadDirectory(iPath As String, parentNode As TreeNode, Optional searchPattern As String = "*")
        ' Each level gets its subfolders, filled recursively, before its files. An
        ' UnauthorizedAccessException ends only the current level and keeps the nodes already
        ' added. Folders without .md files still appear.
        Try
            For Each dir As String In IO.Directory.GetDirectories(iPath)
                Dim node As New System.Windows.Forms.TreeNode(IO.Path.GetFileName(dir)) With {
                        .Tag = dir,
                        .ImageIndex = 0,
                        .SelectedImageIndex = 0
                    }
                parentNode.Nodes.Add(node)
                LoadDirectory(dir, node, searchPattern)
            Next
            For Each file As String In IO.Directory.GetFiles(iPath, searchPattern)
                If IO.Path.GetExtension(file).ToLower() = ".md" Then
                    Dim node As New System.Windows.Forms.TreeNode(IO.Path.GetFileName(file)) With {
                        .Tag = file,
                        .ImageIndex = 1,
                        .SelectedImageIndex = 1
                    }
                    parentNode.Nodes.Add(node)
                End If
            Next
        Catch ex As UnauthorizedAccessException

        End Try
    End Sub

    Private Sub SetupWatcher(iRootDir As String)
        If watcher IsNot Nothing Then
            watcher.EnableRaisingEvents = False
            watcher.Dispose()
        End If

        ' Changed events have no handler, so writes that LastWrite reports change nothing here.
        watcher = New FileSystemWatcher(iRootDir) With {
            .IncludeSubdirectories = True,
            .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.LastWrite
        }
        AddHandler watcher.Created, AddressOf OnFsChanged
        AddHandler watcher.Deleted, AddressOf OnFsChanged
        AddHandler watcher.Renamed, AddressOf OnFsRenamed
        AddHandler watcher.Error, AddressOf OnFsError

        watcher.EnableRaisingEvents = True
    End Sub

    Private Sub OnFsChanged(sender As Object, e As FileSystemEventArgs)
        syncCtx.Post(Sub() ApplyChange(e), Nothing)
    End Sub

    Private Sub OnFsRenamed(sender As Object, e As RenamedEventArgs)
        syncCtx.Post(Sub() ApplyRename(e), Nothing)
    End Sub

    Private Sub ApplyChange(e As FileSystemEventArgs)
        If targetTree Is Nothing Then Exit Sub

        Select Case e.ChangeType
            Case WatcherChangeTypes.Created
                AddNode(e.FullPath)
            Case WatcherChangeTypes.Deleted
                ' The removal waits 100 ms and is posted only if the path is still gone, so a path
                ' that is deleted and recreated within that time keeps its node.
                Task.Delay(100).ContinueWith(Sub(t)
                                                 If Not (File.Exists(e.FullPath) OrElse Directory.Exists(e.FullPath)) Then
                                                     syncCtx.Post(Sub() RemoveNode(e.FullPath), Nothing)
                                                 End If
                                             End Sub)
            Case Else
                ' WatcherChangeTypes.Changed などは無視
                Return
        End Select

    End Sub

    ''' <summary>
    ''' A folder's subtree is rebuilt from disk. A file renamed to .md appears, and one renamed away
    ''' from .md disappears.
    ''' </summary>
    Private Sub ApplyRename(e As RenamedEventArgs)
        RemoveNode(e.OldFullPath)
        AddNode(e.FullPath)
    End Sub

    ''' <summary>
    ''' パスをノードに追加。親がなければ親も作る。
    ''' </summary>
    Private Sub AddNode(iPath As String)
        ' Nothing happens when any node already holds the path. A parent that exists on disk but
        ' not in the tree is added first, recursively, up to an ancestor that is present.
        If FindNodeByPath(targetTree.Nodes, iPath) Is Nothing Then
            Dim parentPath As String = IO.Path.GetDirectoryName(iPath)
            Dim parentNode As TreeNode = FindNodeByPath(targetTree.Nodes, parentPath)

            If parentNode Is Nothing AndAlso Directory.Exists(parentPath) Then
                AddNode(parentPath)
                parentNode = FindNodeByPath(targetTree.Nodes, parentPath)
            End If

            If parentNode IsNot Nothing Then
                ' A path already gone when this runs matches neither branch and adds nothing.
                If Directory.Exists(iPath) Then
                    Dim folderNode As New TreeNode(Path.GetFileName(iPath)) With {
                        .Tag = iPath,
                        .ImageIndex = 0,
                        .SelectedImageIndex = 0
                    }
                    parentNode.Nodes.Add(folderNode)
                    parentNode.Expand()
                    LoadDirectory(iPath, folderNode, "*.md")
                ElseIf File.Exists(iPath) Then
                    ' The child lookup covers a file that LoadDirectory already added while
                    ' filling a newly created ancestor.
                    If IO.Path.GetExtension(iPath).ToLower() = ".md" AndAlso FindNodeByPath(parentNode.Nodes, iPath) Is Nothing Then
                        Dim node As New System.Windows.Forms.TreeNode(IO.Path.GetFileName(iPath)) With {
                        .Tag = iPath,
                        .ImageIndex = 1,
                        .SelectedImageIndex = 1
                        }
                        parentNode.Nodes.Add(node)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' パスを削除。
    ''' </summary>
    Private Sub RemoveNode(iPath As String)
        ' Removing a folder node drops its whole subtree; an unknown path is ignored.
        Dim target As TreeNode = FindNodeByPath(targetTree.Nodes, iPath)
        If target IsNot Nothing Then
            target.Remove()
        End If
    End Sub

    ''' <summary>
    ''' Pre-order search with ordinal, case-insensitive Tag comparison; the first match wins and a
    ''' call may visit every node.
    ''' </summary>
    Private Function FindNodeByPath(nodes As TreeNodeCollection, iPath As String) As TreeNode
        For Each node As TreeNode In nodes
            If String.Equals(CType(node.Tag, String), iPath, StringComparison.OrdinalIgnoreCase) Then
                Return node
            End If
            Dim found As TreeNode = FindNodeByPath(node.Nodes, iPath)
            If found IsNot Nothing Then
                Return found
            End If
        Next
        Return Nothing
    End Function

    Private Sub OnFsError(sender As Object, e As ErrorEventArgs)
        ' Every watcher error lands here, but only a missing root leads to any action.
        syncCtx.Post(Sub() HandleRootMissing(), Nothing)
    End Sub

    Private Sub HandleRootMissing()
        If Not Directory.Exists(currentRoot) Then
            ' ← ルートが消えている場合
            Dim fallback As String = GetFallbackRoot(currentRoot)  ' 上位の有効ディレクトリ
            InitTreeViewWithWatcher(targetTree, fallback)
        End If
    End Sub

    ''' <summary>
    ''' Climbs to the nearest existing folder, so a deleted "C:\docs\notes" gives "C:\docs". When
    ''' the drive root itself is missing, GetDirectoryName yields Nothing and the desktop is used.
    ''' </summary>
    Private Function GetFallbackRoot(iPath As String) As String
        Dim dir As String = iPath
        While Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir)
            dir = Path.GetDirectoryName(dir)
        End While
        If String.IsNullOrEmpty(dir) Then
            Return Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        End If
        Return dir
    End Function


    ''' <summary>
    ''' Descends one level at a time, expanding the first node whose Tag equals the target or is its
    ''' folder prefix. The appended separator keeps "C:\doc" from matching "C:\docs\a.md". A node is
    ''' selected only on an exact match.
    ''' </summary>
    Public Sub ExpandToPath(iTreeView As TreeView, iFullPath As String)
        Dim nodes As TreeNodeCollection = iTreeView.Nodes
        Dim targetNode As TreeNode = Nothing

        If Not (File.Exists(iFullPath) OrElse Directory.Exists(iFullPath)) Then Exit Sub

        While nodes IsNot Nothing AndAlso nodes.Count > 0
            Dim matched As Boolean = False
            For Each node As TreeNode In nodes
                Dim nodePath As String = CType(node.Tag, String)
                If String.Equals(iFullPath, nodePath, StringComparison.OrdinalIgnoreCase) OrElse
                   iFullPath.StartsWith(nodePath.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                    targetNode = node
                    node.Expand()
                    nodes = node.Nodes
                    matched = True
                    Exit For
                End If
            Next
            If Not matched Then Exit While
        End While

        ' 最後に選択して表示・フォーカス
        If targetNode IsNot Nothing AndAlso String.Equals(CType(targetNode.Tag, String), iFullPath, StringComparison.OrdinalIgnoreCase) Then
            iTreeView.SelectedNode = targetNode
            targetNode.EnsureVisible()
            iTreeView.Focus()
        End If
    End Sub
End Module
End Namespace
