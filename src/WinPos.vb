' Keeps each form's size, position, window state and screen name in the local ini file, in a
' section named after the form. On load it corrects them so the window lands on a real screen.
' SaveWinPos writes the normal-state bounds even when the form is maximized or minimized, so
' LoadWinPos can put back that size before reapplying the saved state. LoadWinPos sets
' StartPosition to Manual, so it takes effect when called before the form is first shown.
Imports System.Windows.Forms
Imports System.Drawing

Namespace BRALATO
Module WinPos
    Const CPos As String = "Position"
    ' ウィンドウの位置とサイズをローカルiniファイルに保存し、表示できない場合は適切な代替値を使用する
    Public Sub LoadWinPos(ByRef frm As Form, Optional useSavedScreen As Boolean = False)
        ' ローカルiniファイルのパスを取得する
        Dim iniPath = IniFileUtil.GetIniPath()
        Dim targetFrmName = frm.Name

        ' 保存済みのウィンドウサイズ／位置を取得する
        Dim w = CInt(IniFileUtil.GetIniData(iniPath, targetFrmName, "Width", frm.Width.ToString()))
        Dim h = CInt(IniFileUtil.GetIniData(iniPath, targetFrmName, "Height", frm.Height.ToString()))
        Dim x = CInt(IniFileUtil.GetIniData(iniPath, targetFrmName, "Left", frm.Left.ToString()))
        Dim y = CInt(IniFileUtil.GetIniData(iniPath, targetFrmName, "Top", frm.Top.ToString()))
        Dim savedScreenName = IniFileUtil.GetIniData(iniPath, targetFrmName, "ScreenDeviceName", "")

        ' フォームの位置に一番近いスクリーンを取得する
        ' 念のため、previewFormからmainFormを呼び出す場合に、保存しておいたスクリーン情報を優先して使用する
        Dim targetScreen As Screen = Nothing
        ' The device-name lookup runs only when the caller asks for it. Otherwise, or when that
        ' screen is no longer attached, the screen comes from the saved top-left corner.
        If useSavedScreen AndAlso Not String.IsNullOrEmpty(savedScreenName) Then
            targetScreen = Screen.AllScreens.FirstOrDefault(Function(s) s.DeviceName = savedScreenName)
        End If

        ' 従来通り、座標からスクリーンを取得する
        If targetScreen Is Nothing Then
            ' Screen.FromPoint returns the nearest screen when the point is off every screen.
            targetScreen = Screen.FromPoint(New Point(x, y))
        End If

        ' 万が一取得できなかった場合、プライマリスクリーンを使用する
        If targetScreen Is Nothing Then
            targetScreen = Screen.PrimaryScreen
        End If

        ' ワーキングエリアを取得する
        Dim wa = targetScreen.WorkingArea

        ' サイズや位置の最小値／最大値を補正する
        If w < 200 Then w = 200
        ' The minimum 200x150 is applied first, then the size is capped to the working area, then
        ' the window is shifted inside it. Example: in a 1920-wide area, x = 1800 with w = 400
        ' becomes x = 1520.
        If h < 150 Then h = 150
        If w > wa.Width Then w = wa.Width
        If h > wa.Height Then h = wa.Height
        If x < wa.Left Then x = wa.Left
        If y < wa.Top Then y = wa.Top
        If x + w > wa.Right Then x = wa.Right - w
        If y + h > wa.Bottom Then y = wa.Bottom - h

        ' どのスクリーンにも見えない場合は中央に配置する
        If Not IsVisibleOnAnyScreen(New Rectangle(x, y, w, h)) Then
            ' Example: with an 800-wide window on a 1920-wide primary working area, x = 0 + (1920
            ' - 800) \ 2 = 560.
            Dim target = Screen.PrimaryScreen.WorkingArea
            x = target.Left + (target.Width - w) \ 2
            y = target.Top + (target.Height - h) \ 2
        End If

        ' フォームを設定する
        frm.StartPosition = FormStartPosition.Manual
        frm.Location = New Point(x, y)
        frm.Size = New Size(w, h)
        Try
            ' An empty or unknown state name makes Enum.Parse throw, which falls back to Normal.
            ' The state is applied after Location and Size, so those become the restore bounds.
            frm.WindowState = CInt([Enum].Parse(GetType(FormWindowState), IniFileUtil.GetIniData(iniPath, targetFrmName, "WindowState", frm.WindowState.ToString())))
        Catch
            frm.WindowState = FormWindowState.Normal
        End Try
    End Sub

    Public Sub SaveWinPos(ByRef frm As Form)
        Dim iniPath = IniFileUtil.GetIniPath()
        Dim targetFrmName = frm.Name

        '' デフォルトで「ウィンドウサイズ」State（Normal）での値を読む
        Dim rec = If(frm.WindowState = FormWindowState.Normal, frm.Bounds, frm.RestoreBounds)

        ' フォームの位置に一番近いスクリーンを取得する
        Dim formScreen = Screen.FromPoint(rec.Location)
        ' 万が一取得できなかった場合、プライマリスクリーンを使用する
        If formScreen Is Nothing Then
            formScreen = Screen.PrimaryScreen
        End If

        ' ウィンドウサイズ／位置／状態をiniファイルに保存する
        IniFileUtil.SetIniData(iniPath, targetFrmName, "Width", rec.Width.ToString())
        IniFileUtil.SetIniData(iniPath, targetFrmName, "Height", rec.Height.ToString())
        IniFileUtil.SetIniData(iniPath, targetFrmName, "Left", rec.Left.ToString())
        IniFileUtil.SetIniData(iniPath, targetFrmName, "Top", rec.Top.ToString())
        IniFileUtil.SetIniData(iniPath, targetFrmName, "WindowState", frm.WindowState.ToString())
        IniFileUtil.SetIniData(iniPath, targetFrmName, "ScreenDeviceName", formScreen.DeviceName)
    End Sub

    Private Function IsVisibleOnAnyScreen(rect As Rectangle) As Boolean
        For Each scr In Screen.AllScreens
            ' Only working areas are tested, so a rectangle that overlaps nothing but a taskbar
            ' counts as not visible.
            If scr.WorkingArea.IntersectsWith(rect) Then
                Return True
            End If
        Next
        Return False
    End Function
End Module
End Namespace
