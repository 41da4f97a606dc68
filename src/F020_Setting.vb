Imports System.ComponentModel
Imports System.IO

Namespace BRALATO
''' <summary>
''' Lets the user edit display, editor, file and other settings kept in the INI file. Load reads
''' each key with a default and fills the controls, OK writes every key back, and Cancel closes
''' without writing. The caller must set SettingsTabIndex before the form loads, because Load reads
''' it once to choose the opening tab. The colour theme is read at load and re-applied on system
''' setting changes only while it follows the system theme. The window position is restored at load
''' and saved whenever the form closes.
''' </summary>
Public Class F020_Setting
    Inherits Form

    ''' <summary>
    ''' 開くページ (0:表示 1:エディタ 2:ファイル 3:その他)。呼び出し元が F010_Main.SettingsTabIndex を渡す。
    ''' </summary>
    Public SettingsTabIndex As Integer = 0

    ''' <summary>
    ''' Load sets this from the INI, and WndProc checks it to decide whether system setting changes
    ''' re-apply the theme.
    ''' </summary>
    Private currentTheme As AppThemeUtil.AppTheme = AppThemeUtil.AppTheme.System
    ''' <summary>
    ''' Both the combo items and the comment label come from this built-in list, so an installed CSS
    ''' file that is not in it shows an empty comment.
    ''' </summary>
    Private themes As List(Of HighlightjsTheme) = Common1.GetDefaultThemes()
    ' 貼り付けオプション (ConvertMathDelimiter 以外のビットはそのまま書き戻す)
    Private pasteOptions As Long

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' WM_SETTINGCHANGE: システムテーマに従う場合のみ再適用
        If m.Msg = &H1A AndAlso currentTheme = AppThemeUtil.AppTheme.System Then
            ' Passing True re-reads the INI and follows the Windows dark-mode setting, not the
            ' stored choice.
            ApplyTheme(True)
        End If
        MyBase.WndProc(m)
    End Sub

    Private Sub F020_Setting_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim ini = IniFileUtil.GetIniPath()

        'テーマ適用 (iniの現在値を読み直す)
        AppThemeUtil.ReadThemeFromIni()
        currentTheme = AppThemeUtil.GetAppTheme()
        ApplyTheme()

        'フォームサイズ固定
        MinimumSize = Size
        ' Setting the minimum and maximum to the same designer size keeps the dialog from being
        ' resized.
        MaximumSize = Size

        '画面共通設定
        Me.Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.AutoScaleMode = AutoScaleMode.Dpi

        'ウィンドウ位置の復元
        WinPos.LoadWinPos(Me, False)

        '表示 (既定値は各読み込み側と同じ)
        cmbTheme.SelectedItem = currentTheme.ToString()
        For Each t In themes
            cmbHighlightTheme.Items.Add(t.Name)
        Next
        ' インストール済みのテーマファイルも候補に加える
        Dim cssDir = HighlightJsManager.GetHighlightThemeRootPath()
        If Directory.Exists(cssDir) Then
            For Each f In Directory.GetFiles(cssDir, "*.css")
                ' An installed file is added only when its name is not already listed, so each
                ' built-in name appears once.
                If Not cmbHighlightTheme.Items.Contains(Path.GetFileName(f)) Then cmbHighlightTheme.Items.Add(Path.GetFileName(f))
            Next
        End If
        ' Only the file-name part of the stored value is matched. An unknown name leaves
        ' SelectedIndex at -1, which the next line turns into "vs.min.css".
        cmbHighlightTheme.SelectedItem = Path.GetFileName(IniFileUtil.GetIniData(ini, "HTML", "HighLightJsThemeName", "vs.min.css"))
        If cmbHighlightTheme.SelectedIndex < 0 Then cmbHighlightTheme.SelectedItem = "vs.min.css"
        chkTableStripe.Checked = IniFileUtil.GetIniData(ini, "Markdown", "Table.Stripe", "0") = "1"

        'エディタ (フォントの既定値はエディタと同じデザイナーのフォント)
        For Each ff In FontFamily.Families
            cmbFontName.Items.Add(ff.Name)
        Next
        cmbFontName.Text = IniFileUtil.GetIniData(ini, "Editor", "Font.Name", Me.Font.Name)
        Dim fontSize As Single
        ' A missing or non-numeric size falls back to the form font size.
        If Not Single.TryParse(IniFileUtil.GetIniData(ini, "Editor", "Font.Size", ""), fontSize) Then fontSize = Me.Font.Size
        ' The size is clamped to 7 to 72. For example, 100 becomes 72 and 5 becomes 7.
        numFontSize.Value = CDec(Math.Max(7, Math.Min(72, fontSize)))
        chkUnderline.Checked = IniFileUtil.GetIniData(ini, "Editor", "Underline.Enabled", "1") = "1"
        txtUnderlineColor.Text = IniFileUtil.GetIniData(ini, "Editor", "Underline.Color", "#FF8080")
        ' The whole value is kept so that OK can change the math bit alone and write the other
        ' bits back as they were.
        pasteOptions = CLng(IniFileUtil.GetIniData(ini, "Markdown", "Paste.Options", "1"))
        chkConvertMath.Checked = (pasteOptions And Common1.MarkdownPasteOptionFlags.ConvertMathDelimiter) <> 0

        'ファイル (不明なキーは先頭項目: 読み込み側の既定 UTF-8 BOMあり / CrLf と同じ)
        cmbEncode.SelectedIndex = Math.Max(0, cmbEncode.FindStringExact(IniFileUtil.GetIniData(ini, "Markdown", "Encode", "utf8_nobom")))
        cmbEol.SelectedIndex = Math.Max(0, cmbEol.FindStringExact(IniFileUtil.GetIniData(ini, "Markdown", "EOL", "CrLf")))

        'その他
        chkAutoCheck.Checked = IniFileUtil.GetIniData(ini, "VersionCheck", "AutoCheck", "1") <> "0"
        numCheckCycle.Maximum = UpdateHelper.MAX_CYCLE_DAYS
        numCheckCycle.Value = UpdateHelper.GetUpdateCycle()
        chkDebugVisible.Checked = IniFileUtil.GetIniData(ini, "Debug", "Visible", "0") <> "0"

        tabSetting.SelectedIndex = SettingsTabIndex
    End Sub

    Private Sub cmbHighlightTheme_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbHighlightTheme.SelectedIndexChanged
        ' When no built-in theme has this name, the null-conditional gives Nothing and the label
        ' is cleared.
        lblHighlightComment.Text = If(themes.FirstOrDefault(Function(t) t.Name = cmbHighlightTheme.Text)?.Comment, "")
    End Sub

    Private Sub btnUnderlineColor_Click(sender As Object, e As EventArgs) Handles btnUnderlineColor.Click
        Using dlg As New ColorDialog()
            dlg.Color = ColorTranslator.FromHtml(txtUnderlineColor.Text)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' Each channel is written as two hex digits. For example, R 255, G 128 and B 0
                ' give "#FF8000".
                txtUnderlineColor.Text = $"#{dlg.Color.R:X2}{dlg.Color.G:X2}{dlg.Color.B:X2}"
            End If
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim ini = IniFileUtil.GetIniPath()
        Dim flag As Long = Common1.MarkdownPasteOptionFlags.ConvertMathDelimiter

        IniFileUtil.SetIniData(ini, "Display", "Theme", cmbTheme.Text)
        IniFileUtil.SetIniData(ini, "HTML", "HighLightJsThemeName", cmbHighlightTheme.Text)
        IniFileUtil.SetIniData(ini, "Markdown", "Table.Stripe", If(chkTableStripe.Checked, "1", "0"))
        IniFileUtil.SetIniData(ini, "Editor", "Font.Name", cmbFontName.Text)
        IniFileUtil.SetIniData(ini, "Editor", "Font.Size", CSng(numFontSize.Value).ToString())
        IniFileUtil.SetIniData(ini, "Editor", "Underline.Enabled", If(chkUnderline.Checked, "1", "0"))
        IniFileUtil.SetIniData(ini, "Editor", "Underline.Color", txtUnderlineColor.Text)
        ' A checked box sets the flag with Or, and an unchecked box clears only that flag with And
        ' Not. All other bits pass through unchanged.
        IniFileUtil.SetIniData(ini, "Markdown", "Paste.Options", If(chkConvertMath.Checked, pasteOptions Or flag, pasteOptions And Not flag).ToString())
        IniFileUtil.SetIniData(ini, "Markdown", "Encode", cmbEncode.Text)
        IniFileUtil.SetIniData(ini, "Markdown", "EOL", cmbEol.Text)
        IniFileUtil.SetIniData(ini, "VersionCheck", "AutoCheck", If(chkAutoCheck.Checked, "1", "0"))
        UpdateHelper.SaveUpdateCycle(CInt(numCheckCycle.Value))
        IniFileUtil.SetIniData(ini, "Debug", "Visible", If(chkDebugVisible.Checked, "1", "0"))

        ' Only OK sets DialogResult to OK, so the caller can tell that the settings were written.
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' This runs for OK, Cancel and the title-bar close alike, so the position is saved in every
    ''' case.
    ''' </summary>
    Private Sub F020_Setting_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        'ウィンドウ位置の保存
        WinPos.SaveWinPos(Me)
    End Sub

    Private Sub ApplyTheme(Optional systemTheme As Boolean = False)
        ' Without an argument the stored choice decides dark or light. WndProc passes True, which
        ' re-reads the INI and uses the Windows dark mode instead.
        Dim useDark = AppThemeUtil.IsEffectiveDark()
        If systemTheme Then
            AppThemeUtil.ReadThemeFromIni()
            useDark = AppThemeUtil.IsWindowsDarkMode()
        End If
        AppThemeUtil.ApplyTheme(Me, useDark)
    End Sub
End Class
End Namespace
