''' <summary>
''' Settings, help and About dialogs, the pane layout, the file tree and the shortcut list.
''' </summary>
Public Class TreeAndDialogJobTests
    ''' <summary>
    ''' The settings dialog is modal, so its body is queued with OnDialog before the menu click; the
    ''' asserts run only after btnOK closes it, and check both the ini and the live window, where
    ''' the "sjis" choice shows as Shift_JIS.
    ''' </summary>
    <Fact>
    Public Sub J10_SettingsOkWritesTheIniAndTheMainWindowFollows()
        WithMain(Sub(main)
                     ' This body runs on a timer tick while the menu click below is still blocked
                     ' in the dialog's modal loop.
                     OnDialog(Of F020_Setting)(Sub(f)
                                                   f.cmbTheme.SelectedItem = "Dark"
                                                   f.numFontSize.Value = 15
                                                   f.cmbEncode.SelectedItem = "sjis"
                                                   f.btnOK.PerformClick()
                                               End Sub)
                     main.SettingToolStripMenuItem.PerformClick()
                     ' The empty default of GetIniData means a missing key fails the comparison
                     ' instead of throwing.
                     Assert.Equal("Dark", IniFileUtil.GetIniData(Ini(), "Display", "Theme", ""))
                     Assert.Equal("15", IniFileUtil.GetIniData(Ini(), "Editor", "Font.Size", ""))
                     Assert.Equal(15.0F, main.txtEditor.Font.Size)
                     ' currentTheme is private, so GetField reads it by reflection, searching base
                     ' types as well.
                     Assert.Equal(AppThemeUtil.AppTheme.Dark, GetField(main, "currentTheme"))
                     Assert.Equal("ENC:Shift_JIS", main.TslEncoding.Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub J11_HelpSaysTheReadmeIsMissingOrThatItCannotBeOpened()
        WithMain(Sub(main)
                     ' The readme path is expected to hold no file at first, so the first click
                     ' shows the missing-file message.
                     Dim pdf = Common1.getReadmePath()
                     ' Registered before the click because the message box is modal; the timer
                     ' clicks OK and records the box text in Said, and Answer adds it to timers so
                     ' WithMain stops it even if no box appears.
                     Dim missing = Answer(DialogResult.OK)
                     main.HelpToolStripMenuItem1.PerformClick()
                     Assert.Equal("ヘルプファイルがありません。", missing.Said)
                     ' Only a PDF header is written; with this stub in place the test expects the
                     ' open-failed message rather than the missing-file one.
                     File.WriteAllText(pdf, "%PDF-1.4")
                     Try
                         Dim failed = Answer(DialogResult.OK)
                         main.HelpToolStripMenuItem1.PerformClick()
                         Assert.Equal("ヘルプファイルのオープンに失敗しました。", failed.Said)
                     Finally
                         ' Deleted in Finally so later tests again find no readme, even when an
                         ' assert above fails.
                         File.Delete(pdf)
                     End Try
                 End Sub)
    End Sub

    <Fact>
    Public Sub J12_AboutShowsVersionAndFrameworkCopiesTheMailAndReportsTheLink()
        WithMain(Sub(main)
                     ' Locals rather than asserts inside the body, since the dialog body runs on a
                     ' timer tick and the values are checked after the modal About dialog has
                     ' closed.
                     Dim version = "", framework = "", linkColor As Color
                     ' The link click below is expected to fail and show a message box, so its
                     ' answer is set up first.
                     Dim linkError = Answer(DialogResult.OK)
                     OnDialog(Of F990_About)(Sub(f)
                                                 version = f.LbllVar.Text
                                                 linkColor = f.lnkVectorPage.LinkColor
                                                 framework = f.LblTargetFremwork.Text
                                                 f.BtToClipboard.PerformClick()
                                                 ' OnLinkClicked is protected, so CallPrivate invokes
                                                 ' it with the first link to act like a mouse click.
                                                 CallPrivate(f.lnkVectorPage, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(f.lnkVectorPage.Links(0)))
                                                 ' Closing the dialog here lets the PerformClick of
                                                 ' the menu item return.
                                                 f.BtOk.PerformClick()
                                             End Sub)
                     main.AboutToolStripMenuItem.PerformClick()
                     Assert.Equal("ver." & GetType(F010_Main).Assembly.GetName().Version.ToString(), version)
                     Assert.Equal("(.NET Framework 4.8)", framework)
                     Assert.Equal(255, linkColor.A) ' Mono draws an empty colour transparent
                     Assert.Equal("viewer.author@mail.example", Clipboard.GetText())
                     ' Only the start of the message is fixed; text after it may differ.
                     Assert.StartsWith("リンクを開けませんでした。", linkError.Said)
                 End Sub)
    End Sub

    <Fact>
    Public Sub J26_PaneButtonsHideAndShowThePanesAndTheLayoutIsKept()
        WithMain(Sub(main)
                     ' Each pane button toggles its pane, so a second click restores it.
                     main.BtnTreeView.PerformClick()
                     Assert.False(main.Panel10.Visible)
                     main.BtnTreeView.PerformClick()
                     Assert.True(main.Panel10.Visible)
                     main.BtnEditorView.PerformClick()
                     Assert.False(main.txtEditor.Visible)
                     main.BtnLeftView.PerformClick()
                     Assert.False(main.Panel6.Visible)
                     ' Closing writes the layout; the reopened window is later closed by WithMain,
                     ' which closes every open main window.
                     CloseMain(main)
                     Dim again = OpenMain()
                     ' Hidden panes read ">>>" and the shown one "<<<": the left and editor panes
                     ' were left hidden, the tree pane shown.
                     Assert.Equal({">>>", "<<<", ">>>"}, {again.BtnLeftView.Text, again.BtnTreeView.Text, again.BtnEditorView.Text})
                     Assert.False(again.Panel6.Visible)
                 End Sub)
    End Sub

    <Fact>
    Public Sub J27_TreeShowsFoldersAndMdFilesOpensTheSelectedOneAndFollowsTheDisk()
        WithMain(Sub(main)
                     Dim dir = TempDir()
                     Directory.CreateDirectory(Path.Combine(dir, "sub"))
                     File.WriteAllText(Path.Combine(dir, "a.md"), "# A")
                     File.WriteAllText(Path.Combine(dir, "b.txt"), "x")
                     ' LoadTreeViewEx is private and roots the tree at the given folder.
                     CallPrivate(main, "LoadTreeViewEx", dir)
                     Dim root = main.TreeView1.Nodes(0)
                     ' Folders come before files and only .md files are listed, so b.txt is absent
                     ' and "sub" precedes "a.md".
                     Assert.Equal({"sub", "a.md"}, root.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                     main.TreeView1.SelectedNode = root.Nodes(1)
                     ' Checked right after the selection with no pumping, so selecting a node
                     ' loads the file within that call.
                     Assert.Equal("# A", main.txtEditor.Text)
                     File.WriteAllText(Path.Combine(dir, "sub", "new.md"), "")
                     ' The new file under sub is picked up from the disk while WaitFor pumps
                     ' messages for up to 15 seconds.
                     Assert.True(WaitFor(Function() root.Nodes(0).Nodes.Count = 1), "the new file did not appear")
                 End Sub)
    End Sub

    <Fact>
    Public Sub J28_MoveUpMakesTheParentFolderTheRoot()
        WithMain(Sub(main)
                     Dim dir = TempDir()
                     Dim subDir = Directory.CreateDirectory(Path.Combine(dir, "sub")).FullName
                     CallPrivate(main, "LoadTreeViewEx", subDir)
                     main.tsbMoveUp.PerformClick()
                     ' The root's Tag holds its folder path; TempDir returns a path without
                     ' trailing separator, so it compares equal.
                     Assert.Equal(dir, main.TreeView1.Nodes(0).Tag)
                     Assert.Equal("sub", main.TreeView1.Nodes(0).Nodes(0).Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub J29_TreeMenuAddsAFavouriteAndMovesAFileAndAFolderToTheTrash()
        WithMain(Sub(main)
                     Dim dir = TempDir(), trash = TempDir()
                     Dim oldXdg = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
                     ' XDG_DATA_HOME is process-wide, so the trash is redirected to a temp folder
                     ' and restored in Finally for later tests in the same process.
                     Environment.SetEnvironmentVariable("XDG_DATA_HOME", trash)
                     Try
                         File.WriteAllText(Path.Combine(dir, "a.md"), "")
                         Directory.CreateDirectory(Path.Combine(dir, "sub"))
                         CallPrivate(main, "LoadTreeViewEx", dir)
                         Dim root = main.TreeView1.Nodes(0)
                         RightClick(main, root)
                         ' The favourite dialog is accepted as proposed, so the shortcut takes the
                         ' root folder's path.
                         OnDialog(Of F031_Edit)(Sub(f) f.btnAccept.PerformClick())
                         main.AddFavoriteToolStripMenuItem.PerformClick()
                         ' Sub-item 2 of a shortcut row is its path.
                         Assert.Equal(dir, main.lvwShortcutView.Items(0).SubItems(2).Text)
                         ' The menu's Closed handler reselects the root (the previous selection) before the Delete click.
                         RightClick(main, root.Nodes(1))
                         Dim ask = Answer(DialogResult.Yes)
                         main.DeleteFileToolStripMenuItem.PerformClick()
                         Assert.Contains("a.md", ask.Said)
                         ' The file lands under Trash/files of the redirected data folder.
                         Assert.True(File.Exists(Path.Combine(trash, "Trash", "files", "a.md")))
                         RightClick(main, root.Nodes(0))
                         ' Only a Yes is needed here; what the box said is not checked.
                         Answer(DialogResult.Yes)
                         main.DeleteFolderToolStripMenuItem.PerformClick()
                         Assert.True(Directory.Exists(Path.Combine(trash, "Trash", "files", "sub")))
                         Assert.False(Directory.Exists(Path.Combine(dir, "sub")))
                     Finally
                         Environment.SetEnvironmentVariable("XDG_DATA_HOME", oldXdg)
                     End Try
                 End Sub)
    End Sub

    <Fact>
    Public Sub J31_ShortcutOpensAFolderInTheTreeAndAFileInTheEditor()
        WithMain(Sub(main)
                     Dim dir = TempDir(), md = Path.Combine(dir, "a.md")
                     File.WriteAllText(md, "# from shortcut")
                     ShortcutViewManager.AddOrUpdate(main.lvwShortcutView, "docs", dir, "folder", "")
                     ShortcutViewManager.AddOrUpdate(main.lvwShortcutView, "a", md, "file", "")
                     ' Rows are added in call order, so index 0 is the folder and index 1 the
                     ' file.
                     main.tsbShortcutOpen.PerformClick() ' nothing selected: nothing opens
                     main.lvwShortcutView.Items(0).Selected = True
                     ' OnMouseDoubleClick is protected, so it is invoked directly to act like a
                     ' double click on the selected folder shortcut, which roots the tree there.
                     CallPrivate(main.lvwShortcutView, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0))
                     Assert.Equal(dir, main.TreeView1.Nodes(0).Tag)
                     main.lvwShortcutView.Items(0).Selected = False
                     main.lvwShortcutView.Items(1).Selected = True
                     ' The file shortcut opens in the editor through the menu instead of the
                     ' double click.
                     main.ShortcutOpenToolStripMenuItem.PerformClick()
                     Assert.Equal("# from shortcut", main.txtEditor.Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub J32_ShortcutAddEditAndDeleteGoThroughTheDialogIntoTheXml()
        WithMain(Sub(main)
                     Dim dir = TempDir()
                     CallPrivate(main, "LoadTreeViewEx", dir)
                     ' The add button takes the selected tree node, here the root folder, as the
                     ' new shortcut's target.
                     main.TreeView1.SelectedNode = main.TreeView1.Nodes(0)
                     OnDialog(Of F031_Edit)(Sub(f) f.btnAccept.PerformClick())
                     main.tsbShortcutAdd.PerformClick()
                     Dim item = main.lvwShortcutView.Items.Cast(Of ListViewItem).Single()
                     ' Sub-items read name, type, path; the proposed name is the folder's own
                     ' name.
                     Assert.Equal({Path.GetFileName(dir), "folder", dir}, item.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))
                     item.Selected = True
                     OnDialog(Of F031_Edit)(Sub(f)
                                                f.txtName.Text = "renamed"
                                                f.btnAccept.PerformClick()
                                            End Sub)
                     main.tsbShortcutEdit.PerformClick()
                     ' The rename reaches the shortcut XML on disk, not just the list.
                     Assert.Contains("name=""renamed""", File.ReadAllText(Common1.getShortcutPath()))
                     ' Deleting asks for confirmation, answered with OK.
                     Answer(DialogResult.OK)
                     main.tsbShortcutDelete.PerformClick()
                     Assert.Empty(main.lvwShortcutView.Items)
                     Assert.DoesNotContain("renamed", File.ReadAllText(Common1.getShortcutPath()))
                 End Sub)
    End Sub

    <Fact>
    Public Sub J32_ShortcutDialogRefusesAnEmptyOrDuplicateNameAndAMissingPath()
        WithMain(Sub(main)
                     ' The existing shortcut gets the same name the dialog will propose, so the
                     ' later duplicate check has something to hit.
                     Dim dir = TempDir(), name = Path.GetFileName(dir) ' the name the dialog proposes
                     ShortcutViewManager.AddOrUpdate(main.lvwShortcutView, name, dir, "folder", "")
                     CallPrivate(main, "LoadTreeViewEx", dir)
                     main.TreeView1.SelectedNode = main.TreeView1.Nodes(0)
                     Dim said As New List(Of String)
                     ' Three refused entries: an empty name, the existing name upper-cased with
                     ' spaces around it, e.g. " APPTEST-ABC " against "apptest-abc", so names are
                     ' compared trimmed and without case, and a folder that does not exist.
                     For Each entry In {({"", dir}), ({" " & name.ToUpper() & " ", dir}), ({"new", dir & "-gone"})}
                         Dim box = Answer(DialogResult.OK)
                         OnDialog(Of F031_Edit)(Sub(f)
                                                    f.txtName.Text = entry(0)
                                                    f.txtPath.Text = entry(1)
                                                    f.btnAccept.PerformClick()
                                                    ' btnAccept shows its message box modally and the
                                                    ' Answer timer closes it, so Said is filled by the
                                                    ' time PerformClick returns; Cancel then closes the
                                                    ' dialog so the next entry starts fresh.
                                                    said.Add(box.Said)
                                                    f.btnCancel.PerformClick()
                                                End Sub)
                         main.tsbShortcutAdd.PerformClick()
                     Next
                     Assert.Contains("名前を指定してください。", said(0))
                     Assert.Contains("この名前は既に登録されています。", said(1))
                     Assert.Contains("パスに指定しているフォルダが存在しません。", said(2))
                     OnDialog(Of F031_Edit)(Sub(f)
                                                f.txtName.Text = "gamma"
                                                f.btnAccept.PerformClick()
                                            End Sub)
                     ' With a new name and the proposed existing path the dialog accepts, and the
                     ' list keeps the old shortcut first and gamma second.
                     main.tsbShortcutAdd.PerformClick()
                     Assert.Equal({name, "gamma"}, main.lvwShortcutView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                 End Sub)
    End Sub

    <Fact>
    Public Sub J33_ShortcutListAddsDroppedFilesAndFoldersAndReordersByDragging()
        WithMain(Sub(main)
                     Dim lvw = main.lvwShortcutView
                     Dim dir = TempDir(), md = Path.Combine(dir, "a.md")
                     File.WriteAllText(md, "")
                     Dim drop As New DataObject(DataFormats.FileDrop, New String() {dir, md})
                     ' DragEnter runs first, as in a real drag, before the drop of the folder and
                     ' the file.
                     CallPrivate(lvw, "OnDragEnter", New DragEventArgs(drop, 0, 0, 0, DragDropEffects.All, DragDropEffects.None))
                     CallPrivate(lvw, "OnDragDrop", New DragEventArgs(drop, 0, 0, 0, DragDropEffects.All, DragDropEffects.Link))
                     ' Dropped paths become rows in drop order, typed by whether each is a folder
                     ' or a file.
                     Assert.Equal({"folder", "file"}, lvw.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
                     ' A point two pixels above the bottom of the second row lies in its lower
                     ' half, so the drop goes after it; moving row 0 there turns folder, file into
                     ' file, folder.
                     Dim below = lvw.PointToScreen(New Point(lvw.Items(1).Bounds.Left + 5, lvw.Items(1).Bounds.Bottom - 2))
                     Dim move As New DataObject(lvw.Items(0))
                     ' DragOver is called before the drop with the same point, as it happens
                     ' during a real drag.
                     CallPrivate(lvw, "OnDragOver", New DragEventArgs(move, 0, below.X, below.Y, DragDropEffects.Move, DragDropEffects.Move))
                     CallPrivate(lvw, "OnDragDrop", New DragEventArgs(move, 0, below.X, below.Y, DragDropEffects.Move, DragDropEffects.Move))
                     Assert.Equal({"file", "folder"}, lvw.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
                     Dim xml = File.ReadAllText(Common1.getShortcutPath())
                     ' The new order is also written to the XML: the file entry now comes first.
                     Assert.True(xml.IndexOf("type=""file""") < xml.IndexOf("type=""folder"""))
                     ' Dropped on itself, on its upper or its lower half, an item stays where it is.
                     For Each onItself In {lvw.PointToScreen(New Point(lvw.Items(1).Bounds.Left + 5, lvw.Items(1).Bounds.Top + 2)),
                                           lvw.PointToScreen(New Point(lvw.Items(0).Bounds.Left + 5, lvw.Items(0).Bounds.Bottom - 2))}
                         ' The dragged item is the row nearest the point, so each drop lands on
                         ' the dragged row itself: the upper half of row 1, then the lower half of
                         ' row 0.
                         Dim dragged As New DataObject(lvw.Items(lvw.InsertionMark.NearestIndex(lvw.PointToClient(onItself))))
                         CallPrivate(lvw, "OnDragOver", New DragEventArgs(dragged, 0, onItself.X, onItself.Y, DragDropEffects.Move, DragDropEffects.Move))
                         CallPrivate(lvw, "OnDragDrop", New DragEventArgs(dragged, 0, onItself.X, onItself.Y, DragDropEffects.Move, DragDropEffects.Move))
                         Assert.Equal({"file", "folder"}, lvw.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
                     Next
                 End Sub)
    End Sub

    <Fact>
    Public Sub J34_ShowInFileManagerAsksExplorerForTheFolderOrTheFile()
        WithMain(Sub(main)
                     Dim dir = TempDir(), md = Path.Combine(dir, "a.md"), log = Path.Combine(dir, "explorer.log")
                     File.WriteAllText(md, "")
                     Dim oldLog = Environment.GetEnvironmentVariable("EXPLORER_STUB_LOG")
                     ' EXPLORER_STUB_LOG names a log that gains one line per call; it is
                     ' process-wide, so it is restored in Finally.
                     Environment.SetEnvironmentVariable("EXPLORER_STUB_LOG", log)
                     Try
                         ShortcutViewManager.AddOrUpdate(main.lvwShortcutView, "docs", dir, "folder", "")
                         ShortcutViewManager.AddOrUpdate(main.lvwShortcutView, "a", md, "file", "")
                         main.lvwShortcutView.Items(0).Selected = True
                         main.OpenExplorerToolStripMenuItem.PerformClick()
                         ' WaitFor polls because the line need not be written by the time
                         ' PerformClick returns.
                         Assert.True(WaitFor(Function() File.Exists(log) AndAlso File.ReadAllLines(log).Length = 1), "explorer was not asked")
                         main.lvwShortcutView.Items(0).Selected = False
                         main.lvwShortcutView.Items(1).Selected = True
                         main.OpenExplorerToolStripMenuItem.PerformClick()
                         Assert.True(WaitFor(Function() File.ReadAllLines(log).Length = 2), "explorer was not asked for the file")
                         ' A folder is passed as its path alone, a file as "/select," followed by
                         ' its path.
                         Assert.Equal({dir, "/select," & md}, File.ReadAllLines(log))
                     Finally
                         Environment.SetEnvironmentVariable("EXPLORER_STUB_LOG", oldLog)
                     End Try
                 End Sub)
    End Sub

    <Fact>
    Public Sub J35_ShortcutListFollowsTheXmlOnDisk()
        WithMain(Sub(main)
                     Dim dir = TempDir()
                     ' Writing the XML directly tests that the list reloads changes made outside
                     ' the program.
                     File.WriteAllText(Common1.getShortcutPath(), $"<Shortcuts version=""1.0""><Item name=""outside"" type=""folder"" path=""{dir}"" /></Shortcuts>")
                     Assert.True(WaitFor(Function() main.lvwShortcutView.Items.Count = 1 AndAlso main.lvwShortcutView.Items(0).Text = "outside"), "the list did not load the xml")
                     File.WriteAllText(Common1.getShortcutPath(), "<Shortcuts version=""1.0""><Item name=""half")
                     Pump(2500) ' an unreadable file leaves the list as it was
                     Assert.Equal("outside", main.lvwShortcutView.Items.Cast(Of ListViewItem).Single().Text)
                     ' Deleting the file empties the list.
                     File.Delete(Common1.getShortcutPath())
                     Assert.True(WaitFor(Function() main.lvwShortcutView.Items.Count = 0), "the list did not clear")
                 End Sub)
    End Sub

    <Fact>
    Public Sub J40_ClosingKeepsTheMainWindowPlaceAndTheShortcutDialogKeepsItsPlace()
        WithMain(Sub(main)
                     Dim dir = TempDir()
                     CallPrivate(main, "LoadTreeViewEx", dir)
                     main.TreeView1.SelectedNode = main.TreeView1.Nodes(0)
                     OnDialog(Of F031_Edit)(Sub(f)
                                                ' The first dialog is moved and cancelled; the
                                                ' second opening is expected to come back at the
                                                ' same spot.
                                                f.Location = New Point(50, 60)
                                                f.btnCancel.PerformClick()
                                            End Sub)
                     main.tsbShortcutAdd.PerformClick()
                     Dim placed As Point
                     OnDialog(Of F031_Edit)(Sub(f)
                                                placed = f.Location
                                                f.btnCancel.PerformClick()
                                            End Sub)
                     main.tsbShortcutAdd.PerformClick()
                     Assert.Equal(New Point(50, 60), placed)
                     ' The main window is moved before closing, and closing writes its place and
                     ' size to the [F010_Main] section.
                     main.Location = New Point(30, 40)
                     Dim size = main.Size
                     CloseMain(main)
                     Assert.Equal({"30", "40", size.Width.ToString(), size.Height.ToString()},
                                  {"Left", "Top", "Width", "Height"}.Select(Function(k) IniFileUtil.GetIniData(Ini(), "F010_Main", k, "")))
                 End Sub)
    End Sub

    ' --- helpers ---

    Private ReadOnly timers As New List(Of Timer)

    ''' <summary>
    ''' Runs the body against a freshly opened main window with no shortcuts, history or scratch
    ''' text, then closes every main window and puts those files and the ini back as they were.
    ''' </summary>
    Private Sub WithMain(body As Action(Of F010_Main))
        RunUi(Sub()
                  ' The ini comes first so Skip(1) below deletes every file but the ini:
                  ' shortcuts, history and scratch text start empty while the test run's settings
                  ' stay.
                  Dim files = {Ini(), Common1.getShortcutPath(), Common1.getHistoryPath(), Common1.getSeedTextPath()}
                  ' Nothing marks a file that did not exist, so the Finally deletes whatever the
                  ' test created in its place.
                  Dim saved = files.Select(Function(p) If(File.Exists(p), File.ReadAllBytes(p), Nothing)).ToArray()
                  For Each p In files.Skip(1)
                      File.Delete(p)
                  Next
                  Try
                      body(OpenMain())
                  Finally
                      ' Stopping the timers keeps a pending dialog answer or driver from acting on
                      ' forms of a later test.
                      timers.ForEach(Sub(t) t.Stop())
                      ' ToList copies the open forms first, since closing one changes
                      ' Application.OpenForms during the loop.
                      For Each m In Application.OpenForms.OfType(Of F010_Main)().ToList()
                          CloseMain(m)
                      Next
                      For i = 0 To files.Length - 1
                          If saved(i) Is Nothing Then File.Delete(files(i)) Else File.WriteAllBytes(files(i), saved(i))
                      Next
                      ' Re-reads the theme from the restored ini, since a test such as J10 may
                      ' have switched it.
                      AppThemeUtil.ReadThemeFromIni()
                  End Try
              End Sub)
    End Sub

    Private Function Answer(result As DialogResult) As DialogAnswer
        ' once is left at True, so the timer answers only the first box it finds.
        Dim a = AnswerNextDialog(result)
        timers.Add(a.Timer)
        Return a
    End Function

    ''' <summary>Drives the program's next dialog of type T (modal: it blocks the test's code) from a timer.</summary>
    Private Sub OnDialog(Of T As Form)(act As Action(Of T))
        ' A Windows Forms timer ticks on the UI thread, including inside a modal dialog's message
        ' loop, which is what lets it drive a dialog the test's code is blocked on.
        Dim timer As New Timer With {.Interval = 50}
        timers.Add(timer)
        AddHandler timer.Tick, Sub()
                                   Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                                   If f Is Nothing Then Return
                                   ' Stopped before act runs, because act can itself pump messages
                                   ' (a message box, a dialog close) and a further tick would
                                   ' otherwise call act a second time.
                                   timer.Stop()
                                   act(f)
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Right-clicks a tree node as the user does (TreeView1_MouseDown opens the menu).</summary>
    Private Sub RightClick(main As F010_Main, node As TreeNode)
        Dim b = node.Bounds
        ' The click lands two pixels in from the node's left edge at half its height, so the hit
        ' test finds that node.
        CallPrivate(main.TreeView1, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, b.Left + 2, b.Top + b.Height \ 2, 0))
    End Sub
End Class
