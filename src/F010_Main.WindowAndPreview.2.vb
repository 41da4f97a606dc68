' Runs the main form's lifecycle and its Markdown preview. On load it restores the window
' position, panel widths and view visibility from the INI file, fills the shortcut list from the
' XML files in the shortcut folder, starts file watchers, initializes both WebView2 controls, and
' then reopens the last folder and file or just applies the theme. Editor changes restart a
' debounce timer; its tick converts the text through the theme template and writes the index HTML
' file. Closing, under a named mutex, writes the same state back to the INI file and saves the
' shortcuts and seed text. The fields currentMdFile, currentMdDirectory, leftWidth, treeWidth and
' currentTheme link these steps.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Markdig
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Namespace BRALATO
Partial Public Class F010_Main
    Inherits System.Windows.Forms.Form

#Region "**************************************************** properties ****************************************************"

    ''' <summary>
    ''' F020_Settingsの起動時に表示する設定ページ
    ''' ページindexが範囲外の場合は何もしない
    ''' </summary>
    ''' <value>0～3</value>
    ''' <returns>非表示</returns>
    <Browsable(False)>
    <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property SettingsTabIndex As Integer
        Get
            Return Me._settingsTabIndex
        End Get
        Set(ByVal value As Integer)
            ' Values outside 0 to 3 are dropped without error, so the backing field keeps its
            ' previous value; assigning 5 after 2 leaves 2.
            If value >= 0 AndAlso value <= 3 Then
                Me._settingsTabIndex = value
            End If
        End Set
    End Property

    ' 前回起動時に開いていたフォルダを保持するための変数
    ' 前回起動時に開いていたファイルを保持するための変数
    ' 左側表示部の幅を保持するための変数
    ' 中央表示部の幅を保持するための変数
    ' Shortcutパスのファイル変更を監視するインスタンス

#End Region

#Region "**************************************************** テーマ ****************************************************"
    ''' <summary>
    ''' システム設定変更時（WM_SETTINGCHANGE）にシステムテーマを再適用する
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Reacts only while the form follows the system theme, and reloads the INI theme data
        ' before reapplying it.
        If m.Msg = &H1A AndAlso currentTheme = AppThemeUtil.AppTheme.System Then
            AppThemeUtil.ReadThemeFromIni()
            ApplyTheme(AppThemeUtil.AppTheme.System)
        End If
        ' The base call runs for every message, including the handled one, so normal window
        ' processing is never skipped.
        MyBase.WndProc(m)
    End Sub
#End Region

