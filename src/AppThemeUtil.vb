Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Namespace BRALATO
''' <summary>
''' テーマ（システム／ライト／ダーク）の読込と、フォーム・メニュー・タイトルバーへの適用
''' </summary>
Public Module AppThemeUtil
    ''' <summary>
    ''' System follows the Windows app mode, while Light and Dark force a scheme whatever Windows
    ''' uses.
    ''' </summary>
    Public Enum AppTheme
        System
        Light
        Dark
    End Enum

    ' ダーク用の配色（F010_Main と同じ色）
    Private ReadOnly DarkBack As Color = Color.FromArgb(30, 30, 30)
    ''' <summary>
    ''' Input controls get DarkInputBack, and tool strips and buttons get DarkBarBack, both lighter
    ''' than the form background DarkBack.
    ''' </summary>
    Private ReadOnly DarkInputBack As Color = Color.FromArgb(37, 37, 38)
    Private ReadOnly DarkBarBack As Color = Color.FromArgb(45, 45, 48)

    ' iniから読んだテーマ。未読込なら最初の GetAppTheme で読む
    Private _theme As AppTheme? = Nothing

    ''' <summary>
    ''' Used only by ApplyTitleBarTheme. The value is passed by reference together with its size in
    ''' bytes.
    ''' </summary>
    <DllImport("dwmapi.dll")>
    Private Function DwmSetWindowAttribute(hwnd As IntPtr, attr As Integer, ByRef attrValue As Integer, attrSize As Integer) As Integer
    End Function
    Private Const DWMWA_USE_IMMERSIVE_DARK_MODE As Integer = 20

    ''' <summary>
    ''' ini の [Display] Theme（System / Light / Dark）を読み直す。不明な値は System。
    ''' </summary>
    Public Sub ReadThemeFromIni()
        ' Matching ignores letter case. The default and any unrecognised value both become System,
        ' so _theme always holds a value afterwards.
        Select Case IniFileUtil.GetIniData(IniFileUtil.GetIniPath(), "Display", "Theme", "System").ToLowerInvariant()
            Case "light"
                _theme = AppTheme.Light
            Case "dark"
                _theme = AppTheme.Dark
            Case Else
                _theme = AppTheme.System
        End Select
    End Sub

    Public Function GetAppTheme() As AppTheme
        ' Reads lazily on first use. Later calls return the cached value until ReadThemeFromIni
        ' runs again, so ini edits take effect only after that call.
        If Not _theme.HasValue Then ReadThemeFromIni()
        Return _theme.Value
    End Function

    ''' <summary>
    ''' Windows のアプリモードがダークか（AppsUseLightTheme = 0）。値が無ければライト扱い。
    ''' </summary>
    Public Function IsWindowsDarkMode() As Boolean
        Try
            Using key = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Themes\Personalize")
                ' A missing key leaves key and value Nothing, which counts as light mode.
                Dim value = key?.GetValue("AppsUseLightTheme")
                Return value IsNot Nothing AndAlso CInt(value) = 0
            End Using
        Catch ex As Exception
            ' Any failure reading or converting the value, such as a non-integer in CInt, is also
            ' treated as light mode.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 実際にダークで描画するか（Dark、または System でWindowsがダーク）
    ''' </summary>
    Public Function IsEffectiveDark() As Boolean
        Dim theme = GetAppTheme()
        ' For example, Light never draws dark even when Windows is dark, while System follows the
        ' registry value.
        Return theme = AppTheme.Dark OrElse (theme = AppTheme.System AndAlso IsWindowsDarkMode())
    End Function

    ''' <summary>
    ''' コントロールとその子コントロールに配色を再帰的に適用する
    ''' </summary>
    Public Sub ApplyTheme(control As Control, isDark As Boolean)
        If TypeOf control Is Splitter Then
            ' 区切り線は呼び出し側で決めた色のまま
        ElseIf TypeOf control Is TextBoxBase OrElse TypeOf control Is ComboBox OrElse
               TypeOf control Is ListBox OrElse TypeOf control Is ListView OrElse TypeOf control Is TreeView Then
            ' Text-entry and list controls use the window colours in light mode so they stand
            ' apart from the surrounding control colour.
            control.BackColor = If(isDark, DarkInputBack, SystemColors.Window)
            control.ForeColor = If(isDark, Color.White, SystemColors.WindowText)
        ElseIf TypeOf control Is ToolStrip OrElse TypeOf control Is Button Then
            control.BackColor = If(isDark, DarkBarBack, SystemColors.Control)
            control.ForeColor = If(isDark, Color.White, SystemColors.ControlText)
        Else
            control.BackColor = If(isDark, DarkBack, SystemColors.Control)
            control.ForeColor = If(isDark, Color.White, SystemColors.ControlText)
        End If

        ' ライトではボタン・タブページを標準の描画に戻す（BackColor 設定の後で）
        If TypeOf control Is ButtonBase Then
            ' In dark mode this must be False, because True makes the button draw with visual
            ' styles and ignore the BackColor set above.
            CType(control, ButtonBase).UseVisualStyleBackColor = Not isDark
        ElseIf TypeOf control Is TabPage Then
            CType(control, TabPage).UseVisualStyleBackColor = Not isDark
        ElseIf TypeOf control Is LinkLabel Then
            ' ForeColor does not colour the link text, so LinkColor is set separately.
            CType(control, LinkLabel).LinkColor = If(isDark, Color.LightSkyBlue, Color.Blue)
        End If

        For Each child As Control In control.Controls
            ' The recursion covers the whole subtree. A Splitter's children are still themed,
            ' because the skip applies only to the Splitter's own colours.
            ApplyTheme(child, isDark)
        Next
    End Sub

    ''' <summary>
    ''' コンテキストメニューに配色とレンダラーを適用する
    ''' </summary>
    Public Sub ApplyThemeToContextMenu(menu As ContextMenuStrip, isDark As Boolean)
        ' Light mode switches RenderMode to ManagerRenderMode, which replaces any
        ' DarkToolStripRenderer assigned earlier.
        If isDark Then menu.Renderer = New DarkToolStripRenderer() Else menu.RenderMode = ToolStripRenderMode.ManagerRenderMode
        menu.BackColor = If(isDark, DarkBarBack, SystemColors.Control)
        menu.ForeColor = If(isDark, Color.White, SystemColors.ControlText)
    End Sub

    ''' <summary>
    ''' タイトルバーをダーク／ライトにする（Windows の dwmapi のみ。他の環境では何もしない）
    ''' </summary>
    Public Sub ApplyTitleBarTheme(hwnd As IntPtr, isDark As Boolean)
        ' On non-NT platforms the dwmapi call is skipped entirely.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return
        ' The attribute takes a 4-byte integer: 1 for dark and 0 for light.
        Dim value As Integer = If(isDark, 1, 0)
        DwmSetWindowAttribute(hwnd, DWMWA_USE_IMMERSIVE_DARK_MODE, value, 4)
    End Sub
End Module
End Namespace
