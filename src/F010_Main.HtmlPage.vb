Option Explicit On
Option Infer On
Option Strict On

Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.DataFormats
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Markdig
Imports Microsoft.Web.WebView2.Core


Namespace BRALATO
Partial Public Class F010_Main
    Inherits System.Windows.Forms.Form

#Region "MarkDown構成部品"

    ''' <summary>
    ''' Turns a code fence language tag into the label for a code block. Null or whitespace gives
    ''' "Code". Known tags are matched after trimming and lower-casing, so " CSharp " gives "C#" and
    ''' "yml" gives "YAML".
    ''' </summary>
    Private Function GetCodeLanguageDisplayName(language As String) As String
        If String.IsNullOrWhiteSpace(language) Then Return "Code"

        Select Case language.Trim.ToLowerInvariant
            Case "vb", "vbnet", "visualbasic" : Return "VB.NET"
            Case "cs", "csharp" : Return "C#"
            Case "fs", "fsharp" : Return "F#"
            Case "cpp", "c++" : Return "C++"
            Case "c" : Return "C"
            Case "js", "javascript" : Return "JavaScript"
            Case "ts", "typescript" : Return "TypeScript"
            Case "html", "xml" : Return "HTML / XML"
            Case "css" : Return "CSS"
            Case "json" : Return "JSON"
            Case "yaml", "yml" : Return "YAML"
            Case "md", "markdown" : Return "Markdown"
            Case "ps1", "powershell" : Return "PowerShell"
            Case "bat", "batch", "cmd" : Return "Batch"
            Case "sh", "bash", "shell" : Return "Shell"
            Case "py", "python" : Return "Python"
            Case "java" : Return "Java"
            Case "kotlin" : Return "Kotlin"
            Case "swift" : Return "Swift"
            Case "php" : Return "PHP"
            Case "ruby", "rb" : Return "Ruby"
            Case "go", "golang" : Return "Go"
            Case "rust", "rs" : Return "Rust"
            Case "sql" : Return "SQL"
            Case "ini" : Return "INI"
            Case "toml" : Return "TOML"
            Case "dockerfile", "docker" : Return "Dockerfile"
            Case "delphi", "pascal" : Return "Delphi"
            Case "vba" : Return "VBA"
            Case Else
                ' Unknown tags are not looked up. The first character of the untrimmed input is
                ' upper-cased and the rest is kept as written, so "lua" becomes "Lua" and "objc"
                ' becomes "Objc".
                Return Char.ToUpperInvariant(language(0)) & language.Substring(1)
        End Select
    End Function

    Private Shared Function GetLocalFileUrl(filePath As String) As String
        If String.IsNullOrWhiteSpace(filePath) Then Return ""
        Return New Uri(Path.GetFullPath(filePath)).AbsoluteUri
    End Function

    ''' <summary>
    ''' relativePath is always written with forward slashes, as in "languages/vbnet.min.js". For
    ''' browser output it becomes a file URL under the highlight.js script root; for the preview,
    ''' HighlightJsManager supplies the URL.
    ''' </summary>
    Private Function GetHighlightScriptUrl(relativePath As String, isForBrowser As Boolean) As String
        If isForBrowser Then
            ' The slashes are converted before Path.Combine, so the result is a single native path
            ' such as root\languages\vbnet.min.js rather than a mixed one.
            Dim relativePathForWindows As String = relativePath.Replace("/"c, Path.DirectorySeparatorChar)
            Dim filePath As String = Path.Combine(HighlightJsManager.GetHighlightScriptRootPath, relativePathForWindows)
            Return GetLocalFileUrl(filePath)
        Else
            Return HighlightJsManager.GetScriptUrl(relativePath)
        End If
    End Function

    ''' <summary>
    ''' The preview reuses the theme URL already held in the highlightJsThemeUrl field. Browser
    ''' output reads the theme name from the INI file each time it is called.
    ''' </summary>
    Private Function GetHighlightThemeUrlForOutput(isForBrowser As Boolean) As String
        If Not isForBrowser Then Return highlightJsThemeUrl

        ' Path.GetFileName keeps only the file name from the INI value, so any folder part is
        ' dropped and the theme is always looked up under the theme root. "vs.min.css" is used
        ' when the key is absent.
        Dim fileName As String = Path.GetFileName(IniFileUtil.GetIniData(IniFileUtil.GetIniPath, "HTML", "HighLightJsThemeName", "vs.min.css"))
        Dim filePath As String = Path.Combine(HighlightJsManager.GetHighlightThemeRootPath, fileName)

        Return GetLocalFileUrl(filePath)
    End Function

    Private Function GetMathJaxScriptUrl(isForBrowser As Boolean) As String
        Return MathJaxManager.GetScriptUrl(isForBrowser)
    End Function

    ''' <summary>
    ''' When title is empty, the page title comes from the editor's current text rather than from
    ''' markdownText, with "無題" and 60 passed as the fallback and the limit. The body HTML is built
    ''' before any of the page wrapper.
    ''' </summary>
    Private Function BuildFullHtml(markdownText As String, Optional title As String = "", Optional isForBrowser As Boolean = False) As String
        Dim pageTitle As String = If(String.IsNullOrEmpty(title), MarkdownUtil.GetSafeHtmlTitle(txtEditor.Text, "無題", 60), title)
        Dim bodyHtml As String = BuildBodyHtml(markdownText, isForBrowser)

        ' 元 Markdown は .md ファイルのフォルダ基準で解決されることを前提としている。
        '   ・https://local.mdview/<relative/path>
        '   ・<relative/path> を直接指している画像や動画
        If isForBrowser AndAlso Not String.IsNullOrEmpty(currentMdFile) Then
            Dim base As String = Path.GetDirectoryName(currentMdFile).Replace("\", "/")

            ' 絶対パスのリンク（http:// や C:\ のパス表記）以外の相対指定部分をブラウザで開ける文字列に変換。
            bodyHtml = Regex.Replace(bodyHtml,
                                    "src=""https://local\.mdview/([^""]+)""",
                                    $"src=""file:///{base}/$1""",
                                    RegexOptions.IgnoreCase)

            bodyHtml = Regex.Replace(bodyHtml,
                                    "src=""((?:\.{1,2}/)?[^""/]+?\.(?:mp4|webm|ogv|mov|mp3|wav|ogg|m4a|aac|flac))""",
                                    $"src=""file:///{base}/$1""",
                                    RegexOptions.IgnoreCase)
        End If

        ' The page is written in a fixed order. Charset, title, favicon, base, theme CSS and
        ' variables come first, then the scripts in the head, then the article, and last the
        ' inline script.
        Dim sb As New StringBuilder

        sb.AppendLine("<!DOCTYPE html>")
        ' HTML テーマ（ライト/ダーク）の適用
        Dim htmlThemeName As String = GetEffectiveHtmlThemeName()
        ' The dark variable block below applies only when this attribute is exactly "dark". Any
        ' other value leaves the :root defaults in force.
        sb.AppendLine($"<html lang=""ja"" data-theme=""{htmlThemeName}"">")

        sb.AppendLine("  <head>")
        sb.AppendLine("    <meta charset=""utf-8"">")
        sb.AppendLine($"    <title>{pageTitle}</title>")
        Dim exeFaviconDataUrl As String = GetExeFaviconDataUrl()
        ' The favicon link is emitted only when a non-empty data URL was produced.
        If exeFaviconDataUrl.Length > 0 Then
            sb.AppendLine($"    <link rel=""icon"" type=""image/png"" href=""{exeFaviconDataUrl}"">")
        End If
        ' 相対リンク（画像や音声）をローカル Markdown ファイルの場所から解決する
        sb.AppendLine("    <base href=""https://local.mdview/"">")

        ' highlight.js のテーマ CSS
        Dim highlightJsThemeUrl As String = GetHighlightThemeUrlForOutput(isForBrowser)
        ' The theme stylesheet is linked before the inline style element.
        sb.AppendLine($"    <link rel=""stylesheet"" href=""{highlightJsThemeUrl}"">")

        sb.AppendLine("    <style>")

        ' Light-theme defaults. Colours used by the page are expressed as these variables so that
        ' the dark block only has to override values.
        sb.AppendLine("      :root {")
        sb.AppendLine("        --bg-color: white;")
        sb.AppendLine("        --text-color: black;")
        sb.AppendLine("        --link-color: #0969da;")
        sb.AppendLine("        --link-visited: #8250df;")
        sb.AppendLine("        --link-hover: #0550ae;")
        sb.AppendLine("        --btn-bg: #f6f8fa;")
        sb.AppendLine("        --btn-text: #24292f;")
        sb.AppendLine("        --btn-border: #d0d7de;")
        sb.AppendLine("        --quote-bg: #f6f8fa;")
        sb.AppendLine("        --quote-text: #57606a;")
        sb.AppendLine("        --quote-border: #d0d7de;")
        sb.AppendLine("        --table-border: #d0d7de;")
        sb.AppendLine("        --table-header-bg: #f0f4f8;")
        sb.AppendLine("        --table-header-text: #24292f;")
        sb.AppendLine("        --table-row-bg: #ffffff;")
        sb.AppendLine("        --table-row-alt-bg: rgba(128,128,128,.06);")
        sb.AppendLine("        --table-text: #24292f;")
        sb.AppendLine("        --code-border: #d0d7de;")
        sb.AppendLine("        --hr-color: #d0d7de;")
        sb.AppendLine("      }")
        ' Dark overrides keyed on the html element's data-theme attribute. !important keeps them
        ' above the :root values.
        sb.AppendLine("      html[data-theme=""dark""] {")
        sb.AppendLine("        --bg-color: #1e1e1e !important;")
        sb.AppendLine("        --text-color: #dddddd !important;")
        sb.AppendLine("        --link-color: #4ea3ff !important;")
        sb.AppendLine("        --link-visited: #c586c0 !important;")
        sb.AppendLine("        --link-hover: #75beff !important;")
        sb.AppendLine("        --btn-bg: #333333 !important;")
        sb.AppendLine("        --btn-text: #dddddd !important;")
        sb.AppendLine("        --btn-border: #666666 !important;")
        sb.AppendLine("        --quote-bg: #2a2a2a !important;")
        sb.AppendLine("        --quote-text: #cccccc !important;")
        sb.AppendLine("        --quote-border: #555555 !important;")
        sb.AppendLine("        --table-border: #555555 !important;")
        sb.AppendLine("        --table-header-bg: #30363d !important;")
        sb.AppendLine("        --table-header-text: #f0f6fc !important;")
        sb.AppendLine("        --table-row-bg: #1e1e1e !important;")
        sb.AppendLine("        --table-row-alt-bg: rgba(255, 255, 255, 0.04);")
        sb.AppendLine("        --table-text: #dddddd !important;")
        sb.AppendLine("        --code-border: #444444 !important;")
        sb.AppendLine("        --hr-color: #444444 !important;")
        sb.AppendLine("      }")

        ' The shared base CSS goes into the same style element, after both variable blocks.
        sb.AppendLine(GetBaseCss)

        sb.AppendLine("    </style>")

        ' highlight.js JS 本体 + VB.NET/PowerShell/Delphi ランゲージパック
        Dim hljsUrl As String = GetHighlightScriptUrl("highlight.min.js", isForBrowser)
        ' The language packs register themselves with the global hljs object, so their script tags
        ' must follow highlight.min.js.
        Dim vbnetUrl As String = GetHighlightScriptUrl("languages/vbnet.min.js", isForBrowser)
        Dim powershellUrl As String = GetHighlightScriptUrl("languages/powershell.min.js", isForBrowser)
        Dim delphiUrl As String = GetHighlightScriptUrl("languages/delphi.min.js", isForBrowser)
        sb.AppendLine($"    <script src=""{hljsUrl}""></script>")
        sb.AppendLine($"    <script src=""{vbnetUrl}""></script>")
        sb.AppendLine($"    <script src=""{powershellUrl}""></script>")
        sb.AppendLine($"    <script src=""{delphiUrl}""></script>")

        ' MathJax
        Dim mathJaxUrl As String = GetMathJaxScriptUrl(isForBrowser)
        ' MathJax is loaded synchronously in the head, so the message handler below can test
        ' window.MathJax once the page is running.
        sb.AppendLine($"    <script src=""{mathJaxUrl}""></script>")

        sb.AppendLine("  </head>")
        sb.AppendLine("  <body>")
        ' This article is the single container that the overlay selector, the context-menu
        ' hasContent check and the host message handler all look up by its markdown-body class.
        sb.AppendLine("    <article class=""markdown-body"">")
        sb.AppendLine($"      {bodyHtml}")
        sb.AppendLine("    </article>")
        sb.AppendLine("    <script>")
        ' Sets every audio and video element to 5% volume. It is rerun after content replacement,
        ' because new media elements start at full volume.
        sb.AppendLine("      function applyMediaVolume() {")
        sb.AppendLine("        document.querySelectorAll('audio, video').forEach(m => {")
        sb.AppendLine("          m.volume = 0.05;")
        sb.AppendLine("        });")
        sb.AppendLine("      }")
        ' Runs once the DOM is parsed. A missing highlight.js only logs an error, and the
        ' remaining initialisers still run.
        sb.AppendLine("      document.addEventListener('DOMContentLoaded', () => {")
        sb.AppendLine("        if (typeof hljs !== 'undefined') {")
        sb.AppendLine("          hljs.highlightAll();")
        sb.AppendLine("        } else {")
        sb.AppendLine("          console.error('Highlight.js could not be loaded.');")
        sb.AppendLine("        }")
        sb.AppendLine("        applyMediaVolume();")
        sb.AppendLine("        initImageOverlay();")
        sb.AppendLine("        initHeaderAnchors();")
        sb.AppendLine("      });")
        ' Reuses an existing #img-overlay element or appends one to body, outside the article.
        ' Content replaced inside the article therefore never removes it, and its listeners are
        ' registered only once.
        sb.AppendLine("      function initImageOverlay() {")
        sb.AppendLine("        let overlay = document.getElementById('img-overlay');")
        sb.AppendLine("")
        sb.AppendLine("        if (!overlay) {")
        sb.AppendLine("          overlay = document.createElement('div');")
        sb.AppendLine("          overlay.id = 'img-overlay';")
        sb.AppendLine("          overlay.setAttribute('aria-hidden', 'true');")
        sb.AppendLine("          overlay.innerHTML = '<img alt="""">';")
        sb.AppendLine("          document.body.appendChild(overlay);")
        sb.AppendLine("        }")
        sb.AppendLine("")
        sb.AppendLine("        const overlayImg = overlay.querySelector('img');")
        sb.AppendLine("")
        sb.AppendLine("        document.addEventListener('click', e => {")
        ' Only images inside the article open the overlay. preventDefault stops a linked image
        ' from navigating, and currentSrc is preferred so the variant the browser picked from
        ' srcset is shown.
        sb.AppendLine("          const img = e.target.closest('.markdown-body img');")
        sb.AppendLine("          if (!img) return;")
        sb.AppendLine("")
        sb.AppendLine("          e.preventDefault();")
        sb.AppendLine("          e.stopPropagation();")
        sb.AppendLine("")
        sb.AppendLine("          overlayImg.src = img.currentSrc || img.src;")
        sb.AppendLine("          overlayImg.alt = img.alt || '';")
        sb.AppendLine("          overlay.classList.add('show');")
        sb.AppendLine("          overlay.setAttribute('aria-hidden', 'false');")
        sb.AppendLine("          document.body.classList.add('image-overlay-open');")
        sb.AppendLine("        });")
        sb.AppendLine("")
        ' A click anywhere on the overlay, including the enlarged image, closes it.
        sb.AppendLine("        overlay.addEventListener('click', e => {")
        sb.AppendLine("          e.preventDefault();")
        sb.AppendLine("          e.stopPropagation();")
        sb.AppendLine("          closeImageOverlay();")
        sb.AppendLine("        });")
        sb.AppendLine("      }")
        sb.AppendLine("")
        ' Hides the overlay and removes the image src, so a previous image is not briefly shown
        ' when the overlay opens again. Only the preview page also calls this on Escape.
        sb.AppendLine("      function closeImageOverlay() {")
        sb.AppendLine("        const overlay = document.getElementById('img-overlay');")
        sb.AppendLine("        if (!overlay) return;")
        sb.AppendLine("")
        sb.AppendLine("        overlay.classList.remove('show');")
        sb.AppendLine("        overlay.setAttribute('aria-hidden', 'true');")
        sb.AppendLine("        document.body.classList.remove('image-overlay-open');")
        sb.AppendLine("")
        sb.AppendLine("        const overlayImg = overlay.querySelector('img');")
        sb.AppendLine("        if (overlayImg) overlayImg.removeAttribute('src');")
        sb.AppendLine("      }")
        ' Gives headings that lack an id one made from their text, with whitespace runs turned
        ' into single hyphens and case and punctuation kept. For example, "Install  the App"
        ' becomes "Install-the-App". Existing ids are left alone.
        sb.AppendLine("      function initHeaderAnchors() {")
        sb.AppendLine("        document.querySelectorAll('h1, h2, h3, h4, h5, h6').forEach(h => {")
        sb.AppendLine("          if (!h.id) {")
        sb.AppendLine("            h.id = h.textContent.trim().replace(/\s+/g, '-');")
        sb.AppendLine("          }")
        sb.AppendLine("        });")
        sb.AppendLine("      }")
        ' Handles in-page links. A bare "#" scrolls smoothly to the top. Percent-encoded ids are
        ' decoded, and a malformed escape sequence makes decodeURIComponent throw, in which case
        ' the raw text is used. If no element has the id, the click simply does nothing, since
        ' default navigation was already cancelled.
        sb.AppendLine("      document.addEventListener('click', e => {")
        sb.AppendLine("        const link = e.target.closest('a[href^=""#""]');")
        sb.AppendLine("        if (!link) return;")
        sb.AppendLine("")
        sb.AppendLine("        const href = link.getAttribute('href');")
        sb.AppendLine("        if (!href) return;")
        sb.AppendLine("")
        sb.AppendLine("        e.preventDefault();")
        sb.AppendLine("")
        sb.AppendLine("        const rawId = href.substring(1);")
        sb.AppendLine("")
        sb.AppendLine("        if (rawId.length === 0) {")
        sb.AppendLine("          window.scrollTo({ top: 0, behavior: 'smooth' });")
        sb.AppendLine("          return;")
        sb.AppendLine("        }")
        sb.AppendLine("")
        sb.AppendLine("        let id;")
        sb.AppendLine("        try {")
        sb.AppendLine("          id = decodeURIComponent(rawId);")
        sb.AppendLine("        } catch {")
        sb.AppendLine("          id = rawId;")
        sb.AppendLine("        }")
        sb.AppendLine("")
        sb.AppendLine("        const target = document.getElementById(id);")
        sb.AppendLine("        if (target) {")
        sb.AppendLine("          target.scrollIntoView({")
        sb.AppendLine("            behavior: 'smooth',")
        sb.AppendLine("            block: 'start'")
        sb.AppendLine("          });")
        sb.AppendLine("        }")
        sb.AppendLine("      });")

        ' The handlers in this block call window.chrome.webview, which exists only inside
        ' WebView2, so they are left out of browser output.
        If Not isForBrowser Then
            ' Replaces the native context menu with a message to the host. The message carries the
            ' click position, the selected text, the HTML of the first selection range, the
            ' nearest image src and link href, and whether the article has any content.
            sb.AppendLine("      document.addEventListener('contextmenu', e => {")
            sb.AppendLine("        e.preventDefault();")
            sb.AppendLine("        const selection = window.getSelection();")
            sb.AppendLine("        const selectedText = selection ? selection.toString() : '';")
            sb.AppendLine("        let selectedHtml = '';")
            sb.AppendLine("        if (selection && selection.rangeCount > 0) {")
            sb.AppendLine("          const container = document.createElement('div');")
            sb.AppendLine("          container.appendChild(selection.getRangeAt(0).cloneContents());")
            sb.AppendLine("          selectedHtml = container.innerHTML;")
            sb.AppendLine("        }")
            sb.AppendLine("        let imgSrc = null;")
            sb.AppendLine("        const img = e.target.closest('img');")
            sb.AppendLine("        if (img && img.src) {")
            sb.AppendLine("          imgSrc = img.src;")
            sb.AppendLine("        }")
            sb.AppendLine("        let linkHref = null;")
            sb.AppendLine("        const link = e.target.closest('a');")
            sb.AppendLine("        if (link && link.href) {")
            sb.AppendLine("          linkHref = link.href;")
            sb.AppendLine("        }")
            sb.AppendLine("        const markdownBody = document.querySelector('.markdown-body');")
            sb.AppendLine("        const hasContent = markdownBody !== null && markdownBody.innerHTML.trim().length > 0;")
            sb.AppendLine("        window.chrome.webview.postMessage(JSON.stringify({")
            sb.AppendLine("          type: 'context',")
            sb.AppendLine("          x: e.clientX,")
            sb.AppendLine("          y: e.clientY,")
            sb.AppendLine("          hasSelection: selectedText.length > 0,")
            sb.AppendLine("          selectedText: selectedText,")
            sb.AppendLine("          selectedHtml: selectedHtml,")
            sb.AppendLine("          imgSrc: imgSrc,")
            sb.AppendLine("          linkHref: linkHref,")
            sb.AppendLine("          hasContent: hasContent")
            sb.AppendLine("        }));")
            sb.AppendLine("      });")
            ' Any left-button press posts closeAllMenus; other buttons are ignored, so a
            ' right-click does not post it before the context message.
            sb.AppendLine("      document.addEventListener('mousedown', e => {")
            sb.AppendLine("        if (e.button !== 0) return;")
            sb.AppendLine("        window.chrome.webview.postMessage(JSON.stringify({")
            sb.AppendLine("          type: 'closeAllMenus'")
            sb.AppendLine("        }));")
            sb.AppendLine("      });")
            ' Escape both closes the image overlay in the page and asks the host to close its
            ' context menu.
            sb.AppendLine("      document.addEventListener('keydown', e => {")
            sb.AppendLine("        if (e.key !== 'Escape') return;")
            sb.AppendLine("")
            sb.AppendLine("        closeImageOverlay();")
            sb.AppendLine("")
            sb.AppendLine("        window.chrome.webview.postMessage(JSON.stringify({")
            sb.AppendLine("          type: 'closeContext'")
            sb.AppendLine("        }));")
            sb.AppendLine("      });")
        End If

        ' A copy button works only inside a .code-block that contains a code element. The HTML
        ' copy wraps the code's current innerHTML, which includes any highlight.js markup already
        ' applied.
        sb.AppendLine("      document.addEventListener('click', e => {")
        sb.AppendLine("        const btn = e.target.closest('.copy-button');")
        sb.AppendLine("        if (!btn) return;")
        sb.AppendLine("        const block = btn.closest('.code-block');")
        sb.AppendLine("        if (!block) return;")
        sb.AppendLine("        const code = block.querySelector('code');")
        sb.AppendLine("        if (!code) return;")
        sb.AppendLine("        const text = code.textContent;")
        sb.AppendLine("        const html = `<pre><code>${code.innerHTML}</code></pre>`;")
        ' An empty code block posts nothing and leaves the button unchanged. A page opened in a
        ' browser has no WebView2 host to post to, so it puts the text on the clipboard itself.
        sb.AppendLine("        if (text.length > 0) {")
        ' The trailing else pairs with the postMessage statement on the following lines, so
        ' exactly one of the clipboard write or the host message runs.
        sb.AppendLine("          if (!(window.chrome && window.chrome.webview)) navigator.clipboard.writeText(text); else")
        sb.AppendLine("          window.chrome.webview.postMessage(JSON.stringify({")
        sb.AppendLine("            type: 'copy',")
        sb.AppendLine("            text: text,")
        sb.AppendLine("            html: html")
        sb.AppendLine("          }));")
        ' The button shows a confirmation and stays disabled for 1500 ms, then its previous label
        ' comes back. This blocks repeated copies while the label is changed.
        sb.AppendLine("          const oldText = btn.textContent;")
        sb.AppendLine("          btn.textContent = '✅ Copied';")
        sb.AppendLine("          btn.disabled = true;")
        sb.AppendLine("          setTimeout(() => {")
        sb.AppendLine("            btn.textContent = oldText;")
        sb.AppendLine("            btn.disabled = false;")
        sb.AppendLine("          }, 1500);")
        sb.AppendLine("        }")
        sb.AppendLine("      });")

        ' Lets the host update the preview without reloading the page. The message data is taken
        ' as an HTML string, and the article's content is replaced with it.
        If Not isForBrowser Then
            sb.AppendLine("      window.chrome.webview.addEventListener('message', event => {")
            sb.AppendLine("        const html = event.data;")
            sb.AppendLine("        const container = document.querySelector('.markdown-body');")
            sb.AppendLine("        if (!container) return;")
            sb.AppendLine("        container.innerHTML = html;")
            sb.AppendLine("        if (typeof hljs !== 'undefined') {")
            ' Replaced content arrives unhighlighted, so each pre code block is highlighted again
            ' individually.
            sb.AppendLine("          container.querySelectorAll('pre code').forEach(block => {")
            sb.AppendLine("            hljs.highlightElement(block);")
            sb.AppendLine("          });")
            sb.AppendLine("        }")
            sb.AppendLine("        if (window.MathJax && MathJax.typesetPromise) {")
            ' MathJax's record of the old content is cleared before typesetting the new content. A
            ' typesetting failure is only logged.
            sb.AppendLine("          MathJax.typesetClear([container]);")
            sb.AppendLine("          MathJax.typesetPromise([container]).catch(err => {")
            sb.AppendLine("            console.error('MathJax typeset error:', err);")
            sb.AppendLine("          });")
            sb.AppendLine("        }")
            ' The volume and heading ids are reapplied to the new elements. The overlay needs
            ' nothing, because its listener sits on document and matches new images too.
            sb.AppendLine("        applyMediaVolume();")
            sb.AppendLine("        initHeaderAnchors();")
            sb.AppendLine("      });")
        End If

        sb.AppendLine("    </script>")
        sb.AppendLine("  </body>")
        sb.AppendLine("</html>")

        ' The page is returned as one string. Where it is shown or saved is up to the caller.
        Return sb.ToString
    End Function

#End Region

End Class
End Namespace
