' Implements the main form's keyboard shortcuts, context menus, shortcut-list actions, editor font
' zoom, a single toast notice, and find/replace over txtEditor. Ctrl+F, Ctrl+H and F3 go through
' ProcessCmdKey to OpenF040Form or TextSearch. TextSearch and TextReplace share FindNextMatch,
' which reads SearchOptions and whether Shift is held. SearchOptions is reloaded from the ini file
' each time the search form opens, and SearchWord and ReplaceWord are read as they stand. After
' each search or replace, ActivateF040Form brings the open search form back to the front.
Imports System.Text.RegularExpressions

Namespace BRALATO
Partial Public Class F010_Main

    Inherits Form


    ''' <summary>
    ''' Columns are read by position: SubItems(1) holds the kind ("folder" or otherwise) and
    ''' SubItems(2) the path, as OpenExplorerToolStripMenuItem_Click also assumes. Edit, delete and
    ''' open are enabled only while a row is selected.
    ''' </summary>
    Private Sub lvwShortcutView_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwShortcutView.SelectedIndexChanged

        If lvwShortcutView.SelectedItems.Count > 0 Then

            tsbShortcutEdit.Enabled = True
            tsbShortcutDelete.Enabled = True
            tsbShortcutOpen.Enabled = True

            Dim lvItem = lvwShortcutView.SelectedItems(0)
            Dim item = New ShortcutItem(lvItem.SubItems(0).Text, lvItem.SubItems(1).Text, lvItem.SubItems(2).Text)

            If lvItem.SubItems(1).Text = "folder" Then
                tsbShortcutOpen.ToolTipText = "ツリービューに展開"
            Else
                tsbShortcutOpen.ToolTipText = "開く"
            End If
            ' The context-menu open item copies the toolbar tooltip, so both show the same
            ' folder/file wording.
            ShortcutOpenToolStripMenuItem.Text = tsbShortcutOpen.ToolTipText

        Else
            tsbShortcutEdit.Enabled = False
            tsbShortcutDelete.Enabled = False
            tsbShortcutOpen.Enabled = False
        End If
    End Sub

    Private Sub Me_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        ' ContextMenuStrip を閉じる
        If e.KeyCode = Keys.Escape AndAlso
               currentContextMenu IsNot Nothing AndAlso
               currentContextMenu.Visible Then

            currentContextMenu.Close()
            e.Handled = True

        End If

        ' Full type names of text-entry controls. When one of these has focus, the shortcut still
        ' runs but the key press is not suppressed, so the control also receives it.
        Dim textAvoids As String() = New String() {
            GetType(System.Windows.Forms.TextBox).FullName,
            GetType(System.Windows.Forms.RichTextBox).FullName,
            GetType(System.Windows.Forms.MaskedTextBox).FullName,
            GetType(System.Windows.Forms.ComboBox).FullName,
            GetType(PasteAwareTextBox).FullName
        }

        ' shortcutHandled is set by Ctrl+S and Ctrl+N and cleared only in Me_KeyUp. Key
        ' auto-repeat while those keys are held therefore fires the action once. The other
        ' branches do not set it and can repeat.
        If shortcutHandled = False Then

            ' Ctrl+S without Shift is tested before Ctrl+Shift+S. The Ctrl+O, Ctrl+N and Ctrl+P
            ' tests do not look at Shift, so, for example, Ctrl+Shift+O also opens.
            If e.Control AndAlso Not e.Shift AndAlso e.KeyCode = Keys.S Then

                Me.shortcutHandled = True
                SaveToolStripMenuItem.PerformClick()
                ' If ActiveControl is Nothing, the null-conditional chain yields Nothing, Contains
                ' returns False, and the key press is suppressed.
                If textAvoids.Contains(Me.ActiveControl?.GetType()?.FullName, StringComparer.Ordinal) = True Then Exit Sub
                e.SuppressKeyPress = True

            ElseIf e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.S Then

                SaveAsToolStripMenuItem.PerformClick()
                If textAvoids.Contains(Me.ActiveControl?.GetType()?.FullName, StringComparer.Ordinal) = True Then Exit Sub
                e.SuppressKeyPress = True

            ElseIf e.Control AndAlso e.KeyCode = Keys.O Then

                OpenToolStripMenuItem.PerformClick()
                If textAvoids.Contains(Me.ActiveControl?.GetType()?.FullName, StringComparer.Ordinal) = True Then Exit Sub
                e.SuppressKeyPress = True

            ElseIf e.Control AndAlso e.KeyCode = Keys.N Then

                ' バグ修正のため、Ctrl + N を抑止する
                Me.shortcutHandled = True
                CloseToolStripMenuItem.PerformClick()
                If textAvoids.Contains(Me.ActiveControl?.GetType()?.FullName, StringComparer.Ordinal) = True Then Exit Sub
                e.SuppressKeyPress = True

            ElseIf e.Control AndAlso e.KeyCode = Keys.P Then

                ' The print command runs only while its menu item is enabled, but the key press is
                ' suppressed either way.
                If PrintToolStripMenuItem.Enabled Then
                    PrintToolStripMenuItem.PerformClick()
                End If

                If textAvoids.Contains(Me.ActiveControl?.GetType()?.FullName, StringComparer.Ordinal) = True Then Exit Sub
                e.SuppressKeyPress = True

            End If
        End If

    End Sub

    ''' <summary>
    ''' Releasing any key re-arms the Ctrl+S / Ctrl+N handlers in Me_KeyDown.
    ''' </summary>
    Private Sub Me_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        shortcutHandled = False
    End Sub

    ''' <summary>
    ''' Runs before the focused control and before KeyDown. Returning True consumes the key;
    ''' otherwise it falls through to the base handler for normal processing.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean

        Dim textAvoids As String()

        textAvoids = New String() {
            GetType(System.Windows.Forms.TextBox).FullName,
            GetType(System.Windows.Forms.RichTextBox).FullName,
            GetType(System.Windows.Forms.MaskedTextBox).FullName,
            GetType(System.Windows.Forms.ComboBox).FullName,
            GetType(PasteAwareTextBox).FullName
        }

        ' Tab outside the listed text controls goes to the base handler, which moves focus. Inside
        ' them it is always consumed.
        If keyData = Keys.Tab Then
            ' Tab を検知した場合の処理
            If textAvoids.Contains(Me.ActiveControl?.GetType()?.FullName, StringComparer.Ordinal) = False Then
            Else

                ' Only TextBoxBase controls get four spaces inserted at the caret, without
                ' replacing any selection. Example: caret at 10 leaves the caret at 14. A focused
                ' ComboBox is in the list but not a TextBoxBase, so Tab there is swallowed with no
                ' effect.
                If TypeOf Me.ActiveControl Is TextBoxBase Then
                    Dim tb As TextBoxBase = DirectCast(Me.ActiveControl, TextBoxBase)

                    Dim startPos As Integer = tb.SelectionStart
                    tb.Text = tb.Text.Insert(startPos, "    ")
                    tb.SelectionStart = startPos + 4
                End If
                Return True

            End If

        ElseIf keyData = (Keys.F Or Keys.Control) Then

            ' Ctrl+Fが押された場合の処理
            tsbSearch.PerformClick()
            Return True

        ElseIf keyData = (Keys.H Or Keys.Control) Then

            ' Ctrl+Hが押された場合の処理
            tsbReplace.PerformClick()
            Return True

        ElseIf keyData = Keys.F3 OrElse keyData = (Keys.F3 Or Keys.Shift) Then

            ' F3 and Shift+F3 both end up in TextSearch; the direction is decided inside
            ' FindNextMatch from the Shift state. With no remembered search word, the search form
            ' opens instead.
            If String.IsNullOrEmpty(SearchWord) Then
                tsbSearch.PerformClick()
            Else
                TextSearch()
                txtEditor.Focus()
            End If

            Return True

        End If

        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function

    '  右クリックメニュー
    Private Sub ContextMenuStrip1_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening

        ' Open, the separator item and edit/delete are shown only when a shortcut row is selected;
        ' the add item stays visible.
        Dim hasItems As Boolean = lvwShortcutView.SelectedItems.Count > 0
        ShortcutOpenToolStripMenuItem.Visible = hasItems
        ToolStripMenuItem5.Visible = hasItems
        ShortcutEditToolStripMenuItem.Visible = hasItems
        ShortcutDeleteToolStripMenuItem.Visible = hasItems

    End Sub

    Private Sub ShortcutOpenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShortcutOpenToolStripMenuItem.Click
        tsbShortcutOpen.PerformClick()
    End Sub

    Private Sub ShortcutAddToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShortcutAddToolStripMenuItem.Click
        tsbShortcutAdd.PerformClick()
    End Sub

    Private Sub ShortcutEditToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShortcutEditToolStripMenuItem.Click
        tsbShortcutEdit.PerformClick()
    End Sub

    Private Sub ShortcutDeleteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShortcutDeleteToolStripMenuItem.Click
        tsbShortcutDelete.PerformClick()
    End Sub

    ''' <summary>
    ''' A row of kind "file" opens Explorer with that file highlighted. Any other kind is treated as
    ''' a folder and opened directly. Nothing happens if the path does not exist.
    ''' </summary>
    Private Sub OpenExplorerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenExplorerToolStripMenuItem.Click
        'lvwShortcutView 選択項目がある場合
        If lvwShortcutView.SelectedItems.Count > 0 Then
            Dim selectedItem As ListViewItem = lvwShortcutView.SelectedItems(0)
            Dim selectedData As New ShortcutItem(selectedItem.SubItems(0).Text, selectedItem.SubItems(1).Text, selectedItem.SubItems(2).Text)
            ' フォルダ内容または選択されたファイルを開く
            Dim type As String = selectedItem.SubItems(1).Text
            Dim path As String = selectedItem.SubItems(2).Text

            If type = "file" Then
                If System.IO.File.Exists(path) Then
                    System.Diagnostics.Process.Start("explorer.exe", $"/select,""{path}""")
                End If
            ElseIf System.IO.Directory.Exists(path) Then
                System.Diagnostics.Process.Start("explorer.exe", $"""{path}""")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns whether TreeViewExpander.LoadTreeView succeeded. Moving up is allowed only after a
    ''' successful load whose first root node is not a drive root. The watcher setup and the left
    ''' scroll run even when the load fails.
    ''' </summary>
    Private Function LoadTreeViewEx(iPath As String)

        Dim canMoveUp As Boolean

        '  移動(上に)
        canMoveUp = False
        Dim ret As Boolean = TreeViewExpander.LoadTreeView(TreeView1, iPath)
        If ret Then
            If TreeView1.Nodes.Count > 0 AndAlso FileSystemUtils.IsDriveRoot(TreeView1.Nodes(0).Tag) = False Then
                'ドライブルートではない
                canMoveUp = True
            End If
        End If
        tsbMoveUp.Enabled = canMoveUp

        TreeViewExpander.InitTreeViewWithWatcher(TreeView1, iPath)
        TreeViewScroller.ScrollTreeViewLeft(TreeView1)

        Return ret
    End Function

    Private Sub ContextMenuStrip2_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip2.Opening

        ' Select All is disabled when the selection already spans the whole text. That includes an
        ' empty editor, where 0 equals 0.
        SelectAllToolStripMenuItem.Enabled = Not (txtEditor.SelectedText.Length = txtEditor.Text.Length)

        PasteToolStripMenuItem.Enabled = txtEditor.CanPaste ' クリップボードにテキストがある場合のみ有効

        If txtEditor.SelectedText.Length > 0 Then
            CopyToolStripMenuItem.Enabled = True
            CutToolStripMenuItem.Enabled = True
            DeleteToolStripMenuItem.Enabled = True
        Else
            CopyToolStripMenuItem.Enabled = False
            CutToolStripMenuItem.Enabled = False
            DeleteToolStripMenuItem.Enabled = False
        End If

        ' Undo/redo availability is copied from the toolbar buttons, so those must be kept current
        ' through UpdateUndoRedoButtons after each edit.
        UndoToolStripMenuItem.Enabled = tsbUndo.Enabled
        RedoToolStripMenuItem.Enabled = tsbRedo.Enabled

    End Sub

    Private Sub CopyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyToolStripMenuItem.Click
        ' The length check keeps an empty string away from Clipboard.SetText, which rejects empty
        ' text.
        If txtEditor.SelectionLength > 0 Then Clipboard.SetText(txtEditor.SelectedText)
    End Sub

    Private Sub CutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CutToolStripMenuItem.Click
        '  編集をundo に登録した後、選択範囲を削除する
        txtEditor.CutSelection()
    End Sub

    Private Sub PasteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PasteToolStripMenuItem.Click
        txtEditor.PerformPaste(False)
    End Sub

    Private Sub DeleteToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeleteToolStripMenuItem.Click
        '  編集をundo に登録した後、選択範囲を削除する
        txtEditor.DeleteSelection()
    End Sub

    Private Sub UndoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UndoToolStripMenuItem.Click
        txtEditor.UndoCustom()

        UpdateUndoRedoButtons()
    End Sub

    Private Sub RedoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RedoToolStripMenuItem.Click
        txtEditor.RedoCustom()

        UpdateUndoRedoButtons()
    End Sub

    Private Sub SelectAllToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SelectAllToolStripMenuItem.Click
        txtEditor.SelectAll()
        txtEditor.Focus()
    End Sub

    ''' <summary>
    ''' Toolbar state follows the editor's own undo stacks, not the TextBox's built-in undo. Call
    ''' this after every UndoCustom, RedoCustom or PushUndo.
    ''' </summary>
    Private Sub UpdateUndoRedoButtons()
        tsbUndo.Enabled = txtEditor.CanUndoCustom
        tsbRedo.Enabled = txtEditor.CanRedoCustom
    End Sub
    Private Sub tsbUndo_Click(sender As Object, e As EventArgs) Handles tsbUndo.Click
        txtEditor.UndoCustom()
        UpdateUndoRedoButtons()
    End Sub

    Private Sub tsbRedo_Click(sender As Object, e As EventArgs) Handles tsbRedo.Click
        txtEditor.RedoCustom()
        UpdateUndoRedoButtons()
    End Sub

    Private Sub tsbSearch_Click(sender As Object, e As EventArgs) Handles tsbSearch.Click
        OpenF040Form(0)
    End Sub

    Private Sub tsbReplace_Click(sender As Object, e As EventArgs) Handles tsbReplace.Click
        OpenF040Form(1)
    End Sub

    ''' <summary>
    ''' Allows one search form. An open one is closed and a new one is created at the same screen
    ''' location; with none open, the new form is centred on this form. The tab index selects search
    ''' (0) or replace (1).
    ''' </summary>
    Private Sub OpenF040Form(iSelectedTabIndex As Integer)
        Dim p As Point = Point.Empty
        For Each frm As Form In Application.OpenForms
            If TypeOf frm Is F040_Search Then
                p = frm.Location
                frm.Close()
                Exit For
            End If
        Next
        Dim searchForm As New F040_Search(Me)
        With searchForm
            .Owner = Me
            .tabSearch.SelectedIndex = iSelectedTabIndex
            .ShowInTaskbar = False
            If p = Point.Empty Then
                .StartPosition = FormStartPosition.CenterParent
            Else
                .StartPosition = FormStartPosition.Manual
                .Location = p
            End If

            ' エディタで選択された文字列を取得
            Dim selectedWord As String = ""
            If txtEditor.SelectionLength > 0 Then
                ' Leading and trailing CR/LF are trimmed from the selection. If nothing is left,
                ' for example a selection of only line breaks, the last SearchWord is used.
                selectedWord = txtEditor.SelectedText.TrimStart(ControlChars.Cr, ControlChars.Lf).TrimEnd(ControlChars.Cr, ControlChars.Lf)
            End If
            If selectedWord = "" Then
                selectedWord = SearchWord
            End If

            ' 検索欄にセット
            .txtSearch1.Text = selectedWord
            .txtSearch2.Text = ReplaceWord
            ' Options come from the Search/Options1 ini entry on every open, defaulting to "0",
            ' which clears every flag.
            SearchOptions = IniFileUtil.getIniData(IniFileUtil.GetIniPath(), "Search", "Options1", "0")
            .chkOption1.Checked = ((SearchOptions And SearchOptionsFlags.OPT_MatchCase) <> 0)      ' ビット1（0x00000001）が立っているときTrue
            .chkOption2.Checked = ((SearchOptions And SearchOptionsFlags.OPT_UseRegex) <> 0)      ' ビット2（0x00000002）が立っているときTrue
            'textEditorの選択範囲に改行が複数含まれている場合、Option3をチェックする
            If txtEditor.SelectedText.Length > 0 Then
                ' The selection option starts checked only when the selection contains more than
                ' two line breaks. Without a selection it is unchecked and disabled.
                If Common1.CountNewLinesInSelection(txtEditor) > 2 Then
                    .chkOption3.Checked = True
                Else
                    .chkOption3.Checked = False
                End If
            Else
                .chkOption3.Checked = False
                .chkOption3.Enabled = False
            End If
            .chkOption30.Checked = ((SearchOptions And SearchOptionsFlags.OPT_AutoCloseOnSearchEnd) <> 0)

            searchForm.chkOption3.Enabled = (txtEditor.SelectionLength > 0)
            .Show()
            ' tsbMoveUp is re-enabled here whatever LoadTreeViewEx last decided about the drive
            ' root.
            AddHandler searchForm.FormClosed,
               Sub(ss, ee)
                   tsbSearch.Enabled = True
                   tsbReplace.Enabled = True
                   tsbMoveUp.Enabled = True
                   TreeView1.Enabled = True
                   MenuStrip1.Enabled = True
                   lvwShortcutView.Enabled = True
               End Sub
        End With
    End Sub


    ' ヘルパー関数（Mainスコープに配置）
    Private Function FindNextMatch(
        ByVal srcText As String,
        ByVal keyword As String,
        ByVal selStart As Integer,
        ByVal selLength As Integer,
        ByRef matchedText As String,
        ByRef foundPos As Integer) As Boolean

        ' matchedText starts as the keyword because plain-text mode never sets it, and callers
        ' select matchedText.Length characters. In regex mode it becomes the actual matched value.
        foundPos = -1
        matchedText = keyword

        '  確定フロー
        Dim searchStart As Integer
        Dim searchLength As Integer

        ' Holding Shift searches upward in 0..selStart-1. Otherwise the search goes downward from
        ' the end of the selection. Example: text length 20 with selection 5..7 (length 3)
        ' searches from index 8 over 12 characters going down, or indexes 0..4 going up.
        If Control.ModifierKeys.HasFlag(Keys.Shift) Then
            ' 上方向
            searchStart = 0
            searchLength = selStart
        Else
            ' 下方向
            searchStart = selStart + selLength
            searchLength = srcText.Length - searchStart
        End If

        ' OPT_UseRegex selects regex and OPT_MatchCase selects case-sensitive matching. Without
        ' OPT_MatchCase, matching ignores case in both modes.
        If (SearchOptions And SearchOptionsFlags.OPT_UseRegex) <> 0 Then
            '  正規表現
            Dim pattern As String = keyword
            Dim regOptions As RegexOptions = RegexOptions.None
            If (SearchOptions And SearchOptionsFlags.OPT_MatchCase) = 0 Then
                regOptions = RegexOptions.IgnoreCase
            End If

            Try
                Dim re As New System.Text.RegularExpressions.Regex(pattern, regOptions)
                If Control.ModifierKeys.HasFlag(Keys.Shift) Then
                    ' 上方向検索
                    Dim searchText As String = srcText.Substring(searchStart, searchLength)
                    Dim matches As System.Text.RegularExpressions.MatchCollection = re.Matches(searchText)
                    If matches.Count > 0 Then
                        Dim lastMatch As System.Text.RegularExpressions.Match = matches(matches.Count - 1)
                        foundPos = searchStart + lastMatch.Index
                        matchedText = lastMatch.Value
                    End If
                Else
                    ' 下方向検索
                    Dim m As System.Text.RegularExpressions.Match = re.Match(srcText, searchStart, searchLength)
                    If m.Success Then
                        foundPos = m.Index
                        matchedText = m.Value
                    End If
                End If
            Catch ex As ArgumentException
                ' An invalid pattern is reported and treated as no match. The callers still go on
                ' to their wrap pass.
                AppMessageBox.Show("正規表現が不正です。" & ControlChars.Lf & ex.Message, APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End Try
        Else
            '  通常文字列
            Dim comparison As StringComparison = StringComparison.CurrentCulture  '  優先確認
            If (SearchOptions And SearchOptionsFlags.OPT_MatchCase) = 0 Then
                ' 大文字小文字無視
                comparison = StringComparison.CurrentCultureIgnoreCase
            End If

            If Control.ModifierKeys.HasFlag(Keys.Shift) Then
                ' 上方向
                foundPos = srcText.LastIndexOf(keyword, Math.Max(0, selStart - 1), selStart, comparison)
            Else
                ' 下方向
                foundPos = srcText.IndexOf(keyword, searchStart, searchLength, comparison)
            End If
        End If

        Return foundPos >= 0
    End Function

    '  検索処理
    Public Sub TextSearch()
        '  検索
        Dim strKeyword As String = SearchWord

        '  エディタ
        Dim editor As PasteAwareTextBox = txtEditor
        Dim srcText As String = editor.Text

        '  現在の選択位置からを始める
        Dim selStart As Integer = editor.SelectionStart
        Dim selLength As Integer = editor.SelectionLength

        Dim foundPos As Integer = -1
        Dim matchedText As String = strKeyword
        Dim wrapped As Boolean = False

        If String.IsNullOrEmpty(strKeyword) = False Then

            While True

                ' At most two passes: from the current selection, then once more from the opposite
                ' end of the text. Only after both fail is the user told nothing was found.
                If FindNextMatch(srcText, strKeyword, selStart, selLength, matchedText, foundPos) Then
                    '  ヒットした
                    editor.SelectionStart = foundPos
                    editor.SelectionLength = matchedText.Length
                    editor.ScrollToCaret()
                    editor.Focus()
                    ActivateF040Form()
                    Exit Sub
                End If

                If Not wrapped Then
                    '  端まで行った. 折り返して強制的に検索開始
                    wrapped = True
                    ' Upward wrap sets selStart to the text length, and downward wrap sets it to
                    ' 0. With length 0, the second pass then covers the whole text.
                    selStart = If(Control.ModifierKeys.HasFlag(Keys.Shift), srcText.Length, 0)
                    selLength = 0
                Else
                    '  折り返し済みで見つからなかった
                    Exit While
                End If

            End While

            AppMessageBox.Show("見つかりませんでした。", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.None)

            ActivateF040Form()

        End If

    End Sub

    Public Sub TextReplace()

        '  検索、置換
        Dim strSearch As String = SearchWord
        Dim strReplace As String = ReplaceWord

        '  エディタ情報
        Dim editor As PasteAwareTextBox = txtEditor
        Dim srcText As String = editor.Text
        Dim selStart As Integer = editor.SelectionStart
        Dim selLength As Integer = editor.SelectionLength
        ' A match that a search has selected is replaced itself, so the search takes the selection
        ' in instead of starting past it (downward at its start, upward at its end).
        If Control.ModifierKeys.HasFlag(Keys.Shift) Then selStart += selLength
        ' Example: selection 5..7 (length 3). Downward searching starts at 5, and upward searching
        ' starts from 8, so the match at 5 is found either way.
        selLength = 0

        Dim foundPos As Integer = -1
        Dim matchedText As String = strSearch
        Dim wrapped As Boolean = False

        If String.IsNullOrEmpty(strSearch) = False Then

            While True

                If FindNextMatch(srcText, strSearch, selStart, selLength, matchedText, foundPos) Then

                    '  置換実行
                    If TypeOf editor Is PasteAwareTextBox Then
                        ' The undo snapshot is taken before the selected text is overwritten, so
                        ' one undo restores the match.
                        editor.PushUndo()
                    End If
                    editor.Select(foundPos, matchedText.Length)
                    editor.SelectedText = strReplace
                    ' The caret moves past the inserted text, so the next replace continues after
                    ' it instead of matching inside the replacement.
                    editor.SelectionStart = foundPos + strReplace.Length
                    editor.SelectionLength = 0
                    editor.ScrollToCaret()
                    editor.Focus()

                    If TypeOf editor Is PasteAwareTextBox Then
                        '  タブでは未実装のためここでボタンを更新
                        UpdateUndoRedoButtons()
                    End If

                    ActivateF040Form()
                    Exit Sub
                End If

                If Not wrapped Then
                    '  端まで行った. 折り返して強制的に検索開始
                    wrapped = True
                    ' Same wrap rule as TextSearch: a second pass over the whole text before
                    ' giving up.
                    selStart = If(Control.ModifierKeys.HasFlag(Keys.Shift), srcText.Length, 0)
                    selLength = 0
                Else
                    '  折り返し済みで見つからなかった
                    Exit While
                End If

            End While

            AppMessageBox.Show("置換対象が見つかりませんでした。", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.None)

            ActivateF040Form()

        End If

    End Sub
    ''' <summary>
    ''' Works on the whole text, or only on the selection when the selection option is set and
    ''' something is selected. The replaced part is spliced between the untouched prefix and suffix.
    ''' </summary>
    Public Sub TextReplaceAll()

        Dim strSearch As String = SearchWord
        Dim strReplace As String = ReplaceWord

        '  対象はテキスト入力項目を想定
        Dim editor As PasteAwareTextBox = txtEditor
        Dim srcText As String = editor.Text
        Dim selStart As Integer = editor.SelectionStart
        Dim selLength As Integer = editor.SelectionLength

        If String.IsNullOrEmpty(strSearch) Then Exit Sub

        '  置換の範囲
        Dim targetStart As Integer = 0
        Dim targetLength As Integer = srcText.Length
        ' With the option set but no selection, the whole text is used.
        Dim restrictToSelection As Boolean = (SearchOptions And SearchOptionsFlags.OPT_RestrictToSelection) <> 0 AndAlso selLength > 0
        If restrictToSelection Then
            targetStart = selStart
            targetLength = selLength
        End If
        Dim targetText As String = srcText.Substring(targetStart, targetLength)

        Dim replaceCount As Integer = 0

        '  置換処理
        If (SearchOptions And SearchOptionsFlags.OPT_UseRegex) <> 0 Then
            '  正規表現
            Dim pattern As String = strSearch
            Dim regOptions As RegexOptions = RegexOptions.None
            If (SearchOptions And SearchOptionsFlags.OPT_MatchCase) = 0 Then
                regOptions = RegexOptions.IgnoreCase
            End If

            Try
                Dim re As New System.Text.RegularExpressions.Regex(pattern, regOptions)
                ' The count is taken before Replace on the same text, so it matches the number of
                ' replacements. The replacement string follows Regex.Replace substitution syntax,
                ' such as $1.
                replaceCount = re.Matches(targetText).Count
                targetText = re.Replace(targetText, strReplace)
            Catch ex As ArgumentException
                AppMessageBox.Show("正規表現が不正です。" & ControlChars.Lf & ex.Message, APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.None)
                Exit Sub
            End Try
        Else
            '  通常文字列
            Dim comparison As StringComparison = StringComparison.CurrentCulture  '  優先確認
            If (SearchOptions And SearchOptionsFlags.OPT_MatchCase) = 0 Then
                ' 大文字小文字無視
                comparison = StringComparison.CurrentCultureIgnoreCase
            End If
            ' Non-overlapping left-to-right scan that advances past each hit. Example: "aXaXa"
            ' with "X" replaced by "YY" gives "aYYaYYa" and a count of 2.
            Dim pos As Integer = 0
            Dim sb As New System.Text.StringBuilder()
            While pos < targetText.Length
                Dim idx As Integer = targetText.IndexOf(strSearch, pos, comparison)
                If idx = -1 Then
                    sb.Append(targetText.Substring(pos))
                    Exit While
                Else
                    sb.Append(targetText.Substring(pos, idx - pos))
                    sb.Append(strReplace)
                    pos = idx + strSearch.Length
                    replaceCount += 1
                End If
            End While
            targetText = sb.ToString()
        End If

        '  文字列を置き換える
        If TypeOf editor Is PasteAwareTextBox Then
            ' One undo snapshot covers the whole replace-all, and it is taken before the text is
            ' rewritten.
            editor.PushUndo()
        End If
        editor.Text = srcText.Substring(0, targetStart) & targetText & srcText.Substring(targetStart + targetLength)

        If replaceCount > 0 Then
            ' With a restricted range, the selection is reset to cover the rewritten range at its
            ' new length, so a repeat run stays inside it.
            If restrictToSelection Then
                '  範囲指定していた場合、範囲は終端までとみなし、範囲を更新する
                editor.SelectionStart = targetStart
                editor.SelectionLength = targetText.Length
            Else
                ' Otherwise the caret returns to the old selection start, clamped because the text
                ' may have shrunk below it.
                Dim pos As Integer = Math.Min(selStart, editor.Text.Length)
                editor.SelectionStart = pos
                editor.SelectionLength = 0
            End If

            If TypeOf editor Is PasteAwareTextBox Then
                '  タブでは未実装のためここでボタンを更新
                UpdateUndoRedoButtons()
            End If

            AppMessageBox.Show(String.Format("{0} 個のアイテムを置換しました。", replaceCount), APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            '  カーソルを元に戻す
            editor.SelectionStart = selStart
            editor.SelectionLength = selLength
            AppMessageBox.Show("置換対象が見つかりませんでした。", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        editor.ScrollToCaret()
        editor.Focus()

        ActivateF040Form()

    End Sub

    ''' <summary>
    ''' Brings the first open search form to the front. Briefly setting TopMost raises it above
    ''' other windows, and clearing it straight away stops it from staying above them.
    ''' </summary>
    Private Sub ActivateF040Form()
        For Each tmpForm As Form In Application.OpenForms
            If TypeOf tmpForm Is F040_Search Then
                Dim childDlg As F040_Search = DirectCast(tmpForm, F040_Search)

                childDlg.TopMost = True  ' 一時的にTopMostを有効にして最前面に
                childDlg.Activate()
                childDlg.TopMost = False  ' 直ちに解除
                Exit Sub
            End If
        Next
    End Sub

    Private Sub ShowError(msg As String, ex As Exception)
        AppMessageBox.Show(msg & ControlChars.Lf & ex.Message, APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub txtEditor_MouseWheel(sender As Object, e As MouseEventArgs) Handles txtEditor.MouseWheel

        ' Zoom applies only when Ctrl is the only modifier held; Ctrl+Shift with the wheel scrolls
        ' as usual.
        If Control.ModifierKeys <> Keys.Control Then Exit Sub

        Dim txt As TextBox = DirectCast(sender, TextBox)

        Dim currentSize As Single = txt.Font.Size
        Dim newSize As Single
        ' One point per wheel notch event, kept within 7..72. Example: 72 stays at 72 when
        ' scrolling up, and 7 stays at 7 when scrolling down.
        If e.Delta > 0 Then
            ' ホイールアップ: フォントサイズを大きく
            newSize = Math.Min(currentSize + 1, 72)
        Else
            ' ホイールダウン: フォントサイズを小さく
            newSize = Math.Max(currentSize - 1, 7)
        End If

        ' フォントを更新
        txt.Font = New Font(txt.Font.FontFamily, newSize, txt.Font.Style)

        ' 最新の値だけを debounce で保存
        fontSizeDebouncer.Debounce(500, newSize, Sub(fontSize As Single)
                                                     ' The debouncer saves only the last size of a quick
                                                     ' run of wheel steps, after 500 ms, instead of
                                                     ' writing the ini file on each step.
                                                     IniFileUtil.SetIniData(IniFileUtil.GetIniPath(), "Editor", "Font.Size", fontSize.ToString())
                                                 End Sub)

        ' ホイールによるスクロール動作抑止 (Mono passes a plain MouseEventArgs, which has no Handled)
        If TypeOf e Is HandledMouseEventArgs Then DirectCast(e, HandledMouseEventArgs).Handled = True

    End Sub

    ''' <summary>
    ''' The default is the current size as text, so a missing key keeps the size. An unparsable
    ''' value leaves the font unchanged, and parsed values are clamped to the same 7..72 range used
    ''' by the wheel zoom.
    ''' </summary>
    Private Sub RestoreEditorFontSize(tb As TextBox)
        Dim fontSizeString As String = IniFileUtil.GetIniData(
            IniFileUtil.GetIniPath(),
            "Editor",
            "Font.Size",
            tb.Font.Size.ToString()
        )
        Dim fontSize As Single
        If Single.TryParse(fontSizeString, fontSize) Then
            ' サイズは 7 ～ 72 に制限
            fontSize = Math.Max(fontSize, 7)
            fontSize = Math.Min(fontSize, 72)
            tb.Font = New Font(tb.Font.FontFamily, fontSize, tb.Font.Style)
        End If
    End Sub

    ''' <summary>
    ''' The default is the current font name, so a missing key keeps the current family. Size and
    ''' style are carried over.
    ''' </summary>
    Private Sub RestoreEditorFontName(tb As TextBox)
        Dim fontName As String = IniFileUtil.GetIniData(
            IniFileUtil.GetIniPath(),
            "Editor",
            "Font.Name",
            tb.Font.Name
        )
        tb.Font = New Font(fontName, tb.Font.Size, tb.Font.Style)
    End Sub

    ''' <summary>
    ''' Shows at most one toast. An existing one is closed before the new one is created, themed to
    ''' match the dark or light mode, and placed relative to this form.
    ''' </summary>
    Public Sub ToastMsgbox(msg As String)

        ' 既存のトーストが表示中なら閉じてDispose
        If activeToast IsNot Nothing AndAlso Not activeToast.IsDisposed Then
            activeToast.SafeClose()
            activeToast = Nothing
        End If

        ' 新しいトーストを生成・表示
        activeToast = New ToastForm(msg)
        activeToast.StartPosition = FormStartPosition.Manual
        activeToast.ApplyTheme(AppThemeUtil.IsEffectiveDark())
        activeToast.UpdatePosition(Me)
        activeToast.Show()

        ' Showing the toast can take activation; this returns focus to the main form.
        Activate()

    End Sub

    ''' <summary>
    ''' The toast is hidden rather than closed while the main form is inactive; ToastMsgbox closes
    ''' it on the next call.
    ''' </summary>
    Private Sub F010_Main_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        If activeToast IsNot Nothing AndAlso Not activeToast.IsDisposed Then
            activeToast.Hide()
        End If
    End Sub

End Class

End Namespace
