' Shows a borderless, always-on-top popup with one text label and rounded corners. It does not
' take focus, fades in, stays for two seconds, then fades out and closes itself. A 20 ms timer
' steps the opacity by 0.08 according to fadeState, and a 2000 ms timer only switches the state
' from holding to fading out. Callers build it with the message, may call ApplyTheme and
' UpdatePosition, then show it. SafeClose starts the fade-out early instead of closing at once.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace BRALATO
Public Class ToastForm

    Private ReadOnly fadeTimer As Timer
    Private ReadOnly displayTimer As Timer
    ''' <summary>
    ''' The fade state is 0 while fading in, 1 while holding on displayTimer and 2 while fading out.
    ''' It is shared by both timers and SafeClose.
    ''' </summary>
    Private fadeState As Integer = 0

    ' ✅ フォーカスを奪わないウィンドウスタイルを設定
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            ' Together with ShowWithoutActivation, these styles keep the toast from taking focus
            ' from the window behind it. The tool-window style also keeps it off the taskbar and
            ' the Alt+Tab list.
            cp.ExStyle = cp.ExStyle Or &H8000000 ' WS_EX_NOACTIVATE
            cp.ExStyle = cp.ExStyle Or &H80 ' WS_EX_TOOLWINDOW
            Return cp
        End Get
    End Property

    Public Sub New(message As String)
        ' フォームをクリックしないとMessageが表示されないため補正
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        BackColor = Color.FromArgb(40, 40, 40) ' ダークグレー
        ForeColor = Color.White
        Padding = New Padding(12)
        TopMost = True
        ' Starting from 0, each tick adds 0.08, so 13 ticks (about 260 ms) pass 1, and the opacity
        ' is then clamped to 1.
        Opacity = 0 ' フェードイン用

        ' ラベル追加
        Dim lbl As New Label With {
            .AutoSize = True,
            .Text = message,
            .Font = New Font("Segoe UI", 10)
        }
        Controls.Add(lbl)
        ' GrowAndShrink sizes the form to the label plus the 12-pixel padding. Each size change
        ' reaches OnResize, which rebuilds the rounded region.
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink

        ' フェードイン／表示時間タイマー
        fadeTimer = New Timer With {.Interval = 20}
        AddHandler fadeTimer.Tick, AddressOf FadeTick
        displayTimer = New Timer With {.Interval = 2000} ' 表示時間
        ' This handler only changes the state. The fade-out itself is done by fadeTimer, which
        ' keeps ticking through state 1.
        AddHandler displayTimer.Tick, Sub()
                                          ' 表示終了→フェードアウト開始
                                          fadeState = 2
                                          displayTimer.Stop()
                                      End Sub
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        fadeState = 0
        fadeTimer.Start()
    End Sub

    ' 必須: Region適用
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' The region is rebuilt on every size change so the corners follow the new size. A zero
        ' width or height yields Nothing, which clears the region.
        Me.Region = CreateRoundRegion(12) ' 角丸半径
    End Sub

    ' フェードアニメーション処理
    Private Sub FadeTick(sender As Object, e As EventArgs)

        ' Ticks can still arrive while the form is being torn down. Stopping here avoids touching
        ' Opacity on a disposed form.
        If Me.IsDisposed OrElse Me.Disposing Then
            fadeTimer.Stop()
            Exit Sub
        End If

        ' State 1 has no case, so ticks during the hold change nothing.
        Select Case fadeState
            Case 0 ' フェードイン
                Opacity += 0.08
                If Opacity >= 1 Then
                    Opacity = 1
                    fadeState = 1
                    displayTimer.Start()
                End If
            Case 2 ' フェードアウト
                Opacity -= 0.08
                If Opacity <= 0 Then
                    Opacity = 0
                    fadeTimer.Stop()
                    Close()
                End If
        End Select
    End Sub

    ' Toastの位置を設定 (baseFormの右下)
    Public Sub UpdatePosition(baseForm As Form)
        ' Example: a base form with Left 100 and Width 800 and a toast 200 wide give posX = 100 +
        ' 800 - 200 - 20 = 680. The toast's final size must already be known, so call this after
        ' it has been auto-sized.
        Dim posX As Integer = baseForm.Left + baseForm.Width - Me.Width - 20
        Dim posY As Integer = baseForm.Top + baseForm.Height - Me.Height - 40

        Me.Location = New Point(posX, posY)
    End Sub

    'FormClosedイベントが他のエラーとかぶさってbaseFormに迷惑をかけているためSafeCloseにて処理
    Public Sub SafeClose()
        ' The guard makes repeated calls harmless. A call during fade-in fades out from the
        ' current opacity.
        If fadeState <> 2 Then
            fadeState = 2
            displayTimer.Stop()
            fadeTimer.Start()
        End If
    End Sub

    ' 角丸領域作成関数 (フォームサイズに応じてパスを生成）
    Private Function CreateRoundRegion(radius As Integer) As Region
        Dim w = Me.Width
        Dim h = Me.Height
        If w <= 0 OrElse h <= 0 Then Return Nothing

        ' The Region copies the path, so the path is disposed when the Region is made.
        Using path As New GraphicsPath()
            path.StartFigure()

            ' Each arc's bounding square is radius by radius, so the curve radius is half the
            ' value passed: 12 gives 6-pixel corners. AddArc joins consecutive arcs with straight
            ' edges.
            path.AddArc(New Rectangle(0, 0, radius, radius), 180, 90) ' 左上
            path.AddArc(New Rectangle(w - radius, 0, radius, radius), -90, 90) ' 右上
            path.AddArc(New Rectangle(w - radius, h - radius, radius, radius), 0, 90) ' 右下
            path.AddArc(New Rectangle(0, h - radius, radius, radius), 90, 90) ' 左下

            path.CloseFigure()
            Return New Region(path)
        End Using

    End Function

    ' テーマ適用関数
    Public Sub ApplyTheme(isDarkTheme As Boolean)
        If isDarkTheme Then
            BackColor = Color.FromArgb(40, 40, 40)
            ForeColor = Color.White
        Else
            BackColor = Color.FromArgb(245, 245, 245)
            ForeColor = Color.Black
        End If

        ' ラベル等の色も再適用
        For Each ctrl As Control In Controls
            If TypeOf ctrl Is Label Then
                CType(ctrl, Label).ForeColor = Me.ForeColor
            End If
        Next
    End Sub

End Class
End Namespace