#Region "****************************************************  Form Load  ****************************************************"
    ''' <summary>
    ''' フォームロード時の処理
    ''' </summary>
    Private Async Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' 「onPasteFiles」イベントは、パスが貼り付けられたときに発生する
        ' マークダウンファイルとかが登録されている場合はハンドリングしてほしいので登録する。
        AddHandler pasteAwareTextBoxHelper.onPasteFiles, New EventHandler(AddressOf onPasteFiles)
        ' These handlers are attached here rather than through Handles clauses; undo-state changes
        ' refresh the undo and redo buttons.
        AddHandler Me.txtEditor.SelectionChanged, AddressOf txtEditor_SelectionChanged
        AddHandler Me.txtEditor.Undo.StateChanged, AddressOf OnUndoRedoStateChanged

        ' ツールバー全体を非表示にする
        Me.ToolStrip1.Visible = False

        ' UI周りの初期化
        Dim editorzoom = getEditorZoom()
        ' The zoom is read once and copied into the combo box text, so the editor and the toolbar
        ' show the same value.
        Me.txtEditor.Zoom = editorzoom
        Me.ToolStripComboBoxEditorZoom.Text = editorzoom.ToString()

        ' メニューに一覧を出す
        Common1.showThemes(Me.ThemeToolStripDropDownButton)

        ' ツリービューを左側ビューに持ってく
        Me.SplitContainer2.Panel1.Controls.Remove(Me.TreeView1)
        ' A control has one parent, so it is removed from SplitContainer2 before being added to
        ' Panel11 and docked to fill it.
        Me.Panel11.Controls.Add(Me.TreeView1)
        Me.TreeView1.Dock = DockStyle.Fill

        ' フォームの位置を復元
        Dim thisForm As Form = Me

        ' INIファイルから位置を読み込んで復元
        WinPos.RestoreWinPos(thisForm)

        ' フォームが見えない位置にある場合の対処
        Dim currentScreen As Screen = Screen.FromControl(thisForm)
        ' Clamp example: on a screen spanning 0 to 1920 with a form 800 wide at Left 1500,
        ' Min(1500, 1120) gives 1120 and Max(0, 1120) keeps 1120, so the right edge meets the
        ' screen edge.
        Dim screenBounds As Rectangle = currentScreen.Bounds
        'フォームがスクリーンからはみ出ている場合に位置を調整する
        If thisForm.Left < screenBounds.Left OrElse thisForm.Left > screenBounds.Right - thisForm.Width OrElse thisForm.Top < screenBounds.Top OrElse thisForm.Top > screenBounds.Bottom - thisForm.Height Then
            ' スクリーン内に収まるように調整
            thisForm.Location = New Point(
            Math.Max(screenBounds.Left, Math.Min(thisForm.Left, screenBounds.Right - thisForm.Width)),
            Math.Max(screenBounds.Top, Math.Min(thisForm.Top, screenBounds.Bottom - thisForm.Height))
            )
        End If

        ' 前回表示していたディレクトリのパスを読み込む
        currentMdDirectory = IniFileUtil.GetIniData(IniFileUtil.GetIniPath, "MD", "Directory",,, True)

        ' 前回表示していたファイルのパスを読み込む
        currentMdFile = IniFileUtil.GetIniData(IniFileUtil.GetIniPath, "MD", "FilePath")

        ' A stored width of zero or less falls back to 365 without touching Panel5; a positive
        ' value is used, but the panel gets at least 100, so a stored 60 gives a 100-wide panel
        ' while leftWidth stays 60.
        Me.leftWidth = CInt(IniFileUtil.GetIniData(IniFileUtil.GetIniPath, Me.Name, "Editor.Width",,, True))
        If Me.leftWidth > 0 Then
            Me.Panel5.Width = Math.Max(100, Me.leftWidth)
        Else
            Me.leftWidth = 365
        End If

        ' Unlike the editor width there is no minimum here; only a value of zero or less is
        ' replaced, by 150.
        Me.treeWidth = CInt(IniFileUtil.GetIniData(IniFileUtil.GetIniPath, Me.Name, "Tree.Width",,, True))
        If Me.treeWidth > 0 Then
            Me.Panel11.Width = treeWidth
        Else
            Me.treeWidth = 150
        End If

        ' ショートカットビューの初期化
        Common1.InitShortcutView(lvwShortcutView)

        Common1.InitAudit()

        ' Shortcutパスが存在しない場合は作成する（※一応）
        If Not Directory.Exists(Common1.getShortcutPath) Then
            ' The folder must exist before GetFiles and the FileSystemWatcher constructor below,
            ' which throws for a path that does not exist.
            Directory.CreateDirectory(Common1.getShortcutPath)
        End If

        ' [Shortcut]パスにあるすべての*.xmlを読み込む
        Dim files = Directory.GetFiles(Common1.getShortcutPath, "*.xml")
        ' Files are taken in order of their names without extension before the list view gets its
        ' own sort.
        files = files.OrderBy(Function(f) Path.GetFileNameWithoutExtension(f)).ToArray()
        For Each xmlFile As String In files
            ' Each file is expected to have a Text element under its root; its value becomes the
            ' item's text.
            Dim document = XDocument.Load(xmlFile)

            ' 各要素からデータを取得してコレクションに追加する
            Dim groups = lvwShortcutView.Groups
            Dim groupname = Common1.GetShortcutGroup(lvwShortcutView, document, xmlFile)
            Dim group As ListViewGroup = Nothing
            ' Files that resolve to the same group name share one ListViewGroup; otherwise a new
            ' group is created and registered.
            If groups.ContainsKey(groupname) Then
                group = groups(groupname)
            Else
                group = New ListViewGroup(groupname)
                lvwShortcutView.Groups.Add(group)
            End If
            Common1.AddShortcutItem(lvwShortcutView, group, document.Root.Element("Text").Value)
        Next

        ShortcutViewManager.Sort(lvwShortcutView)
        Common1.UpdateLvwShortcutView(lvwShortcutView)

        ' [Shortcut]パスにFileSystemWatcherを設定
        shortcutWatcher = New FileSystemWatcher(Common1.getShortcutPath, "*.xml")

        ' イベントハンドラを追加（ファイルの変更、作成、削除を監視）
        AddHandler shortcutWatcher.Changed, AddressOf OnXmlChanged
        ' Created and Changed share one handler that rebuilds the whole list, while Deleted clears
        ' it.
        AddHandler shortcutWatcher.Created, AddressOf OnXmlChanged
        AddHandler shortcutWatcher.Deleted, AddressOf OnXmlDeleted

        ' FileSystemWatcherを開始
        shortcutWatcher.EnableRaisingEvents = True

        ' The INI watcher runs alongside the shortcut watcher and is stopped in the closing
        ' handler before the INI file is written.
        InitializeIniWatcher()

        ' タブと使用可能な幅に応じた制御可否を決定する
        ResizeControl()
        ' The closing handler stores these flags as 1 or 0, and CBool turns 1 into True, so each
        ' view comes back as it was left.
        ChangeLeftView(CBool(IniFileUtil.GetIniData(IniFileUtil.GetIniPath, Me.Name, "Left.Visible")))
        ChangeTreeView(CBool(IniFileUtil.GetIniData(IniFileUtil.GetIniPath, Me.Name, "Tree.Visible")))
        ChangeEditorView(CBool(IniFileUtil.GetIniData(IniFileUtil.GetIniPath, Me.Name, "Editor.Visible")))

        ' WebView2の初期化により時間がかかるのでここで実施しておく
        Await WebView2.EnsureCoreWebView2Async(Nothing)
        ' Both controls are awaited before any file is opened, so the code after this runs only
        ' once both cores exist, resuming on the UI thread.
        Await Me.WebView21.EnsureCoreWebView2Async(Nothing)

        ' 最後に保存したものを開くを実施するかチェック
        If CBool(IniFileUtil.GetIniData(IniFileUtil.GetIniPath, Me.Name, "SaveIniDetail",,, True)) Then
            ' 前回開いていたフォルダのパスを復元
            If Not String.IsNullOrEmpty(currentMdDirectory) AndAlso System.IO.Directory.Exists(currentMdDirectory) Then
                ' The file list is filled from the node returned for the saved directory, so the
                ' loop below can find the saved file among its items.
                Dim tn = TreeViewManager.UpdateTreeView(Me.TreeView1, currentMdDirectory)
                TreeViewManager.UpdateFileList(Me.ListView1, tn)
            End If

            ' 前回開いていたmdファイルのパスを復元
            If Not String.IsNullOrEmpty(currentMdFile) AndAlso System.IO.File.Exists(currentMdFile) Then
                ' ファイル一覧を選択状態にする
                Dim clickedItem As ListViewItem = Nothing
                For Each item As ListViewItem In Me.ListView1.Items
                    ' Tag is read late-bound through its filepath member; the match is an exact,
                    ' case-sensitive string comparison, and items with an empty path are skipped.
                    If item.Tag IsNot Nothing AndAlso
                       Not item.Tag.filepath = "" AndAlso
                       item.Tag.filepath = currentMdFile Then

                        clickedItem = item
                        Exit For
                    End If
                Next

                ' When the saved file is not in the list, nothing is selected, but the file is
                ' still opened.
                If Not clickedItem Is Nothing Then
                    clickedItem.Selected = True
                    Me.ListView1.Focus()
                End If

                ' プレビュー画面を表示（編集画面への切り替えはキャンセル）
                ShowViewerMode()
                ' The viewer mode is set first, so opening the file shows the preview instead of
                ' switching to the editor.
                openOrSaveMdFile(currentMdFile)
            Else
                '' md表示エリアをクリアする
                '' htmlのテンプレートを適用
                Dim templateName As String = GetThemeTemplateName()
                ' With no file to show, the theme is derived from the template name and applied,
                ' so the preview still gets the template.
                Me.currentTheme = GetCurrentThemeEnum(templateName)
                ApplyTheme(Me.currentTheme)
            End If

        Else
            '' md表示エリアをクリアする
            '' htmlのテンプレートを適用
            Dim templateName As String = GetThemeTemplateName()
            Me.currentTheme = GetCurrentThemeEnum(templateName)
            ApplyTheme(Me.currentTheme)
        End If

        ' シードテキストがある場合は開く
        Dim seedFile As String = Common1.getSeedTextPath()
        ' This runs after any restore, so when a seed file exists its openOrSaveMdFile call is the
        ' last one made during load.
        If File.Exists(seedFile) Then
            openOrSaveMdFile(seedFile)
        End If

        ' 言語初期化
        I18nText.Init()

        ' 本処理の最後に、更新されたiniを保存するタイマーを作成
        TimerManager.InitSaveDetailTimer()

        ' The value is replaced here with the one from AppThemeUtil, after any enum set from the
        ' template name above.
        currentTheme = AppThemeUtil.GetCurrentTheme()
        FloatingFindBoxManager.Init(Me) '検索ボックス表示中の名前を設定する

    End Sub
#End Region

#Region "HighLightJS関連"

    ''' <summary>
    ''' テンプレート内で指定する highlight.js のテーマ URL を決定します。
    ''' ローカル設定を優先し、存在しない場合は既定テーマに自動で切り替えます。
    ''' </summary>
    ''' <returns>テンプレートに埋め込むテーマ URL。</returns>
    Private Function GetValidatedHighlightThemeUrl() As String
        ' The name defaults to vs.min.css, and GetFileName drops any folder part, so a stored
        ' "sub\dark.css" is looked up as "dark.css" in the theme folder.
        Dim configuredTheme = IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "HTML", "HighLightJsThemeName", "vs.min.css")
        Dim themeFile = System.IO.Path.GetFileName(configuredTheme)
        If String.IsNullOrWhiteSpace(themeFile) Then themeFile = "vs.min.css"

        Dim themeDir = HighlightJsManager.GetHighlightThemeRootPath()
        Dim themePath = System.IO.Path.Combine(themeDir, themeFile)

        ' A theme file missing from the theme folder falls back to vs.min.css.
        If Not System.IO.File.Exists(themePath) Then
            themeFile = "vs.min.css"
            themePath = System.IO.Path.Combine(themeDir, themeFile)
        End If

        ' The corrected name is written back whenever it differs from the stored one, ignoring
        ' case: "sub\dark.css" is stored as "dark.css", but "VS.MIN.CSS" is left as it is.
        If Not String.Equals(configuredTheme, themeFile, System.StringComparison.OrdinalIgnoreCase) Then
            IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "HTML", "HighLightJsThemeName", themeFile)
        End If

        Dim resolvedPath = themePath
        Dim themeExists = System.IO.File.Exists(resolvedPath)

        ' The URL is built from the file name alone, not from the full path.
        Return HighlightJsManager.GetThemeUrl(themeFile)
    End Function

