' Handles the main form's file menu, tool-strip, form drag-and-drop and shortcut-list events for a
' Markdown editor: opening, saving, saving under a new name, clearing, previewing in a browser,
' reloading settings and managing the shortcut list. The handlers share form state: currentMdFile,
' currentMdDirectory, currentEncoding, currentEOL, the folder tree TreeView1 and the history box
' CmbHistory. Opening a file follows one order in every path: set currentMdFile and
' currentMdDirectory, call readMdFile, call addHistory, reload the tree, expand it to the file,
' then scroll it left. The tool-strip buttons forward to the menu items through PerformClick. The
' shortcut list is saved to the file from Common1.getShortcutPath; most saves switch
' shortcutWatcher's events off around the write.
Imports System.IO
Imports System.ComponentModel


Namespace BRALATO
Partial Public Class F010_Main
    Inherits Form


#Region "[ Menu ]"

    ''' <summary>
    ''' ファイルを開く
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OpenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenToolStripMenuItem.Click
        Dim sDir As String = currentMdDirectory
        Dim dirHint As String = ""
        Dim treeSelectPath As String = ""
        Dim treeRootPath As String = ""

        ' A node's Tag holds a path string, which can be a file or a folder, so the selected node
        ' and the root node each give a candidate starting point.
        If TreeView1.SelectedNode IsNot Nothing AndAlso TreeView1.SelectedNode.Tag IsNot Nothing Then
            treeSelectPath = TreeView1.SelectedNode.Tag.ToString()
        End If
        If TreeView1.Nodes.Count > 0 AndAlso TreeView1.Nodes(0).Tag IsNot Nothing Then
            treeRootPath = TreeView1.Nodes(0).Tag.ToString()
        End If

        ' The selected node takes precedence over the root. If neither has a Tag, the hint stays
        ' empty.
        If treeSelectPath <> "" Then
            dirHint = treeSelectPath
        Else
            dirHint = treeRootPath
        End If
        ' If the hint path no longer exists, it is replaced by an existing directory found through
        ' PathAscender. A hint that is replaced this way no longer equals either tree path, so
        ' control goes to the Else branch below.
        If dirHint.Length > 0 AndAlso Not IO.File.Exists(dirHint) AndAlso Not IO.Directory.Exists(dirHint) Then
            dirHint = PathAscender.ResolveValidDirectory(dirHint, Nothing)
        End If

        ' When the hint is still a real tree path, a history file inside that folder is preferred
        ' so the dialog starts on it. For example, hint C:\docs with history C:\docs\a.md gives
        ' C:\docs\a.md. GetDirectoryName returns no trailing backslash, so a hint that ends in one
        ' never matches here.
        If dirHint.Length > 0 AndAlso (dirHint = treeSelectPath OrElse dirHint = treeRootPath) Then
            If CmbHistory.Text <> "" AndAlso Path.GetDirectoryName(CmbHistory.Text) = dirHint Then
                sDir = CmbHistory.Text
            Else
                sDir = dirHint
            End If
        Else
            ' When the hint was replaced or is empty, the history box decides. If it is empty, the
            ' hint is used. If it holds an existing file, that file is used. Otherwise a valid
            ' parent of that stale path is resolved, with the hint passed as the second argument.
            If CmbHistory.Text = "" Then
                sDir = dirHint
            Else
                If File.Exists(CmbHistory.Text) Then
                    sDir = CmbHistory.Text
                Else
                    'Path の親
                    sDir = PathAscender.ResolveValidDirectory(CmbHistory.Text, dirHint)
                End If
            End If
        End If
        Dim seedPath = Common1.getSeedTextPath()
        ' A starting point equal to the folder that holds the seed text path is replaced by the
        ' Desktop. Both sides are trimmed of trailing backslashes, so C:\app\ and C:\app compare
        ' equal.
        If Not String.IsNullOrWhiteSpace(seedPath) AndAlso
            Not String.IsNullOrWhiteSpace(sDir) AndAlso
            sDir.TrimEnd("\"c) = Path.GetDirectoryName(seedPath.TrimEnd("\"c)) Then
            sDir = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        End If

        Dim selectedFile = Common1.OpenFileDialogWithFallback(sDir)
        ' This covers a cancelled dialog and any path that does not exist, because File.Exists
        ' returns False for Nothing, empty strings and missing files.
        If Not File.Exists(selectedFile) Then
            Exit Sub
        End If

        ' The directory is stored with a trailing backslash here, so C:\docs\a.md gives C:\docs\.
        currentMdFile = selectedFile
        currentMdDirectory = Path.GetDirectoryName(selectedFile)
        If Not currentMdDirectory.EndsWith("\") Then currentMdDirectory &= "\"
        readMdFile(currentMdFile)
        addHistory(currentMdFile)
        ' The tree is expanded only when LoadTreeViewEx reports success. Scrolling left and
        ' focusing the editor happen either way.
        If LoadTreeViewEx(currentMdDirectory) Then
            TreeViewExpander.ExpandToPath(TreeView1, currentMdFile)
        End If
        TreeViewScroller.ScrollTreeViewLeft(TreeView1)
        txtEditor.Focus()
    End Sub

    ''' <summary>
    ''' 保存
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub SaveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveToolStripMenuItem.Click
        ' The save button stays disabled for 800 ms so repeated clicks cannot start overlapping
        ' saves. SaveButtonTimer_Tick turns it back on.
        TsbSave.Enabled = False
        SaveButtonTimer.Interval = 800
        SaveButtonTimer.Start()
        ' An existing file is overwritten using its own encoding and line ending. New text, or
        ' text whose file has since been deleted, goes through Save As instead. PerformClick runs
        ' that handler before this line's method continues.
        If File.Exists(currentMdFile) Then
            saveMdFile(currentMdFile, currentEncoding, currentEOL)
            addHistory(currentMdFile)
            ToastMsgbox("保存しました。")
        Else
            SaveAsToolStripMenuItem.PerformClick()
        End If
        txtEditor.Select()

    End Sub


    Private Sub SaveButtonTimer_Tick(sender As Object, e As EventArgs) Handles SaveButtonTimer.Tick
        ' The timer stops itself on its first tick, so each save produces exactly one re-enable
        ' after the interval.
        SaveButtonTimer.Stop()
        TsbSave.Enabled = True
    End Sub


    ''' <summary>
    ''' 名前を付けて保存
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub SaveAsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveAsToolStripMenuItem.Click

        Dim sfd = New SaveFileDialog()
        sfd.Filter = "マークダウン (*.md)|*.md"
        sfd.DefaultExt = "md"
        ' The suggested name comes from MarkdownUtil.GetSafeFileName, which is given the editor
        ' text, the fallback title "無題" and a limit of 60. GetInitialFileName may override this
        ' name.
        Dim defaultName As String = MarkdownUtil.GetSafeFileName(txtEditor.Text, "無題", 60) & ".md"
        Dim initialDir As String = GetInitialDirectory()
        Dim initialFileName As String = GetInitialFileName(defaultName, initialDir)
        sfd.InitialDirectory = initialDir
        sfd.FileName = initialFileName

        ' Any result other than OK, including Cancel or closing the dialog, leaves the file,
        ' history and tree untouched.
        If sfd.ShowDialog() <> DialogResult.OK Then
            Exit Sub
        End If

        ' Text that came from an existing file keeps that file's encoding and line ending. Unsaved
        ' text uses the defaults that LoadIniData reads from the ini file.
        Dim useEnc As System.Text.Encoding = If(IO.File.Exists(currentMdFile), currentEncoding, defaultEncode)
        Dim useEOL As String = If(IO.File.Exists(currentMdFile), currentEOL, defaultEOL)
        saveMdFile(sfd.FileName, useEnc, useEOL)
        ToastMsgbox("保存しました。")

        ' 保存後にコンテキストを更新
        currentMdFile = sfd.FileName
        currentMdDirectory = Path.GetDirectoryName(currentMdFile)
        addHistory(currentMdFile)
        Me.Text = If(currentMdFile = Common1.getSeedTextPath(), APP_TITLE, System.IO.Path.GetFileNameWithoutExtension(currentMdFile) & " - " & APP_TITLE)
        If LoadTreeViewEx(currentMdDirectory) Then
            TreeViewExpander.ExpandToPath(TreeView1, currentMdFile)
        End If
        TreeViewScroller.ScrollTreeViewLeft(TreeView1)
        txtEditor.Select()

    End Sub

    ''' <summary>
    ''' Finds a starting folder for Save As through a fallback chain. First it tries a valid
    ''' directory resolved from the selected node, then the node's own path if it is a folder, then
    ''' the root node's path, then currentMdDirectory, and last the My Documents folder.
    ''' </summary>
    Public Function GetInitialDirectory() As String
        Dim selectedNode = TreeView1.SelectedNode
        If selectedNode IsNot Nothing AndAlso selectedNode.Tag IsNot Nothing Then
            Dim r = PathAscender.ResolveValidDirectory(selectedNode.Tag.ToString, Nothing)
            If Directory.Exists(r) Then
                Return r
            End If
        End If

        If selectedNode IsNot Nothing AndAlso
           Directory.Exists(selectedNode.Tag.ToString) Then
            Return selectedNode.Tag.ToString
        Else
            If TreeView1.Nodes.Count > 0 Then
                Dim s = TreeView1.Nodes(0).Tag.ToString
                If Directory.Exists(s) Then
                    Return s
                End If
            End If
            If Directory.Exists(currentMdDirectory) Then
                Return currentMdDirectory
            Else
                Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            End If
        End If
    End Function


    Public Function GetInitialFileName(defaultName As String, initialDir As String) As String
        ' The name precedence is: an existing file in the history box, then the current file, then
        ' defaultName. The initialDir argument does not affect the result.
        If File.Exists(CmbHistory.Text) Then
            Return Path.GetFileName(CmbHistory.Text)
        ElseIf File.Exists(currentMdFile) Then
            Return Path.GetFileName(currentMdFile)
        Else
            Return defaultName
        End If
    End Function

#End Region


#Region "[ ContextMenu ]"
    ''' <summary>
    ''' 閉じる
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CloseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CloseToolStripMenuItem.Click
        ' The text is cleared only after the user confirms with OK. Cancel or closing the box
        ' returns with nothing changed.
        If AppMessageBox.Show($"テキストをクリアします。{ControlChars.Lf}※ファイルを開いている場合は閉じます。",
                              APP_TITLE,
                              MessageBoxButtons.OKCancel, MessageBoxIcon.Information) <> DialogResult.OK Then
            Exit Sub
        End If

        ' If the selected node is a file, the tree is expanded to the folder that contains it.
        Dim node = TreeView1.SelectedNode
        If node IsNot Nothing Then
            Dim mddirectory As String = node.Tag.ToString
            If File.Exists(mddirectory) Then
                mddirectory = Path.GetDirectoryName(mddirectory)
                TreeViewExpander.ExpandToPath(TreeView1, mddirectory)
            End If
        End If

        ' Resets the document state to the defaults for new text: no file, default encoding and
        ' line ending, an empty history box and disabled undo and redo. MdToHtml is then called
        ' with empty strings and isFirstLoad is set again.
        currentMdFile = ""
        currentEncoding = defaultEncode
        currentEOL = defaultEOL
        txtEditor.Clear()
        CmbHistory.Text = ""
        tsbUndo.Enabled = False
        tsbRedo.Enabled = False
        isHtmlInitialized = False
        isFirstLoad = True
        MdToHtml("", "")
        Me.Text = APP_TITLE

        txtEditor.Select()

        ' The status bar now shows the default encoding and line ending, because the reset above
        ' replaced the file's values.
        TslEncoding.Text = "ENC:" & TextEncodingUtils.getEncodName(currentEncoding)
        EolStatusLabel.Text = "EOL:" & TextEncodingUtils.GetNewLineName(currentEOL)
        isHtmlInitialized = False
    End Sub

    ''' <summary>
    ''' ブラウザで開く
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OpenBrowserToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenBrowserToolStripMenuItem.Click
        ' Text that is empty or contains only whitespace is not opened in the browser.
        If txtEditor.Text.Trim().Length = 0 Then Exit Sub

        ' The page title is the file name without extension when a file is open. Otherwise
        ' MarkdownUtil.GetSafeHtmlTitle derives it from the text, with "無題" as the fallback and a
        ' limit of 60.
        Dim title As String =
        If(currentMdFile.Length > 0,
           Path.GetFileNameWithoutExtension(currentMdFile),
           MarkdownUtil.GetSafeHtmlTitle(txtEditor.Text, "無題", 60))

        Dim htmlText As String = BuildFullHtml(txtEditor.Text, title, True)

        ' GetTempFileName creates an empty .tmp file, which is deleted once its name has given the
        ' .html page's name, so it is not left behind.
        Dim tempName As String = System.IO.Path.GetTempFileName()
        Dim tempFilePath As String = System.IO.Path.ChangeExtension(tempName, ".html")
        File.Delete(tempName)
        ' Encoding.UTF8 writes a byte-order mark, so the browser reads the page as UTF-8.
        File.WriteAllText(tempFilePath, htmlText, System.Text.Encoding.UTF8)

        Try
            ' UseShellExecute=True hands the .html path to the shell, which opens it with the
            ' associated program. Any exception from the start is shown in a message box instead
            ' of propagating.
            Process.Start(New ProcessStartInfo(tempFilePath) With {.UseShellExecute = True})
        Catch ex As Exception
            AppMessageBox.Show("ブラウザで開けませんでした: " & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' このアプリについて
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        ' The Using block disposes the dialog after ShowDialog returns. AllowDrop is turned back
        ' on only after the dialog closes.
        Using f As New F990_About
            f.ShowInTaskbar = False
            f.StartPosition = FormStartPosition.CenterScreen
            With f
                Me.AllowDrop = False 'Form が閉じられた時にD&Dイベントが発火しないよう回避
                .ShowDialog(Me)
                Me.AllowDrop = True
            End With
        End Using
    End Sub


    ''' <summary>
    ''' 設定
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub SettingToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SettingToolStripMenuItem.Click
        ' The dialog is given the stored SettingsTabIndex. Settings are reread only when the
        ' dialog returns OK.
        Using f As New F020_Setting()
            f.SettingsTabIndex = SettingsTabIndex
            f.ShowInTaskbar = False
            f.StartPosition = FormStartPosition.CenterScreen
            With f
                Me.AllowDrop = False 'Form が閉じられた時にD&Dイベントが発火しないよう回避
                If .ShowDialog(Me) = DialogResult.OK Then
                    LoadIniData()
                End If
                Me.AllowDrop = True
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Rereads every ini-backed setting and applies only what changed. The theme, highlight theme
    ''' and table stripe values are compared with _currentSettings. A theme change applies the whole
    ''' theme; otherwise a highlight or stripe change only forces the preview to rebuild. The
    ''' selection is captured first and restored near the end. _currentSettings takes the new values
    ''' last, so the next call compares against them.
    ''' </summary>
    Public Sub LoadIniData()
        Dim selStart = txtEditor.SelectionStart
        Dim selLength = txtEditor.SelectionLength

        AppThemeUtil.ReadThemeFromIni()
        Dim newSettings = New AppSettings With {
                .Theme = AppThemeUtil.GetAppTheme(),
                .HighlightTheme = GetValidatedHighlightThemeUrl(),
                .TableStripe = IsTableStripeEnabled()
        }

        ' 差分検出
        Dim diff As AppSettings.AppSettingsChange = _currentSettings.Diff(newSettings)
        Dim isThemeChanged As Boolean = diff.HasFlag(AppSettings.AppSettingsChange.Theme)
        Dim isHighlightThemeChanged As Boolean = diff.HasFlag(AppSettings.AppSettingsChange.HighlightTheme)
        Dim isTableStripeChanged As Boolean = diff.HasFlag(AppSettings.AppSettingsChange.TableStripe)

        ' The new highlight URL is stored before ApplyTheme or UpdateHtml runs, so either path
        ' rebuilds the preview with it.
        If isHighlightThemeChanged Then
            highlightJsThemeUrl = newSettings.HighlightTheme
        End If

        ' A theme change takes precedence. The preview is rebuilt directly only when the theme is
        ' unchanged but the highlight theme or table stripe changed.
        If isThemeChanged Then
            ApplyTheme(newSettings.Theme)
        ElseIf isHighlightThemeChanged OrElse isTableStripeChanged Then
            isHtmlInitialized = False
            UpdateHtml()
        End If

        '新規テキスト用エンコード＆改行文字
        defaultEncode = Common1.GetEncodingFromKey(
            IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Markdown", "Encode", "utf8_nobom"))
        defaultEOL = Common1.GetEolFromKey(
            IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Markdown", "EOL", "CrLf"))
        ' The paste options are stored as a number, "1" by default. That number is read as a bit
        ' set of MarkdownPasteOptionFlags, and one of those bits switches the editor's
        ' math-delimiter conversion.
        editorPasteOptions = CType(CLng(IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Markdown", "Paste.Options",
                                   "1")), Common1.MarkdownPasteOptionFlags)
        txtEditor.ConvertMathDelimiter = editorPasteOptions.HasFlag(Common1.MarkdownPasteOptionFlags.ConvertMathDelimiter)

        ' An empty history box means no file is open, so the current encoding and line ending
        ' follow the new defaults. An open file keeps its own values.
        If CmbHistory.Text = "" Then
            currentEncoding = defaultEncode
            currentEOL = defaultEOL
        End If

        '### ステータスバーの表示更新
        TslEncoding.Text = "ENC:" & TextEncodingUtils.getEncodName(currentEncoding)
        EolStatusLabel.Text = "EOL:" & TextEncodingUtils.GetNewLineName(currentEOL)

        '### アンダーラインを引く文字色とUse Underline設定の読み込み 
        Dim underBarColor = IniFileUtil.GetIniData(IniFileUtil.GetIniPath, "Editor", "Underline.Color", "#FF8080")
        Dim useUnderBarColor = IniFileUtil.GetIniData(IniFileUtil.GetIniPath, "Editor", "Underline.Enabled", "1")
        With txtEditor
            ' Underlining is on only for the exact value "1". The color uses HTML notation, with
            ' #FF8080 as the default.
            .ShowSelectionUnderline = useUnderBarColor = "1"
            .SelectionUnderlineColor = Drawing.ColorTranslator.FromHtml(underBarColor)
        End With

        ' Restores the selection captured at the start, after the theme, preview and underline
        ' settings have been applied.
        txtEditor.Select(selStart, selLength)

        'Editor のフォント情報読み込み
        RestoreEditorFontName(txtEditor)
        RestoreEditorFontSize(txtEditor)

        ' _currentSettings を更新
        _currentSettings.ApplyFrom(newSettings)
    End Sub

    ''' <summary>
    ''' ヘルプ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub HelpToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles HelpToolStripMenuItem1.Click
        ' An existing readme is opened through the shell. A missing file and a failed start each
        ' show their own error message.
        Dim rdPath = Common1.getReadmePath()
        If IO.File.Exists(rdPath) Then
            Try
                System.Diagnostics.Process.Start(New ProcessStartInfo(rdPath) With {.UseShellExecute = True})
            Catch ex As Exception
                AppMessageBox.Show("ヘルプファイルのオープンに失敗しました。", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Else
            AppMessageBox.Show("ヘルプファイルがありません。", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub
#End Region


#Region "[ ToolStripButton ]"
    ''' <summary>
    ''' 開く
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TsbOpen_Click(sender As Object, e As EventArgs) Handles TsbOpen.Click
        ' Each tool-strip button forwards to its menu item through PerformClick, so both run the
        ' same handler.
        OpenToolStripMenuItem.PerformClick()
    End Sub

    ''' <summary>
    ''' 保存
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TsbSave_Click(sender As Object, e As EventArgs) Handles TsbSave.Click
        SaveToolStripMenuItem.PerformClick()
    End Sub

    ''' <summary>
    ''' 別名で保存
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TsbSaveAs_Click(sender As Object, e As EventArgs) Handles TsbSaveAs.Click
        SaveAsToolStripMenuItem.PerformClick()
    End Sub


    ''' <summary>
    ''' 閉じる
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TsbClose_Click(sender As Object, e As EventArgs) Handles TsbClose.Click
        CloseToolStripMenuItem.PerformClick()
    End Sub


    ''' <summary>
    ''' ブラウザで開く
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub tsbOpenBrowser_Click(sender As Object, e As EventArgs) Handles tsbOpenBrowser.Click
        OpenBrowserToolStripMenuItem.PerformClick()
    End Sub

    ''' <summary>
    ''' 上位ディレクトリへ
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub tsbMoveUp_Click(sender As Object, e As EventArgs) Handles tsbMoveUp.Click
        ' An empty tree has no root to move up from. A root that is a drive root cannot go higher,
        ' so the tree is only scrolled.
        If TreeView1.Nodes.Count <= 0 Then
            Exit Sub
        End If
        Dim orgPath = CType(TreeView1.Nodes(0).Tag, String)
        If FileSystemUtils.IsDriveRoot(orgPath) = True Then
            TreeViewScroller.ScrollTreeViewLeft(TreeView1)
            Exit Sub
        End If

        Dim result As Boolean
        Cursor.Current = Cursors.WaitCursor
        ' An existing root loads its parent, so C:\docs\notes loads C:\docs. A root that has
        ' vanished loads the nearest valid directory found through PathAscender instead.
        If Directory.Exists(orgPath) Then
            result = LoadTreeViewEx(Path.GetDirectoryName(orgPath))
        Else
            result = LoadTreeViewEx(PathAscender.ResolveValidDirectory(orgPath, Nothing))
        End If
        ' After a successful load, the tree is expanded to the current file, if that file lies
        ' under the new root.
        If result Then
            TreeViewExpander.ExpandToPath(TreeView1, currentMdFile)
        End If

        Cursor.Current = Cursors.Default
        TreeViewScroller.ScrollTreeViewLeft(TreeView1)
    End Sub
#End Region


#Region "逆スクロール防止 [ DragEnter EventHandler ]"
    ''' <summary>
    ''' Only file drops are accepted, as Copy. A drag over the visible shortcut list is refused
    ''' here, so that list handles the drag and the form does not open the files.
    ''' </summary>
    Private Sub Form1_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        ' マウスカーソルの位置を lvwShortcutView のクライアント座標に変換
        Dim mousePos = lvwShortcutView.PointToClient(New Point(e.X, e.Y))

        ' lvwShortcutView の上にある場合は無効にする
        If lvwShortcutView.Visible AndAlso lvwShortcutView.ClientRectangle.Contains(mousePos) Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If

        ' ファイルのドロップを許可
        If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub
#End Region


#Region "[ Form1 DragDrop EventHandler ]"
    Private Sub Form1_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
        Dim fNames() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())

        HandleDroppedMdFiles(fNames)
    End Sub


    Private Sub HandleDroppedMdFiles(iFiles As String())
        ' Keeps only paths with a .md extension, compared in upper case so .Md and .MD also pass,
        ' that exist as files. Dropping a.md, b.txt and c.md keeps a.md and c.md. An empty result
        ' changes nothing.
        Dim validFiles As List(Of String) = (From f In iFiles Where Path.GetExtension(f).ToUpper = ".MD" AndAlso IO.File.Exists(f)).ToList
        Dim selfPath As String = Path.GetFullPath(Application.ExecutablePath)

        ' The first kept file opens in this window. Each further file starts another instance of
        ' this executable, with its full path in quotes as the argument. UseShellExecute=False
        ' runs the executable directly.
        For i As Integer = 0 To validFiles.Count - 1
            If i = 0 Then
                currentMdFile = validFiles(i)
                currentMdDirectory = Path.GetDirectoryName(currentMdFile)
                If Not currentMdDirectory.EndsWith("\") Then currentMdDirectory &= "\"
                readMdFile(currentMdFile)
                addHistory(currentMdFile)
                TreeViewExpander.LoadTreeView(TreeView1, currentMdDirectory)
                TreeViewExpander.ExpandToPath(TreeView1, currentMdFile)
                TreeViewScroller.ScrollTreeViewLeft(TreeView1)
            Else
                Dim pathArg = $"""{Path.GetFullPath(validFiles(i))}"""
                Dim psi As New ProcessStartInfo(selfPath, pathArg) With {.UseShellExecute = False}
                Process.Start(psi)
            End If
        Next
    End Sub

#End Region


#Region "Shortcut Filer [ Drag&Drop ]"
    ''' <summary>
    ''' A left-button drag starts a Move drag carrying the ListViewItem itself.
    ''' lvwShortcutView_DragEnter and DragDrop recognise drags of that type as reordering.
    ''' </summary>
    Private Sub lvwShortcutView_ItemDrag(sender As Object, e As ItemDragEventArgs) Handles lvwShortcutView.ItemDrag
        If Control.MouseButtons = MouseButtons.Left Then
            lvwShortcutView.DoDragDrop(e.Item, DragDropEffects.Move)
        End If
    End Sub


    ''' <summary>
    ''' Moves the top visible item by direction and clamps the index to 0 through Count-1. Top 0
    ''' with direction -1 stays at 0.
    ''' </summary>
    Private Sub ScrollListView(direction As Integer)
        If lvwShortcutView.Items.Count = 0 Then Exit Sub
        Dim top = lvwShortcutView.TopItem.Index
        Dim newTop = Math.Max(0, Math.Min(lvwShortcutView.Items.Count - 1, top + direction))
        lvwShortcutView.TopItem = lvwShortcutView.Items(newTop)
    End Sub

    Private Sub lvwShortcutView_DragOver(sender As Object, e As DragEventArgs) Handles lvwShortcutView.DragOver
        Dim clientPoint = lvwShortcutView.PointToClient(New Point(e.X, e.Y))
        ' NearestIndex returns -1 when no item is near the point, for example below the last item.
        Dim targetIndex = lvwShortcutView.InsertionMark.NearestIndex(clientPoint)

        ' マウスがコントロール外ならインサートマークを非表示にしタイマーも停止
        If Not lvwShortcutView.ClientRectangle.Contains(clientPoint) Then
            lvwShortcutView.InsertionMark.Index = -1
            scrollTimer.Stop()
            Return
        End If

        ' 上下スクロール部分
        If targetIndex <> -1 Then
            Dim item = lvwShortcutView.Items(targetIndex)
            ' The mark goes after the item when the pointer is below its vertical midpoint. For an
            ' item with Top 40 and Height 20, Y=51 gives after and Y=50 gives before.
            lvwShortcutView.InsertionMark.AppearsAfterItem = (clientPoint.Y > item.Bounds.Top + item.Bounds.Height \ 2)
            lvwShortcutView.InsertionMark.Index = targetIndex
        Else
            lvwShortcutView.InsertionMark.Index = -1 ' ← 空白領域に来たら非表示にする
        End If

        ' ドラッグ時、マウスが上端・下端にある場合
        Dim thresholdPx = 20
        ' Within 20 px of the top or bottom edge, the scroll timer runs in that direction.
        ' Anywhere else it stops. ScrollTimer_Tick reads scrollDirection on each tick.
        If clientPoint.Y < thresholdPx Then
            scrollDirection = -1 ' 上へスクロール
            scrollTimer.Start()
        ElseIf clientPoint.Y > lvwShortcutView.ClientSize.Height - thresholdPx Then
            scrollDirection = 1  ' 下へスクロール
            scrollTimer.Start()
        Else
            scrollTimer.Stop()
        End If

    End Sub

    Private Sub lvwShortcutView_DragDrop(sender As Object, e As DragEventArgs) Handles lvwShortcutView.DragDrop
        ' The timer is stopped first so the list does not keep scrolling after the drop.
        scrollTimer.Stop()

        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files = CType(e.Data.GetData(DataFormats.FileDrop), String())
            For Each filePath In files
                ' 追加処理（ディレクトリかファイルかを判定して追加）
                Dim itemName As String = Path.GetFileNameWithoutExtension(filePath)
                ' GetFileNameWithoutExtension returns an empty string for paths such as C:\ or
                ' C:\data\, so those use the whole path as the item name.
                If String.IsNullOrEmpty(itemName) Then itemName = filePath
                Dim isDir As Boolean = Directory.Exists(filePath)
                ShortcutViewManager.AddOrUpdate(lvwShortcutView, itemName, filePath, If(isDir, "folder", "file"), String.Empty)
            Next
            ShortcutViewManager.Save(lvwShortcutView, Common1.getShortcutPath())
        Else
            ' 通常の内部ドラッグ＆ドロップ（順序変更）処理
            Dim dragged = TryCast(e.Data.GetData(GetType(ListViewItem)), ListViewItem)
            If dragged Is Nothing Then Return

            Dim insertIndex = lvwShortcutView.InsertionMark.Index
            Dim afterItem = lvwShortcutView.InsertionMark.AppearsAfterItem

            ' -1 means the drop was over blank space or the mark was cleared. The order is left
            ' unchanged.
            If insertIndex = -1 Then Return

            ' 自身をいったん除外して補正
            Dim fromIndex = dragged.Index
            ' The dragged item is removed before it is inserted, so every slot past its old
            ' position moves up by one. This correction applies that shift in advance. Example:
            ' with A,B,C,D, dragging A to after C gives mark 2, corrected to 1, and 1+1=2 after
            ' removal, so the result is B,C,A,D. Dragging A to before C gives mark 2, corrected to
            ' 1, so the result is B,A,C,D. A drop on the item itself, either half, leaves it in place.
            If afterItem AndAlso insertIndex >= fromIndex Then
                insertIndex -= 1
            ElseIf Not afterItem AndAlso insertIndex > fromIndex Then
                insertIndex -= 1
            End If

            lvwShortcutView.Items.Remove(dragged)
            ' The index is clamped to 0 through Count. Inserting at Count appends the item to the
            ' end.
            insertIndex = Math.Max(0, Math.Min(insertIndex + If(afterItem, 1, 0), lvwShortcutView.Items.Count))
            lvwShortcutView.Items.Insert(insertIndex, dragged)
            lvwShortcutView.InsertionMark.Index = -1
            ' The watcher's events are switched off only while this form writes the shortcut file,
            ' so the write does not raise those events.
            shortcutWatcher.EnableRaisingEvents = False
            ShortcutViewManager.Save(lvwShortcutView, Common1.getShortcutPath)
            shortcutWatcher.EnableRaisingEvents = True
        End If
    End Sub

    Private Sub ScrollTimer_Tick(sender As Object, e As EventArgs)
        Try
            ' Each tick scrolls one line, up or down according to scrollDirection. Any other value
            ' does nothing.
            If scrollDirection = -1 Then
                ' 上にスクロール
                SendMessage(lvwShortcutView.Handle, &H115, 0, 0) ' WM_VSCROLL, SB_LINEUP
            ElseIf scrollDirection = 1 Then
                ' 下にスクロール
                SendMessage(lvwShortcutView.Handle, &H115, 1, 0) ' WM_VSCROLL, SB_LINEDOWN
            End If
        Catch ex As Exception
            ' user32 が無い環境（Mono）ではスクロールしない
        End Try
    End Sub

    Private Sub lvwShortcutView_DragEnter(sender As Object, e As DragEventArgs) Handles lvwShortcutView.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' External files are shown as Link because they are added as shortcuts. Internal items
            ' are shown as Move because they are reordered.
            e.Effect = DragDropEffects.Link
        ElseIf e.Data.GetDataPresent(GetType(ListViewItem)) Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub


    ''' <summary>
    ''' Leaving the list clears the insertion mark and stops edge scrolling, so neither remains
    ''' after the drag exits.
    ''' </summary>
    Private Sub lvwShortcutView_DragLeave(sender As Object, e As EventArgs) Handles lvwShortcutView.DragLeave
        lvwShortcutView.InsertionMark.Index = -1
        scrollTimer.Stop()
    End Sub

    Private Sub lvwShortcutView_MouseDown(sender As Object, e As MouseEventArgs) Handles lvwShortcutView.MouseDown
        ' 左クリック時のみドラッグ開始点を記録
        If e.Button = MouseButtons.Left Then
            ' MouseUp resets dragStartPoint to Point.Empty, and MouseMove checks for that value.
            dragStartPoint = New Point(e.X, e.Y)
        End If
    End Sub


    Private Sub lvwShortcutView_MouseMove(sender As Object, e As MouseEventArgs) Handles lvwShortcutView.MouseMove
        If e.Button = MouseButtons.Left AndAlso dragStartPoint <> Point.Empty Then
            Dim dx = Math.Abs(e.X - dragStartPoint.X)
            Dim dy = Math.Abs(e.Y - dragStartPoint.Y)
            Dim dragThreshold = SystemInformation.DragSize
        End If
    End Sub

    Private Sub lvwShortcutView_MouseUp(sender As Object, e As MouseEventArgs) Handles lvwShortcutView.MouseUp
        ' マウスが離されたらドラッグ開始のフラグ解除
        dragStartPoint = Point.Empty
    End Sub

    Private Sub lvwShortcutView_QueryContinueDrag(sender As Object, e As QueryContinueDragEventArgs) Handles lvwShortcutView.QueryContinueDrag
        ' 右ボタンが押された場合
        If (e.KeyState And 2) = 2 Then
            e.Action = DragAction.Cancel
        End If
    End Sub

    Private Sub lvwShortcutView_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lvwShortcutView.MouseDoubleClick
        If e.Button = MouseButtons.Left Then
            ' Only a single selection opens a shortcut from a double-click, so a multi-selection
            ' opens nothing.
            If lvwShortcutView.SelectedItems.Count = 1 Then   ' シングル選択
                ShortcutOpen()
            End If
        End If
    End Sub

    Private Sub ShortcutViewTimer_Tick(sender As Object, e As EventArgs) Handles ShortcutViewTimer.Tick
        ' The timer stops itself, so the busy state ends once, after the 500 ms set in
        ' BeginShortcutViewBusy.
        ShortcutViewTimer.Stop()
        EndShortcutViewBusy()
    End Sub

    Private Sub tsbShortcutOpen_Click(sender As Object, e As EventArgs) Handles tsbShortcutOpen.Click
        ShortcutOpen()
    End Sub

    Private Sub ShortcutOpen()
        ' With no item selected nothing is opened. Column 1 holds the type, compared in lower
        ' case, and column 2 holds the target path.
        If lvwShortcutView.SelectedItems.Count = 0 Then Return
        Dim item = lvwShortcutView.SelectedItems(0)
        Dim itemType = item.SubItems(1).Text.ToLower()
        Dim itemTarget = item.SubItems(2).Text

        ' A folder shortcut reloads the tree rooted at that folder and expands it toward the
        ' current file.
        If itemType = "folder" Then
            If LoadTreeViewEx(itemTarget) Then
                TreeView1.Select()
                TreeViewExpander.ExpandToPath(TreeView1, currentMdFile)
            End If
        Else
            ' For a file shortcut, the list is disabled until ShortcutViewTimer fires. The
            ' directory is stored without a trailing backslash, so C:\docs\a.md gives C:\docs.
            ' currentMdFile is set even if the file is missing, but the file is read only when it
            ' exists and the tree loaded.
            BeginShortcutViewBusy()
            currentMdDirectory = System.IO.Path.GetDirectoryName(itemTarget).TrimEnd("\"c)
            currentMdFile = itemTarget
            If LoadTreeViewEx(currentMdDirectory) Then
                TreeViewExpander.ExpandToPath(TreeView1, currentMdFile)
                TreeView1.Select()
                If System.IO.File.Exists(currentMdFile) Then
                    readMdFile(currentMdFile)
                    addHistory(currentMdFile)
                    Me.Text = System.IO.Path.GetFileNameWithoutExtension(currentMdFile) & " - " & APP_TITLE
                End If
            End If
        End If
        TreeViewScroller.ScrollTreeViewLeft(TreeView1)
    End Sub

    ''' <summary>
    ''' Sets isShortcutViewBusy, disables the list and starts a 500 ms timer. The timer's tick calls
    ''' EndShortcutViewBusy, which reverses each change.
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
        Cursor.Current = Cursors.Default
    End Sub


    Private Sub tsbShortcutAdd_Click(sender As Object, e As EventArgs) Handles tsbShortcutAdd.Click
        Dim itemTarget = ""
        ' With no file open, or with the seed text open, the selected tree node's path is added.
        ' Otherwise the current file is added if it exists, or else its directory. If none apply,
        ' an empty string is passed to AddFavorite.
        If currentMdFile = "" OrElse currentMdFile = Common1.getSeedTextPath() Then
            itemTarget = GetTreeNodePath(TreeView1.SelectedNode)
        ElseIf System.IO.File.Exists(currentMdFile) Then
            itemTarget = currentMdFile
        ElseIf System.IO.Directory.Exists(currentMdDirectory) Then
            itemTarget = currentMdDirectory
        End If
        AddFavorite(itemTarget)
    End Sub


    Private Sub tsbShortcutEdit_Click(sender As Object, e As EventArgs) Handles tsbShortcutEdit.Click
        If lvwShortcutView.SelectedItems.Count <= 0 Then Exit Sub

        Dim item = lvwShortcutView.SelectedItems(0)
        Dim favorite As New ShortcutItem(item.SubItems(0).Text, item.SubItems(1).Text, item.SubItems(2).Text)
        ' The dialog receives the selected item's name, type and path, with AddFlg=False to mark
        ' an edit. On OK, this handler only auto-sizes the columns and saves the list.
        Using f As New F031_Edit(Me)
            f.ShowInTaskbar = False
            f.itemName = item.SubItems(0).Text
            f.type = item.SubItems(1).Text
            f.path = item.SubItems(2).Text
            f.AddFlg = False
            With f
                If f.ShowDialog(Me) = DialogResult.OK Then
                    With lvwShortcutView
                        If .Items.Count > 0 Then
                            Dim lastColumnIndex As Integer = .Columns.Count - 1
                            For i As Integer = 0 To lastColumnIndex
                                ' A width of -2 makes each ListView column size itself to fit its
                                ' header and contents.
                                .Columns(i).Width = -2
                            Next
                        End If
                    End With
                    shortcutWatcher.EnableRaisingEvents = False
                    ShortcutViewManager.Save(lvwShortcutView, Common1.getShortcutPath())
                    shortcutWatcher.EnableRaisingEvents = True
                End If
            End With
        End Using
        TreeViewScroller.ScrollTreeViewLeft(TreeView1)
    End Sub


    Private Sub tsbShortcutDelete_Click(sender As Object, e As EventArgs) Handles tsbShortcutDelete.Click
        ' 複数選択された ListViewItem を取得
        If AppMessageBox.Show("選択した項目を削除します。", "ショートカットを削除", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) <> DialogResult.OK Then Exit Sub
        ' Runs only after OK. The columns are resized only when items remain, and the list is
        ' saved even if it is now empty.
        ShortcutViewManager.RemoveSelectedItem(lvwShortcutView)
        With lvwShortcutView
            If .Items.Count > 0 Then
                Dim lastColumnIndex As Integer = .Columns.Count - 1
                For i As Integer = 0 To lastColumnIndex
                    .Columns(i).Width = -2
                Next
            End If
        End With
        shortcutWatcher.EnableRaisingEvents = False
        ShortcutViewManager.Save(lvwShortcutView, Common1.getShortcutPath())
        shortcutWatcher.EnableRaisingEvents = True
    End Sub
#End Region

End Class
End Namespace
