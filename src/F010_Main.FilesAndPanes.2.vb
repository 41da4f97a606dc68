' Handles the main form's WebView2 right-click menu and its clipboard copies of text, HTML, images
' and links. It builds the base stylesheet for rendered Markdown pages, reads and writes the
' Markdown document with a detected encoding and line ending, toggles the left pane, tree pane and
' editor pane, and keeps a recent-files history. Shared form fields carry state between these
' parts. currentEncoding and currentEOL feed the status-bar labels, and leftWidth and treeWidth
' let a collapsed pane come back at its old width. isChangingText stops the history combo's
' handler from reacting while code sets its text. Picking a history entry runs readMdFile, then
' loads the tree, then calls addHistory, which rewrites the history file and calls loadHistory to
' refill the combo.
Imports System.IO
Imports System.Text

Namespace BRALATO
Partial Public Class F010_Main
    Inherits System.Windows.Forms.Form

    '---------------------------------------------------------------------------
    ' 定数
    '---------------------------------------------------------------------------

    Public Const APP_TITLE As String = "青空式 Markdown Viewer"

    '---------------------------------------------------------------------------
    ' クラス変数
    '---------------------------------------------------------------------------

    '現在表示している文書のパス
    '現在表示している文書の名称
    '文字コード
    '改行コード
    '最も基本になる，デフォルトのエンコード
    '左側ビューの幅（最小化時に復元するために使用）
    '目次ビューの幅（最小化時に復元するために使用）
    'グローバルにコンテクストメニューを保持
    'テキストの初期読み込み中判定用フラグ

    '---------------------------------------------------------------------------
    ' WebView2 コンテキストメニュー
    '---------------------------------------------------------------------------
    Private Sub ShowWebViewContextMenu(
        x As Integer,
        y As Integer,
        hasSelection As Boolean,
        selectedText As String,
        selectedHtml As String,
        imgSrc As String,
        linkHref As String,
        hasContent As Boolean
    )
        '右クリックの手前で更新された選択文字列
        Dim selectedTextLocal As String = selectedText
        ' The Click lambdas below capture these locals, so each handler still uses this
        ' right-click's selection, image and link when it runs later.
        Dim selectedHtmlLocal As String = selectedHtml
        Dim imgSrcLocal As String = imgSrc
        Dim linkHrefLocal As String = linkHref

        Dim menu As New ContextMenuStrip()
        ' Every right-click builds a fresh menu; the field always refers to the latest one, and
        ' the one it held before is disposed.
        currentContextMenu?.Dispose()
        currentContextMenu = menu

        ' The theme is chosen from the effective dark-mode state when the menu opens, so a theme
        ' change shows on the next right-click.
        AppThemeUtil.ApplyThemeToContextMenu(
            menu,
            AppThemeUtil.IsEffectiveDark()
        )

        ' テキスト選択がある場合に「コピー」
        If hasSelection Then
            ' Copy is offered only when the page reported a selection.
            Dim copyItem As New ToolStripMenuItem("コピー")
            AddHandler copyItem.Click,
                Sub(sender2 As Object, e2 As EventArgs)
                    Try
                        ' With selection HTML available, the clipboard gets both the HTML Format
                        ' block and plain Unicode text, so rich-text targets receive markup and
                        ' plain editors receive text. Otherwise it gets text alone.
                        If Not String.IsNullOrEmpty(selectedHtmlLocal) Then
                            Dim htmlFormat As String =
                                BuildClipboardHtmlFormat(selectedHtmlLocal)
                            Dim dataObj As New DataObject()
                            dataObj.SetData(DataFormats.Html, htmlFormat)
                            dataObj.SetData(DataFormats.UnicodeText, selectedTextLocal)
                            ' Passing True asks the clipboard to keep the data after this
                            ' application exits.
                            Clipboard.SetDataObject(dataObj, True)
                        Else
                            Clipboard.SetText(selectedTextLocal)
                        End If
                    Catch ex As Exception
                    End Try
                End Sub
            menu.Items.Add(copyItem)
        End If

        ' 画像を右クリックした場合に「画像をコピー」を追加
        If Not String.IsNullOrEmpty(imgSrcLocal) Then
            ' The image item appears only for a non-empty image source. Its click starts the async
            ' CopyImageFromWebView, and the menu does not wait for it.
            Dim copyImgItem As New ToolStripMenuItem("画像をコピー")
            AddHandler copyImgItem.Click,
                Sub(sender3 As Object, e3 As EventArgs)
                    CopyImageFromWebView(imgSrcLocal)
                End Sub
            menu.Items.Add(copyImgItem)
        End If

        If Not String.IsNullOrEmpty(linkHrefLocal) Then
            ' Copies the link's href exactly as the page reported it. Any clipboard exception is
            ' caught and dropped, so a failed copy shows nothing.
            Dim copyLinkItem As New ToolStripMenuItem("リンクアドレスをコピー")
            AddHandler copyLinkItem.Click,
                Sub(sender4 As Object, e4 As EventArgs)
                    Try
                        Clipboard.SetText(linkHrefLocal)
                    Catch ex As Exception
                    End Try
                End Sub
            menu.Items.Add(copyLinkItem)
        End If

        ' コンテンツがある場合に「印刷」「すべて選択」を追加
        If hasContent Then
            ' 既に項目がある場合はセパレータ
            If menu.Items.Count > 0 Then
                ' A separator is added only when the copy items came first, so the menu never
                ' starts with a separator.
                menu.Items.Add(New ToolStripSeparator())
            End If
            Dim printItem As New ToolStripMenuItem("印刷")
            AddHandler printItem.Click,
                Sub(sender2 As Object, e2 As EventArgs)
                    PrintCurrentDocument()
                End Sub
            menu.Items.Add(printItem)

            Dim selectAllItem As New ToolStripMenuItem("すべて選択")
            AddHandler selectAllItem.Click,
                Sub(sender2 As Object, e2 As EventArgs)
                    ' Select-all runs inside the page through execCommand, and the returned task
                    ' is not awaited.
                    WebView21.ExecuteScriptAsync("document.execCommand('selectAll')")
                End Sub
            menu.Items.Add(selectAllItem)
        End If

        ' With no selection, image, link or content, nothing is shown. The field still holds this
        ' empty menu, which the next right-click disposes.
        If menu.Items.Count = 0 Then
            Return
        End If

        ' PerMonitorV2 環境の場合，表示スケーリング比を掛けて補正する
        Dim scale As Single =
            WebView21.DeviceDpi / 96.0F
        ' x and y arrive in page units and are scaled by the control's DPI before PointToScreen.
        ' At 144 DPI the scale is 1.5, so (100, 40) becomes client point (150, 60).
        Dim clientPoint As New Point(
            CInt(x * scale),
            CInt(y * scale)
        )
        Dim screenPoint As Point =
            WebView21.PointToScreen(clientPoint)

        menu.Show(screenPoint)
    End Sub

    '---------------------------------------------------------------------------
    ' WebView2 印刷
    '---------------------------------------------------------------------------
    Private Async Sub PrintCurrentDocument()
        ' window.print opens the page's own print dialog. As an Async Sub, the menu click returns
        ' without waiting for the script.
        Await WebView21.CoreWebView2.ExecuteScriptAsync("window.print()")
    End Sub

    '---------------------------------------------------------------------------
    ' WebView2 選択範囲のクリップボード対応HTML構築
    ' Windows Clipboard API の "HTML Format" ヘッダーを付与する
    '---------------------------------------------------------------------------
    Private Function BuildClipboardHtmlFormat(ByVal htmlFragment As String) As String
        ' StartHTML and StartFragment are fixed numbers. EndHTML and EndFragment are filled in
        ' later as eight-digit values, so the header length does not depend on them. With CRLF
        ' newlines the header is 13+20+18+24+22 = 97 characters, which matches StartHTML.
        Dim header As String =
            "Version:0.9" & Environment.NewLine &
            "StartHTML:00000097" & Environment.NewLine &
            "EndHTML:{0}" & Environment.NewLine &
            "StartFragment:00000129" & Environment.NewLine &
            "EndFragment:{1}" & Environment.NewLine

        ' htmlHead is 32 ASCII characters, so the fragment starts at 97 + 32 = 129, matching the
        ' fixed StartFragment value.
        Dim htmlHead As String = "<html><body><!--StartFragment-->"
        Dim htmlFoot As String = "<!--EndFragment--></body></html>"
        Dim fullHtml As String = htmlHead & htmlFragment & htmlFoot

        ' Offsets count from the start of the formatted header, in UTF-8 bytes.
        Dim headerLength As Integer = String.Format(header, "00000000", "00000000").Length
        ' Formatting with eight zeros gives the same length as the final D8 values while those
        ' stay below 100,000,000. For the fragment "<b>é</b>" (9 UTF-8 bytes), EndFragment = 97 +
        ' 32 + 9 = 138, and EndHTML adds the 32-byte foot to reach 170.
        Dim endFragment As Integer = headerLength + Encoding.UTF8.GetByteCount(htmlHead & htmlFragment)

        ' EndHTML counts the UTF-8 bytes of the whole html block after the header. The returned
        ' string is the header followed by that block.
        Return String.Format(header, (headerLength + Encoding.UTF8.GetByteCount(fullHtml)).ToString("D8"), endFragment.ToString("D8")) & fullHtml
    End Function

    '---------------------------------------------------------------------------
    ' WebView2 選択範囲のクリップボード対応HTMLフォーマット形式構築
    '---------------------------------------------------------------------------
    Private Function ConvertToHtmlClipboardFormat(htmlBody As String) As String

        ' All four offsets are placeholders here, each forced to eight digits, so a header built
        ' with zeros has the same length as the final one.
        Dim header As String = "Version:0.9" & Environment.NewLine &
                       "StartHTML:{0:00000000}" & Environment.NewLine &
                       "EndHTML:{1:00000000}" & Environment.NewLine &
                       "StartFragment:{2:00000000}" & Environment.NewLine &
                       "EndFragment:{3:00000000}" & Environment.NewLine

        Dim startFragment As String = "<!--StartFragment-->"
        Dim endFragment As String = "<!--EndFragment-->"
        ' The markers wrap htmlBody directly. The fragment offsets found below are the end of the
        ' start marker and the beginning of the end marker.
        Dim fullHtml As String = "<html><body>" & startFragment & htmlBody & endFragment & "</body></html>"

        ' 仮の座標を入れてヘッダの長さを確定させる
        Dim dummyHeader As String = String.Format(header, 0, 0, 0, 0)
        Dim fullContent As String = dummyHeader & fullHtml

        Dim startHTML As Integer = dummyHeader.Length
        ' IndexOf finds the start marker before the body, so startFragPos is just past it. These
        ' positions are character counts, which equal byte counts for the ASCII parts.
        Dim startFragPos As Integer = fullContent.IndexOf(startFragment) + startFragment.Length
        Dim endFragPos As Integer = fullContent.IndexOf(endFragment)
        Dim endHTML As Integer = fullContent.Length

        ' 本番座標で書き直し
        ' Offsets count UTF-8 bytes; everything but the body is ASCII, so the body's extra bytes
        ' are added to the offsets after it.
        Dim extraBytes As Integer = Encoding.UTF8.GetByteCount(htmlBody) - htmlBody.Length
        ' For htmlBody "é", extraBytes = 2 - 1 = 1. StartHTML is 97, StartFragment is 97 + 12 + 20
        ' = 129, EndFragment is 130 + 1 = 131, and EndHTML is 162 + 1 = 163.
        Return String.Format(header, startHTML, endHTML + extraBytes, startFragPos, endFragPos + extraBytes) & fullHtml
    End Function

    '---------------------------------------------------------------------------
    ' WebView2 コンテキストメニュー - 画像をコピー
    '---------------------------------------------------------------------------
    Private Async Sub CopyImageFromWebView(imgSrc As String)
        Try
            ' Serializing to JSON turns the source into a quoted, escaped JavaScript string
            ' literal. Quotes or backslashes in the URL therefore stay inside the literal.
            Dim jsSrc As String = System.Text.Json.JsonSerializer.Serialize(imgSrc)

            ' The script fetches the image, reads it as a data URL, redraws it on a canvas and
            ' posts only the Base64 part of a PNG encoding as an 'imageBase64' message, so the
            ' bytes reaching .NET are PNG whatever format the page used. An Image load error
            ' yields null, and nothing is posted.
            Dim js As String =
                "(() => { " &
                "  return fetch(" & jsSrc & ").then(r=>r.blob()).then(b=>" &
                "    new Promise(res=>{const r=new FileReader();r.onloadend=()=>{" &
                "      const c=document.createElement('canvas');" &
                "      const im=new Image();" &
                "      im.onload=()=>{c.width=im.naturalWidth;c.height=im.naturalHeight;c.getContext('2d').drawImage(im,0,0);" &
                "      res(c.toDataURL('image/png').split(',')[1])};" &
                "      im.onerror=()=>res(null);im.src=r.result;" &
                "    };r.readAsDataURL(b);}));" &
                " })().then(d=>{if(d)window.chrome.webview.postMessage(JSON.stringify({type:'imageBase64',data:d}))})"

            Dim resultObj As Object =
                Await WebView21.CoreWebView2.ExecuteScriptAsync(js)

            ' ExecuteScriptAsync returns its result as JSON, so a null result arrives as the text
            ' "null" and a string arrives wrapped in double quotes. It does not wait for a Promise,
            ' which arrives as "{}": the PNG then comes as the 'imageBase64' message.
            Dim base64Raw As String = resultObj?.ToString()
            If String.IsNullOrEmpty(base64Raw) OrElse base64Raw = "null" OrElse base64Raw = "{}" Then
                Return
            End If

            ' Trim removes the JSON double quotes around a string result before Base64 decoding.
            ' Malformed Base64 throws and ends in the empty Catch.
            Dim base64Data As String = base64Raw.Trim(""""c)
            Dim imgBytes As Byte() =
                Convert.FromBase64String(base64Data)

            Dim bitmap As Bitmap
            ' The Bitmap is decoded from the memory stream and put on the clipboard while the
            ' stream is still open.
            Using ms As New MemoryStream(imgBytes)
                bitmap = New Bitmap(ms)
                Clipboard.SetImage(bitmap)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    '---------------------------------------------------------------------------
    ' Htmlヘッダーに書き込むcss
    '---------------------------------------------------------------------------
    Private Function GetBaseCss() As String
        ' Builds the stylesheet text for the page header. Most colours come from CSS custom
        ' properties such as --bg-color and --table-border, which this text uses but does not
        ' define. The only input is IsTableStripeEnabled at call time, so a stripe setting change
        ' shows the next time the CSS is built.
        Dim sb As New StringBuilder()

        ' 基本設定
        sb.AppendLine("body {")
        sb.AppendLine("  background: var(--bg-color);")
        sb.AppendLine("  color: var(--text-color);")
        sb.AppendLine("  font-family: 'Segoe UI', sans-serif;")
        sb.AppendLine("  margin: 16px;")
        sb.AppendLine("}")

        ' border-box makes widths include padding and border, so the 100% widths below do not
        ' overflow their containers.
        sb.AppendLine("* {")
        sb.AppendLine("  box-sizing: border-box;")
        sb.AppendLine("}")

        sb.AppendLine(".markdown-body blockquote {")
        sb.AppendLine("  margin: 1em 0;")
        sb.AppendLine("  padding: 0.5em 1em;")
        sb.AppendLine("  color: var(--quote-text);")
        sb.AppendLine("  background-color: var(--quote-bg);")
        sb.AppendLine("  border-left: 4px solid var(--quote-border);")
        sb.AppendLine("  border-radius: 0 6px 6px 0;")
        sb.AppendLine("}")

        ' Removing the outer margins of the first and last children leaves the blockquote padding
        ' alone to set the inner spacing.
        sb.AppendLine(".markdown-body blockquote > :first-child {")
        sb.AppendLine("  margin-top: 0;")
        sb.AppendLine("}")

        sb.AppendLine(".markdown-body blockquote > :last-child {")
        sb.AppendLine("  margin-bottom: 0;")
        sb.AppendLine("}")

        ' 画像の拡大表示
        sb.AppendLine(".markdown-body img {")
        sb.AppendLine("  max-width: 100%;")
        sb.AppendLine("  height: auto;")
        sb.AppendLine("  cursor: zoom-in;")
        sb.AppendLine("}")
        sb.AppendLine("")
        ' 拡大表示時にスクロールバーを消す
        sb.AppendLine("body.image-overlay-open {")
        sb.AppendLine("  overflow: hidden;")
        sb.AppendLine("}")
        sb.AppendLine("")
        ' オーバーレイ
        sb.AppendLine("#img-overlay {")
        sb.AppendLine("  position: fixed;")
        sb.AppendLine("  inset: 0;")
        sb.AppendLine("  z-index: 2147483647;")
        sb.AppendLine("  display: flex;")
        sb.AppendLine("  align-items: center;")
        sb.AppendLine("  justify-content: center;")
        sb.AppendLine("  padding: 24px;")
        sb.AppendLine("  background: rgba(0, 0, 0, 0.82);")
        sb.AppendLine("  opacity: 0;")
        sb.AppendLine("  visibility: hidden;")
        sb.AppendLine("  pointer-events: none;")
        sb.AppendLine("  cursor: zoom-out;")
        sb.AppendLine("  transition: opacity 0.15s ease, visibility 0.15s ease;")
        sb.AppendLine("}")
        sb.AppendLine("")
        sb.AppendLine("#img-overlay.show {")
        sb.AppendLine("  opacity: 1;")
        sb.AppendLine("  visibility: visible;")
        sb.AppendLine("  pointer-events: auto;")
        sb.AppendLine("}")
        sb.AppendLine("")
        ' オーバーレイの画像
        sb.AppendLine("#img-overlay img {")
        sb.AppendLine("  display: block;")
        sb.AppendLine("  max-width: 100%;")
        sb.AppendLine("  max-height: 100%;")
        sb.AppendLine("  width: auto;")
        sb.AppendLine("  height: auto;")
        sb.AppendLine("  object-fit: contain;")
        sb.AppendLine("  cursor: zoom-out;")
        sb.AppendLine("  box-shadow: 0 8px 32px rgba(0, 0, 0, 0.45);")
        sb.AppendLine("}")

        ' テーブル設定
        Dim tableStripeEnabled As Boolean =
            IsTableStripeEnabled()

        ' コンテンツ幅に基づいて表を描画する
        sb.AppendLine(".markdown-body table {")
        sb.AppendLine("  display: block;")
        sb.AppendLine("  width: max-content;")
        sb.AppendLine("  max-width: 100%;")
        sb.AppendLine("  margin: 1em 0;")
        sb.AppendLine("  overflow-x: auto;")
        sb.AppendLine("  border-collapse: collapse;")
        sb.AppendLine("  border-spacing: 0;")
        sb.AppendLine("  color: var(--table-text);")
        sb.AppendLine("}")

        ' セルの外枠線と余白を設定する
        sb.AppendLine(".markdown-body th,")
        sb.AppendLine(".markdown-body td {")
        sb.AppendLine("  padding: 6px 13px;")
        sb.AppendLine("  border: 1px solid var(--table-border);")
        sb.AppendLine("  text-align: left;")
        sb.AppendLine("  vertical-align: middle;")
        sb.AppendLine("  color: var(--table-text);")
        sb.AppendLine("}")

        ' ヘッダー行の設定
        sb.AppendLine(".markdown-body thead th {")
        sb.AppendLine("  font-weight: 600;")
        sb.AppendLine("  color: var(--table-header-text);")
        sb.AppendLine("  background-color: var(--table-header-bg);")
        sb.AppendLine("}")

        ' ボディ行の設定
        sb.AppendLine(".markdown-body tbody tr {")
        sb.AppendLine("  background-color: var(--table-row-bg);")
        sb.AppendLine("}")

        ' 偶数ボディ行の設定
        If tableStripeEnabled Then
            sb.AppendLine(".markdown-body tbody tr:nth-child(even) {")
            sb.AppendLine("  background-color: var(--table-row-alt-bg);")
            sb.AppendLine("}")
        End If

        sb.AppendLine(".markdown-body tbody td {")
        sb.AppendLine("  background-color: transparent;")
        sb.AppendLine("}")

        ' マウスが重なった行を目立たせる
        sb.AppendLine(".markdown-body tbody tr:hover {")
        sb.AppendLine("  background-color: rgba(100, 149, 237, 0.08);")
        sb.AppendLine("}")

        ' テーマ強制（Light / Dark 上書き）
        sb.AppendLine("html[data-theme='light'] body {")
        sb.AppendLine("  background: white !important;")
        sb.AppendLine("  color: black !important;")
        sb.AppendLine("}")

        sb.AppendLine("html[data-theme='dark'] body {")
        sb.AppendLine("  background: #1e1e1e !important;")
        sb.AppendLine("  color: #dddddd !important;")
        sb.AppendLine("}")

        sb.AppendLine("html[data-theme='dark'] a {")
        sb.AppendLine("  color: #4ea3ff !important;")
        sb.AppendLine("}")

        ' コードブロック
        sb.AppendLine(".code-block {")
        sb.AppendLine("  position: relative;")
        sb.AppendLine("  width: 100%;")
        sb.AppendLine("  margin: 1.2em 0;")
        sb.AppendLine("  overflow: hidden;")
        sb.AppendLine("  border: 1px solid var(--code-border);")
        sb.AppendLine("  border-radius: 9px;")
        sb.AppendLine("  background: var(--quote-bg);")
        sb.AppendLine("  box-shadow: 0 1px 2px rgba(0, 0, 0, 0.06);")
        sb.AppendLine("}")

        sb.AppendLine(".code-block:hover {")
        sb.AppendLine("  border-color: var(--btn-border);")
        sb.AppendLine("  box-shadow: 0 2px 8px rgba(0, 0, 0, 0.10);")
        sb.AppendLine("}")

        ' Flex with space-between puts the language label at the left and the copy button at the
        ' right of each code header.
        sb.AppendLine(".code-header {")
        sb.AppendLine("  display: flex;")
        sb.AppendLine("  align-items: center;")
        sb.AppendLine("  justify-content: space-between;")
        sb.AppendLine("  min-height: 38px;")
        sb.AppendLine("  padding: 5px 8px 5px 12px;")
        sb.AppendLine("  border-bottom: 1px solid var(--code-border);")
        sb.AppendLine("  background: var(--btn-bg);")
        sb.AppendLine("  color: var(--btn-text);")
        sb.AppendLine("  user-select: none;")
        sb.AppendLine("}")

        ' A long language name is cut with an ellipsis on one line instead of pushing the copy
        ' button away.
        sb.AppendLine(".code-language {")
        sb.AppendLine("  overflow: hidden;")
        sb.AppendLine("  color: var(--btn-text);")
        sb.AppendLine("  font-family: 'Segoe UI', sans-serif;")
        sb.AppendLine("  font-size: 0.78rem;")
        sb.AppendLine("  font-weight: 600;")
        sb.AppendLine("  line-height: 1;")
        sb.AppendLine("  letter-spacing: 0.02em;")
        sb.AppendLine("  text-overflow: ellipsis;")
        sb.AppendLine("  white-space: nowrap;")
        sb.AppendLine("  opacity: 0.8;")
        sb.AppendLine("}")

        ' The copy button starts hidden and ignores clicks. It slides 2px into place when the code
        ' block is hovered or holds focus.
        sb.AppendLine(".copy-button {")
        sb.AppendLine("  flex: 0 0 auto;")
        sb.AppendLine("  margin-left: 12px;")
        sb.AppendLine("  padding: 4px 10px;")
        sb.AppendLine("  border: 1px solid transparent;")
        sb.AppendLine("  border-radius: 6px;")
        sb.AppendLine("  outline: none;")
        sb.AppendLine("  background: transparent;")
        sb.AppendLine("  color: var(--btn-text);")
        sb.AppendLine("  font-family: 'Segoe UI', sans-serif;")
        sb.AppendLine("  font-size: 0.78rem;")
        sb.AppendLine("  line-height: 1.4;")
        sb.AppendLine("  white-space: nowrap;")
        sb.AppendLine("  cursor: pointer;")
        sb.AppendLine("  opacity: 0;")
        sb.AppendLine("  visibility: hidden;")
        sb.AppendLine("  pointer-events: none;")
        sb.AppendLine("  transform: translateY(-2px);")
        sb.AppendLine("  transition:")
        sb.AppendLine("    opacity 0.15s ease,")
        sb.AppendLine("    visibility 0.15s ease,")
        sb.AppendLine("    transform 0.15s ease,")
        sb.AppendLine("    background-color 0.15s ease,")
        sb.AppendLine("    border-color 0.15s ease;")
        sb.AppendLine("}")

        ' focus-within also reveals the button when keyboard focus is anywhere inside the block.
        sb.AppendLine(".code-block:hover .copy-button,")
        sb.AppendLine(".code-block:focus-within .copy-button {")
        sb.AppendLine("  opacity: 1;")
        sb.AppendLine("  visibility: visible;")
        sb.AppendLine("  pointer-events: auto;")
        sb.AppendLine("  transform: translateY(0);")
        sb.AppendLine("}")

        sb.AppendLine(".copy-button:hover {")
        sb.AppendLine("  border-color: var(--btn-border);")
        sb.AppendLine("  background: var(--bg-color);")
        sb.AppendLine("}")

        sb.AppendLine(".copy-button:active {")
        sb.AppendLine("  transform: translateY(1px);")
        sb.AppendLine("}")

        ' A keyboard-focused button stays visible with a focus ring, even outside the hover rule.
        sb.AppendLine(".copy-button:focus-visible {")
        sb.AppendLine("  opacity: 1;")
        sb.AppendLine("  visibility: visible;")
        sb.AppendLine("  pointer-events: auto;")
        sb.AppendLine("  border-color: var(--link-color);")
        sb.AppendLine("  box-shadow: 0 0 0 2px rgba(9, 105, 218, 0.2);")
        sb.AppendLine("}")

        ' The pre scrolls sideways and drops its own border and background, so the code-block
        ' container supplies the frame.
        sb.AppendLine(".code-block pre {")
        sb.AppendLine("  display: block;")
        sb.AppendLine("  width: 100%;")
        sb.AppendLine("  margin: 0;")
        sb.AppendLine("  padding: 0;")
        sb.AppendLine("  overflow-x: auto;")
        sb.AppendLine("  border: 0;")
        sb.AppendLine("  border-radius: 0;")
        sb.AppendLine("  background: transparent;")
        sb.AppendLine("  box-shadow: none;")
        sb.AppendLine("  tab-size: 4;")
        sb.AppendLine("}")

        ' max-content width with a 100% minimum lets the code background span the full block while
        ' long lines scroll rather than wrap.
        sb.AppendLine(".code-block pre code {")
        sb.AppendLine("  display: block;")
        sb.AppendLine("  width: max-content;")
        sb.AppendLine("  min-width: 100%;")
        sb.AppendLine("  padding: 14px 16px;")
        sb.AppendLine("  border: 0;")
        sb.AppendLine("  font-family:")
        sb.AppendLine("    Consolas,")
        sb.AppendLine("    'Cascadia Code',")
        sb.AppendLine("    'Courier New',")
        sb.AppendLine("    monospace;")
        sb.AppendLine("  font-size: 0.92rem;")
        sb.AppendLine("  line-height: 1.55;")
        sb.AppendLine("}")

        sb.AppendLine("html[data-theme='dark'] .code-block {")
        sb.AppendLine("  box-shadow: 0 1px 3px rgba(0, 0, 0, 0.35);")
        sb.AppendLine("}")

        sb.AppendLine("html[data-theme='dark'] .code-block:hover {")
        sb.AppendLine("  box-shadow: 0 3px 10px rgba(0, 0, 0, 0.45);")
        sb.AppendLine("}")

        ' Users who ask for reduced motion get no transitions on the button or the block.
        sb.AppendLine("@media (prefers-reduced-motion: reduce) {")
        sb.AppendLine("  .copy-button,")
        sb.AppendLine("  .code-block {")
        sb.AppendLine("    transition: none;")
        sb.AppendLine("  }")
        sb.AppendLine("}")

        Return sb.ToString()
    End Function

    '---------------------------------------------------------------------------
    ' 文書の保存
    '---------------------------------------------------------------------------
    Private Sub saveMdFile(iPath1 As String, Optional iEncoding As Encoding = Nothing, Optional iEOL As String = Nothing)
        Dim saveData As String

        saveData = txtEditor.Text()
        ' A missing encoding falls back to defaultEncode, and a missing line ending falls back to
        ' the platform newline. Either way the chosen values are kept in the shared fields for the
        ' status bar.
        If iEncoding Is Nothing Then
            currentEncoding = defaultEncode
        Else
            currentEncoding = iEncoding
        End If
        If iEOL Is Nothing Then
            currentEOL = System.Environment.NewLine
        Else
            currentEOL = iEOL
        End If

        ' The order matters: CRLF becomes LF first, then lone CR, then every LF becomes
        ' currentEOL. With CRLF chosen, "a\r\nb\rc" becomes "a\nb\nc" and then "a\r\nb\r\nc".
        ' Doing lone CR first would turn each CRLF into two line breaks.
        saveData = saveData.Replace(System.Environment.NewLine, CStr(System.Convert.ToChar(10)))
        saveData = saveData.Replace(System.Convert.ToChar(13), System.Convert.ToChar(10))
        saveData = saveData.Replace(CStr(System.Convert.ToChar(10)), currentEOL)

        ' The whole file is rewritten in one call with the chosen encoding, and the status labels
        ' follow it.
        System.IO.File.WriteAllText(iPath1, saveData, currentEncoding)
        TslEncoding.Text = "ENC:" & TextEncodingUtils.getEncodName(currentEncoding)
        TslEOL.Text = "EOL:" & TextEncodingUtils.GetNewLineName(currentEOL)

    End Sub

    '---------------------------------------------------------------------------
    ' 文書の読み込み
    '---------------------------------------------------------------------------
    Private Sub readMdFile(iPath1 As String)
        Dim readData As String

        ' The encoding is detected first, because line-ending detection reads the file with it.
        ' Both results go to the shared fields and the status bar.
        currentEncoding = TextEncodingUtils.DetectEncoding(iPath1, defaultEncode)
        TslEncoding.Text = "ENC:" & TextEncodingUtils.getEncodName(currentEncoding)
        currentEOL = TextEncodingUtils.DetectNewLineType(iPath1, currentEncoding)
        TslEOL.Text = "EOL:" & TextEncodingUtils.GetNewLineName(currentEOL)

        Dim oldTxt As String

        Using targetstream As New System.IO.StreamReader(iPath1, currentEncoding)
            readData = targetstream.ReadToEnd()
            ' Any mix of CRLF, CR and LF is normalised to the platform newline for the editor. The
            ' file's own style is kept in currentEOL.
            readData = readData.Replace(System.Environment.NewLine, CStr(System.Convert.ToChar(10)))
            readData = readData.Replace(System.Convert.ToChar(13), System.Convert.ToChar(10))
            readData = readData.Replace(CStr(System.Convert.ToChar(10)), System.Environment.NewLine)
        End Using
        oldTxt = txtEditor.Text
        txtEditor.Text = readData
        txtEditor.AcceptChanges()
        ' 新しい文書を読み込んだらUndo/Redoをリセットする
        tsbUndo.Enabled = False
        tsbRedo.Enabled = False
        currentMdFile = iPath1
        currentMdDirectory = System.IO.Path.GetDirectoryName(iPath1)

        Dim docName As String

        'テンプレート名の場合は，ブランクにする
        If currentMdFile = Common1.getSeedTextPath() Then
            docName = ""
        Else
            docName = System.IO.Path.GetFileNameWithoutExtension(iPath1)
        End If

        ' The preview is rebuilt only when the loaded text differs from the editor's previous
        ' text. Reloading identical content skips MdToHtml.
        If txtEditor.Text <> oldTxt Then
            MdToHtml(txtEditor.Text, docName)
            txtEditor.SelectionLength = 0

        End If

    End Sub

    '---------------------------------------------------------------------------
    ' 左側プレビュービューの幅変更
    '---------------------------------------------------------------------------
    Private Sub BtnLeftView_Click(sender As Object, e As EventArgs)
        ' The button text stores the pane state: "<<<" means expanded, so a click collapses, and
        ' ">>>" means collapsed, so a click expands.
        If BtnLeftView.Text = "<<<" Then
            ChangeLeftView(False)
            Return
        End If
        ChangeLeftView(True)
    End Sub

    ''' <summary>
    ''' Collapsing saves Panel5's width into leftWidth and shrinks the panel to the button's width.
    ''' Expanding restores that width and shows the editor again only if the editor toggle shows
    ''' "&lt;&lt;&lt;".
    ''' </summary>
    Private Sub ChangeLeftView(iView As Boolean)
        If iView Then
            Splitter1.Visible = True
            If BtnEditorView.Text = "<<<" Then
                txtEditor.Visible = True
            End If
            Panel5.Width = leftWidth
            Panel6.Visible = True
            BtnLeftView.Text = "<<<"
            Return
        End If
        Splitter1.Visible = False
        txtEditor.Visible = False
        leftWidth = Panel5.Width
        Panel5.Width = BtnLeftView.Width
        Panel6.Visible = False
        BtnLeftView.Text = ">>>"
    End Sub

    Private Sub Panel5_Resize(sender As Object, e As EventArgs)
        ' The width is recorded only while the window is not minimized and the editor is visible.
        ' A collapsed or minimized size therefore never overwrites the width to restore.
        If Me.WindowState <> FormWindowState.Minimized AndAlso txtEditor.Visible Then
            leftWidth = Panel5.Width
        End If
    End Sub

    '---------------------------------------------------------------------------
    ' 目次ビューの幅変更
    '---------------------------------------------------------------------------
    Private Sub BtnTreeView_Click(sender As Object, e As EventArgs)
        If BtnTreeView.Text = "<<<" Then
            ChangeTreeView(False)
            Return
        End If
        ChangeTreeView(True)
    End Sub

    ''' <summary>
    ''' Collapsing the tree saves Panel11's width and hides the editor toggle. ChangeEditorView
    ''' likewise hides this toggle, so these buttons never leave both panes collapsed together.
    ''' </summary>
    Private Sub ChangeTreeView(iView As Boolean)
        If iView Then
            Splitter2.Visible = True
            Panel10.Visible = True
            Panel11.Width = treeWidth
            BtnTreeView.Text = "<<<"
            BtnEditorView.Visible = True
            Return
        End If
        Splitter2.Visible = False
        Panel10.Visible = False
        treeWidth = Panel11.Width
        Panel11.Width = BtnTreeView.Width
        BtnTreeView.Text = ">>>"
        BtnEditorView.Visible = False
    End Sub

    Private Sub Panel11_Resize(sender As Object, e As EventArgs)
        ' Width is recorded only when the editor is docked and Panel10 is shown. While the editor
        ' is collapsed, Panel11 fills the area and its width is not the width to restore.
        If Me.WindowState <> FormWindowState.Minimized AndAlso txtEditor.Dock <> DockStyle.None AndAlso Panel10.Visible Then
            treeWidth = Panel11.Width
        End If
    End Sub

    '---------------------------------------------------------------------------
    ' エディタビューの表示切替
    '---------------------------------------------------------------------------
    Private Sub BtnEditorView_Click(sender As Object, e As EventArgs)
        If BtnEditorView.Text = "<<<" Then
            ChangeEditorView(False)
            Return
        End If
        ChangeEditorView(True)
    End Sub

    ''' <summary>
    ''' Expanding re-docks Panel11 to the left at treeWidth with the editor filling the rest.
    ''' Collapsing undocks and hides the editor and sets Panel11 to Fill, so it takes the freed
    ''' space.
    ''' </summary>
    Private Sub ChangeEditorView(iView As Boolean)
        If iView Then
            Panel11.Dock = DockStyle.Left
            txtEditor.Dock = DockStyle.Fill
            Splitter2.Visible = True
            txtEditor.Visible = True
            Panel11.Width = treeWidth
            BtnEditorView.Text = "<<<"
            BtnTreeView.Visible = True
            Panel11.Dock = DockStyle.Left
            Return
        End If
        txtEditor.Dock = DockStyle.None
        Splitter2.Visible = False
        txtEditor.Visible = False
        BtnTreeView.Visible = False
        BtnEditorView.Text = ">>>"
        BtnTreeView.Visible = False
        Panel11.Dock = DockStyle.Fill
    End Sub

    '---------------------------------------------------------------------------
    ' 履歴選択時
    '---------------------------------------------------------------------------
    Private Sub CmbHistory_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' isChangingText is set while code writes CmbHistory.Text, so those writes do not reload
        ' the document.
        If Not isChangingText Then
            Dim selectedPath As String = CmbHistory.Text
            ' A path that no longer exists, including the blank first item, resets to an empty
            ' document with default encoding, the platform line ending and a plain title.
            If Not System.IO.File.Exists(selectedPath) Then
                currentMdFile = ""
                currentMdDirectory = ""
                txtEditor.Clear()
                currentEncoding = defaultEncode
                TslEncoding.Text = "ENC:" & TextEncodingUtils.getEncodName(currentEncoding)
                TslEOL.Text = "EOL:" & TextEncodingUtils.GetNewLineName(System.Environment.NewLine)
                MdToHtml("", "")
                Me.Text = APP_TITLE
                Return
            End If
            currentMdFile = selectedPath
            currentMdDirectory = System.IO.Path.GetDirectoryName(selectedPath)
            ' A trailing backslash is added to the directory before the tree is loaded from it.
            If Strings.Right(currentMdDirectory, 1) <> "\" Then
                currentMdDirectory &= "\"
            End If
            readMdFile(currentMdFile)
            If CBool(LoadTreeViewEx(currentMdDirectory)) Then
                TreeViewExpander.ExpandToPath(TreeView1, currentMdFile)
            End If
            Me.Text = System.IO.Path.GetFileNameWithoutExtension(currentMdFile) & " - " & APP_TITLE
            TreeViewScroller.ScrollTreeViewLeft(TreeView1)
            ' addHistory moves this file to the most recent position and refills the combo. The
            ' guard stops that refill and the text write from re-entering this handler.
            isChangingText = True
            addHistory(currentMdFile)
            CmbHistory.Text = currentMdFile
            isChangingText = False
        End If
    End Sub

    '---------------------------------------------------------------------------
    ' 履歴の読み込みプログラム
    '---------------------------------------------------------------------------
    Private Sub loadHistory()
        Dim histFile As String
        Dim cnt As Long
        Dim allLists As List(Of String)
        Dim eachList As String

        histFile = Common1.getHistoryPath()
        cnt = 0
        allLists = New List(Of String)

        If Not System.IO.File.Exists(histFile) Then
            Return
        End If

        ' The history file lists the oldest path first, so reversing it puts the newest entries at
        ' the top of the combo. The blank first item stands for no document.
        allLists.AddRange(System.IO.File.ReadAllLines(histFile, Common1.myEnc()))
        allLists.Reverse()

        '履歴設定
        CmbHistory.Items.Clear()
        CmbHistory.Items.Add("")

        ' Only existing files are counted, and the seed text is counted but not listed. The loop
        ' stops once the count passes 10, so at most eleven paths appear.
        For Each eachList In allLists
            If System.IO.File.Exists(eachList) Then
                cnt = cnt + 1
                ' 初期表示テキストとして設定されるテキストは，選択させない
                If eachList <> Common1.getSeedTextPath() Then
                    CmbHistory.Items.Add(eachList)
                    If cnt > 10 Then Exit For
                End If

            End If

        Next

        ' Restores the combo text to the current document without triggering the selection
        ' handler.
        isChangingText = True
        CmbHistory.Text = currentMdFile
        isChangingText = False

    End Sub

    '---------------------------------------------------------------------------
    ' 履歴に追加するルーチン
    '---------------------------------------------------------------------------
    Private Sub addHistory(iTargetPath As String)
        ' Rewrites the history so that iTargetPath becomes the last line. For a file holding A, B,
        ' C and target A, the kept list is C, B, reversed to B, C, and appending A gives B, C, A.
        Dim histFile As String
        Dim allLists As List(Of String)
        Dim adjLists As List(Of String)
        Dim cnt As Long
        Dim i As String

        histFile = Common1.getHistoryPath()
        allLists = New List(Of String)
        adjLists = New List(Of String)
        cnt = 0

        '初期状態を取り除く
        If iTargetPath = Common1.getSeedTextPath() Then
            Return
        End If

        If System.IO.File.Exists(histFile) Then
            allLists.AddRange(System.IO.File.ReadAllLines(histFile))
            allLists.Reverse()

            '最大１００件まで（今回のファイルと存在しないファイルは除く）
            For Each i In allLists
                If i <> iTargetPath Then
                    If System.IO.File.Exists(i) Then
                        adjLists.Add(i)
                        cnt = cnt + 1
                        If cnt > 99 Then Exit For
                    End If
                End If
            Next

            adjLists.Reverse()

            If System.IO.File.Exists(histFile) Then
                System.IO.File.Delete(histFile)
            End If

            System.IO.File.WriteAllLines(histFile, adjLists, Common1.myEnc())

        End If

        ' WriteAllLines ends each line with a newline, so the appended path starts its own line.
        ' When no history file existed, this creates it with the single path.
        System.IO.File.AppendAllText(histFile, iTargetPath, Common1.myEnc())

        loadHistory()

    End Sub

    '---------------------------------------------------------------------------
    ' ファイルメニュークリック時
    '---------------------------------------------------------------------------
    Private Sub FileToolStripMenuItem_DropDownOpening(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Draws a 2px black frame around Panel7. Using Width - 1 and Height - 1 keeps the right and
    ''' bottom edges inside the client area.
    ''' </summary>
    Private Sub Panel7_Paint(sender As Object, e As PaintEventArgs)
        'Panel7内の線を描画する

		Dim lineColor As Color = Color.Black
		' 線の太さ
		Dim lineWidth As Integer = 2

		' Panel7の枠の線を描画する
		Dim panelRect As New Rectangle(0, 0, Panel7.Width - 1, Panel7.Height - 1)
		Using pen As New Pen(lineColor, lineWidth)
			e.Graphics.DrawRectangle(pen, panelRect)
		End Using

	End Sub

    ''' <summary>
    ''' Draws the same 2px black frame around the menu strip, sized the same way.
    ''' </summary>
    Private Sub MenuStrip1_Paint(sender As Object, e As PaintEventArgs)
        'MenuStrip1内の線を描画する

		Dim lineColor As Color = Color.Black
		' 線の太さ
		Dim lineWidth As Integer = 2

		' MenuStrip1の枠の線を描画する
		Dim panelRect As New Rectangle(0, 0, MenuStrip1.Width - 1, MenuStrip1.Height - 1)
		Using pen As New Pen(lineColor, lineWidth)
			e.Graphics.DrawRectangle(pen, panelRect)
		End Using

	End Sub


End Class
End Namespace
