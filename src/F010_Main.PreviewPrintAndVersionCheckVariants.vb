' Drives the form's WebView2 preview, its printing and the startup update check.
' LoadMarkdownToWebView sets up the CoreWebView2 once, maps local folders to virtual host names,
' then either loads a full HTML page or posts only new body markup to the page already shown.
' PrintWebPage runs a script to close any image overlay before opening the browser print dialog.
' CheckVersionOnStartupAsync stops when auto-check is off in the INI file, when the named mutex
' already exists, or when the check cycle isn't due, and records the check time only after a
' successful check.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Web.WebView2.Core
Imports BRALATO.Common1

Namespace BRALATO
Partial Public Class F010_Main
    Inherits Form

#Region "WebView2ロード"

    ''' <summary>
    ''' WebView2が読み込まれた後の処理
    ''' </summary>
    Private Async Sub LoadMarkdownToWebView(mdText As String, Optional titleOverride As String = "")

        ' タイトル決定
        Dim pageTitle As String = If(titleOverride = "", MarkdownUtil.GetSafeHtmlTitle(txtEditor.Text, "無題", 60), titleOverride)

        ' Settings, handlers and script mappings are attached once, by the first call to resume
        ' after the await; a call that waited on the same start-up skips them. Later calls reuse
        ' the same CoreWebView2.
        If Not isInitialized Then
            Await WebView21.EnsureCoreWebView2Async()
        End If
        If Not isInitialized Then
            isInitialized = True

            ' 通常動作を抑制する設定（右クリック・ズーム・DevTools など）
            Dim cs = WebView21.CoreWebView2.Settings
            cs.AreDefaultContextMenusEnabled = False
            ' Browser shortcut keys stay enabled, while the context menu and developer tools are
            ' turned off.
            cs.AreBrowserAcceleratorKeysEnabled = True
            cs.AreDevToolsEnabled = False

            AddHandler WebView21.CoreWebView2.NavigationStarting,
                       AddressOf WebView21_NavigationStarting

            AddHandler WebView21.CoreWebView2.NewWindowRequested,
                      AddressOf WebView21_NewWindowRequested

            If Not String.IsNullOrEmpty(currentMdFile) Then
                ' MarkdownファイルのあるディレクトリをWebView2の仮想ホストにマッピング
                Dim mdDir As String = Path.GetDirectoryName(currentMdFile)
                If Directory.Exists(mdDir) Then
                    ' With Allow access, the page can request files from the Markdown file's
                    ' folder under the host name local.mdview, so image paths can point into that
                    ' folder.
                    WebView21.CoreWebView2.SetVirtualHostNameToFolderMapping(
                                        "local.mdview", mdDir, CoreWebView2HostResourceAccessKind.Allow)
                End If
            End If

            ' WebView内で使用するローカルのスクリプトのマッピング
            ' highlight
            WebView21.CoreWebView2.SetVirtualHostNameToFolderMapping(
                 HighlightJsManager.GetScriptVirtualHostName(),
                 HighlightJsManager.GetHighlightScriptRootPath(),
                 CoreWebView2HostResourceAccessKind.Allow)
            ' Themes get their own host name, separate from the highlight script folder mapped
            ' just above.
            WebView21.CoreWebView2.SetVirtualHostNameToFolderMapping(
            HighlightJsManager.GetThemeVirtualHostName(),
                HighlightJsManager.GetHighlightThemeRootPath(),
                CoreWebView2HostResourceAccessKind.Allow)
            '  MathJax
            WebView21.CoreWebView2.SetVirtualHostNameToFolderMapping(
                MathJaxManager.GetVirtualHostName(),
                MathJaxManager.GetRootPath(),
                CoreWebView2HostResourceAccessKind.Allow)

            '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            ' JS→VB のメッセージ受信を登録
            AddHandler WebView21.CoreWebView2.WebMessageReceived, AddressOf OnWebMessageReceived
            '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        End If

        ' The mapping is repeated on every call, so local.mdview points to the folder of whichever
        ' file is current, even after the one-time setup has run.
        If Not String.IsNullOrEmpty(currentMdFile) Then
            ' MarkdownファイルのあるディレクトリをWebView2の仮想ホストにマッピング
            Dim mdDir As String = Path.GetDirectoryName(currentMdFile)
            If Directory.Exists(mdDir) Then
                WebView21.CoreWebView2.SetVirtualHostNameToFolderMapping(
                    "local.mdview", mdDir, CoreWebView2HostResourceAccessKind.Allow)
            End If
        End If

        ' 初回、画像があった場合(HTML内の全部書き換え)
        Dim IsIncludeImage As Boolean = mdText.Contains("![")

        ' 必要な時だけHTML全体を書き換え
        If Not isHtmlInitialized OrElse IsIncludeImage Then

            ' WebView2にフルページを読み込ませる
            Dim html = BuildFullHtml(mdText, pageTitle, False)

            ' The tick comment makes each full-page string differ from the one before it, even
            ' when the Markdown is unchanged.
            Dim nowTick As String = "<!-- " & DateTime.Now.Ticks.ToString() & " -->"
            html &= nowTick
            WebView21.CoreWebView2.NavigateToString(html)
            ' Once a full page has loaded, later calls whose text has no image syntax only post
            ' the body.
            isHtmlInitialized = True

        Else
            ' すでに読み込まれている場合は、本文部分のみ差し替え
            Dim bodyHtml = BuildBodyHtml(mdText, False)
            ' The body markup reaches the page as a string web message; the page's own script must
            ' handle it.
            WebView21.CoreWebView2.PostWebMessageAsString(bodyHtml)

        End If

    End Sub

#End Region

#Region "WebView2の印刷"

    ''' <summary>
    ''' Errors are caught inside the method, because an Async Sub returns nothing a caller could
    ''' await or catch.
    ''' </summary>
    Private Async Sub PrintWebPage()

        Try

            If WebView21 Is Nothing OrElse WebView21.CoreWebView2 Is Nothing Then
                AppMessageBox.Show(
                            "WebView2 が初期化されていません。",
                            "印刷エラー",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' 画像オーバーレイを閉じてから印刷
            Await WebView21.CoreWebView2.ExecuteScriptAsync("if (typeof closeImageOverlay === 'function') closeImageOverlay();")

            ' The overlay script is awaited first; its typeof guard makes it do nothing on a page
            ' that has no closeImageOverlay.
            WebView21.CoreWebView2.ShowPrintUI(CoreWebView2PrintDialogKind.Browser)

        Catch ex As Exception
            ' The exception message is appended on a new line below the fixed text.
            AppMessageBox.Show(
                        "印刷中にエラーが発生しました。" & Environment.NewLine & ex.Message,
                        "印刷エラー",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)
        End Try

    End Sub

#End Region

#Region "最新バージョン お知らせ"

    ''' <summary>
    ''' 起動時の自動バージョンチェック
    ''' </summary>
    Private Async Function CheckVersionOnStartupAsync() As Task

        ' 自動チェックが無効なら何もしない
        If IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "VersionCheck", "AutoCheck", "1") = "0" Then
            ' A missing key reads as "1", so the check runs unless it is explicitly set to "0".
            Return
        End If

        Try
            Dim createdNew As Boolean
            ' The Global\ prefix puts the mutex in the machine-wide namespace, so createdNew is
            ' False whenever any session already holds one under this name.
            Using mutex As New Mutex(True, "Global\App_UpdateCheckMutex", createdNew)

                ' 他のインスタンスがチェック中なら何もしない
                If Not createdNew Then
                    Return
                End If

                ' チェック周期に達していなければ何もしない
                If Not UpdateHelper.IsVersionCheckDue(UpdateHelper.GetUpdateCycle()) Then
                    Return
                End If

                ' Only a True result counts as a completed check.
                Dim checkedOk As Boolean = Await CheckVectorUpdateAsync()

                If checkedOk Then
                    Try
                        ' A failure to write the timestamp is ignored, so it never reaches the
                        ' outer error message.
                        IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "VersionCheck", "LastCheckedAt", Now.ToString("yyyy/MM/dd HH:mm:ss"))
                    Catch ex As Exception
                    End Try
                End If

            End Using

        Catch ex As Exception
            ' Any other failure, including creating the mutex, is reported here rather than
            ' escaping to the caller.
            ShowError("バージョンチェック中にエラーが発生しました。", ex)
        End Try

    End Function

#End Region


End Class
End Namespace
