Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.ComponentModel

Namespace BRALATO
''' <summary>
''' Multiline text box that turns pasted spreadsheet cells into a Markdown table and keeps its own
''' undo/redo history. Each history entry is a full text plus selection snapshot. The custom history
''' and IsDirty are updated by the control's own edits, paste, cut, delete and Text changes.
''' </summary>
Public Class PasteAwareTextBox
    Inherits TextBox

    <DllImport("user32.dll")>
    Private Shared Function GetScrollPos(hWnd As IntPtr, nBar As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetScrollPos(hWnd As IntPtr, nBar As Integer, nPos As Integer, bRedraw As Boolean) As Integer
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    Private Const SB_VERT As Integer = 1
    Private Const WM_VSCROLL As Integer = &H115
    Private Const SB_THUMBPOSITION As Integer = 4
    Private Const EM_SETUNDOLIMIT As Integer = &H435

    ' Grouping threshold (ms). Edits within this window are considered the same "undo group".
    Private lastEditTime As DateTime = DateTime.MinValue
    Private Const UndoGroupIntervalMs As Integer = 500

    <DefaultValue(True)>
    Public Property TreatFirstRowAsHeader As Boolean = True

    <DefaultValue(False)>
    Public Property ConvertMathDelimiter As Boolean = False

    ' Custom dirty tracking
    Private _isDirty As Boolean = False
    Public ReadOnly Property IsDirty As Boolean
        Get
            Return _isDirty
        End Get
    End Property

    ' Historyitem for undo/redo
    Private Class HistoryItem
        Public Property Text As String
        Public Property SelectionStart As Integer
        Public Property SelectionLength As Integer
    End Class

    Private undoStack As New Stack(Of HistoryItem)()
    Private redoStack As New Stack(Of HistoryItem)()
    ' Maximum history length
    Private Const MaxHistory = 50

    ' flag to know when we are performing an undo/redo to prevent recursive histories
    Private isPerformingUndoRedo As Boolean = False

    ' selection events
    Public Event SelectionChanged(sender As Object, e As EventArgs)
    Public Event UndoRedoStateChanged(sender As Object, e As EventArgs) ' Raised when Undo/Redo stacks change

    Private lastSelectionStart As Integer
    Private lastSelectionLength As Integer

    Public Sub New()
        MyBase.New()
        Multiline = True
        MaxLength = 0 ' Unlimited length
        ScrollBars = ScrollBars.Vertical
        WordWrap = True
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.AllPaintingInWmPaint, True)
        UpdateStyles()

        lastSelectionStart = Me.SelectionStart
        lastSelectionLength = Me.SelectionLength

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
    ''' Clears both stacks, so undo cannot step back past the accepted state.
    ''' </summary>
    Public Sub AcceptChanges()
        _isDirty = False
        undoStack.Clear()
        redoStack.Clear()
    End Sub

    Public Sub PerformPaste(Optional skipMarkdown As Boolean = False)
        HandlePaste(skipMarkdown)
    End Sub

    Public ReadOnly Property CanPaste As Boolean
        Get
            Return Clipboard.ContainsText()
        End Get
    End Property

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)

        ' Undo/Redo
        ' Ctrl+Z or Ctrl+Shift+Z / Ctrl+Y (Redo)
        If e.Control Then
            Select Case e.KeyCode
                ' --- Undo/Redo ---
                Case Keys.Z
                    If e.Shift Then
                        RedoCustom()
                    Else
                        UndoCustom()
                    End If
                    e.Handled = True
                    e.SuppressKeyPress = True

                    ' Restart grouping
                    lastEditTime = DateTime.MinValue
                    Return

                Case Keys.Y
                    RedoCustom()
                    e.Handled = True
                    e.SuppressKeyPress = True

                    ' Restart grouping
                    lastEditTime = DateTime.MinValue
                    Return

                ' --- No Markdown/Math shortcuts here ---
                Case Keys.B, Keys.I, Keys.U, Keys.D, Keys.E, Keys.L, Keys.R, Keys.J
                    ' These Ctrl shortcuts are consumed. Returning before MyBase.OnKeyDown means
                    ' the KeyDown event is not raised for them, nor for Ctrl+Z, Ctrl+Y and Ctrl+|.
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Return

                ' Ctrl+| inserts the yen sign
                Case Keys.OemPipe
                    InsertYenSymbol()
                    e.Handled = True
                    e.SuppressKeyPress = True

                    ' Restart grouping
                    lastEditTime = DateTime.MinValue

                    Return

            End Select
        End If

        ' --- Handled detection of key down ---
        ' Letters with Ctrl are shortcuts (copy, select all) and change no text, except Ctrl+X.
        ' Punctuation, the numeric keypad and input-method keys (ProcessKey) type text too, when
        ' Ctrl is not held.
        Dim IsEditKey As Boolean =
            (e.KeyCode = Keys.Delete OrElse
             e.KeyCode = Keys.Back OrElse
             e.KeyCode = Keys.Space OrElse
             e.KeyCode = Keys.Enter OrElse
             (e.KeyCode >= Keys.A AndAlso e.KeyCode <= Keys.Z AndAlso (Not e.Control OrElse e.KeyCode = Keys.X)) OrElse
             (e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.D9) OrElse
             (Not e.Control AndAlso e.KeyCode >= Keys.NumPad0 AndAlso e.KeyCode <= Keys.Divide) OrElse
             (Not e.Control AndAlso e.KeyCode >= Keys.OemSemicolon AndAlso e.KeyCode <= Keys.ProcessKey))

        ' Only keys in IsEditKey take snapshots, and they are taken before the base control
        ' applies the key. Arrows and Tab never push history.
        If Not isPerformingUndoRedo AndAlso IsEditKey Then
            ' --- Save history/undo based by interval ---
            Dim now As DateTime = DateTime.Now

            ' push an undo snapshot if we're outside the current grouping window;
            ' newline/delete/backspace always start a new group
            If (now - lastEditTime).TotalMilliseconds > UndoGroupIntervalMs OrElse
               e.KeyCode = Keys.Enter OrElse
               e.KeyCode = Keys.Delete OrElse
               e.KeyCode = Keys.Back Then

                PushUndo()
                redoStack.Clear()
            End If
            lastEditTime = now
        End If

        ' Don't forget call base.OnKeyDown(e)
        ' so keys like Tab work normally
        MyBase.OnKeyDown(e)


        ' This runs after MyBase.OnKeyDown. Mono's TextBox pastes Ctrl+V itself without WM_PASTE,
        ' so Ctrl+V is handled here; with Shift (Ctrl+Shift+V) the text is pasted unconverted.
        If e.Control AndAlso e.KeyCode = Keys.V Then
            lastEditTime = DateTime.MinValue ' restart grouping, paste is undo/redo stepping
            HandlePaste(e.Shift)
            e.Handled = True
            e.SuppressKeyPress = True
        End If

    End Sub

    Private Sub InsertYenSymbol()
        ' Save custom undo history first
        PushUndo()
        redoStack.Clear()

        ' Insert ¥ at cursor pos
        SelectedText = "¥"

        ' Raise custom dirty status flag
        _isDirty = True
        CheckSelectionChanged()
    End Sub

    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        ' Mono does not lay the parent out again after a font change; the editor keeps filling its pane.
        Parent?.PerformLayout()
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' Raise custom dirty status flag
        If Not isPerformingUndoRedo Then
            ' Any Text change outside undo/redo sets IsDirty, including assigning Text in code.
            ' Call AcceptChanges after loading content.
            _isDirty = True
            CheckSelectionChanged()
        End If
    End Sub

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AlternateContextMenu As ContextMenuStrip

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        CheckSelectionChanged()
        If e.Button = MouseButtons.Right AndAlso AlternateContextMenu IsNot Nothing Then
            ' Save pos and activate tagged menu
            Dim pos As Point = e.Location
            UpdateContextMenuItems(AlternateContextMenu)
            AlternateContextMenu.Show(Me, pos)
        End If
    End Sub

    Private Sub UpdateContextMenuItems(menu As ContextMenuStrip)
        For Each item As ToolStripItem In menu.Items
            ' Menu items are matched by Name, ignoring case. Items with other names keep their
            ' Enabled state.
            Select Case item.Name.ToLower()
                Case "cut"
                    item.Enabled = SelectionLength > 0
                Case "copy"
                    item.Enabled = SelectionLength > 0
                Case "paste"
                    item.Enabled = CanPaste
                Case "undo"
                    item.Enabled = CanUndoCustom
                Case "redo"
                    item.Enabled = CanRedoCustom
            End Select
        Next
    End Sub

    Private Sub CheckSelectionChanged()
        ' Only raise an event if the selection actually changed.
        If SelectionStart <> lastSelectionStart OrElse SelectionLength <> lastSelectionLength Then
            lastSelectionStart = SelectionStart
            lastSelectionLength = SelectionLength
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case m.Msg
            ' --- Don't use paste from TextBox ---
            ' Simulated from user override
            Case &H302 'WM_PASTE
                ' WM_PASTE never reaches the base control, so every paste goes through HandlePaste
                ' and the custom history. Holding Shift skips table and math conversion.
                Dim skipMarkdown As Boolean = (ModifierKeys And Keys.Shift) = Keys.Shift
                HandlePaste(skipMarkdown)
            ' Don't open system default contextmenu
            Case &H7B 'WM_CONTEXTMENU
                ' WM_CONTEXTMENU is swallowed without calling the base, so the built-in menu never
                ' opens. AlternateContextMenu is shown only on a right-button mouse up.
                Return
            ' --- Check scrollbar correctly ---
            ' When scroll bar is tracking, moving/repositioning or thumb tracking
            Case &H114, WM_VSCROLL, &H20A ' WM_HSCROLL, WM_VSCROLL, WM_MOUSEWHEEL
                ' Scrolling changes neither the selection nor the text, so the underline is
                ' repositioned here. It runs after the base call so the positions reflect the new
                ' scroll offset.
                MyBase.WndProc(m)
                ' Fire the function of SelectionUnderline
                UpdateSelectionUnderline(Me, EventArgs.Empty)
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    ''' <summary>
    ''' Copy from Clipboard and convert to Markdown sheet if possible
    ''' </summary>
    ''' <param name="skipMarkdown">Ctrl+Shift+V</param>
    Private Sub HandlePaste(Optional skipMarkdown As Boolean = False)
        If Clipboard.ContainsText Then
            ' Restart grouping, paste is undo/redo stepping
            lastEditTime = DateTime.MinValue

            Dim data As IDataObject
            Dim clipText As String
            Try
                data = Clipboard.GetDataObject()
                clipText = Clipboard.GetText()
            Catch ex As Runtime.Serialization.SerializationException
                ' Mono can't read the clipboard of some other programs (xclip), not even as text:
                ' nothing is pasted then.
                Exit Sub
            End Try

            ' Ctrl+Shift+V as Markdown skip
            If ModifierKeys.HasFlag(Keys.Shift) Then
                skipMarkdown = True
            End If

            Dim baseText As String

            If Not skipMarkdown AndAlso IsSpreadsheetClipboard(data, clipText) Then
                baseText = ConvertToMarkdownTable(clipText, TreatFirstRowAsHeader, alignColumns:=True)
            Else
                baseText = clipText
            End If
            ' Normalize newline to match TextBox
            baseText = NormalizeNewLine(baseText)

            ' In a .NET replacement string, "$$" is a literal "$". So "$$$$$1$$$$" wraps group 1
            ' in "$$", and \[x\] becomes $$x$$. Singleline lets the lazy group span lines.
            If Not skipMarkdown AndAlso ConvertMathDelimiter Then
                ' With Markdown engine that can handle $$ is mathjax like, the old one with \[]\ can't normal show with cell like latex table
                baseText = Regex.Replace(baseText, "\\\[(.*?)\\\]", "$$$$$1$$$$", RegexOptions.Singleline)
            End If

            ' Push undo/redo
            PushUndo()
            redoStack.Clear()

            ' Paste all type of text from clipboard
            ' But if system can't detect the text, PlainText actually support both Xlsx and Word text
            SelectedText = baseText

            ' Raise custom dirty status flag
            _isDirty = True
            CheckSelectionChanged()
        End If

    End Sub

    ''' <summary>
    ''' Detects whether the current clipboard data likely came from a spreadsheet.
    ''' </summary>
    Private Function IsSpreadsheetClipboard(clipboardData As IDataObject, pastedText As String) As Boolean
        If clipboardData Is Nothing Then Return False

        ' First, require tab character in text
        ' Least excel can use double RTF or HTML format "table" tag
        If String.IsNullOrEmpty(pastedText) OrElse Not pastedText.Contains(vbTab) Then
            Return False
        End If

        ' False lists only the formats the source actually placed, not ones the clipboard can
        ' convert to. Names are compared in lower case.
        Dim formats = clipboardData.GetFormats(False)

        ' Excel uses "Biff8" for .XLS, "Biff12" for .XLSX
        For Each fmt In formats
            Dim f As String = fmt.ToLowerInvariant
            If f = "biff8" OrElse f = "biff12" OrElse f = "xml spreadsheet" Then
                Return True
            End If

            ' other spreadsheet formats
            If f = "datainterchangeformat" OrElse
                   f.Contains("sylk") OrElse f.Contains("openoffice") OrElse f.Contains("libreoffice") Then
                Return True
            End If
        Next

        ' as a fallback, detect by HTML table tag
        If clipboardData.GetDataPresent(DataFormats.Html) Then
            Dim html = TryCast(clipboardData.GetData(DataFormats.Html), String)
            If Not String.IsNullOrEmpty(html) Then
                If Regex.IsMatch(html, "<table\b", RegexOptions.IgnoreCase) Then
                    Return True
                End If
            End If
        End If

        Return False
    End Function

    Private Function HistoryEquals(a As HistoryItem, b As HistoryItem) As Boolean
        If a Is Nothing AndAlso b Is Nothing Then Return True
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return a.Text = b.Text AndAlso a.SelectionStart = b.SelectionStart AndAlso a.SelectionLength = b.SelectionLength
    End Function

    ' Public method to expose the custom undo logic
    Public Sub PushUndo()
        Dim hi As New HistoryItem With {.Text = Me.Text, .SelectionStart = Me.SelectionStart, .SelectionLength = Me.SelectionLength}

        ' Duplicate undo prevention
        If undoStack.Count > 0 Then
            Dim top = undoStack.Peek()
            If HistoryEquals(top, hi) Then Return
        End If

        ' A Stack enumerates from top to bottom, so Reverse yields oldest first. Skip(1) drops the
        ' oldest, and rebuilding pushes in that order, leaving the newest on top. With 51 entries,
        ' one pass leaves 50.
        undoStack.Push(hi)

        ' Max history
        While undoStack.Count > MaxHistory
            ' drop oldest (bottom), keeping the newest on top
            undoStack = New Stack(Of HistoryItem)(undoStack.Reverse.Skip(1))
        End While
    End Sub

    Public Sub UndoCustom()
        If undoStack.Count = 0 Then Return

        ' current snapshot for pushing to redo
        Dim currentSnapshot As New HistoryItem With {.Text = Me.Text, .SelectionStart = Me.SelectionStart, .SelectionLength = Me.SelectionLength}

        ' The flag is set before Text is assigned, so OnTextChanged does not mark dirty here.
        ' IsDirty is set explicitly below once the flag is cleared.
        isPerformingUndoRedo = True

        ' push current to redo if different
        If redoStack.Count = 0 OrElse Not HistoryEquals(redoStack.Peek(), currentSnapshot) Then
            redoStack.Push(currentSnapshot)
        End If

        ' pop while equal
        Dim before As HistoryItem = Nothing

        ' Snapshots equal to the current state are discarded, so an undo always changes something
        ' visible. If every remaining snapshot matches, the undo stack ends up empty and nothing
        ' is applied.
        While undoStack.Count > 0
            Dim candidate = undoStack.Pop()
            If Not HistoryEquals(candidate, currentSnapshot) Then
                before = candidate
                Exit While
            End If
        End While

        If before Is Nothing Then
            ' no distinct snapshot to apply; keep flag false and return
            isPerformingUndoRedo = False
            Return
        End If

        ' The scroll position is read before Text is replaced, so the view can be put back where
        ' it was instead of where the text reset leaves it.
        ' Where user32 is missing (Mono on Linux) the position stays 0 and only the scroll
        ' restore is lost.
        Dim scrollPos As Integer = 0
        Try
            scrollPos = GetScrollPos(Me.Handle, SB_VERT)
        Catch ex As Exception
        End Try

        ' Use Text property instead of SendMessage(Me.Handle, &HC, 0, 0) helps clear undo stack
        Me.Text = before.Text

        ' Ensure selection start and length are within bounds
        Me.SelectionStart = Math.Min(before.SelectionStart, Me.TextLength)
        ' The restored selection is clamped to the restored text. With a length of 10 and a saved
        ' start of 12, the start becomes 10 and the length 0.
        Me.SelectionLength = Math.Min(before.SelectionLength, Math.Max(0, Me.TextLength - Me.SelectionStart))

        Try
            SetScrollPos(Me.Handle, SB_VERT, scrollPos, True)
            ' wParam carries SB_THUMBPOSITION in the low word and the position in the high word.
            ' For scrollPos = 30 that is 4 Or (30 << 16) = &H1E0004.
            SendMessage(Me.Handle, WM_VSCROLL, New IntPtr(SB_THUMBPOSITION Or (scrollPos << 16)), IntPtr.Zero)
        Catch ex As Exception
            ' Ignore scroll errors
        End Try

        Me.ScrollToCaret()

        isPerformingUndoRedo = False

        ' IsDirty is set even when undo or redo returns to the accepted text.
        _isDirty = True
        CheckSelectionChanged()

        ' UndoRedoStateChanged is raised only after an applied undo or redo. PushUndo and stack
        ' clears elsewhere do not raise it.
        RaiseEvent UndoRedoStateChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub RedoCustom()
        If redoStack.Count = 0 Then Return

        Dim currentSnapshot As New HistoryItem With {.Text = Me.Text, .SelectionStart = Me.SelectionStart, .SelectionLength = Me.SelectionLength}
        isPerformingUndoRedo = True

        ' push current onto undo
        If undoStack.Count = 0 OrElse Not HistoryEquals(undoStack.Peek(), currentSnapshot) Then
            undoStack.Push(currentSnapshot)
        End If

        Dim after As HistoryItem = Nothing

        While redoStack.Count > 0
            Dim candidate = redoStack.Pop()
            If Not HistoryEquals(candidate, currentSnapshot) Then
                after = candidate
                Exit While
            End If
        End While

        If after Is Nothing Then
            isPerformingUndoRedo = False
            Return
        End If

        ' Where user32 is missing (Mono on Linux) the position stays 0 and only the scroll
        ' restore is lost.
        Dim scrollPos As Integer = 0
        Try
            scrollPos = GetScrollPos(Me.Handle, SB_VERT)
        Catch ex As Exception
        End Try

        Me.Text = after.Text
        Me.SelectionStart = Math.Min(after.SelectionStart, Me.TextLength)
        Me.SelectionLength = Math.Min(after.SelectionLength, Math.Max(0, Me.TextLength - Me.SelectionStart))

        Try
            SetScrollPos(Me.Handle, SB_VERT, scrollPos, True)
            SendMessage(Me.Handle, WM_VSCROLL, New IntPtr(SB_THUMBPOSITION Or (scrollPos << 16)), IntPtr.Zero)
        Catch
        End Try

        Me.ScrollToCaret()

        isPerformingUndoRedo = False

        _isDirty = True
        CheckSelectionChanged()

        RaiseEvent UndoRedoStateChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' CRLF must become LF before lone CRs are handled. Otherwise "a\r\nb" would become "a\n\nb",
    ''' an extra blank line. Every line break ends up as Environment.NewLine.
    ''' </summary>
    Private Function NormalizeNewLine(input As String) As String
        Return input _
            .Replace(vbCrLf, ControlChars.Lf) _
            .Replace(ControlChars.Cr, ControlChars.Lf) _
            .Replace(ControlChars.Lf, Environment.NewLine)
    End Function

    Private Function ConvertToMarkdownTable(
        tabText As String,
        Optional hasHeader As Boolean = True,
        Optional alignColumns As Boolean = True
    ) As String

        ' --- Parse Excel-style TSV handling quotes and embedded tabs/newlines ---
        Dim grid As List(Of String()) = ParseExcelTsv(tabText)
        ' Prepare cells: escape Markdown and convert real newlines to <br>
        For r As Integer = 0 To grid.Count - 1
            grid(r) = grid(r).Select(Function(c) PrepareMarkdownTableCell(c)).ToArray()
        Next

        ' --- Get max columns and max row first ---
        Dim maxCol As Integer = grid.Max(Function(r) r.Length)

        ' --- Compute column width for alignment then use Max ---
        Dim colWidths(maxCol - 1) As Integer
        For Each row In grid
            For c = 0 To row.Length - 1
                colWidths(c) = Math.Max(colWidths(c), row(c).Length)
            Next
        Next

        ' --- Create Markdown table ---
        Dim mdResult As New List(Of String)
        For r As Integer = 0 To grid.Count - 1
            Dim row = grid(r)
            ' fill blank for empty column
            Dim outRow As New List(Of String)
            ' Short rows get empty cells up to maxCol. Rows of 3 and 2 cells both print 3 cells.
            For c As Integer = 0 To maxCol - 1
                Dim cellText = If(c < row.Length, row(c), "")
                If alignColumns Then cellText = cellText.PadRight(colWidths(c))
                outRow.Add(cellText)
            Next
            ' Add row
            mdResult.Add("| " & String.Join(" | ", outRow) & " |")
            ' Add symbol separate
            If hasHeader AndAlso r = 0 Then
                Dim headerSep As New List(Of String)
                For c As Integer = 0 To maxCol - 1
                    headerSep.Add(New String("-"c, If(alignColumns, colWidths(c), 3)))
                Next
                mdResult.Add("| " & String.Join(" | ", headerSep) & " |")
            End If
        Next

        ' Rows are joined with LF only; HandlePaste converts them to Environment.NewLine
        ' afterwards.
        Return String.Join(ControlChars.Lf, mdResult)
    End Function

    Private Function EscapeMarkdownTableCell(value As String) As String
        ' Null or empty values are returned unchanged. Backslashes are doubled before any escape
        ' is added; doing it later would turn the "\|" produced for "|" into "\\|".
        If String.IsNullOrEmpty(value) Then Return value

        ' Must be first: escape backslash
        value = value.Replace("\", "\\")

        ' Escape Markdown-sensitive characters
        value = value.Replace("|", "\|")
        value = value.Replace("*", "\*")
        value = value.Replace("_", "\_")
        value = value.Replace("~", "\~")
        value = value.Replace("`", "\`")

        ' Avoid raw HTML inside table cells
        value = value.Replace("[", "\[")
        value = value.Replace("]", "\]")
        value = value.Replace("<", "\<")
        value = value.Replace(">", "\>")

        Return value
    End Function

    ''' <summary>
    ''' Parse Excel-style TSV text into a grid (list of rows, each as String array).
    ''' Handles quoted cells that may contain tabs or newlines, and doubled quotes ("").
    ''' This parser is robust for Excel copy-paste of TSV content.
    ''' </summary>
    Private Function ParseExcelTsv(tsvText As String) As List(Of String())
        Dim grid As New List(Of String())
        Dim currentRow As New List(Of String)()
        Dim cell As New System.Text.StringBuilder()
        Dim inQuotes As Boolean = False
        Dim atCellStart As Boolean = True

        Dim i As Integer = 0
        While i < tsvText.Length
            Dim ch As Char = tsvText(i)

            If inQuotes Then
                ' Inside quotes, a doubled quote gives one literal quote: "a""b" yields a"b. A
                ' single quote closes the field, and later characters are still appended to the
                ' same cell.
                If ch = """"c Then
                    ' If next char is also a quote, it's an escaped quote inside a quoted field
                    If i + 1 < tsvText.Length AndAlso tsvText(i + 1) = """"c Then
                        cell.Append(""""c) ' append single quote
                        i += 2
                        Continue While
                    Else
                        ' closing quote
                        inQuotes = False
                        ' do not append
                    End If
                Else
                    ' inside quotes: accept any char including tab/newline
                    cell.Append(ch)
                End If
            Else
                ' not in quotes
                If atCellStart AndAlso ch = """"c Then
                    ' start of a quoted field
                    inQuotes = True
                    ' A quote opens a quoted field only as a cell's first character. A quote later
                    ' in a cell, as in 5" pipe, stays literal.
                    atCellStart = False
                ElseIf ch = ControlChars.Tab Then
                    ' end of cell
                    currentRow.Add(cell.ToString())
                    cell.Clear()
                    atCellStart = True
                ElseIf ch = ControlChars.Cr OrElse ch = ControlChars.Lf Then
                    ' end of row
                    currentRow.Add(cell.ToString())
                    cell.Clear()
                    grid.Add(currentRow.ToArray())
                    currentRow.Clear()
                    atCellStart = True
                    ' Swallow CRLF if present
                    If ch = ControlChars.Cr AndAlso i + 1 < tsvText.Length AndAlso tsvText(i + 1) = ControlChars.Lf Then
                        ' CR LF counts as one row break. A lone CR or LF also ends a row.
                        i += 1
                    End If
                Else
                    cell.Append(ch)
                    atCellStart = False
                End If
            End If

            i += 1
        End While

        ' add remaining cell/row if any content or pending items
        If cell.Length > 0 OrElse currentRow.Count > 0 Then
            currentRow.Add(cell.ToString())
            grid.Add(currentRow.ToArray())
        End If

        Return grid
    End Function

    ''' <summary>
    ''' Escaping runs before the &lt;br&gt; conversion, because escaping rewrites &lt; and &gt; and
    ''' would break the inserted tags.
    ''' </summary>
    Private Function PrepareMarkdownTableCell(value As String) As String
        If value Is Nothing Then Return ""
        ' normalize newlines to \n then convert to <br>
        value = value.Replace(vbCrLf, vbLf)
        value = value.Replace(vbCr, vbLf)

        ' First escape markdown-sensitive chars
        value = EscapeMarkdownTableCell(value)

        ' Convert newlines to HTML break for table rendering
        value = value.Replace(vbLf, "<br>")

        Return value
    End Function

    ''' <summary>
    ''' Overloads with the same signature hides the base method by signature. A call through a
    ''' TextBox reference runs TextBox.Clear and leaves the history and IsDirty untouched.
    ''' </summary>
    Public Overloads Sub Clear()
        MyBase.Clear()
        undoStack.Clear()
        redoStack.Clear()
        _isDirty = False
        CheckSelectionChanged()
    End Sub

    Public Sub CutSelection()
        If SelectionLength > 0 Then
            ' Raise system clipboard
            Clipboard.SetText(SelectedText)
            ' Push undo/redo
            PushUndo()
            redoStack.Clear()

            SelectedText = ""

            _isDirty = True
            CheckSelectionChanged()
        End If
    End Sub

    Public Sub DeleteSelection()
        If SelectionLength > 0 Then
            ' Push undo/redo
            PushUndo()
            redoStack.Clear()

            ' Clear SelectText
            SelectedText = ""

            _isDirty = True
            CheckSelectionChanged()
        End If
    End Sub

    '------------- PASTEAWARETEXTBOX CUSTOM CONTROL CODE BELOW -------------

    ' Selection Underline code
    Private selectionUnderline As Panel
    ' small guard to avoid re-entrancy
    Private updatingUnderline As Boolean = False

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' A recreated handle keeps the panel and the handlers added the first time.
        If selectionUnderline IsNot Nothing Then Return
        selectionUnderline = New Panel() With {
            .Height = 1,
            .BackColor = Color.LightGray,
            .Visible = False
        }
        Controls.Add(selectionUnderline)

        ' Keep underline in sync with layout/selection/text/window changes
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
    ''' The flag stays set until the queued callback runs, so a burst of events collapses into one
    ''' update. BeginInvoke needs a handle, which is why the handlers are attached in
    ''' OnHandleCreated.
    ''' </summary>
    Private Sub UpdateSelectionUnderline(sender As Object, e As EventArgs)
        ' Reentrancy Prevention
        If updatingUnderline Then Exit Sub
        updatingUnderline = True

        ' marshal to UI thread via BeginInvoke to ensure stable layout info
        Me.BeginInvoke(
            New Action(Sub()
                           Try
                               UpdateSelectionUnderlineDelayed()
                           Finally
                               updatingUnderline = False
                           End Try
                       End Sub))
    End Sub

    Private Sub UpdateSelectionUnderlineDelayed()
        ' Guards
        If Me.IsDisposed OrElse Not Me.IsHandleCreated OrElse Not Me.Visible Then
            If selectionUnderline IsNot Nothing Then selectionUnderline.Visible = False
            Exit Sub
        End If

        If selectionUnderline Is Nothing Then Exit Sub
        If Not ShowSelectionUnderline OrElse Me.TextLength = 0 Then
            selectionUnderline.Visible = False
            Exit Sub
        End If

        Dim startIdx As Integer = Me.SelectionStart
        Dim len As Integer = Me.SelectionLength

        ' Decide line for caret
        If len > 0 Then
            Dim selLength As Integer = Math.Min(len, Math.Max(0, Me.TextLength - startIdx))
            If selLength <= 0 Then
                selectionUnderline.Visible = False
                Exit Sub
            End If
            Dim selSegment As String = Me.Text.Substring(startIdx, selLength)
            ' If selection spans multiple lines, don't show underline
            If selSegment.Contains(ControlChars.Cr) OrElse selSegment.Contains(ControlChars.Lf) Then
                selectionUnderline.Visible = False
                Exit Sub
            End If
        End If

        ' Choose line index
        Dim selectionLine As Integer = Me.GetLineFromCharIndex(startIdx)
        ' Mono's TextBox counts this line number from 1, while GetFirstCharIndexFromLine counts from 0.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then selectionLine -= 1
        Dim lineStartIdx As Integer = Me.GetFirstCharIndexFromLine(selectionLine)

        If selectionLine < 0 Then
            selectionUnderline.Visible = False
            Exit Sub
        End If

        ' Determine how to compute y the underline
        Dim posPointRaw As Point
        Dim clampedIndex As Integer = Math.Min(Math.Max(lineStartIdx, 0), Math.Max(Me.TextLength - 1, 0))
        ' When the caret sits after a final line break, the line start equals TextLength and there
        ' is no character to measure. With "ab\r\n" and the caret at 4, the Y of char 3 plus one
        ' font height is used.
        If lineStartIdx >= Me.TextLength Then
            If Me.TextLength = 0 Then
                selectionUnderline.Visible = False
                Exit Sub
            End If
            Dim pIndex As Integer = Math.Max(Me.TextLength - 1, 0)
            Dim pPoint As Point = Me.GetPositionFromCharIndex(pIndex)
            If pPoint.Y < 0 Then pPoint.Y = 0
            posPointRaw = New Point(0, pPoint.Y + Me.Font.Height)
        Else
            posPointRaw = Me.GetPositionFromCharIndex(clampedIndex)
        End If

        ' bottomY is the line's top plus one font height. The 1-pixel panel at bottomY - 1 sits on
        ' the line's last pixel row.
        Dim bottomY As Integer = posPointRaw.Y + Me.Font.Height
        ' One font height outside the client area is still tolerated before the underline is
        ' hidden.
        Dim minVisible As Integer = 0 - Me.Font.Height
        Dim maxVisible As Integer = Me.ClientSize.Height + Me.Font.Height

        ' Cannot sure visible to user
        If bottomY < minVisible OrElse bottomY > maxVisible Then
            selectionUnderline.Visible = False
            Exit Sub
        End If

        If posPointRaw.Y < minVisible OrElse posPointRaw.Y > maxVisible Then
            selectionUnderline.Visible = False
            Exit Sub
        End If

        Dim width As Integer = Me.ClientSize.Width

        ' Use SetBounds to atomically re-position AND SIZE the underline panel
        selectionUnderline.SetBounds(0, bottomY - 1, width, 1)

        selectionUnderline.BackColor = SelectionUnderlineColor
        selectionUnderline.Visible = True
        selectionUnderline.BringToFront()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Middle click only takes focus. Any middle-button behaviour of the base control is left
        ' to MyBase.OnMouseDown.
        If e.Button = MouseButtons.Middle Then
            Focus()
        End If
    End Sub


    Private _showSelectionUnderline As Boolean = True
    <Category("Appearance")>
    <DefaultValue(True)>
    Public Property ShowSelectionUnderline As Boolean
        Get
            Return _showSelectionUnderline
        End Get
        Set(value As Boolean)
            If _showSelectionUnderline <> value Then
                _showSelectionUnderline = value
                Invalidate() ' 重新繪製
                If IsHandleCreated Then UpdateSelectionUnderline(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Private _selectionUnderlineColor As Color = Color.Red
    <Category("Appearance")>
    <DefaultValue(GetType(Color), "Red")>
    Public Property SelectionUnderlineColor As Color
        Get
            Return _selectionUnderlineColor
        End Get
        Set(value As Color)
            If _selectionUnderlineColor <> value Then
                _selectionUnderlineColor = value
                Invalidate()
                If IsHandleCreated Then UpdateSelectionUnderline(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    ' just pass key handling to base handling
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

End Class
End Namespace
