' Implements the main window's file commands (open, save, save as, close, open in browser, about,
' settings, help), drag-and-drop of Markdown files onto the form, and the shortcut ListView with
' its reordering, file drops, auto-scroll and opening. Most commands share the form fields
' currentMdFile, currentMdDirectory, currentEncoding and currentEOL, and the root node's Tag,
' which holds the folder the tree shows. Opening a file follows one order: readMdFile, addHistory,
' rebuild the tree at the file's folder, expand to the file, then scroll the tree left. Toolbar
' buttons only call PerformClick on the matching menu items, so each command has one
' implementation. Two one-shot timers re-enable the save button and the shortcut list after a
' short delay.
Imports System.IO
Imports Microsoft.Web.WebView2.WinForms
Namespace BRALATO
Partial Public Class F010_Main
    Inherits Form

    ''' <summary>
    ''' Used as the window caption when no file is named and as the caption of message boxes.
    ''' </summary>
    Public Const APP_TITLE As String = "青葉式 Markdown Viewer"

    ''' <summary>
    ''' Picks a start location for the open dialog from the tree selection, the tree root and the
    ''' history combo text, then loads the chosen file.
    ''' </summary>
    Private Sub OpenToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim currentDir As String = currentMdDirectory

        Dim treeFilePath As String = ""
        Dim treeFolderPath As String = ""
        Dim treeRootPath As String = ""

        ' ===== TreeView の状態を取得 =====
        If TreeView1.SelectedNode IsNot Nothing AndAlso TreeView1.SelectedNode.Tag IsNot Nothing Then
            ' Node Tags hold paths, either of a file or of a folder.
            treeFilePath = TreeView1.SelectedNode.Tag.ToString()
        End If
        If TreeView1.Nodes.Count > 0 AndAlso TreeView1.Nodes(0).Tag IsNot Nothing Then
            treeRootPath = TreeView1.Nodes(0).Tag.ToString()
        End If
        ' The selected node's path wins; with no selection the root folder is used, e.g. root Tag
        ' "C:\docs" gives "C:\docs".
        If treeFilePath <> "" Then
            treeFolderPath = treeFilePath
        Else
            treeFolderPath = treeRootPath
        End If

        ' ===== 優先順位で初期ディレクトリ決定 =====
        If treeFolderPath.Length > 0 AndAlso (Not File.Exists(treeFolderPath)) AndAlso (Not Directory.Exists(treeFolderPath)) Then
            treeFolderPath = PathAscender.ResolveValidDirectory(treeFolderPath)
        End If

        ' True only while the path is still exactly the tree's own value, not a resolved
        ' replacement. The history entry is then used if its folder equals that path, so the
        ' dialog can start on that file.
        If treeFolderPath.Length > 0 AndAlso (treeFolderPath = treeFilePath OrElse treeFolderPath = treeRootPath) Then
            ' TreeView に正しく反映されてるときだけ擬似フォルダ比較を許可
            If Path.GetDirectoryName(CmbHistory.Text) = treeFolderPath Then
                currentDir = CmbHistory.Text
            Else
                currentDir = treeFolderPath
            End If
        Else
            ' The tree gave nothing usable: an empty history falls back to the tree path, an
            ' existing history file is used as is, and anything else is resolved with the tree
            ' path passed as the second argument.
            If CmbHistory.Text = "" Then
                currentDir = treeFolderPath
            ElseIf File.Exists(CmbHistory.Text) Then
                currentDir = CmbHistory.Text
            Else
                currentDir = PathAscender.ResolveValidDirectory(CmbHistory.Text, treeFolderPath)
            End If
        End If

        ' ===== シードテキストのフォルダはデスクトップに置き換え =====
        Dim seedTextPath As String = Common1.getSeedTextPath()
        ' A dialog that would start in the seed text's folder starts on the Desktop instead.
        ' Trailing backslashes are trimmed so "C:\app\" and the seed "C:\app\seed.md" both compare
        ' as "C:\app".
        If Not String.IsNullOrWhiteSpace(seedTextPath) AndAlso Not String.IsNullOrWhiteSpace(currentDir) AndAlso currentDir.TrimEnd("\"c) = Path.GetDirectoryName(seedTextPath.TrimEnd("\"c)) Then
            currentDir = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        End If

        ' ===== ダイアログ表示 =====
        Dim initialFile As String = Common1.OpenFileDialogWithFallback(currentDir)

        ' Unless the returned value names an existing file, no state changes.
        If File.Exists(initialFile) Then
            currentMdFile = initialFile
            currentMdDirectory = Path.GetDirectoryName(initialFile)
            ' Here the stored directory keeps a trailing backslash.
            If Not currentMdDirectory.EndsWith("\") Then currentMdDirectory &= "\"

            readMdFile(currentMdFile)
            addHistory(currentMdFile)

            ' The tree is only expanded when LoadTreeViewEx reports a successful load.
            If LoadTreeViewEx(currentMdDirectory) Then
                Call TreeViewExpander.ExpandToPath(Me.TreeView1, currentMdFile)
            End If

            TreeViewScroller.ScrollTreeViewLeft(TreeView1)
            txtEditor.Focus()
        End If
    End Sub

    ''' <summary>
    ''' The save button is disabled here and re-enabled by SaveButtonTimer_Tick after 800 ms, so it
    ''' can't be pressed again within that window.
    ''' </summary>
    Private Sub SaveToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Me.TsbSave.Enabled = False
        Me.SaveButtonTimer.Interval = 800
        Me.SaveButtonTimer.Start() '①

        ' An existing file is rewritten with its own encoding and line endings; with no file name,
        ' or a deleted file, the Save As command runs instead.
        If File.Exists(currentMdFile) Then
            saveMdFile(currentMdFile, currentEncoding, currentEOL)
            addHistory(currentMdFile)
            ToastMsgbox("保存しました。")
        Else
            SaveAsToolStripMenuItem.PerformClick()
        End If
        Me.txtEditor.Select()
    End Sub

    ''' <summary>
    ''' The timer is one-shot: it stops on its first tick.
    ''' </summary>
    Private Sub SaveButtonTimer_Tick(sender As Object, e As EventArgs) Handles SaveButtonTimer.Tick
        Me.SaveButtonTimer.Stop() '②
        Me.TsbSave.Enabled = True
    End Sub

    ''' <summary>
    ''' Saves the editor text under a new name, then makes that file current and reloads the tree at
    ''' its folder.
    ''' </summary>
    Private Sub SaveAsToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim sfd As New SaveFileDialog() With {
            .Filter = "マークダウン (*.md)|*.md",
            .DefaultExt = "md"
        }

        ' The suggested name comes from the editor text via MarkdownUtil.GetSafeFileName, with 無題
        ' as the fallback, plus ".md".
        Dim fileName As String = MarkdownUtil.GetSafeFileName(Me.txtEditor.Text, "無題", 60) & ".md"
        Dim initialDir As String = GetInitialDirectory()
        ' GetInitialFileName prefers the history file's name and then the current file's, so the
        ' name built above is only used when neither exists.
        Dim initialFile As String = GetInitialFileName(fileName, initialDir)

        sfd.InitialDirectory = initialDir
        sfd.FileName = initialFile

        If sfd.ShowDialog() = DialogResult.OK Then
            ' A loaded file keeps its encoding and line endings; a new text gets the defaults read
            ' by LoadIniData.
            Dim iEncode = If(IO.File.Exists(currentMdFile), currentEncoding, defaultEncode)
            Dim iEOL = If(IO.File.Exists(currentMdFile), currentEOL, defaultEOL)
            saveMdFile(sfd.FileName, iEncode, iEOL)
            ToastMsgbox("保存しました。")

            ' State changes only after saveMdFile returns, so an exception thrown while writing
            ' leaves the previous file current.
            currentMdFile = sfd.FileName
            currentMdDirectory = Path.GetDirectoryName(currentMdFile)
            addHistory(currentMdFile)
            ' Saving onto the seed text path shows the plain app title; any other file shows its
            ' name in the caption.
            Me.Text = If(currentMdFile = Common1.getSeedTextPath(), APP_TITLE, Path.GetFileNameWithoutExtension(currentMdFile) & " - 青葉式 Markdown Viewer")

            ' ツリー更新と展開
            If LoadTreeViewEx(currentMdDirectory) Then
                Call TreeViewExpander.ExpandToPath(Me.TreeView1, currentMdFile)
            End If
            TreeViewScroller.ScrollTreeViewLeft(TreeView1)
            Me.txtEditor.Select()
        End If
    End Sub

    ' 初期ディレクトリ取得（TreeView選択 or 履歴 or currentMdDirectory）
    Public Function GetInitialDirectory() As String
        ' Returns the first existing folder among: the resolved selected path, the raw selected
        ' path, the tree root, currentMdDirectory. The Documents folder is the last fallback and
        ' is returned without an existence check.
        Dim selectedNode As TreeNode = Me.TreeView1.SelectedNode
        If selectedNode IsNot Nothing AndAlso selectedNode.Tag IsNot Nothing Then
            Dim candidatePath = PathAscender.ResolveValidDirectory(selectedNode.Tag.ToString())
            If Directory.Exists(candidatePath) Then Return candidatePath
        End If

        ' Reached when the resolved candidate does not exist; the selected path itself is used if
        ' it is a folder.
        If selectedNode IsNot Nothing AndAlso Directory.Exists(selectedNode.Tag.ToString()) Then
            Return selectedNode.Tag.ToString()
        End If

        If Me.TreeView1.Nodes.Count > 0 Then
            Dim rootPath = Me.TreeView1.Nodes(0).Tag.ToString()
            If Directory.Exists(rootPath) Then Return rootPath
        End If

        If Directory.Exists(currentMdDirectory) Then Return currentMdDirectory

        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    End Function

    ''' <summary>
    ''' Returns only a file name, taken from the history entry, then the current file, then
    ''' defaultName.
    ''' </summary>
    Public Function GetInitialFileName(defaultName As String, initialDir As String) As String
        If File.Exists(Me.CmbHistory.Text) Then
            Return Path.GetFileName(Me.CmbHistory.Text)
        ElseIf File.Exists(currentMdFile) Then
            Return Path.GetFileName(currentMdFile)
        Else
            Return defaultName
        End If
    End Function

    ''' <summary>
    ''' クローズ処理
    ''' </summary>
    Private Sub CloseToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Once OK is confirmed, clears the text and returns every piece of file state to its
        ' defaults.
        If AppMessageBox.Show($"テキストをクリアします。{ChrW(10)}※ファイルを開いている場合は閉じます。", APP_TITLE, MessageBoxButtons.OKCancel, MessageBoxIcon.Information) = MsgBoxResult.Ok Then
            ' クローズする前に、選択状態をクリアする
            Dim tn As TreeNode = TreeView1.SelectedNode
            ' When the selected node names a file, ExpandToPath is given that file's folder.
            If Not tn Is Nothing Then
                Dim tp As String = tn.Tag.ToString
                If File.Exists(tp) Then
                    tp = Path.GetDirectoryName(tp)
                    Call TreeViewExpander.ExpandToPath(TreeView1, tp)
                End If
            End If

            ' With an empty name, Save falls through to Save As and Save As uses defaultEncode and
            ' defaultEOL, since File.Exists("") is false.
            currentMdFile = ""
            currentEncoding = defaultEncode
            currentEOL = defaultEOL
            txtEditor.Clear()
            Me.CmbHistory.Text = ""

            tsbUndo.Enabled = False
            tsbRedo.Enabled = False

            ' The preview flags are reset before MdToHtml is called with empty strings.
            isHtmlInitialized = False
            isFirstLoad = True
            MdToHtml("", "")

            Me.Text = APP_TITLE
            txtEditor.Select()
            ' The status bar shows the encoding and line ending just restored.
            TslEncoding.Text = "ENC:" & getEncodName(currentEncoding)
            TslEOL.Text = "EOL:" & GetNewLineName(currentEOL)
            isHtmlInitialized = False
        End If
    End Sub

    ''' <summary>
    ''' Writes the editor text as a full HTML page to the temp folder and opens it through the
    ''' shell; whitespace-only text does nothing.
    ''' </summary>
    Private Sub OpenBrowserToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If txtEditor.Text.Trim.Length = 0 Then
            Return
        End If
        ' The title is the file name without extension, or is derived from the text when no file
        ' is named.
        Dim iTitle As String = If(currentMdFile.Length > 0, Path.GetFileNameWithoutExtension(currentMdFile), MarkdownUtil.GetSafeHtmlTitle(txtEditor.Text, "無題", 60))
        Dim finalHtml As String = BuildFullHtml(txtEditor.Text, iTitle, True)

        ' The .html extension makes the shell open the temp file in the default browser.
        ' The empty .tmp file that GetTempFileName creates is deleted once it has named the page.
        Dim tempName As String = Path.GetTempFileName()
        Dim tempHtmlPath As String = Path.ChangeExtension(tempName, ".html")
        File.Delete(tempName)
        File.WriteAllText(tempHtmlPath, finalHtml, System.Text.Encoding.UTF8)
        ' Only failures of Process.Start are reported in the message box.
        Try
            Dim psi As New ProcessStartInfo(tempHtmlPath) With {
            .UseShellExecute = True
            }
            Process.Start(psi)
        Catch ex As Exception
            AppMessageBox.Show("ブラウザで開けませんでした: " & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Drops onto the main form are switched off while the modal About dialog is open; the Using
    ''' block disposes the dialog afterward.
    ''' </summary>
    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Using f As New F990_About
            f.ShowInTaskbar = False
            f.StartPosition = FormStartPosition.CenterScreen
            With f
                Me.AllowDrop = False
                .ShowDialog(Me)
                Me.AllowDrop = True
            End With
        End Using
    End Sub


    ''' <summary>
    ''' 設定画面の起動
    ''' </summary>
    Private Sub SettingToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Settings are reloaded only when the dialog closes with OK.
        Using f As New F020_Setting
            f.ShowInTaskbar = False
            f.StartPosition = FormStartPosition.CenterScreen
            With f
                Me.AllowDrop = False
                If .ShowDialog(Me) = vbOK Then
                    LoadIniData()
                End If
                Me.AllowDrop = True
            End With
        End Using
    End Sub

    ''' <summary>
    ''' ini設定をロード
    ''' </summary>
    Public Sub LoadIniData()
        ' The selection is captured first and restored after the editor's properties change below.
        Dim selStart As Integer = txtEditor.SelectionStart
        Dim selLength As Integer = txtEditor.SelectionLength

        AppThemeUtil.ReadThemeFromIni()

        ' 更新対象の設定を保持
        Dim updatedSettings As New AppSettings With {
        .Theme = AppThemeUtil.GetAppTheme(),
        .HighlightTheme = GetValidatedHighlightThemeUrl(),
        .TableStripe = IsTableStripeEnabled()
        }

        ' Diff 判定
        Dim changes = _currentSettings.Diff(updatedSettings)

        ' Diff compares against the values stored by the previous call; only the changed parts are
        ' applied.
        Dim requiresTheme = changes.HasFlag(AppSettings.AppSettingsChange.Theme)
        Dim requiresHighlight = changes.HasFlag(AppSettings.AppSettingsChange.HighlightTheme)
        Dim requiresStripe = changes.HasFlag(AppSettings.AppSettingsChange.TableStripe)

        ' HighlightTheme の反映
        If requiresHighlight Then
            ' Assigned before ApplyTheme, so a theme change in the same pass already uses the new
            ' highlight URL.
            highlightJsThemeUrl = updatedSettings.HighlightTheme
        End If

        ' テーマ反映（CSS 含む）
        If requiresTheme Then
            ' A highlight or stripe change with no theme change still needs the HTML rebuilt,
            ' which clearing isHtmlInitialized before UpdateHtml forces.
            ApplyTheme(updatedSettings.Theme)
        ElseIf requiresHighlight OrElse requiresStripe Then
            ' テーマ変更がない場合でも、highlight / stripe は HTML 再生成が必要
            isHtmlInitialized = False
            UpdateHtml()
        End If

        'デフォルトのエンコードをロード
        defaultEncode = GetEncodingFromKey(GetIniData(GetIniPath(), "Markdown", "Encode", "utf8_nobom"))

        'デフォルトの改行コードをロード
        defaultEOL = GetEolFromKey(GetIniData(GetIniPath(), "Markdown", "EOL", "CrLf"))

        ' テキストエディタの貼り付けオプション（取り込み方法）
        editorPasteOptions = CLng(GetIniData(GetIniPath(), "Markdown", "Paste.Options", CLng(1).ToString))
        ' Paste.Options is read as a bit flag value, default 1; the ConvertMathDelimiter bit is
        ' copied to the editor.
        txtEditor.ConvertMathDelimiter = editorPasteOptions.HasFlag(Common1.MarkdownPasteOptionFlags.ConvertMathDelimiter)

        ' Only when the history box is empty does the current encoding follow the new defaults; an
        ' open file keeps its own.
        If CmbHistory.Text = "" Then
            currentEncoding = defaultEncode
            currentEOL = defaultEOL
        End If
        TslEncoding.Text = "ENC:" & getEncodName(currentEncoding)
        TslEOL.Text = "EOL:" & GetNewLineName(currentEOL)

        '選択中下線
        Dim selectionUnderlineColorHtml = GetIniData(GetIniPath(), "Editor", "Underline.Color", "#FF8080")
        ' The underline is on only when the value is exactly "1"; the colour is HTML notation,
        ' default "#FF8080".
        Dim selectionUnderlineEnabled = GetIniData(GetIniPath(), "Editor", "Underline.Enabled", "1")
        With txtEditor
            .ShowSelectionUnderline = (selectionUnderlineEnabled = "1")
            .SelectionUnderlineColor = ColorTranslator.FromHtml(selectionUnderlineColorHtml)
        End With

        ' 選択範囲を復元
        txtEditor.Select(selStart, selLength)

        ' フォント設定の反映
        RestoreEditorFontName(txtEditor)
        ' Font name is applied before size. _currentSettings.ApplyFrom then records these values
        ' so the next Diff compares against them.
        RestoreEditorFontSize(txtEditor)

        ' 状態を保存
        _currentSettings.ApplyFrom(updatedSettings)

    End Sub

    ''' <summary>
    ''' ヘルプ表示
    ''' </summary>
    Private Sub HelpToolStripMenuItem1_Click(sender As Object, e As EventArgs)
        ' A missing readme and a failed launch show different messages.
        Dim helpFile As String = Common1.getReadmePath
        If File.Exists(helpFile) Then
            Try
                Dim psi As New System.Diagnostics.ProcessStartInfo(helpFile) With {.UseShellExecute = True}
                Process.Start(psi)
            Catch ex As Exception
                AppMessageBox.Show("ヘルプファイルのオープンに失敗しました。", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Else
            AppMessageBox.Show("ヘルプファイルがありません。", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Sub

    ''' <summary>
    ''' ツールバーアクション
    ''' </summary>
    Private Sub TsbOpen_Click(sender As Object, e As EventArgs)
        ' Each toolbar button runs its menu item's command through PerformClick.
        OpenToolStripMenuItem.PerformClick()
    End Sub
    Private Sub TsbSave_Click(sender As Object, e As EventArgs)
        SaveToolStripMenuItem.PerformClick()
    End Sub
    Private Sub TsbSaveAs_Click(sender As Object, e As EventArgs)
        SaveAsToolStripMenuItem.PerformClick()
    End Sub
    Private Sub TsbClose_Click(sender As Object, e As EventArgs)
        CloseToolStripMenuItem.PerformClick()
    End Sub
    Private Sub tsbOpenBrowser_Click(sender As Object, e As EventArgs)
        OpenBrowserToolStripMenuItem.PerformClick()
    End Sub
    ''' <summary>
    ''' Moves the tree root up one folder; nothing happens at a drive root or with an empty tree.
    ''' </summary>
    Private Sub tsbMoveUp_Click(sender As Object, e As EventArgs)
        If Not TreeView1.Nodes.Count > 0 Then Exit Sub
        ' E.g. root "C:\docs\notes" reloads the tree at "C:\docs"; a root that no longer exists is
        ' replaced by PathAscender.ResolveValidDirectory's result instead.
        Dim dirPath As String = TreeView1.Nodes(0).Tag
        If Not IsDriveRoot(dirPath) Then
            Cursor.Current = Cursors.WaitCursor
            Dim isLoaded As Boolean = False
            If IO.Directory.Exists(dirPath) Then
                isLoaded = LoadTreeViewEx(System.IO.Path.GetDirectoryName(dirPath))
            Else
                isLoaded = LoadTreeViewEx(PathAscender.ResolveValidDirectory(dirPath))
            End If
            ' After a successful load, the tree is expanded back to the open file.
            If isLoaded Then
                Call TreeViewExpander.ExpandToPath(Me.TreeView1, currentMdFile)
            End If
            Cursor.Current = Cursors.Default
        End If
        ' ★ 最後に左端へスクロール
        TreeViewScroller.ScrollTreeViewLeft(TreeView1)
    End Sub


    ''' <summary>
    ''' ドラッグ＆ドロップ処理(form)
    ''' </summary>
    Private Sub Form1_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        ' Screen coordinates are converted to form coordinates so drops over the shortcut list are
        ' refused here; any other file drop is accepted as Copy.
        Dim clientPoint = Me.PointToClient(New Point(e.X, e.Y))
        If lvwShortcutView.Bounds.Contains(clientPoint) Then
            e.Effect = DragDropEffects.None
        ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub


    Private Sub Form1_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
        ' The dropped items arrive as an array of paths.
        Dim iFiles() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())

        HandleDroppedMdFiles(iFiles)
    End Sub

    Private Sub HandleDroppedMdFiles(iFiles As String())
        ' Keeps only existing files whose extension is ".md" in any case. The first is opened in
        ' this window and each further one in a new process of this exe, e.g. dropping a.md, b.md
        ' and c.txt opens a here, b in a second window, and ignores c.
        Dim mdFiles = iFiles.Where(Function(f) Path.GetExtension(f).ToUpper = ".MD" AndAlso File.Exists(f)).ToList()
        Dim thisExePath As String = Path.GetFullPath(Process.GetCurrentProcess().MainModule.FileName)
        For mdIdx As Integer = 0 To mdFiles.Count - 1
            If mdIdx = 0 Then
                ' ファイルのオープン処理
                currentMdFile = mdFiles(mdIdx)
                currentMdDirectory = Path.GetDirectoryName(currentMdFile)
                If Not currentMdDirectory.EndsWith("\") Then currentMdDirectory &= "\"

                readMdFile(currentMdFile)
                addHistory(currentMdFile)
                ' This path rebuilds the tree through TreeViewExpander.LoadTreeView and expands
                ' without checking a result.
                TreeViewExpander.LoadTreeView(TreeView1, currentMdDirectory)
                Call TreeViewExpander.ExpandToPath(Me.TreeView1, currentMdFile)
                '★ 最後に左端へスクロール
                TreeViewScroller.ScrollTreeViewLeft(TreeView1)
            Else
                ' The path is quoted so a path with spaces reaches the new process as one
                ' argument.
                Dim createFiles = $"""{Path.GetFullPath(mdFiles(mdIdx))}"""
                Dim psi As New ProcessStartInfo(thisExePath, createFiles) With {
                    .UseShellExecute = False
                    }
                Process.Start(psi)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Starts a move drag with the ListViewItem itself as data; lvwShortcutView_DragDrop reads it
    ''' back by type.
    ''' </summary>
    Private Sub lvwShortcutView_ItemDrag(sender As Object, e As ItemDragEventArgs)
        If Control.MouseButtons = MouseButtons.Left Then
            Me.lvwShortcutView.DoDragDrop(e.Item, DragDropEffects.Move)
        End If
    End Sub

    Private Sub ScrollListView(direction As Integer)
        If lvwShortcutView.Items.Count = 0 Then Exit Sub
        Dim currentIndex = lvwShortcutView.TopItem.Index
        ' The new top index is clamped to the list, e.g. 10 items, top 8, direction +5 gives
        ' min(9, 13) = 9.
        Dim newIndex = Math.Max(0, Math.Min(lvwShortcutView.Items.Count - 1, currentIndex + direction))
        lvwShortcutView.TopItem = lvwShortcutView.Items(newIndex)
    End Sub

    ''' <summary>
    ''' Positions the insertion mark under the pointer and starts or stops auto-scroll.
    ''' </summary>
    Private Sub lvwShortcutView_DragOver(sender As Object, e As DragEventArgs)
        Dim point = lvwShortcutView.PointToClient(New Point(e.X, e.Y))
        Dim index = lvwShortcutView.InsertionMark.NearestIndex(point)
        ' マウスがリストビューの外にあるか判定
        If Not lvwShortcutView.ClientRectangle.Contains(point) Then
            lvwShortcutView.InsertionMark.Index = -1 ' InsertionMark を非表示
            scrollTimer.Stop()
            Exit Sub
        End If

        If index <> -1 Then
            Dim targetItem = lvwShortcutView.Items(index)
            Dim mouseY = point.Y
            ' The mark goes after the item when the pointer is below its middle, e.g. top 40,
            ' height 20 gives midY 50, so Y 55 marks "after".
            Dim midY = targetItem.Bounds.Top + (targetItem.Bounds.Height \ 2)
            lvwShortcutView.InsertionMark.AppearsAfterItem = (mouseY > midY)
            lvwShortcutView.InsertionMark.Index = index
        Else
            lvwShortcutView.InsertionMark.Index = -1
        End If

        ' 自動スクロール判定
        Dim scrollThreshold = 20
        ' Within 20 pixels of the top or bottom edge the timer scrolls in that direction;
        ' ScrollTimer_Tick reads scrollDirection.
        If point.Y < scrollThreshold Then
            scrollDirection = -1
            scrollTimer.Start()
        ElseIf point.Y > lvwShortcutView.ClientSize.Height - scrollThreshold Then
            scrollDirection = 1
            scrollTimer.Start()
        Else
            scrollTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Handles two kinds of drop: external files become shortcuts, and a dragged ListViewItem is
    ''' moved to the insertion mark.
    ''' </summary>
    Private Sub lvwShortcutView_DragDrop(sender As Object, e As DragEventArgs)
        scrollTimer.Stop()

        ' 外部ファイルドロップ処理
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files = CType(e.Data.GetData(DataFormats.FileDrop), String())
            For Each filePath In files
                ' A path with no name part, such as a drive root, is used whole as the display
                ' name.
                Dim nameOnly = Path.GetFileNameWithoutExtension(filePath)
                If String.IsNullOrEmpty(nameOnly) Then nameOnly = filePath
                Dim isDir = Directory.Exists(filePath)
                ' Folders are stored with kind "folder" and everything else as "file", the values
                ' ShortcutOpen checks.
                ShortcutViewManager.AddOrUpdate(Me.lvwShortcutView, nameOnly, filePath, If(isDir, "folder", "file"), String.Empty)
            Next
            ShortcutViewManager.Save(lvwShortcutView, Common1.getShortcutPath())
            Exit Sub
        End If


        ' ListView内の並び替え処理
        Dim itemToMove = TryCast(e.Data.GetData(GetType(ListViewItem)), ListViewItem)
        If itemToMove Is Nothing Then Exit Sub

        ' A drop with no mark showing (index -1) leaves the list unchanged.
        Dim originalIndex = lvwShortcutView.InsertionMark.Index
        If originalIndex <> -1 Then
            Dim shouldInsertAfter As Boolean = lvwShortcutView.InsertionMark.AppearsAfterItem
            Dim sourceIndex = itemToMove.Index

            ' InsertionMark は並び替え前の index に基づいているため、補正が必要
            ' （自分自身の上半分・下半分へのドロップでは位置は変わらない）
            If shouldInsertAfter AndAlso originalIndex >= sourceIndex Then
                originalIndex -= 1
            ElseIf Not shouldInsertAfter AndAlso originalIndex > sourceIndex Then
                originalIndex -= 1
            End If

            lvwShortcutView.Items.Remove(itemToMove)

            Dim newIndex As Integer = originalIndex + (If(shouldInsertAfter, 1, 0))
            ' Clamped to 0..Count of the shortened list so Insert always gets a valid index.
            newIndex = Math.Max(0, Math.Min(newIndex, lvwShortcutView.Items.Count))

            lvwShortcutView.Items.Insert(newIndex, itemToMove)
            Me.lvwShortcutView.InsertionMark.Index = -1
            ' Watcher events are off while the list writes its own file, so that save raises none
            ' of the watcher's events.
            shortcutWatcher.EnableRaisingEvents = False
            ShortcutViewManager.Save(lvwShortcutView, Common1.getShortcutPath())
            shortcutWatcher.EnableRaisingEvents = True
        End If
    End Sub

    ''' <summary>
    ''' Scrolls one line per tick in the direction DragOver chose; any other value does nothing.
    ''' </summary>
    Private Sub ScrollTimer_Tick(sender As Object, e As EventArgs)
        If scrollDirection = -1 Then
            ' 上にスクロール
            SendMessage(lvwShortcutView.Handle, &H115, 0, 0) ' WM_VSCROLL, SB_LINEUP
        ElseIf scrollDirection = 1 Then
            ' 下にスクロール
            SendMessage(lvwShortcutView.Handle, &H115, 1, 0) ' WM_VSCROLL, SB_LINEDOWN
        End If
    End Sub

    ''' <summary>
    ''' File drops show as Link and in-list drags as Move, the effect ItemDrag allows.
    ''' </summary>
    Private Sub lvwShortcutView_DragEnter(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Link
        ElseIf e.Data.GetDataPresent(GetType(ListViewItem)) Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub lvwShortcutView_DragLeave(sender As Object, e As EventArgs)
        lvwShortcutView.InsertionMark.Index = -1 ' 挿入マークを消去
        scrollTimer.Stop() ' スクロールタイマーも停止
    End Sub

    ''' <summary>
    ''' The press point is recorded for the left button only and cleared on mouse up.
    ''' </summary>
    Private Sub lvwShortcutView_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            dragStartPoint = New Point(e.X, e.Y)
        End If
    End Sub

    Private Sub lvwShortcutView_MouseMove(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left AndAlso
           dragStartPoint <> Point.Empty AndAlso
           (Math.Abs(e.X - dragStartPoint.X) > SystemInformation.DragSize.Width OrElse
            Math.Abs(e.Y - dragStartPoint.Y) > SystemInformation.DragSize.Height) Then

        End If
    End Sub

    Private Sub lvwShortcutView_MouseUp(sender As Object, e As MouseEventArgs)
        dragStartPoint = Point.Empty
    End Sub

    ''' <summary>
    ''' Bit 2 of KeyState is the right mouse button; pressing it during a drag cancels the drag.
    ''' </summary>
    Private Sub lvwShortcutView_QueryContinueDrag(sender As Object, e As QueryContinueDragEventArgs)
        If (e.KeyState And 2) = 2 Then
            e.Action = DragAction.Cancel
        End If
    End Sub

    ''' <summary>
    ''' Opens only when exactly one item is selected.
    ''' </summary>
    Private Sub lvwShortcutView_MouseDoubleClick(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left AndAlso lvwShortcutView.SelectedItems.Count = 1 Then
            ShortcutOpen()
        End If
    End Sub


    ''' <summary>
    ''' Fires once, ending the busy state started by BeginShortcutViewBusy.
    ''' </summary>
    Private Sub ShortcutViewTimer_Tick(sender As Object, e As EventArgs) Handles ShortcutViewTimer.Tick
        ShortcutViewTimer.Stop()
        EndShortcutViewBusy()
    End Sub

    Private Sub tsbShortcutOpen_Click(sender As Object, e As EventArgs)
        ShortcutOpen()
    End Sub

    Private Sub ShortcutOpen()
        ' With no selected item nothing is opened. Column 1 holds the kind and column 2 holds the
        ' path.
        If lvwShortcutView.SelectedItems.Count = 0 Then Return
        Dim sItem = lvwShortcutView.SelectedItems(0)
        Dim sKind = sItem.SubItems(1).Text.ToLower
        Dim sPath = sItem.SubItems(2).Text
        ' Column text is compared in lower case. A folder shortcut reroots the tree there and
        ' expands toward the current file.
        If sKind = "folder" Then
            If LoadTreeViewEx(sPath) Then
                TreeView1.Select()
                ' Textファイルのパスへ展開
                Call TreeViewExpander.ExpandToPath(Me.TreeView1, currentMdFile)
            End If
        Else
            BeginShortcutViewBusy()
            ' Trailing backslash removed here. The file is read only if the tree loads and the
            ' file still exists.
            currentMdDirectory = Path.GetDirectoryName(sPath).TrimEnd("\"c)
            currentMdFile = sPath

            If LoadTreeViewEx(currentMdDirectory) Then
                Call TreeViewExpander.ExpandToPath(Me.TreeView1, currentMdFile)
                TreeView1.Select()
                If File.Exists(currentMdFile) Then
                    readMdFile(currentMdFile)
                    addHistory(currentMdFile)
                    Me.Text = Path.GetFileNameWithoutExtension(currentMdFile) & " - 青葉式 Markdown Viewer"
                End If
            End If
        End If
        ' ★ 最後に左端へスクロール
        TreeViewScroller.ScrollTreeViewLeft(TreeView1)
    End Sub

    ''' <summary>
    ''' Disables the list and sets the busy flag; ShortcutViewTimer re-enables it after 500 ms
    ''' through EndShortcutViewBusy.
    ''' </summary>
    Private Sub BeginShortcutViewBusy()
        isShortcutViewBusy = True
        lvwShortcutView.Enabled = False
        ShortcutViewTimer.Interval = 500
        ShortcutViewTimer.Start()

    End Sub

    Private Sub EndShortcutViewBusy()
        isShortcutViewBusy = False
        lvwShortcutView.Enabled = True
        ' The cursor is reset here as well.
        Cursor.Current = Cursors.Default
    End Sub


End Class
End Namespace
