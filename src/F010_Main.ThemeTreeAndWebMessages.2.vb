' Implements the main form's find-and-replace-all, editor font zoom and its persisted size and
' name, toast messages, light and dark theming, and a watcher that reloads the INI file when it
' changes on disk. It also handles messages posted from the WebView2 page, such as copy, context
' menu, image copy and menu-close requests. A FileSystemWatcher event restarts a one-shot 300 ms
' timer, and the timer's Elapsed handler calls ReloadIniOnUIThread, which runs LoadIniData on the
' form's thread. ApplyTheme sets colors and renderers, then re-themes the whole control tree and
' rebuilds the HTML preview if one already exists.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Text.Json

Namespace BRALATO
Partial Public Class F010_Main
    Inherits System.Windows.Forms.Form

    Public Const APP_TITLE As String = "山本式 Markdown Viewer"

    ''' <summary>
    ''' 全置換
    ''' </summary>
    Public Sub TextReplaceAll()

        ' SearchOptions is a bit set: 1 makes the search case-sensitive, 2 treats the search word
        ' as a regular expression, and 4 limits the search to the current selection. An empty
        ' search word makes the method do nothing and show no message.
        Dim search As String = SearchWord
        Dim replace As String = ReplaceWord
        Dim tb As PasteAwareTextBox = txtEditor

        Dim src As String = tb.Text
        Dim originalSelectionStart As Integer = tb.SelectionStart
        Dim originalSelectionLength As Integer = tb.SelectionLength

        If Not String.IsNullOrEmpty(search) Then
            ' 検索範囲のテキストを抽出
            Dim searchStartIndex As Integer = 0
            ' Despite its name, searchEndIndex holds a length. It is passed as Substring's length
            ' and added to the start when the text is rebuilt. For a selection starting at 5 with
            ' length 10, the range is src.Substring(5, 10), and the tail is src.Substring(15).
            Dim searchEndIndex As Integer = src.Length
            Dim targetRange As String

            ' 選択範囲内検索の場合
            Dim isInSelection As Boolean = (SearchOptions And 4) <> 0 AndAlso originalSelectionLength > 0
            ' The selection-only mode applies only when bit 4 is set and something is selected.
            ' With bit 4 set and no selection, the whole text is searched.
            If isInSelection Then
                searchStartIndex = originalSelectionStart
                searchEndIndex = originalSelectionLength
            End If

            ' 対象範囲のテキストを作成
            targetRange = src.Substring(searchStartIndex, searchEndIndex)

            Dim replaceCount As Integer = 0

            If (SearchOptions And 2) <> 0 Then
                ' 正規表現検索・置換
                Dim pattern As String = search
                Dim options As RegexOptions = RegexOptions.None

                ' 大文字小文字を区別しないフラグ
                If (SearchOptions And 1) = 0 Then
                    options = RegexOptions.IgnoreCase
                End If

                Try
                    Dim regex = New Regex(pattern, options)
                    ' Matches are counted before Replace so the count reflects the original range.
                    ' If the pattern is invalid, the Regex constructor throws ArgumentException
                    ' before any text or undo state is touched.
                    replaceCount = regex.Matches(targetRange).Count
                    targetRange = regex.Replace(targetRange, replace)
                Catch ex As ArgumentException
                    AppMessageBox.Show("正規表現が不正です。" & Convert.ToChar(10) & ex.Message, APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.None)
                    Return
                End Try
            Else
                ' 通常検索・置換
                Dim comparison As StringComparison = StringComparison.CurrentCulture

                ' 大文字小文字を区別しないフラグ
                If (SearchOptions And 1) = 0 Then
                    ' The plain mode compares with the current culture and ignores case unless bit
                    ' 1 is set.
                    comparison = StringComparison.CurrentCultureIgnoreCase
                End If

                ' シンプルな置換処理
                Dim index As Integer = 0
                Dim sb As New System.Text.StringBuilder()

                ' Matches do not overlap, because scanning resumes after the end of each match.
                ' For example, "aaa" with search "aa" gives one replacement at 0, and the leftover
                ' "a" is copied as is. A match that ends exactly at the end of the range ends the
                ' loop with nothing left to append.
                While index < targetRange.Length
                    Dim foundIndex As Integer = targetRange.IndexOf(search, index, comparison)
                    If foundIndex = -1 Then
                        sb.Append(targetRange.Substring(index))
                        Exit While
                    End If

                    sb.Append(targetRange.Substring(index, foundIndex - index))
                    sb.Append(replace)
                    index = foundIndex + search.Length
                    replaceCount += 1
                End While

                targetRange = sb.ToString()
            End If

            ' Undoスタックに現在の状態をプッシュ
            If TypeOf tb Is PasteAwareTextBox Then
                ' This call must stay ahead of the tb.Text assignment, so the undo entry holds the
                ' text as it was before the replacement.
                DirectCast(tb, PasteAwareTextBox).PushUndo()
            End If

            ' テキストを再構成
            Dim t As String = src.Substring(0, searchStartIndex) &
                              targetRange &
                              src.Substring(searchStartIndex + searchEndIndex)
            tb.Text = t

            If replaceCount > 0 Then
                ' 置換後、選択範囲を復元
                If isInSelection Then
                    ' 選択範囲内置換の場合
                    tb.SelectionStart = searchStartIndex
                    ' After an in-selection replace, the replaced block is reselected using its
                    ' new length, which can differ from the old one.
                    tb.SelectionLength = targetRange.Length
                Else
                    ' 全体置換の場合
                    Dim restoredSelectionStart As Integer = Math.Min(originalSelectionStart, tb.Text.Length)
                    tb.SelectionStart = restoredSelectionStart
                    tb.SelectionLength = 0
                End If

                ' Undo/Redoボタン状態更新
                If TypeOf tb Is PasteAwareTextBox Then
                    UpdateUndoRedoButtons()
                End If

                AppMessageBox.Show($"{replaceCount} 個のアイテムを置換しました。", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ' 置換対象なしの場合、選択範囲を維持
                tb.SelectionStart = originalSelectionStart
                tb.SelectionLength = originalSelectionLength
                AppMessageBox.Show("置換対象が見つかりませんでした。", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            tb.ScrollToCaret()
            tb.Focus()

            ' The message box took focus, so the search dialog is brought back to the front
            ' afterward.
            ActivateF040Form()
        End If
    End Sub
    Private Sub ActivateF040Form()
        ' Only the first open F040_Search form is raised. Toggling TopMost on and back off brings
        ' that form in front of the others without leaving it pinned on top.
        For Each frm As Form In Application.OpenForms
            If TypeOf frm Is F040_Search Then
                With DirectCast(frm, F040_Search)
                    .TopMost = True
                    .Activate()
                    .TopMost = False
                End With
                Exit For
            End If
        Next
    End Sub
    Private Sub TreeView1_MouseDown(sender As Object, e As MouseEventArgs)
        ' This records when the user last clicked the tree, in the lastUserInteraction field.
        lastUserInteraction = Date.Now
    End Sub

    Private Sub ShowError(msg As String, ex As Exception)
        ' The caller's message and the exception text are shown on separate lines, joined by a
        ' line feed.
        AppMessageBox.Show($"{msg}{Convert.ToChar(10)}{ex.Message}", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
    Private Sub txtEditor_MouseWheel(sender As Object, e As MouseEventArgs)
        ' This runs only while Ctrl is held, and each wheel notch changes the size by 1 pt, within
        ' 7 to 72 pt. For example, 12 pt scrolled up becomes 13 pt, and 72 pt stays 72 pt.
        If Control.ModifierKeys = Keys.Control Then
            Dim tb As TextBox = CType(sender, TextBox)
            Dim currentSize As Single = tb.Font.Size
            Dim newSize As Single

            If e.Delta > 0 Then
                newSize = Math.Min(currentSize + 1, 72) ' 上限72pt
            Else
                newSize = Math.Max(currentSize - 1, 7) ' 下限7pt
            End If

            ' フォント適用
            tb.Font = New Font(tb.Font.FontFamily, newSize, tb.Font.Style)

            ' デバウンスで保存
            fontSizeDebouncer.Debounce(500, newSize,
            Sub(size As Single)
                ' Saving the size is handed to fontSizeDebouncer with a 500 ms delay, instead of
                ' writing the INI file on every notch.
                IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "Editor", "Font.Size", size.ToString())
            End Sub)

            ' "ピコーン"の原因であるシステムサウンド再生を抑制
            DirectCast(e, HandledMouseEventArgs).Handled = True
        End If
    End Sub
    Private Sub RestoreEditorFontSize(tb As TextBox)
        ' The current size is passed as the default, so a missing key keeps the size unchanged. A
        ' value that does not parse leaves the font as it is.
        Dim defaultSize As Single = CType(tb.Font.Size, Single)
        Dim sizeStr As String = IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Editor", "Font.Size", defaultSize.ToString())
        Dim newSize As Single
        If Single.TryParse(sizeStr, newSize) Then
            ' Stored values are clamped to the same 7 to 72 pt range that the wheel uses. For
            ' example, 100 becomes 72 and 3 becomes 7.
            newSize = Math.Max(newSize, 7)   ' 下限
            newSize = Math.Min(newSize, 72)  ' 上限
            tb.Font = New Font(tb.Font.FontFamily, newSize, tb.Font.Style)
        End If
    End Sub

    Private Sub RestoreEditorFontName(tb As TextBox)
        ' The current font name is the default, so the font family changes only when the INI file
        ' has a Font.Name entry.
        Dim name = IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Editor", "Font.Name", tb.Font.Name)
        tb.Font = New Font(name, tb.Font.Size, tb.Font.Style)
    End Sub

    ''' <summary>
    ''' Toastメッセージ
    ''' </summary>
    ''' <param name="msg"></param>
    Public Sub ToastMsgbox(msg As String)
        ' 既存があれば即座に閉じる（アニメーション無効）
        If activeToast IsNot Nothing AndAlso Not activeToast.IsDisposed Then
            ' Only one toast is kept at a time: any live toast is closed and released before the
            ' new one is created.
            activeToast.SafeClose()
            activeToast = Nothing
        End If

        ' 新しいトーストを作成・表示
        activeToast = New ToastForm(msg)
        activeToast.StartPosition = FormStartPosition.Manual
        ' The toast gets the current effective theme and is placed relative to this form before it
        ' is shown.
        activeToast.ApplyTheme(AppThemeUtil.IsEffectiveDark())
        activeToast.UpdatePosition(Me)
        activeToast.Show()

        ' always ontopが効かない対策
        Me.Activate()
    End Sub

    Private Sub F010_Main_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        ' toast
        If activeToast IsNot Nothing AndAlso Not activeToast.IsDisposed Then
            ' The toast is only hidden here, not closed, so activeToast still refers to it.
            activeToast.Hide()
        End If

    End Sub

    ''' <summary>
    ''' Change Color Theme
    ''' </summary>
    ''' <param name="theme"></param>
    Public Sub ApplyTheme(theme As AppThemeUtil.AppTheme)
        ' The chosen theme is stored before it is resolved, so System stays System, and
        ' GetEffectiveHtmlThemeName later resolves it against the Windows setting.
        currentTheme = theme

        ' テーマ定数から論理値へ変換
        Dim isDarkMode As Boolean = If(theme = AppThemeUtil.AppTheme.System,
                                   AppThemeUtil.IsWindowsDarkMode(),
                                   theme = AppThemeUtil.AppTheme.Dark)

        If isDarkMode Then
            ' ダークモード用のカラーと共通処理
            ApplyDarkColors()
        Else
            ' ライトモード用のカラーと共通処理
            ApplyLightColors()
        End If
        ' ダークモードの場合グラデーション＋ラウンドするとメニュー他が表時されないため
        If isDarkMode Then
            ' One renderer instance is shared by the menu strip and all three tool strips. Setting
            ' Renderer to Nothing in light mode returns them to the default rendering.
            Dim darkToolStripRenderer As New DarkToolStripRenderer

            MenuStrip1.Renderer = darkToolStripRenderer
            ToolStrip1.Renderer = darkToolStripRenderer
            ToolStrip2.Renderer = darkToolStripRenderer
            ToolStrip3.Renderer = darkToolStripRenderer
        Else
            MenuStrip1.Renderer = Nothing ' ライトモードではデフォルトのレンダラーを使用
            ToolStrip1.Renderer = Nothing
            ToolStrip2.Renderer = Nothing
            ToolStrip3.Renderer = Nothing
        End If
        ' コントロールのテーマを再帰的に適用し直す
        AppThemeUtil.ApplyTheme(Me, isDarkMode)
        ' context menu
        If ContextMenuStrip1 IsNot Nothing Then
            ' Context menus are not child controls, so they are themed separately from the
            ' recursive pass above.
            AppThemeUtil.ApplyThemeToContextMenu(ContextMenuStrip1, isDarkMode)
        End If
        If ContextMenuStrip2 IsNot Nothing Then
            AppThemeUtil.ApplyThemeToContextMenu(ContextMenuStrip2, isDarkMode)
        End If

        ' ボタンエフェクトの再適用
        Common1.ApplyButtonEffects(BtnEditorView,
        Color.IndianRed,
        Color.Salmon,
        Color.Firebrick,
        Color.White)

        ' Button effects are applied again after the recursive theme pass.
        Common1.ApplyButtonEffects(BtnTreeView,
        Color.SeaGreen,
        Color.MediumSeaGreen,
        Color.DarkGreen,
        Color.White)

        ' テーマ変更時にHTMLを再生成（配色反映のため）
        If isHtmlInitialized Then
            ' The HTML is rebuilt only when it was built before. The flag is cleared first, and
            ' then UpdateHtml is called. Before the first build, a theme change leaves the HTML
            ' alone.
            isHtmlInitialized = False
            UpdateHtml()
        End If
    End Sub

    ' 共通のダークモードカラー定義を共通化
    Private Sub ApplyDarkColors()
        ' These fixed dark colors cover the form, the editor, the status strip, the menu strip and
        ' the three tool strips. The title bar is switched separately through its window handle.
        Me.BackColor = Color.FromArgb(30, 30, 30)
        Me.ForeColor = Color.White

        ' 個別コントロールのカラー設定
        Me.txtEditor.BackColor = Color.FromArgb(37, 37, 38)
        Me.txtEditor.ForeColor = Color.White

        Me.StatusStrip1.BackColor = Color.FromArgb(45, 45, 48)
        Me.StatusStrip1.ForeColor = Color.White

        Me.MenuStrip1.BackColor = Color.FromArgb(45, 45, 48)
        Me.MenuStrip1.ForeColor = Color.White

        Me.ToolStrip1.BackColor = Color.FromArgb(45, 45, 48)
        Me.ToolStrip1.ForeColor = Color.White

        Me.ToolStrip2.BackColor = Color.FromArgb(45, 45, 48)
        Me.ToolStrip2.ForeColor = Color.White

        Me.ToolStrip3.BackColor = Color.FromArgb(45, 45, 48)
        Me.ToolStrip3.ForeColor = Color.White

        ' タイトルバーのテーマ適用
        AppThemeUtil.ApplyTitleBarTheme(Me.Handle, True)
    End Sub

    ' 共通のライトモードカラー定義を共通化
    Private Sub ApplyLightColors()
        ' The light theme uses system colors, so it follows the Windows color settings instead of
        ' fixed values.
        Me.BackColor = SystemColors.Control
        Me.ForeColor = SystemColors.ControlText

        ' 個別コントロールのカラー設定
        Me.txtEditor.BackColor = SystemColors.Window
        Me.txtEditor.ForeColor = SystemColors.WindowText

        Me.StatusStrip1.BackColor = SystemColors.Control
        Me.StatusStrip1.ForeColor = SystemColors.ControlText

        Me.MenuStrip1.BackColor = SystemColors.Control
        Me.MenuStrip1.ForeColor = SystemColors.ControlText

        Me.ToolStrip1.BackColor = SystemColors.Control
        Me.ToolStrip1.ForeColor = SystemColors.ControlText

        Me.ToolStrip2.BackColor = SystemColors.Control
        Me.ToolStrip2.ForeColor = SystemColors.ControlText

        Me.ToolStrip3.BackColor = SystemColors.Control
        Me.ToolStrip3.ForeColor = SystemColors.ControlText

        ' タイトルバーのテーマ適用
        AppThemeUtil.ApplyTitleBarTheme(Me.Handle, False)
    End Sub

    Private Sub StartIniWatcher()
        Dim ini As String = IniFileUtil.GetIniPath()
        Dim iniDir As String = Path.GetDirectoryName(ini)
        Dim iniFile As String = Path.GetFileName(ini)

        ' 既存を停止
        StopIniWatcher()

        ' Timer 作成
        debounceTimer = New System.Timers.Timer(300) ' 300ms のデバウンス
        ' With AutoReset off, the timer fires once per burst of changes. Its Elapsed event runs on
        ' a thread-pool thread, so the reload goes through ReloadIniOnUIThread.
        debounceTimer.AutoReset = False
        AddHandler debounceTimer.Elapsed, Sub(s, e)
                                              ReloadIniOnUIThread()
                                          End Sub

        ' FileSystemWatcher 作成
        iniWatcher = New FileSystemWatcher(iniDir)
        With iniWatcher
            ' The watcher covers the INI file's directory but reports only the INI file itself.
            ' Both Changed and Created events are handled, so a file that is written and one that
            ' is recreated both trigger a reload.
            .Filter = iniFile
            .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.Size Or NotifyFilters.LastWrite Or NotifyFilters.CreationTime
            AddHandler .Changed, AddressOf OnIniChanged
            AddHandler .Created, AddressOf OnIniChanged
            .EnableRaisingEvents = True
        End With

        ' The Debug menu is hidden only when Debug.Visible is exactly "0", which is also the
        ' default. Any other value shows the menu.
        If IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Debug", "Visible", "0") = "0" Then
            DebugToolStripMenuItem.Visible = False
        Else
            DebugToolStripMenuItem.Visible = True
        End If

    End Sub

    Private Sub StopIniWatcher()
        If debounceTimer IsNot Nothing Then
            Try
                debounceTimer.Stop()
                RemoveHandler debounceTimer.Elapsed, AddressOf ReloadIniOnUIThread
                debounceTimer.Dispose()
            Finally
                debounceTimer = Nothing
            End Try
        End If

        If iniWatcher IsNot Nothing Then
            Try
                iniWatcher.EnableRaisingEvents = False
                RemoveHandler iniWatcher.Changed, AddressOf OnIniChanged
                RemoveHandler iniWatcher.Created, AddressOf OnIniChanged
                iniWatcher.Dispose()
            Finally
                iniWatcher = Nothing
            End Try
        End If
    End Sub

    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub OnIniChanged(sender As Object, e As FileSystemEventArgs)
        ' デバウンス（デバッグによる複数書き込み対策）
        ' StopIniWatcher clears the timer before it stops the watcher, so an event that arrives
        ' in between finds Nothing and does nothing.
        Dim timer = debounceTimer
        ' Stop followed by Start restarts the 300 ms countdown. For example, three writes 100 ms
        ' apart cause one reload, 300 ms after the last write.
        If timer Is Nothing Then Return
        timer.Stop()
        timer.Start()
    End Sub

    Private Function GetEffectiveHtmlThemeName() As String
        Dim effectiveTheme As AppThemeUtil.AppTheme = Me.currentTheme

        ' System is resolved against the current Windows setting. After that, anything other than
        ' Dark gives "light".
        If effectiveTheme = AppThemeUtil.AppTheme.System Then
            effectiveTheme = If(AppThemeUtil.IsWindowsDarkMode(), AppThemeUtil.AppTheme.Dark, AppThemeUtil.AppTheme.Light)
        End If

        Return If(effectiveTheme = AppThemeUtil.AppTheme.Dark, "dark", "light")

    End Function

    ''' <summary>
    ''' ストライプのtrue/false返却
    ''' </summary>
    ''' <returns></returns>
    Private Function IsTableStripeEnabled() As Boolean
        ' Only the exact value "1" turns stripes on. A missing key, or any other value, turns them
        ' off.
        Return IniFileUtil.GetIniData(IniFileUtil.GetIniPath, "Markdown", "Table.Stripe", "0") = "1"
    End Function

    ''' <summary>
    ''' exe埋め込みアイコン取得
    ''' </summary>
    ''' <returns></returns>
    Private Function GetExeFaviconDataUrl() As String
        ' An empty string is cached too, so a failed extraction is not retried on later calls.
        If faviconDataUrlCache IsNot Nothing Then
            Return faviconDataUrlCache
        End If

        Try
            Using icon As System.Drawing.Icon = System.Drawing.Icon.ExtractAssociatedIcon(
                System.Reflection.Assembly.GetEntryAssembly().Location)
                If icon Is Nothing Then
                    faviconDataUrlCache = ""
                    Return ""
                End If

                Using bmp As System.Drawing.Bitmap = icon.ToBitmap()
                    Using ms As New System.IO.MemoryStream()
                        ' The icon is converted to PNG and returned as a base64 data URL, which a
                        ' page can use directly as an image source.
                        bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                        faviconDataUrlCache =
                            "data:image/png;base64," & Convert.ToBase64String(ms.ToArray())
                    End Using
                End Using
            End Using
        Catch ex As Exception
            faviconDataUrlCache = ""
        End Try

        Return faviconDataUrlCache
    End Function

    ''' <summary>
    ''' Varチェック
    ''' </summary>
    ''' <returns></returns>
    Private Async Function InitializeVersionCheckAsync() As Task
        ' The method simply awaits CheckVectorUpdateAsync and discards its Boolean result.
        Await CheckVectorUpdateAsync()
    End Function

    ''' <summary>
    ''' vectorのアップデートチェック
    ''' </summary>
    ''' <returns></returns>
    Private Async Function CheckVectorUpdateAsync() As Task(Of Boolean)
        Return False
    End Function

    ''' <summary>
    ''' htmlチェック
    ''' </summary>
    Private Sub HtmlAnalysisToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HtmlAnalysisToolStripMenuItem.Click
        ' CoreWebView2 must already be initialized before this menu item is used.
        WebView21.CoreWebView2.OpenDevToolsWindow()
    End Sub
    ''' <summary>
    ''' WebView 上の「Ctrl+C」をインターセプトして確実にコピー（＆デバッグしやすく）
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="args"></param>
    Private Sub CoreWebView2_WebMessageReceived(sender As Object, args As CoreWebView2WebMessageReceivedEventArgs)
        Dim msg = args.TryGetWebMessageAsString()
        If String.IsNullOrEmpty(msg) Then Exit Sub

        ' Text that starts with "{" and parses as JSON is handled by its "type" field. Text that
        ' does not parse as JSON falls through to the plain-text copy. Valid JSON with no type, or
        ' a type that is not listed, is ignored.
        If msg.TrimStart().StartsWith("{") Then
            Dim doc As JsonDocument
            Try
                doc = JsonDocument.Parse(msg)
            Catch
                GoTo SimpleCopy
            End Try

            Dim root = doc.RootElement
            Dim typeEl As JsonElement
            If root.TryGetProperty("type", typeEl) Then
                Select Case typeEl.GetString()

                    Case "copy"
                        Dim htmlEl As JsonElement
                        Dim textEl As JsonElement

                        ' A copy message needs both "html" and "text". If either is missing,
                        ' nothing is copied.
                        If Not root.TryGetProperty("html", htmlEl) OrElse
                           Not root.TryGetProperty("text", textEl) Then
                            Return
                        End If


                        Dim textToCopy = textEl.GetString()
                        textToCopy = Common1.NormalizeToCrLf(textToCopy)
                        If textToCopy IsNot Nothing Then
                            textToCopy = Common1.NormalizeToCrLf(textToCopy)
                        End If

                        Dim htmlToCopy = htmlEl.GetString()
                        ' The HTML is converted to the clipboard HTML format first, and both the
                        ' HTML and plain-text forms go into one data object, so the receiving
                        ' application can pick either.
                        Dim htmlClipboard As String = ConvertToHtmlClipboardFormat(htmlToCopy)

                        Dim dataObj As New DataObject()
                        dataObj.SetData(DataFormats.Html, htmlClipboard)
                        dataObj.SetData(DataFormats.Text, textToCopy)
                        Clipboard.SetDataObject(dataObj, True)
                        ' ← true = 他アプリ用に残す

                        Return
                    Case "context"
                        ' 右クリック時 → 座標・選択状態をToolStripMenuItemへ渡す
                        Dim x = root.GetProperty("x").GetInt32()
                        Dim y = root.GetProperty("y").GetInt32()
                        Dim hasSelection = root.GetProperty("hasSelection").GetBoolean()
                        Dim selectedText = root.GetProperty("selectedText").GetString()
                        Dim selectedHtml = root.GetProperty("selectedHtml").GetString()
                        ' 画像右クリック情報（なければ Nothing のまま）
                        Dim imgSrc As String = Nothing
                        Dim imgEl As JsonElement
                        If root.TryGetProperty("imgSrc", imgEl) AndAlso imgEl.ValueKind = JsonValueKind.String Then
                            imgSrc = imgEl.GetString()
                        End If
                        Dim linkHref As String = Nothing
                        Dim linkEl As JsonElement
                        If root.TryGetProperty("linkHref", linkEl) AndAlso linkEl.ValueKind = JsonValueKind.String Then
                            linkHref = linkEl.GetString()
                        End If
                        Dim hasContent = root.GetProperty("hasContent").GetBoolean()

                        ShowWebViewContextMenu(x, y, hasSelection, selectedText, selectedHtml, imgSrc, linkHref, hasContent)
                        Return

                    Case "imageBase64"
                        ' 右クリック→画像コピー：Base64→クリップボード書き込み
                        Dim dataEl As JsonElement
                        If Not root.TryGetProperty("data", dataEl) Then
                            Return
                        End If
                        Dim b64 = dataEl.GetString()
                        ' A data URL prefix is dropped by keeping only the text after the first
                        ' comma, so "prefix,payload" becomes "payload". Plain base64 with no comma
                        ' is used as is.
                        Dim idx = b64.IndexOf(CChar(","))
                        If idx >= 0 Then b64 = b64.Substring(idx + 1)
                        Dim bytes = Convert.FromBase64String(b64)
                        Using ms As New MemoryStream(bytes)
                            Clipboard.SetImage(Image.FromStream(ms))
                        End Using
                        Return

                    Case "closeContext", "closeAllMenus"
                        ' ContextMenu 閉じる
                        If currentContextMenu IsNot Nothing AndAlso currentContextMenu.Visible Then
                            currentContextMenu.Close()
                        End If
                        If ContextMenuStrip1.Visible Then
                            ContextMenuStrip1.Close()
                        End If
                        If ContextMenuStrip2.Visible Then
                            ContextMenuStrip2.Close()
                        End If
                        Return
                End Select
            End If
            Return
        End If

SimpleCopy:

        ' プレーンテキスト → UI スレッドでクリップボード書き込み
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Sub()
                                     Clipboard.SetText(msg)
                                 End Sub))
        Else
            Clipboard.SetText(msg)
        End If
    End Sub

    Private Sub ReloadIniOnUIThread()
        ' Invoke is synchronous, so the timer thread waits until LoadIniData has finished on the
        ' form's thread.
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Sub()
                                     LoadIniData()
                                 End Sub))
        Else
            LoadIniData()
        End If
    End Sub
End Class
End Namespace
