' Handles the main form's shortcut list, keyboard shortcuts, editor context menu, folder tree
' selection, and find and replace. Adding, editing or deleting a shortcut runs the F031_Edit
' dialog or a confirmation, then autosizes the list columns and saves the list to the path from
' Common1.getShortcutPath, with the shortcut watcher's events paused during the write. Keys arrive
' through Me_KeyDown, which clicks menu items and uses shortcutHandled so Ctrl+S and Ctrl+N fire
' once until Me_KeyUp, and through ProcessCmdKey, which handles Tab, Ctrl+F, Ctrl+H and F3. Find
' and replace share the SearchWord, ReplaceWord and SearchOptions fields with the F040_Search
' dialog opened by OpenF040Form. Both TextSearch and TextReplace search through FindNextMatch,
' with one wrap-around to the other end of the text.
Imports System.IO

Namespace BRALATO
Partial Public Class F010_Main
    Inherits System.Windows.Forms.Form

#Region "変数"
    ''' <summary>
    ''' Used as the caption of message boxes here and as the suffix of the window title, e.g.
    ''' "readme - 吉田式 Markdown Viewer" after a file is picked in the tree.
    ''' </summary>
    Public Const APP_TITLE As String = "吉田式 Markdown Viewer"

#End Region

#Region "コントロール"
#End Region

