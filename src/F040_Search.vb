Imports System.ComponentModel
Imports System.IO

Namespace BRALATO
Public Class F040_Search
    Private F010 As F010_Main

    ' 履歴の最大保持数
    Private Const MaxHistoryCount As Integer = 20

    ''' <summary>
    ''' Constructor. Initializes the form and sets the default tab.
    ''' </summary>
    Public Sub New(parent As F010_Main)
        InitializeComponent()

        ' 呼び出し元
        F010 = parent

        ' The form opens on the replace tab. Its designer height already includes the replace
        ' fields.
        tabSearch.SelectedIndex = 1
    End Sub

    ''' <summary>
    ''' WM_SETTINGCHANGE triggers a re-theme only when the app theme follows the system. The message
    ''' is always passed on to the base handler.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' WM_SETTINGCHANGE = &H1A = 26
        If m.Msg = 26 AndAlso currentTheme = AppThemeUtil.AppTheme.System Then
            ' システムテーマに変更があった事を通知
            ApplyTheme(True)
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Handles the Load event of the form and initializes settings and search history.
    ''' </summary>
    Private Sub F040_Search_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' テーマ適用
        currentTheme = AppThemeUtil.GetAppTheme()
        ApplyTheme()

        'アイコン設定
        Me.Icon = New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 22).LargeIcon

        ' フォームサイズの変更を不可にする
        MinimumSize = Size
        ' The size is locked here, and ApplyTabSelectionLayout unlocks and relocks it on every tab
        ' change.
        MaximumSize = Size

        ' 最大化と最小化のボタンを非表示にする
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' 枠の変更を不可にする
        Me.FormBorderStyle = FormBorderStyle.FixedDialog

        ' コントロールの適正を自動補正
        Me.AutoScaleMode = AutoScaleMode.Dpi

        ' 画面初期化
        ApplyTabSelectionLayout(True)

        ' 履歴の読み込み
        LoadHistory()

        ' 検索文字にフォーカスを当てる
        txtSearch1.Select()

        ' INIファイルの監視
        StartIniWatcher()
    End Sub

    ''' <summary>
    ''' Handles the Closing event of the form to save the UI state and settings.
    ''' </summary>
    Private Sub F040_Search_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        ' These are bit flags: 1 for match case, 2 for regex and 1073741824 (2^30) for closing
        ' after the action, e.g. match case plus close gives 1073741825. Selection only is never
        ' stored. The watcher is stopped first so that this INI write does not trigger a theme
        ' reload.
        Dim savedOptions As Long = 0

        ' INIファイルの監視を停止
        StopIniWatcher()

        ' 大文字小文字の区別
        If chkOption1.Checked Then
            savedOptions = savedOptions Or SearchOptionsFlags.OPT_MatchCase
        End If
        ' 正規表現
        If chkOption2.Checked Then
            savedOptions = savedOptions Or SearchOptionsFlags.OPT_UseRegex
        End If
        ' 検索、置換後当画面を閉じる
        If chkOption30.Checked Then
            savedOptions = savedOptions Or SearchOptionsFlags.OPT_AutoCloseOnSearchEnd
        End If

        ' INI更新
        Try
            ' 検索系の設定を基本ファイルへ保存する
            IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "Search", "Options1", savedOptions.ToString)
            ' 履歴保存
            SaveHistory()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handles the Close button click to close the form.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Handles the SelectedIndexChanged event of the tab control.
    ''' Updates the UI layout based on the selected tab.
    ''' </summary>
    Private Sub tabSearch_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabSearch.SelectedIndexChanged
        ApplyTabSelectionLayout()
    End Sub

    ''' <summary>
    ''' Adjusts the UI elements between tabs by moving controls and changing visibility.
    ''' </summary>
    Private Sub ApplyTabSelectionLayout(Optional iFirst As Boolean = False)

        'コントロールの移動
        If txtSearch1.Parent IsNot Nothing Then
            ' txtSearch1 and lblSearch1 are shared by both pages. They are taken off their current
            ' page before being added to the selected one.
            txtSearch1.Parent.Controls.Remove(txtSearch1)
        End If
        If lblSearch1.Parent IsNot Nothing Then
            lblSearch1.Parent.Controls.Remove(lblSearch1)
        End If

        ' 最大最小のどちらも外す
        MinimumSize = Nothing
        ' Both limits stay cleared until the end of this method so that the Height changes below
        ' are not clamped by the locked size.
        MaximumSize = Nothing

        '選択されているタブで切り替え
        Select Case tabSearch.SelectedTab.TabIndex
            ' The branch uses the page's TabIndex (0 and 1 from the designer), not SelectedIndex,
            ' so the page TabIndex values must stay in tab order.
            Case 0
                ' 検索
                Me.Text = "検索"
                TabPage1.Controls.Add(txtSearch1)
                TabPage1.Controls.Add(lblSearch1)
                lblSearch2.Visible = False
                txtSearch2.Visible = False
                btnReplaceSingle.Visible = False
                btnReplaceAll.Visible = False
                ' 高さを元に戻す（置換タブで変更した値を相殺）
                Me.Height = Me.Height - (lblSearch2.Height + txtSearch2.Height)
                ' 選択範囲を無効にする
                chkOption3.Enabled = False
            Case 1
                ' 置換
                Me.Text = "置換"
                TabPage2.Controls.Add(txtSearch1)
                TabPage2.Controls.Add(lblSearch1)
                lblSearch2.Visible = True
                txtSearch2.Visible = True
                ' Selection only is allowed only while the editor has selected text. With no
                ' selection it is also unchecked, so a stale check is not used.
                If F010.txtEditor.SelectedText.Length = 0 Then
                    chkOption3.Checked = False
                    chkOption3.Enabled = False
                Else
                    chkOption3.Enabled = True
                End If

                btnReplaceSingle.Visible = True
                btnReplaceAll.Visible = True
                ' 高さを広げる
                If iFirst = False Then
                    ' Only later switches grow the form. The first call passes iFirst=True because
                    ' the designer size already includes the replace fields. The growth is
                    ' lblSearch2.Height + txtSearch2.Height, e.g. 18 + 26 = 44 px at design scale,
                    ' and switching to the search tab takes the same amount back off.
                    Me.Height = Me.Height + (lblSearch2.Height + txtSearch2.Height)
                End If

        End Select

        ' フォームサイズを固定にする
        MinimumSize = Size
        MaximumSize = Size
    End Sub

    ' ---------- 検索バリエーション ------------------

    ''' <summary>
    ''' Handles the Search button click to initiate a text search.
    ''' </summary>
    Private Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        'Search Logへ追加
        AddToHistory(txtSearch1, txtSearch1.Text)

        'Indexメンバー設定
        With F010
            .SearchWord = txtSearch1.Text
            ' This clears any replace word left by an earlier replace.
            .ReplaceWord = Nothing
        End With

        'オプション状態をメンバー変数に反映
        F010.SearchOptions = BuildSearchOptions()

        'メイン画面の検索メソッド呼び出し
        F010.TextSearch()

        If chkOption30.Checked Then
            Me.Close()
            Exit Sub
        End If

    End Sub

    Private Sub btnReplaceSingle_Click(sender As Object, e As EventArgs) Handles btnReplaceSingle.Click
        'Search Logへ追加
        AddToHistory(txtSearch1, txtSearch1.Text)
        'Replace Logへ追加
        AddToHistory(txtSearch2, txtSearch2.Text)

        'Indexメンバー設定
        With F010
            .SearchWord = txtSearch1.Text
            .ReplaceWord = txtSearch2.Text
        End With

        'オプション状態をメンバー変数に反映
        F010.SearchOptions = BuildSearchOptions()

        'メイン画面の置換メソッド呼び出し
        F010.TextReplace()

        If chkOption30.Checked Then
            Me.Close()
            Exit Sub
        End If

    End Sub

    Private Sub btnReplaceAll_Click(sender As Object, e As EventArgs) Handles btnReplaceAll.Click
        'Search Logへ追加
        AddToHistory(txtSearch1, txtSearch1.Text)
        'Replace Logへ追加
        AddToHistory(txtSearch2, txtSearch2.Text)

        'Indexメンバー設定
        With F010
            .SearchWord = txtSearch1.Text
            .ReplaceWord = txtSearch2.Text
        End With

        'オプション状態をメンバー変数に反映
        F010.SearchOptions = BuildSearchOptions(True)

        '全置換実行
        F010.TextReplaceAll()

        If chkOption30.Checked Then
            Me.Close()
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' チェック状態から内部オプション種別を返す
    ''' </summary>
    ''' <returns></returns>
    Private Function BuildSearchOptions(Optional restrictToSelectionOnly As Boolean = False) As Long

        Dim options As Long = 0

        ' 大文字と小文字を区別
        If chkOption1.Checked Then
            options = options Or SearchOptionsFlags.OPT_MatchCase

        End If

        ' 正規表現
        If chkOption2.Checked Then
            options = options Or SearchOptionsFlags.OPT_UseRegex
        End If

        ' 選択範囲 (「全て置換」でチェックがついている場合のみ反映)
        If restrictToSelectionOnly AndAlso chkOption3.Checked Then
            options = options Or SearchOptionsFlags.OPT_RestrictToSelection
        End If

        Return options
    End Function

    ' ---------- 履歴関連 ------------------

    ''' <summary>
    ''' Adds a search word to the history list of a specific ComboBox.
    ''' </summary>
    Private Sub AddToHistory(combo As ComboBox, word As String)
        ' Empty or whitespace-only words are never recorded.
        If String.IsNullOrWhiteSpace(word) Then Return

        ' 現在の入力テキストを一時上書きされないよう保存
        Dim current = combo.Text

        ' すでに存在する場合は削除しておき、最上部に挿入
        If combo.Items.Contains(word) Then
            ' An existing entry is moved to the top rather than duplicated. Matching is exact, so
            ' entries differing only in case are kept apart.
            combo.Items.Remove(word)
        End If

        combo.Items.Insert(0, word)

        ' 最大保持数を超えたら末尾を削除
        While combo.Items.Count > MaxHistoryCount
            ' This keeps at most MaxHistoryCount entries, e.g. 20 items plus a new word gives 21,
            ' and the oldest is dropped.
            combo.Items.RemoveAt(combo.Items.Count - 1)
        End While

        ' 元の入力を復元
        combo.Text = current
    End Sub

    ''' <summary>
    ''' Saves the search and replace history to XML files next to the INI file.
    ''' </summary>
    Private Sub SaveHistory()
        ' The history files sit in the same directory as the INI file.
        Dim dir As String = System.IO.Path.GetDirectoryName(IniFileUtil.GetIniPath())
        Dim file1 = System.IO.Path.Combine(dir, "SearchLog.xml")
        Dim file2 = System.IO.Path.Combine(dir, "ReplaceLog.xml")

        SaveComboBoxToXml(txtSearch1, file1)
        SaveComboBoxToXml(txtSearch2, file2)
    End Sub

    ''' <summary>
    ''' Saves the contents of a ComboBox to an XML file.
    ''' </summary>
    Private Sub SaveComboBoxToXml(combo As ComboBox, filePath As String)
        ' The file holds one Word element per item under a History root. Cast(Of String) holds
        ' because only strings are ever added.
        Dim doc = New XDocument(
            New XElement("History",
                combo.Items.Cast(Of String).Select(Function(item) New XElement("Word", item))
            )
        )
        doc.Save(filePath)
    End Sub

    ''' <summary>
    ''' Loads the search and replace history from XML files next to the INI file.
    ''' </summary>
    Private Sub LoadHistory()
        Dim dir As String = System.IO.Path.GetDirectoryName(IniFileUtil.GetIniPath())
        Dim file1 = System.IO.Path.Combine(dir, "SearchLog.xml")
        Dim file2 = System.IO.Path.Combine(dir, "ReplaceLog.xml")


        LoadComboBoxFromXml(txtSearch1, file1)
        LoadComboBoxFromXml(txtSearch2, file2)
    End Sub

    ''' <summary>
    ''' Loads the contents of a ComboBox from an XML file.
    ''' </summary>
    Private Sub LoadComboBoxFromXml(combo As ComboBox, filePath As String)
        ' A missing file leaves the history empty.
        If Not System.IO.File.Exists(filePath) Then Return

        Try
            Dim doc = System.Xml.Linq.XDocument.Load(filePath)
            ' Blank words are skipped. Any load or parse error leaves the list as it was. Loaded
            ' lists are not capped until the next AddToHistory.
            Dim words = doc.Root.Elements("Word") _
                             .Select(Function(x) x.Value) _
                             .Where(Function(w) Not String.IsNullOrWhiteSpace(w))

            combo.Items.AddRange(words.ToArray()) ' AddRangeで一括追加
        Catch ex As Exception

        End Try
    End Sub

#Region "テーマ適用"
    Private currentTheme As AppThemeUtil.AppTheme = AppThemeUtil.AppTheme.System

    ''' <summary>
    ''' Applies the current theme colors to the form and its controls.
    ''' </summary>
    Private Sub ApplyTheme(Optional systemTheme As Boolean = False)
        ' 現在の有効なテーマ
        Dim isDarkMode = AppThemeUtil.IsEffectiveDark()

        ' After a system change the INI is reread and the Windows dark-mode flag is used directly
        ' instead of IsEffectiveDark.
        If systemTheme = True Then
            ' システムテーマに変更があった場合
            ' 初期化
            AppThemeUtil.ReadThemeFromIni()
            ' システムテーマの変更を反映
            isDarkMode = AppThemeUtil.IsWindowsDarkMode()
        End If

        'タブ
        tabSearch.IsDarkMode = isDarkMode

        ' テーマ再適用
        AppThemeUtil.ApplyTheme(Me, isDarkMode)
    End Sub

    ''' <summary>
    ''' Reloads the theme setting from the INI file and applies it.
    ''' </summary>
    Private Sub LoadIniData()
        ' 初期化
        AppThemeUtil.ReadThemeFromIni()
        ' テーマを適用
        currentTheme = AppThemeUtil.GetAppTheme()
        ApplyTheme()
    End Sub
#End Region

#Region "iniファイル監視"
    Private iniWatcher As FileSystemWatcher
    Private debounceTimer As Timers.Timer

    Private Sub StartIniWatcher()
        ' StartIniWatcher first stops any existing watcher and timer, so calling it twice leaves
        ' only one.
        Dim iniPath As String = IniFileUtil.GetIniPath()
        Dim dir As String = System.IO.Path.GetDirectoryName(iniPath)
        Dim fileName As String = System.IO.Path.GetFileName(iniPath)

        ' 重複起動を避ける
        StopIniWatcher()

        ' タイマー設定（二重発火防止）
        debounceTimer = New Timers.Timer(300) With {
        .AutoReset = False
    }
        ' Timers.Timer raises Elapsed on a thread-pool thread, so the reload goes through
        ' OnIniChangedAfterDelay, which marshals it to the UI thread.
        AddHandler debounceTimer.Elapsed, Sub(s, e) OnIniChangedAfterDelay()

        ' FileSystemWatcher 設定
        iniWatcher = New FileSystemWatcher(dir)
        With iniWatcher
            ' The watcher covers the INI directory, and the filter narrows it to the INI file name
            ' only. Renames and deletes are not handled, only Changed and Created.
            .Filter = fileName
            .NotifyFilter = NotifyFilters.FileName Or
                            NotifyFilters.Size Or
                            NotifyFilters.LastWrite Or
                            NotifyFilters.CreationTime
            AddHandler .Changed, AddressOf OnIniChanged
            AddHandler .Created, AddressOf OnIniChanged

            .EnableRaisingEvents = True
        End With
    End Sub

    Private Sub StopIniWatcher()
        If debounceTimer IsNot Nothing Then
            Try
                debounceTimer.Stop()
                RemoveHandler debounceTimer.Elapsed, Nothing
                debounceTimer.Dispose()
            Finally
                ' The fields are cleared even if Dispose throws, so a later Stop or Start does not
                ' reuse disposed objects.
                debounceTimer = Nothing
            End Try
        End If

        If iniWatcher IsNot Nothing Then
            Try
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
        ' Stopping and starting restarts the 300 ms one-shot countdown. A burst of file events
        ' then produces a single reload 300 ms after the last event.
        ' StopIniWatcher clears the timer before it stops the watcher, so an event that arrives
        ' in between finds Nothing and does nothing.
        Dim timer = debounceTimer
        If timer Is Nothing Then Return
        timer.Stop()
        timer.Start()
    End Sub

    Private Sub OnIniChangedAfterDelay()
        ' Theme changes touch controls, which must run on the UI thread.
        If Me.InvokeRequired Then
            Me.Invoke(Sub() LoadIniData())
        Else
            LoadIniData()
        End If
    End Sub
#End Region

End Class
End Namespace
