' Implements the dialog that adds or edits one shortcut entry, made of a name, a type ("folder" or
' "file") and a path, in the main form's list view. The caller sets itemName, path, type and
' AddFlg before showing it. Load fills the controls, the browse button picks a path, and the
' accept handler validates the input and then calls ShortcutViewManager.AddOrUpdate on
' F010.lvwShortcutView. The form also keeps its theme current: it watches the ini file, debounces
' changes through a one-shot timer and reapplies the theme on the UI thread. It also reacts to
' WM_SETTINGCHANGE while the theme is System.
Imports System.ComponentModel
Imports System.IO

Namespace BRALATO
Public Class F031_Edit
    Inherits Form

    ''' <summary>
    ''' Initial name shown in the dialog; in edit mode it also identifies the entry to update and is
    ''' exempt from the duplicate check.
    ''' </summary>
    Public itemName As String = ""
    Public path As String = ""
    ''' <summary>
    ''' Matched against the combo items in Load; a value that matches neither item leaves the combo
    ''' unselected.
    ''' </summary>
    Public type As String = "folder"
    ''' <summary>
    ''' True selects add mode, which sets the title, the duplicate-name rule and the last argument
    ''' to AddOrUpdate.
    ''' </summary>
    Public AddFlg As Boolean = True
    ''' <summary>
    ''' Ratio of screen DPI to 96, read once; at 144 DPI it is 1.5, so the 16-pixel icons and rows
    ''' become 24.
    ''' </summary>
    Public scaleFactor As Single = Graphics.FromHwnd(IntPtr.Zero).DpiX / 96.0F

    ''' <summary>
    ''' Only when this is System does an OS setting change re-theme the form.
    ''' </summary>
    Private currentTheme As AppThemeUtil.AppTheme = AppThemeUtil.AppTheme.System      ' 起動時に適用されたテーマ

    Private iniWatcher As FileSystemWatcher
    Private debounceTimer As System.Timers.Timer

    ''' <summary>
    ''' Main form whose list view is both checked for duplicate names and updated on accept.
    ''' </summary>
    Private F010 As F010_Main

    Public Sub New(parent As F010_Main)
        InitializeComponent()
        F010 = parent

    End Sub
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The base handler runs first so its hit-test result can be inspected and overridden.
        If m.Msg = &H84 Then  ' WM_NCHITTEST
            ' Windows標準の処理を呼んで基本判定を取得
            MyBase.WndProc(m)

            Const HTLEFT As Integer = 10
            Const HTRIGHT As Integer = 11
            Const HTTOP As Integer = 12
            Const HTTOPLEFT As Integer = 13
            Const HTTOPRIGHT As Integer = 14
            Const HTBOTTOM As Integer = 15
            Const HTBOTTOMLEFT As Integer = 16
            Const HTBOTTOMRIGHT As Integer = 17
            Dim hit = m.Result.ToInt32()

            ' Codes 10 to 17 are the edge and corner resize zones; reporting them as HTCLIENT (1)
            ' blocks resizing by drag, while every other hit result passes through unchanged.
            If hit = HTBOTTOMRIGHT OrElse hit = HTRIGHT OrElse hit = HTTOP OrElse hit = HTTOPLEFT OrElse hit = HTTOPRIGHT OrElse hit = HTLEFT OrElse hit = HTBOTTOM OrElse hit = HTBOTTOMLEFT Then
                ' 標準処理ではウィンドウサイズ変更OKなので、強制的にサイズ変更不可に書き換える
                m.Result = CType(1, IntPtr) ' HTCLIENT にするとマウスカーソルも普通になる
                Return
            End If
        ElseIf m.Msg = &H1A Then
            ' An explicit light or dark setting ignores OS changes; ApplyTheme(True) rereads the
            ' ini and follows the Windows dark-mode setting.
            If currentTheme = AppThemeUtil.AppTheme.System Then
                ApplyTheme(True)
            End If
            MyBase.WndProc(m)
        Else
            MyBase.WndProc(m)
        End If
    End Sub
    ''' <summary>
    ''' Order matters here: the theme is read before it is applied, and the combo items must exist
    ''' before the incoming type can be selected.
    ''' </summary>
    Private Sub F031_Edit_Load(sender As Object, e As EventArgs) _
        Handles MyBase.Load
        'ExtractIconExを生成
        Dim shell32Icons As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 3)

        '★現在のテーマを取得
        currentTheme = AppThemeUtil.GetAppTheme()

        ApplyTheme()

        '追加か編集かで変える
        If AddFlg = True Then
            Me.Text = "ショートカットの追加"
        Else
            Me.Text = "ショートカットの編集"
        End If

        'フォームサイズ固定
        MinimumSize = Size
        ' Equal minimum and maximum sizes lock the size, together with FixedSingle and the WndProc
        ' override.
        MaximumSize = Size

        '画面共通設定
        Me.Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Me.AcceptButton = btnAccept             'エンターキーを押すとOKボタンが実行
        Me.CancelButton = btnCancel             'ESCキーを押すとCANCELボタンが実行
        Me.MaximizeBox = False                  '最大化ボタンの無効
        Me.MinimizeBox = False                  '最小化ボタンの無効
        Me.FormBorderStyle = FormBorderStyle.FixedSingle    'サイズ変更の無効
        '★フォームの自動調整
        Me.AutoScaleMode = AutoScaleMode.Dpi

        'ウィンドウ位置の復元
        WinPos.LoadWinPos(Me, False)

        '種類を設定
        With cmbType
            ' Owner drawing is required for DrawItem to paint the icons; the row height is scaled
            ' like the icon.
            .DrawMode = DrawMode.OwnerDrawFixed
            .ItemHeight = 16 * scaleFactor
            ' DropDownList restricts the choice to the two items, so cmbType.Text is "folder",
            ' "file" or empty.
            .DropDownStyle = ComboBoxStyle.DropDownList
            .Items.Add(New ComboItem With {
                      .Text = "folder",
                       .Icon = shell32Icons.LargeIcon.ToBitmap
                   })
            .Items.Add(New ComboItem With {
                       .Text = "file",
                       .Icon = My.Resources.Logo
                   })
        End With

        txtName.Text = itemName
        ' FindStringExact ignores case and returns -1 when nothing matches; the combo then stays
        ' empty and the accept handler treats it like a folder.
        Dim idx = cmbType.FindStringExact(type)
        If idx >= 0 Then
            cmbType.SelectedIndex = idx
        End If
        txtPath.Text = path

        ' The watcher is started last, once the form is fully built.
        StartIniWatcher()

    End Sub

    '参照ボタンで選択
    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click

        Dim SelectedPath As String = ""
        ' Trailing backslashes are removed, so "C:\Docs\" becomes "C:\Docs" before it is resolved.
        Dim OpenPath = txtPath.Text.TrimEnd("\"c)       ' 既存の値があればそのフォルダを初期表示
        Dim ChkFlg = False

        txtName.Text = txtName.Text.Trim

        If cmbType.Text = "folder" Then
            OpenPath = PathAscender.ResolveValidDirectory(OpenPath, Nothing)
            ' Whatever ResolveValidDirectory returns ends with exactly one backslash.
            OpenPath = OpenPath.TrimEnd("\"c) & "\"c

            Using dlg As New FolderBrowserDialog With {
            .Description = "フォルダーを選択",
            .SelectedPath = OpenPath
        }
                If dlg.ShowDialog() = DialogResult.OK Then
                    SelectedPath = dlg.SelectedPath
                    ChkFlg = True
                End If
            End Using
        ElseIf cmbType.Text = "file" Then

            ' An existing file path is kept so the dialog can open on that file; anything else is
            ' reduced to a directory.
            If File.Exists(OpenPath) = False Then
                OpenPath = PathAscender.ResolveValidDirectory(OpenPath, Nothing)
                OpenPath = OpenPath.TrimEnd("\"c) & "\"c
            End If

            Using ofd As New OpenFileDialog()
                ofd.Title = "ファイルを選択"
                ofd.Filter = "Markdownファイル(*.md)|*.md|すべてのファイル(*.*)|*.*"

                ' 既に値が存在し、かつ実在するパスならその場所を使う
                If File.Exists(OpenPath) Then
                    ofd.FileName = System.IO.Path.GetFileName(OpenPath)
                    ofd.InitialDirectory = System.IO.Path.GetDirectoryName(OpenPath).TrimEnd("\"c) & "\"c
                Else
                    ofd.FileName = ""
                    ofd.InitialDirectory = OpenPath
                End If

                ofd.RestoreDirectory = True

                If ofd.ShowDialog() = DialogResult.OK Then
                    SelectedPath = ofd.FileName
                    ChkFlg = True
                End If
            End Using
        End If

        ' ChkFlg is set only when a dialog returned OK, so a cancelled dialog leaves the fields
        ' untouched.
        If ChkFlg = True Then
            If SelectedPath = "" Then
                SelectedPath = txtPath.Text
            End If

            txtPath.Clear()
            txtPath.Text = SelectedPath

            ' 名前が入っていなければファイル名／フォルダ名を自動設定
            If txtPath.Text.Trim.Length > 0 AndAlso txtName.Text.Trim = "" Then
                txtName.Text = System.IO.Path.GetFileNameWithoutExtension(txtPath.Text.Trim)
            End If
        End If

    End Sub

    '種類の描画
    Private Sub cmbType_DrawItem(sender As Object, e As DrawItemEventArgs) Handles cmbType.DrawItem
        ' The background is painted first so the selection highlight sits under the icon and text.
        e.DrawBackground()                           ' 選択時のハイライトを含む背景描画

        If e.Index >= 0 Then
            Dim item = DirectCast(cmbType.Items(e.Index), ComboItem)
            Dim iconSize As Integer = 16 * scaleFactor
            ' Centres the icon vertically; with 24-pixel bounds and a 24-pixel icon the offset is
            ' 0. The text starts 6 pixels right of the icon.
            Dim iconY = e.Bounds.Top + (e.Bounds.Height - iconSize) \ 2
            Dim textX = e.Bounds.Left + iconSize + 6

            ' 滑らかな表示にしたい場合
            e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            e.Graphics.DrawImage(item.Icon, e.Bounds.Left + 2, iconY, iconSize, iconSize)

            ' テキスト描画
            Using brush As New SolidBrush(e.ForeColor)
                ' The text is placed 2 pixels below the top, not centred.
                e.Graphics.DrawString(item.Text, e.Font, brush, textX, e.Bounds.Top + 2)
            End Using
            e.DrawFocusRectangle()                   ' フォーカス枠
        End If

    End Sub

    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click
        ' Every failed check appends a line, so the user sees all problems in a single message.
        Dim ErrMsg As String = ""

        txtName.Text = txtName.Text.Trim
        txtPath.Text = txtPath.Text.Trim

        ' Names are compared case-insensitively against every item already in the list view.
        If txtName.Text = "" Then
            ErrMsg = ErrMsg & "・名前を指定してください。" & ControlChars.Lf
        ElseIf F010.lvwShortcutView.Items.Cast(Of ListViewItem).Any(
        Function(item) item.Text.Equals(txtName.Text, StringComparison.OrdinalIgnoreCase)) Then
            If AddFlg = True Then
                ErrMsg = ErrMsg & "・この名前は既に登録されています。" & ControlChars.Lf
            ElseIf Not String.Equals(itemName, txtName.Text, StringComparison.OrdinalIgnoreCase) Then
                ' Like the duplicate check, the entry's own name is compared ignoring case, so a
                ' rename that changes only the case is the entry itself.
                ErrMsg = ErrMsg & "・この名前は既に登録されています。" & ControlChars.Lf
            End If
        End If

        ' The path rule depends on the type: "file" requires an existing file, and any other
        ' value, including empty, requires an existing directory.
        If txtPath.Text = "" Then
            ErrMsg = ErrMsg & "・パスを指定してください。" & ControlChars.Lf
        ElseIf cmbType.Text = "file" AndAlso Not IO.File.Exists(txtPath.Text) Then
            ErrMsg = ErrMsg & "・パスに指定しているファイルが存在しません。" & ControlChars.Lf
        ElseIf cmbType.Text <> "file" AndAlso Not IO.Directory.Exists(txtPath.Text) Then
            ErrMsg = ErrMsg & "・パスに指定しているフォルダが存在しません。" & ControlChars.Lf
        End If

        If ErrMsg.Length > 0 Then
            AppMessageBox.Show("下記エラーのため、登録できません。" & ControlChars.Lf & ErrMsg,
                "エラー", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        Else
            ' When editing, the name the dialog opened with identifies the entry to update.
            ShortcutViewManager.AddOrUpdate(
                F010.lvwShortcutView,
                txtName.Text,
                txtPath.Text,
                cmbType.Text,
                If(AddFlg, Nothing, itemName)
            )

            ' Setting OK lets the caller know the list changed; closing through Cancel leaves no
            ' OK result.
            DialogResult = DialogResult.OK
            Me.Close()
        End If

    End Sub


    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The watcher is stopped before the position is saved so that no reload runs during teardown.
    ''' </summary>
    Private Sub F031_Edit_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        StopIniWatcher()

        'ウィンドウ位置の保存
        WinPos.SaveWinPos(Me)

    End Sub


#Region "テーマ適用"
    ''' <summary>
    ''' By default the effective app setting decides dark or light; with systemTheme the ini is
    ''' reread and Windows' own dark mode decides.
    ''' </summary>
    Private Sub ApplyTheme(Optional systemTheme As Boolean = False)
        Dim useDark = AppThemeUtil.IsEffectiveDark()
        If systemTheme Then
            '★iniファイルから直接読み込む
            AppThemeUtil.ReadThemeFromIni()
            '★Windowsのテーマを反映（自動の場合）
            useDark = AppThemeUtil.IsWindowsDarkMode()
        End If

        '★テーマ適用
        AppThemeUtil.ApplyTheme(Me, useDark)

    End Sub

    ' ========================
    ' ★ iniファイルウォッチャー
    ' ========================
    Private Sub LoadIniData()
        '★iniファイルから直接読み込む
        AppThemeUtil.ReadThemeFromIni()

        ' 現在のテーマを再取得して適用
        currentTheme = AppThemeUtil.GetAppTheme()
        ' After the reread, the theme is applied from the newly loaded setting.
        ApplyTheme()

    End Sub
    'iniファイル監視開始
    Private Sub StartIniWatcher()
        Dim iniPath As String = IniFileUtil.GetIniPath()
        ' FileSystemWatcher watches a directory, so the ini path is split into its folder and a
        ' filename filter.
        Dim iniDir As String = System.IO.Path.GetDirectoryName(iniPath)
        Dim iniFile As String = System.IO.Path.GetFileName(iniPath)

        ' 念のため旧インスタンスを停止
        StopIniWatcher()

        ' A 300 ms timer with AutoReset off fires once after each restart, which turns a burst of
        ' events into one reload.
        debounceTimer = New System.Timers.Timer(300)

        ' 二重登録防止（Sub内で書き換えない／不要な解除呼び出しもなし）
        debounceTimer.AutoReset = False
        ' iniファイル監視に応じた処理_別スレッド
        AddHandler debounceTimer.Elapsed, Sub()
                                              ' Elapsed is raised off the UI thread, so the reload
                                              ' is marshalled onto the form's thread before it
                                              ' touches controls.
                                              If Me.InvokeRequired Then
                                                  Me.Invoke(Sub() LoadIniData())
                                              Else
                                                  LoadIniData()
                                              End If
                                          End Sub

        iniWatcher = New System.IO.FileSystemWatcher(iniDir) With {
        .Filter = iniFile,
        .NotifyFilter = IO.NotifyFilters.FileName _
                      Or IO.NotifyFilters.LastWrite _
                      Or IO.NotifyFilters.CreationTime _
                      Or IO.NotifyFilters.Size
    }

        ' イベントは必要なものに絞る（Changedで十分、BOM付き保存などでCreatedが来るケースもあるため両対応にする場合は併用）
        AddHandler iniWatcher.Changed, AddressOf OnIniChanged
        ' Created is handled as well, for saves that recreate the file instead of writing it in
        ' place.
        AddHandler iniWatcher.Created, AddressOf OnIniChanged
        ' Events are enabled only after both handlers are attached.
        iniWatcher.EnableRaisingEvents = True
    End Sub

    'iniファイル監視停止
    Private Sub StopIniWatcher()
        ' It is called both before a new start and on closing, and does nothing when there is no
        ' timer or watcher.
        If debounceTimer IsNot Nothing Then
            Try
                debounceTimer.Stop()
                ' Disposeする前に解除
                RemoveHandler debounceTimer.Elapsed, Nothing
                debounceTimer.Dispose()
            Finally
                ' The field is cleared even if Stop or Dispose throws, so later events and
                ' restarts see no timer.
                debounceTimer = Nothing
            End Try
        End If

        If iniWatcher IsNot Nothing Then
            Try
                ' Events are switched off before the handlers are detached and the watcher is
                ' disposed.
                iniWatcher.EnableRaisingEvents = False
                RemoveHandler iniWatcher.Changed, AddressOf OnIniChanged
                RemoveHandler iniWatcher.Created, AddressOf OnIniChanged
                iniWatcher.Dispose()
            Finally
                iniWatcher = Nothing
            End Try
        End If
    End Sub

    'iniファイル監視に応じた処理
    Private Sub OnIniChanged(sender As Object, e As FileSystemEventArgs)
        ' Stopping and restarting resets the 300 ms wait, so a burst of Changed and Created events
        ' for one save causes a single reload, 300 ms after the last event.
        ' StopIniWatcher clears the timer before it stops the watcher, so an event that arrives
        ' in between finds Nothing and does nothing.
        Dim timer = debounceTimer
        ' The local copy keeps one reference for the check and both calls, even if StopIniWatcher
        ' clears the field meanwhile.
        If timer Is Nothing Then Return
        timer.Stop()
        timer.Start()
    End Sub
#End Region
End Class
End Namespace
