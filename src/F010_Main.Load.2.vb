' Loads the main Markdown editor window. It waits for the WebView2 engine, restores window, theme
' and font settings, builds the toolbar and menu icons, and sizes the panels from INI values. It
' then initialises the preview helpers and opens a document, taken from the command line, the last
' file recorded in the INI, the seed text or a built-in message. The tree view is rooted at that
' file's folder or at the remembered directory. Last, it loads and watches the shortcut XML, wires
' undo/redo state and takes a snapshot of the current settings. Order matters: menu items copy
' toolbar images and tooltips, so the toolbar blocks must run first.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports Markdig
Imports Markdig.Extensions
Imports Markdig.Syntax
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports BRALATO.Common1

Namespace BRALATO
Partial Public Class F010_Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Being an Async Sub, the Load event returns at the first Await; everything after it runs
    ''' later on the UI thread, so the form can already be visible and receive input while the rest
    ''' of this setup is still in progress.
    ''' </summary>
    Private Async Sub F010_Main_Load(
        sender As Object, e As EventArgs)

        ' Registering the code-pages provider makes legacy encodings available through
        ' Encoding.GetEncoding on .NET Core and later, and it must happen before any file is read
        ' or its encoding is named.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)

        Dim converter As New ImageConverter

        'コマンドライン引数の取得
        Dim args() As String = Environment.GetCommandLineArgs()

        DebugToolStripMenuItem.Visible = False

        ' The CoreWebView2 must exist before the preview helpers are initialised or any Markdown
        ' is rendered further down.
        Await WebView21.EnsureCoreWebView2Async()

        'タイトルをセット
        Me.Text = APP_TITLE '"BRALATO"

        '最小サイズを記録
        Me.MinimumSize = Me.Size

        'アイコンの表示
        Me.Icon = Icon.ExtractAssociatedIcon(Reflection.Assembly.GetEntryAssembly.Location)

        'ドラッグアンドドロップを許可
        Me.AllowDrop = True
        ' With KeyPreview on, the form receives key events before the focused control, so
        ' form-level shortcuts work while the editor has focus.
        Me.KeyPreview = True

        Me.AutoScaleMode = AutoScaleMode.Dpi


        'ウィンドウの状態と位置を復元する
        WinPos.LoadWinPos(CType(Me, Form), False)

        'エディタの設定
        With txtEditor
            .Dock = DockStyle.Fill
            .Multiline = True
            .ScrollBars = ScrollBars.Vertical
            .WordWrap = True
            .HideSelection = False
            .AlternateContextMenu = ContextMenuStrip2
        End With

        '色々な設定
        ApplyTheme(AppThemeUtil.GetAppTheme)
        RestoreEditorFontName(txtEditor)
        RestoreEditorFontSize(txtEditor)


        ' The 16-pixel base size is multiplied by scaleFactor; with a scaleFactor of 2 the toolbar
        ' images become 32×32.
        ToolStrip1.ImageScalingSize = New Size(16 * scaleFactor, 16 * scaleFactor)
        ToolStrip2.ImageScalingSize = New Size(16 * scaleFactor, 16 * scaleFactor)
        ToolStrip3.ImageScalingSize = New Size(16 * scaleFactor, 16 * scaleFactor)

        With TsbClose
            ' The new icon is scaled to the size of the image already on the button, keeping its
            ' aspect ratio, so each button needs an image from the designer for its size.
            .Image = ImageToolkit.ResizeImageWithAspectRatio(iconNewDoc.LargeIcon.ToBitmap, .Image.Size, Drawing2D.InterpolationMode.HighQualityBicubic)
            .ToolTipText = "新規作成"
        End With

        With TsbOpen
            .Image = ImageToolkit.ResizeImageWithAspectRatio(iconDirectory.LargeIcon.ToBitmap, .Image.Size, Drawing2D.InterpolationMode.HighQualityBicubic)
            .ToolTipText = "開く"
        End With

        With TsbSave
            .Image = ImageToolkit.ResizeImageWithAspectRatio(ImageComposer.GetIconFromDll("shell32.dll", 258).ToBitmap,
                           .Image.Size,
                           Drawing2D.InterpolationMode.HighQualityBicubic)
            .ToolTipText = "上書き保存"
        End With

        With TsbSaveAs
            ' Two icons from system DLLs are drawn into one picture, which is then scaled like the
            ' other buttons.
            .Image = ImageToolkit.ResizeImageWithAspectRatio(ImageComposer.ComposeIcons(ImageComposer.GetIconFromDll("shell32.dll", &H102),
                           ImageComposer.GetIconFromDll("comres.dll", &H6)),
                           .Image.Size,
                           Drawing2D.InterpolationMode.HighQualityBicubic)
            .ToolTipText = "名前を付けて保存"
        End With

        With tsbUndo
            .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\imageres.dll", 256).LargeIcon.ToBitmap(),
                           .Image.Size,
                           Drawing2D.InterpolationMode.HighQualityBicubic)
            .ToolTipText = "元に戻す"
            ' Undo and redo start disabled and are switched on later from the editor's
            ' UndoRedoStateChanged handler.
            .Enabled = False
        End With

        With tsbRedo
            .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\imageres.dll", &HFC).LargeIcon.ToBitmap(),
                           .Image.Size,
                           Drawing2D.InterpolationMode.HighQualityBicubic)
            .ToolTipText = "やり直し"
            .Enabled = False
        End With

        With tsbSearch
            .Image = ImageToolkit.ResizeImageWithAspectRatio(iconFind.LargeIcon.ToBitmap(),
                           .Image.Size,
                           Drawing2D.InterpolationMode.HighQualityBicubic)
            .ToolTipText = "検索"
        End With

        With tsbReplace
            .Image = ImageToolkit.ResizeImageWithAspectRatio(iconReplace.LargeIcon.ToBitmap(),
                           .Image.Size,
                           Drawing2D.InterpolationMode.HighQualityBicubic)
            .ToolTipText = "置換"
        End With

        With tsbOpenBrowser
            ' If looking up or extracting the default browser's icon throws, the icon from
            ' ieframe.dll is used instead, so the button always gets an image.
            Dim browserPath As String = BrowserIconFetcher.GetDefaultBrowserPath()
            Try
                .Image = ImageToolkit.ResizeImageWithAspectRatio(
                              BrowserIconFetcher.GetAppIcon(browserPath).ToBitmap(),
                              .Image.Size,
                              Drawing2D.InterpolationMode.HighQualityBicubic)
            Catch ex As Exception
                .Image = ImageToolkit.ResizeImageWithAspectRatio(
                         New ExtractIconEx("%SystemRoot%\System32\ieframe.dll", 24).LargeIcon.ToBitmap(),
                         .Image.Size,
                         Drawing2D.InterpolationMode.HighQualityBicubic)

            End Try

            .ToolTipText = "ブラウザで開く"
        End With

        'メニューバー　ファイル
        FileToolStripMenuItem.Text = "ファイル"
        ' The menu items reuse the toolbar images, so they only show the resized icons because the
        ' toolbar blocks above have already run.
        With CloseToolStripMenuItem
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
            ' Printing is shown in the menu but stays disabled.
            .Enabled = False
        End With
        With OpenBrowserToolStripMenuItem
            .Image = tsbOpenBrowser.Image
            .Text = "ブラウザで開く"
        End With
        QuitToolStripMenuItem.Text = "終了"

        'メニューバー　ヘルプ
        HelpToolStripMenuItem.Text = "ヘルプ"
        With SettingToolStripMenuItem
            .Image = iconSettings.LargeIcon.ToBitmap()
            .Text = "設定"
        End With
        With HelpToolStripMenuItem1
            .Image = iconQuestion.LargeIcon.ToBitmap()
            .Text = "ヘルプ"
        End With
        ' This uses the form icon extracted from the entry assembly earlier in this method.
        AboutToolStripMenuItem.Image = Icon.ToBitmap()

        With tsbShortcutOpen
            .Image = iconOpen.LargeIcon.ToBitmap()
            .ToolTipText = "ショートカットを開く"
            ' Open, edit and delete start disabled, while add is left enabled.
            .Enabled = False
        End With

        With tsbShortcutAdd
            .Image = iconAdd.LargeIcon.ToBitmap()
            .ToolTipText = "ショートカットを追加"
        End With

        With tsbShortcutEdit
            ' Unlike the main toolbar icons, this one is scaled to a fixed 16×16, not multiplied
            ' by scaleFactor.
            .Image = ImageToolkit.ResizeImageWithAspectRatio(
                        iconEdit.LargeIcon.ToBitmap(),
                        New Size(16, 16),
                        Drawing2D.InterpolationMode.HighQualityBicubic)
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
            ' The menu text is copied from the button tooltip so both always show the same
            ' wording.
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
            .Image = ImageToolkit.ResizeImageWithAspectRatio(iconUp.LargeIcon.ToBitmap(), New Size(16, 16), Drawing2D.InterpolationMode.HighQualityBicubic)
            .Text = "ルートを1つ上の階層に移動"

        End With

        ' The panel height is matched to ToolStrip3 after its image size was changed, since larger
        ' images make the strip taller.
        Panel13.Height = ToolStrip3.Height

        'エディタの右クリックメニュー
        With SelectAllToolStripMenuItem
            ' The editor's context-menu icons all use a fixed 16×16 size.
            .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\imageres.dll", 253).LargeIcon.ToBitmap(), New Size(16, 16), Drawing2D.InterpolationMode.HighQualityBicubic)
            .Text = "すべて選択"

        End With
        With CopyToolStripMenuItem
            .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\shell32.dll", &H86).LargeIcon.ToBitmap(), New Size(16, 16), Drawing2D.InterpolationMode.HighQualityBicubic)
            .Text = "コピー"
        End With

        With CutToolStripMenuItem
            .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\shell32.dll", &H103).LargeIcon.ToBitmap(), New Size(16, 16), Drawing2D.InterpolationMode.HighQualityBicubic)
            .Text = "切り取り"
        End With

        With PasteToolStripMenuItem
            .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\shell32.dll", &H104).LargeIcon.ToBitmap(), New Size(16, 16), Drawing2D.InterpolationMode.HighQualityBicubic)
            .Text = "貼り付け"
        End With
        With DeleteToolStripMenuItem
            .Image = ImageToolkit.ResizeImageWithAspectRatio(New ExtractIconEx("%SystemRoot%\System32\shell32.dll", &H83).LargeIcon.ToBitmap(), New Size(16, 16), Drawing2D.InterpolationMode.HighQualityBicubic)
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

        'ツリーのデータイメージリストにフォルダ画像とファイル画像を追加する。
        imageList1.Images.Add("folder", ImageToolkit.ResizeImageHighQuality(iconDirectory.LargeIcon.ToBitmap(),
                                  New Size(16 * scaleFactor, 16 * scaleFactor),
                                  Drawing2D.InterpolationMode.HighQualityBicubic))

        ' The tree's images are stored under the keys "folder" and "file"; the file image is the
        ' application logo resource.
        imageList1.Images.Add("file", ImageToolkit.ResizeImageHighQuality(My.Resources.Logo,
                                  New Size(16 * scaleFactor, 16 * scaleFactor),
                                  Drawing2D.InterpolationMode.HighQualityBicubic))

        imageList1.ImageSize = New Size(16 * scaleFactor, 16 * scaleFactor)
        TreeView1.HideSelection = False

        TreeView1.ImageList = imageList1
        TreeView1.HideSelection = False

        ' DropDownList makes the history box read-only, so setting its Text later only selects an
        ' item that loadHistory has already added.
        CmbHistory.DropDownStyle = ComboBoxStyle.DropDownList


        Panel1.Height = MenuStrip1.Height

        Splitter1.BackColor = Color.Black
        Splitter2.BackColor = Color.Black
        Splitter3.BackColor = Color.Black

        Panel6.Height = ToolStrip1.Height

        'INI 記録された幅を読み込んで、左右のパネルのサイズを設定する。

        leftWidth = IniFileUtil.GetIniData(IniFileUtil.GetIniPath, Me.Name, "Editor.Width", Panel5.Width.ToString())
        ' The stored width is used if present; otherwise the designer width passed as the default
        ' is written back unchanged.
        Panel5.Width = leftWidth

        treeWidth = IniFileUtil.GetIniData(IniFileUtil.GetIniPath, Me.Name, "Tree.Width", Panel11.Width.ToString())
        Panel11.Width = treeWidth

        ' The shortcut panel height is restored the same way, falling back to its current height.
        pnlShortcut.Height = IniFileUtil.GetIniData(IniFileUtil.GetIniPath, Me.Name, "Shortcut.Height", pnlShortcut.Height)

        'ツリーの幅がエディタの幅を超えないようにする。
        If Panel5.Width <= Panel11.Width Then
            ' When the tree would be as wide as or wider than its container, it is cut to 45% of
            ' it; with widths of 400 and 500 the tree becomes 180.
            Panel11.Width = Panel5.Width * 0.45
        End If


        'INI エディタとツリーの表示状態を読み込んで、設定する。
        editorView = CInt(IniFileUtil.GetIniData(IniFileUtil.GetIniPath, Me.Name, "Editor.Visible", 1.ToString))
        ' Only the stored value 1 shows the editor; any other number hides it, and a non-numeric
        ' value makes CInt throw.
        Me.ChangeEditorView(editorView = 1)

        Dim treeVisible As Integer
        treeVisible = CInt(IniFileUtil.GetIniData(IniFileUtil.GetIniPath, Me.Name, "Tree.Visible", 1.ToString))
        ' The tree and left-pane flags are read the same way, with 1 as the default.
        Me.ChangeTreeView(treeVisible = 1)

        Dim leftVisible As Integer
        leftVisible = CInt(IniFileUtil.GetIniData(IniFileUtil.GetIniPath, Me.Name, "Left.Visible", 1.ToString))
        Me.ChangeLeftView(leftVisible = 1)

        'ステータスバーの高さをステータスストリップに合わせる。
        StatusStrip1.Font = Me.Font

        ' The status panel is sized after its font is set, because the font decides the strip
        ' height.
        Panel3.Height = StatusStrip1.Height


        '文字コードの初期値をセットする。
        TslEncoding.Text = TextEncodingUtils.getEncodName(Nothing)

        currentEOL = defaultEOL
        ' The line ending starts at the default and its name is shown in the status bar, prefixed
        ' with "EOL:".
        TslEOL.Text = "EOL:" & TextEncodingUtils.GetNewLineName(currentEOL)

        ' The flag is one bit of the paste-options bitmask.
        txtEditor.ConvertMathDelimiter = editorPasteOptions.HasFlag(MarkdownPasteOptionFlags.ConvertMathDelimiter)

        Dim underlineColor As String = IniFileUtil.GetIniData(IniFileUtil.GetIniPath, "Editor", "Underline.Color", "#FF8080")
        ' The underline is shown only when this INI value is exactly "1"; the colour is an HTML
        ' colour string that ColorTranslator.FromHtml parses.
        Dim isEnabled As String = IniFileUtil.GetIniData(IniFileUtil.GetIniPath, "Editor", "Underline.Enabled", "1")

        With txtEditor
            ' Focus goes to the editor with the caret at the very start and nothing selected.
            .Focus()
            .SelectionStart = 0
            .SelectionLength = 0
            .ShowSelectionUnderline = (isEnabled = "1")
            .SelectionUnderlineColor = System.Drawing.ColorTranslator.FromHtml(underlineColor)

        End With

        ' These initialisers run one after another, and the highlight theme URL is read only after
        ' HighlightJsManager has finished.
        Await InitializeVersionCheckAsync()
        Await WebSourceHelper.InitializeWebSourcesAsync()
        Await HighlightJsManager.InitializeAsync()
        Await MathJaxManager.InitializeAsync()

        'ハイライトのテーマの設定
        highlightJsThemeUrl = GetValidatedHighlightThemeUrl()


        'コマンドライン引数があればそれを開く。
        If args.Length > 1 Then

            Thread.Sleep(100)

            ' The first element of GetCommandLineArgs is the executable path, so Skip(1) passes
            ' only the file arguments, which are handled like files dropped on the form.
            HandleDroppedMdFiles(args.Skip(1).ToArray())

        Else
            ' With no arguments, the last file and directory come from the INI; an empty file path
            ' fails File.Exists below and leads to the fallback branch.
            currentMdFile = IniFileUtil.GetIniData(IniFileUtil.GetIniPath, "MD", "FilePath", "")
            currentMdDirectory = IniFileUtil.GetIniData(IniFileUtil.GetIniPath, "MD", "Directory", Environment.GetFolderPath(Environment.SpecialFolder.Desktop))

        End If

        If File.Exists(currentMdFile) Then
            'テキストファイルが読み込まれる
            Me.readMdFile(currentMdFile)

            '種テキストファイルならマークダウンだから、マークダウンファイルパスを消す。
            If currentMdFile = Common1.getSeedTextPath() Then

                ' The seed text stays in the editor, but with no current file path.
                currentMdFile = ""
            End If

        Else
            '見つからない場合には最後に参照していたディレクトリを表示
            Dim dic As String
            ' The remembered directory is kept so it can be put back after the seed text is read
            ' or the built-in message is shown.
            dic = currentMdDirectory

            If File.Exists(Common1.getSeedTextPath()) Then
                readMdFile(Common1.getSeedTextPath())

            Else
                ' The built-in message is used only when the seed file does not exist either.
                txtEditor.Text = Common1.GetInitialMarkdownMessage

            End If

            currentMdFile = ""
            currentMdDirectory = dic
            StatusStrip1.PerformLayout()




        End If

        ' Trailing backslashes are trimmed on both sides so that "C:\x\" and "C:\x" compare equal;
        ' if the directory is the seed file's folder, the Desktop is used instead.
        If currentMdDirectory.TrimEnd("\"c) = Path.GetDirectoryName(Common1.getSeedTextPath()).TrimEnd("\"c) Then
            currentMdDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop).TrimEnd("\"c)

        End If

        If File.Exists(currentMdFile) Then

            ' The tree is rooted at the open file's folder, and the file's node is expanded only
            ' when loading succeeded and the file is not the seed text.
            If LoadTreeViewEx(Path.GetDirectoryName(currentMdFile)) Then
                'エントリを選択し、その階層をフォーカスする。
                If currentMdFile <> getSeedTextPath() Then
                    TreeViewExpander.ExpandToPath(TreeView1, currentMdFile)

                End If

            End If
        Else
            ' With no file open, the tree shows the remembered directory.
            LoadTreeViewEx(currentMdDirectory)
        End If

        TreeViewScroller.ScrollTreeViewLeft(TreeView1)

        loadHistory()

        ' isChangingText is raised while the combo text is set, so handlers that check it can tell
        ' this assignment from a user selection.
        If File.Exists(currentMdFile) Then
            isChangingText = True
            CmbHistory.Text = currentMdFile
            isChangingText = False
        End If

        ResizeControl()

        ' The scroll timer is created and wired with a 100 ms interval but is not started here.
        scrollTimer = New System.Windows.Forms.Timer() With {.Interval = 100}
        AddHandler scrollTimer.Tick, AddressOf ScrollTimer_Tick

        lvwShortcutView.AllowDrop = True


        '① lvwShortcutView の初期設定を行う（ScaleFactorを渡す）
        ShortcutViewManager.Initialize(lvwShortcutView, scaleFactor)

        '② ショートカット一覧を読み込んで ListView に表示する（既存XMLを復元）
        ' 戻り値は使用しないので、代入を行わずに呼び出す
        Dim xmlPath = getShortcutPath()
        ' 読み込めないXMLはエラー表示して空の一覧で続行する
        Try
            ' If the shortcut XML cannot be read, an error is shown and startup continues.
            ShortcutViewManager.Load(lvwShortcutView, xmlPath)
        Catch ex As Exception
            ShowError("ショートカットの読み込みに失敗しました。", ex)
        End Try

        lvwShortcutView.Dock = DockStyle.Fill
        lvwShortcutView.View = View.Details

        ' The watcher covers only the shortcut XML file; changes and creation go to OnXmlChanged,
        ' deletion to OnXmlDeleted. Without a SynchronizingObject, its events arrive on
        ' thread-pool threads, not the UI thread.
        shortcutWatcher = New FileSystemWatcher()
        shortcutWatcher.Path = Path.GetDirectoryName(xmlPath)
        shortcutWatcher.Filter = Path.GetFileName(xmlPath)
        shortcutWatcher.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.Size Or NotifyFilters.LastWrite
        AddHandler shortcutWatcher.Changed, AddressOf OnXmlChanged
        AddHandler shortcutWatcher.Created, AddressOf OnXmlChanged
        AddHandler shortcutWatcher.Deleted, AddressOf OnXmlDeleted
        shortcutWatcher.EnableRaisingEvents = True

        'リッチエディタボタン
        tsbUndo.Enabled = False
        tsbRedo.Enabled = False

        ' These handlers are attached after the document has been loaded, so selection and undo
        ' changes made while loading do not reach them.
        AddHandler txtEditor.SelectionChanged, AddressOf txtEditor_SelectionChanged
        AddHandler txtEditor.UndoRedoStateChanged, AddressOf OnUndoRedoStateChanged

        ' One initial call brings the undo/redo buttons in line with the editor's current state.
        UpdateUndoRedoButtons()

        ' 今の設定を保存
        Dim app = New AppSettings With {
            .Theme = AppThemeUtil.GetAppTheme(),
            .HighlightTheme = GetValidatedHighlightThemeUrl(),
            .TableStripe = IsTableStripeEnabled
        }

        ' The snapshot is taken after theme, highlight theme and table-stripe state have all been
        ' settled above.
        _currentSettings = app

        ' The INI watcher starts last, after every INI value this method reads has been loaded.
        StartIniWatcher()


    End Sub
End Class
End Namespace
