' Shared helpers for a WinForms Markdown tool. Some build the paths of files kept beside the
' executable or beside the settings file from IniFileUtil.GetIniPath, open an .md file picker, and
' give buttons hover and click colors. Others turn string keys into encodings and line endings.
' The text helpers normalize line breaks, count breaks in a text box selection, and rewrite
' relative Markdown image paths into slash-separated web paths. A long built-in guide shows each
' Markdown construct as source and as rendered text. The module declares no fields, so its
' functions can be called in any order.
Imports System.Drawing
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Xml
Imports BRALATO.EncodingOptions.TextEncodingFlags
Imports BRALATO.PathAscender

Namespace BRALATO
Module Common1
    ''' <summary>
    ''' Each call builds a new UTF-8 encoding that writes a byte-order mark, the same choice
    ''' GetEncodingFromKey makes for "utf8_bom" and for unknown keys.
    ''' </summary>
    Public Function myEnc() As System.Text.Encoding
        Return New System.Text.UTF8Encoding(True)
    End Function

    ''' <summary>
    ''' readme.pdf is looked up next to the running executable, not beside the settings file used by
    ''' the path helpers further down.
    ''' </summary>
    Public Function getReadmePath() As String
        Return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), "readme.pdf")
    End Function

    ' 指定されたパス（ファイル・ディレクトリ）を優先してダイアログを開く
    Public Function OpenFileDialogWithFallback(Optional iCurrentPath As String = vbTab) As String
        ' 戻り値変数の初期化
        OpenFileDialogWithFallback = vbTab

        ' ダイアログ作成
        Using dialog As New OpenFileDialog
            ' Ends up holding either an existing file path or a directory path; the File.Exists
            ' test below decides which dialog properties it fills.
            Dim tInitialDir As String
            ' The .md entry is listed first, so it is the filter selected when the dialog opens.
            dialog.Filter = "マークダウン (*.md)|*.md|すべてのファイル (*.*)|*.*"
            dialog.Title = "ファイルを選択してください"

            ' ファイル指定があればそれを優先
            If System.IO.File.Exists(iCurrentPath) Then
                ' An existing file is kept whole so the dialog can preselect its name.
                tInitialDir = iCurrentPath
            ElseIf System.IO.Directory.Exists(iCurrentPath) Then
                tInitialDir = iCurrentPath
            Else
                ' Reached when the argument is neither a file nor a directory, as with the default
                ' vbTab, so ResolveValidDirectory supplies the folder. TrimEnd followed by
                ' appending leaves exactly one trailing backslash: "C:\docs" and "C:\docs\" both
                ' become "C:\docs\".
                tInitialDir = ResolveValidDirectory(iCurrentPath, Nothing).TrimEnd("\"c) & "\"
            End If

            ' For a file, "C:\docs\a.md" splits into FileName "a.md" and InitialDirectory
            ' "C:\docs"; any other string is used whole as the starting folder.
            If System.IO.File.Exists(tInitialDir) Then
                ' ファイルの場合
                dialog.FileName = System.IO.Path.GetFileName(tInitialDir)
                dialog.InitialDirectory = System.IO.Path.GetDirectoryName(tInitialDir)
            Else
                ' ディレクトリの場合
                dialog.InitialDirectory = tInitialDir
            End If

            ' ダイアログ表示
            If dialog.ShowDialog = DialogResult.OK Then
                ' Set only on OK; after Cancel or closing the dialog the caller receives the vbTab
                ' assigned at the start, not an empty string.
                OpenFileDialogWithFallback = dialog.FileName
            End If
        End Using
    End Function

    ''' <summary>
    ''' seedText.md lives in the folder of the settings file from IniFileUtil.GetIniPath, as do
    ''' history.lst and shortcuts.xml below, so all three move with that path.
    ''' </summary>
    Public Function getSeedTextPath() As String
        Return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(IniFileUtil.GetIniPath), "seedText.md")
    End Function

    Public Function getHistoryPath() As String
        Return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(IniFileUtil.GetIniPath), "history.lst")
    End Function

    Public Function getShortcutPath() As String
        Return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(IniFileUtil.GetIniPath), "shortcuts.xml")
    End Function

    ''' <summary>
    ''' The lambdas capture the colors passed to this call. Each call adds four more handlers, so
    ''' calling it twice on one button runs both sets, and the set added last decides the final
    ''' color.
    ''' </summary>
    Public Sub ApplyButtonEffects(btn As Button,
                                    baseColor As Color,
                                    hoverColor As Color,
                                    clickColor As Color,
                                    textColor As Color)
        btn.BackColor = baseColor
        btn.ForeColor = textColor

        AddHandler btn.MouseEnter, Sub(s, e) btn.BackColor = hoverColor
        AddHandler btn.MouseLeave, Sub(s, e) btn.BackColor = baseColor
        AddHandler btn.MouseDown, Sub(s, e) btn.BackColor = clickColor
        ' Releasing the mouse returns to the hover color, not the base color, because the pointer
        ' is still over the button; MouseLeave restores the base color afterwards.
        AddHandler btn.MouseUp, Sub(s, e) btn.BackColor = hoverColor
    End Sub

    ''' <summary>
    ''' CRLF must be replaced first. If lone CR went first, each "\r\n" would become two LFs and
    ''' double every break. For example, "a\r\nb\rc\n" becomes "a\nb\nc\n", and then each \n becomes
    ''' "\r\n".
    ''' </summary>
    Public Function NormalizeToCrLf(iText As String) As String
        ' Nothing comes back as Nothing and an empty string comes back empty, so callers still
        ' have to handle Nothing.
        If iText Is Nothing Then Return Nothing

        ' いったんすべて \n に統一してから…
        Return iText.Replace(vbCrLf, vbLf) _
                    .Replace(vbCr, vbLf) _
                    .Replace(vbLf, vbCrLf)
    End Function

    ' 名前（大文字小文字を区別しない）で使えるエンコード一覧
    ' 'utf8_bom', 'utf16le_nobom' など
    Public Function GetEncodingFromKey(key As String) As System.Text.Encoding
        '// .NET Core / .NET5+ で cp932 など使用可能にする
        Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)

        ' The key is matched after ToLowerInvariant, so "UTF8_BOM" and "utf8_bom" select the same
        ' case; a Nothing key throws here, while an unknown one falls to the last case.
        Select Case key.ToLowerInvariant()
            Case "utf8_bom" : Return New UTF8Encoding(encoderShouldEmitUTF8Identifier:=True)
            Case "utf8_nobom" : Return New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False)
            Case "utf16le_bom" : Return System.Text.Encoding.Unicode          ' BOMあり、LE
            Case "utf16le_nobom" : Return New UnicodeEncoding(bigEndian:=False, byteOrderMark:=False)
            Case "utf16be_bom" : Return System.Text.Encoding.BigEndianUnicode  ' BOMあり、BE
            Case "utf16be_nobom" : Return New UnicodeEncoding(bigEndian:=True, byteOrderMark:=False)
            ' This name resolves because the code-pages provider was registered at the top of the
            ' method; on .NET Core and later, GetEncoding throws for it without that provider.
            Case "sjis" : Return System.Text.Encoding.GetEncoding("shift_jis")
            ' Unknown keys, the empty string included, give UTF-8 with a BOM, the same encoding as
            ' "utf8_bom" and myEnc.
            Case Else : Return New UTF8Encoding(True) ' fallback（未来仕様回避）
        End Select
    End Function

    ' keyをEOLに変換
    Public Function GetEolFromKey(key As String) As String
        ' Matched case-insensitively like GetEncodingFromKey; unknown or empty keys give
        ' Environment.NewLine, and a Nothing key throws.
        Select Case key.ToLowerInvariant()
            Case "crlf" : Return vbCrLf
            Case "lf" : Return vbLf
            Case "cr" : Return vbCr
            Case Else : Return Environment.NewLine
        End Select
    End Function

    ' highlight.jsテーマのデフォルトプリセットを返すヘルパー
    Public Function GetDefaultThemes() As List(Of HighlightjsTheme)
        ' A fresh list is built on every call, so a caller that edits or sorts it does not change
        ' what later calls return.
        Return New List(Of HighlightjsTheme) From {
                New HighlightjsTheme With {.Name = "vs.min.css", .Comment = "Visual Studio風（明るめ）"},
                New HighlightjsTheme With {.Name = "vs2015.min.css", .Comment = "Visual Studio 2015風（暗色）"},
                New HighlightjsTheme With {.Name = "github.min.css", .Comment = "GitHub風（明るく見やすい）"},
                New HighlightjsTheme With {.Name = "monokai.min.css", .Comment = "モノカイ（暗色・映える）"},
                New HighlightjsTheme With {.Name = "atom-one-dark.min.css", .Comment = "Atom風ダークテーマ"}
            }
    End Function

    ''' <summary>
    ''' Only image links of the form ![alt](path) are rewritten; ordinary links and other text pass
    ''' through unchanged. Both groups are lazy, so the path ends at the first ")": a title such as
    ''' ![a](p.png "t") puts p.png "t" into the path group.
    ''' </summary>
    Public Function ConvertMarkdownPaths(markdownText As String, currentDirectory As String, Optional webRootPath As String = "") As String
        ' Markdownの画像記法をパターンマッチ
        Dim imagePattern As String = "!\[(.*?)\]\((.+?)\)"
        ' Built on every call; the pattern is not cached between calls.
        Dim tRegex As New Regex(imagePattern)

        ' 置換処理
        Return tRegex.Replace(markdownText, Function(match)
                                                ' The Try wraps each image separately. If one path
                                                ' throws, for instance on invalid characters in
                                                ' GetFullPath, only that image keeps its original
                                                ' text and the rest are still converted.
                                                Try
                                                    Dim altText As String = match.Groups(1).Value
                                                    Dim origPath As String = match.Groups(2).Value

                                                    ' Progress and warnings go only to the console; the
                                                    ' caller gets just the rewritten text and cannot
                                                    ' tell which images changed.
                                                    Console.WriteLine($"相対パス検出: {origPath}")

                                                    ' 絶対パスまたはURLならそのまま返す
                                                    If Uri.IsWellFormedUriString(origPath, UriKind.Absolute) OrElse origPath.StartsWith("/") Then
                                                        Console.WriteLine($"既に絶対パスまたはURL: {origPath}")
                                                        Return match.Value
                                                    End If

                                                    ' 相対パスから絶対パスに変換（Markdownファイルのディレクトリ基準）
                                                    Dim absPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(currentDirectory, origPath))

                                                    ' webRootPathをベースにウェブパスに変換
                                                    Dim webPath As String
                                                    ' The comparison ignores case because Windows paths
                                                    ' do. With currentDirectory "C:\docs", webRootPath
                                                    ' "C:\docs\" or "C:\docs" and "img\a.png", absPath is
                                                    ' "C:\docs\img\a.png" and webPath is "/img/a.png".
                                                    If Not String.IsNullOrEmpty(webRootPath) AndAlso absPath.StartsWith(webRootPath, StringComparison.OrdinalIgnoreCase) Then
                                                        ' webRootPathが渡されていて、マッチする場合
                                                        webPath = "/" & absPath.Substring(webRootPath.Length).TrimStart("\"c, "/"c).Replace("\", "/")
                                                    Else
                                                        ' webRootPathが指定されていない、またはマッチしない場合
                                                        ' ここでは単純にフルパスをウェブパスとして解釈し、スラッシュに変換します。
                                                        webPath = absPath.Replace("\", "/")
                                                        ' Here the drive letter stays in the result, e.g.
                                                        ' "D:\pics\b.png" becomes "D:/pics/b.png".
                                                        Console.WriteLine("警告: webRootPath が指定されていないか、フルパスがwebRootPathから始まりません。生成されたパスがウェブで有効か確認してください。")
                                                    End If

                                                    Console.WriteLine($"ウェブパス変換後: {webPath}")
                                                    ' Alt text is kept and only the path is swapped.
                                                    ' With currentDirectory "C:\docs\sub" and
                                                    ' webRootPath "C:\docs", "![logo](..\shared\a.png)"
                                                    ' resolves to "C:\docs\shared\a.png" and becomes
                                                    ' "![logo](/shared/a.png)".
                                                    Return $"![{altText}]({webPath})"
                                                Catch ex As Exception
                                                    Console.WriteLine($"変換エラー: {ex.Message}")
                                                    ' On failure the whole original match, alt text and
                                                    ' path, is returned as it was.
                                                    Return match.Value
                                                End Try
                                            End Function)
    End Function

    ''' <summary>
    ''' Alternatives are tried left to right, so "\r\n" counts once rather than as a CR plus an LF:
    ''' "a\r\nb\nc\r" gives 3. An empty selection gives 0 without running the regex.
    ''' </summary>
    Public Function CountNewLinesInSelection(tb As TextBox) As Integer
        Dim selected As String = tb.SelectedText
        If String.IsNullOrEmpty(selected) Then Return 0
        ' マッチする改行文字をすべてカウント
        Dim pattern As String = "\r\n|\n|\r"
        Return Regex.Matches(selected, pattern).Count
    End Function

    ' ユーザーにガイドと表示例をセルフレンダリング方式で示す
    Public Function GetInitialMarkdownMessage() As String
        ' Each section prints a construct inside a fenced block and then repeats it raw, so the
        ' preview renders the source and its result one after the other. The 60000 capacity is
        ' only a starting buffer size; AppendLine ends each line with Environment.NewLine.
        Dim sb As New StringBuilder(60000)

        sb.AppendLine("# 📖 Markdown の基本ガイド")
        sb.AppendLine("")
        sb.AppendLine("以下は Markdown の代表的な記法と、実際の表示例です。")
        sb.AppendLine("")
        sb.AppendLine("---")
        sb.AppendLine("")

        sb.AppendLine("## 🧩 見出し")
        sb.AppendLine("")
        sb.AppendLine("```markdown")
        sb.AppendLine("# タイトル（レベル1）")
        sb.AppendLine("## サブタイトル（レベル2）")
        sb.AppendLine("### 小見出し（レベル3）")
        sb.AppendLine("```")
        sb.AppendLine("")
        sb.AppendLine("➡️ **表示例：**")
        sb.AppendLine("")
        sb.AppendLine("# タイトル（レベル1）  ")
        sb.AppendLine("## サブタイトル（レベル2）  ")
        sb.AppendLine("### 小見出し（レベル3）")
        sb.AppendLine("")
        sb.AppendLine("---")
        sb.AppendLine("")

        sb.AppendLine("## ✨ 強調表現")
        sb.AppendLine("")
        sb.AppendLine("```markdown")
        sb.AppendLine("**太字**")
        sb.AppendLine("*斜体*")
        sb.AppendLine("```")
        sb.AppendLine("")
        sb.AppendLine("➡️ **表示例：**")
        sb.AppendLine("")
        ' Two trailing spaces make a Markdown hard line break, so the bold and italic examples
        ' render on separate lines instead of joining into one paragraph.
        sb.AppendLine("**太字**  ")
        sb.AppendLine("*斜体*")
        sb.AppendLine("")
        sb.AppendLine("---")
        sb.AppendLine("")

        sb.AppendLine("## 📋 リスト")
        sb.AppendLine("")
        sb.AppendLine("```markdown")
        sb.AppendLine("- アイテム1")
        sb.AppendLine("- アイテム2")
        sb.AppendLine("  - サブアイテム")
        sb.AppendLine("")
        sb.AppendLine("1. 手順1")
        sb.AppendLine("2. 手順2")
        sb.AppendLine("```")
        sb.AppendLine("")
        sb.AppendLine("➡️ **表示例：**")
        sb.AppendLine("")
        sb.AppendLine("- アイテム1  ")
        sb.AppendLine("- アイテム2  ")
        sb.AppendLine("  - サブアイテム")
        sb.AppendLine("")
        sb.AppendLine("1. 手順1  ")
        sb.AppendLine("2. 手順2")
        sb.AppendLine("")
        sb.AppendLine("---")
        sb.AppendLine("")

        sb.AppendLine("## 🔗 リンクと画像")
        sb.AppendLine("")
        sb.AppendLine("```markdown")
        sb.AppendLine("[Google](https://www.google.com)")
        sb.AppendLine("```")
        sb.AppendLine("")
        sb.AppendLine("➡️ **表示例：**")
        sb.AppendLine("")
        sb.AppendLine("[Google](https://www.google.com)  ")
        sb.AppendLine("")
        sb.AppendLine("---")
        sb.AppendLine("")

        sb.AppendLine("## 💬 引用")
        sb.AppendLine("")
        sb.AppendLine("```markdown")
        sb.AppendLine("> これは引用です。  ")
        sb.AppendLine("`インラインコード`")
        sb.AppendLine("")
        sb.AppendLine("```")
        sb.AppendLine("")
        sb.AppendLine("➡️ **表示例：**")
        sb.AppendLine("")
        sb.AppendLine("> これは引用です。  ")
        sb.AppendLine("`インラインコード`  ")
        sb.AppendLine("---")
        sb.AppendLine("## 📐 数式")
        sb.AppendLine("```markdown")
        ' The $$ lines mark a display math block and $...$ marks inline math; the example renders
        ' only where the preview supports math.
        sb.AppendLine("$$")
        sb.AppendLine("\left( \sum_{k=1}^n a_k b_k \right)^{\!\!2} \leq")
        sb.AppendLine("\left( \sum_{k=1}^n a_k^2 \right) \left( \sum_{k=1}^n b_k^2 \right)")
        sb.AppendLine("$$")
        sb.AppendLine("")
        sb.AppendLine("x^2 + y^2 = 1 をインライン表示すると $x^2 + y^2 = 1$ になります。")
        sb.AppendLine("```")
        sb.AppendLine("➡️ **表示例：**")
        sb.AppendLine("$$")
        sb.AppendLine("\left( \sum_{k=1}^n a_k b_k \right)^{\!\!2} \leq")
        sb.AppendLine("\left( \sum_{k=1}^n a_k^2 \right) \left( \sum_{k=1}^n b_k^2 \right)")
        sb.AppendLine("$$")
        sb.AppendLine("")
        sb.AppendLine("x^2 + y^2 = 1 をインライン表示すると $x^2 + y^2 = 1$ になります。")
        sb.AppendLine("")
        sb.AppendLine("---")

        sb.AppendLine("## </>コードブロック")
        sb.AppendLine("")
        ' The outer fence uses four backticks so the inner ``` lines show as text instead of
        ' closing the block.
        sb.AppendLine("````markdown")
        sb.AppendLine("```csharp")
        sb.AppendLine("using System;")
        sb.AppendLine("")
        sb.AppendLine("class Program")
        sb.AppendLine("{")
        sb.AppendLine("    static void Main()")
        sb.AppendLine("    {")
        ' A doubled quote inside a VB string is one quote character, so the guide shows
        ' Console.WriteLine("Hello World");.
        sb.AppendLine("        Console.WriteLine(""Hello World"");")
        sb.AppendLine("    }")
        sb.AppendLine("}")
        sb.AppendLine("```")
        sb.AppendLine("````")
        sb.AppendLine("")
        sb.AppendLine("➡️ **表示例：**")
        sb.AppendLine("```csharp")
        sb.AppendLine("using System;")
        sb.AppendLine("")
        sb.AppendLine("class Program")
        sb.AppendLine("{")
        sb.AppendLine("    static void Main()")
        sb.AppendLine("    {")
        sb.AppendLine("        Console.WriteLine(""Hello World"");")
        sb.AppendLine("    }")
        sb.AppendLine("}")
        sb.AppendLine("```")
        sb.AppendLine("")
        ' &#96; is the HTML entity for a backtick, so the character is displayed instead of
        ' starting inline code.
        sb.AppendLine("> ⚠️ Markdownでは、コードブロックやインラインコードの囲みにバッククォート（&#96;）を使用します。  ")
        sb.AppendLine("「&#96;」はシングルクォート（'）ではなく、バッククォートです。  ")
        sb.AppendLine("見た目が似ていますが、用途が異なるため混同しないよう注意してください。  ")
        sb.AppendLine("※日本語配列キーボードでは、バッククォートは「@」キーの位置に割り当てられていることが多いです。")
        sb.AppendLine("")
        sb.AppendLine("---")
        sb.AppendLine("")

        sb.AppendLine("## 🖌️ 文字修飾（カスタムスタイル）")
        sb.AppendLine("")
        sb.AppendLine("Markdownでは基本的な装飾に加えて、HTMLタグや拡張記法を使って色やハイライトを加えることができます。")
        sb.AppendLine("")
        sb.AppendLine("### 🔴 色を指定する方法")
        sb.AppendLine("")
        sb.AppendLine("```markdown")
        ' The {style=...} suffix takes effect only in a renderer with an attribute extension; the
        ' <span> line below needs only HTML support.
        sb.AppendLine("赤い文字1{style=""color:red""}")
        sb.AppendLine("<span style=""color:red;"">赤い文字2</span>")
        sb.AppendLine("```")
        sb.AppendLine("")
        sb.AppendLine("➡️ **表示例：**")
        sb.AppendLine("")
        sb.AppendLine("赤い文字1{style=""color:red""}  ")
        sb.AppendLine("<span style=""color:red;"">赤い文字2</span>")
        sb.AppendLine("")
        sb.AppendLine("> ⚠️ HTMLタグ `<span>` はほぼすべての環境で動作しますが、Markdownの純粋性は損なわれます。")
        sb.AppendLine("")
        sb.AppendLine("---")
        sb.AppendLine("")

        sb.AppendLine("### 🟨 ハイライト（==記法）")
        sb.AppendLine("")
        sb.AppendLine("```markdown")
        sb.AppendLine("==ハイライトされたテキスト==")
        sb.AppendLine("```")
        sb.AppendLine("")
        sb.AppendLine("➡️ **表示例：**")
        sb.AppendLine("")
        sb.AppendLine("==ハイライトされたテキスト==")
        sb.AppendLine("")
        sb.AppendLine("---")
        sb.AppendLine("")

        sb.AppendLine("### 🔴🟨 色付きハイライト（HTML併用）")
        sb.AppendLine("")
        sb.AppendLine("```markdown")
        sb.AppendLine("==<span style=""color:red;"">赤い文字ハイライト</span>==")
        sb.AppendLine("==<span style=""color:red; font-weight:bold; text-shadow:1px 1px 2px gray;"">赤い文字ハイライト2</span>==")
        sb.AppendLine("```")
        sb.AppendLine("")
        sb.AppendLine("➡️ **表示例：**")
        sb.AppendLine("")
        sb.AppendLine("==<span style=""color:red;"">赤い文字ハイライト</span>==  ")
        sb.AppendLine("==<span style=""color:red; font-weight:bold; text-shadow:1px 1px 2px gray;"">赤い文字ハイライト2</span>==")
        sb.AppendLine("")
        sb.AppendLine("---")
        sb.AppendLine("")

        sb.AppendLine("### 🧱 見出しと組み合わせた装飾")
        sb.AppendLine("")
        sb.AppendLine("```markdown")
        sb.AppendLine("#### ==<span style=""color:red; font-weight:bold; text-shadow:1px 1px 2px gray;"">赤い文字ハイライト3</span>==")
        sb.AppendLine("```")
        sb.AppendLine("")
        sb.AppendLine("➡️ **表示例：**")
        sb.AppendLine("")
        sb.AppendLine("#### ==<span style=""color:red; font-weight:bold; text-shadow:1px 1px 2px gray;"">赤い文字ハイライト3</span>==")
        sb.AppendLine("")
        sb.AppendLine("> ⚠️ 見出し内での装飾は、Markdownエンジンによっては正しく解釈されない場合があります。")
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("---")
        sb.AppendLine("")

        sb.AppendLine("## 🧪 Markdown拡張による文字修飾テクニック")
        sb.AppendLine("")
        sb.AppendLine("### ✅ 打ち消し線（取り消し線）")
        sb.AppendLine("")
        sb.AppendLine("```markdown")
        sb.AppendLine("~~取り消したい文字~~")
        sb.AppendLine("```")
        sb.AppendLine("")
        sb.AppendLine("➡️ **表示例：** ~~取り消したい文字~~")
        sb.AppendLine("")
        sb.AppendLine("---")
        sb.AppendLine("")

        sb.AppendLine("### 🔢 上付き・下付き文字")
        sb.AppendLine("")
        sb.AppendLine("```markdown")
        sb.AppendLine("H~2~O は水  ")
        sb.AppendLine("E = mc^2^ は有名な式")
        sb.AppendLine("```")
        sb.AppendLine("")
        sb.AppendLine("➡️ **表示例：**  ")
        ' The display example uses literal subscript and superscript characters rather than ~2~
        ' and ^2^, so it reads correctly whether or not the renderer supports that syntax.
        sb.AppendLine("H₂O は水  ")
        sb.AppendLine("E = mc² は有名な式")
        sb.AppendLine("")
        sb.AppendLine("---")
        sb.AppendLine("")

        sb.AppendLine("### 🧩 絵文字（Emoji）")
        sb.AppendLine("")
        sb.AppendLine("```markdown")
        sb.AppendLine(":smile: :rocket: :sparkles:")
        sb.AppendLine("```")
        sb.AppendLine("")
        ' Emoji are written as the characters themselves, so this line needs no shortcode support
        ' to render.
        sb.AppendLine("➡️ **表示例：** 😄 🚀 ✨  ")

        Return sb.ToString()
    End Function

    ' 選択可能なマークダウン貼り付けオプション
    <Flags()>
    Public Enum MarkdownPasteOptionFlags As Long
        None = 0
        ''' <summary>
        ''' Each option is a distinct bit so options can be combined with Or and tested with And;
        ''' this is the only option defined here.
        ''' </summary>
        ConvertMathDelimiter = 1
    End Enum

End Module
End Namespace
