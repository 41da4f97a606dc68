' Builds a sorted list of family names for installed fonts that can show Japanese and whose glyphs
' have equal widths. Each system typeface is turned into a GlyphTypeface and checked for Japanese
' coverage. It is then checked for equal widths by adding up per-character advance widths through
' its character-to-glyph map. Last, it is named by its Japanese, English or first listed family
' name.
Imports System.Globalization
Imports System.Windows.Media

Namespace BRALATO
''' <summary>
''' モノスペースフォントを列挙する。WPFのフォントレンダリングを用いて
''' （GDI+を使わないのでアプリケーション起動中にフォントをインストールしても反映される）
''' </summary>
Public Class MonospaceFontDetectorGlyph

    ''' <returns>モノスペースフォントのリスト</returns>
    Public Shared Function GetMonospacedJapaneseFontFamilies() As List(Of String)
        ' Bold, italic and other faces of one family give the same name, so the set keeps only one
        ' entry, and case is ignored when matching.
        Dim familyNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each typeface In Fonts.SystemTypefaces
            Dim glyphTypeface As GlyphTypeface = Nothing
            ' Typefaces that cannot give a GlyphTypeface are skipped, and the Japanese check runs
            ' before the width sums.
            If typeface.TryGetGlyphTypeface(glyphTypeface) AndAlso SupportsJapanese(glyphTypeface) AndAlso IsMonospacedGlyphTypeface(glyphTypeface) Then
                Dim name = GetPreferredFamilyName(glyphTypeface)
                ' A font with no family names yields Nothing and is left out here.
                If Not String.IsNullOrEmpty(name) Then
                    familyNames.Add(name)
                End If
            End If
        Next

        Return familyNames.OrderBy(Function(x) x).ToList()
    End Function

    ''' <summary>
    ''' 「i」のアドバンス幅と「W」のアドバンス幅が等しいかどうかを調べる
    ''' アドバンス幅が等しければ、そのフォントは等幅フォントの可能性が高い
    ''' </summary>
    ''' <param name="glyph">対象のGlyphTypeface</param>
    ''' <returns>「i」と「W」のアドバンス幅が等しいかどうか</returns>
    Private Shared Function IsMonospacedGlyphTypeface(glyph As GlyphTypeface) As Boolean
        Dim map = glyph.CharacterToGlyphMap
        ' Both samples hold the same five あ, which add equal width to each sum, so they cancel out
        ' in the comparison. Their effect is that a font without あ gets Nothing and is rejected.
        Const narrowSample = "iiiiiiiiiiあああああ" ' あは日本語の等幅を強調するため
        Const wideSample = "WWWWWWWWWWあああああ"

        Dim narrowWidth = GetStringAdvanceWidth(glyph, map, narrowSample)
        Dim wideWidth = GetStringAdvanceWidth(glyph, map, wideSample)
        If narrowWidth Is Nothing OrElse wideWidth Is Nothing Then
            Return False
        Else
            ' Only the ten i against the ten W decide the result. For example, widths of 0.5 and
            ' 0.5 give a difference of 0 and True, while 0.25 and 0.9 give 2.5 against 9, a
            ' difference of 6.5, and False.
            Return Math.Abs(narrowWidth.Value - wideWidth.Value) < 0.000001
        End If
    End Function

    ''' <summary>
    ''' 渡された文字列の長さを取得する
    ''' </summary>
    ''' <param name="glyph">対象のGlyphTypeface</param>
    ''' <param name="map">文字マップ</param>
    ''' <param name="text">文字列</param>
    ''' <returns>対象のフォントで描画した際の長さ。null なら解決出来なかった文字があった場合</returns>
    Private Shared Function GetStringAdvanceWidth(glyph As GlyphTypeface, map As IDictionary(Of Integer, UShort), text As String) As Double?
        Dim result As Double = 0
        For Each c In text
            Dim glyphIndex As UInt16
            ' Any unmapped character ends the sum at once with Nothing rather than a partial
            ' width.
            If Not map.TryGetValue(AscW(c), glyphIndex) Then
                Return Nothing
            End If
            result += glyph.AdvanceWidths(glyphIndex)
        Next
        Return result
    End Function

    ''' <summary>
    ''' 日本語表示が可能かを判定する
    ''' </summary>
    ''' <param name="glyph">対象のGlyphTypeface</param>
    ''' <returns>日本語表示が出来そうか</returns>
    Private Shared Function SupportsJapanese(glyph As GlyphTypeface) As Boolean
        Dim map = glyph.CharacterToGlyphMap
        Dim samples As Char() = {"あ"c, "漢"c, "日"c}
        For Each c In samples
            ' One mapped sample character is enough for the font to count as able to show
            ' Japanese.
            If map.ContainsKey(AscW(c)) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' 表示用のフォント名を取得する
    ''' </summary>
    ''' <param name="glyph">対象のGlyphTypeface</param>
    ''' <returns></returns>
    Private Shared Function GetPreferredFamilyName(glyph As GlyphTypeface) As String
        ' 表示用のフォント名を探して抽出
        ' https://devblogs.microsoft.com/dotnet/wpf-optimizes-font-enumeration/
        ' https://devblogs.microsoft.com/dotnet/wpf-optimizes-font-enumeration-part-deux/
        ' https://docs.microsoft.com/en-us/windows/win32/directwrite/how-to-control-font-selection-in-directwrite#how-to-select-a-font
        Dim ja_JP = New CultureInfo("ja-JP")
        Dim en_US = New CultureInfo("en-US")

        Dim jpFamilyName As String = Nothing
        Dim enFamilyName As String = Nothing
        Dim firstFamilyName As String = Nothing

        ' A later entry with the same culture overwrites an earlier one.
        For Each kv In glyph.FamilyNames
            Dim culture = kv.Key
            Dim name = kv.Value

            If firstFamilyName Is Nothing Then
                firstFamilyName = name
            End If

            If culture.Equals(ja_JP) Then
                jpFamilyName = name
            ElseIf culture.Equals(en_US) Then
                enFamilyName = name
            End If
        Next
        ' The Japanese name wins, then US English, then the first entry enumerated. With no
        ' entries at all, the result is Nothing.
        If jpFamilyName IsNot Nothing Then
            Return jpFamilyName
        ElseIf enFamilyName IsNot Nothing Then
            Return enFamilyName
        Else
            Return firstFamilyName
        End If
    End Function
End Class
End Namespace