#Region "ボタンイベント・メニューイベント"

    '各ショートカットフォルダオブジェクト追加ボタン
    Private Sub tsbShortcutAdd_Click(sender As Object, e As EventArgs)
        ' The dialog is prefilled from the first source that applies: the tree's selected node
        ' when no Markdown file is open or the open one is the seed text, otherwise the open file,
        ' otherwise the current folder; if nothing matching exists on disk the fields are left as
        ' the dialog sets them.
        Using F031_Edit As F031_Edit = New F031_Edit(Me)
            If currentMdFile = "" OrElse currentMdFile = Common1.getSeedTextPath() Then
                Dim node As TreeNode = TreeView1.SelectedNode
                If node IsNot Nothing Then
                    ' The node's Tag is read as the item's path, and the branches below check
                    ' whether it names a file or a folder.
                    Dim tmpPath As Object = node.Tag
                    If System.IO.File.Exists(tmpPath) Then
                        F031_Edit.itemName = Path.GetFileNameWithoutExtension(tmpPath)
                        F031_Edit.type = "file"
                        F031_Edit.path = tmpPath
                    ElseIf System.IO.Directory.Exists(tmpPath) Then
                        ' The trailing backslash is trimmed so that GetFileName returns the last
                        ' folder name, e.g. "C:\docs\md\" gives "md" rather than an empty name.
                        F031_Edit.itemName = Path.GetFileName(tmpPath.ToString().TrimEnd("\"c))
                        F031_Edit.type = "folder"
                        F031_Edit.path = tmpPath
                    End If

                End If
            ElseIf System.IO.File.Exists(currentMdFile) Then
                F031_Edit.itemName = Path.GetFileNameWithoutExtension(currentMdFile)
                F031_Edit.type = "file"
                F031_Edit.path = currentMdFile
            ElseIf System.IO.Directory.Exists(currentMdDirectory) Then
                ' A folder name keeps its dots, and the folder's trailing backslash is dropped first.
                F031_Edit.itemName = Path.GetFileName(currentMdDirectory.TrimEnd("\"c))
                F031_Edit.type = "folder"
                F031_Edit.path = currentMdDirectory
            End If
            ' AddFlg is set True here and False in the edit handler; apart from that flag and the
            ' prefilled values, both handlers set up the dialog the same way.
            F031_Edit.AddFlg = True
            F031_Edit.ShowInTaskbar = False

            ' Nothing is saved when the dialog is cancelled. On OK the columns are autosized only
            ' if the list has rows, and then the list is written to the shortcut file.
            If F031_Edit.ShowDialog(Me) = DialogResult.OK Then
                Dim lv As ListView = Me.lvwShortcutView
                If lv.Items.Count > 0 Then
                    For i As Integer = 0 To lv.Columns.Count - 1
                        lv.Columns(i).Width = -2 ' ColumnHeaderAutoResizeStyle.HeaderSize 相当
                    Next
                End If
                ' Shortcut ファイルパスの取得
                Me.shortcutWatcher.EnableRaisingEvents = False
                ' Watcher events stay off for the duration of the save and are turned back on
                ' after it, so the write made here raises no watcher events.
                Dim tmpShortcutPath As String
                tmpShortcutPath = Common1.getShortcutPath()
                ShortcutViewManager.Save(Me.lvwShortcutView, tmpShortcutPath)
                Me.shortcutWatcher.EnableRaisingEvents = True
            End If

        End Using
    End Sub

    '各ショートカットフォルダオブジェクト編集ボタン
    Private Sub tsbShortcutEdit_Click(sender As Object, e As EventArgs)
        ' Edit does nothing without a selection. Only the first selected row is used, and its
        ' three subitems supply the name, type and path in that column order.
        If lvwShortcutView.SelectedItems.Count > 0 Then
            Dim selectedItem As System.Windows.Forms.ListViewItem = lvwShortcutView.SelectedItems(0)
            Dim selectedData As New ShortcutItem(selectedItem.SubItems(0).Text, selectedItem.SubItems(1).Text, selectedItem.SubItems(2).Text)
            Using F031_Edit As F031_Edit = New F031_Edit(Me)
                F031_Edit.ShowInTaskbar = False
                F031_Edit.itemName = selectedItem.SubItems(0).Text
                F031_Edit.type = selectedItem.SubItems(1).Text
                F031_Edit.path = selectedItem.SubItems(2).Text
                F031_Edit.AddFlg = False

                ' Follows the same OK path as adding: the columns are autosized when rows exist,
                ' then the list is saved with the watcher's events paused.
                If F031_Edit.ShowDialog(Me) = DialogResult.OK Then
                    Dim lv As ListView = Me.lvwShortcutView
                    If lv.Items.Count > 0 Then
                        For i As Integer = 0 To lv.Columns.Count - 1
                            lv.Columns(i).Width = -2 ' ColumnHeaderAutoResizeStyle.HeaderSize 相当
                        Next
                    End If
                    ' Shortcut ファイルパスの取得
                    Me.shortcutWatcher.EnableRaisingEvents = False
                    Dim tmpShortcutPath As String
                    tmpShortcutPath = Common1.getShortcutPath()
                    ShortcutViewManager.Save(Me.lvwShortcutView, tmpShortcutPath)
                    Me.shortcutWatcher.EnableRaisingEvents = True
                End If
            End Using
            ' This runs whether the dialog was accepted or cancelled.
            TreeViewScroller.ScrollTreeViewLeft(TreeView1)
        End If
    End Sub

    '各ショートカットフォルダオブジェクト削除ボタン
    Private Sub tsbShortcutDelete_Click(sender As Object, e As EventArgs)
        ' The removal and save happen only after the user confirms with OK; Cancel leaves both the
        ' list and the file untouched.
        If AppMessageBox.Show("選択した項目を削除します。", "ショートカットを削除", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) = DialogResult.OK Then
            ShortcutViewManager.RemoveSelectedItem(lvwShortcutView)
            Dim lv As ListView = Me.lvwShortcutView
            ' After a removal the list may be empty, and in that case the column widths are left
            ' as they were.
            If lv.Items.Count > 0 Then
                For i As Integer = 0 To lv.Columns.Count - 1
                    lv.Columns(i).Width = -2 ' ColumnHeaderAutoResizeStyle.HeaderSize 相当
                Next
            End If
            ' Shortcut ファイルパスの取得
            Me.shortcutWatcher.EnableRaisingEvents = False
            Dim tmpShortcutPath As String
            tmpShortcutPath = Common1.getShortcutPath()
            ShortcutViewManager.Save(Me.lvwShortcutView, tmpShortcutPath)
            Me.shortcutWatcher.EnableRaisingEvents = True
        End If
    End Sub

    'ショートカットのイベント
    Private Sub lvwShortcutView_SelectedIndexChanged(sender As Object, e As EventArgs)
        '選択された項目がある場合
        If lvwShortcutView.SelectedItems.Count > 0 Then
            ' Edit, delete and open follow whether any row is selected. The open button's tooltip
            ' depends on the row's type column, and the context menu's open item copies that
            ' tooltip as its text.
            tsbShortcutEdit.Enabled = True
            tsbShortcutDelete.Enabled = True
            tsbShortcutOpen.Enabled = True
            Dim selectedItem As ListViewItem = lvwShortcutView.SelectedItems(0)
            Dim selectedData As New ShortcutItem(selectedItem.SubItems(0).Text, selectedItem.SubItems(1).Text, selectedItem.SubItems(2).Text)
            If selectedItem.SubItems(1).Text = "folder" Then
                tsbShortcutOpen.ToolTipText = "ツリービューに展開"
            Else
                tsbShortcutOpen.ToolTipText = "開く"
            End If
            ShortcutOpenToolStripMenuItem.Text = tsbShortcutOpen.ToolTipText
        Else
            tsbShortcutEdit.Enabled = False
            tsbShortcutDelete.Enabled = False
            tsbShortcutOpen.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Escape closes a visible context menu first, and the shortcut checks below still run
    ''' afterwards. When focus is not in one of the listed text control types, the key press is
    ''' suppressed. That includes having no active control, where the type name is Nothing and is
    ''' not found. Otherwise the key is left to the focused control.
    ''' </summary>
    Private Sub Me_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        ' ContextMenuStrip が表示されていて、かつ Escape キーが押されたら閉じる
        If e.KeyCode = Keys.Escape AndAlso currentContextMenu IsNot Nothing AndAlso currentContextMenu.Visible Then
            currentContextMenu.Close()
            e.Handled = True
        End If

        Dim textControlNames As String() = New String() {
        GetType(System.Windows.Forms.TextBox).FullName,
        GetType(System.Windows.Forms.RichTextBox).FullName,
        GetType(System.Windows.Forms.MaskedTextBox).FullName,
        GetType(System.Windows.Forms.ComboBox).FullName,
        GetType(PasteAwareTextBox).FullName
    }

        ' Ctrl+S and Ctrl+N set shortcutHandled, so auto-repeated KeyDown events while the keys
        ' are held do not run them again until Me_KeyUp clears the flag.
        If Not shortcutHandled Then
            If e.Control AndAlso Not e.Shift AndAlso e.KeyCode = Keys.S Then ' Ctrl+S
                shortcutHandled = True
                SaveToolStripMenuItem.PerformClick()
                If Not textControlNames.Contains(ActiveControl?.GetType()?.FullName, StringComparer.Ordinal) Then
                    e.SuppressKeyPress = True
                    Exit Sub
                End If
            ElseIf e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.S Then ' Ctrl+SHIFT+S
                SaveAsToolStripMenuItem.PerformClick()
                If Not textControlNames.Contains(ActiveControl?.GetType()?.FullName, StringComparer.Ordinal) Then
                    e.SuppressKeyPress = True
                    Exit Sub
                End If
            ElseIf e.Control AndAlso e.KeyCode = Keys.O Then ' Ctrl+O
                OpenToolStripMenuItem.PerformClick()
                If Not textControlNames.Contains(ActiveControl?.GetType()?.FullName, StringComparer.Ordinal) Then
                    e.SuppressKeyPress = True
                    Exit Sub
                End If
            ElseIf e.Control AndAlso e.KeyCode = Keys.N Then ' Ctrl+N
                shortcutHandled = True
                CloseToolStripMenuItem.PerformClick()
                If Not textControlNames.Contains(ActiveControl?.GetType()?.FullName, StringComparer.Ordinal) Then
                    e.SuppressKeyPress = True
                    Exit Sub
                End If
            ElseIf e.Control AndAlso e.KeyCode = Keys.P Then ' Ctrl+P
                ' Print fires only while its menu item is enabled, but the key is still suppressed
                ' outside text controls either way.
                If Me.PrintToolStripMenuItem.Enabled Then
                    PrintToolStripMenuItem.PerformClick()
                End If
                If Not textControlNames.Contains(ActiveControl?.GetType()?.FullName, StringComparer.Ordinal) Then
                    e.SuppressKeyPress = True
                    Exit Sub
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any key release clears the repeat guard, so the next Ctrl+S or Ctrl+N press is handled
    ''' again.
    ''' </summary>
    Private Sub Me_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        shortcutHandled = False
    End Sub

    ''' <summary>
    ''' Runs before the focused control sees the key. Returning True consumes the key, and any key
    ''' not matched here goes to the base class.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean

        Dim textControlNames As String() = New String() {
        GetType(System.Windows.Forms.TextBox).FullName,
        GetType(System.Windows.Forms.RichTextBox).FullName,
        GetType(System.Windows.Forms.MaskedTextBox).FullName,
        GetType(System.Windows.Forms.ComboBox).FullName,
        GetType(PasteAwareTextBox).FullName
    }

        ' Tab in a listed text control inserts four spaces at the caret instead of moving focus.
        ' With "abcdef" and the caret at 3, the text becomes "abc    def" and the caret moves to
        ' 7. Selected text is kept, not replaced. A ComboBox is not a TextBoxBase, so there the
        ' Tab is consumed with nothing inserted. Shift+Tab does not equal Keys.Tab and falls
        ' through.
        If keyData = Keys.Tab AndAlso textControlNames.Contains(ActiveControl?.GetType()?.FullName, StringComparer.Ordinal) Then
            If TypeOf Me.ActiveControl Is TextBoxBase Then
                Dim tb As TextBoxBase = CType(Me.ActiveControl, TextBoxBase)
                Dim curPos As Integer = tb.SelectionStart
                tb.Text = tb.Text.Insert(curPos, "    ")
                tb.SelectionStart = curPos + 4
            End If
            Return True
        ElseIf keyData = (Keys.Control Or Keys.F) Then ' Ctrl+F
            tsbSearch.PerformClick()
            Return True
        ElseIf keyData = (Keys.Control Or Keys.H) Then ' Ctrl+H
            tsbReplace.PerformClick()
            Return True
        ElseIf keyData = Keys.F3 OrElse keyData = (Keys.Shift Or Keys.F3) Then
            If String.IsNullOrEmpty(SearchWord) Then
                tsbSearch.PerformClick()
                Return True
            End If
            'TextSearch関数に移動
            TextSearch()
            txtEditor.Focus()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub ContextMenuStrip1_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' Item-specific entries are hidden when no row is selected, while the add entry stays
        ' visible.
        Dim isSelected As Boolean = lvwShortcutView.SelectedItems.Count > 0
        ShortcutOpenToolStripMenuItem.Visible = isSelected
        ToolStripMenuItem5.Visible = isSelected
        ShortcutEditToolStripMenuItem.Visible = isSelected
        ShortcutDeleteToolStripMenuItem.Visible = isSelected
    End Sub

    ''' <summary>
    ''' The context menu entries click the matching toolbar buttons, so both routes run the same
    ''' handlers.
    ''' </summary>
    Private Sub ShortcutOpenToolStripMenuItem_Click(sender As Object, e As EventArgs)
        tsbShortcutOpen.PerformClick()
    End Sub

    Private Sub ShortcutAddToolStripMenuItem_Click(sender As Object, e As EventArgs)
        tsbShortcutAdd.PerformClick()
    End Sub

    Private Sub ShortcutEditToolStripMenuItem_Click(sender As Object, e As EventArgs)
        tsbShortcutEdit.PerformClick()
    End Sub

    Private Sub ShortcutDeleteToolStripMenuItem_Click(sender As Object, e As EventArgs)
        tsbShortcutDelete.PerformClick()
    End Sub

    ''' <summary>
    ''' For a "file" row, Explorer opens the containing folder with the file selected. For any other
    ''' type, the path is opened as a folder if that folder exists. Paths are quoted so spaces
    ''' survive, and a missing path does nothing.
    ''' </summary>
    Private Sub OpenExplorerToolStripMenuItem_Click(sender As Object, e As EventArgs)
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
    ''' Acts only within userInteractionThreshold of lastUserInteraction, so selections made without
    ''' recent user input load nothing. A Tag that is not a string gives Nothing, which neither
    ''' Exists check accepts.
    ''' </summary>
    Private Sub TreeView1_AfterSelect(sender As Object, e As System.Windows.Forms.TreeViewEventArgs)
        Dim nodePath As String = TryCast(e.Node.Tag, String)
        If DateTime.Now - lastUserInteraction < userInteractionThreshold Then
            If System.IO.File.Exists(nodePath) Then
                currentMdFile = nodePath
                ' The folder always ends in a backslash: "C:\md\a.md" gives "C:\md" from
                ' GetDirectoryName, then "C:\md\". A root such as "C:\" already ends in one and is
                ' left as is.
                currentMdDirectory = System.IO.Path.GetDirectoryName(nodePath)
                If Strings.Right(currentMdDirectory, 1) <> "\" Then
                    currentMdDirectory = currentMdDirectory & "\"
                End If
                ' A file selection opens the file, records it in history and shows its name in the
                ' title bar.
                readMdFile(currentMdFile)
                addHistory(currentMdFile)
                Me.Text = Path.GetFileNameWithoutExtension(currentMdFile) & " - " & APP_TITLE

            ElseIf System.IO.Directory.Exists(nodePath) Then
                currentMdDirectory = nodePath
                If Strings.Right(currentMdDirectory, 1) <> "\" Then
                    currentMdDirectory = currentMdDirectory & "\"
                End If
                ' A folder selection changes only the current folder and its "MD"/"Directory" ini
                ' entry; the open file stays as it is.
                Dim iniPath As String = IniFileUtil.GetIniPath()
                IniFileUtil.SetIniData(iniPath, "MD", "Directory", currentMdDirectory) ' 現在のフォルダをiniファイルに記録
            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads the tree for iPath and returns the loader's Boolean result. Move-up is enabled only
    ''' when loading succeeded and the first root node's Tag is not a drive root. The watcher setup
    ''' and the left scroll run even when loading failed.
    ''' </summary>
    Private Function LoadTreeViewEx(iPath As String)
        Dim moveup As Boolean = False
        Dim result As Boolean = TreeViewExpander.LoadTreeView(TreeView1, iPath)
        'Treeviewの先頭がドライブのルートフォルダ以外であればフォルダを上に移動可能にする。
        If result AndAlso TreeView1.Nodes.Count > 0 AndAlso Not FileSystemUtils.IsDriveRoot(TreeView1.Nodes(0).Tag) Then
            moveup = True
        End If
        Me.tsbMoveUp.Enabled = moveup
        TreeViewExpander.InitTreeViewWithWatcher(TreeView1, iPath)
        TreeViewScroller.ScrollTreeViewLeft(TreeView1)
        Return result
    End Function

#End Region

#Region "メニューイベント追加"
    Private Sub ContextMenuStrip2_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)

        ' Select-all is disabled once everything is selected. This includes an empty editor, where
        ' both lengths are 0.
        Me.SelectAllToolStripMenuItem.Enabled = txtEditor.SelectedText.Length <> txtEditor.Text.Length ' 全テキスト選択状態で無効化

        ' PasteAwareTextBox の CanPaste プロパティをそのまま使う
        Me.PasteToolStripMenuItem.Enabled = txtEditor.CanPaste

        ' その他の項目は従来のロジック
        If txtEditor.SelectedText.Length > 0 Then
            Me.CopyToolStripMenuItem.Enabled = True
            Me.CutToolStripMenuItem.Enabled = True
            Me.DeleteToolStripMenuItem.Enabled = True
        Else
            Me.CopyToolStripMenuItem.Enabled = False
            Me.CutToolStripMenuItem.Enabled = False
            Me.DeleteToolStripMenuItem.Enabled = False
        End If

        Me.UndoToolStripMenuItem.Enabled = Me.tsbUndo.Enabled
        Me.RedoToolStripMenuItem.Enabled = Me.tsbRedo.Enabled
    End Sub

    ' ===== コピー =====
    Private Sub CopyToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Does nothing when no text is selected.
        If txtEditor.SelectionLength > 0 Then
            Clipboard.SetText(txtEditor.SelectedText)
        End If
    End Sub

    ' ===== カット =====
    Private Sub CutToolStripMenuItem_Click(sender As Object, e As EventArgs)
        txtEditor.CutSelection()
    End Sub

    ' ===== 貼り付け =====
    Private Sub PasteToolStripMenuItem_Click(sender As Object, e As EventArgs)
        txtEditor.PerformPaste(False)
    End Sub

    ' ===== 削除 =====
    Private Sub DeleteToolStripMenuItem_Click(sender As Object, e As EventArgs)
        txtEditor.DeleteSelection()
    End Sub

    ' ===== 元に戻す (Undo) =====
    Private Sub UndoToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' After each custom undo or redo the toolbar buttons are refreshed, and the context menu
        ' copies their state when it next opens.
        txtEditor.UndoCustom()
        UpdateUndoRedoButtons()
    End Sub

    ' ===== やり直し (Redo) =====
    Private Sub RedoToolStripMenuItem_Click(sender As Object, e As EventArgs)
        txtEditor.RedoCustom()
        UpdateUndoRedoButtons()
    End Sub

    ' ===== すべてを選択 =====
    Private Sub SelectAllToolStripMenuItem_Click(sender As Object, e As EventArgs)
        txtEditor.SelectAll()
        txtEditor.Focus()
    End Sub

    ' ===== Undo/Redo ボタンの有効・無効状態を更新 =====
    Private Sub UpdateUndoRedoButtons()
        tsbUndo.Enabled = txtEditor.CanUndoCustom
        tsbRedo.Enabled = txtEditor.CanRedoCustom
    End Sub

    ' ===== ツールバーUndoボタン =====
    Private Sub tsbUndo_Click(sender As Object, e As EventArgs)
        txtEditor.UndoCustom()
        UpdateUndoRedoButtons()
    End Sub

    ' ===== ツールバーRedoボタン =====
    Private Sub tsbRedo_Click(sender As Object, e As EventArgs)
        txtEditor.RedoCustom()
        UpdateUndoRedoButtons()
    End Sub

    ''' <summary>
    ''' Passes the tab to show first: 0 from the search button, 1 from the replace button.
    ''' </summary>
    Private Sub tsbSearch_Click(sender As Object, e As EventArgs)
        OpenF040Form(0)
    End Sub

    Private Sub tsbReplace_Click(sender As Object, e As EventArgs)
        OpenF040Form(1)
    End Sub

    ''' <summary>
    ''' Only one search dialog is kept: an open F040_Search is closed, and the new one takes its
    ''' location. The loop exits right after Close because closing changes Application.OpenForms
    ''' during the enumeration. With none open, p stays Point.Empty and the new dialog is centred on
    ''' this form.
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
                ' The selection, stripped of leading and trailing CR and LF, prefills the search
                ' box, e.g. "foo" followed by a line break gives "foo". With no selection, or a
                ' selection made only of line breaks, the last SearchWord is used.
                selectedWord = txtEditor.SelectedText.TrimStart(Chr(13), Chr(10)).TrimEnd(Chr(13), Chr(10))
            End If
            If selectedWord = "" Then
                selectedWord = SearchWord
            End If

            ' 検索欄にセット
            .txtSearch1.Text = selectedWord
            .txtSearch2.Text = ReplaceWord
            Dim tmpIniPath As String = IniFileUtil.GetIniPath()
            ' SearchOptions is reloaded from the "Search"/"Options1" ini entry, defaulting to 0,
            ' as a bit set. Bit 1 makes searches case-sensitive and bit 2 makes the word a regular
            ' expression, both read by FindNextMatch. 1073741824, which is bit 30, drives
            ' chkOption30.
            SearchOptions = IniFileUtil.getIniData(tmpIniPath, "Search", "Options1", "0")
            .chkOption1.Checked = ((SearchOptions And 1) <> 0)      ' ビット1（0x00000001）が立っているときTrue
            .chkOption2.Checked = ((SearchOptions And 2) <> 0)      ' ビット2（0x00000002）が立っているときTrue
            'textEditorの選択範囲に改行が複数含まれている場合、Option3をチェックする
            If txtEditor.SelectedText.Length > 0 Then
                If Common1.CountNewLinesInSelection(txtEditor) > 2 Then
                    .chkOption3.Checked = True
                Else
                    .chkOption3.Checked = False
                End If
            Else
                .chkOption3.Checked = False
                .chkOption3.Enabled = False
            End If
            .chkOption30.Checked = ((SearchOptions And 1073741824) <> 0)

            searchForm.chkOption3.Enabled = (txtEditor.SelectionLength > 0)
            ' The dialog is modeless. When it closes, the handler re-enables the search and
            ' replace buttons, move-up, the tree, the menu bar and the shortcut list.
            .Show()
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

    ''' <summary>
    ''' Returns True with foundPos and matchedText set, or False with foundPos -1. Holding Shift
    ''' searches backwards before selStart; otherwise it searches forwards from the selection end to
    ''' the end of the text. With 20 characters and a selection at 5 of length 3, forward covers 8
    ''' to 19 and backward covers 0 to 4.
    ''' </summary>
    Private Function FindNextMatch(text As String, keyword As String, selStart As Integer, selLength As Integer,
                               ByRef matchedText As String, ByRef foundPos As Integer) As Boolean
        foundPos = -1
        matchedText = keyword

        Dim searchStartPos As Integer, searchLength As Integer
        ' The direction comes from the live keyboard state, so it depends on Shift being held
        ' while this runs.
        If Control.ModifierKeys.HasFlag(Keys.Shift) Then
            searchStartPos = 0
            searchLength = selStart
        Else
            searchStartPos = selStart + selLength
            searchLength = text.Length - searchStartPos
        End If
        If (SearchOptions And 2) <> 0 Then ' 正規表現
            Dim pattern As String = keyword
            Dim re_options As System.Text.RegularExpressions.RegexOptions = System.Text.RegularExpressions.RegexOptions.None
            If (SearchOptions And 1) = 0 Then ' 大文字小文字を区別しない場合
                re_options = re_options Or System.Text.RegularExpressions.RegexOptions.IgnoreCase
            End If
            Try
                Dim re As New System.Text.RegularExpressions.Regex(pattern, re_options)
                ' Backward regex search collects every match before the selection and takes the
                ' last one. Its Index is relative to the substring, so searchStartPos is added
                ' back. Forward search uses Match with a start and length, and that Index already
                ' counts from the start of the full text.
                If Control.ModifierKeys.HasFlag(Keys.Shift) Then
                    Dim ms = re.Matches(text.Substring(searchStartPos, searchLength))
                    If ms.Count > 0 Then
                        Dim m = ms(ms.Count - 1)
                        foundPos = searchStartPos + m.Index
                        matchedText = m.Value
                    End If
                Else
                    Dim m = re.Match(text, searchStartPos, searchLength)
                    If m.Success Then
                        foundPos = m.Index
                        matchedText = m.Value
                    End If
                End If
            Catch ex As ArgumentException
                ' An invalid pattern shows the parser's message and counts as no match.
                AppMessageBox.Show("正規表現が不正です。" & Chr(10) & ex.Message, APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False ' 見つからなかった時点で終了
            End Try
        Else
            ' Plain search compares with the current culture and ignores case unless bit 1 is set.
            ' matchedText stays the keyword, so the selection length equals the keyword's length.
            Dim comparison As StringComparison = StringComparison.CurrentCulture
            If (SearchOptions And 1) = 0 Then
                comparison = StringComparison.CurrentCultureIgnoreCase
            End If
            If Control.ModifierKeys.HasFlag(Keys.Shift) Then
                ' LastIndexOf from selStart-1 over selStart characters covers 0 to selStart-1, so
                ' a match must lie wholly before the selection start. At selStart 0 nothing is
                ' searched.
                If selStart > 0 Then
                    foundPos = text.LastIndexOf(keyword, selStart - 1, selStart, comparison)
                End If
            Else
                foundPos = text.IndexOf(keyword, searchStartPos, searchLength, comparison)
            End If
        End If
        Return foundPos >= 0
    End Function

    ''' <summary>
    ''' Selects the next match of SearchWord in the editor and wraps once to the other end when the
    ''' first pass fails. In "abcab" with the first "ab" selected at 0, the forward pass from 2
    ''' finds 3. Searching again from 5 finds nothing, so the search restarts at 0 and selects 0. An
    ''' empty word returns without activating the dialog.
    ''' </summary>
    Public Sub TextSearch()
        Dim searchWord As String = Me.SearchWord
        Dim tb As PasteAwareTextBox = txtEditor
        Dim txt = tb.Text
        Dim selStart = tb.SelectionStart
        Dim selLength = tb.SelectionLength
        Dim foundPos As Integer = -1
        Dim matchedText As String = searchWord
        Dim cirullarFlg As Boolean = False
        If String.IsNullOrEmpty(searchWord) Then Exit Sub

        While True
            If FindNextMatch(txt, searchWord, selStart, selLength, matchedText, foundPos) Then
                tb.SelectionStart = foundPos
                tb.SelectionLength = matchedText.Length
                tb.ScrollToCaret()
                tb.Focus()
                Exit While
            End If

            ' 巡回検索処理
            If Not cirullarFlg Then
                cirullarFlg = True
                ' Going forward the wrap restarts at 0. Going backward it restarts at the text
                ' length, so the whole text lies before the start. A second failure shows the
                ' not-found message.
                selStart = If(Control.ModifierKeys.HasFlag(Keys.Shift), txt.Length, 0)
                selLength = 0
                Continue While
            End If

            AppMessageBox.Show("見つかりませんでした。", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.None)
            Exit While
        End While
        ActivateF040Form()
    End Sub

    ''' <summary>
    ''' Replaces one match of SearchWord with ReplaceWord, using the same search and single wrap as
    ''' TextSearch. Searching forward starts at the selection end, so a selected match is not the
    ''' first candidate; the next one after it is.
    ''' </summary>
    Public Sub TextReplace()
        Dim searchWord As String = Me.SearchWord
        Dim replaceWord As String = Me.ReplaceWord
        Dim tb As PasteAwareTextBox = txtEditor
        Dim txt = tb.Text
        Dim selStart = tb.SelectionStart
        Dim selLength = tb.SelectionLength
        Dim foundPos As Integer = -1
        Dim matchedText As String = searchWord
        Dim cirullarFlg As Boolean = False
        If String.IsNullOrEmpty(searchWord) Then Exit Sub

        While True
            If FindNextMatch(txt, searchWord, selStart, selLength, matchedText, foundPos) Then
                ' PasteAwareTextBoxならUndoスタックをpush
                If TypeOf tb Is PasteAwareTextBox Then
                    ' The undo state is pushed before the edit, so an undo returns to the text as
                    ' it was before this replacement.
                    txtEditor.PushUndo()
                End If

                ' 置換
                tb.Select(foundPos, matchedText.Length)
                ' ReplaceWord is inserted as is, even in regex mode, so group references in it are
                ' not expanded. The caret then sits after the inserted text with nothing selected:
                ' a match at 10 replaced by "xyz" leaves the caret at 13, and the next call
                ' continues from there.
                tb.SelectedText = replaceWord
                tb.SelectionStart = foundPos + replaceWord.Length
                tb.SelectionLength = 0
                tb.ScrollToCaret()
                tb.Focus()

                If TypeOf tb Is PasteAwareTextBox Then
                    UpdateUndoRedoButtons()
                End If

                Exit While
            End If

            ' 巡回検索処理
            If Not cirullarFlg Then
                cirullarFlg = True
                selStart = If(Control.ModifierKeys.HasFlag(Keys.Shift), txt.Length, 0)
                selLength = 0
                Continue While
            End If

            ' Shown only after both the first pass and the wrapped pass have failed.
            AppMessageBox.Show("置換対象が見つかりませんでした。", APP_TITLE, MessageBoxButtons.OK, MessageBoxIcon.None)
            Exit While
        End While
        ActivateF040Form()
    End Sub

#End Region

End Class
End Namespace
