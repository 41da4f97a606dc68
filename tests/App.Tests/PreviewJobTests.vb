Imports System.Net
Imports System.Net.Http
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Threading.Tasks
Imports Microsoft.Web.WebView2.Core

''' <summary>
''' Tests that show the window run it on the UI thread through RunUi, open it with Open and close it
''' with Done. Tests that change the ini undo that key in a Finally block, so a failed assertion
''' cannot carry the setting into later tests.
''' </summary>
Public Class PreviewJobTests
    Private Shared Function Core(main As F010_Main) As CoreWebView2
        ' All the preview checks below go through the object returned here: DocumentHtml,
        ' PrintUICount, LastScript and the Raise methods.
        Return main.WebView21.CoreWebView2
    End Function

    ' Opens the main window and waits for its first preview.
    Private Shared Function Open() As F010_Main
        Dim main = OpenMain()
        ' DocumentHtml is Nothing until the first page is shown, so waiting here keeps the later
        ' Contains calls in each test from running on Nothing.
        Assert.True(WaitFor(Function() Core(main).DocumentHtml IsNot Nothing), "no first preview")
        Return main
    End Function

    ' Closes the window and drops what closing keeps for the next start (scratch text, last file and folder).
    Private Shared Sub Done(main As F010_Main)
        CloseMain(main)
        ' These deletions come after CloseMain because closing is what writes the scratch text and
        ' the ini keys; deleting them before the close would be undone by it.
        File.Delete(Common1.getSeedTextPath())
        IniFileUtil.DelIniKey(Ini(), "MD", "FilePath")
        IniFileUtil.DelIniKey(Ini(), "MD", "Directory")
    End Sub

    ' The message the page's contextmenu handler posts.
    Private Shared Function ContextMessage() As String
        ' J17 expects a menu built from this message to offer copy entries for the selection, the
        ' image and the link, besides print and select all. The image URL uses the local.mdview
        ' host, so copying the image makes the page fetch it.
        Return "{""type"":""context"",""x"":5,""y"":5,""hasSelection"":true,""selectedText"":""sel"",""selectedHtml"":""<b>sel</b>"",""imgSrc"":""https://local.mdview/pic.png"",""linkHref"":""https://example.invalid/"",""hasContent"":true}"
    End Function

    ' The part of a clipboard HTML Format text between its StartFragment and EndFragment byte offsets.
    Private Shared Function Fragment(clip As String) As String
        ' offset reads the decimal number after the key, e.g. "StartFragment:00000157" gives 157.
        ' CInt of an empty match throws, so a clip without the key fails the test at this point.
        Dim offset = Function(key As String) CInt(Text.RegularExpressions.Regex.Match(clip, key & ":(\d+)").Groups(1).Value)
        ' The offsets count UTF-8 bytes, not characters, so the slice is cut from the encoded
        ' bytes. With text such as 日本, where each character takes three bytes, a character slice
        ' would run past the fragment.
        Dim bytes = Encoding.UTF8.GetBytes(clip)
        ' The length is End minus Start, e.g. StartFragment 150 and EndFragment 180 decode 30
        ' bytes.
        Return Encoding.UTF8.GetString(bytes, offset("StartFragment"), offset("EndFragment") - offset("StartFragment"))
    End Function

    <Fact>
    Public Sub J14_TypingShowsTheMarkdownInThePreview()
        Dim dir = TempDir()
        ' A real pic.png sits next to doc.md, so once doc.md is dropped, its folder is the base
        ' for relative links. The FolderMappings assertion checks that this folder is mapped to
        ' the local.mdview host.
        File.WriteAllBytes(Path.Combine(dir, "pic.png"), {1})
        Dim md = Path.Combine(dir, "doc.md")
        File.WriteAllText(md, "# doc")
        RunUi(Sub()
                  Dim main = Open()
                  ' HandleDroppedMdFiles is private and takes the file list as its only argument,
                  ' so the string array is wrapped in an Object array for the reflective call.
                  CallPrivate(main, "HandleDroppedMdFiles", New Object() {New String() {md}})
                  ' The text has a table, inline math, an emoji shortcode, a fenced vb block and
                  ' three media links. Their extensions (.mp4, .mp3, .png) are expected to give a
                  ' video tag, an audio tag and an image.
                  main.txtEditor.Text = String.Join(vbLf, "# J14", "| a | b |", "|---|---|", "| 1 | 2 |", "", "$x^2$ :smile:", "", "```vb", "Dim a", "```", "", "![v](clip.mp4) ![s](song.mp3) ![p](pic.png)")
                  ' Waiting for the heading makes the checks below read the page rendered from
                  ' this text, not the first preview.
                  Assert.True(WaitFor(Function() Core(main).DocumentHtml.Contains("J14")))
                  Dim html = Core(main).DocumentHtml
                  Assert.Contains("<td>1</td>", html)
                  Assert.Contains("<span class=""math"">\(x^2\)</span>", html)
                  Assert.Contains("😄", html)
                  Assert.Contains("<span class=""code-language"">VB.NET</span>", html)
                  Assert.Contains("class=""copy-button""", html)
                  Assert.Matches("<video [^>]*><source type=""video/mp4"" src=""clip.mp4""", html)
                  Assert.Matches("<audio [^>]*><source type=""audio/mpeg"" src=""song.mp3""", html)
                  ' Only the image source is rewritten to the local.mdview host; the video and
                  ' audio sources keep their relative names.
                  Assert.Contains("src=""https://local.mdview/pic.png""", html)
                  Assert.Equal(dir, Core(main).FolderMappings("local.mdview"))
                  ' Text without an image only replaces the body of the page.
                  main.txtEditor.Text = "plain J14"
                  ' LastPostedMessage can be Nothing before anything is posted, so If turns that
                  ' into an empty string for Contains.
                  Assert.True(WaitFor(Function() If(Core(main).LastPostedMessage, "").Contains("<p>plain J14</p>")))
                  Done(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J07_PrintMenuCtrlPAndThePreviewMenuOpenThePrintDialog()
        RunUi(Sub()
                  Dim main = Open()
                  Assert.True(WaitFor(Function() main.PrintToolStripMenuItem.Enabled))
                  main.PrintToolStripMenuItem.PerformClick()
                  ' PrintUICount adds up over the window's life, so the menu item, Ctrl+P and the
                  ' context menu are expected as 1, 2 and 3, in this order.
                  Assert.Equal(1, Core(main).PrintUICount)
                  ' OnKeyDown is called directly with Control plus P, which tests the shortcut
                  ' without sending real keystrokes.
                  CallPrivate(main, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.P))
                  Assert.Equal(2, Core(main).PrintUICount)
                  Core(main).RaiseWebMessage(ContextMessage())
                  ' The context menu is built when the web message arrives and is kept in the
                  ' private currentContextMenu field; the test can only reach its items through
                  ' that field.
                  Dim menu = DirectCast(GetField(main, "currentContextMenu"), ContextMenuStrip)
                  menu.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "印刷").PerformClick()
                  Assert.Equal(3, Core(main).PrintUICount)
                  Done(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J08_OpenInBrowserWritesThePageAndEndsAtTheErrorBox()
        ' The temp folder's html files are listed first, so the one page written by the button can
        ' be found by difference. Single fails if no new file appears, or more than one.
        Dim before = Directory.GetFiles(Path.GetTempPath(), "*.html")
        RunUi(Sub()
                  Dim main = Open()
                  main.txtEditor.Text = "# J08 page"
                  ' AnswerNextDialog answers the next message box with OK and records its text in
                  ' Said. Here opening the browser ends at that box, while the page file has
                  ' already been written.
                  Dim box = AnswerNextDialog(DialogResult.OK)
                  main.tsbOpenBrowser.PerformClick()
                  Assert.StartsWith("ブラウザで開けませんでした", box.Said)
                  Done(main)
              End Sub)
        ' The page is read after RunUi returns, when the window is already closed.
        Dim written = Directory.GetFiles(Path.GetTempPath(), "*.html").Except(before).Single()
        Dim html = File.ReadAllText(written)
        File.Delete(written)
        ' A .tmp file with the same base name is removed as well; File.Delete does not throw when
        ' that file is absent.
        File.Delete(Path.ChangeExtension(written, ".tmp"))
        Assert.Contains("<title>J08 page</title>", html)
        Assert.Contains(">J08 page</h1>", html)
        ' A browser has no WebView2 host: the copy button puts the code on the clipboard itself.
        Assert.Contains("if (!(window.chrome && window.chrome.webview)) navigator.clipboard.writeText(text); else", html)
    End Sub

    <Fact>
    Public Sub J13_DebugMenuShownByTheIniOpensHtmlAnalysis()
        ' The debug menu is only available when Debug/Visible is 1 as the window opens. The key is
        ' therefore written before Open and deleted in Finally.
        IniFileUtil.SetIniData(Ini(), "Debug", "Visible", "1")
        Try
            RunUi(Sub()
                      Dim main = Open()
                      Assert.True(main.DebugToolStripMenuItem.Available)
                      main.HtmlAnalysisToolStripMenuItem.PerformClick()
                      Assert.Equal(1, Core(main).DevToolsCount)
                      Done(main)
                  End Sub)
        Finally
            IniFileUtil.DelIniKey(Ini(), "Debug", "Visible")
        End Try
    End Sub

    <Fact>
    Public Sub J15_AnchorsStayInThePreviewAndWebLinksGoToTheBrowser()
        RunUi(Sub()
                  Dim main = Open()
                  ' An anchor on the local.mdview page and a mailto link are not cancelled. Each
                  ' web link ends at the error box, and its text is checked through Said.
                  Assert.False(Core(main).RaiseNavigationStarting("https://local.mdview/#top").Cancel)
                  Assert.False(Core(main).RaiseNavigationStarting("mailto:a@example.invalid").Cancel)
                  Dim box = AnswerNextDialog(DialogResult.OK)
                  Assert.False(Core(main).RaiseNavigationStarting("https://example.invalid/").Cancel)
                  Assert.StartsWith("リンクを開けませんでした。", box.Said)
                  box = AnswerNextDialog(DialogResult.OK)
                  ' A new-window request for an http link ends at the same box, with Handled left
                  ' False.
                  Assert.False(Core(main).RaiseNewWindowRequested("http://example.invalid/").Handled)
                  Assert.StartsWith("リンクを開けませんでした。", box.Said)
                  Done(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J16_CopyButtonPutsHtmlAndTextOnTheClipboard()
        RunUi(Sub()
                  Dim main = Open()
                  ' The JSON \n is a line feed. The clipboard's plain text gets CRLF, while the
                  ' HTML fragment keeps the bare LF, as the two assertions show.
                  Core(main).RaiseWebMessage("{""type"":""copy"",""text"":""Dim 日本\nx"",""html"":""<pre><code>Dim 日本\nx</code></pre>""}")
                  Assert.Equal("Dim 日本" & vbCrLf & "x", Clipboard.GetText())
                  Assert.Equal("<pre><code>Dim 日本" & vbLf & "x</code></pre>", Fragment(CStr(Clipboard.GetData(DataFormats.Html))))
                  Done(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J17_PreviewMenuCopiesSelectionImageAndLinkSelectsAllAndCloses()
        RunUi(Sub()
                  Dim main = Open()
                  Core(main).RaiseWebMessage(ContextMessage())
                  Dim menu = DirectCast(GetField(main, "currentContextMenu"), ContextMenuStrip)
                  Assert.True(menu.Visible)
                  ' The empty text is the separator between the three copy entries and the print
                  ' and select-all entries. The indexes 0, 1, 2 and 5 used below depend on this
                  ' order.
                  Assert.Equal({"コピー", "画像をコピー", "リンクアドレスをコピー", "", "印刷", "すべて選択"}, menu.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
                  ' closeAllMenus hides the menu, but its items still respond to the clicks below.
                  Core(main).RaiseWebMessage("{""type"":""closeAllMenus""}")
                  Assert.False(menu.Visible)
                  ' Copying the selection puts both its text and its HTML on the clipboard.
                  menu.Items(0).PerformClick()
                  Assert.Equal("sel", Clipboard.GetText())
                  Assert.Equal("<b>sel</b>", Fragment(CStr(Clipboard.GetData(DataFormats.Html))))
                  menu.Items(2).PerformClick()
                  Assert.Equal("https://example.invalid/", Clipboard.GetText())
                  menu.Items(5).PerformClick()
                  ' Select all and copy image do not touch the clipboard here; they send script to
                  ' the page, which is read back through LastScript.
                  Assert.Contains("selectAll", Core(main).LastScript)
                  menu.Items(1).PerformClick()
                  Assert.Contains("fetch(""https://local.mdview/pic.png"")", Core(main).LastScript)
                  ' The page answers that script with the image as a PNG data URL.
                  Assert.False(Clipboard.ContainsImage())
                  ' A 3 by 2 bitmap is encoded as PNG and posted back as a base64 data URL in an
                  ' imageBase64 message; only then does an image reach the clipboard.
                  Dim png As New MemoryStream()
                  Call New Bitmap(3, 2).Save(png, Imaging.ImageFormat.Png)
                  Core(main).RaiseWebMessage("{""type"":""imageBase64"",""data"":""data:image/png;base64," & Convert.ToBase64String(png.ToArray()) & """}")
                  Assert.True(Clipboard.ContainsImage()) ' Mono gives no image back (GetImage is Nothing), only this
                  Done(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J38_DarkThemeColoursTheWindowMenusAndPreview()
        IniFileUtil.SetIniData(Ini(), "Display", "Theme", "Dark")
        ' ReadThemeFromIni is called here and again in Finally, so both this window and later
        ' tests use the theme that is in the ini at that moment.
        AppThemeUtil.ReadThemeFromIni() ' as a new start reads it
        Try
            RunUi(Sub()
                      Dim main = Open()
                      Assert.Equal(Color.FromArgb(30, 30, 30), main.BackColor)
                      Assert.Equal(Color.FromArgb(37, 37, 38), main.txtEditor.BackColor)
                      Assert.Equal(Color.FromArgb(45, 45, 48), main.MenuStrip1.BackColor)
                      Assert.Contains("data-theme=""dark""", Core(main).DocumentHtml)
                      ' After switching back to Light, LoadIniData reapplies the settings to the
                      ' open window, and the strips must still have a renderer afterwards.
                      IniFileUtil.SetIniData(Ini(), "Display", "Theme", "Light")
                      main.LoadIniData()
                      ' Mono paints a strip without a renderer with a NullReferenceException.
                      Assert.NotNull(main.ToolStrip1.Renderer)
                      Assert.NotNull(main.ContextMenuStrip1.Renderer)
                      Done(main)
                  End Sub)
        Finally
            IniFileUtil.DelIniKey(Ini(), "Display", "Theme")
            AppThemeUtil.ReadThemeFromIni()
        End Try
    End Sub

    <Fact>
    Public Sub J39_AnIniChangeWhileRunningRerendersThePreview()
        Try
            RunUi(Sub()
                      Dim main = Open()
                      Assert.DoesNotContain("tr:nth-child(even)", Core(main).DocumentHtml)
                      ' No call follows this write: the running window notices the ini change by
                      ' itself and rerenders, and WaitFor polls for the striping CSS.
                      IniFileUtil.SetIniData(Ini(), "Markdown", "Table.Stripe", "1")
                      Assert.True(WaitFor(Function() Core(main).DocumentHtml.Contains("tr:nth-child(even)")), "the ini change was not applied")
                      Done(main)
                  End Sub)
        Finally
            IniFileUtil.DelIniKey(Ini(), "Markdown", "Table.Stripe")
        End Try
    End Sub

    <Fact>
    Public Sub J41_UpdateCheckReadsThePageAndIsDueAfterItsCycle()
        Dim page = "<p>更新日 2025.03.04</p><span class=""version"">2.1.10</span>"
        ' The result puts the version first and the date second.
        Assert.Equal(("2.1.10", "2025.03.04"), UpdateHelper.ParseVersionAndDate(page))
        Try
            IniFileUtil.SetIniData(Ini(), "VersionCheck", "CycleDays", "45")
            ' A cycle of 45 is not used as written and gives 1, while 7 is returned unchanged.
            Assert.Equal(1, UpdateHelper.GetUpdateCycle())
            IniFileUtil.SetIniData(Ini(), "VersionCheck", "CycleDays", "7")
            Assert.Equal(7, UpdateHelper.GetUpdateCycle())
            ' LastCheckedAt has not been written at this point, and the check is reported as due.
            Assert.True(UpdateHelper.IsVersionCheckDue(7))
            ' The value is three days old, written in the format that IsVersionCheckDue reads. A
            ' 7-day cycle is then not due, but a 3-day cycle is.
            IniFileUtil.SetIniData(Ini(), "VersionCheck", "LastCheckedAt", Now.AddDays(-3).ToString("yyyy/MM/dd HH:mm:ss"))
            Assert.False(UpdateHelper.IsVersionCheckDue(7))
            Assert.True(UpdateHelper.IsVersionCheckDue(3))
        Finally
            IniFileUtil.DelIniKey(Ini(), "VersionCheck", "CycleDays")
            IniFileUtil.DelIniKey(Ini(), "VersionCheck", "LastCheckedAt")
        End Try
    End Sub

    <Fact>
    Public Sub J42_HighlightJsTakesOnlyANewerVersionAndAMissingThemeFallsBack()
        ' IsNewerVersion is private and shared, so it is called through the type. 11.11.10 beating
        ' 11.11.9 shows that parts are compared as numbers. An equal version, an older one and a
        ' non-numeric latest are not newer, and an empty installed version counts as older.
        Dim newer = Function(latest As String, installed As String) CBool(CallPrivate(GetType(HighlightJsManager), "IsNewerVersion", latest, installed))
        Assert.True(newer("11.11.10", "11.11.9"))
        Assert.False(newer("11.11.1", "11.11.1"))
        Assert.False(newer("11.9.0", "11.11.1"))
        Assert.False(newer("next", "11.11.1"))
        Assert.True(newer("11.11.1", ""))
        ' The existing LastCheck is saved and put back in Finally, because this key is restored,
        ' not deleted.
        Dim lastCheck = IniFileUtil.GetIniData(Ini(), "HighlightJs", "LastCheck", "")
        Try
            IniFileUtil.SetIniData(Ini(), "HighlightJs", "LastCheck", Now.AddDays(-29).ToString("yyyy-MM-dd"))
            Assert.False(CBool(CallPrivate(GetType(HighlightJsManager), "IsUpdateCheckRequired")))
            ' A check 29 days old needs no update check, but one 31 days old does, so the limit
            ' lies between the two.
            IniFileUtil.SetIniData(Ini(), "HighlightJs", "LastCheck", Now.AddDays(-31).ToString("yyyy-MM-dd"))
            Assert.True(CBool(CallPrivate(GetType(HighlightJsManager), "IsUpdateCheckRequired")))
            IniFileUtil.SetIniData(Ini(), "HTML", "HighLightJsThemeName", "missing.min.css")
            RunUi(Sub()
                      ' The window is only constructed, never shown, and Using disposes it after
                      ' the one private call.
                      Using main As New F010_Main()
                          ' A theme file that cannot be found falls back to vs.min.css on the
                          ' local.highlight.css host, and the next assertion shows that this
                          ' fallback is written back to the ini.
                          Assert.Equal("https://local.highlight.css/vs.min.css", CallPrivate(main, "GetValidatedHighlightThemeUrl"))
                      End Using
                  End Sub)
            Assert.Equal("vs.min.css", IniFileUtil.GetIniData(Ini(), "HTML", "HighLightJsThemeName", ""))
        Finally
            IniFileUtil.SetIniData(Ini(), "HighlightJs", "LastCheck", lastCheck)
            IniFileUtil.DelIniKey(Ini(), "HTML", "HighLightJsThemeName")
        End Try
    End Sub

    ' Answers MathJaxManager's two requests: the package data from the registry, then the package.
    Private Class PackageServer
        Inherits HttpMessageHandler
        ''' <summary>
        ''' package is the archive served for the .tgz request; integrity is put into the registry
        ''' JSON for the manager to check against that archive.
        ''' </summary>
        Private ReadOnly package As Byte(), integrity As String
        Sub New(package As Byte(), integrity As String)
            Me.package = package
            Me.integrity = integrity
        End Sub
        Protected Overrides Function SendAsync(request As HttpRequestMessage, token As CancellationToken) As Task(Of HttpResponseMessage)
            ' Requests are routed by path. One ending in .tgz gets the archive; any other gets
            ' registry JSON whose tarball URL ends in .tgz, so the manager's follow-up request
            ' takes the package branch.
            Dim isPackage = request.RequestUri.AbsolutePath.EndsWith(".tgz")
            Dim body As HttpContent = If(isPackage, New ByteArrayContent(package),
                New StringContent("{""dist"":{""tarball"":""http://127.0.0.1/mathjax-3.2.2.tgz"",""integrity"":""" & integrity & """}}"))
            Return Task.FromResult(New HttpResponseMessage(HttpStatusCode.OK) With {.Content = body})
        End Function
    End Class

    <Fact>
    Public Sub J43_MathJaxInstallsAPackageWithTheRightHashAndRefusesAWrongOne()
        Dim work = TempDir()
        Dim es5 = Path.Combine(work, "package", "es5")
        ' Each file under package/es5 holds its own name as content. tar runs from the work
        ' folder, so the paths in the archive start with package/.
        For Each name In {"tex-mml-chtml.js", "output/chtml/fonts/woff-v2/MathJax_Zero.woff", "output/chtml/fonts/woff-v2/MathJax_Main-Regular.woff",
                          "output/chtml/fonts/woff-v2/MathJax_Math-Italic.woff", "output/chtml/fonts/woff-v2/MathJax_Size2-Regular.woff", "output/chtml/fonts/woff-v2/MathJax_Size4-Regular.woff"}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(es5, name)))
            File.WriteAllText(Path.Combine(es5, name), name)
        Next
        Process.Start(New ProcessStartInfo("tar", "-czf mathjax.tgz package") With {.WorkingDirectory = work, .UseShellExecute = False}).WaitForExit()
        Dim package = File.ReadAllBytes(Path.Combine(work, "mathjax.tgz"))

        Dim root = MathJaxManager.GetRootPath()
        Dim saved = root & ".saved"
        ' The real install folder is moved aside and moved back in Finally, so the test starts
        ' with nothing installed.
        If Directory.Exists(root) Then Directory.Move(root, saved)
        ' DownloadClient is a private shared field. Replacing it sends the manager's downloads to
        ' PackageServer, and the original client is put back in Finally.
        Dim client = GetType(MathJaxManager).GetField("DownloadClient", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim original = client.GetValue(Nothing)
        Try
            ' This integrity does not match the archive, so the install is refused. IsReady stays
            ' False, the script URL points at the CDN, and no .mathjax-* working folder is left
            ' beside the root.
            client.SetValue(Nothing, New HttpClient(New PackageServer(package, "sha512-" & Convert.ToBase64String(New Byte(63) {}))))
            MathJaxManager.InitializeAsync().Wait()
            Assert.False(MathJaxManager.IsReady())
            Assert.Equal("https://cdn.jsdelivr.net/npm/mathjax@3.2.2/es5/tex-mml-chtml.js", MathJaxManager.GetScriptUrl())
            Assert.Empty(Directory.GetDirectories(Path.GetDirectoryName(root), ".mathjax-*"))

            ' Here the integrity is sha512- followed by the base64 SHA-512 hash of the archive
            ' itself. With it the install succeeds, and the script is served from the
            ' local.mathjax host.
            client.SetValue(Nothing, New HttpClient(New PackageServer(package, "sha512-" & Convert.ToBase64String(SHA512.Create().ComputeHash(package)))))
            MathJaxManager.InitializeAsync().Wait()
            Assert.True(MathJaxManager.IsReady())
            Assert.Equal("https://local.mathjax/tex-mml-chtml.js", MathJaxManager.GetScriptUrl())
        Finally
            client.SetValue(Nothing, original)
            If Directory.Exists(root) Then Directory.Delete(root, True)
            If Directory.Exists(saved) Then Directory.Move(saved, root)
        End Try
    End Sub

    <Fact>
    Public Sub J44_WebSourcesAreRestoredWithoutTouchingAKeptFile()
        Dim dir = TempDir()
        Dim kept = Path.Combine(dir, "css", "HighlightThemes", "vs.min.css")
        Dim broken = Path.Combine(dir, "js", "highlight", "highlight.min.js")
        Directory.CreateDirectory(Path.GetDirectoryName(kept))
        Directory.CreateDirectory(Path.GetDirectoryName(broken))
        File.WriteAllText(kept, "mine")
        ' One file has content and the other is empty. Restoring rewrites the empty file and adds
        ' the missing ones, ending with 14 files, but leaves the file with content unchanged.
        File.WriteAllText(broken, "")
        WebSourceFallbackManager.RestoreMissingFiles(dir)
        Assert.Equal(14, Directory.GetFiles(dir, "*", SearchOption.AllDirectories).Length)
        Assert.Equal("mine", File.ReadAllText(kept))
        Assert.True(New FileInfo(broken).Length > 0)
    End Sub
End Class
