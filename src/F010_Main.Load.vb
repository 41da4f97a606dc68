' Sets up the main editor window when the form loads, in a fixed order. It registers code-page
' encodings, waits for the WebView2 core, and restores the window position, theme and editor font.
' It gives toolbar buttons and menu items scaled system icons and Japanese captions, and the menu
' items reuse the toolbar bitmaps. Panel sizes and visibility come back from the INI file, and
' then the version check, web sources, highlight.js and MathJax are initialized one after another.
' It then picks the Markdown file and folder from command-line arguments or saved history, and
' loads the tree, history, shortcut list with its watcher, undo/redo wiring and a settings
' snapshot.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text

Namespace BRALATO
Partial Public Class F010_Main
    Inherits System.Windows.Forms.Form

    ' フォーム読み込みイベントハンドラ
    ' 処理概要：
    '   1) WebView2 環境の初期化
    '   2) TreeView の設定（ImageList 等）
    '   3) 直近の履歴をロード（前回開いていた Markdown ファイルと TreeView のパス）
    Private Async Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 0.2.11 Console用
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)

        ' コマンドライン引数（このインスタンスへのファイル起動）
        Dim cmdLine As String() = System.Environment.GetCommandLineArgs()

        DebugToolStripMenuItem.Visible = False

        ' Nothing below runs until the WebView2 core exists; because the handler is Async Sub, the
        ' window keeps pumping messages while it waits.
        Await WebView21.EnsureCoreWebView2Async(Nothing, Nothing)

        Me.Text = APP_TITLE
        ' MinimumSize is taken from the size the form has before LoadWinPos, and WinForms raises
        ' any restored size that is smaller up to that minimum.
        Me.MinimumSize = Me.Size
        ' The window icon is the icon associated with the running executable, and the About menu
        ' item later reuses it.
        Me.Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Me.AllowDrop = True
        Me.KeyPreview = True
        Me.AutoScaleMode = AutoScaleMode.Dpi
        WinPos.LoadWinPos(Me, False)

        With txtEditor
            .Dock = DockStyle.Fill
            .Multiline = True
            .ScrollBars = ScrollBars.Vertical
            .WordWrap = True
            .HideSelection = False
            .AlternateContextMenu = ContextMenuStrip2
        End With

        Me.ApplyTheme(AppThemeUtil.GetAppTheme())
        ' テキストエディタのフォントを設定から復元
        Me.RestoreEditorFontName(txtEditor)
        Me.RestoreEditorFontSize(txtEditor)
        ' 表示スケールに応じてアイコンサイズ変更
        ToolStrip1.ImageScalingSize = New Size(16 * scaleFactor, 16 * scaleFactor)
        ' The three strips share one scale; for example, a scaleFactor of 2 gives 32×32 button
        ' images instead of 16×16.
        ToolStrip2.ImageScalingSize = New Size(16 * scaleFactor, 16 * scaleFactor)
        ToolStrip3.ImageScalingSize = New Size(16 * scaleFactor, 16 * scaleFactor)

        ' ツールバー
        With TsbClose
            ' Each new icon is fitted, keeping its aspect ratio, into the size of the image the
            ' button already carries, so every button must have a designer image when this runs.
            .Image = ImageToolkit.ResizeImageWithAspectRatio(iconNewDoc.LargeIcon.ToBitmap(), .Image.Size, InterpolationMode.HighQualityBicubic)
            .ToolTipText = "新規作成"
        End With
        With TsbOpen
            .Image = ImageToolkit.ResizeImageWithAspectRatio(iconDirectory.LargeIcon.ToBitmap(), .Image.Size, InterpolationMode.HighQualityBicubic)
            .ToolTipText = "開く"
        End With
        With TsbSave
            .Image = ImageToolkit.ResizeImageWithAspectRatio(ImageComposer.GetIconFromDll("shell32.dll", 258).ToBitmap(), .Image.Size, InterpolationMode.HighQualityBicubic)
            .ToolTipText = "上書き保存"
        End With
        With TsbSaveAs
            .Image = ImageToolkit.ResizeImageWithAspectRatio(ImageComposer.ComposeIcons(ImageComposer.GetIconFromDll("shell32.dll", 258), ImageComposer.GetIconFromDll("comres.dll", 6)), .Image.Size, InterpolationMode.HighQualityBicubic)
            .ToolTipText = "名前を付けて保存"
        End With
        With tsbUndo
            .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\imageres.dll", 256).LargeIcon.ToBitmap(), .Image.Size, InterpolationMode.HighQualityBicubic)
            .ToolTipText = "元に戻す"
            ' Undo and redo start disabled, and the UndoRedoStateChanged wiring near the end of
            ' the handler decides their real state.
            .Enabled = False
        End With
        With tsbRedo
            .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\imageres.dll", 252).LargeIcon.ToBitmap(), .Image.Size, InterpolationMode.HighQualityBicubic)
            .ToolTipText = "やり直し"
            .Enabled = False
        End With
        With tsbSearch
            .Image = ImageToolkit.ResizeImageWithAspectRatio(iconFind.LargeIcon.ToBitmap(), .Image.Size, InterpolationMode.HighQualityBicubic)
            .ToolTipText = "検索"
        End With
        With tsbReplace
            .Image = ImageToolkit.ResizeImageWithAspectRatio(iconReplace.LargeIcon.ToBitmap(), .Image.Size, InterpolationMode.HighQualityBicubic)
            .ToolTipText = "置換"
        End With
        With tsbOpenBrowser
            Dim browserPath As String = BrowserIconFetcher.GetDefaultBrowserPath()
            Try
                ' The icon comes from the default browser's executable; if fetching or converting
                ' it throws, the button falls back to an icon from ieframe.dll.
                .Image = ImageToolkit.ResizeImageWithAspectRatio(BrowserIconFetcher.GetAppIcon(browserPath).ToBitmap(), .Image.Size, InterpolationMode.HighQualityBicubic)
            Catch ex As Exception
                .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\ieframe.dll", 24).LargeIcon.ToBitmap(), .Image.Size, InterpolationMode.HighQualityBicubic)
            End Try
            .ToolTipText = "ブラウザで開く"
        End With

        ' メニュー
        FileToolStripMenuItem.Text = "ファイル"
        With CloseToolStripMenuItem
            ' Menu items reuse the bitmaps just built for the toolbar, so this block must stay
            ' after the toolbar block.
            .Image = TsbClose.Image
            .Text = "新規作成"
        End With
        With OpenToolStripMenuItem
            .Image = TsbOpen.Image
            .Text = "開く"
        End With
        With SaveToolStripMenuItem
            .Image = TsbSave.Image
            .Text = "上書き保存"
        End With
        With SaveAsToolStripMenuItem
            .Image = TsbSaveAs.Image
            .Text = "名前を付けて保存"
        End With
        With PrintToolStripMenuItem
            .Image = iconPrinter.LargeIcon.ToBitmap()
            .Text = "印刷"
            ' Printing starts disabled, and nothing in this handler enables it.
            .Enabled = False
        End With
        With OpenBrowserToolStripMenuItem
            .Image = tsbOpenBrowser.Image
            .Text = "ブラウザで開く"
        End With
        QuitToolStripMenuItem.Text = "終了"
        HelpToolStripMenuItem.Text = "ヘルプ"
        With SettingToolStripMenuItem
            .Image = iconSettings.LargeIcon.ToBitmap()
            .Text = "設定"
        End With
        With HelpToolStripMenuItem1
            .Image = iconQuestion.LargeIcon.ToBitmap()
            .Text = "ヘルプ"
        End With
        AboutToolStripMenuItem.Image = Me.Icon.ToBitmap()

        With tsbShortcutOpen
            .Image = iconOpen.LargeIcon.ToBitmap()
            .ToolTipText = "ショートカットを開く"
            .Enabled = False
        End With
        With tsbShortcutAdd
            .Image = iconAdd.LargeIcon.ToBitmap()
            .ToolTipText = "ショートカットを追加"
        End With
        With tsbShortcutEdit
            ' Edit and move-up icons are forced to a fixed 16×16, whatever the display scale,
            ' unlike the toolbar buttons above.
            .Image = ImageToolkit.ResizeImageWithAspectRatio(iconEdit.LargeIcon.ToBitmap(), New Size(16, 16), InterpolationMode.HighQualityBicubic)
            .ToolTipText = "ショートカットを編集"
            .Enabled = False
        End With
        With tsbShortcutDelete
            .Image = iconDelete.LargeIcon.ToBitmap()
            .ToolTipText = "ショートカットを削除"
            .Enabled = False
        End With
        With ShortcutOpenToolStripMenuItem
            .Image = tsbShortcutOpen.Image
            ' Shortcut menu items copy both image and caption from their toolbar buttons, so the
            ' caption is defined in one place.
            .Text = tsbShortcutOpen.ToolTipText
        End With
        With ShortcutAddToolStripMenuItem
            .Image = tsbShortcutAdd.Image
            .Text = tsbShortcutAdd.ToolTipText
        End With
        With ShortcutEditToolStripMenuItem
            .Image = tsbShortcutEdit.Image
            .Text = tsbShortcutEdit.ToolTipText
        End With
        With ShortcutDeleteToolStripMenuItem
            .Image = tsbShortcutDelete.Image
            .Text = tsbShortcutDelete.ToolTipText
        End With
        With tsbMoveUp
            .Image = ImageToolkit.ResizeImageWithAspectRatio(iconUp.LargeIcon.ToBitmap(), New Size(16, 16), InterpolationMode.HighQualityBicubic)
            .Text = "ルートを1つ上の階層に移動"
        End With
        ' Container panels are sized to the strip or menu they hold, and the same is done for the
        ' menu, main toolbar and status bar below.
        Panel13.Height = ToolStrip3.Height

        With SelectAllToolStripMenuItem
            .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\imageres.dll", 253).LargeIcon.ToBitmap(), New Size(16, 16), InterpolationMode.HighQualityBicubic)
            .Text = "すべて選択"
        End With
        With CopyToolStripMenuItem
            .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 134).LargeIcon.ToBitmap(), New Size(16, 16), InterpolationMode.HighQualityBicubic)
            .Text = "コピー"
        End With
        With CutToolStripMenuItem
            .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 259).LargeIcon.ToBitmap(), New Size(16, 16), InterpolationMode.HighQualityBicubic)
            .Text = "切り取り"
        End With
        With PasteToolStripMenuItem
            .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 260).LargeIcon.ToBitmap(), New Size(16, 16), InterpolationMode.HighQualityBicubic)
            .Text = "貼り付け"
        End With
        With DeleteToolStripMenuItem
            .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 131).LargeIcon.ToBitmap(), New Size(16, 16), InterpolationMode.HighQualityBicubic)
            .Text = "削除"
        End With
        With UndoToolStripMenuItem
            .Image = tsbUndo.Image
            .Text = "元に戻す"
        End With
        With RedoToolStripMenuItem
            .Image = tsbRedo.Image
            .Text = "やり直し"
        End With
        With AddFavoriteToolStripMenuItem
            .Image = iconAdd.LargeIcon.ToBitmap()
            .Text = "お気に入りに登録"
        End With
        With DeleteFileToolStripMenuItem
            .Image = iconRecycleBin.LargeIcon.ToBitmap()
            .Text = "ファイルを削除"
        End With
        With DeleteFolderToolStripMenuItem
            .Image = iconRecycleBin.LargeIcon.ToBitmap()
            .Text = "フォルダを削除"
        End With

        ' TreeView の設定
        imageList1.Images.Add("folder", ImageToolkit.ResizeImageHighQuality(iconDirectory.LargeIcon.ToBitmap(), New Size(16 * scaleFactor, 16 * scaleFactor), InterpolationMode.HighQualityBicubic))
        ' Both tree images are stored under the keys "folder" and "file" at the scaled size, and
        ' ImageSize is set to the same value.
        imageList1.Images.Add("file", ImageToolkit.ResizeImageHighQuality(My.Resources.Logo, New Size(16 * scaleFactor, 16 * scaleFactor), InterpolationMode.HighQualityBicubic))
        imageList1.ImageSize = New Size(16 * scaleFactor, 16 * scaleFactor)
        TreeView1.HideSelection = False
        TreeView1.ImageList = imageList1

        CmbHistory.DropDownStyle = ComboBoxStyle.DropDownList
        Panel1.Height = MenuStrip1.Height
        Splitter1.BackColor = Color.Black
        Splitter2.BackColor = Color.Black
        Splitter3.BackColor = Color.Black
        Panel6.Height = ToolStrip1.Height

        ' レイアウトを INI ファイルから復元
        leftWidth = CInt(IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), Me.Name, "Editor.Width", Panel5.Width.ToString()))
        Panel5.Width = leftWidth
        ' Each saved size falls back to the control's current value when the key is missing; text
        ' that is not a number makes CInt throw.
        treeWidth = CInt(IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), Me.Name, "Tree.Width", Panel11.Width.ToString()))
        Panel11.Width = treeWidth
        pnlShortcut.Height = CInt(IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), Me.Name, "Shortcut.Height", CStr(pnlShortcut.Height)))
        If Panel5.Width <= Panel11.Width Then
            ' When the tree panel is as wide as the left panel or wider, it is cut to 45% of it;
            ' for example, 600 and 700 give a tree width of 270.
            Panel11.Width = CInt(Panel5.Width * 0.45)
        End If

        ' Each visibility flag defaults to "1" and counts as visible only when it equals 1; any
        ' other integer hides the part.
        editorView = CInt(IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), Me.Name, "Editor.Visible", "1"))
        ChangeEditorView(editorView = 1)
        Dim treeVisible As Integer = CInt(IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), Me.Name, "Tree.Visible", "1"))
        ChangeTreeView(treeVisible = 1)
        Dim leftVisible As Integer = CInt(IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), Me.Name, "Left.Visible", "1"))
        ChangeLeftView(leftVisible = 1)

        StatusStrip1.Font = Me.Font
        Panel3.Height = StatusStrip1.Height
        TslEncoding.Text = TextEncodingUtils.getEncodName(Nothing)
        currentEOL = defaultEOL
        ' The end-of-line mode is reset to the default on every start, and the status bar shows
        ' its name.
        EolStatusLabel.Text = "EOL:" & TextEncodingUtils.GetNewLineName(currentEOL)

        ' Math delimiter conversion on paste follows the ConvertMathDelimiter bit of the saved
        ' paste options.
        txtEditor.ConvertMathDelimiter = editorPasteOptions.HasFlag(Common1.MarkdownPasteOptionFlags.ConvertMathDelimiter)

        Dim underlineColor As String = IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Editor", "Underline.Color", "#FF8080")
        Dim underlineEnabled As String = IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Editor", "Underline.Enabled", "1")
        With txtEditor
            .Focus()
            .SelectionStart = 0
            .SelectionLength = 0
            ' Underlining is shown only when the saved value is exactly "1"; the color is an HTML
            ' color string that defaults to #FF8080.
            .ShowSelectionUnderline = underlineEnabled = "1"
            .SelectionUnderlineColor = ColorTranslator.FromHtml(underlineColor)
        End With

        ' 非同期処理
        Await InitializeVersionCheckAsync()
        ' These initializers are awaited one by one, so each finishes before the next starts, and
        ' the highlight theme URL is read only after HighlightJsManager is ready.
        Await WebSourceHelper.InitializeWebSourcesAsync()
        Await HighlightJsManager.InitializeAsync()
        Await MathJaxManager.InitializeAsync(Nothing)

        highlightJsThemeUrl = GetValidatedHighlightThemeUrl()

        ' 履歴をロード
        If cmdLine.Length > 1 Then
            ' The first command-line element is the executable path, so only the remaining
            ' arguments are handed over as files, after a 100 ms pause on the UI thread; in this
            ' branch the saved file and folder are not read.
            System.Threading.Thread.Sleep(100)
            HandleDroppedMdFiles(cmdLine.Skip(1).ToArray())
        Else
            currentMdFile = IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "MD", "FilePath", "")
            currentMdDirectory = IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "MD", "Directory", System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop))
        End If

        If File.Exists(currentMdFile) Then
            readMdFile(currentMdFile)
            ' The seed file can be displayed, but its path is cleared so it is not kept as the
            ' current file.
            If currentMdFile = Common1.getSeedTextPath() Then
                currentMdFile = ""
            End If
        Else
            ' The folder is saved and put back around the fallback, so showing the seed file or
            ' the initial message leaves the folder to browse unchanged.
            Dim savedDirectory As String = currentMdDirectory
            If File.Exists(Common1.getSeedTextPath()) Then
                readMdFile(Common1.getSeedTextPath())
            Else
                txtEditor.Text = Common1.GetInitialMarkdownMessage()
            End If
            currentMdFile = ""
            currentMdDirectory = savedDirectory
            StatusStrip1.PerformLayout()
        End If

        ' Trailing backslashes are trimmed on both sides, so "C:\x\" and "C:\x" match; browsing
        ' the seed file's own folder is replaced by the Desktop.
        If currentMdDirectory.TrimEnd("\"c) = Path.GetDirectoryName(Common1.getSeedTextPath()).TrimEnd("\"c) Then
            currentMdDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop).TrimEnd("\"c)
        End If

        If File.Exists(currentMdFile) Then
            ' The tree is rooted at the current file's folder, and it expands to the file only
            ' when loading reports success and the file is not the seed file.
            If CBool(LoadTreeViewEx(Path.GetDirectoryName(currentMdFile))) AndAlso currentMdFile <> Common1.getSeedTextPath() Then
                TreeViewExpander.ExpandToPath(TreeView1, currentMdFile)
            End If
        Else
            LoadTreeViewEx(currentMdDirectory)
        End If
        TreeViewScroller.ScrollTreeViewLeft(TreeView1)

        loadHistory()
        If File.Exists(currentMdFile) Then
            ' isChangingText is raised only around this assignment, so this programmatic change
            ' can be told apart from a user choice in the history box.
            isChangingText = True
            CmbHistory.Text = currentMdFile
            isChangingText = False
        End If

        ' ResizeControl runs after all panel sizes and visibility above have been restored.
        ResizeControl()

        ' The scroll timer is created with a 100 ms interval but is not started here.
        scrollTimer = New System.Windows.Forms.Timer() With {.Interval = 100}
        AddHandler scrollTimer.Tick, AddressOf ScrollTimer_Tick

        ' ショートカット一覧
        lvwShortcutView.AllowDrop = True
        ' The list view is initialized with the display scale before the saved shortcuts are
        ' loaded into it.
        ShortcutViewManager.Initialize(lvwShortcutView, scaleFactor)
        Dim shortcutPath As String = Common1.getShortcutPath()
        ' An unreadable shortcut file is reported, and the start goes on with an empty list.
        Try
            ShortcutViewManager.Load(lvwShortcutView, shortcutPath)
        Catch ex As Exception
            ShowError("ショートカットの読み込みに失敗しました。", ex)
        End Try
        With lvwShortcutView
            .Dock = DockStyle.Fill
            .View = View.Details
        End With

        shortcutWatcher = New FileSystemWatcher()
        ' The watcher covers only the shortcut file, so its folder must exist or setting Path
        ' throws; changes and creation share one handler, and deletion has its own.
        shortcutWatcher.Path = Path.GetDirectoryName(shortcutPath)
        shortcutWatcher.Filter = Path.GetFileName(shortcutPath)
        shortcutWatcher.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.Size Or NotifyFilters.LastWrite
        AddHandler shortcutWatcher.Changed, AddressOf OnXmlChanged
        AddHandler shortcutWatcher.Created, AddressOf OnXmlChanged
        AddHandler shortcutWatcher.Deleted, AddressOf OnXmlDeleted
        ' No SynchronizingObject is set, so the watcher's handlers run on thread-pool threads, not
        ' on the UI thread.
        shortcutWatcher.EnableRaisingEvents = True

        tsbUndo.Enabled = False
        tsbRedo.Enabled = False
        AddHandler txtEditor.SelectionChanged, AddressOf txtEditor_SelectionChanged
        AddHandler txtEditor.UndoRedoStateChanged, AddressOf OnUndoRedoStateChanged
        ' The buttons are disabled again and then refreshed from the editor's state only after the
        ' change handler is attached, so later state changes are not missed.
        UpdateUndoRedoButtons()

        ' The settings snapshot reads the theme and highlight URL again rather than reusing the
        ' values from above.
        _currentSettings = New AppSettings With {
            .Theme = AppThemeUtil.GetAppTheme(),
            .HighlightTheme = GetValidatedHighlightThemeUrl(),
            .TableStripe = IsTableStripeEnabled()
        }
        ' The INI watcher is started last, after every INI read in this handler.
        StartIniWatcher()
    End Sub

End Class
End Namespace
