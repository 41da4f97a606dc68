' Provides the main form's window behaviour, layout persistence and Markdown preview plumbing.
' Editor text changes restart UpdateTimer, and its Tick rebuilds the preview through UpdateHtml,
' which hands the text to MdToHtml. BuildBodyHtml turns Markdown into HTML with Markdig and the
' shared _pipeline, then rewrites the output with regular expressions. WebView navigation keeps
' internal schemes inside the view and sends http/https links to the default browser. On closing,
' file watchers stop first, then paths, panel states and sizes are written to the INI file while
' holding a named mutex.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Markdig

Namespace BRALATO
Partial Public Class F010_Main
    Inherits System.Windows.Forms.Form

    Private Sub FlashTaskbar()
        Dim fi As FLASHWINFO = New FLASHWINFO()
        ' FlashWindowEx needs cbSize set to the marshalled size of the structure, so it is filled
        ' in before the call.
        fi.cbSize = CType(System.Runtime.InteropServices.Marshal.SizeOf(fi), UInteger)
        fi.hwnd = Me.Handle
        fi.dwFlags = FLASHW_ALL Or FLASHW_TIMERNOFG
        fi.uCount = 5 ' 点滅回数
        fi.dwTimeout = 0 ' タスクバーに設定されている間隔
        Try
            FlashWindowEx(fi)
        Catch ex As Exception
            ' user32 が無い環境（Mono）では点滅しない
        End Try
    End Sub

    ' ユーザー設定のタブインデックス (運用時はユーザーに見せないため非表示)
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SettingsTabIndex As Integer
        Get
            Return _settingsTabIndex
        End Get
        Set(value As Integer)
            ' Values outside 0 to 3 are silently ignored, so setting 4 or -1 leaves the previous
            ' index unchanged.
            If value >= 0 AndAlso value <= 3 Then
                _settingsTabIndex = value
            End If
        End Set
    End Property

    'Xml,Ini監視

    ' WndProc をオーバーライド
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' WM_SETTINGCHANGE（0x001A）は設定変更通知
        If m.Msg = &H1A AndAlso currentTheme = AppThemeUtil.AppTheme.System Then
            ' 最新のレジストリ値を反映
            AppThemeUtil.ReadThemeFromIni()
            ' Only the System theme follows the OS change, so an explicitly chosen theme is not
            ' overridden.
            ApplyTheme(AppThemeUtil.AppTheme.System)
        End If
        ' Every message, including 0x1A, still reaches the base handler so default window
        ' processing continues.
        MyBase.WndProc(m)
    End Sub

    ' HighLightJsThemeNameはファイル名のみを許容し、存在しない場合は"vs.min.css"にフォールバック
    Private Function GetValidatedHighlightThemeUrl() As String
        ' GetFileName strips any directory part, so a configured value like "themes\dark.css" is
        ' reduced to "dark.css" and the lookup stays inside the theme root.
        Dim configured = IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "HTML", "HighLightJsThemeName", "vs.min.css")
        Dim themeFileName = System.IO.Path.GetFileName(configured)
        If String.IsNullOrWhiteSpace(themeFileName) Then themeFileName = "vs.min.css"

        Dim rootPath = HighlightJsManager.GetHighlightThemeRootPath()
        Dim fullPath = System.IO.Path.Combine(rootPath, themeFileName)

        If Not File.Exists(fullPath) Then
            ' フォールバック
            themeFileName = "vs.min.css"
            fullPath = System.IO.Path.Combine(rootPath, themeFileName)
        End If

        ' 正規化して保存
        If Not String.Equals(configured, themeFileName, StringComparison.OrdinalIgnoreCase) Then
            IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "HTML", "HighLightJsThemeName", themeFileName)
        End If

        Return HighlightJsManager.GetThemeUrl(themeFileName)
    End Function

    Private Sub OnUndoRedoStateChanged(sender As Object, e As EventArgs)
        UpdateUndoRedoButtons()
    End Sub
    ''' <summary>
    ''' Enables the third option of an open F040_Search only while editor text is selected, and
    ''' unchecks it when disabled. The loop stops at the first search form found, in either branch.
    ''' </summary>
    Private Sub txtEditor_SelectionChanged(sender As Object, e As EventArgs)
        Dim tb = CType(sender, PasteAwareTextBox)
        For Each f As Form In Application.OpenForms
            If TypeOf f Is F040_Search Then
                Dim f040 = CType(f, F040_Search)
                f040.chkOption3.Enabled = tb.SelectionLength > 0
                If f040.chkOption3.Enabled Then
                    Exit For
                Else
                    f040.chkOption3.Checked = False
                    Return
                End If
            End If
        Next

    End Sub

    ' XML変更時の処理 
    Private Sub OnXmlChanged(sender As Object, e As FileSystemEventArgs)
        ' Up to 10 attempts are made, 100 ms apart, so a file still being written can be read on a
        ' later try. If every attempt throws, the list is left as it was. Invoke runs the load on
        ' the form's thread, which owns the ListView.
        Dim xmlPath As String = Common1.getShortcutPath() ' Xmlfileパス  
        For attempt As Integer = 1 To 10 ' エラーなら再読込
            Try
                Threading.Thread.Sleep(100)
                Me.Invoke(Sub()
                              ShortcutViewManager.Load(lvwShortcutView, xmlPath)
                          End Sub)
                Exit For
            Catch ex As Exception
            End Try
        Next
    End Sub
    ' XML削除時の処理
    Private Sub OnXmlDeleted(sender As Object, e As FileSystemEventArgs)
        ' Invoke clears the ListView on the form's thread.
        Me.Invoke(Sub()
                      ' ListViewをクリア 
                      lvwShortcutView.Items.Clear()
                  End Sub)
    End Sub
    'Form移動時
    Private Sub F010_Main_Move(sender As Object, e As EventArgs) Handles Me.Move
        ' Keeps an open toast attached to the form as it moves.
        If activeToast IsNot Nothing AndAlso Not activeToast.IsDisposed Then
            activeToast.UpdatePosition(Me) ' Formの移動に対応
        End If
    End Sub

    ' Formリサイズされたとき、パネルの幅が操作できなくならないよう必要であれば幅を調整する。
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' 幅を調整
        ResizeControl()

        If activeToast IsNot Nothing AndAlso Not activeToast.IsDisposed Then
            activeToast.UpdatePosition(Me) ' Formのリサイズ時も更新
        End If
    End Sub

    ''' <summary>
    ''' Runs only in the Normal window state. The left panel resets to 365 when the form is narrower
    ''' than the stored width or the panel has shrunk to the button plus splitter width.
    ''' </summary>
    Private Sub ResizeControl()
        If Me.WindowState <> FormWindowState.Normal Then Return

        ' Panel5(パネル)の幅を調整
        If Splitter1.Visible Then
            If (Me.Width <= leftWidth OrElse Panel5.Width <= BtnLeftView.Width + Splitter1.Width) Then
                leftWidth = 365 ' 最低幅にリセット
                Panel5.Width = leftWidth
            End If
        End If

        ' Panel11(ツリー)の幅を調整
        If Splitter2.Visible Then
            If leftWidth <= treeWidth Then
                ' A tree as wide as the left panel shrinks to 45% of its own width, for example
                ' 400 becomes 180.
                treeWidth = CType(treeWidth * 0.45, Integer)
                Panel11.Width = treeWidth
            Else
                If Panel11.Width <= BtnTreeView.Width + Splitter2.Width Then
                    ' A tree collapsed to button plus splitter width gets 45% of the left width,
                    ' for example 365 becomes 164.
                    treeWidth = CType(leftWidth * 0.45, Integer)
                    Panel11.Width = treeWidth
                End If
            End If
        End If
    End Sub

    Private Sub QuitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles QuitToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Watchers are disabled before any saving so the form's own XML and INI writes do not fire its
    ''' reload handlers. The "Global\" mutex name is shared across processes and sessions, which
    ''' serializes INI writes with other instances.
    ''' </summary>
    Private Sub Form1_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.FormClosing
        Dim xmlPath As String = Common1.getShortcutPath()
        Dim mutexName As String = "Global\MyAppIniMutex"
        Dim mutex As New Threading.Mutex(False, mutexName)

        shortcutWatcher.EnableRaisingEvents = False
        StopIniWatcher()

        Dim owned As Boolean = False
        Try
            ' If the mutex is not obtained within 5 seconds, nothing at all is saved, and it is
            ' not released either.
            owned = mutex.WaitOne(5000)
            If owned Then ' 5秒まで待機（環境に応じて調整）
                If File.Exists(currentMdFile) Then
                    ' The seed text file is never stored as the last opened file; its key is
                    ' removed instead.
                    If currentMdFile = Common1.getSeedTextPath Then
                        IniFileUtil.DelIniKey(IniFileUtil.GetIniPath(), "MD", "FilePath")
                    Else
                        IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "MD", "FilePath", currentMdFile)
                    End If
                Else
                    '存在しないパスならINIキーを削除しておく
                    IniFileUtil.DelIniKey(IniFileUtil.GetIniPath(), "MD", "FilePath")
                End If

                ' Directory is stored only when both the directory and the file exist. Otherwise
                ' the selected tree node's Tag is resolved upward to an existing folder. With no
                ' node selected, the previous Directory value stays.
                If Directory.Exists(currentMdDirectory) AndAlso File.Exists(currentMdFile) Then
                    IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "MD", "Directory", currentMdDirectory)
                Else
                    Dim tmpnode = TreeView1.SelectedNode
                    If tmpnode IsNot Nothing Then
                        Dim tmpvalue As Object = tmpnode.Tag
                        ' 存在しないフォルダを再帰的に上位で検証
                        tmpvalue = PathAscender.ResolveValidDirectory(tmpvalue, Nothing)
                        IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "MD", "Directory", tmpvalue)
                    End If
                End If

                ShortcutViewManager.Save(lvwShortcutView, xmlPath)

                '　左(開/閉)
                IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), Me.Name, "Left.Visible", If(BtnLeftView.Text = "<<<", "1", "0"))

                '　ツリー(開/閉)
                IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), Me.Name, "Tree.Visible", If(BtnTreeView.Text = "<<<", "1", "0")) '保存

                '　エディタ(開/閉)
                IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), Me.Name, "Editor.Visible", If(BtnEditorView.Text = "<<<", "1", "0"))

                ' Panels are reopened and the window normalized before SaveWinPos and the width
                ' writes, so the saved position and sizes describe the normal layout rather than a
                ' collapsed or maximized one.
                ChangeLeftView(True)
                ChangeEditorView(True) 'ステータスを通常に戻す（設定ファイル書き込みはしない）
                ChangeTreeView(True)
                Me.WindowState = FormWindowState.Normal

                WinPos.SaveWinPos(Me)
                ' Uses the same guard as ResizeControl: a tree not narrower than the left panel is
                ' saved as 45% of Panel11's width.
                If leftWidth <= treeWidth Then treeWidth = CType(Panel11.Width * 0.45, Integer)
                IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), Me.Name, "Editor.Width", leftWidth.ToString)
                IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), Me.Name, "Tree.Width", treeWidth.ToString)
                IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), Me.Name, "Shortcut.Height", pnlShortcut.Height.ToString)
                ' 文字列がある場合はシード
                If txtEditor.Text.Trim.Length > 0 Then
                    saveMdFile(Common1.getSeedTextPath, Nothing, Nothing)
                Else
                    'シードファイルは削除
                    File.Delete(Common1.getSeedTextPath)
                End If
            End If
        Finally
            ' Releases the mutex only when WaitOne succeeded, because ReleaseMutex throws for a
            ' thread that does not own it.
            If owned Then mutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Each change restarts the timer, so the preview is rebuilt only after typing pauses for one
    ''' timer interval.
    ''' </summary>
    Private Sub txtEditor_TextChanged(sender As Object, e As EventArgs) Handles txtEditor.TextChanged
        UpdateTimer.Stop()
        UpdateTimer.Start()
    End Sub

    Private Sub UpdateTimer_Tick(sender As Object, e As EventArgs) Handles UpdateTimer.Tick
        ' Stopping first makes each tick one-shot until the next text change.
        UpdateTimer.Stop()
        UpdateHtml()
        UpdateUndoRedoButtons()

    End Sub


    Private Sub UpdateHtml()
        ' HTML生成
        Dim fileTitle As String = ""
        ' With no current file, the title passed to MdToHtml is empty.
        If currentMdFile.Length > 0 Then
            fileTitle = Path.GetFileNameWithoutExtension(currentMdFile)
        End If

        MdToHtml(txtEditor.Text, fileTitle)
        ' Browser and print commands are disabled only for completely empty text; whitespace still
        ' enables them.
        If txtEditor.Text = "" Then
            tsbOpenBrowser.Enabled = False
            OpenBrowserToolStripMenuItem.Enabled = False
            PrintToolStripMenuItem.Enabled = False
        Else
            tsbOpenBrowser.Enabled = True
            OpenBrowserToolStripMenuItem.Enabled = True
            PrintToolStripMenuItem.Enabled = True
        End If

    End Sub

    ' すべてのアクティブメニューを閉じるメソッド
    Private Sub CloseAllMenus()
        ' Closes the tracked context menu, the three fixed context menus and any open top-level
        ' drop-down of MenuStrip1.
        If currentContextMenu IsNot Nothing AndAlso currentContextMenu.Visible Then
            currentContextMenu.Close()
        End If

        If ContextMenuStrip1.Visible Then ContextMenuStrip1.Close()
        If ContextMenuStrip2.Visible Then ContextMenuStrip2.Close()
        If TreeContextMenuStrip.Visible Then TreeContextMenuStrip.Close()

        For Each item As ToolStripItem In Me.MenuStrip1.Items
            If TypeOf item Is ToolStripDropDownItem Then
                Dim menuItem As ToolStripDropDownItem = DirectCast(item, ToolStripDropDownItem)
                If menuItem.DropDown.Visible Then
                    menuItem.DropDown.Close()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' about:, data: and the local.mdview host stay inside the WebView. Any other URL goes to
    ''' OpenExternalUrl, and navigation is cancelled only when that call opened it externally.
    ''' </summary>
    Private Sub WebView21_NavigationStarting(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NavigationStartingEventArgs)
        Dim targetUrl As String = e.Uri
        If String.IsNullOrWhiteSpace(targetUrl) Then Return

        ' アプリ内部で扱うスキームはそのまま通す
        If targetUrl.StartsWith("about:", StringComparison.OrdinalIgnoreCase) _
    OrElse targetUrl.StartsWith("data:", StringComparison.OrdinalIgnoreCase) _
    OrElse targetUrl.StartsWith("https://local.mdview/", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        If OpenExternalUrl(targetUrl) Then
            e.Cancel = True
        End If
    End Sub

    Private Sub WebView21_NewWindowRequested(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NewWindowRequestedEventArgs)
        ' 新規ウィンドウ要求（target=_blank）はブラウザで開く
        If OpenExternalUrl(e.Uri) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for an absolute http or https URL that was started through the shell.
    ''' Relative URLs and other schemes return False without any message; a launch failure shows an
    ''' error and returns False.
    ''' </summary>
    Private Function OpenExternalUrl(url As String) As Boolean
        Dim targetUri As Uri = Nothing
        If Not Uri.TryCreate(url, UriKind.Absolute, targetUri) Then Return False

        Dim scheme = targetUri.Scheme.ToLowerInvariant()
        If Not (scheme = Uri.UriSchemeHttp OrElse scheme = Uri.UriSchemeHttps) Then
            Return False
        End If

        Try
            ' UseShellExecute must be True for a URL to open in the default browser, because .NET
            ' Core defaults it to False.
            Process.Start(New ProcessStartInfo(targetUri.AbsoluteUri) With {.UseShellExecute = True})
            Return True
        Catch ex As Exception
            ShowError("リンクを開けませんでした。", ex)
            Return False
        End Try
    End Function

    Private Function BuildBodyHtml(markdownText As String, Optional isForBrowser As Boolean = False) As String
        Dim html As String = Markdig.Markdown.ToHtml(markdownText, _pipeline)

        'Codeの種別名出力
        Dim codePattern As String = "<pre><code(?<attributes>[^>]*)>(?<code>.*?)</code></pre>"
        Dim codeEvaluator As New MatchEvaluator(
            Function(m As Match) As String
                Dim attr As String = m.Groups("attributes").Value
                Dim codeContent As String = m.Groups("code").Value
                Dim language As String = "Code" ' デフォルト言語

                ' 言語指定があれば処理（class="language-c#" 形式）
                Dim langMatch As Match = Regex.Match(attr, "\blanguage-([a-zA-Z0-9_+#.-]+)", RegexOptions.IgnoreCase)
                If langMatch.Success Then
                    language = GetCodeLanguageDisplayName(langMatch.Groups(1).Value)
                End If

                ' HTMLの組み立て
                Dim sb As New StringBuilder()
                sb.AppendLine("<div class=""code-block"">")
                sb.AppendLine("  <div class=""code-header"">")
                sb.AppendLine($"    <span class=""code-language"">{language}</span>")
                sb.AppendLine("    <button type=""button"" class=""copy-button"" title=""コードをコピー"" aria-label=""コードをコピー"">📋 Copy</button>")
                sb.AppendLine("  </div>")
                ' The original attributes and the code content, already HTML-escaped by Markdig,
                ' are reinserted unchanged so highlighting classes still apply.
                sb.AppendLine($"  <pre><code{attr}>{codeContent}</code></pre>")
                sb.AppendLine("</div>")
                Return sb.ToString()
            End Function
        )

        ' 正規表現置換実行（Singleline + IgnoreCase）
        Dim str As String = Regex.Replace(html, codePattern, codeEvaluator, RegexOptions.Singleline Or RegexOptions.IgnoreCase)

        ' videoタグ生成処理（コードブロック処理後に実行）
        Dim videoPattern As String = "<img\s+[^>]*src=""([^""]+\.(?:mp4|webm|ogv|mov))""[^>]*>"
        ' An image reference to a video file becomes a player, for example ![](clip.mp4) turns
        ' into <video controls src="clip.mp4">. The alt text is dropped.
        str = System.Text.RegularExpressions.Regex.Replace(str, videoPattern, "<video controls src=""$1""></video>", RegexOptions.IgnoreCase)

        ' 【audioタグ生成】 mp3,wav,ogg等の音声ファイルを再生
        Dim audioPattern As String = "<img\s+[^>]*src=""([^""]+\.(?:mp3|wav|ogg|m4a|aac|flac))""[^>]*>"
        str = System.Text.RegularExpressions.Regex.Replace(str, audioPattern, "<div class=""audio-player""><audio controls src=""$1""></audio></div>", RegexOptions.IgnoreCase)

        ' img.src の書き換え（相対パス ./image.png ../image.png をローカルホストに置き換え）
        str = System.Text.RegularExpressions.Regex.Replace(str, "src=""((?:\.{1,2}/)?[^""/]+?\.(?:png|jpg|jpeg|gif|webp|svg|avif|apng|bmp|ico))""", "src=""https://local.mdview/$1""", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return str
    End Function
End Class
End Namespace
