Imports System.Reflection

''' <summary>
''' Drives the main form's editor as a user would, through queued window messages with simulated
''' held keys, menu and toolbar clicks and the search dialog. It then checks the resulting text,
''' selection, menus and settings.
''' </summary>
Public Class EditorJobTests
    ''' <summary>
    ''' The Windows Forms assembly, through which its internal X11 driver types are reached by name.
    ''' </summary>
    Private Shared ReadOnly Swf As Assembly = GetType(Control).Assembly
    Private Shared ReadOnly NL As String = Environment.NewLine

    ' Mono reads Control.ModifierKeys from the key table of its X11 keyboard; holding a key sets it there.
    Private Shared Sub Hold(keys As Keys)
        ' The byte array is changed in place, so no real key event is needed.
        Dim table = CType(GetField(GetField(Swf.GetType("System.Windows.Forms.XplatUIX11"), "Keyboard"), "key_state_table"), Byte())
        ' &H10 and &H11 are the virtual-key codes of Shift and Control, and &H80 is the down bit.
        ' Both are set on every call, so Hold(Keys.None) releases both.
        table(&H10) = If(keys.HasFlag(Keys.Shift), &H80, 0)
        table(&H11) = If(keys.HasFlag(Keys.Control), &H80, 0)
    End Sub

    ' Puts a message in the control's queue with the given keys held; a key press is first offered to
    ' pre-processing (ProcessCmdKey), as the message loop does, before the control gets it.
    Private Shared Sub Post(target As Control, msg As Integer, wParam As Integer, Optional held As Keys = Keys.None)
        Dim msgType = Swf.GetType("System.Windows.Forms.Msg")
        ' PostMessage is internal and static, so it is found by its exact parameters, the second
        ' of which is the internal Msg enum.
        Dim post = Swf.GetType("System.Windows.Forms.XplatUI").GetMethod("PostMessage", BindingFlags.Static Or BindingFlags.NonPublic, Nothing, {GetType(IntPtr), msgType, GetType(IntPtr), GetType(IntPtr)}, Nothing)
        Hold(held)
        Dim m = Message.Create(target.Handle, msg, New IntPtr(wParam), IntPtr.Zero)
        ' Only &H100, key down, is pre-processed. When the form handles it there, nothing is
        ' posted, so a command key does not act twice. Button-up and wheel messages always go to
        ' the queue.
        If msg <> &H100 OrElse target.PreProcessControlMessage(m) <> PreProcessControlState.MessageProcessed Then
            post.Invoke(Nothing, {target.Handle, [Enum].ToObject(msgType, msg), New IntPtr(wParam), IntPtr.Zero})
        End If
        Pump(150)
        ' Keys are released only after the pump, so handlers that read ModifierKeys while the
        ' message is handled still see them held.
        Hold(Keys.None)
    End Sub

    Private Shared Sub Press(target As Control, key As Keys)
        ' KeyCode goes in wParam and the modifier bits become held keys, so Keys.Control Or Keys.Z
        ' posts &H5A with Control down.
        Post(target, &H100, key And Keys.KeyCode, key And Keys.Modifiers)
    End Sub

    Private Shared Function Editor(main As F010_Main, text As String) As PasteAwareTextBox
        main.txtEditor.Text = text
        main.txtEditor.AcceptChanges()
        main.txtEditor.Focus()
        ' The caret ends after the text, so typed keys append: in J18, "x" plus A gives "xa".
        main.txtEditor.Select(text.Length, 0)
        Return main.txtEditor
    End Function

    ' Closing with an empty editor leaves no scratch text behind for the next test.
    Private Shared Sub Close(main As F010_Main)
        main.txtEditor.Text = ""
        CloseMain(main)
    End Sub

    ' A right-click (button up) opens the editor menu afresh, as the user does before each item.
    Private Shared Sub RightClick(main As F010_Main)
        ' Closing first makes the right-click open the menu afresh for the current selection. The
        ' assertion shows that the posted &H205 reached the editor.
        main.ContextMenuStrip2.Close()
        Post(main.txtEditor, &H205, 0)
        Assert.True(main.ContextMenuStrip2.Visible)
    End Sub

    Private Shared Function OpenSearch(main As F010_Main, button As ToolStripButton) As F040_Search
        button.PerformClick()
        Pump(200)
        ' Single fails when no dialog or more than one is open, so each test closes its dialog
        ' through CloseSearch.
        Return Application.OpenForms.OfType(Of F040_Search)().Single()
    End Function

    Private Shared Sub CloseSearch(dlg As F040_Search)
        dlg.Close()
        Pump(100)
        ' This is written after the dialog has closed, so the file holds "0" when the next test
        ' opens the dialog, whatever this test checked.
        IniFileUtil.SetIniData(Ini(), "Search", "Options1", "0")
    End Sub

    <Fact>
    Public Sub J18_UndoAndRedoFromTheToolbarTheMenuAndTheKeys()
        RunUi(Sub()
                  Dim main = OpenMain()
                  Dim ed = Editor(main, "x")
                  Press(ed, Keys.A)
                  Assert.Equal("xa", ed.Text)
                  ' A disabled ToolStripButton ignores PerformClick, so the click waits until the
                  ' button is enabled.
                  Assert.True(WaitFor(Function() main.tsbUndo.Enabled))
                  ' One step is undone and redone in turn from the toolbar, the menu and the keys,
                  ' moving the text between "x" and "xa".
                  main.tsbUndo.PerformClick()
                  Assert.Equal("x", ed.Text)
                  main.tsbRedo.PerformClick()
                  Assert.Equal("xa", ed.Text)
                  main.UndoToolStripMenuItem.PerformClick()
                  Assert.Equal("x", ed.Text)
                  main.RedoToolStripMenuItem.PerformClick()
                  Assert.Equal("xa", ed.Text)
                  Press(ed, Keys.Control Or Keys.Z)
                  Assert.Equal("x", ed.Text)
                  Press(ed, Keys.Control Or Keys.Y)
                  Assert.Equal("xa", ed.Text)
                  ' A shortcut that changes no text keeps the redo step; punctuation is an undo step.
                  Press(ed, Keys.Control Or Keys.Z)
                  ' Ctrl+C leaves the text as it is, so the redo step survives and Ctrl+Y still
                  ' restores "xa".
                  Press(ed, Keys.Control Or Keys.C)
                  Press(ed, Keys.Control Or Keys.Y)
                  Assert.Equal("xa", ed.Text)
                  ' The typed "." is its own undo step, so Ctrl+Z removes only it and leaves "xa".
                  Press(ed, Keys.OemPeriod)
                  Assert.Equal("xa.", ed.Text)
                  Press(ed, Keys.Control Or Keys.Z)
                  Assert.Equal("xa", ed.Text)
                  Close(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J19_EditorRightClickMenuSelectsCopiesCutsDeletesPastesUndoesAndRedoes()
        RunUi(Sub()
                  Dim main = OpenMain()
                  Dim ed = Editor(main, "one two")
                  ' With an empty clipboard and only a caret, Copy and Paste must be disabled when
                  ' the menu opens.
                  Clipboard.Clear()
                  RightClick(main)
                  Assert.False(main.CopyToolStripMenuItem.Enabled)
                  Assert.False(main.PasteToolStripMenuItem.Enabled)
                  main.SelectAllToolStripMenuItem.PerformClick()
                  Assert.Equal(7, ed.SelectionLength)
                  RightClick(main)
                  main.CopyToolStripMenuItem.PerformClick()
                  Assert.Equal("one two", Clipboard.GetText())
                  ed.Select(0, 4)
                  RightClick(main)
                  main.CutToolStripMenuItem.PerformClick()
                  Assert.Equal("two", ed.Text)
                  Assert.Equal("one ", Clipboard.GetText())
                  ed.Select(0, 1)
                  RightClick(main)
                  ' Delete takes "t" and leaves the clipboard alone, so pasting "one " at caret 0
                  ' gives "one wo".
                  main.DeleteToolStripMenuItem.PerformClick()
                  Assert.Equal("wo", ed.Text)
                  RightClick(main)
                  main.PasteToolStripMenuItem.PerformClick()
                  Assert.Equal("one wo", ed.Text)
                  Assert.True(WaitFor(Function() main.tsbUndo.Enabled))
                  RightClick(main)
                  main.UndoToolStripMenuItem.PerformClick()
                  Assert.Equal("wo", ed.Text)
                  RightClick(main)
                  main.RedoToolStripMenuItem.PerformClick()
                  Assert.Equal("one wo", ed.Text)
                  ' Another program takes the clipboard in a way Mono can't read: pasting must not end the program.
                  Diagnostics.Process.Start("sh", "-c ""printf other | xclip -selection clipboard >/dev/null 2>&1""").WaitForExit()
                  Pump(300)
                  ' Only survival is checked here: no text is asserted after this paste.
                  main.PasteToolStripMenuItem.PerformClick()
                  main.ContextMenuStrip2.Close()
                  Close(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J20_SpreadsheetCellsPasteAsATableMathAsDollarsAndCtrlShiftVPastesPlain()
        RunUi(Sub()
                  Dim main = OpenMain()
                  Dim ed = Editor(main, "")
                  Dim cells As New DataObject()
                  ' Tab-separated rows together with the "XML Spreadsheet" format mark the
                  ' clipboard as spreadsheet cells, which paste as a Markdown table.
                  cells.SetData(DataFormats.UnicodeText, "h1" & vbTab & "h2" & vbCrLf & "1" & vbTab & "2" & vbCrLf)
                  cells.SetData("XML Spreadsheet", New MemoryStream(Encoding.UTF8.GetBytes("<Workbook/>")))
                  Clipboard.SetDataObject(cells)
                  Press(ed, Keys.Control Or Keys.V)
                  ' Each column is padded to its widest cell. "h1" and "1" give width 2, so the
                  ' rule is "--" and "1" gets one space.
                  Assert.Equal("| h1 | h2 |" & NL & "| -- | -- |" & NL & "| 1  | 2  |", ed.Text)
                  Editor(main, "")
                  ' Ctrl+Shift+V pastes the same cells as plain text, with the tabs kept and each
                  ' CRLF turned into NL.
                  Press(ed, Keys.Control Or Keys.Shift Or Keys.V)
                  Assert.Equal("h1" & vbTab & "h2" & NL & "1" & vbTab & "2" & NL, ed.Text)
                  Editor(main, "")
                  ' Math between \[ and \] pastes between $$ instead.
                  Clipboard.SetText("\[x^2\]")
                  Press(ed, Keys.Control Or Keys.V)
                  Assert.Equal("$$x^2$$", ed.Text)
                  Close(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J20_SpreadsheetOrHtmlTableCellsAreEscapedAndPlainTabbedTextIsNoTable()
        RunUi(Sub()
                  Dim main = OpenMain()
                  Dim ed = Editor(main, "")
                  Dim cells As New DataObject()
                  ' Quoted fields follow tab-separated cell rules: "a<Tab>b" keeps its tab,
                  ' "x<LF>y" keeps its break, and c|d is one cell.
                  cells.SetData(DataFormats.UnicodeText, """a" & vbTab & "b""" & vbTab & "c|d" & vbCrLf & """x" & vbLf & "y""" & vbTab & "z" & vbCrLf)
                  cells.SetData("Biff8", New MemoryStream(New Byte() {1}))
                  Clipboard.SetDataObject(cells)
                  main.PasteToolStripMenuItem.PerformClick()
                  ' The pipe is escaped as \| and the break becomes <br>. The first column's
                  ' widest cell, "x<br>y", has six characters, so "a<Tab>b" (three characters)
                  ' gets three spaces before " |" and the rule has six dashes.
                  Assert.Equal("| a" & vbTab & "b    | c\|d |" & NL & "| ------ | ---- |" & NL & "| x<br>y | z    |", ed.Text)
                  Editor(main, "")
                  Dim page As New DataObject()
                  page.SetData(DataFormats.UnicodeText, "a" & vbTab & "b")
                  ' An HTML table also gives a table; its single row becomes the header, with only
                  ' the rule below it.
                  page.SetData(DataFormats.Html, "<TABLE><tr><td>a</td><td>b</td></tr></TABLE>")
                  Clipboard.SetDataObject(page)
                  main.PasteToolStripMenuItem.PerformClick()
                  Assert.Equal("| a | b |" & NL & "| - | - |", ed.Text)
                  Editor(main, "")
                  ' Tabbed text with neither format stays as typed.
                  Clipboard.SetText("a" & vbTab & "b" & vbCrLf & "c" & vbTab & "d")
                  main.PasteToolStripMenuItem.PerformClick()
                  Assert.Equal("a" & vbTab & "b" & NL & "c" & vbTab & "d", ed.Text)
                  Close(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J21_TabInsertsSpacesCtrlPipeInsertsYenAndEscClosesThePreviewMenu()
        RunUi(Sub()
                  Dim main = OpenMain()
                  Dim ed = Editor(main, "ab")
                  ed.Select(1, 0)
                  ' Tab at index 1 puts four spaces between a and b and leaves the caret after
                  ' them, at 5.
                  Press(ed, Keys.Tab)
                  Assert.Equal("a    b", ed.Text)
                  Assert.Equal(5, ed.SelectionStart)
                  Press(ed, Keys.Control Or Keys.OemPipe)
                  Assert.Equal("a    ¥b", ed.Text)
                  ' The context message is only sent once the form's isInitialized flag is set.
                  Assert.True(WaitFor(Function() CBool(GetField(main, "isInitialized"))), "the preview did not start")
                  ' This is the message the page would post for a right-click with text selected;
                  ' the form is expected to show currentContextMenu in response.
                  main.WebView21.CoreWebView2.RaiseWebMessage("{""type"":""context"",""x"":5,""y"":5,""hasSelection"":true,""selectedText"":""t"",""selectedHtml"":""t"",""hasContent"":true}")
                  Dim menu = CType(GetField(main, "currentContextMenu"), ContextMenuStrip)
                  Assert.True(WaitFor(Function() menu.Visible))
                  ' Escape pressed in the editor, not in the menu, must still hide that menu.
                  Press(ed, Keys.Escape)
                  Assert.False(menu.Visible)
                  Close(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J22_CtrlWheelChangesTheEditorFontSizeAndKeepsItInTheIni()
        RunUi(Sub()
                  Dim main = OpenMain()
                  Dim ed = Editor(main, "text")
                  Dim size = ed.Font.Size
                  ' 120 << 16 puts one wheel notch, 120, in the high word of wParam. Without
                  ' Control held, the size must not change.
                  Post(ed, &H20A, 120 << 16)
                  Assert.Equal(size, ed.Font.Size)
                  Post(ed, &H20A, 120 << 16, Keys.Control)
                  ' This is checked before the size, so an error in the handler is reported as
                  ' such.
                  Assert.False(main.IsDisposed, "an error in the wheel handler ended the program")
                  Assert.Equal(size + 1, ed.Font.Size)
                  Assert.Equal(main.Panel12.ClientSize.Height, ed.Height)
                  ' The new size, one larger, must reach Editor/Font.Size; it is polled with a
                  ' 3000 ms limit.
                  Assert.True(WaitFor(Function() IniFileUtil.GetIniData(Ini(), "Editor", "Font.Size", "") = (size + 1).ToString(), 3000))
                  Close(main)
                  IniFileUtil.SetIniData(Ini(), "Editor", "Font.Size", size.ToString())
              End Sub)
    End Sub

    <Fact>
    Public Sub J23_TheCaretLineIsUnderlinedInTheIniColourAndTheIniSwitchesItOff()
        RunUi(Sub()
                  ' Written before OpenMain so the colour is in the file when the form starts.
                  IniFileUtil.SetIniData(Ini(), "Editor", "Underline.Color", "#00FF00")
                  Dim main = OpenMain()
                  Dim ed = Editor(main, "a" & NL & "b")
                  ed.Select(0, 0)
                  Press(ed, Keys.Down)
                  Dim bar = CType(GetField(ed, "selectionUnderline"), Panel)
                  Assert.True(WaitFor(Function() bar.Visible, 3000))
                  Assert.Equal(Color.FromArgb(0, 255, 0).ToArgb(), bar.BackColor.ToArgb())
                  ' The bar's top is the last pixel row of line "b": the Y of its character at
                  ' index TextLength - 1, plus the font height, minus 1.
                  Assert.Equal(ed.GetPositionFromCharIndex(ed.TextLength - 1).Y + ed.Font.Height - 1, bar.Top)
                  IniFileUtil.SetIniData(Ini(), "Editor", "Underline.Enabled", "0")
                  ' LoadIniData re-reads the file, and the Up key then moves the caret to a new
                  ' line with the switch off.
                  main.LoadIniData()
                  Press(ed, Keys.Up)
                  Assert.True(WaitFor(Function() Not bar.Visible, 3000))
                  Close(main)
                  IniFileUtil.SetIniData(Ini(), "Editor", "Underline.Color", "#FF8080")
                  IniFileUtil.SetIniData(Ini(), "Editor", "Underline.Enabled", "1")
              End Sub)
    End Sub

    <Fact>
    Public Sub J24_SearchFindsNextAndPreviousAndKeepsTheHistory()
        RunUi(Sub()
                  Dim main = OpenMain()
                  Dim ed = Editor(main, "one two one two")
                  ed.Select(0, 0)
                  Dim dlg = OpenSearch(main, main.tsbSearch)
                  dlg.txtSearch1.Text = "two"
                  dlg.btnSearch.PerformClick()
                  ' The first "two" starts at 4 and is 3 characters long. F3 then finds the one at
                  ' 12, and Shift+F3 goes back to 4.
                  Assert.Equal({4, 3}, {ed.SelectionStart, ed.SelectionLength})
                  Press(ed, Keys.F3)
                  Assert.Equal(12, ed.SelectionStart)
                  Press(ed, Keys.Shift Or Keys.F3)
                  Assert.Equal(4, ed.SelectionStart)
                  CloseSearch(dlg)
                  dlg = OpenSearch(main, main.tsbSearch)
                  Assert.Contains("two", dlg.txtSearch1.Items.Cast(Of String)())
                  CloseSearch(dlg)
                  Close(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J24_AnEmptySearchWordFindsAndChangesNothing()
        RunUi(Sub()
                  Dim main = OpenMain()
                  Dim ed = Editor(main, "one two")
                  ed.Select(1, 2)
                  ' Set up before the clicks so any message box is answered and its text caught;
                  ' Said stays Nothing when no box appears.
                  Dim box = AnswerNextDialog(DialogResult.OK)
                  Dim dlg = OpenSearch(main, main.tsbReplace)
                  dlg.txtSearch1.Text = ""
                  dlg.btnSearch.PerformClick()
                  dlg.btnReplaceSingle.PerformClick()
                  dlg.btnReplaceAll.PerformClick()
                  Pump(200)
                  Assert.Null(box.Said)
                  Assert.Equal({1, 2}, {ed.SelectionStart, ed.SelectionLength})
                  Assert.Equal("one two", ed.Text)
                  ' Stopped so it cannot answer a dialog in a later test.
                  box.Timer.Stop()
                  CloseSearch(dlg)
                  Close(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J24_MatchCaseAndRegexOptionsChooseTheMatch()
        RunUi(Sub()
                  Dim main = OpenMain()
                  Dim ed = Editor(main, "One one onE")
                  ed.Select(0, 0)
                  Dim dlg = OpenSearch(main, main.tsbSearch)
                  dlg.txtSearch1.Text = "one"
                  ' With chkOption1 checked, "One" no longer matches "one", so the first match is
                  ' at 4.
                  dlg.chkOption1.Checked = True
                  dlg.btnSearch.PerformClick()
                  Assert.Equal({4, 3}, {ed.SelectionStart, ed.SelectionLength})
                  dlg.txtSearch1.Text = "on?E"
                  ' With chkOption2 also checked, "on?E" is a pattern, and only "onE" at 8 matches
                  ' its case.
                  dlg.chkOption2.Checked = True
                  dlg.btnSearch.PerformClick()
                  Assert.Equal({8, 3}, {ed.SelectionStart, ed.SelectionLength})
                  dlg.chkOption1.Checked = False
                  dlg.btnSearch.PerformClick()
                  ' With case ignored, all three words match, yet the result is 0 rather than the
                  ' selected word at 8, so the search does not stay on the current selection.
                  Assert.Equal({0, 3}, {ed.SelectionStart, ed.SelectionLength})
                  CloseSearch(dlg)
                  Close(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J25_ReplaceReplacesTheNextMatchAndReplaceAllEveryOne()
        RunUi(Sub()
                  Dim main = OpenMain()
                  Dim ed = Editor(main, "a-b a-b a-b a-b")
                  ed.Select(0, 0)
                  Dim dlg = OpenSearch(main, main.tsbReplace)
                  dlg.txtSearch1.Text = "a-b"
                  dlg.txtSearch2.Text = "X"
                  dlg.btnReplaceSingle.PerformClick()
                  Assert.Equal("X a-b a-b a-b", ed.Text)
                  dlg.btnSearch.PerformClick() ' the match found and selected is the one replaced
                  dlg.btnReplaceSingle.PerformClick()
                  Assert.Equal("X X a-b a-b", ed.Text)
                  Dim box = AnswerNextDialog(DialogResult.OK)
                  ' Two matches were left, and the message reports that count.
                  dlg.btnReplaceAll.PerformClick()
                  Assert.Equal("X X X X", ed.Text)
                  Assert.Equal("2 個のアイテムを置換しました。", box.Said)
                  CloseSearch(dlg)
                  Close(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J25_ReplaceAllInTheSelectionChangesOnlyTheSelection()
        RunUi(Sub()
                  Dim main = OpenMain()
                  Dim ed = Editor(main, "Aa|Aa|Aa")
                  ed.Select(3, 2)
                  Dim dlg = OpenSearch(main, main.tsbReplace)
                  dlg.txtSearch1.Text = "[a]"
                  dlg.txtSearch2.Text = "b"
                  dlg.chkOption1.Checked = True
                  dlg.chkOption2.Checked = True
                  ' chkOption3 keeps the change inside the selection, the middle "Aa" at 3. With
                  ' case matched, "[a]" hits only its lower-case a, and the selection is kept.
                  dlg.chkOption3.Checked = True
                  AnswerNextDialog(DialogResult.OK)
                  dlg.btnReplaceAll.PerformClick()
                  Assert.Equal("Aa|Ab|Aa", ed.Text)
                  Assert.Equal({3, 2}, {ed.SelectionStart, ed.SelectionLength})
                  CloseSearch(dlg)
                  Close(main)
              End Sub)
    End Sub
End Class
