Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Timers
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Namespace BRALATO
Public Class F990_About
    Private myMail As String = "viewer.author@mail.example"
    Private urlVectorPage As String = "https://downloads.example/soft/markdown-viewer.html"
    ''' <summary>
    ''' Starts as System and is replaced in Load and on each ini reload; WndProc reacts to system
    ''' messages only while it stays System.
    ''' </summary>
    Private currentTheme As AppThemeUtil.AppTheme = AppThemeUtil.AppTheme.System

    Private iniWatcher As FileSystemWatcher
    Private debounceTimer As Timers.Timer

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Message &H1A is acted on only while the app follows the system theme, so an explicit app
        ' theme is kept; the base call runs either way.
        If m.Msg = &H1A AndAlso currentTheme = AppThemeUtil.AppTheme.System Then
            ApplyTheme(systemTheme:=True)
        End If
        MyBase.WndProc(m)
    End Sub

    Private Sub F990_About_Load(sender As Object, e As EventArgs) Handles Me.Load
        currentTheme = AppThemeUtil.GetAppTheme()
        ApplyTheme()

        Me.Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Me.Text = "About"
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow ' あるいは FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.AcceptButton = BtOk  ' Enterキーで動く
        Me.CancelButton = BtOk  ' Escキーで動く
        Me.AutoScaleMode = AutoScaleMode.Dpi   ' DPI/スケール対応グリッドに合わせてフォームの内容が自動的に拡張縮小

        With PictureBox1
            .SizeMode = PictureBoxSizeMode.Zoom
            .Image = My.Resources.Logo
        End With

        LbllVar.Text = $"ver.{My.Application.Info.Version}"
        ' Right-aligns the version with the title's right edge: with title Left 20, Width 200 and
        ' label width 60, Left becomes 160.
        LbllVar.Left = LblTitle2.Left + LblTitle2.Width - LbllVar.Width

        LblTargetFremwork.Text = $"({AppHelper.GetTargetFramework})"
        LblTargetFremwork.Left = LblTitle2.Left + LblTitle2.Width - LblTargetFremwork.Width

        LblCopyright.Text = My.Application.Info.Copyright

        LblMail.Text = myMail

        ' Placed 10 pixels past the address label's right edge, so it moves with the address
        ' length.
        BtToClipboard.Left = LblMail.Left + LblMail.Width + 10

        lnkVectorPage.Text = "山本式マークダウンビューア (Vector)"
        ' The link spans the whole text and stores the URL as LinkData, which the click handler
        ' reads back.
        lnkVectorPage.Links.Add(0, lnkVectorPage.Text.Length, urlVectorPage)

        StartIniWatcher()
    End Sub

    Private Sub Panel1_Top_Paint(sender As Object, e As PaintEventArgs) Handles Panel1_Top.Paint
        Dim y As Integer = LblTitle2.Bottom
        Dim x1 As Integer = LblTitle2.Left
        Dim x2 As Integer = LblTitle2.Right
        ' Recomputed on every paint, so the Refresh in LoadIniData redraws the line in the new
        ' theme's contrast color.
        Dim lineColor As Color = If(Not AppThemeUtil.IsEffectiveDark, Color.Black, Color.White)

        ' Panel1 にタイトル下の区切り線を描く
        Using linePen As New Pen(lineColor, 3)
            linePen.StartCap = LineCap.Round
            linePen.EndCap = LineCap.Round
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            e.Graphics.DrawLine(linePen, x1, y + 5, x2, y + 5)
        End Using
    End Sub

    Private Sub BtToClipboard_Click(sender As Object, e As EventArgs) Handles BtToClipboard.Click
        System.Windows.Forms.Clipboard.SetText(myMail)
    End Sub

    Private Sub lnkVectorPage_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkVectorPage.LinkClicked
        ' TryCast gives Nothing for non-string data, so a missing payload is skipped instead of
        ' throwing.
        Dim url As String = TryCast(e.Link.LinkData, String)
        If Not String.IsNullOrEmpty(url) Then
            Try
                ' UseShellExecute hands the URL to the shell's default handler; any failure is
                ' shown in a message box rather than escaping the handler.
                Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
            Catch ex As Exception
                MessageBox.Show("リンクを開けませんでした。" & ControlChars.Lf & ex.Message)
            End Try
        End If
    End Sub

    Private Sub ApplyTheme(Optional systemTheme As Boolean = False)
        Dim isDark As Boolean = AppThemeUtil.IsEffectiveDark()

        If systemTheme Then
            ' 明示的に SystemEvents からの通知の場合のみ IsWindowsDarkMode を使う
            ' (通常の起動時やテーマ切替では常にアプリ設定のテーマを尊重する)
            AppThemeUtil.ReadThemeFromIni()
            ' On a system message the ini is reread, but darkness comes from the Windows setting
            ' and overrides the value computed above.
            isDark = AppThemeUtil.IsWindowsDarkMode()
        End If

        ' フォーム自体にテーマを適用
        AppThemeUtil.ApplyTheme(Me, isDark)
    End Sub

    Private Sub LoadIniData()
        ' 設定の読込
        AppThemeUtil.ReadThemeFromIni()

        ' 現在のテーマを更新
        currentTheme = AppThemeUtil.GetAppTheme()

        ' テーマを適用して画面を再描画
        ApplyTheme()
        Panel1_Top.Refresh()
    End Sub

    ''' <summary>
    ''' viewer.ini の変更を監視 (Windowsの反応遅延とノイズ対策あり)
    ''' </summary>
    Private Sub StartIniWatcher()
        Dim iniPath As String = IniFileUtil.GetIniPath()
        Dim dir As String = Path.GetDirectoryName(iniPath)
        Dim fileName As String = Path.GetFileName(iniPath)

        ' 既存があれば解除
        StopIniWatcher()

        ' 300ms のデバウンスタイマー（連続イベントをまとめる）
        debounceTimer = New Timers.Timer(300) With {.AutoReset = False}
        AddHandler debounceTimer.Elapsed, AddressOf OnDebounceElapsed

        ' FileSystemWatcher 設定
        iniWatcher = New FileSystemWatcher(dir)
        With iniWatcher
            .Filter = fileName
            ' The watcher covers the directory filtered to one name, so a deleted and recreated
            ' file still raises Created.
            .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.Size Or NotifyFilters.LastWrite Or NotifyFilters.CreationTime
            AddHandler .Changed, AddressOf OnIniChanged
            AddHandler .Created, AddressOf OnIniChanged
            .EnableRaisingEvents = True
        End With
    End Sub

    ''' <summary>
    ''' 監視を停止・破棄
    ''' </summary>
    Private Sub StopIniWatcher()
        ' タイマー停止・ハンドラ解除
        If debounceTimer IsNot Nothing Then
            ' Finally clears the field even if Stop or Dispose throws.
            Try
                ' タイマーの停止
                debounceTimer.Stop()
                RemoveHandler debounceTimer.Elapsed, AddressOf OnDebounceElapsed
                debounceTimer.Dispose()
            Finally
                debounceTimer = Nothing
            End Try
        End If

        ' ウォッチャー停止・ハンドラ解除
        If iniWatcher IsNot Nothing Then
            Try
                ' ウォッチャーの停止
                iniWatcher.EnableRaisingEvents = False
                RemoveHandler iniWatcher.Changed, AddressOf OnIniChanged
                RemoveHandler iniWatcher.Created, AddressOf OnIniChanged
                iniWatcher.Dispose()
            Finally
                iniWatcher = Nothing
            End Try
        End If
    End Sub

    Private Sub OnIniChanged(sender As Object, e As FileSystemEventArgs)
        ' 毎回リセットしてデバウンス
        ' StopIniWatcher clears the timer before it stops the watcher, so an event that arrives
        ' in between finds Nothing and does nothing.
        Dim timer = debounceTimer
        If timer Is Nothing Then Return
        ' Stop then Start restarts the countdown: events at 0, 100 and 250 ms give one reload near
        ' 550 ms.
        timer.Stop()
        timer.Start()
    End Sub

    Private Sub F990_About_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        StopIniWatcher()
    End Sub

    ''' <summary>
    ''' Elapsed runs on a thread-pool thread, so the form is touched only through Invoke, which
    ''' waits until LoadIniData finishes.
    ''' </summary>
    Private Sub OnDebounceElapsed()
        ' UI スレッドに marshal して再読込
        If Me.InvokeRequired Then
            Me.Invoke(Sub() LoadIniData())
        Else
            LoadIniData()
        End If
    End Sub
End Class
End Namespace
