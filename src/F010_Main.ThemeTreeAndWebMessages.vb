' Switches the form between dark and light themes, watches the INI file so that outside edits are
' reloaded, drives the folder tree and its right-click menu, and handles messages posted from the
' WebView2 preview. ApplyTheme sets the base colors and renderers, then runs a recursive pass over
' the controls. After that it re-applies the button effects and rebuilds a preview that has
' already been rendered. The INI watcher feeds a one-shot debounce timer, and that timer's handler
' marshals LoadIniData onto the UI thread. Right-clicking a tree node sets isContextMenuSelection
' and previousTreePath, so AfterSelect skips loading and the menu's Closed handler can restore the
' earlier node.
Imports System.IO
Imports System.Text.Json
Imports Markdig
Imports Microsoft.Web.WebView2.Core

Namespace BRALATO
Partial Public Class F010_Main
    Inherits Form


    ' ========================================
    ' テーマ管理・適用
    ' ========================================

    ''' <summary>
    ''' テーマを即時適用する。
    ''' </summary>
    ''' <param name="theme">適用するテーマ。</param>
    Public Sub ApplyTheme(theme As AppThemeUtil.AppTheme)
        ' テーマ現在値を更新します。
        currentTheme = theme
        ' 実際に描画へ使用するダークモード判定を算出します。
        Dim isDark = If(theme = AppThemeUtil.AppTheme.System, AppThemeUtil.IsWindowsDarkMode(), theme = AppThemeUtil.AppTheme.Dark)

        ' ダークモードかどうかでアプリケーションの配色を適用します。
        If isDark Then
            ' isDark resolves System through the Windows setting; for every other value only Dark
            ' yields True, so Light takes the light branch.
            ApplyDarkColors()
        Else
            ApplyLightColors()
        End If

        ' ツールバー・メニューのレンダラーをテーマに合わせて設定します。
        If isDark Then
            ' One renderer instance is shared by all four strips. ManagerRenderMode in light mode
            ' returns them to the default renderer.
            Dim renderer As New DarkToolStripRenderer()
            MenuStrip1.Renderer = renderer
            Me.ToolStrip1.Renderer = renderer
            Me.ToolStrip2.Renderer = renderer
            Me.ToolStrip3.Renderer = renderer
        Else
            MenuStrip1.RenderMode = ToolStripRenderMode.ManagerRenderMode
            Me.ToolStrip1.RenderMode = ToolStripRenderMode.ManagerRenderMode
            Me.ToolStrip2.RenderMode = ToolStripRenderMode.ManagerRenderMode
            Me.ToolStrip3.RenderMode = ToolStripRenderMode.ManagerRenderMode
        End If

        ' フォーム上のコントロールにテーマを再帰的に適用します。
        AppThemeUtil.ApplyTheme(Me, isDark)

        ' コンテクストメニューにテーマを適用します。
        If Me.ContextMenuStrip1 IsNot Nothing Then
            ' ContextMenuStrip components are not in the form's Controls collection, so each one
            ' is themed here separately, and only when it exists.
            AppThemeUtil.ApplyThemeToContextMenu(Me.ContextMenuStrip1, isDark)
        End If
        If Me.ContextMenuStrip2 IsNot Nothing Then
            AppThemeUtil.ApplyThemeToContextMenu(Me.ContextMenuStrip2, isDark)
        End If

        ' テーマ変更後にボタンのホバー効果を再適用します（上書きされた色を復元）
        Common1.ApplyButtonEffects(Me.BtnEditorView, Color.IndianRed, Color.Salmon, Color.Firebrick, Color.White)
        Common1.ApplyButtonEffects(Me.BtnTreeView, Color.SeaGreen, Color.MediumSeaGreen, Color.DarkGreen, Color.White)

        ' Only a preview that has already been rendered is refreshed; clearing the flag first
        ' makes UpdateHtml take its first-render path with currentTheme already updated.
        If isHtmlInitialized Then
            isHtmlInitialized = False
            UpdateHtml()
        End If
    End Sub

    ''' <summary>
    ''' ダークモード用の配色をコントロールに適用します。
    ''' </summary>
    Private Sub ApplyDarkColors()
        '' フォーム背景色の設定
        Me.BackColor = Color.FromArgb(30, 30, 30)
        Me.ForeColor = Color.White

        ' テキストボックス
        Me.txtEditor.BackColor = Color.FromArgb(37, 37, 38)
        Me.txtEditor.ForeColor = Color.White

        ' ステータスバーとメニュー、ツールバーの背景色と文字色を設定します。
        Me.StatusStrip1.BackColor = Color.FromArgb(45, 45, 48)
        ' Fixed dark greys are used: 30 for the form, 37/37/38 for the editor and 45/45/48 for
        ' every strip, so the editor and the bars stand apart from the background.
        Me.StatusStrip1.ForeColor = Color.White
        Me.MenuStrip1.BackColor = Color.FromArgb(45, 45, 48)
        Me.MenuStrip1.ForeColor = Color.White
        Me.ToolStrip1.BackColor = Color.FromArgb(45, 45, 48)
        Me.ToolStrip1.ForeColor = Color.White
        Me.ToolStrip2.BackColor = Color.FromArgb(45, 45, 48)
        Me.ToolStrip2.ForeColor = Color.White
        Me.ToolStrip3.BackColor = Color.FromArgb(45, 45, 48)
        Me.ToolStrip3.ForeColor = Color.White

        '　タイトルバー
        AppThemeUtil.ApplyTitleBarTheme(Me.Handle, True)
    End Sub

    ''' <summary>
    ''' ライトモード用の配色をコントロールに適用します。
    ''' </summary>
    Private Sub ApplyLightColors()
        '' フォーム背景色の設定
        Me.BackColor = SystemColors.Control
        ' Light mode uses SystemColors instead of fixed values, so the form follows the user's
        ' Windows color scheme.
        Me.ForeColor = SystemColors.ControlText

        ' テキストボックス
        Me.txtEditor.BackColor = SystemColors.Window
        Me.txtEditor.ForeColor = SystemColors.WindowText

        ' ステータスバーとメニュー、ツールバーの背景色と文字色を設定します。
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

        ' タイトルバー
        AppThemeUtil.ApplyTitleBarTheme(Me.Handle, False)

    End Sub

    '　ファイル監視
    Private Sub StartIniWatcher()
        ' FileSystemWatcher watches folders, so the watcher is set on the INI file's directory
        ' with the file name as its filter.
        Dim iniPath = IniFileUtil.GetIniPath()
        Dim dir = IO.Path.GetDirectoryName(iniPath)
        Dim iniFileName = IO.Path.GetFileName(iniPath)

        ' Stopping first disposes any previous timer and watcher, so calling StartIniWatcher again
        ' does not leave two watchers raising reloads.
        StopIniWatcher()    '　初期化

        ' AutoReset False makes the timer fire once per Start. Its Elapsed event runs on a
        ' thread-pool thread, which is why ReloadIniData marshals to the UI thread.
        debounceTimer = New Timers.Timer(300) With {
            .AutoReset = False
        }
        AddHandler debounceTimer.Elapsed,
            Sub()
                ReloadIniData()
            End Sub

        iniWatcher = New FileSystemWatcher(dir) With {
            .Filter = iniFileName,
            .NotifyFilter = NotifyFilters.FileName Or
        NotifyFilters.Size Or
        NotifyFilters.LastWrite Or
        NotifyFilters.CreationTime
        }

        ' Created is handled as well as Changed, so a save that deletes and recreates the file
        ' still triggers a reload.
        AddHandler iniWatcher.Changed, AddressOf OnIniChanged
        AddHandler iniWatcher.Created, AddressOf OnIniChanged
        iniWatcher.EnableRaisingEvents = True

        ' A missing Debug/Visible key defaults to "0", so the Debug menu stays hidden unless the
        ' INI holds some other value.
        If IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Debug", "Visible", "0") = "0" Then
            Me.DebugToolStripMenuItem.Visible = False
        Else
            Me.DebugToolStripMenuItem.Visible = True
        End If

    End Sub
    ''' <summary>
    ''' Each part is skipped when its field is already Nothing; each Finally clears the field even
    ''' if Stop or Dispose throws.
    ''' </summary>
    Private Sub StopIniWatcher()
        If debounceTimer IsNot Nothing Then
            Try
                debounceTimer.Stop()
                RemoveHandler debounceTimer.Elapsed, Nothing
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
    Private Sub OnIniChanged(sender As Object, e As FileSystemEventArgs)
        ' 連続通知対策
        ' StopIniWatcher clears the timer before it stops the watcher, so an event that arrives
        ' in between finds Nothing and does nothing.
        Dim timer = debounceTimer
        If timer Is Nothing Then Return
        ' Stop then Start restarts the 300 ms wait, so a burst collapses into one reload: writes
        ' at 0, 100 and 250 ms give a single ReloadIniData at about 550 ms.
        timer.Stop()
        timer.Start()
    End Sub

    ''' <summary>
    ''' INI の再読み込みを UI スレッドで行います。
    ''' </summary>
    Private Sub ReloadIniData()
        ' Called from the timer's thread-pool thread; Invoke blocks that thread until LoadIniData
        ' has finished on the UI thread.
        If InvokeRequired Then
            Invoke(New Action(Sub() LoadIniData()))
            Return
        End If
        LoadIniData()
    End Sub

    ''' <summary>
    ''' 実際にエディタのテーマに適用される HTML テーマ名を返します。
    ''' テーマメニューの選択値ではなく、現在の描画テーマを反映します。
    ''' </summary>
    Private Function GetEffectiveHtmlThemeName() As String
        ' Resolves System the same way ApplyTheme does, so the HTML theme matches the colors
        ' actually applied: System with Windows in dark mode gives "dark".
        Dim theme = currentTheme
        If theme = AppThemeUtil.AppTheme.System Then
            theme = If(AppThemeUtil.IsWindowsDarkMode(), AppThemeUtil.AppTheme.Dark, AppThemeUtil.AppTheme.Light)
        End If

        Return If(theme = AppThemeUtil.AppTheme.Dark, "dark", "light")
    End Function

    ''' <summary>
    ''' INI の Markdown.Table.Stripe が "1" の時のみ true。
    ''' </summary>
    Private Function IsTableStripeEnabled() As Boolean
        ' Only the exact string "1" enables striping; a missing key reads as "0", and values such
        ' as "true" or "yes" also give False.
        Return IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Markdown", "Table.Stripe", "0") = "1"
    End Function

