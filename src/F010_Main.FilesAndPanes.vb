' Hosts the main form's preview context menu, clipboard HTML building, preview stylesheet,
' Markdown file load and save, pane toggling and recent-file history. A right-click in the
' WebView2 preview arrives at ShowWebViewContextMenu, whose items write to the clipboard through
' ConvertToHtmlClipboardFormat or call back into the page. readMdFile and saveMdFile share the
' currentEncoding and currentEOL fields, which also drive the status bar labels. The three pane
' toggles use each button's text ("<<<" or ">>>") as their shown-or-collapsed state, and save the
' pane widths in leftWidth and treeWidth. Choosing a history entry loads the file, rewrites the
' history file and rebuilds the combo, with isChangingText guarding the re-entry this causes.
Imports System.Drawing.Text
Imports System.Text.Json
Imports System.Windows.Markup
Imports Markdig
Imports Markdig.Extensions.Tables
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Namespace BRALATO
Partial Public Class F010_Main
    Inherits System.Windows.Forms.Form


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
        ' The click lambdas below capture these locals, so each menu item acts on the values of
        ' the right-click that built it, not on any later selection.
        Dim selectedHtmlLocal As String = selectedHtml
        Dim imgSrcLocal As String = imgSrc
        Dim linkHrefLocal As String = linkHref

        Dim menu As New ContextMenuStrip()
        ' Every right-click builds a fresh menu; the field always refers to the latest one, and
        ' the one it held before is disposed.
        currentContextMenu?.Dispose()
        currentContextMenu = menu

        AppThemeUtil.ApplyThemeToContextMenu(
            menu,
            AppThemeUtil.IsEffectiveDark()
        )

        ' テキスト選択がある場合に「コピー」
        If hasSelection Then
            ' Added only when the page reported a selection. The copy writes HTML when the page
            ' also sent the selection's markup, and plain text otherwise.
            Dim copyItem As New ToolStripMenuItem("コピー")
            AddHandler copyItem.Click,
                Sub(sender2 As Object, e2 As EventArgs)
                    Try
                        ' Puts both HTML Format and Unicode text in one data object, so a rich
                        ' target can paste the formatted selection and a plain target gets the
                        ' text.
                        If Not String.IsNullOrEmpty(selectedHtmlLocal) Then
                            Dim htmlFormat As String =
                                ConvertToHtmlClipboardFormat(selectedHtmlLocal)
                            Dim dataObj As New DataObject()
                            dataObj.SetData(DataFormats.Html, htmlFormat)
                            dataObj.SetData(DataFormats.UnicodeText, selectedTextLocal)
                            ' Passing True asks Windows to keep the data on the clipboard after
                            ' this process exits. If the clipboard is busy, the exception is
                            ' swallowed and the copy does nothing.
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
            Dim copyImgItem As New ToolStripMenuItem("画像をコピー")
            AddHandler copyImgItem.Click,
                Sub(sender3 As Object, e3 As EventArgs)
                    CopyImageFromWebView(imgSrcLocal)
                End Sub
            menu.Items.Add(copyImgItem)
        End If

        If Not String.IsNullOrEmpty(linkHrefLocal) Then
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
                    ' Runs in the page and selects the whole rendered document. The returned task
                    ' is not awaited, so the menu closes without waiting for the script.
                    WebView21.ExecuteScriptAsync("document.execCommand('selectAll')")
                End Sub
            menu.Items.Add(selectAllItem)
        End If

        ' When nothing applies (no selection, image, link or content), no menu is shown. The new
        ' menu still stays in currentContextMenu until the next right-click disposes it.
        If menu.Items.Count = 0 Then
            Return
        End If

        ' PerMonitorV2 環境の場合，表示スケーリング比を掛けて補正する
        Dim clientPoint As New Point(
            CInt(x * scaleFactor),
            CInt(y * scaleFactor)
        )
        ' The page reports x and y in its own CSS pixels. Multiplying by scaleFactor turns them
        ' into control client pixels before they are mapped to screen coordinates, so the menu
        ' opens under the cursor on scaled displays.
        Dim screenPoint As Point =
            WebView21.PointToScreen(clientPoint)

        menu.Show(screenPoint)
    End Sub

    ''' <summary>
    ''' Returns a string in the Windows "HTML Format" clipboard layout: a header of byte offsets,
    ''' then the fragment wrapped in html and body tags and StartFragment/EndFragment comment
    ''' markers.
    ''' </summary>
    Private Function BuildClipboardHtmlFormat(htmlFragment As String) As String
        ' With CRLF line ends the formatted header is 13 + 20 + 18 + 24 + 22 = 97 characters, and
        ' the fragment starts 32 characters later, at 129.
        Dim htmlHeader =
            "Version:0.9" & vbCrLf &
            "StartHTML:00000097" & vbCrLf &
            "EndHTML:{0}" & vbCrLf &
            "StartFragment:00000129" & vbCrLf &
            "EndFragment:{1}" & vbCrLf

        Dim htmlPrefix As String = "<html><body><!--StartFragment-->"
        Dim htmlSuffix As String = "<!--EndFragment--></body></html>"

        Dim html As String = htmlPrefix & htmlFragment & htmlSuffix

        Dim startHtml As Integer = String.Format(htmlHeader, "00000000", "00000000").Length
        ' The fragment start is just past the start marker, and the fragment end is at the start
        ' of the end marker. Offsets count from the start of the header, in UTF-8 bytes.
        Dim startFragment As Integer = startHtml + html.IndexOf("<!--StartFragment-->") + "<!--StartFragment-->".Length
        Dim endFragment As Integer = startHtml + System.Text.Encoding.UTF8.GetByteCount(htmlPrefix & htmlFragment)
        Dim endHtml As Integer = startHtml + System.Text.Encoding.UTF8.GetByteCount(html)

        ' D8 pads both values to eight digits, the same width the zero-filled header used to find
        ' startHtml, so the offsets measured against it stay correct.
        Return String.Format(htmlHeader, endHtml.ToString("D8"), endFragment.ToString("D8")) & html
    End Function

    ''' <summary>
    ''' Builds the same clipboard layout as BuildClipboardHtmlFormat but uses Environment.NewLine in
    ''' the header and measures every offset on a dummy string instead of relying on fixed
    ''' constants. The copy menu item uses this one.
    ''' </summary>
    Private Function ConvertToHtmlClipboardFormat(htmlBody As String) As String
        Dim header =
            "Version:0.9" & Environment.NewLine &
            "StartHTML:{0:00000000}" & Environment.NewLine &
            "EndHTML:{1:00000000}" & Environment.NewLine &
            "StartFragment:{2:00000000}" & Environment.NewLine &
            "EndFragment:{3:00000000}" & Environment.NewLine

        Dim startMarker = "<!--StartFragment-->"
        Dim endMarker = "<!--EndFragment-->"

        Dim dummyFrag = "<html><body>" & startMarker & htmlBody & endMarker & "</body></html>"

        ' Formatting 0 with the "00000000" pattern gives eight zeros, so each field is as wide as
        ' it will be for any offset below 100,000,000.
        Dim dummyHeader = String.Format(header, 0, 0, 0, 0)
        Dim fullDummy = dummyHeader & dummyFrag

        Dim startHtml = dummyHeader.Length
        Dim startFrag = fullDummy.IndexOf(startMarker) + startMarker.Length
        Dim endFrag = fullDummy.IndexOf(endMarker)
        Dim endHtml = fullDummy.Length

        ' Each field is zero-padded to eight digits, so the header formatted with zeros has the
        ' same length as the final one, and all offsets can be measured on the dummy. Offsets count
        ' UTF-8 bytes, the encoding the clipboard keeps HTML Format in; everything but the body is
        ' ASCII, so the body's extra bytes are added to the offsets after it.
        Dim extraBytes = System.Text.Encoding.UTF8.GetByteCount(htmlBody) - htmlBody.Length
        ' Example with CRLF line ends and body "あい": the header is 97 characters and the fragment
        ' starts at 97 + 32 = 129. In characters the fragment ends at 131, but the body takes 6
        ' UTF-8 bytes instead of 2, so extraBytes is 4 and EndFragment becomes 135. EndHTML grows
        ' by the same 4.
        Return String.Format(header, startHtml, endHtml + extraBytes, startFrag, endFrag + extraBytes) & dummyFrag
    End Function

    ''' <summary>
    ''' Returns the stylesheet for the rendered Markdown preview. Most colours come from CSS custom
    ''' properties such as --bg-color and --table-border, which this string uses but does not
    ''' declare.
    ''' </summary>
    Private Function GetBaseCss() As String
        Dim css As New System.Text.StringBuilder()

        css.AppendLine("body {")
        css.AppendLine("  background: var(--bg-color);")
        css.AppendLine("  color: var(--text-color);")
        css.AppendLine("  font-family: 'Segoe UI', sans-serif;")
        css.AppendLine("  margin: 16px;")
        css.AppendLine("}")

        css.AppendLine("* {")
        css.AppendLine("  box-sizing: border-box;")
        css.AppendLine("}")

        ' The first and last children lose their outer margins so that the quote's own padding
        ' sets the gap at its top and bottom edges.
        css.AppendLine(".markdown-body blockquote {")
        css.AppendLine("  margin: 1em 0;")
        css.AppendLine("  padding: 0.5em 1em;")
        css.AppendLine("  color: var(--quote-text);")
        css.AppendLine("  background-color: var(--quote-bg);")
        css.AppendLine("  border-left: 4px solid var(--quote-border);")
        css.AppendLine("  border-radius: 0 6px 6px 0;")
        css.AppendLine("}")

        css.AppendLine(".markdown-body blockquote > :first-child {")
        css.AppendLine("  margin-top: 0;")
        css.AppendLine("}")

        css.AppendLine(".markdown-body blockquote > :last-child {")
        css.AppendLine("  margin-bottom: 0;")
        css.AppendLine("}")

        ' Images are scaled down to the column width. The zoom-in cursor goes with the
        ' #img-overlay rules below, which show an image full-window.
        css.AppendLine(".markdown-body img {")
        css.AppendLine("  max-width: 100%;")
        css.AppendLine("  height: auto;")
        css.AppendLine("  cursor: zoom-in;")
        css.AppendLine("}")

        css.AppendLine("")
        ' When this class is on body, the page behind the open overlay cannot scroll.
        css.AppendLine("body.image-overlay-open {")
        css.AppendLine("  overflow: hidden;")
        css.AppendLine("}")

        css.AppendLine("")
        ' The overlay is always in the layout but starts invisible and ignores the pointer.
        ' Visibility changes together with opacity, so the element only stops taking clicks once
        ' the fade-out ends.
        css.AppendLine("#img-overlay {")
        css.AppendLine("  position: fixed;")
        css.AppendLine("  inset: 0;")
        ' The largest 32-bit integer, which puts the overlay above any other stacked content in
        ' the page.
        css.AppendLine("  z-index: 2147483647;")
        css.AppendLine("  display: flex;")
        css.AppendLine("  align-items: center;")
        css.AppendLine("  justify-content: center;")
        css.AppendLine("  padding: 24px;")
        css.AppendLine("  background: rgba(0, 0, 0, 0.82);")
        css.AppendLine("  opacity: 0;")
        css.AppendLine("  visibility: hidden;")
        css.AppendLine("  pointer-events: none;")
        css.AppendLine("  cursor: zoom-out;")
        css.AppendLine("  transition: opacity 0.15s ease, visibility 0.15s ease;")
        css.AppendLine("}")

        css.AppendLine("")
        ' Adding the show class fades the overlay in and lets it take clicks. Removing the class
        ' reverses this.
        css.AppendLine("#img-overlay.show {")
        css.AppendLine("  opacity: 1;")
        css.AppendLine("  visibility: visible;")
        css.AppendLine("  pointer-events: auto;")
        css.AppendLine("}")

        css.AppendLine("")
        css.AppendLine("#img-overlay img {")
        css.AppendLine("  display: block;")
        css.AppendLine("  max-width: 100%;")
        css.AppendLine("  max-height: 100%;")
        css.AppendLine("  width: auto;")
        css.AppendLine("  height: auto;")
        css.AppendLine("  object-fit: contain;")
        css.AppendLine("  cursor: zoom-out;")
        css.AppendLine("  box-shadow: 0 8px 32px rgba(0, 0, 0, 0.45);")
        css.AppendLine("}")

        ' Read once per stylesheet build, so a change to the striping setting shows only after the
        ' CSS is generated again.
        Dim tableStripeEnabled As Boolean = IsTableStripeEnabled()

        ' Display block with overflow-x auto lets a table wider than the page scroll on its own
        ' instead of widening the whole document, while max-content keeps narrow tables from
        ' stretching to full width.
        css.AppendLine(".markdown-body table {")
        css.AppendLine("  display: block;")
        css.AppendLine("  width: max-content;")
        css.AppendLine("  max-width: 100%;")
        css.AppendLine("  margin: 1em 0;")
        css.AppendLine("  overflow-x: auto;")
        css.AppendLine("  border-collapse: collapse;")
        css.AppendLine("  border-spacing: 0;")
        css.AppendLine("  color: var(--table-text);")
        css.AppendLine("}")

        css.AppendLine(".markdown-body th,")
        css.AppendLine(".markdown-body td {")
        css.AppendLine("  padding: 6px 13px;")
        css.AppendLine("  border: 1px solid var(--table-border);")
        css.AppendLine("  text-align: left;")
        css.AppendLine("  vertical-align: middle;")
        css.AppendLine("  color: var(--table-text);")
        css.AppendLine("}")

        css.AppendLine(".markdown-body thead th {")
        css.AppendLine("  font-weight: 600;")
        css.AppendLine("  color: var(--table-header-text);")
        css.AppendLine("  background-color: var(--table-header-bg);")
        css.AppendLine("}")

        css.AppendLine(".markdown-body tbody tr {")
        css.AppendLine("  background-color: var(--table-row-bg);")
        css.AppendLine("}")

        ' The even-row rule is more specific than the plain row rule above it, so when it is
        ' present it wins on alternate rows.
        If tableStripeEnabled Then
            css.AppendLine(".markdown-body tbody tr:nth-child(even) {")
            css.AppendLine("  background-color: var(--table-row-alt-bg);")
            css.AppendLine("}")
        End If

        ' Cells stay transparent so that the row backgrounds (plain, striped or hover) show
        ' through them.
        css.AppendLine(".markdown-body tbody td {")
        css.AppendLine("  background-color: transparent;")
        css.AppendLine("}")

        ' Same specificity as the even-row rule but later in the sheet, so the hover tint also
        ' replaces the stripe on the row under the cursor.
        css.AppendLine(".markdown-body tbody tr:hover {")
        css.AppendLine("  background-color: rgba(100, 149, 237, 0.08);")
        css.AppendLine("}")

        ' When the html element carries data-theme, these !important rules replace the
        ' variable-based body colours set at the top.
        css.AppendLine("html[data-theme='light'] body {")
        css.AppendLine("  background: white !important;")
        css.AppendLine("  color: black !important;")
        css.AppendLine("}")

        css.AppendLine("html[data-theme='dark'] body {")
        css.AppendLine("  background: #1e1e1e !important;")
        css.AppendLine("  color: #dddddd !important;")
        css.AppendLine("}")

        css.AppendLine("html[data-theme='dark'] a {")
        css.AppendLine("  color: #4ea3ff !important;")
        css.AppendLine("}")

        ' Styles the wrapper around fenced code: a header row with the language label and a copy
        ' button, then the pre block.
        css.AppendLine(".code-block {")
        css.AppendLine("  position: relative;")
        css.AppendLine("  width: 100%;")
        css.AppendLine("  margin: 1.2em 0;")
        css.AppendLine("  overflow: hidden;")
        css.AppendLine("  border: 1px solid var(--code-border);")
        css.AppendLine("  border-radius: 9px;")
        css.AppendLine("  background: var(--quote-bg);")
        css.AppendLine("  box-shadow: 0 1px 2px rgba(0, 0, 0, 0.06);")
        css.AppendLine("}")

        css.AppendLine(".code-block:hover {")
        css.AppendLine("  border-color: var(--btn-border);")
        css.AppendLine("  box-shadow: 0 2px 8px rgba(0, 0, 0, 0.10);")
        css.AppendLine("}")

        css.AppendLine(".code-header {")
        css.AppendLine("  display: flex;")
        css.AppendLine("  align-items: center;")
        css.AppendLine("  justify-content: space-between;")
        css.AppendLine("  min-height: 38px;")
        css.AppendLine("  padding: 5px 8px 5px 12px;")
        css.AppendLine("  border-bottom: 1px solid var(--code-border);")
        css.AppendLine("  background: var(--btn-bg);")
        css.AppendLine("  color: var(--btn-text);")
        css.AppendLine("  user-select: none;")
        css.AppendLine("}")

        css.AppendLine(".code-language {")
        css.AppendLine("  overflow: hidden;")
        css.AppendLine("  color: var(--btn-text);")
        css.AppendLine("  font-family: 'Segoe UI', sans-serif;")
        css.AppendLine("  font-size: 0.78rem;")
        css.AppendLine("  font-weight: 600;")
        css.AppendLine("  line-height: 1;")
        css.AppendLine("  letter-spacing: 0.02em;")
        css.AppendLine("  text-overflow: ellipsis;")
        css.AppendLine("  white-space: nowrap;")
        css.AppendLine("  opacity: 0.8;")
        css.AppendLine("}")

        ' The copy button keeps its space in the header but stays invisible and ignores clicks
        ' until the rules below reveal it.
        css.AppendLine(".copy-button {")
        css.AppendLine("  flex: 0 0 auto;")
        css.AppendLine("  margin-left: 12px;")
        css.AppendLine("  padding: 4px 10px;")
        css.AppendLine("  border: 1px solid transparent;")
        css.AppendLine("  border-radius: 6px;")
        css.AppendLine("  outline: none;")
        css.AppendLine("  background: transparent;")
        css.AppendLine("  color: var(--btn-text);")
        css.AppendLine("  font-family: 'Segoe UI', sans-serif;")
        css.AppendLine("  font-size: 0.78rem;")
        css.AppendLine("  line-height: 1.4;")
        css.AppendLine("  white-space: nowrap;")
        css.AppendLine("  cursor: pointer;")
        css.AppendLine("  opacity: 0;")
        css.AppendLine("  visibility: hidden;")
        css.AppendLine("  pointer-events: none;")
        css.AppendLine("  transform: translateY(-2px);")
        css.AppendLine("  transition:")
        css.AppendLine("    opacity 0.15s ease,")
        css.AppendLine("    visibility 0.15s ease,")
        css.AppendLine("    transform 0.15s ease,")
        css.AppendLine("    background-color 0.15s ease,")
        css.AppendLine("    border-color 0.15s ease;")
        css.AppendLine("}")

        ' Revealed when the pointer is over the code block or focus is anywhere inside it, so
        ' keyboard users can reach the button as well.
        css.AppendLine(".code-block:hover .copy-button,")
        css.AppendLine(".code-block:focus-within .copy-button {")
        css.AppendLine("  opacity: 1;")
        css.AppendLine("  visibility: visible;")
        css.AppendLine("  pointer-events: auto;")
        css.AppendLine("  transform: translateY(0);")
        css.AppendLine("}")

        css.AppendLine(".copy-button:hover {")
        css.AppendLine("  border-color: var(--btn-border);")
        css.AppendLine("  background: var(--bg-color);")
        css.AppendLine("}")

        css.AppendLine(".copy-button:active {")
        css.AppendLine("  transform: translateY(1px);")
        css.AppendLine("}")

        ' Keyboard focus shows the button and adds an outline ring, even without hover.
        css.AppendLine(".copy-button:focus-visible {")
        css.AppendLine("  opacity: 1;")
        css.AppendLine("  visibility: visible;")
        css.AppendLine("  pointer-events: auto;")
        css.AppendLine("  border-color: var(--link-color);")
        css.AppendLine("  box-shadow: 0 0 0 2px rgba(9, 105, 218, 0.2);")
        css.AppendLine("}")

        css.AppendLine(".code-block pre {")
        css.AppendLine("  display: block;")
        css.AppendLine("  width: 100%;")
        css.AppendLine("  margin: 0;")
        css.AppendLine("  padding: 0;")
        css.AppendLine("  overflow-x: auto;")
        css.AppendLine("  border: 0;")
        css.AppendLine("  border-radius: 0;")
        css.AppendLine("  background: transparent;")
        css.AppendLine("  box-shadow: none;")
        css.AppendLine("  tab-size: 4;")
        css.AppendLine("}")

        ' max-content with min-width 100% makes the code element at least as wide as the block and
        ' as wide as its longest line, so its padding and background run the full scroll width.
        css.AppendLine(".code-block pre code {")
        css.AppendLine("  display: block;")
        css.AppendLine("  width: max-content;")
        css.AppendLine("  min-width: 100%;")
        css.AppendLine("  padding: 14px 16px;")
        css.AppendLine("  border: 0;")
        css.AppendLine("  font-family:")
        css.AppendLine("    Consolas,")
        css.AppendLine("    'Cascadia Code',")
        css.AppendLine("    'Courier New',")
        css.AppendLine("    monospace;")
        css.AppendLine("  font-size: 0.92rem;")
        css.AppendLine("  line-height: 1.55;")
        css.AppendLine("}")

        css.AppendLine("html[data-theme='dark'] .code-block {")
        css.AppendLine("  box-shadow: 0 1px 3px rgba(0, 0, 0, 0.35);")
        css.AppendLine("}")

        css.AppendLine("html[data-theme='dark'] .code-block:hover {")
        css.AppendLine("  box-shadow: 0 3px 10px rgba(0, 0, 0, 0.45);")
        css.AppendLine("}")

        ' Drops the transitions when the system asks for reduced motion.
        css.AppendLine("@media (prefers-reduced-motion: reduce) {")
        css.AppendLine("  .copy-button,")
        css.AppendLine("  .code-block {")
        css.AppendLine("    transition: none;")
        css.AppendLine("  }")
        css.AppendLine("}")

        Return css.ToString()
    End Function

    ''' <summary>
    ''' Writes the editor text to iPath1 with the given encoding and line ending, and records both
    ''' as the current values shown in the status bar. When they are omitted, defaultEncode and CRLF
    ''' are used, not the values detected when the file was opened.
    ''' </summary>
    Private Sub saveMdFile(iPath1 As String,
                           Optional iEncoding As System.Text.Encoding = Nothing,
                           Optional iEOL As String = Nothing)
        '保存先ファイル
        Dim iText As String
        iText = txtEditor.Text
        If iEncoding Is Nothing Then
            currentEncoding = defaultEncode
        Else
            currentEncoding = iEncoding
        End If
        If iEOL Is Nothing Then
            currentEOL = vbCrLf
        Else
            currentEOL = iEOL
        End If

        ' All endings are first folded to LF and only then expanded. Replacing lone CR before CRLF
        ' would turn each CRLF into two line breaks. Example: "a\r\nb" becomes "a\nb" and then
        ' "a\r\nb" when currentEOL is CRLF.
        iText = iText.Replace(vbCrLf, ControlChars.Lf)
        iText = iText.Replace(ControlChars.Cr, ControlChars.Lf)
        iText = iText.Replace(ControlChars.Lf, currentEOL)

        ' Whether a byte order mark is written depends on the encoding object passed in.
        System.IO.File.WriteAllText(iPath1, iText, currentEncoding)
        TslEncoding.Text = "ENC:" & TextEncodingUtils.getEncodName(currentEncoding)
        EolStatusLabel.Text = "EOL:" & TextEncodingUtils.GetNewLineName(currentEOL)
    End Sub

    ''' <summary>
    ''' Loads iPath1 into the editor, detecting its encoding and line ending first so that
    ''' saveMdFile can keep them, then updates the current file fields and refreshes the preview.
    ''' </summary>
    Private Sub readMdFile(iPath1 As String)

        ' defaultEncode is passed to DetectEncoding as the fallback encoding.
        currentEncoding = TextEncodingUtils.DetectEncoding(iPath1, defaultEncode)
        TslEncoding.Text = "ENC:" & TextEncodingUtils.getEncodName(currentEncoding)

        currentEOL = TextEncodingUtils.DetectNewLineType(iPath1, currentEncoding)
        EolStatusLabel.Text = "EOL:" & TextEncodingUtils.GetNewLineName(currentEOL)

        Dim iText As String
        Using sr As New System.IO.StreamReader(iPath1, currentEncoding)
            iText = sr.ReadToEnd()
            '改行コードをLFに一時統一してからCRとCRLF、CRLFを統一する
            iText = iText.Replace(vbCrLf, ControlChars.Lf)
            iText = iText.Replace(ControlChars.Cr, ControlChars.Lf)
            ' The editor always holds Environment.NewLine endings, whatever the file used. The
            ' detected ending is kept separately in currentEOL.
            iText = iText.Replace(ControlChars.Lf, Environment.NewLine)
        End Using

        Dim oldTxt As String = txtEditor.Text

        txtEditor.Text = iText

        txtEditor.AcceptChanges()

        ' After a load the undo and redo buttons start disabled.
        tsbUndo.Enabled = False
        tsbRedo.Enabled = False

        currentMdFile = iPath1
        currentMdDirectory = IO.Path.GetDirectoryName(iPath1)
        Dim title As String
        ' The seed text file is previewed without a title, while other files use their name
        ' without extension.
        If currentMdFile = Common1.getSeedTextPath() Then
            title = ""
        Else
            title = IO.Path.GetFileNameWithoutExtension(iPath1)
        End If
        ' The preview is regenerated only when the loaded text differs from what the editor held
        ' before. Reloading identical content leaves the preview and the caret as they were.
        If txtEditor.Text <> oldTxt Then
            MdToHtml(txtEditor.Text, title)
            txtEditor.SelectionLength = 0
        End If
    End Sub

    Private Sub BtnLeftView_Click(sender As Object, e As EventArgs) Handles BtnLeftView.Click
        ' The button's own caption is the state: "<<<" means the left pane is currently shown.
        If BtnLeftView.Text = "<<<" Then
            'leftを非表示に
            ChangeLeftView(False)
        Else
            'leftを表示に
            ChangeLeftView(True)
        End If
    End Sub

    ''' <summary>
    ''' Collapses the left panel to the width of its toggle button, or restores it to the width
    ''' saved in leftWidth.
    ''' </summary>
    Private Sub ChangeLeftView(iView As Boolean)
        If iView Then
            Splitter1.Visible = True
            ' The editor is shown again only if the editor toggle is also in its shown state, so
            ' the two toggles combine without overriding each other.
            If BtnEditorView.Text = "<<<" Then
                txtEditor.Visible = True
            End If
            Panel5.Width = leftWidth
            Panel6.Visible = True
            BtnLeftView.Text = "<<<"
        Else
            Splitter1.Visible = False
            ' The editor is hidden before Panel5 shrinks. Panel5_Resize records widths only while
            ' the editor is visible, so the collapsed button width never overwrites leftWidth.
            txtEditor.Visible = False
            leftWidth = Panel5.Width
            Panel5.Width = BtnLeftView.Width
            Panel6.Visible = False
            BtnLeftView.Text = ">>>"
        End If
    End Sub

    ''' <summary>
    ''' Keeps leftWidth equal to the user's last splitter position. Minimized layouts and the
    ''' collapsed state are skipped so they cannot replace the width that should be restored.
    ''' </summary>
    Private Sub Panel5_Resize(sender As Object, e As EventArgs) Handles Panel5.Resize
        If Me.WindowState <> FormWindowState.Minimized Then
            If txtEditor.Visible Then
                leftWidth = Panel5.Width
            End If
        End If
    End Sub

    Private Sub BtnTreeView_Click(sender As Object, e As EventArgs) Handles BtnTreeView.Click
        If BtnTreeView.Text = "<<<" Then
            ChangeTreeView(False)
            'treeを非表示に
        Else
            ChangeTreeView(True)
            'treeを表示に
        End If
    End Sub

    ''' <summary>
    ''' Collapses Panel11 to its toggle button's width or restores treeWidth. The same order rule as
    ''' ChangeLeftView applies: Panel10 is hidden before the width changes, so Panel11_Resize
    ''' ignores the shrink.
    ''' </summary>
    Private Sub ChangeTreeView(iView As Boolean)
        If iView Then
            Splitter2.Visible = True
            Panel10.Visible = True
            Panel11.Width = treeWidth
            BtnTreeView.Text = "<<<"
            BtnEditorView.Visible = True
        Else
            Splitter2.Visible = False
            Panel10.Visible = False
            treeWidth = Panel11.Width
            Panel11.Width = BtnTreeView.Width
            BtnTreeView.Text = ">>>"
            ' The editor toggle is hidden while the tree is collapsed, and ChangeEditorView hides
            ' the tree toggle in the same way, so the tree and the editor can never both be
            ' collapsed.
            BtnEditorView.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Records treeWidth only while Panel11 is docked beside the editor and the tree is visible.
    ''' When the editor is hidden, Panel11 fills the form and its width is not a splitter position.
    ''' </summary>
    Private Sub Panel11_Resize(sender As Object, e As EventArgs) Handles Panel11.Resize
        If Me.WindowState <> FormWindowState.Minimized Then
            If txtEditor.Dock <> DockStyle.None Then
                If Panel10.Visible Then
                    treeWidth = Panel11.Width
                End If
            End If
        End If
    End Sub

    Private Sub BtnEditorView_Click(sender As Object, e As EventArgs) Handles BtnEditorView.Click
        If BtnEditorView.Text = "<<<" Then
            ChangeEditorView(False)
        Else
            ChangeEditorView(True)
        End If
    End Sub

    ''' <summary>
    ''' Hiding the editor undocks it and lets Panel11 fill the area. Showing it docks Panel11 left
    ''' again at treeWidth with the editor filling the rest.
    ''' </summary>
    Private Sub ChangeEditorView(iView As Boolean)
        If iView Then
            ' Panel11 is re-docked while the editor still has DockStyle.None, so the resize this
            ' causes is not saved. Its width is then set back to treeWidth.
            Panel11.Dock = DockStyle.Left
            txtEditor.Dock = DockStyle.Fill

            Splitter2.Visible = True
            txtEditor.Visible = True

            Panel11.Width = treeWidth
            BtnEditorView.Text = "<<<"
            BtnTreeView.Visible = True
        Else
            ' The editor's dock is cleared before Panel11 is set to fill, so Panel11_Resize sees
            ' DockStyle.None and does not store the full-form width as treeWidth.
            txtEditor.Dock = DockStyle.None

            Splitter2.Visible = False
            txtEditor.Visible = False

            BtnTreeView.Visible = False

            BtnEditorView.Text = ">>>"
            Panel11.Dock = DockStyle.Fill
        End If
    End Sub

    Private Sub CmbHistory_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbHistory.SelectedIndexChanged
        ' Set while code changes the combo itself (here and in loadHistory), so those changes do
        ' not load a file again.
        If isChangingText Then Exit Sub

        Dim iText As String = CmbHistory.Text

        ' Also catches the blank first item that loadHistory adds. Choosing it or a missing path
        ' clears the editor, preview and title and resets the status bar to the default encoding
        ' and the system line ending.
        If System.IO.File.Exists(iText) = False Then
            currentMdFile = ""
            currentMdDirectory = ""
            txtEditor.Clear()
            currentEncoding = defaultEncode
            TslEncoding.Text = "ENC:" & TextEncodingUtils.getEncodName(currentEncoding)
            EolStatusLabel.Text = "EOL:" & TextEncodingUtils.GetNewLineName(Environment.NewLine)
            MdToHtml("", "")
            Me.Text = APP_TITLE
            Exit Sub
        End If

        currentMdFile = iText
        currentMdDirectory = IO.Path.GetDirectoryName(currentMdFile)

        ' GetDirectoryName already ends in a backslash for a file at a drive root (for example
        ' "C:\a.md" gives "C:\"), so the backslash is added only when it is missing.
        If Strings.Right(currentMdDirectory, 1) <> "\" Then
            currentMdDirectory = currentMdDirectory & "\"
        End If

        readMdFile(currentMdFile)

        ' The tree is expanded to the file only when LoadTreeViewEx reports success for the
        ' directory.
        If LoadTreeViewEx(currentMdDirectory) Then
            TreeViewExpander.ExpandToPath(TreeView1, currentMdFile)
        End If
        Me.Text = IO.Path.GetFileNameWithoutExtension(currentMdFile) & " - " & APP_TITLE

        ' 横スクロールバーを常に左に（・・・を表示させるため）
        TreeViewScroller.ScrollTreeViewLeft(TreeView1)

        ' addHistory rewrites the history file and loadHistory rebuilds the combo items. The guard
        ' stops this from firing the handler again, and the combo text is then set back to the
        ' opened file.
        isChangingText = True
        addHistory(currentMdFile)
        CmbHistory.Text = currentMdFile
        isChangingText = False
    End Sub

    ''' <summary>
    ''' Fills the history combo from the history file. The file stores the newest path last, so the
    ''' list is reversed to show the newest first, after a blank entry. Paths that no longer exist
    ''' are skipped.
    ''' </summary>
    Private Sub loadHistory()
        Dim histFile As String = Common1.getHistoryPath()
        Dim lineCount As Int64 = 0
        Dim iList As New List(Of String)
        If System.IO.File.Exists(histFile) Then
            iList.AddRange(IO.File.ReadAllLines(histFile, Common1.myEnc()))
            iList.Reverse()

            CmbHistory.Items.Clear()
            CmbHistory.Items.Add("")

            For Each s As String In iList
                If System.IO.File.Exists(s) Then
                    ' The count includes the seed text path even though it is not listed. The loop
                    ' stops right after the 11th existing path, so at most 11 paths are shown.
                    lineCount += 1
                    If s <> Common1.getSeedTextPath() Then
                        CmbHistory.Items.Add(s)
                        If lineCount > 10 Then
                            Exit For
                        End If
                    End If
                End If
            Next

            ' Only runs when the history file exists. Otherwise the combo items are left
            ' untouched.
            isChangingText = True
            CmbHistory.Text = currentMdFile
            isChangingText = False

        End If

    End Sub

    ''' <summary>
    ''' Moves iTargetPath to the end (newest position) of the history file. Earlier copies of it and
    ''' paths that no longer exist are dropped, and at most 100 older entries are kept. The combo is
    ''' then rebuilt.
    ''' </summary>
    Private Sub addHistory(iTargetPath As String)
        Dim histFileName As String = Common1.getHistoryPath()
        Dim histFileContents As New List(Of String)
        Dim iList As New List(Of String)
        Dim lineCount As Int64 = 0

        ' The seed text file is never recorded in the history.
        If iTargetPath = Common1.getSeedTextPath() Then
            Exit Sub
        End If

        If System.IO.File.Exists(histFileName) Then
            histFileContents.AddRange(IO.File.ReadAllLines(histFileName))
            histFileContents.Reverse()
            For Each tPath As String In histFileContents
                If tPath <> iTargetPath AndAlso System.IO.File.Exists(tPath) Then
                    iList.Add(tPath)
                    lineCount += 1
                    ' The list is walked newest first, so the cap of 100 keeps the most recent
                    ' paths. The list is reversed again before writing so that the file stays
                    ' oldest first.
                    If lineCount > 99 Then
                        Exit For
                    End If
                End If
            Next
            iList.Reverse()
            If System.IO.File.Exists(histFileName) Then
                System.IO.File.Delete(histFileName)
            End If
            System.IO.File.WriteAllLines(histFileName, iList, Common1.myEnc)
        End If

        ' WriteAllLines ends every line with a newline, so the appended path starts on its own
        ' line. It has no trailing newline until the next rewrite. When no history file existed,
        ' this creates it with the one path.
        System.IO.File.AppendAllText(histFileName, iTargetPath, Common1.myEnc)

        loadHistory()
    End Sub

    Private Sub FileToolStripMenuItem_DropDownOpening(sender As Object, e As EventArgs) Handles FileToolStripMenuItem.DropDownOpening
    End Sub

    Private Sub Panel7_Paint(sender As Object, e As PaintEventArgs) Handles Panel7.Paint
        ' 枠線の色と太さを設定
        Dim borderColor As Color = Color.Black
        Dim borderWidth As Integer = 2 ' 任意の太さ

        ' 枠線の描画範囲（コントロールの境界）
        Dim borderRect As New Rectangle(0, 0, Panel7.Width - 1, Panel7.Height - 1)

        ' Graphicsオブジェクトを取得して枠線を描画
        Using pen As New Pen(borderColor, borderWidth)
            ' GDI+ centres the pen on the rectangle's edges, so with a width of 2 part of the
            ' stroke at the left and top falls outside the panel. The right and bottom edges use
            ' Width - 1 and Height - 1 to stay inside it.
            e.Graphics.DrawRectangle(pen, borderRect)
        End Using
    End Sub

    Private Sub MenuStrip1_Paint(sender As Object, e As PaintEventArgs) Handles MenuStrip1.Paint
        ' 枠線の色と太さを設定
        Dim borderColor As Color = Color.Black
        Dim borderWidth As Integer = 2 ' 任意の太さ

        ' 枠線の描画範囲（コントロールの境界）
        Dim borderRect As New Rectangle(0, 0, MenuStrip1.Width - 1, MenuStrip1.Height - 1)

        ' Graphicsオブジェクトを取得して枠線を描画
        Using pen As New Pen(borderColor, borderWidth)
            ' Draws the same border as Panel7_Paint, using the menu strip's size.
            e.Graphics.DrawRectangle(pen, borderRect)
        End Using
    End Sub

End Class
End Namespace