#End Region

#Region "********************************************* Editor part *********************************************"
    Private Sub OnUndoRedoStateChanged(sender As Object, e As EventArgs)
        UpdateUndoRedoButtons()
    End Sub
    Private Sub txtEditor_SelectionChanged(sender As Object, e As EventArgs)
        Dim txt = DirectCast(sender, PasteAwareTextBox)

        ' Only the first open search form is updated: option 3 is enabled only while text is
        ' selected, and is also unchecked when disabled.
        For Each frm As Form In Application.OpenForms
            If TypeOf frm Is F040_Search Then
                Dim f40 As F040_Search = CType(frm, F040_Search)
                f40.chkOption3.Enabled = txt.SelectionLength > 0
                If f40.chkOption3.Enabled Then
                    Exit Sub
                Else
                    f40.chkOption3.Checked = False
                    Exit Sub
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' 指定されたパスのファイルが内容変更されたときに、ショートカットビューを更新する
    ''' </summary>
    Private Sub OnXmlChanged(sender As Object, e As FileSystemEventArgs)

        ' The handler rebuilds the list from the whole shortcut folder, not from the single file
        ' named in the event.
        Dim fullpath = Common1.getShortcutPath()

        ' 失敗した場合は少し待って最大10回まで再試行する
        For count = 1 To 10
            Try
                System.Threading.Thread.Sleep(100)
                Invoke(Sub()
                           Common1.UpdateListView(lvwShortcutView, fullpath)
                       End Sub)
                Exit For
            Catch ex As Exception
            End Try
        Next

    End Sub

    ''' <summary>
    ''' 指定されたパスのファイルが削除されたときに、ショートカットビューをクリアする
    ''' </summary>
    Private Sub OnXmlDeleted(sender As Object, e As FileSystemEventArgs)

        ' Deleting any XML file clears every item, not only the one for that file.
        Invoke(Sub()
                   lvwShortcutView.Items.Clear()
               End Sub)
    End Sub

    Private Sub F010_Main_Move(sender As Object, e As EventArgs) Handles Me.Move
        ' The toast follows the form so it stays placed relative to the window.
        If activeToast IsNot Nothing AndAlso Not activeToast.IsDisposed Then
            ' トーストの位置を更新
            activeToast.UpdatePosition(Me)
        End If
    End Sub

    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ResizeControl()
        If activeToast IsNot Nothing AndAlso Not activeToast.IsDisposed Then
            ' トーストの位置を更新
            activeToast.UpdatePosition(Me)
        End If
    End Sub
    ''' <summary>
    ''' Resets panel widths that have become unusable. Example: with leftWidth 365, a window at most
    ''' 365 wide, or Panel5 no wider than its button plus splitter, resets leftWidth to 365. A tree
    ''' at least as wide as leftWidth shrinks to 45%, so 400 becomes 180, and a collapsed tree gets
    ''' 45% of leftWidth, so 365 gives 164.
    ''' </summary>
    Private Sub ResizeControl()

        ' 通常表示以外（最小化・最大化中）は何もしない
        If WindowState <> FormWindowState.Normal Then Return

        '' タブ非表示の場合にウィンドウサイズを縮めてすぐ元に戻すと
        '' タブが消えたままになる。
        '' 幅が狭くならないときだけ初期化する
        '' タブ非表示の場合 is タブページの幅 <= ボタンの幅 + Splitterの幅
        If Splitter1.Visible AndAlso
           (Me.Width <= Me.leftWidth OrElse
            Me.Panel5.Width <= Me.BtnLeftView.Width + Splitter1.Width) Then
            Me.leftWidth = 365
            If Splitter1.Visible Then
                Me.Panel5.Width = Me.leftWidth
            End If
        End If
        If Splitter2.Visible Then
            If Me.leftWidth <= Me.treeWidth Then
                Me.treeWidth = Me.treeWidth * 0.45
                If Splitter2.Visible Then
                    Me.Panel11.Width = treeWidth
                End If
            Else
                If Me.Panel11.Width <= Me.BtnTreeView.Width + Splitter2.Width Then
                    Me.treeWidth = Me.leftWidth * 0.45
                    If Splitter2.Visible Then
                        Me.Panel11.Width = Me.treeWidth
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "********************************************* Form Closing *********************************************"

    Private Sub QuitToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' フォームを閉じる前に実行される処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Form1_Closing(sender As Object, e As CancelEventArgs) Handles Me.FormClosing

        ' The shortcut path is read before the mutex is taken, and the shortcut list is saved to
        ' it later inside the locked section.
        Dim shortcutPath = Common1.getShortcutPath()

        Dim mutexName As String = "Global\MyAppIniMutex"
        ' The Global\ prefix makes the mutex visible across sessions, so instances sharing the INI
        ' file write it one at a time; both watchers are stopped first, so the writes below do not
        ' raise their events.
        Dim iniMutex As New Mutex(False, mutexName)
        shortcutWatcher.EnableRaisingEvents = False
        StopIniWatcher()

        Dim owned As Boolean = False
        Try
            ' Waits up to five seconds; on timeout nothing is saved, and the form still closes
            ' because Cancel is never set.
            owned = iniMutex.WaitOne(5000)
            If owned Then
                ' 排他制御対象の処理

                ' 表示中のmdファイルをiniに記録する（存在しない場合は削除する）
                If IO.File.Exists(currentMdFile) Then
                    ' The seed file is never recorded as the last file; it is reopened at load
                    ' through its own path instead.
                    If currentMdFile = Common1.getSeedTextPath Then
                        IniFileUtil.DelIniKey(IniFileUtil.GetIniPath(), "MD", "FilePath")
                    Else
                        IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "MD", "FilePath", Me.currentMdFile)
                    End If
                Else
                    IniFileUtil.DelIniKey(IniFileUtil.GetIniPath(), "MD", "FilePath")
                End If

                ' 表示中のファイルのあるディレクトリをiniに記録する（存在しない場合は遡って記録する）
                If IO.Directory.Exists(currentMdDirectory) AndAlso IO.File.Exists(currentMdFile) Then
                    IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "MD", "Directory", Me.currentMdDirectory)
                Else
                    Dim selectedNode = Me.TreeView1.SelectedNode
                    If selectedNode IsNot Nothing Then
                        Dim nodeTag = selectedNode.Tag
                        nodeTag = PathAscender.ResolveValidDirectory(nodeTag, Nothing)
                        IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "MD", "Directory", nodeTag)
                    End If
                End If

                ShortcutViewManager.Save(lvwShortcutView, shortcutPath)
                ' A button showing "<<<" is stored as 1, and load reads it back as visible.
                IniFileUtil.SetIniData(
                    IniFileUtil.GetIniPath(),
                    Me.Name,
                    "Left.Visible",
                    If(Me.BtnLeftView.Text = "<<<", 1, 0)
                )
                IniFileUtil.SetIniData(
                    IniFileUtil.GetIniPath(),
                    Me.Name,
                    "Tree.Visible",
                    If(Me.BtnTreeView.Text = "<<<", 1, 0)
                )
                IniFileUtil.SetIniData(
                    IniFileUtil.GetIniPath(),
                    Me.Name,
                    "Editor.Visible",
                    If(Me.BtnEditorView.Text = "<<<", 1, 0)
                )

                ' 各ビューを表示に戻す
                ChangeLeftView(True)
                ChangeEditorView(True)
                ChangeTreeView(True)

                ' フォームを通常表示に戻してから位置を保存する
                Me.WindowState = FormWindowState.Normal

                WinPos.SaveWinPos(Me)
                ' If the tree is as wide as the editor area, the saved tree width becomes 45% of
                ' Panel11, so a 400-wide panel saves 180.
                If Me.leftWidth <= Me.treeWidth Then
                    Me.treeWidth = Me.Panel11.Width * 0.45
                End If
                IniFileUtil.SetIniData(IniFileUtil.GetIniPath, Me.Name, "Editor.Width", leftWidth.ToString)
                IniFileUtil.SetIniData(IniFileUtil.GetIniPath, Me.Name, "Tree.Width", treeWidth.ToString)
                IniFileUtil.SetIniData(IniFileUtil.GetIniPath, Me.Name, "Shortcut.Height", Me.pnlShortcut.Height.ToString)

                ' シードとして変更前のデータをファイル保存
                If Me.txtEditor.Text.Trim.Length > 0 Then
                    saveMdFile(Common1.getSeedTextPath(), Nothing, Nothing)
                Else
                    File.Delete(Common1.getSeedTextPath())
                End If
            End If
        Finally
            ' After a timeout the mutex is not owned and is not released.
            If owned Then iniMutex.ReleaseMutex()
        End Try

    End Sub

