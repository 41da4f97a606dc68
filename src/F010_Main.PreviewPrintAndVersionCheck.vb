' Renders Markdown into the embedded WebView2 preview, prints that preview, copies an image out of
' it and checks a download page for a newer release. MdToHtml sets up the CoreWebView2 once,
' adding settings, navigation, new-window and web-message handlers and virtual host folder
' mappings. After that it either loads a full page or posts only the body HTML to the page already
' shown. PrintCurrentDocument and CopyImageFromWebView need that setup done first, and the copied
' image comes back as a web message. InitializeVersionCheckAsync guards CheckVectorUpdateAsync
' with an INI switch and a machine-wide mutex, and records the check time only when the check
' completes.
Option Strict On

Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Namespace BRALATO
Partial Public Class F010_Main
    Inherits Form

    ''' <summary>
    ''' Sequential layout keeps the fields in declared order when the structure is marshalled to
    ''' native code.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure FLASHWINFO
        Public cbSize As UInteger
        Public hwnd As IntPtr
        Public dwFlags As UInteger
        Public uCount As UInteger
        Public dwTimeout As UInteger
    End Structure

    ''' <summary>
    ''' Being an Async Sub, callers cannot await it. When no title is passed, one is derived from
    ''' the editor text, with "無題" as the fallback and 60 as the length limit.
    ''' </summary>
    Private Async Sub MdToHtml(iMarkdownText As String, Optional iTitle As String = "")
        Dim TitleStr = If(iTitle = "", MarkdownUtil.GetSafeHtmlTitle(txtEditor.Text, "無題", 60), iTitle)

        ' isInitialized is checked again after the await, so settings, handlers and host mappings
        ' are applied to the CoreWebView2 only once, even when a second render waited on the same
        ' start-up.
        If Not isInitialized Then
            Await WebView21.EnsureCoreWebView2Async(Nothing, Nothing) ' 初期化
        End If
        If Not isInitialized Then
            isInitialized = True
            Dim settings = WebView21.CoreWebView2.Settings
            settings.AreDefaultContextMenusEnabled = False
            settings.AreBrowserAcceleratorKeysEnabled = True
            settings.AreDevToolsEnabled = False

            ' ナビゲーション制御とリンクやCSS全般のDOM制御
            AddHandler WebView21.CoreWebView2.NavigationStarting, AddressOf WebView21_NavigationStarting
            AddHandler WebView21.CoreWebView2.NewWindowRequested, AddressOf WebView21_NewWindowRequested

            ' 仮想ホスト名を現在のMarkdown(.md)ファイルのあるフォルダに設定する
            If Not String.IsNullOrEmpty(currentMdFile) Then
                Dim folderDir As String = Path.GetDirectoryName(currentMdFile)
                If Directory.Exists(folderDir) Then
                    WebView21.CoreWebView2.SetVirtualHostNameToFolderMapping("local.mdview", folderDir, CoreWebView2HostResourceAccessKind.Allow)
                End If
            End If

            ' スクリプト(highlight.js)の格納フォルダを仮想ホスト名に設定する
            WebView21.CoreWebView2.SetVirtualHostNameToFolderMapping(HighlightJsManager.GetScriptVirtualHostName(), HighlightJsManager.GetHighlightScriptRootPath(), CoreWebView2HostResourceAccessKind.Allow)
            ' スタイル(Style.css)の格納フォルダを仮想ホスト名に設定する
            WebView21.CoreWebView2.SetVirtualHostNameToFolderMapping(HighlightJsManager.GetThemeVirtualHostName(), HighlightJsManager.GetHighlightThemeRootPath(), CoreWebView2HostResourceAccessKind.Allow)
            ' LaTeX描画用スクリプト(MathJax)の格納フォルダを仮想ホスト名に設定する
            WebView21.CoreWebView2.SetVirtualHostNameToFolderMapping(MathJaxManager.GetVirtualHostName(), MathJaxManager.GetRootPath(), CoreWebView2HostResourceAccessKind.Allow)

            ' JavaScriptでの総合イベントを受け取る。
            AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf OnWebMessageReceived
        End If

        ' 仮想ホスト名を現在のMarkdown(.md)ファイルのあるフォルダに設定する
        ' ※保存によって現在のファイルパスが更新されるため毎回MDtoHTML時に再設定する
        If Not String.IsNullOrEmpty(currentMdFile) Then
            Dim folderDir As String = Path.GetDirectoryName(currentMdFile)
            If Directory.Exists(folderDir) Then
                WebView21.CoreWebView2.SetVirtualHostNameToFolderMapping("local.mdview", folderDir, CoreWebView2HostResourceAccessKind.Allow)
            End If
        End If

        ' 画像が含まれている場合、画像の描画では.NET WebView2の CoreWebView2.SetVirtualHostNameToFolderMapping に依存しているため
        ' post方式が上書き更新の都度キャッシュが残るため、NavigateToStringで毎回フルHTML更新として対処する
        Dim isIncludeImage As Boolean = iMarkdownText.Contains("![")
        ' A full navigation happens on the first render and on every render whose text contains
        ' "![" (even inside a code block). Otherwise only the body is posted. For example, first
        ' render navigates, "# A" then posts, and "![x](a.png)" navigates again.
        If Not isHtmlInitialized OrElse isIncludeImage Then
            Dim FullHtml As String = BuildFullHtml(iMarkdownText, TitleStr, False)
            ' The tick count makes each navigated HTML string different from the previous one.
            Dim hiddenComments As String = "<!-- " & DateTime.Now.Ticks.ToString() & " -->"
            FullHtml += hiddenComments
            ' 1回目だけNavigate（HTML構造・CSS・JS を確立）
            WebView21.CoreWebView2.NavigateToString(FullHtml)
            ' Set once navigation is started, so later renders without images take the lighter
            ' post path.
            isHtmlInitialized = True
        Else
            ' 2回目以降は本文DOMだけ差し替え（軽い）
            Dim BodyHtml As String = BuildBodyHtml(iMarkdownText, False)
            ' The page's own script must listen for this string message and replace the body with
            ' it.
            WebView21.CoreWebView2.PostWebMessageAsString(BodyHtml)
        End If

    End Sub

    Private Sub PrintToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PrintToolStripMenuItem.Click
        PrintCurrentDocument()
    End Sub

    ' プレビュー表示を印刷する
    Private Async Sub PrintCurrentDocument()
        Try
            ' CoreWebView2 exists only after MdToHtml has awaited its initialization, so printing
            ' before the first render stops here.
            If WebView21 Is Nothing OrElse WebView21.CoreWebView2 Is Nothing Then
                AppMessageBox.Show("WebView2 が初期化されていません。", "印刷エラー", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' The typeof test avoids a script error when the page lacks the function. The call is
            ' awaited so the overlay is closed before the print UI opens.
            Await WebView21.CoreWebView2.ExecuteScriptAsync("if (typeof closeImageOverlay === 'function') closeImageOverlay();")

            ' 印刷ダイアログを表示
            WebView21.CoreWebView2.ShowPrintUI(CoreWebView2PrintDialogKind.Browser)

        Catch ex As Exception
            AppMessageBox.Show("印刷中にエラーが発生しました。" & Environment.NewLine & ex.Message, "印刷エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' 指定した画像をPNGのBase64に変換してホストへ送る（画像コピー用）
    Private Async Sub CopyImageFromWebView(imgSrc As String)
        Try
            ' JsonSerializer turns imgSrc into a quoted, escaped JavaScript string literal. The
            ' page redraws the image on a canvas and posts a PNG data URL tagged "imageBase64" for
            ' OnWebMessageReceived to handle. The async work finishes after ExecuteScriptAsync
            ' returns, so the Catch below sees only failures in starting the script.
            Dim script As String =
$"
(async () => {{
  const res = await fetch({JsonSerializer.Serialize(imgSrc)});
  const blob = await res.blob();
  const bitmap = await createImageBitmap(blob);
  const canvas = document.createElement('canvas');
  canvas.width = bitmap.width;
  canvas.height = bitmap.height;
  const ctx = canvas.getContext('2d');
  ctx.drawImage(bitmap, 0, 0);
  const dataUrl = canvas.toDataURL('image/png');
  window.chrome.webview.postMessage(JSON.stringify({{
    type: 'imageBase64',
    data: dataUrl
  }}));
}})();"

            Await WebView21.CoreWebView2.ExecuteScriptAsync(script)
        Catch ex As Exception
            AppMessageBox.Show("画像のコピーに失敗しました: " & ex.Message, APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' 自動バージョンチェックを行う
    Private Async Function InitializeVersionCheckAsync() As Task
        Try
            ' The default is "1", so only an explicit "0" turns the automatic check off.
            If IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "VersionCheck", "AutoCheck", "1") = "0" Then Exit Function

            Dim createdNew As Boolean
            ' A Global\ named mutex, requested with initial ownership. createdNew is False when
            ' another process already owns it.
            Dim mutex As New Threading.Mutex(True, "Global\App_UpdateCheckMutex", createdNew)
            Using mutex
                ' 同時実行を1つに制限する
                If Not createdNew Then
                    ' Leaving here disposes the handle without releasing it, which matches not
                    ' owning the mutex.
                    Exit Function
                End If

                ' Ownership is given back before Using closes the handle, also after an error, so
                ' the mutex is not left owned by this thread until it ends.
                Try
                    ' When the check is not due, nothing is recorded, and the Finally still
                    ' releases the mutex.
                    If UpdateHelper.IsVersionCheckDue(UpdateHelper.GetUpdateCycle()) Then
                        Dim checkCompleted As Boolean = Await CheckVectorUpdateAsync()
                        ' CheckVectorUpdateAsync returns False when the version text is missing or
                        ' cannot be parsed, so LastCheckedAt stays unchanged on those paths.
                        If checkCompleted Then
                            ' バージョン確認が完了した場合に確認日時を記録
                            Try
                                ' In a custom format string, "/" is replaced by the current
                                ' culture's date separator.
                                IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "VersionCheck", "LastCheckedAt", Now.ToString("yyyy/MM/dd HH:mm:ss"))
                            Catch ex As Exception
                                ' 無視して処理を終了します。
                            End Try
                        End If
                    End If
                Finally
                    mutex.ReleaseMutex()
                End Try
            End Using
        Catch ex As Exception
            ' Network or parsing exceptions from CheckVectorUpdateAsync reach this point after the
            ' Finally has released the mutex.
            ShowError("バージョンチェック中にエラーが発生しました。", ex)
        End Try
    End Function

    ' Vectorサイトのページを取得して最新のバージョンが公開されているか確認する
    Private Async Function CheckVectorUpdateAsync() As Task(Of Boolean)
        Dim vectorUrl As String = "https://www.vector.co.jp/soft/dl/winnt/writing/se527839.html"

        Dim html As String = Await UpdateHelper.GetVectorHtmlAsync(vectorUrl)
        ' Only the first tuple item, the version string, is used here.
        Dim versionInfo = UpdateHelper.ParseVersionAndDate(html)
        Dim verStr As String = versionInfo.Item1

        If String.IsNullOrWhiteSpace(verStr) Then
            AppMessageBox.Show("バージョン情報をHTMLから取得できませんでした。", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Dim vectorVer As Version = Nothing
        ' TryParse needs two to four numeric parts. "1.2.3" parses, while "1" or "v1.2" fail.
        If Not Version.TryParse(verStr, vectorVer) Then
            AppMessageBox.Show("バージョン文字列の解析に失敗しました。", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        If vectorVer <= My.Application.Info.Version Then Return True

        FlashTaskbar()
        Dim result As DialogResult = AppMessageBox.Show(
            $"新しいバージョン({verStr})が公開されているようです。" & Environment.NewLine & "Vectorのサイトを開きますか？",
            APP_TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Information)
        If result = DialogResult.Yes Then
            Try
                ' UseShellExecute must be True for a URL to open in the default browser instead of
                ' being started as an executable.
                Process.Start(New ProcessStartInfo(vectorUrl) With {.UseShellExecute = True})
            Catch ex As Exception
                ShowError("リンクを開けませんでした。", ex)
            End Try
        End If
        ' True is returned whether the user opens the page or not, so the check time is recorded
        ' in both cases.
        Return True
    End Function

End Class
End Namespace
