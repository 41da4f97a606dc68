Imports System.IO
Imports System.Text.RegularExpressions

Namespace BRALATO
''' <summary>
''' Both public functions start from GetTitle, so the page title and the offered file name come from
''' the same line of the text; they differ only in what is done to it afterwards.
''' </summary>
Friend Module MarkdownUtil

    ''' <summary>
    ''' Markdown 本文からページタイトルを作る（最初の見出し、無ければ最初の空でない行）。
    ''' &lt; &gt; &amp; " はエスケープするので、そのまま &lt;title&gt; に入れてよい。
    ''' 何も残らないときは fallback。
    ''' </summary>
    Public Function GetSafeHtmlTitle(markdown As String, fallback As String, maxLength As Integer) As String
        Dim title As String = GetTitle(markdown, maxLength)
        If title = "" Then title = fallback
        ' & is replaced first, because replacing it later would turn the "&lt;" just produced into
        ' "&amp;lt;". For example, a<b&c becomes a&lt;b&amp;c.
        Return title.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
    End Function

    ''' <summary>
    ''' GetSafeHtmlTitle と同じタイトルから、ファイル名に使えない文字を除いたもの。
    ''' 何も残らないときは fallback。
    ''' </summary>
    Public Function GetSafeFileName(markdown As String, fallback As String, maxLength As Integer) As String
        ' GetInvalidFileNameChars depends on the platform, so these listed characters are added to
        ' make sure they are removed everywhere.
        Dim invalid = Path.GetInvalidFileNameChars().Concat("\/:*?""<>|".ToCharArray())
        ' For example, "## 今日の*メモ*?" titles as 今日のメモ?, and dropping the ? gives 今日のメモ.
        Dim name As String = New String(GetTitle(markdown, maxLength).Where(Function(c) Not invalid.Contains(c)).ToArray()).Trim()
        If name = "" Then Return fallback
        Return name
    End Function

    ''' <summary>最初の見出し（無ければ最初の空でない行）から Markdown の記号を除き、maxLength 文字までにする。</summary>
    Private Function GetTitle(markdown As String, maxLength As Integer) As String
        If String.IsNullOrEmpty(markdown) Then Return ""
        ' Dropping CR lets CRLF and LF text split into the same lines.
        Dim lines = markdown.Replace(vbCr, "").Split(ControlChars.Lf)

        ' A heading anywhere wins over earlier text, so "> intro" followed by "## x" gives x. The
        ' pattern allows at most three leading spaces and needs a space after the #s, so "#tag" is
        ' not a heading.
        Dim line As String = lines.FirstOrDefault(Function(l) Regex.IsMatch(l, "^\s{0,3}#{1,6}\s+\S"))
        ' A line of "***" strips to nothing and is passed over, while "---" is kept as text.
        If line Is Nothing Then line = lines.FirstOrDefault(Function(l) StripMarks(l) <> "")
        If line Is Nothing Then Return ""

        Dim title As String = StripMarks(line)
        If title.Length > maxLength Then title = title.Substring(0, maxLength).TrimEnd()
        Return title
    End Function

    ''' <summary>行頭の見出し・引用・リスト記号と、強調・コード・リンクの記号を除く。</summary>
    Private Function StripMarks(line As String) As String
        Dim s As String = line.Trim()
        ' The group repeats, so "> - 1. text" loses all three markers and leaves text.
        s = Regex.Replace(s, "^(#{1,6}\s+|>\s*|[-*+]\s+|\d+[.)]\s+)+", "")  ' 見出し・引用・リスト
        ' A space is needed before the #s, so "C#" keeps its #.
        s = Regex.Replace(s, "\s+#+$", "")                                   ' 閉じの #
        s = Regex.Replace(s, "!?\[([^\]]*)\]\([^)]*\)", "$1")                ' リンク・画像 → テキスト
        ' These characters are removed anywhere in the line, so snake_case becomes snakecase.
        s = Regex.Replace(s, "[*_~`]", "")                                   ' 強調・取り消し・コード
        Return s.Trim()
    End Function

End Module
End Namespace