#End Region

#Region "**************************************************** マークダウン関連 ****************************************************"

    ''' <summary>
    ''' タイピング中は都度更新したくないので、更新タイミングをtimerを使用して遅延させる
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub txtEditor_TextChanged(sender As Object, e As EventArgs)
        ' Stop then Start restarts the full interval, so the HTML is rebuilt only after typing
        ' pauses.
        UpdateTimer.Stop()
        UpdateTimer.Start()
    End Sub
    Private Sub UpdateTimer_Tick(sender As Object, e As EventArgs) Handles UpdateTimer.Tick
        ' Stopping first makes each tick run once per pause in typing.
        UpdateTimer.Stop()
        UpdateHtml()

        UpdateUndoRedoButtons()
    End Sub

    ''' <summary>
    ''' txtEditorはマークダウン文字列を読み込む領域なので、
    ''' それに対して、「HTMLに変換」処理を実施する
    ''' </summary>
    Private Sub UpdateHtml()

        '編集中の文字列からＨtmlを生成する
        ' iTitleに指定する文字列(title)をファイルパスから取得する
        Dim iTitle As String = ""
        ' The title is the file name without extension, so "C:\docs\notes.md" gives "notes"; with
        ' no current file the title stays empty.
        If Me.currentMdFile.Length > 0 Then iTitle = System.IO.Path.GetFileNameWithoutExtension(Me.currentMdFile)

        ' マークダウンテキストをHTMLに変換し、
        ' ブラウザのビューに表示する
        MdToHtml(Me.txtEditor.Text, iTitle)

        ' An empty editor disables the browser and print commands, since there is no content for
        ' them.
        If Me.txtEditor.Text = "" Then
            Me.tsbOpenBrowser.Enabled = False
            Me.OpenBrowserToolStripMenuItem.Enabled = False
            Me.PrintToolStripMenuItem.Enabled = False
        Else
            Me.tsbOpenBrowser.Enabled = True
            Me.OpenBrowserToolStripMenuItem.Enabled = True
            Me.PrintToolStripMenuItem.Enabled = True

        End If

    End Sub

    ''' <summary>
    ''' マークダウンテキストをHTMLに変換し、
    ''' ブラウザのビューに表示する
    ''' </summary>
    ''' <param name="iMarkdownText">マークダウンテキスト</param>
    ''' <param name="iTitle">マークダウンをHTMLに変換した後に設定される属性<title>の値</param>
    ''' <remarks></remarks>
    Private Async Sub MdToHtml(iMarkdownText As String, Optional iTitle As String = "")

        ' HTMLテンプレートを読み込む
        Dim textTemplate = ""

        ' Exits without writing when either the template name or the template text is empty, so
        ' the last written HTML file is kept.
        Dim templateName As String = GetThemeTemplateName()
        If String.IsNullOrEmpty(templateName) Then Exit Sub
        textTemplate = ReadHtmlTemplate(templateName)

        If textTemplate.Length = 0 Then Exit Sub

        ' テンプレートに編集中のテキストをはめ込む
        Dim result = ApplyTemplate(textTemplate, iMarkdownText, iTitle)

        ' ファイル保存
        File.WriteAllText(Common1.getIndexHtmlPath(), result, encordingUTF8)

    End Sub

    ''' <summary>
    ''' WebView2のナビゲーション開始イベントハンドラー。
    ''' 外部URLのナビゲーションをキャンセルし、システムブラウザーで開く。
    ''' </summary>
    Private Sub WebView21_NavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
        ' An empty URI, about:, data: and the local host prefix used for rewritten image paths all
        ' load inside the WebView. Other URLs are cancelled only when OpenExternalUrl opened them,
        ' so schemes it rejects, such as file:, still navigate inside.
        Dim navigationUrl = e.Uri
        If String.IsNullOrWhiteSpace(navigationUrl) Then
            Return
        End If

        If navigationUrl.StartsWith("about:", StringComparison.OrdinalIgnoreCase) OrElse
           navigationUrl.StartsWith("data:", StringComparison.OrdinalIgnoreCase) OrElse
           navigationUrl.StartsWith("https://local.mdview/", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        If OpenExternalUrl(navigationUrl) Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' WebView2の新規ウィンドウ要求イベントハンドラー。
    ''' <c>target="_blank"</c> などの外部リンクをWebView内に開かず、システムブラウザーで開く。
    ''' </summary>
    Private Sub WebView21_NewWindowRequested(sender As Object, e As CoreWebView2NewWindowRequestedEventArgs)
        ' Handled is set only after a successful launch; otherwise the WebView keeps its default
        ' new-window handling.
        If OpenExternalUrl(e.Uri) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' 指定された外部URLをシステムブラウザーで開く。
    ''' </summary>
    ''' <param name="url">開くURL文字列。</param>
    ''' <returns>外部ブラウザーで開けた場合は<c>True</c>、開けなかった場合は<c>False</c>。</returns>
    Private Function OpenExternalUrl(url As String) As Boolean
        Dim targetUri As Uri = Nothing
        ' Relative or malformed strings cannot become absolute URIs and return False, leaving the
        ' navigation alone.
        If Not Uri.TryCreate(url, UriKind.Absolute, targetUri) Then
            Return False
        End If

        ' Only http and https are passed to the shell; every other scheme returns False.
        Select Case targetUri.Scheme.ToLowerInvariant()
            Case Uri.UriSchemeHttp, Uri.UriSchemeHttps
                Try
                    Process.Start(New ProcessStartInfo(targetUri.AbsoluteUri) With {
                        .UseShellExecute = True
                    })
                    Return True
                Catch ex As Exception
                    ' On a launch failure an error is shown and False is returned, so the caller
                    ' does not cancel the navigation.
                    ShowError("リンクを開けませんでした。", ex)
                    Return False
                End Try
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' MarkdigでMarkdownテキストをHTMLに変換し、テーマテンプレート表示用の本文を組み立てる。
    ''' コードブロックのスタイル、動画/音声プレーヤー、画像参照はWebView用にローカルURLへ補正する。
    ''' </summary>
    ''' <param name="markdownText">変換対象のMarkdownテキスト。</param>
    ''' <param name="isForBrowser">ブラウザーで設定するときは<c>True</c>とする</param>
    ''' <returns>テーマテンプレートに埋め込む本文HTML。</returns>
    Private Function BuildBodyHtml(markdownText As String, Optional isForBrowser As Boolean = False) As String
        ' Singleline lets the code group span newlines, and the lazy match stops at the first
        ' closing tag. Example: attributes ' class="language-csharp"' give the token "csharp" for
        ' the header label, and the original pre and code tags are kept inside the new wrapper
        ' with its copy button.
        Dim bodyHtml = Markdown.ToHtml(markdownText, _pipeline)
        Dim codeBlockPattern As String = "<pre><code(?<attributes>[^>]*)>(?<code>.*?)</code></pre>"
        bodyHtml = Regex.Replace(
            bodyHtml,
            codeBlockPattern,
            Function(m As Match)
                Dim attributes As String = m.Groups("attributes").Value
                Dim codeContent As String = m.Groups("code").Value

                ' クラス名から言語名を取得し、表示用の言語名に変換する
                Dim languageDisplay As String = "Code" ' デフォルトの表示
                ' Without a language- class the header shows "Code".
                Dim languageMatch As Match = Regex.Match(attributes, "\blanguage-([a-zA-Z0-9_+#.-]+)", RegexOptions.IgnoreCase)
                If languageMatch.Success Then
                    Dim languageToken = languageMatch.Groups(1).Value
                    languageDisplay = GetCodeLanguageDisplayName(languageToken)
                End If

                Dim codeBlockBuilder As New StringBuilder()
                codeBlockBuilder.AppendLine("<div class=""code-block"">")
                codeBlockBuilder.AppendLine("  <div class=""code-header"">")
                codeBlockBuilder.AppendLine(String.Format("    <span class=""code-language"">{0}</span>", languageDisplay))
                codeBlockBuilder.AppendLine("    <button type=""button"" class=""copy-button"" title=""コードをコピー"" aria-label=""コードをコピー"">📋 Copy</button>")
                codeBlockBuilder.AppendLine("  </div>")
                codeBlockBuilder.AppendLine(String.Format("  <pre><code{0}>{1}</code></pre>", attributes, codeContent))
                codeBlockBuilder.AppendLine("</div>")
                Return codeBlockBuilder.ToString()
            End Function,
            RegexOptions.IgnoreCase Or RegexOptions.Singleline
        )

        '以下のパターンを許容する。
        '![動画](mp4.movie)
        '![動画](mp4.movie "動画の説明文")
        '![動画](mp4.movie)![動画](mp4.movie "動画の説明文")   ※bodyHtmlを置換するパターンも考慮

        ' Markdig処理において使用する動画の拡張子形式を定義
        ' ここでは、mp4・webm・ogv・movを定義
        Dim movieFileTyepes As String = "mp4|webm|ogv|mov"

        ' Markdig処理において生成されるただのimgタグをvideoタグに置換する正規表現パターン
        Dim movieTagPattern As String = "<img\s+[^>]*src=""([^""]+\.(?:" & movieFileTyepes & "))""[^>]*>"
        ' The src must end in one of the extensions right before its closing quote, so "a.mp4"
        ' matches but "a.mp4?x=1" does not; alt and title are dropped, and '<img src="a.mp4"
        ' alt="x">' becomes '<video controls src="a.mp4"></video>'.
        bodyHtml = Regex.Replace(bodyHtml,
            movieTagPattern,
            $"<video controls src=""$1""></video>",
            RegexOptions.IgnoreCase
        )

        ' Markdig処理において使用する音声の拡張子形式を定義
        Const audioFileTypes As String = "mp3|wav|ogg|m4a|aac|flac"

        ' マークダウンテキストから音声ファイルの記法を探し、対応するHTMLに変換する際の正規表現パターン
        Dim audioTagPattern As String = $"<img\s+[^>]*src=""([^""]+\.(?:{audioFileTypes}))""[^>]*>"
        ' Audio images become audio tags the same way, each wrapped in an audio-player div.
        bodyHtml = Regex.Replace(bodyHtml,
            audioTagPattern,
            $"<div class=""audio-player""><audio controls src=""$1""></audio></div>",
            RegexOptions.IgnoreCase
        )

        ' src="画像.png" をローカルWebサーバーのアドレスに置換する
        Dim localWebServerAddress = "https://local.mdview/"
        Dim imageTagPattern = "src=""((?:\.{1,2}/)?[^""/]+?\.(?:png|jpg|jpeg|gif|webp|svg|avif|apng|bmp|ico))"""
        bodyHtml = Regex.Replace(bodyHtml,
                                 imageTagPattern,
                                 $"src=""{localWebServerAddress}$1""",
                                 RegexOptions.IgnoreCase
        )

        Return bodyHtml
    End Function

    Private Sub FlashTaskbar()
        Dim hook As New FLASHWINFO
        ' cbSize must hold the marshalled structure size for FlashWindowEx; uCount asks for five
        ' flashes, and dwTimeout 0 uses the default cursor blink rate.
        hook.cbSize = Marshal.SizeOf(hook)
        hook.hwnd = Me.Handle
        hook.dwFlags = &HF
        hook.uCount = 5
        hook.dwTimeout = 0
        FlashWindowEx(hook)
    End Sub

#End Region

End Class
End Namespace
