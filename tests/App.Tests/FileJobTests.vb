''' <summary>
''' Tests the main form's file work: starting from saved settings, opening files by name, menu,
''' history and drop, saving in the file's own encoding and line ends, Save As names, and what
''' closing writes. Each test builds its files in temporary folders, opens the form and drives it
''' through menu clicks, private methods called by reflection, or a timer that answers the next
''' dialog. It then checks the editor, the form and the files on disk. Closing leaves history,
''' shortcut and seed files behind, so Finish closes the form and then deletes them. Tests that
''' change settings put them back at the end.
''' </summary>
Public Class FileJobTests
    Shared Sub New()
        ' Shift_JIS, EUC-JP and ISO-2022-JP, used below, come from this provider.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>Writes a file in a fresh folder and returns its path.</summary>
    Private Shared Function NewFile(name As String, bytes As Byte()) As String
        Dim p = Path.Combine(TempDir(), name)
        File.WriteAllBytes(p, bytes)
        Return p
    End Function

    ''' <summary>Opens files as Form1_Load does with the ones named on the command line.</summary>
    Private Shared Sub OpenFiles(main As F010_Main, ParamArray files As String())
        ' CObj keeps the array as one argument to the private method rather than spreading it as
        ' separate arguments.
        CallPrivate(main, "HandleDroppedMdFiles", CObj(files))
    End Sub

    ''' <summary>Removes the session files that closing the window leaves for the next start.</summary>
    Private Shared Sub Clean()
        For Each f In {Common1.getSeedTextPath(), Common1.getHistoryPath(), Common1.getShortcutPath()}
            ' File.Delete takes a missing file without error, so Clean can run whether or not each
            ' file was written.
            File.Delete(f)
        Next
    End Sub

    Private Shared Sub Finish(main As F010_Main)
        ' The form is closed first, since closing is what writes the files Clean removes.
        CloseMain(main)
        Clean()
    End Sub

    ''' <summary>
    ''' Answers the next file dialog (Mono shows it as a form, CommonDialog+DialogForm) by typing
    ''' the path into its file name box and clicking its Open/Save button, or Cancel for Nothing;
    ''' Said is the file name the dialog offered.
    ''' </summary>
    Private Shared Function AnswerFileDialog(answerPath As String) As DialogAnswer
        Dim answer As New DialogAnswer()
        AddHandler answer.Timer.Tick,
            Sub()
                ' Each tick looks for a visible form of that type; until one appears, it returns
                ' and the timer keeps polling.
                Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.GetType().Name = "DialogForm" AndAlso x.Visible)
                If f Is Nothing Then Return
                ' The timer is stopped before answering, so one call answers just one dialog.
                answer.Timer.Stop()
                ' The form's owner field leads to the dialog object whose private controls are
                ' used below.
                Dim dialog = GetField(f, "owner")
                Dim nameBox = DirectCast(GetField(dialog, "fileNameComboBox"), ComboBox)
                ' Read before the box is overwritten, so it holds the name the dialog offered.
                answer.Said = nameBox.Text
                If answerPath Is Nothing Then
                    DirectCast(GetField(dialog, "cancelButton"), Button).PerformClick()
                Else
                    nameBox.Text = answerPath
                    DirectCast(GetField(dialog, "openSaveButton"), Button).PerformClick()
                End If
            End Sub
        answer.Timer.Start()
        Return answer
    End Function

    Private Shared Function Toast(main As F010_Main) As ToastForm
        ' The toast is read from a private field, so the same form object can be checked and
        ' watched until it is disposed.
        Return DirectCast(GetField(main, "activeToast"), ToastForm)
    End Function

    <Fact>
    Public Sub J01_StartRestoresWindowLayoutHistoryShortcutsThemeAndFont()
        RunUi(Sub()
                  Dim md = NewFile("last.md", Encoding.UTF8.GetBytes("# last"))
                  ' Keys and values alternate and are read two at a time.
                  Dim keys = {"Left", "30", "Top", "40", "Width", "900", "Height", "700", "Tree.Visible", "0"}
                  For i = 0 To keys.Length - 1 Step 2
                      IniFileUtil.SetIniData(Ini(), "F010_Main", keys(i), keys(i + 1))
                  Next
                  IniFileUtil.SetIniData(Ini(), "Display", "Theme", "Dark")
                  IniFileUtil.SetIniData(Ini(), "Editor", "Font.Name", "DejaVu Sans Mono")
                  IniFileUtil.SetIniData(Ini(), "Editor", "Font.Size", "15")
                  ' The history file holds one path per line; the shortcut file holds one Item
                  ' with the same path.
                  File.WriteAllText(Common1.getHistoryPath(), md)
                  File.WriteAllText(Common1.getShortcutPath(), $"<Shortcuts version=""1.0""><Item name=""memo"" type=""file"" path=""{md}"" /></Shortcuts>")
                  AppThemeUtil.ReadThemeFromIni() ' a new process reads the theme at its first use
                  Dim main = OpenMain()
                  Assert.Equal(New Rectangle(30, 40, 900, 700), main.Bounds)
                  Assert.Equal(">>>", main.BtnTreeView.Text)
                  ' History paths start at index 1 of the list, here and in J02 and J30.
                  Assert.Equal(md, main.CmbHistory.Items(1))
                  Assert.Equal("memo", main.lvwShortcutView.Items(0).Text)
                  ' The editor colour of the Dark theme, with Font.Name and Font.Size taken from
                  ' the Editor section.
                  Assert.Equal(Color.FromArgb(37, 37, 38), main.txtEditor.BackColor)
                  Assert.Equal("DejaVu Sans Mono", main.txtEditor.Font.Name)
                  Assert.Equal(15.0F, main.txtEditor.Font.Size)
                  Finish(main)
                  ' Settings are removed and the theme is re-read so later tests start without
                  ' them.
                  IniFileUtil.DelIniSection(Ini(), "F010_Main")
                  IniFileUtil.DelIniSection(Ini(), "Editor")
                  IniFileUtil.DelIniKey(Ini(), "Display", "Theme")
                  AppThemeUtil.ReadThemeFromIni()
              End Sub)
    End Sub

    <Fact>
    Public Sub J02_TheFirstMdFileNamedOpensAndOtherNamesAreIgnored()
        RunUi(Sub()
                  Dim md = NewFile("a.md", Encoding.UTF8.GetBytes("# a"))
                  Dim main = OpenMain()
                  ' A .txt name and a missing .md come first. Only the last name, an existing .md,
                  ' is opened, added to the history and selected in the tree.
                  OpenFiles(main, md & ".txt", Path.Combine(TempDir(), "gone.md"), md)
                  Assert.Equal("# a", main.txtEditor.Text)
                  Assert.Equal(md, main.CmbHistory.Items(1))
                  Assert.Equal(md, main.TreeView1.SelectedNode?.Tag)
                  Finish(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J03_NewDocumentClearsTheEditorOnlyAfterOk()
        RunUi(Sub()
                  Dim main = OpenMain()
                  main.txtEditor.Text = "keep me"
                  ' Cancel on the confirmation must leave the text; only the OK below clears it.
                  Dim box = AnswerNextDialog(DialogResult.Cancel)
                  main.CloseToolStripMenuItem.PerformClick()
                  Assert.StartsWith("テキストをクリアします。", box.Said)
                  Assert.Equal("keep me", main.txtEditor.Text)
                  AnswerNextDialog(DialogResult.OK)
                  main.CloseToolStripMenuItem.PerformClick()
                  Assert.Equal("", main.txtEditor.Text)
                  Finish(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J01_ASettingsFileStartingWithABlankLineKeepsItsShiftJisText()
        ' The file starts with a blank CRLF line and holds Shift_JIS text. After
        ' RemoveLeadingBlankLine, the value must read back unchanged.
        Dim ini = NewFile("App.ini", Encoding.GetEncoding(932).GetBytes(vbCrLf & "[MD]" & vbCrLf & "FilePath=C:\メモ\a.md" & vbCrLf))
        CallPrivate(GetType(IniFileUtil), "RemoveLeadingBlankLine", ini)
        Assert.Equal("C:\メモ\a.md", IniFileUtil.GetIniData(ini, "MD", "FilePath"))
    End Sub

    <Fact>
    Public Sub J04_OpenMenuOpensTheFileChosenInTheDialog()
        ' A path whose folders are all gone gives the fallback folder, not the drive root.
        Dim fallback = TempDir()
        ' A random folder name ensures that no part of the path exists.
        Assert.Equal(fallback, PathAscender.ResolveValidDirectory("/gone-" & Guid.NewGuid().ToString("N") & "/sub/a.md", fallback))
        RunUi(Sub()
                  Dim md = NewFile("open.md", Encoding.UTF8.GetBytes("# opened"))
                  Dim before = Path.Combine(Path.GetDirectoryName(md), "sub", "before.md")
                  Directory.CreateDirectory(Path.GetDirectoryName(before))
                  File.WriteAllText(before, "# before")
                  Dim main = OpenMain()
                  OpenFiles(main, before) ' the tree selects it; opening another file must not bring it back
                  ' The answer is set up before the click, since the timer acts while the dialog
                  ' is showing.
                  AnswerFileDialog(md)
                  main.OpenToolStripMenuItem.PerformClick()
                  Assert.Equal("# opened", main.txtEditor.Text)
                  Assert.Equal(md, main.CmbHistory.Text)
                  AnswerNextDialog(DialogResult.OK)
                  main.CloseToolStripMenuItem.PerformClick() ' New leaves the history box empty
                  ' Opening the earlier file after New shows that file's own text.
                  AnswerFileDialog(before)
                  main.OpenToolStripMenuItem.PerformClick()
                  Assert.Equal("# before", main.txtEditor.Text)
                  Finish(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J05_SaveWritesTheFileInItsEncodingAndShowsTheToast()
        RunUi(Sub()
                  Dim sjis = Encoding.GetEncoding(932)
                  ' Shift_JIS has no byte-order mark, so the file is exactly the encoded text.
                  ' After "本文" is appended, the file must be saved as those bytes in code page
                  ' 932, with no mark added.
                  Dim md = NewFile("s.md", sjis.GetBytes("見出し" & vbCrLf))
                  Dim main = OpenMain()
                  OpenFiles(main, md)
                  main.txtEditor.AppendText("本文")
                  main.SaveToolStripMenuItem.PerformClick()
                  Assert.Equal(sjis.GetBytes("見出し" & vbCrLf & "本文"), File.ReadAllBytes(md))
                  Assert.True(Toast(main).Visible)
                  ' The toast's first child control carries the message.
                  Assert.Equal("保存しました。", Toast(main).Controls(0).Text)
                  Finish(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub SaveWithoutAFileAsksForAName()
        RunUi(Sub()
                  Dim main = OpenMain()
                  main.txtEditor.Text = "# new"
                  Dim dialog = AnswerFileDialog(Nothing)
                  main.SaveToolStripMenuItem.PerformClick()
                  ' The offered name is "# new" turned into a title as GetSafeFileName does,
                  ' giving new, plus .md.
                  Assert.Equal("new.md", dialog.Said)
                  Finish(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J06_SaveAsOffersANameFromTheTextAndThenTheFilesOwnName()
        RunUi(Sub()
                  Dim target = Path.Combine(TempDir(), "memo.md")
                  Dim main = OpenMain()
                  ' "> intro" comes first, but the heading is taken instead. Its stars are removed
                  ' and the ? is dropped, giving 今日のメモ.
                  main.txtEditor.Text = "> intro" & vbLf & "## 今日の*メモ*?" & vbLf & "body"
                  Dim dialog = AnswerFileDialog(target)
                  main.SaveAsToolStripMenuItem.PerformClick()
                  Assert.Equal("今日のメモ.md", dialog.Said)
                  Assert.Contains("body", File.ReadAllText(target))
                  ' The window title now starts with the saved file's name without its extension.
                  Assert.Equal("memo - " & F010_Main.APP_TITLE, main.Text)
                  dialog = AnswerFileDialog(Nothing)
                  main.SaveAsToolStripMenuItem.PerformClick()
                  ' Once the text has a file, Save As offers that file's name rather than the
                  ' heading.
                  Assert.Equal("memo.md", dialog.Said)
                  Finish(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J09_ClosingKeepsTheFileLayoutAndShortcuts()
        RunUi(Sub()
                  Dim md = NewFile("kept.md", Encoding.UTF8.GetBytes("# kept"))
                  Dim main = OpenMain()
                  OpenFiles(main, md)
                  ' Hiding the editor here is what the Editor.Visible value of 0 checked below
                  ' comes from.
                  main.BtnEditorView.PerformClick()
                  ' A folder shortcut is added straight to the list, for closing to write.
                  ShortcutViewManager.AddOrUpdate(main.lvwShortcutView, "docs", Path.GetDirectoryName(md), "folder", Nothing)
                  CloseMain(main)
                  Assert.Equal(md, IniFileUtil.GetIniData(Ini(), "MD", "FilePath"))
                  Assert.Equal(Path.GetDirectoryName(md), IniFileUtil.GetIniData(Ini(), "MD", "Directory"))
                  Assert.Equal("0", IniFileUtil.GetIniData(Ini(), "F010_Main", "Editor.Visible"))
                  Assert.Contains("name=""docs""", File.ReadAllText(Common1.getShortcutPath()))
                  ' These removals keep the values out of later tests.
                  IniFileUtil.DelIniSection(Ini(), "MD")
                  IniFileUtil.DelIniKey(Ini(), "F010_Main", "Editor.Visible")
                  Clean()
              End Sub)
    End Sub

    ' The last file written by hand with spaces around "=" is replaced on closing, and deleted by the same rule.
    <Fact>
    Public Sub J09_ClosingReplacesALastFileLineWrittenWithSpaces()
        RunUi(Sub()
                  Dim md = NewFile("spaced.md", Encoding.UTF8.GetBytes("# spaced"))
                  Dim main = OpenMain()
                  OpenFiles(main, md)
                  IniFileUtil.DelIniSection(Ini(), "MD")
                  ' The settings file is written back as UTF-16 (Encoding.Unicode) with a new MD
                  ' section whose FilePath line has spaces around "=" and an old value.
                  File.WriteAllText(Ini(), File.ReadAllText(Ini()) & vbLf & "[MD]" & vbLf & "FilePath = " & md & ".old" & vbLf, Encoding.Unicode)
                  CloseMain(main)
                  ' Closing must replace that spaced line with the path of the open file.
                  Assert.Equal(md, IniFileUtil.GetIniData(Ini(), "MD", "FilePath"))
                  ' The spaces are put back so the delete below meets the same spaced form.
                  File.WriteAllText(Ini(), File.ReadAllText(Ini()).Replace("FilePath=", "FilePath = "), Encoding.Unicode)
                  IniFileUtil.DelIniKey(Ini(), "MD", "FilePath")
                  Assert.Equal("", IniFileUtil.GetIniData(Ini(), "MD", "FilePath"))
                  IniFileUtil.DelIniSection(Ini(), "MD")
                  Clean()
              End Sub)
    End Sub

    ' Another instance holds the settings lock past the five seconds closing waits: nothing is saved, and closing ends.
    <Fact>
    Public Sub J09_ClosingWhileAnotherHoldsTheSettingsLockEndsWithoutAnError()
        RunUi(Sub()
                  Dim main = OpenMain()
                  ' held tells this thread that the mutex is taken; release lets the holder give
                  ' it up.
                  Dim held As New Threading.ManualResetEvent(False), release As New Threading.ManualResetEvent(False)
                  Dim holder As New Threading.Thread(Sub()
                                                         ' A Mutex is owned by the thread that took it, so a
                                                         ' separate thread takes and releases it while the UI
                                                         ' thread tries to close.
                                                         Using lock As New Threading.Mutex(False, "Global\MyAppIniMutex")
                                                             lock.WaitOne()
                                                             held.Set()
                                                             release.WaitOne()
                                                             lock.ReleaseMutex()
                                                         End Using
                                                     End Sub)
                  holder.Start()
                  held.WaitOne()
                  Try
                      ' Form1_Closing is called directly with a user close; the test passes if the
                      ' call returns without throwing.
                      CallPrivate(main, "Form1_Closing", main, New FormClosingEventArgs(CloseReason.UserClosing, False))
                  Finally
                      ' Released in Finally so the holder thread ends even when closing throws;
                      ' Join waits for it to finish.
                      release.Set()
                      holder.Join()
                  End Try
                  Finish(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J30_OpenedFilesGoToTheHistoryAndSelectingOneOpensIt()
        RunUi(Sub()
                  Dim a = NewFile("a.md", Encoding.UTF8.GetBytes("# a"))
                  Dim b = NewFile("b.md", Encoding.UTF8.GetBytes("# b"))
                  ' The history file is cleared first, so it holds exactly what these two opens
                  ' write.
                  Clean()
                  Dim main = OpenMain()
                  OpenFiles(main, a)
                  OpenFiles(main, b)
                  ' The file keeps the opening order, oldest first, while the list shows the
                  ' latest file, b, first.
                  Assert.Equal({a, b}, File.ReadAllLines(Common1.getHistoryPath()))
                  Assert.Equal(b, main.CmbHistory.Items(1))
                  ' Choosing a in the list opens it and moves it to the file's last line.
                  main.CmbHistory.SelectedItem = a
                  Assert.Equal("# a", main.txtEditor.Text)
                  Assert.Equal(a, File.ReadAllLines(Common1.getHistoryPath()).Last())
                  Finish(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J36_DroppingMdFilesOnTheWindowOpensThem()
        RunUi(Sub()
                  Dim md = NewFile("drop.md", Encoding.UTF8.GetBytes("# dropped"))
                  Dim main = OpenMain()
                  main.BtnTreeView.PerformClick() ' the editor then lies where the shortcut list is inside its own panel
                  ' A screen point 50 pixels into the editor, where the drop lands.
                  Dim at = main.txtEditor.PointToScreen(New Point(50, 50))
                  Dim files As New DataObject(DataFormats.FileDrop, New String() {md})
                  ' Enter is offered all effects with none chosen; a file list must make it choose
                  ' Copy.
                  Dim enter As New DragEventArgs(files, 0, at.X, at.Y, DragDropEffects.All, DragDropEffects.None)
                  CallPrivate(main, "OnDragEnter", enter)
                  Assert.Equal(DragDropEffects.Copy, enter.Effect)
                  CallPrivate(main, "OnDragDrop", New DragEventArgs(files, 0, at.X, at.Y, DragDropEffects.All, DragDropEffects.Copy))
                  Assert.Equal("# dropped", main.txtEditor.Text)
                  ' Text instead of files leaves the effect at None.
                  Dim text As New DragEventArgs(New DataObject(DataFormats.Text, "x"), 0, at.X, at.Y, DragDropEffects.All, DragDropEffects.None)
                  CallPrivate(main, "OnDragEnter", text)
                  Assert.Equal(DragDropEffects.None, text.Effect)
                  main.BtnTreeView.PerformClick()
                  Finish(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J37_EachEncodingIsDetectedAndShownInTheStatusBar()
        ' Each pair is the status label's text and its encoding. GetPreamble adds a byte-order
        ' mark for the BOM cases and is empty for UTF8Encoding(False) and code pages 932, 51932
        ' and 50220.
        Dim cases = {
            ("UTF-8", New UTF8Encoding(False)), ("UTF-8 (BOM付)", New UTF8Encoding(True)),
            ("UTF-16 LE (BOM付)", Encoding.Unicode), ("UTF-16 BE (BOM付)", Encoding.BigEndianUnicode),
            ("UTF-32 LE (BOM付)", Encoding.UTF32), ("UTF-32 BE (BOM付)", New UTF32Encoding(True, True)),
            ("Shift_JIS", Encoding.GetEncoding(932)), ("EUC-JP", Encoding.GetEncoding(51932)),
            ("ISO-2022-JP", Encoding.GetEncoding(50220))}
        RunUi(Sub()
                  Dim main = OpenMain()
                  For Each c In cases
                      Dim text = "# 日本語の見出し" & vbLf & "かな漢字カナ"
                      Dim md = NewFile("e.md", c.Item2.GetPreamble().Concat(c.Item2.GetBytes(text)).ToArray())
                      ' readMdFile is called directly, reading each case into the same open form.
                      CallPrivate(main, "readMdFile", md)
                      Assert.Equal("ENC:" & c.Item1, main.TslEncoding.Text)
                      ' The file's LF comes back as Environment.NewLine in the editor.
                      Assert.Equal(text.Replace(vbLf, Environment.NewLine), main.txtEditor.Text)
                  Next
                  Finish(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J37_EachLineEndIsReadAsOneBreakAndKeptOnSave()
        RunUi(Sub()
                  Dim main = OpenMain()
                  ' CRLF, LF and CR are tried in turn, each written to its own fresh n.md.
                  For Each eol In {vbCrLf, vbLf, vbCr}
                      Dim md = NewFile("n.md", Encoding.UTF8.GetBytes("a" & eol & "b" & eol))
                      OpenFiles(main, md)
                      Assert.Equal("EOL:" & TextEncodingUtils.GetNewLineName(eol), main.EolStatusLabel.Text)
                      ' The trailing break gives an empty last line, so each break counts once.
                      Assert.Equal({"a", "b", ""}, main.txtEditor.Lines)
                      main.txtEditor.AppendText("c")
                      main.SaveToolStripMenuItem.PerformClick()
                      ' The file is saved with its own break, and "c" is added without one.
                      Assert.Equal("a" & eol & "b" & eol & "c", File.ReadAllText(md))
                  Next
                  Finish(main)
              End Sub)
    End Sub

    <Fact>
    Public Sub J45_TheToastFollowsTheWindowAndClosesByItself()
        RunUi(Sub()
                  Dim main = OpenMain()
                  main.ToastMsgbox("hello")
                  Dim shown = Toast(main)
                  main.Left += 40
                  ' After the window moves 40 pixels, the toast keeps 20 pixels between its right
                  ' edge and the window's right edge.
                  Assert.Equal(main.Right - shown.Width - 20, shown.Left)
                  ' The toast closes itself; the test waits up to 6000 ms for it to be disposed.
                  Assert.True(WaitFor(Function() shown.IsDisposed, 6000), "the toast stayed")
                  Finish(main)
              End Sub)
    End Sub
End Class