#Region "ツリービュー関連"

    ''' <summary>ツリーノードに保持したパスを取得します。</summary>
    Private Function GetTreeNodePath(node As TreeNode) As String
        ' Tree nodes keep their full file-system path in Tag; an empty string stands for no node
        ' or no path, which callers treat as nothing to do.
        If node Is Nothing OrElse node.Tag Is Nothing Then
            Return ""
        End If
        Return node.Tag.ToString()
    End Function

    ''' <summary>ツリーView_ノード選択時の処理です。</summary>
    Private Sub TreeView1_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TreeView1.AfterSelect
        ' Set by the right-click handler, so selecting a node only to show the menu does not open
        ' the file or change the current folder.
        If isContextMenuSelection Then
            Return
        End If
        Dim targetPath = GetTreeNodePath(e.Node)
        If String.IsNullOrWhiteSpace(targetPath) Then Return

        ' Paths are rechecked against the disk; a node whose file or folder is gone falls through
        ' both branches and changes nothing.
        If File.Exists(targetPath) Then
            ' ファイル選択時
            currentMdFile = targetPath
            currentMdDirectory = Path.GetDirectoryName(targetPath)
            If Not currentMdDirectory.EndsWith("\") Then currentMdDirectory &= "\"

            readMdFile(currentMdFile)
            addHistory(currentMdFile)
            Me.Text = Path.GetFileNameWithoutExtension(currentMdFile) & " - " & APP_TITLE
        ElseIf Directory.Exists(targetPath) Then
            ' フォルダを選択した時も、それをカレントディレクトリに設定する
            currentMdDirectory = targetPath
            If Not currentMdDirectory.EndsWith("\") Then currentMdDirectory &= "\"
            ' Here only a folder selection is written to the INI under MD/Directory; a file
            ' selection updates the directory in memory only.
            IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "MD", "Directory", currentMdDirectory)
        End If

    End Sub

    ''' <summary>ツリービュー_マウス右クリック時</summary>
    Private Sub TreeView1_MouseDown(sender As Object, e As MouseEventArgs) Handles TreeView1.MouseDown
        ' Only the right button is handled; the node is found from the click position because a
        ' right-click does not select it by itself.
        If e.Button <> MouseButtons.Right Then Return

        Dim node = TreeView1.GetNodeAt(e.Location)
        If node Is Nothing Then Return

        Dim targetPath = GetTreeNodePath(node)
        If String.IsNullOrWhiteSpace(targetPath) Then
            Return
        End If

        Dim isFile = File.Exists(targetPath)
        Dim isDirectory = Directory.Exists(targetPath)
        Dim isRootNode = node.Parent Is Nothing

        ' Nodes whose path no longer exists on disk get no menu.
        If Not isFile AndAlso Not isDirectory Then
            Return
        End If

        ' 再帰で展開している場合は、ルート選択時にも選択を更新するかどうかを判断できるように、ここで現在の選択パスを保持
        previousTreePath = GetTreeNodePath(TreeView1.SelectedNode)
        ' Each menu item carries the target path in its Tag, so its Click handler acts on the
        ' right-clicked node even after the selection is put back.
        DeleteFileToolStripMenuItem.Tag = targetPath
        DeleteFolderToolStripMenuItem.Tag = targetPath
        AddFavoriteToolStripMenuItem.Tag = targetPath

        ' The flag must be set before SelectedNode changes, because that assignment raises
        ' AfterSelect synchronously.
        isContextMenuSelection = True
        TreeView1.SelectedNode = node

        ' Root nodes (no parent) can be added to favorites but not deleted; each delete item shows
        ' only for its own kind of path.
        DeleteFileToolStripMenuItem.Visible = isFile AndAlso Not isRootNode
        DeleteFolderToolStripMenuItem.Visible = isDirectory AndAlso Not isRootNode
        AddFavoriteToolStripMenuItem.Visible = True

        TreeContextMenuStrip.Show(TreeView1, e.Location)
    End Sub

    ''' <summary>コンテキストメニューを閉じた際にツリービューの選択状態を更新します。</summary>
    Private Sub TreeContextMenuStrip_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs) Handles TreeContextMenuStrip.Closed
        Try
            ' The earlier selection is restored only if it still exists on disk; the Finally
            ' clears both fields, so later selections load files normally even if expanding
            ' throws.
            If Not String.IsNullOrWhiteSpace(previousTreePath) Then

                If File.Exists(previousTreePath) OrElse Directory.Exists(previousTreePath) Then
                    ' 直前のパスへ再帰的に展開
                    TreeViewExpander.ExpandToPath(TreeView1, previousTreePath)
                End If
            End If
        Finally
            previousTreePath = String.Empty
            isContextMenuSelection = False
        End Try
    End Sub

    ''' <summary>ファイルをゴミ箱に移動します。</summary>
    Private Sub DeleteFileToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteFileToolStripMenuItem.Click
        ' The path comes from the Tag: the menu's Closed handler has already reselected the previous node.
        Dim targetPath = TryCast(DeleteFileToolStripMenuItem.Tag, String)
        ' Existence is checked again because the file may have gone while the menu or dialog was
        ' open.
        If String.IsNullOrWhiteSpace(targetPath) OrElse Not File.Exists(targetPath) Then
            Return
        End If

        Dim fileName = Path.GetFileName(targetPath)
        Dim result = AppMessageBox.Show($"「{fileName}」をゴミ箱へ移動しますか？", APP_TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result <> DialogResult.Yes Then
            Return
        End If

        Dim errorMessage = ""
        ' MoveFileToRecycleBin reports failure through its return value and fills errorMessage,
        ' which is shown below the standard text after a blank line.
        If Not FileOperationService.MoveFileToRecycleBin(targetPath, errorMessage) Then
            AppMessageBox.Show($"ファイルを削除できませんでした。{vbCrLf}{vbCrLf}{errorMessage}", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>フォルダ（空含む）をゴミ箱へ移動します。</summary>
    Private Sub DeleteFolderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteFolderToolStripMenuItem.Click
        Dim targetPath = TryCast(DeleteFolderToolStripMenuItem.Tag, String)
        If String.IsNullOrWhiteSpace(targetPath) OrElse Not Directory.Exists(targetPath) Then
            Return
        End If

        ' TrimEnd drops a trailing separator first, since GetFileName of C:\docs\notes\ returns an
        ' empty string while C:\docs\notes gives notes.
        Dim folderName = Path.GetFileName(targetPath.TrimEnd(Path.DirectorySeparatorChar))
        Dim result = AppMessageBox.Show($"「{folderName}」をゴミ箱へ移動しますか？", APP_TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result <> DialogResult.Yes Then
            Return
        End If

        Dim errorMessage = ""
        If Not FileOperationService.MoveDirectoryToRecycleBin(targetPath, errorMessage) Then
            AppMessageBox.Show($"フォルダを削除できませんでした。{vbCrLf}{vbCrLf}{errorMessage}", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>選択項目を登録します。</summary>
    Private Sub AddFavoriteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AddFavoriteToolStripMenuItem.Click
        Dim targetPath = TryCast(AddFavoriteToolStripMenuItem.Tag, String)
        ' A Tag that is not a string arrives as Nothing, and AddFavorite returns at once for null
        ' or blank paths.
        AddFavorite(targetPath)
    End Sub

    Private Sub AddFavorite(targetPath As String)
        If String.IsNullOrWhiteSpace(targetPath) Then Return

        Dim isFile = File.Exists(targetPath)
        Dim isFolder = Directory.Exists(targetPath)
        If Not isFile AndAlso Not isFolder Then Return

        ' The dialog opens in add mode with the name filled in: the file name without extension
        ' for files, or the last folder segment for folders with both separator kinds trimmed.
        ' Using disposes it, and any result other than OK returns before anything is saved.
        Using f031 As New F031_Edit(Me)
            If isFile Then
                f031.itemName = Path.GetFileNameWithoutExtension(targetPath)
                f031.type = "file"
                f031.path = targetPath
            ElseIf isFolder Then
                f031.itemName = Path.GetFileName(targetPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
                f031.type = "folder"
                f031.path = targetPath
            End If

            f031.AddFlg = True
            f031.ShowInTaskbar = False
            If f031.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
        End Using

        ' Width -2 is the ListView autosize value; columns are resized only when the list has
        ' items.
        If lvwShortcutView.Items.Count > 0 Then
            For i As Integer = 0 To lvwShortcutView.Columns.Count - 1
                lvwShortcutView.Columns(i).Width = -2
            Next
        End If

        ' The shortcut watcher is paused while the list is written, so this save does not raise
        ' that watcher's events; Finally turns it back on even if Save throws.
        shortcutWatcher.EnableRaisingEvents = False
        Try
            ShortcutViewManager.Save(lvwShortcutView, Common1.getShortcutPath())
        Finally
            shortcutWatcher.EnableRaisingEvents = True
        End Try
    End Sub

#End Region


#Region "WebView2からのイベント"

    ''' <summary>実行exeのfaviconをData URI文字列で取得します（キャッシュ付き）。</summary>
    Private Function GetExeFaviconDataUrl() As String
        ' Nothing means the value has not been computed yet. An empty string is also cached, so a
        ' failed extraction is not retried and callers get "" when there is no icon.
        If faviconDataUrlCache IsNot Nothing Then
            Return faviconDataUrlCache
        End If
        Try
            Using icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
                If icon Is Nothing Then
                    faviconDataUrlCache = ""
                    Return ""
                End If
                Using bmp = icon.ToBitmap()
                    Using ms As New MemoryStream()
                        bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                        ' The icon is re-encoded as PNG and wrapped as a data URI:
                        ' data:image/png;base64, followed by the encoded bytes.
                        faviconDataUrlCache = "data:image/png;base64," + Convert.ToBase64String(ms.ToArray())
                    End Using
                End Using
            End Using
        Catch ex As Exception
            faviconDataUrlCache = ""
        End Try
        Return faviconDataUrlCache
    End Function

    ''' <summary>WebView2 から受信したメッセージを処理します。</summary>
    Private Sub OnWebMessageReceived(sender As Object, args As CoreWebView2WebMessageReceivedEventArgs)
        Dim message = args.TryGetWebMessageAsString()
        If String.IsNullOrEmpty(message) Then Return

        ' Text that starts with { is tried as JSON. If parsing fails, the message falls through
        ' and is copied as plain text, so "{oops" lands on the clipboard unchanged.
        If message.TrimStart().StartsWith("{") Then
            Dim doc As JsonDocument = Nothing
            Dim isJson As Boolean
            Try
                doc = JsonDocument.Parse(message)
                isJson = True
            Catch ex As Exception
                ' JSON として解析できない場合はテキストとしてコピーします。
                isJson = False
            End Try

            If isJson Then
                Dim root = doc.RootElement
                Dim typeElement As JsonElement
                ' Parsed JSON without a type property, or with a type not listed below, is dropped
                ' without copying anything.
                If Not root.TryGetProperty("type", typeElement) Then Return

                Select Case typeElement.GetString()
                    Case "copy"
                        ' HTML とテキストの両形式でクリップボードへコピー
                        Dim htmlElement As JsonElement
                        Dim textElement As JsonElement
                        ' Both html and text are required. The HTML is wrapped by
                        ' ConvertToHtmlClipboardFormat and the text normalized to CRLF, so paste
                        ' targets can pick either format.
                        If Not root.TryGetProperty("html", htmlElement) OrElse Not root.TryGetProperty("text", textElement) Then
                            Return
                        End If
                        Dim plainText = textElement.GetString()
                        plainText = Common1.NormalizeToCrLf(plainText)
                        Dim html = htmlElement.GetString()
                        Dim clipboardHtml = ConvertToHtmlClipboardFormat(html)
                        Dim dataObj As New DataObject()
                        dataObj.SetData(DataFormats.Html, clipboardHtml)
                        dataObj.SetData(DataFormats.Text, plainText)
                        ' The True argument keeps the data on the clipboard after the application
                        ' exits.
                        Clipboard.SetDataObject(dataObj, True)

                    Case "context"
                        ' コンテキストメニューの表示
                        Dim x = root.GetProperty("x").GetInt32()
                        Dim y = root.GetProperty("y").GetInt32()
                        Dim hasSelection = root.GetProperty("hasSelection").GetBoolean()
                        Dim selectedText = root.GetProperty("selectedText").GetString()
                        Dim selectedHtml = root.GetProperty("selectedHtml").GetString()
                        Dim imgSrc As String = Nothing
                        Dim imgElement As JsonElement
                        If root.TryGetProperty("imgSrc", imgElement) AndAlso imgElement.ValueKind = JsonValueKind.String Then
                            imgSrc = imgElement.GetString()
                        End If
                        Dim linkHref As String = Nothing
                        Dim linkElement As JsonElement
                        If root.TryGetProperty("linkHref", linkElement) AndAlso linkElement.ValueKind = JsonValueKind.String Then
                            linkHref = linkElement.GetString()
                        End If
                        Dim hasContent = root.GetProperty("hasContent").GetBoolean()
                        ShowWebViewContextMenu(x, y, hasSelection, selectedText, selectedHtml, imgSrc, linkHref, hasContent)

                    Case "imageBase64"
                        ' Base64 画像をクリップボードへコピー
                        Dim dataElement As JsonElement
                        If Not root.TryGetProperty("data", dataElement) Then
                            Return
                        End If
                        Dim base64 = dataElement.GetString()
                        ' A data URL prefix is removed by cutting at the first comma:
                        ' data:image/png;base64,AAAA leaves AAAA, and raw Base64 without a comma
                        ' is decoded as it is.
                        Dim commaIndex = base64.IndexOf(","c)
                        If commaIndex >= 0 Then
                            base64 = base64.Substring(commaIndex + 1)
                        End If
                        Dim bytes = Convert.FromBase64String(base64)
                        Using ms As New MemoryStream(bytes)
                            Clipboard.SetImage(Image.FromStream(ms))
                        End Using

                    Case "closeContext", "closeAllMenus"
                        CloseAllMenus()
                End Select
                Return
            End If
        End If

        ' Non-JSON text is copied as it is; the clipboard needs the UI's STA thread, so Invoke
        ' moves the copy there when this handler runs on another thread.
        If InvokeRequired Then
            Invoke(New Action(Sub() Clipboard.SetText(message)))
            Return
        End If
        Clipboard.SetText(message)
    End Sub

    ''' <summary>印刷要求を処理します。</summary>
    Private Sub HandlePrintRequest()
        PrintCurrentDocument()
    End Sub

    ''' <summary>表示中の内容をすべて選択します。</summary>
    Private Sub SelectAllWebContent()
        ' The selection runs inside the page script; the returned task is not awaited, so this
        ' method returns before the script has run.
        WebView21.CoreWebView2.ExecuteScriptAsync("document.execCommand('selectAll');")
    End Sub

#End Region

    ''' <summary>HTML解析トグルメニューの クリック</summary>
    Private Sub HtmlAnalysisToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HtmlAnalysisToolStripMenuItem.Click

        ' Opens the WebView2 DevTools window for inspecting the rendered preview page.
        WebView21.CoreWebView2.OpenDevToolsWindow()
    End Sub

End Class
End Namespace
