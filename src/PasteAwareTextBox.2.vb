' A multiline TextBox that keeps its own snapshot-based undo/redo history, turns tab-separated
' clipboard text into a Markdown table on paste, and draws a one-pixel bar under the line holding
' the selection start. Paste, cut, delete, yen insertion and typing push a snapshot of text and
' selection onto undoStack and clear redoStack before the text changes. Keystrokes less than 500
' ms apart push nothing new, so a burst of typing becomes one undo step. UndoCustom and RedoCustom
' move snapshots between the two stacks while isPerformingUndoRedo stops OnTextChanged and
' OnKeyDown from recording. The bar is recomputed later through BeginInvoke whenever selection,
' text, layout, focus or scroll changes.
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Namespace BRALATO
Public Class PasteAwareTextBox
    Inherits TextBox
    ''' <summary>
    ''' Snapshot of the whole text plus selection; HistoryEquals compares all three values, so the
    ''' same text with a moved caret counts as a different state.
    ''' </summary>
    Private Class HistoryItem
        Public Property Text As String
        Public Property SelectionStart As Integer
        Public Property SelectionLength As Integer
    End Class

    ''' <summary>
    ''' Time of the last text-input key. Setting it to MinValue makes the next keystroke start a new
    ''' undo group, because now minus MinValue always exceeds the interval.
    ''' </summary>
    Private lastEditTime As DateTime = DateTime.MinValue
    ''' <summary>
    ''' The gap is measured from the previous keystroke, not from the start of the group. For keys
    ''' at 0, 200 and 900 ms, the key at 900 pushes a new snapshot because 900 − 200 = 700 &gt; 500.
    ''' </summary>
    Private Const UndoGroupIntervalMs As Integer = 500
    ''' <summary>
    ''' Passed to ConvertToMarkdownTable as hasHeader; when set, a dash separator row follows the
    ''' first row.
    ''' </summary>
    Private _TreatFirstRowAsHeader As Boolean = True
    <DefaultValue(True)>
    Public Property TreatFirstRowAsHeader As Boolean
        Get
            Return _TreatFirstRowAsHeader
        End Get
        Set(value As Boolean)
            _TreatFirstRowAsHeader = value
        End Set
    End Property
    ''' <summary>
    ''' When set, and the paste is not a raw paste, HandlePaste rewrites \[...\] blocks to $$...$$.
    ''' </summary>
    Private _ConvertMathDelimiter As Boolean = False
    <DefaultValue(False)>
    Public Property ConvertMathDelimiter As Boolean
        Get
            Return _ConvertMathDelimiter
        End Get
        Set(value As Boolean)
            _ConvertMathDelimiter = value
        End Set
    End Property

    ' Undo/Redo
    Public ReadOnly Property IsDirty As Boolean
        Get
            Return _isDirty
        End Get
    End Property
    ''' <summary>
    ''' Set by every text change, paste and undo/redo step; only AcceptChanges and Clear reset it.
    ''' </summary>
    Private _isDirty As Boolean = False
    Private undoStack As New Stack(Of HistoryItem)()
    Private redoStack As New Stack(Of HistoryItem)()
    ''' <summary>
    ''' Enforced only inside PushUndo, which drops the oldest snapshot once undoStack exceeds this
    ''' count.
    ''' </summary>
    Private Const MaxHistory As Integer = 50
    ''' <summary>
    ''' True while UndoCustom or RedoCustom assigns Text, so OnTextChanged neither marks dirty nor
    ''' checks the selection, and OnKeyDown records nothing.
    ''' </summary>
    Private isPerformingUndoRedo As Boolean = False
    Public Event SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event UndoRedoStateChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Sub New()
        MyBase.New()
        Multiline = True
        MaxLength = 0
        ScrollBars = Windows.Forms.ScrollBars.Vertical
        WordWrap = True
        ' ダブルバッファリング有効化
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        Me.UpdateStyles()
        ' Seeds the comparison values so the first CheckSelectionChanged fires only on a real
        ' change.
        lastSelectionStart = SelectionStart
        lastSelectionLength = SelectionLength
    End Sub

    Public ReadOnly Property CanUndoCustom As Boolean
        Get
            Return undoStack.Count > 0
        End Get
    End Property
    Public ReadOnly Property CanRedoCustom As Boolean
        Get
            Return redoStack.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' Makes the current text the saved baseline; emptying both stacks means undo cannot go back
    ''' past this point.
    ''' </summary>
    Public Sub AcceptChanges()
        _isDirty = False
        undoStack.Clear()
        redoStack.Clear()
    End Sub

    ' テキストボックスにクリップボードの内容を貼り付ける
    Public Sub PerformPaste(Optional skipMarkdown As Boolean = False)
        HandlePaste(skipMarkdown)
    End Sub
    '貼り付け可能かどうかを返す
    Public ReadOnly Property CanPaste As Boolean
        Get
            Return Clipboard.ContainsText()
        End Get
    End Property

    ''' <summary>
    ''' Ctrl shortcuts are handled before the base class sees the key. Every other key may first
    ''' push an undo snapshot, so the snapshot holds the text as it was before that keystroke.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        'Ctrl+Zキーの処理
        If e.Control Then
            Select Case e.KeyCode
                Case Keys.Z
                    If e.Shift Then
                        RedoCustom()
                    Else
                        UndoCustom()
                    End If
                    e.Handled = True
                    e.SuppressKeyPress = True
                    ' Typing after an undo or redo starts a fresh group instead of joining the
                    ' burst that came before.
                    lastEditTime = DateTime.MinValue
                    Exit Sub
                Case Keys.Y
                    RedoCustom()
                    e.Handled = True
                    e.SuppressKeyPress = True
                    lastEditTime = DateTime.MinValue
                    Exit Sub
                ' These Ctrl combinations are swallowed, so the base TextBox never acts on them.
                Case Keys.B, Keys.I, Keys.U, Keys.D, Keys.R, Keys.E, Keys.J, Keys.L
                    ' これらのキーは無効にする
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Exit Sub
                ' Ctrl+Oem5 goes through InsertYenSymbol, which records its own undo step.
                Case Keys.Oem5 ' \\ (バックスラッシュ)
                    If e.Control Then
                        ' Ctrl+\\で円記号を入力
                        InsertYenSymbol()
                        e.Handled = True
                        e.SuppressKeyPress = True
                        lastEditTime = DateTime.MinValue
                        Exit Sub
                    End If
            End Select
        End If

        ' Undo履歴記録
        ' 文字入力・削除・Enter・BackSpace・Deleteキー・スペース・通常文字キーなど
        ' Ctrl+文字はショートカット（Ctrl+X を除く）。Ctrl なしの記号・テンキー・IME (ProcessKey) も文字入力
        Dim isTextInputKey As Boolean =
                (e.KeyCode = Keys.Delete OrElse
                 e.KeyCode = Keys.Back OrElse
                 e.KeyCode = Keys.Space OrElse
                 e.KeyCode = Keys.Enter OrElse
                 (e.KeyCode >= Keys.A AndAlso e.KeyCode <= Keys.Z AndAlso (Not e.Control OrElse e.KeyCode = Keys.X)) OrElse
                 (e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.D9) OrElse
                 (Not e.Control AndAlso e.KeyCode >= Keys.NumPad0 AndAlso e.KeyCode <= Keys.Divide) OrElse
                 (Not e.Control AndAlso e.KeyCode >= Keys.OemSemicolon AndAlso e.KeyCode <= Keys.ProcessKey)
                )

        ' Ctrl+letter counts as a shortcut, except Ctrl+X, which changes the text. Digit keys
        ' count even with Ctrl. The numpad and OEM ranges, which end at ProcessKey (IME input),
        ' count only without Ctrl.
        If Not isPerformingUndoRedo Then
            If isTextInputKey Then
                Dim now As DateTime = DateTime.Now
                ' 入力開始または一定時間経過ならグループのはじめとしてPushUndo
                If (now - lastEditTime).TotalMilliseconds > UndoGroupIntervalMs OrElse
                   e.KeyCode = Keys.Enter OrElse
                   e.KeyCode = Keys.Delete OrElse
                   e.KeyCode = Keys.Back Then
                    ' Enter, Delete and Backspace always push, so each of them is its own undo
                    ' step. Any new edit clears redoStack, because the old redo branch no longer
                    ' follows from the current text.
                    PushUndo()
                    redoStack.Clear()
                End If
                ' Updated on every input key, even when nothing was pushed, so continuous typing
                ' with gaps under 500 ms stays one group however long it lasts.
                lastEditTime = now
            End If
        End If

        MyBase.OnKeyDown(e)
        'ctrl+shift+Vで記号なし貼り付け
        If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.V Then
            ' Ctrl+Shift+V pastes the raw clipboard text, without table conversion or math
            ' rewriting.
            lastEditTime = DateTime.MinValue
            HandlePaste(True)
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Replaces the selection, or inserts at the caret, as a separate undo step.
    ''' </summary>
    Private Sub InsertYenSymbol()
        ' Ctrl+\\で円記号を入力
        PushUndo()
        redoStack.Clear()
        SelectedText = "¥"
        _isDirty = True
        CheckSelectionChanged()
    End Sub

    ''' <summary>
    ''' Assigning SelectedText in the paste, cut and delete paths also lands here. Outside
    ''' undo/redo, any change marks the control dirty and raises SelectionChanged if the caret
    ''' moved.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(e As System.EventArgs)
        MyBase.OnTextChanged(e)
        If Not isPerformingUndoRedo Then
            _isDirty = True
            CheckSelectionChanged()
        End If
    End Sub

    ' 右クリックメニュー（コンテキストメニュー）を表示
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AlternateContextMenu As ContextMenuStrip

    ''' <summary>
    ''' The custom menu appears at the click point after its items are refreshed; WndProc suppresses
    ''' the native menu.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
        CheckSelectionChanged()
        If e.Button = Windows.Forms.MouseButtons.Right AndAlso AlternateContextMenu IsNot Nothing Then
            Dim pt As Point = e.Location
            UpdateContextMenuItems(AlternateContextMenu)
            AlternateContextMenu.Show(Me, pt)
        End If
    End Sub
    ''' <summary>
    ''' Matches items by Name without regard to case and sets only their Enabled state; items with
    ''' any other name are left as they are.
    ''' </summary>
    Private Sub UpdateContextMenuItems(menu As ContextMenuStrip)
        For Each item As ToolStripItem In menu.Items
            Dim name As String = item.Name.ToLower()
            If name = "cut" Then
                item.Enabled = (SelectionLength > 0)
            ElseIf name = "copy" Then
                item.Enabled = (SelectionLength > 0)
            ElseIf name = "paste" Then
                item.Enabled = Me.CanPaste
            ElseIf name = "undo" Then
                item.Enabled = Me.CanUndoCustom
            ElseIf name = "redo" Then
                item.Enabled = Me.CanRedoCustom
            End If
        Next
    End Sub

    ' SelectionChanged判定
    Private lastSelectionStart As Integer
    Private lastSelectionLength As Integer
    ''' <summary>
    ''' Compares the selection with the last recorded values and raises SelectionChanged only when
    ''' start or length differs. It is called after edits, mouse-up and undo/redo.
    ''' </summary>
    Private Sub CheckSelectionChanged()
        If Me.SelectionStart <> lastSelectionStart OrElse Me.SelectionLength <> lastSelectionLength Then
            lastSelectionStart = Me.SelectionStart
            lastSelectionLength = Me.SelectionLength
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ' 貼り付け・カット・削除・Undo/Redo時のスクロール保持
    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function GetScrollPos(ByVal hWnd As IntPtr, ByVal nBar As Integer) As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function SetScrollPos(ByVal hWnd As IntPtr, ByVal nBar As Integer, ByVal nPos As Integer, ByVal bRedraw As Boolean) As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function
    ''' <summary>
    ''' Win32 values: the vertical scroll bar, the vertical scroll message, the thumb-position
    ''' request and the edit-control undo limit message.
    ''' </summary>
    Private Const SB_VERT As Integer = 1
    Private Const WM_VSCROLL As Integer = &H115
    Private Const SB_THUMBPOSITION As Integer = 4
    Private Const EM_SETUNDOLIMIT As Integer = &H435

    ''' <summary>
    ''' WM_PASTE never reaches the base class, so every paste path that sends it goes through
    ''' HandlePaste. Scroll and wheel messages move a line's pixel position without changing the
    ''' selection, so the underline is refreshed after them.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case &H302 ' WM_PASTE
                ' Holding Shift when the message arrives selects a raw paste.
                Dim skipMarkdown As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
                HandlePaste(skipMarkdown)
            Case &H115, &H114, &H20A ' WM_VSCROLL, WM_HSCROLL, WM_MOUSEWHEEL
                MyBase.WndProc(m)
                ' スクロール後に下線位置を更新
                UpdateSelectionUnderline(Me, EventArgs.Empty)
            Case &H7B ' WM_CONTEXTMENU（右クリックメニュー）
                ' デフォルトのコンテキストメニューは表示しない
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    ' 貼り付け処理の共通ロジック
    Private Sub HandlePaste(Optional skipMarkdown As Boolean = False)
        ' Does nothing when the clipboard holds no text, so no undo snapshot is taken.
        If Clipboard.ContainsText() Then
            ' パスト前の入力はUndoグループにしない
            lastEditTime = DateTime.MinValue

            Dim pasteText = Clipboard.GetText()
            ' Checked again here so that PerformPaste, which does not read the keyboard, also
            ' honours a held Shift.
            If Control.ModifierKeys.HasFlag(Keys.Shift) Then
                ' Shift+Ctrl+V の場合はシフトなしで貼り付け
                skipMarkdown = True
            End If
            Dim output As String
            ' Conversion happens only when a tab is present. For example, "a<TAB>b" on one line
            ' and "c<TAB>d" on the next become a two-row Markdown table.
            If Not skipMarkdown AndAlso pasteText.Contains(vbTab) Then
                output = ConvertToMarkdownTable(pasteText, TreatFirstRowAsHeader)
            Else
                output = pasteText
            End If
            ' The table builder joins lines with LF and clipboard text may mix CR and LF, so
            ' everything is brought to Environment.NewLine before insertion.
            output = NormalizeNewLine(output)

            If Not skipMarkdown AndAlso ConvertMathDelimiter Then
                ' The lazy match with Singleline pairs each \[ with the nearest \], even across
                ' lines. In the replacement, "$$" is a literal dollar, so "$$$$$1$$$$" gives "$$"
                ' + group 1 + "$$". For example, \[x^2\] becomes $$x^2$$.
                output = Regex.Replace(output, "\\\[(.*?)\\\]", "$$$$$1$$$$", RegexOptions.Singleline)
            End If
            ' The snapshot is taken before SelectedText replaces the selection, so the whole paste
            ' undoes in one step.
            PushUndo()
            redoStack.Clear()
            SelectedText = output
            _isDirty = True
            CheckSelectionChanged()

        End If
    End Sub

    ''' <summary>
    ''' Two Nothing values count as equal; if only one is Nothing, the result is unequal.
    ''' </summary>
    Private Function HistoryEquals(a As HistoryItem, b As HistoryItem) As Boolean
        If a Is Nothing AndAlso b Is Nothing Then Return True
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return a.Text = b.Text AndAlso a.SelectionStart = b.SelectionStart AndAlso a.SelectionLength = b.SelectionLength
    End Function

    ''' <summary>
    ''' Public, so callers can record a checkpoint before changing the text from code. A snapshot
    ''' identical to the top of the stack is not pushed again.
    ''' </summary>
    Public Sub PushUndo()
        Dim current As New HistoryItem With {
            .Text = Me.Text,
            .SelectionStart = Me.SelectionStart,
            .SelectionLength = Me.SelectionLength
        }
        ' 直前の履歴と同じ内容なら追加しない
        If undoStack.Count > 0 Then
            Dim last As HistoryItem = undoStack.Peek()
            If HistoryEquals(last, current) Then Return
        End If
        undoStack.Push(current)

        While undoStack.Count > MaxHistory
            ' A Stack enumerates from the top, so Reverse yields the oldest snapshot first and
            ' Skip(1) drops it. Rebuilding pushes the rest in that order, leaving the newest on
            ' top. For example, 51 entries become 50 with the oldest gone.
            undoStack = New Stack(Of HistoryItem)(undoStack.Reverse().Skip(1))
        End While
    End Sub
    ''' <summary>
    ''' Saves the current state for redo, then pops until it finds a snapshot that differs from the
    ''' current state. Entries equal to the current state, such as one pushed by a keystroke that
    ''' changed nothing, are thrown away on the way. If none differs, undoStack ends up empty and
    ''' nothing is shown.
    ''' </summary>
    Public Sub UndoCustom()
        If undoStack.Count = 0 Then Return
        ' 現在の状態をredoStack用に保存
        Dim current As New HistoryItem With {
            .Text = Me.Text,
            .SelectionStart = Me.SelectionStart,
            .SelectionLength = Me.SelectionLength
        }
        isPerformingUndoRedo = True
        If redoStack.Count = 0 OrElse Not HistoryEquals(redoStack.Peek(), current) Then
            redoStack.Push(current)
        End If
        ' 直前と異なる履歴が出るまでpop
        Dim prev As HistoryItem = Nothing
        While undoStack.Count > 0
            Dim item = undoStack.Pop()
            If Not HistoryEquals(item, current) Then
                prev = item
                Exit While
            End If
        End While
        If prev Is Nothing Then
            isPerformingUndoRedo = False
            Return
        End If

        ' スクロール位置保持
        Dim scrollV As Integer = GetScrollPos(Me.Handle, SB_VERT)
        ' Assigning Text moves the scroll position, so the vertical position read just before is
        ' restored afterwards.
        Me.Text = prev.Text
        ' Clamps the restored selection to the new text. For a text of length 10 with a saved
        ' start of 12 and length 3, the selection becomes start 10, length min(3, 0) = 0.
        Me.SelectionStart = Math.Min(prev.SelectionStart, Me.TextLength)
        Me.SelectionLength = Math.Min(prev.SelectionLength, Math.Max(0, Me.TextLength - Me.SelectionStart))
        Try
            SetScrollPos(Me.Handle, SB_VERT, scrollV, True)
            ' SetScrollPos moves only the thumb. The WM_VSCROLL message, with SB_THUMBPOSITION in
            ' the low word and the position in the high word, makes the control scroll its
            ' contents. ScrollToCaret then runs and may still move the view to bring the caret
            ' into sight.
            SendMessage(Me.Handle, WM_VSCROLL, (SB_THUMBPOSITION Or (scrollV << 16)), IntPtr.Zero)
        Catch
        End Try
        Me.ScrollToCaret()
        isPerformingUndoRedo = False

        ' Set here because OnTextChanged skipped the dirty flag while isPerformingUndoRedo was
        ' true.
        _isDirty = True
        CheckSelectionChanged()
        RaiseEvent UndoRedoStateChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Mirror image of UndoCustom: the current state goes onto undoStack, and redo entries equal to
    ''' it are discarded until a differing snapshot is found.
    ''' </summary>
    Public Sub RedoCustom()
        If redoStack.Count = 0 Then Return
        ' 現在の状態をundoStack用に保存
        Dim current As New HistoryItem With {
            .Text = Me.Text,
            .SelectionStart = Me.SelectionStart,
            .SelectionLength = Me.SelectionLength
        }
        isPerformingUndoRedo = True
        If undoStack.Count = 0 OrElse Not HistoryEquals(undoStack.Peek(), current) Then
            undoStack.Push(current)
        End If

        ' 直前と異なる履歴が出るまでpop
        Dim nextRedo As HistoryItem = Nothing
        While redoStack.Count > 0
            Dim item = redoStack.Pop()
            If Not HistoryEquals(item, current) Then
                nextRedo = item
                Exit While
            End If
        End While
        If nextRedo Is Nothing Then
            isPerformingUndoRedo = False
            Return
        End If

        ' スクロール位置保持
        Dim scrollV As Integer = GetScrollPos(Me.Handle, SB_VERT)
        Me.Text = nextRedo.Text
        Me.SelectionStart = Math.Min(nextRedo.SelectionStart, Me.TextLength)
        Me.SelectionLength = Math.Min(nextRedo.SelectionLength, Math.Max(0, Me.TextLength - Me.SelectionStart))
        Try
            SetScrollPos(Me.Handle, SB_VERT, scrollV, True)
            SendMessage(Me.Handle, WM_VSCROLL, (SB_THUMBPOSITION Or (scrollV << 16)), IntPtr.Zero)
        Catch
        End Try
        Me.ScrollToCaret()
        isPerformingUndoRedo = False

        _isDirty = True
        CheckSelectionChanged()
        RaiseEvent UndoRedoStateChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The order matters. CRLF becomes LF first, then lone CR becomes LF, then every LF becomes
    ''' NewLine. Converting CR first would turn each CRLF into two LFs and add a blank line.
    ''' </summary>
    Private Function NormalizeNewLine(input As String) As String
        Return input.Replace(Environment.NewLine, Convert.ToChar(10)).Replace(Convert.ToChar(13), Convert.ToChar(10)).Replace(Convert.ToChar(10), Environment.NewLine)
    End Function

    ''' <summary>
    ''' Blank lines are dropped by RemoveEmptyEntries and every cell is trimmed. The column count
    ''' comes from the widest row, and shorter rows are padded with empty cells.
    ''' </summary>
    Private Function ConvertToMarkdownTable(tabText As String, Optional hasHeader As Boolean = True, Optional alignColumns As Boolean = True) As String
        ' タブ区切りテキストを分割
        Dim lines As String() = tabText.Replace(Environment.NewLine, Convert.ToChar(10)).Replace(Convert.ToChar(13), Convert.ToChar(10)).Split({Convert.ToChar(10)}, StringSplitOptions.RemoveEmptyEntries)

        ' 行ごとに列に分割
        Dim rows As New List(Of String())
        For Each line As String In lines
            rows.Add(line.Split(vbTab).Select(Function(c) c.Trim()).ToArray())
        Next

        ' どの行にも最大列数を求める
        Dim maxColCount As Integer = rows.Max(Function(r) r.Length)

        ' 各列ごとの最大幅を求める
        Dim colWidths(maxColCount - 1) As Integer
        ' Width of each column is its longest trimmed cell, used both for padding and for the
        ' length of the separator dashes.
        For Each row In rows
            For i = 0 To row.Length - 1
                colWidths(i) = Math.Max(colWidths(i), row(i).Length)
            Next
        Next

        ' Markdownテーブル用の文字列を組み立て
        Dim resultLines As New List(Of String)
        For rowIndex = 0 To rows.Count - 1
            Dim row = rows(rowIndex)
            Dim cols As New List(Of String)
            For i = 0 To maxColCount - 1
                ' For rows ["Name","Age"] and ["Bob","7"], the widths are 4 and 3, which gives "|
                ' Name | Age |", then "| ---- | --- |", then "| Bob  | 7   |".
                Dim val = If(i < row.Length, row(i), "")
                If alignColumns Then
                    val = val.PadRight(colWidths(i))
                End If
                cols.Add(val)
            Next
            resultLines.Add("| " & String.Join(" | ", cols) & " |")

            ' ヘッダー判定（1行目+hasHeaderがTrueならヘッダーライン追加）
            If hasHeader AndAlso rowIndex = 0 Then
                Dim headerLine As New List(Of String)
                For i = 0 To maxColCount - 1
                    ' Without alignment, every separator cell is three dashes.
                    headerLine.Add(New String("-"c, If(alignColumns, colWidths(i), 3)))
                Next
                resultLines.Add("| " & String.Join(" | ", headerLine) & " |")
            End If
        Next

        ' Joined with LF only; HandlePaste converts the line breaks afterwards.
        Return String.Join(Convert.ToChar(10), resultLines)
    End Function

    ''' <summary>
    ''' Overloads hides TextBox.Clear, so only calls made through this type also reset history and
    ''' the dirty flag.
    ''' </summary>
    Public Overloads Sub Clear()
        MyBase.Clear()
        undoStack.Clear()
        redoStack.Clear()
        _isDirty = False
        CheckSelectionChanged()
    End Sub
    ''' <summary>
    ''' Copies to the clipboard before removing the text, and the removal is one undo step; with an
    ''' empty selection it does nothing.
    ''' </summary>
    Public Sub CutSelection()
        If Me.SelectionLength > 0 Then
            Clipboard.SetText(Me.SelectedText)
            PushUndo()
            redoStack.Clear()
            SelectedText = String.Empty
            _isDirty = True
            CheckSelectionChanged()
        End If
    End Sub
    Public Sub DeleteSelection()
        If Me.SelectionLength > 0 Then
            PushUndo()
            redoStack.Clear()
            SelectedText = String.Empty
            _isDirty = True
            CheckSelectionChanged()
        End If
    End Sub

    ' 選択範囲下線表示
    Private selectionUnderline As Panel
    ''' <summary>
    ''' Coalesces underline requests: while one update is queued, further events are ignored until
    ''' it has run.
    ''' </summary>
    Private updatingUnderline As Boolean = False

    ''' <summary>
    ''' Handle re-creation keeps the existing panel in Controls, so the guard stops a second panel
    ''' and duplicate event handlers from being added.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' ハンドル再作成時はパネルとハンドラを追加しない
        If selectionUnderline IsNot Nothing Then Return
        selectionUnderline = New Panel With {
            .Height = 1,
            .BackColor = Color.LightGray,
            .Visible = False
        }
        Controls.Add(selectionUnderline)
        ' 選択範囲や内容が変わるたびに再描画
        AddHandler SelectionChanged, AddressOf UpdateSelectionUnderline
        AddHandler TextChanged, AddressOf UpdateSelectionUnderline
        AddHandler Resize, AddressOf UpdateSelectionUnderline
        AddHandler FontChanged, AddressOf UpdateSelectionUnderline
        AddHandler Layout, AddressOf UpdateSelectionUnderline
        AddHandler KeyDown, AddressOf UpdateSelectionUnderline
        AddHandler GotFocus, AddressOf UpdateSelectionUnderline
        AddHandler LostFocus, AddressOf UpdateSelectionUnderline
        AddHandler Leave, AddressOf UpdateSelectionUnderline
    End Sub

    ''' <summary>
    ''' BeginInvoke posts the work to run after the current message finishes, so positions are read
    ''' after the pending key, text or layout change has been applied.
    ''' </summary>
    Private Sub UpdateSelectionUnderline(sender As Object, e As EventArgs)
        If updatingUnderline Then Return
        updatingUnderline = True
        Me.BeginInvoke(New Action(Sub()
                                      Try
                                          UpdateSelectionUnderlineDelayed()
                                      Finally
                                          updatingUnderline = False
                                      End Try
                                  End Sub))
    End Sub

    Private Sub UpdateSelectionUnderlineDelayed()
        If Me.IsDisposed OrElse Not Me.IsHandleCreated OrElse Not Me.Visible Then
            If selectionUnderline IsNot Nothing Then selectionUnderline.Visible = False
            Return
        End If

        If selectionUnderline Is Nothing Then Return
        If Not ShowSelectionUnderline OrElse Me.TextLength = 0 Then
            selectionUnderline.Visible = False
            Return
        End If

        Dim selStart As Integer = Me.SelectionStart
        Dim selLen As Integer = Me.SelectionLength

        ' 選択文字列に改行が含まれていれば下線を消す
        If selLen > 0 Then
            ' Clamps the length so that Substring stays inside the text.
            Dim safeLen As Integer = Math.Min(selLen, Math.Max(0, Me.TextLength - selStart))
            If safeLen <= 0 Then
                selectionUnderline.Visible = False
                Return
            End If
            Dim selText As String = Me.Text.Substring(selStart, safeLen)
            ' A selection that spans a line break hides the bar instead of underlining a single
            ' line.
            If selText.Contains(Convert.ToChar(13)) OrElse selText.Contains(Convert.ToChar(10)) Then
                selectionUnderline.Visible = False
                Return
            End If
        End If

        Dim line As Integer = Me.GetLineFromCharIndex(selStart)
        Dim firstCharIndex As Integer = Me.GetFirstCharIndexFromLine(line)

        If line < 0 Then
            selectionUnderline.Visible = False
            Return
        End If

        Dim safeIndex As Integer = Math.Min(Math.Max(firstCharIndex, 0), Math.Max(Me.TextLength - 1, 0))

        ' 空行や空テキスト時の対策
        Dim pt As Point
        ' The caret can sit on an empty last line after a trailing newline, where no character has
        ' a position. In that case the bar is placed one font height below the last character.
        If firstCharIndex >= Me.TextLength Then
            If Me.TextLength = 0 Then
                selectionUnderline.Visible = False
                Return
            End If
            Dim prevIndex As Integer = Math.Max(Me.TextLength - 1, 0)
            Dim pos As Point = Me.GetPositionFromCharIndex(prevIndex)
            If pos.Y < 0 Then pos.Y = 0
            pt = New Point(0, pos.Y + Me.Font.Height)
        Else
            pt = Me.GetPositionFromCharIndex(safeIndex)
        End If

        ' 選択行の下端（itemY+font.Height）が画面外（上下にはみ出す）なら非表示
        Dim lineBottom As Integer = pt.Y + Me.Font.Height
        ' The accepted band reaches one font height above and below the client area, so a line
        ' that is partly scrolled out of view still gets a bar.
        Dim visibleTop As Integer = 0 - Me.Font.Height
        Dim visibleBottom As Integer = Me.ClientSize.Height + Me.Font.Height
        If lineBottom < visibleTop OrElse lineBottom > visibleBottom Then
            selectionUnderline.Visible = False
            Return
        End If

        If pt.Y < visibleTop OrElse pt.Y > visibleBottom Then
            selectionUnderline.Visible = False
            Return
        End If

        Dim clientWidth As Integer = Me.ClientSize.Width
        ' A full-width, one-pixel bar on the line's last pixel row. With a font height of 15 and
        ' pt.Y = 30, it is drawn at y = 44.
        selectionUnderline.SetBounds(0, lineBottom - 1, clientWidth, 1)
        selectionUnderline.BackColor = Me.SelectionUnderlineColor
        selectionUnderline.Visible = True
        selectionUnderline.BringToFront()
    End Sub


    Protected Overrides Sub OnMouseDown(e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' A left click always gives the control focus, so keyboard shortcuts apply to it right
        ' after the click.
        If e.Button = MouseButtons.Left Then
            Me.Focus() ' 強制的にテキストボックスにフォーカスを当てる
        End If
    End Sub

    ' 選択範囲下線の表示・色
    Private _showSelectionUnderline As Boolean = True
    <Category("Appearance"), DefaultValue(True)>
    Public Property ShowSelectionUnderline As Boolean
        Get
            Return _showSelectionUnderline
        End Get
        Set(value As Boolean)
            ' Invalidate does not move or recolor the panel, so UpdateSelectionUnderline is run too.
            If _showSelectionUnderline <> value Then
                _showSelectionUnderline = value
                Me.Invalidate()
                If IsHandleCreated Then UpdateSelectionUnderline(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Private _selectionUnderlineColor As Color = Color.Red
    <Category("Appearance"), DefaultValue(GetType(Color), "Red")>
    Public Property SelectionUnderlineColor As Color
        Get
            Return _selectionUnderlineColor
        End Get
        Set(value As Color)
            If _selectionUnderlineColor <> value Then
                _selectionUnderlineColor = value
                Me.Invalidate()
                If IsHandleCreated Then UpdateSelectionUnderline(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' PageUp and PageDown reach the base handler just like every other key.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean
        Select Case keyData
            Case System.Windows.Forms.Keys.PageUp, System.Windows.Forms.Keys.PageDown ' PageUp/PageDown
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function


End Class
End Namespace
