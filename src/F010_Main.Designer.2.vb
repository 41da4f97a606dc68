Namespace BRALATO
Partial Class F010_Main
    Inherits System.Windows.Forms.Form

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(F010_Main))
        Panel1 = New Panel()
        Panel7 = New Panel()
        CmbHistory = New ComboBox()
        Panel8 = New Panel()
        MenuStrip1 = New MenuStrip()
        FileToolStripMenuItem = New ToolStripMenuItem()
        CloseToolStripMenuItem = New ToolStripMenuItem()
        OpenToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem3 = New ToolStripSeparator()
        SaveToolStripMenuItem = New ToolStripMenuItem()
        SaveAsToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem2 = New ToolStripSeparator()
        PrintToolStripMenuItem = New ToolStripMenuItem()
        OpenBrowserToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem1 = New ToolStripSeparator()
        QuitToolStripMenuItem = New ToolStripMenuItem()
        HelpToolStripMenuItem = New ToolStripMenuItem()
        SettingToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem4 = New ToolStripSeparator()
        HelpToolStripMenuItem1 = New ToolStripMenuItem()
        AboutToolStripMenuItem = New ToolStripMenuItem()
        DebugToolStripMenuItem = New ToolStripMenuItem()
        HtmlAnalysisToolStripMenuItem = New ToolStripMenuItem()
        Panel2 = New Panel()
        Splitter1 = New Splitter()
        Panel4 = New Panel()
        WebView21 = New Microsoft.Web.WebView2.WinForms.WebView2()
        Panel5 = New Panel()
        Panel9 = New Panel()
        Panel12 = New Panel()
        txtEditor = New PasteAwareTextBox()
        BtnEditorView = New Button()
        Splitter2 = New Splitter()
        Panel11 = New Panel()
        Panel10 = New Panel()
        TreeView1 = New TreeView()
        Panel13 = New Panel()
        ToolStrip3 = New ToolStrip()
        tsbMoveUp = New ToolStripButton()
        ToolStripSeparator6 = New ToolStripSeparator()
        Splitter3 = New Splitter()
        pnlShortcut = New Panel()
        lvwShortcutView = New ListView()
        ContextMenuStrip1 = New ContextMenuStrip(components)
        ShortcutOpenToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem5 = New ToolStripSeparator()
        ShortcutAddToolStripMenuItem = New ToolStripMenuItem()
        ShortcutEditToolStripMenuItem = New ToolStripMenuItem()
        ShortcutDeleteToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem6 = New ToolStripSeparator()
        OpenExplorerToolStripMenuItem = New ToolStripMenuItem()
        ToolStrip2 = New ToolStrip()
        tsbShortcutOpen = New ToolStripButton()
        ToolStripSeparator3 = New ToolStripSeparator()
        tsbShortcutAdd = New ToolStripButton()
        tsbShortcutEdit = New ToolStripButton()
        tsbShortcutDelete = New ToolStripButton()
        BtnTreeView = New Button()
        Panel6 = New Panel()
        ToolStrip1 = New ToolStrip()
        TsbClose = New ToolStripButton()
        TsbOpen = New ToolStripButton()
        ToolStripSeparator2 = New ToolStripSeparator()
        TsbSave = New ToolStripButton()
        TsbSaveAs = New ToolStripButton()
        ToolStripSeparator4 = New ToolStripSeparator()
        tsbUndo = New ToolStripButton()
        tsbRedo = New ToolStripButton()
        ToolStripSeparator5 = New ToolStripSeparator()
        tsbSearch = New ToolStripButton()
        tsbReplace = New ToolStripButton()
        ToolStripSeparator1 = New ToolStripSeparator()
        tsbOpenBrowser = New ToolStripButton()
        BtnLeftView = New Button()
        Panel3 = New Panel()
        StatusStrip1 = New StatusStrip()
        TslEncoding = New ToolStripStatusLabel()
        ToolStripStatusLabel1 = New ToolStripStatusLabel()
        TslEOL = New ToolStripStatusLabel()
        ContextMenuStrip2 = New ContextMenuStrip(components)
        SelectAllToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem7 = New ToolStripSeparator()
        CopyToolStripMenuItem = New ToolStripMenuItem()
        CutToolStripMenuItem = New ToolStripMenuItem()
        DeleteToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem8 = New ToolStripSeparator()
        PasteToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem9 = New ToolStripSeparator()
        UndoToolStripMenuItem = New ToolStripMenuItem()
        RedoToolStripMenuItem = New ToolStripMenuItem()
        SaveButtonTimer = New Timer(components)
        ShortcutViewTimer = New Timer(components)
        Panel1.SuspendLayout()
        Panel7.SuspendLayout()
        Panel8.SuspendLayout()
        MenuStrip1.SuspendLayout()
        Panel2.SuspendLayout()
        Panel4.SuspendLayout()
        CType(WebView21, System.ComponentModel.ISupportInitialize).BeginInit()
        Panel5.SuspendLayout()
        Panel9.SuspendLayout()
        Panel12.SuspendLayout()
        Panel11.SuspendLayout()
        Panel10.SuspendLayout()
        Panel13.SuspendLayout()
        ToolStrip3.SuspendLayout()
        pnlShortcut.SuspendLayout()
        ContextMenuStrip1.SuspendLayout()
        ToolStrip2.SuspendLayout()
        Panel6.SuspendLayout()
        ToolStrip1.SuspendLayout()
        Panel3.SuspendLayout()
        StatusStrip1.SuspendLayout()
        ContextMenuStrip2.SuspendLayout()
        SuspendLayout()
        ' 
        ' Panel1
        ' 
        Panel1.Controls.Add(Panel7)
        Panel1.Controls.Add(Panel8)
        Panel1.Dock = DockStyle.Top
        Panel1.Location = New Point(0, 0)
        Panel1.Margin = New Padding(3, 2, 3, 2)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(636, 39)
        Panel1.TabIndex = 0
        ' 
        ' Panel7
        ' 
        Panel7.Controls.Add(CmbHistory)
        Panel7.Dock = DockStyle.Fill
        Panel7.Location = New Point(300, 0)
        Panel7.Name = "Panel7"
        Panel7.Size = New Size(336, 39)
        Panel7.TabIndex = 1
        ' 
        ' CmbHistory
        ' 
        CmbHistory.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        CmbHistory.FormattingEnabled = True
        CmbHistory.Location = New Point(6, 7)
        CmbHistory.Name = "CmbHistory"
        CmbHistory.Size = New Size(318, 26)
        CmbHistory.TabIndex = 0
        ' 
        ' Panel8
        ' 
        Panel8.Controls.Add(MenuStrip1)
        Panel8.Dock = DockStyle.Left
        Panel8.Location = New Point(0, 0)
        Panel8.Name = "Panel8"
        Panel8.Size = New Size(300, 39)
        Panel8.TabIndex = 1
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.Dock = DockStyle.Fill
        MenuStrip1.ImageScalingSize = New Size(24, 24)
        MenuStrip1.Items.AddRange(New ToolStripItem() {FileToolStripMenuItem, HelpToolStripMenuItem, DebugToolStripMenuItem})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Padding = New Padding(5, 1, 0, 1)
        MenuStrip1.Size = New Size(300, 39)
        MenuStrip1.TabIndex = 0
        MenuStrip1.Text = "MenuStrip1"
        ' 
        ' FileToolStripMenuItem
        ' 
        FileToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {CloseToolStripMenuItem, OpenToolStripMenuItem, ToolStripMenuItem3, SaveToolStripMenuItem, SaveAsToolStripMenuItem, ToolStripMenuItem2, PrintToolStripMenuItem, OpenBrowserToolStripMenuItem, ToolStripMenuItem1, QuitToolStripMenuItem})
        FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        FileToolStripMenuItem.Size = New Size(54, 37)
        FileToolStripMenuItem.Text = "File"
        ' 
        ' CloseToolStripMenuItem
        ' 
        CloseToolStripMenuItem.Name = "CloseToolStripMenuItem"
        CloseToolStripMenuItem.Size = New Size(221, 34)
        CloseToolStripMenuItem.Text = "Close"
        ' 
        ' OpenToolStripMenuItem
        ' 
        OpenToolStripMenuItem.Name = "OpenToolStripMenuItem"
        OpenToolStripMenuItem.Size = New Size(221, 34)
        OpenToolStripMenuItem.Text = "Open"
        ' 
        ' ToolStripMenuItem3
        ' 
        ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        ToolStripMenuItem3.Size = New Size(218, 6)
        ' 
        ' SaveToolStripMenuItem
        ' 
        SaveToolStripMenuItem.Name = "SaveToolStripMenuItem"
        SaveToolStripMenuItem.Size = New Size(221, 34)
        SaveToolStripMenuItem.Text = "Save"
        ' 
        ' SaveAsToolStripMenuItem
        ' 
        SaveAsToolStripMenuItem.Name = "SaveAsToolStripMenuItem"
        SaveAsToolStripMenuItem.Size = New Size(221, 34)
        SaveAsToolStripMenuItem.Text = "SaveAs"
        ' 
        ' ToolStripMenuItem2
        ' 
        ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        ToolStripMenuItem2.Size = New Size(218, 6)
        ' 
        ' PrintToolStripMenuItem
        ' 
        PrintToolStripMenuItem.Name = "PrintToolStripMenuItem"
        PrintToolStripMenuItem.Size = New Size(221, 34)
        PrintToolStripMenuItem.Text = "Print"
        ' 
        ' OpenBrowserToolStripMenuItem
        ' 
        OpenBrowserToolStripMenuItem.Name = "OpenBrowserToolStripMenuItem"
        OpenBrowserToolStripMenuItem.Size = New Size(221, 34)
        OpenBrowserToolStripMenuItem.Text = "OpenBrowser"
        ' 
        ' ToolStripMenuItem1
        ' 
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(218, 6)
        ' 
        ' QuitToolStripMenuItem
        ' 
        QuitToolStripMenuItem.Name = "QuitToolStripMenuItem"
        QuitToolStripMenuItem.Size = New Size(221, 34)
        QuitToolStripMenuItem.Text = "Quit"
        ' 
        ' HelpToolStripMenuItem
        ' 
        HelpToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {SettingToolStripMenuItem, ToolStripMenuItem4, HelpToolStripMenuItem1, AboutToolStripMenuItem})
        HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        HelpToolStripMenuItem.Size = New Size(65, 37)
        HelpToolStripMenuItem.Text = "Help"
        ' 
        ' SettingToolStripMenuItem
        ' 
        SettingToolStripMenuItem.Name = "SettingToolStripMenuItem"
        SettingToolStripMenuItem.Size = New Size(170, 34)
        SettingToolStripMenuItem.Text = "Setting"
        ' 
        ' ToolStripMenuItem4
        ' 
        ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        ToolStripMenuItem4.Size = New Size(167, 6)
        ' 
        ' HelpToolStripMenuItem1
        ' 
        HelpToolStripMenuItem1.Name = "HelpToolStripMenuItem1"
        HelpToolStripMenuItem1.Size = New Size(170, 34)
        HelpToolStripMenuItem1.Text = "Help"
        ' 
        ' AboutToolStripMenuItem
        ' 
        AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        AboutToolStripMenuItem.Size = New Size(170, 34)
        AboutToolStripMenuItem.Text = "About"
        ' 
        ' DebugToolStripMenuItem
        ' 
        DebugToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {HtmlAnalysisToolStripMenuItem})
        DebugToolStripMenuItem.Name = "DebugToolStripMenuItem"
        DebugToolStripMenuItem.Size = New Size(82, 37)
        DebugToolStripMenuItem.Text = "Debug"
        ' 
        ' HtmlAnalysisToolStripMenuItem
        ' 
        HtmlAnalysisToolStripMenuItem.Name = "HtmlAnalysisToolStripMenuItem"
        HtmlAnalysisToolStripMenuItem.Size = New Size(217, 34)
        HtmlAnalysisToolStripMenuItem.Text = "HtmlAnalysis"
        ' 
        ' Panel2
        ' 
        Panel2.Controls.Add(Splitter1)
        Panel2.Controls.Add(Panel4)
        Panel2.Controls.Add(Panel5)
        Panel2.Dock = DockStyle.Fill
        Panel2.Location = New Point(0, 39)
        Panel2.Margin = New Padding(3, 2, 3, 2)
        Panel2.Name = "Panel2"
        Panel2.Size = New Size(636, 365)
        Panel2.TabIndex = 1
        ' 
        ' Splitter1
        ' 
        Splitter1.Location = New Point(436, 0)
        Splitter1.Margin = New Padding(3, 2, 3, 2)
        Splitter1.Name = "Splitter1"
        Splitter1.Size = New Size(4, 365)
        Splitter1.TabIndex = 2
        Splitter1.TabStop = False
        ' 
        ' Panel4
        ' 
        Panel4.Controls.Add(WebView21)
        Panel4.Dock = DockStyle.Fill
        Panel4.Location = New Point(436, 0)
        Panel4.Margin = New Padding(3, 2, 3, 2)
        Panel4.Name = "Panel4"
        Panel4.Size = New Size(200, 365)
        Panel4.TabIndex = 1
        ' 
        ' WebView21
        ' 
        WebView21.AllowExternalDrop = True
        WebView21.CreationProperties = Nothing
        WebView21.DefaultBackgroundColor = Color.White
        WebView21.Dock = DockStyle.Fill
        WebView21.Location = New Point(0, 0)
        WebView21.Margin = New Padding(3, 2, 3, 2)
        WebView21.Name = "WebView21"
        WebView21.Size = New Size(200, 365)
        WebView21.TabIndex = 0
        WebView21.ZoomFactor = 1R
        ' 
        ' Panel5
        ' 
        Panel5.Controls.Add(Panel9)
        Panel5.Controls.Add(BtnLeftView)
        Panel5.Dock = DockStyle.Left
        Panel5.Location = New Point(0, 0)
        Panel5.Margin = New Padding(3, 2, 3, 2)
        Panel5.Name = "Panel5"
        Panel5.Size = New Size(436, 365)
        Panel5.TabIndex = 0
        ' 
        ' Panel9
        ' 
        Panel9.Controls.Add(Panel12)
        Panel9.Controls.Add(Panel6)
        Panel9.Dock = DockStyle.Fill
        Panel9.Location = New Point(0, 0)
        Panel9.Name = "Panel9"
        Panel9.Size = New Size(419, 365)
        Panel9.TabIndex = 3
        ' 
        ' Panel12
        ' 
        Panel12.Controls.Add(txtEditor)
        Panel12.Controls.Add(BtnEditorView)
        Panel12.Controls.Add(Splitter2)
        Panel12.Controls.Add(Panel11)
        Panel12.Dock = DockStyle.Fill
        Panel12.Location = New Point(0, 63)
        Panel12.Name = "Panel12"
        Panel12.Size = New Size(419, 302)
        Panel12.TabIndex = 5
        ' 
        ' txtEditor
        ' 
        txtEditor.Location = New Point(231, 120)
        txtEditor.Multiline = True
        txtEditor.Name = "txtEditor"
        txtEditor.ScrollBars = ScrollBars.Both
        txtEditor.Size = New Size(122, 91)
        txtEditor.TabIndex = 7
        txtEditor.WordWrap = False
        ' 
        ' BtnEditorView
        ' 
        BtnEditorView.Dock = DockStyle.Right
        BtnEditorView.Location = New Point(402, 0)
        BtnEditorView.Name = "BtnEditorView"
        BtnEditorView.Size = New Size(17, 302)
        BtnEditorView.TabIndex = 6
        BtnEditorView.Text = "<<<"
        BtnEditorView.UseVisualStyleBackColor = True
        ' 
        ' Splitter2
        ' 
        Splitter2.Location = New Point(221, 0)
        Splitter2.Name = "Splitter2"
        Splitter2.Size = New Size(4, 302)
        Splitter2.TabIndex = 5
        Splitter2.TabStop = False
        ' 
        ' Panel11
        ' 
        Panel11.Controls.Add(Panel10)
        Panel11.Controls.Add(BtnTreeView)
        Panel11.Dock = DockStyle.Left
        Panel11.Location = New Point(0, 0)
        Panel11.Name = "Panel11"
        Panel11.Size = New Size(221, 302)
        Panel11.TabIndex = 4
        ' 
        ' Panel10
        ' 
        Panel10.Controls.Add(TreeView1)
        Panel10.Controls.Add(Panel13)
        Panel10.Controls.Add(Splitter3)
        Panel10.Controls.Add(pnlShortcut)
        Panel10.Dock = DockStyle.Fill
        Panel10.Location = New Point(0, 0)
        Panel10.Name = "Panel10"
        Panel10.Size = New Size(204, 302)
        Panel10.TabIndex = 2
        ' 
        ' TreeView1
        ' 
        TreeView1.Dock = DockStyle.Fill
        TreeView1.Location = New Point(0, 46)
        TreeView1.Name = "TreeView1"
        TreeView1.Size = New Size(204, 102)
        TreeView1.TabIndex = 1
        ' 
        ' Panel13
        ' 
        Panel13.Controls.Add(ToolStrip3)
        Panel13.Dock = DockStyle.Top
        Panel13.Location = New Point(0, 0)
        Panel13.Name = "Panel13"
        Panel13.Size = New Size(204, 46)
        Panel13.TabIndex = 4
        ' 
        ' ToolStrip3
        ' 
        ToolStrip3.ImageScalingSize = New Size(24, 24)
        ToolStrip3.Items.AddRange(New ToolStripItem() {tsbMoveUp, ToolStripSeparator6})
        ToolStrip3.Location = New Point(0, 0)
        ToolStrip3.Name = "ToolStrip3"
        ToolStrip3.Size = New Size(204, 33)
        ToolStrip3.TabIndex = 0
        ToolStrip3.Text = "ToolStrip3"
        ' 
        ' tsbMoveUp
        ' 
        tsbMoveUp.DisplayStyle = ToolStripItemDisplayStyle.Image
        tsbMoveUp.Image = CType(resources.GetObject("tsbMoveUp.Image"), Image)
        tsbMoveUp.ImageTransparentColor = Color.Magenta
        tsbMoveUp.Name = "tsbMoveUp"
        tsbMoveUp.Size = New Size(34, 28)
        tsbMoveUp.Text = "ToolStripButton1"
        ' 
        ' ToolStripSeparator6
        ' 
        ToolStripSeparator6.Name = "ToolStripSeparator6"
        ToolStripSeparator6.Size = New Size(6, 33)
        ' 
        ' Splitter3
        ' 
        Splitter3.Dock = DockStyle.Bottom
        Splitter3.Location = New Point(0, 148)
        Splitter3.Name = "Splitter3"
        Splitter3.Size = New Size(204, 4)
        Splitter3.TabIndex = 3
        Splitter3.TabStop = False
        ' 
        ' pnlShortcut
        ' 
        pnlShortcut.Controls.Add(lvwShortcutView)
        pnlShortcut.Controls.Add(ToolStrip2)
        pnlShortcut.Dock = DockStyle.Bottom
        pnlShortcut.Location = New Point(0, 152)
        pnlShortcut.Name = "pnlShortcut"
        pnlShortcut.Size = New Size(204, 150)
        pnlShortcut.TabIndex = 2
        ' 
        ' lvwShortcutView
        ' 
        lvwShortcutView.ContextMenuStrip = ContextMenuStrip1
        lvwShortcutView.Location = New Point(33, 47)
        lvwShortcutView.Name = "lvwShortcutView"
        lvwShortcutView.Size = New Size(53, 45)
        lvwShortcutView.TabIndex = 0
        lvwShortcutView.UseCompatibleStateImageBehavior = False
        ' 
        ' ContextMenuStrip1
        ' 
        ContextMenuStrip1.ImageScalingSize = New Size(24, 24)
        ContextMenuStrip1.Items.AddRange(New ToolStripItem() {ShortcutOpenToolStripMenuItem, ToolStripMenuItem5, ShortcutAddToolStripMenuItem, ShortcutEditToolStripMenuItem, ShortcutDeleteToolStripMenuItem, ToolStripMenuItem6, OpenExplorerToolStripMenuItem})
        ContextMenuStrip1.Name = "ContextMenuStrip1"
        ContextMenuStrip1.Size = New Size(202, 176)
        ' 
        ' ShortcutOpenToolStripMenuItem
        ' 
        ShortcutOpenToolStripMenuItem.Name = "ShortcutOpenToolStripMenuItem"
        ShortcutOpenToolStripMenuItem.Size = New Size(201, 32)
        ShortcutOpenToolStripMenuItem.Text = "ShortcutOpen"
        ' 
        ' ToolStripMenuItem5
        ' 
        ToolStripMenuItem5.Name = "ToolStripMenuItem5"
        ToolStripMenuItem5.Size = New Size(198, 6)
        ' 
        ' ShortcutAddToolStripMenuItem
        ' 
        ShortcutAddToolStripMenuItem.Name = "ShortcutAddToolStripMenuItem"
        ShortcutAddToolStripMenuItem.Size = New Size(201, 32)
        ShortcutAddToolStripMenuItem.Text = "ShortcutAdd"
        ' 
        ' ShortcutEditToolStripMenuItem
        ' 
        ShortcutEditToolStripMenuItem.Name = "ShortcutEditToolStripMenuItem"
        ShortcutEditToolStripMenuItem.Size = New Size(201, 32)
        ShortcutEditToolStripMenuItem.Text = "ShortcutEdit"
        ' 
        ' ShortcutDeleteToolStripMenuItem
        ' 
        ShortcutDeleteToolStripMenuItem.Name = "ShortcutDeleteToolStripMenuItem"
        ShortcutDeleteToolStripMenuItem.Size = New Size(201, 32)
        ShortcutDeleteToolStripMenuItem.Text = "ShortcutDelete"
        ' 
        ' ToolStripMenuItem6
        ' 
        ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        ToolStripMenuItem6.Size = New Size(198, 6)
        ' 
        ' OpenExplorerToolStripMenuItem
        ' 
        OpenExplorerToolStripMenuItem.Name = "OpenExplorerToolStripMenuItem"
        OpenExplorerToolStripMenuItem.Size = New Size(201, 32)
        OpenExplorerToolStripMenuItem.Text = "OpenExplorer"
        ' 
        ' ToolStrip2
        ' 
        ToolStrip2.ImageScalingSize = New Size(24, 24)
        ToolStrip2.Items.AddRange(New ToolStripItem() {tsbShortcutOpen, ToolStripSeparator3, tsbShortcutAdd, tsbShortcutEdit, tsbShortcutDelete})
        ToolStrip2.Location = New Point(0, 0)
        ToolStrip2.Name = "ToolStrip2"
        ToolStrip2.Size = New Size(204, 33)
        ToolStrip2.TabIndex = 1
        ToolStrip2.Text = "ToolStrip2"
        ' 
        ' tsbShortcutOpen
        ' 
        tsbShortcutOpen.DisplayStyle = ToolStripItemDisplayStyle.Image
        tsbShortcutOpen.Image = CType(resources.GetObject("tsbShortcutOpen.Image"), Image)
        tsbShortcutOpen.ImageTransparentColor = Color.Magenta
        tsbShortcutOpen.Name = "tsbShortcutOpen"
        tsbShortcutOpen.Size = New Size(34, 28)
        tsbShortcutOpen.Text = "ToolStripButton1"
        ' 
        ' ToolStripSeparator3
        ' 
        ToolStripSeparator3.Name = "ToolStripSeparator3"
        ToolStripSeparator3.Size = New Size(6, 33)
        ' 
        ' tsbShortcutAdd
        ' 
        tsbShortcutAdd.DisplayStyle = ToolStripItemDisplayStyle.Image
        tsbShortcutAdd.Image = CType(resources.GetObject("tsbShortcutAdd.Image"), Image)
        tsbShortcutAdd.ImageTransparentColor = Color.Magenta
        tsbShortcutAdd.Name = "tsbShortcutAdd"
        tsbShortcutAdd.Size = New Size(34, 28)
        tsbShortcutAdd.Text = "ToolStripButton1"
        ' 
        ' tsbShortcutEdit
        ' 
        tsbShortcutEdit.DisplayStyle = ToolStripItemDisplayStyle.Image
        tsbShortcutEdit.Image = CType(resources.GetObject("tsbShortcutEdit.Image"), Image)
        tsbShortcutEdit.ImageTransparentColor = Color.Magenta
        tsbShortcutEdit.Name = "tsbShortcutEdit"
        tsbShortcutEdit.Size = New Size(34, 28)
        tsbShortcutEdit.Text = "ToolStripButton2"
        ' 
        ' tsbShortcutDelete
        ' 
        tsbShortcutDelete.DisplayStyle = ToolStripItemDisplayStyle.Image
        tsbShortcutDelete.Image = CType(resources.GetObject("tsbShortcutDelete.Image"), Image)
        tsbShortcutDelete.ImageTransparentColor = Color.Magenta
        tsbShortcutDelete.Name = "tsbShortcutDelete"
        tsbShortcutDelete.Size = New Size(34, 28)
        tsbShortcutDelete.Text = "ToolStripButton3"
        ' 
        ' BtnTreeView
        ' 
        BtnTreeView.Dock = DockStyle.Right
        BtnTreeView.Location = New Point(204, 0)
        BtnTreeView.Name = "BtnTreeView"
        BtnTreeView.Size = New Size(17, 302)
        BtnTreeView.TabIndex = 0
        BtnTreeView.Text = "<<<"
        BtnTreeView.UseVisualStyleBackColor = True
        ' 
        ' Panel6
        ' 
        Panel6.Controls.Add(ToolStrip1)
        Panel6.Dock = DockStyle.Top
        Panel6.Location = New Point(0, 0)
        Panel6.Name = "Panel6"
        Panel6.Size = New Size(419, 63)
        Panel6.TabIndex = 1
        ' 
        ' ToolStrip1
        ' 
        ToolStrip1.ImageScalingSize = New Size(24, 24)
        ToolStrip1.Items.AddRange(New ToolStripItem() {TsbClose, TsbOpen, ToolStripSeparator2, TsbSave, TsbSaveAs, ToolStripSeparator4, tsbUndo, tsbRedo, ToolStripSeparator5, tsbSearch, tsbReplace, ToolStripSeparator1, tsbOpenBrowser})
        ToolStrip1.Location = New Point(0, 0)
        ToolStrip1.Name = "ToolStrip1"
        ToolStrip1.Size = New Size(419, 33)
        ToolStrip1.TabIndex = 0
        ToolStrip1.Text = "ToolStrip1"
        ' 
        ' TsbClose
        ' 
        TsbClose.DisplayStyle = ToolStripItemDisplayStyle.Image
        TsbClose.Image = CType(resources.GetObject("TsbClose.Image"), Image)
        TsbClose.ImageTransparentColor = Color.Magenta
        TsbClose.Name = "TsbClose"
        TsbClose.Size = New Size(34, 28)
        TsbClose.Text = "ToolStripButton1"
        ' 
        ' TsbOpen
        ' 
        TsbOpen.DisplayStyle = ToolStripItemDisplayStyle.Image
        TsbOpen.Image = CType(resources.GetObject("TsbOpen.Image"), Image)
        TsbOpen.ImageTransparentColor = Color.Magenta
        TsbOpen.Name = "TsbOpen"
        TsbOpen.Size = New Size(34, 28)
        TsbOpen.Text = "ToolStripButton1"
        ' 
        ' ToolStripSeparator2
        ' 
        ToolStripSeparator2.Name = "ToolStripSeparator2"
        ToolStripSeparator2.Size = New Size(6, 33)
        ' 
        ' TsbSave
        ' 
        TsbSave.DisplayStyle = ToolStripItemDisplayStyle.Image
        TsbSave.Image = CType(resources.GetObject("TsbSave.Image"), Image)
        TsbSave.ImageTransparentColor = Color.Magenta
        TsbSave.Name = "TsbSave"
        TsbSave.Size = New Size(34, 28)
        TsbSave.Text = "ToolStripButton1"
        ' 
        ' TsbSaveAs
        ' 
        TsbSaveAs.DisplayStyle = ToolStripItemDisplayStyle.Image
        TsbSaveAs.Image = CType(resources.GetObject("TsbSaveAs.Image"), Image)
        TsbSaveAs.ImageTransparentColor = Color.Magenta
        TsbSaveAs.Name = "TsbSaveAs"
        TsbSaveAs.Size = New Size(34, 28)
        TsbSaveAs.Text = "ToolStripButton1"
        ' 
        ' ToolStripSeparator4
        ' 
        ToolStripSeparator4.Name = "ToolStripSeparator4"
        ToolStripSeparator4.Size = New Size(6, 33)
        ' 
        ' tsbUndo
        ' 
        tsbUndo.DisplayStyle = ToolStripItemDisplayStyle.Image
        tsbUndo.Image = CType(resources.GetObject("tsbUndo.Image"), Image)
        tsbUndo.ImageTransparentColor = Color.Magenta
        tsbUndo.Name = "tsbUndo"
        tsbUndo.Size = New Size(34, 28)
        tsbUndo.Text = "ToolStripButton1"
        ' 
        ' tsbRedo
        ' 
        tsbRedo.DisplayStyle = ToolStripItemDisplayStyle.Image
        tsbRedo.Image = CType(resources.GetObject("tsbRedo.Image"), Image)
        tsbRedo.ImageTransparentColor = Color.Magenta
        tsbRedo.Name = "tsbRedo"
        tsbRedo.Size = New Size(34, 28)
        tsbRedo.Text = "ToolStripButton2"
        ' 
        ' ToolStripSeparator5
        ' 
        ToolStripSeparator5.Name = "ToolStripSeparator5"
        ToolStripSeparator5.Size = New Size(6, 33)
        ' 
        ' tsbSearch
        ' 
        tsbSearch.DisplayStyle = ToolStripItemDisplayStyle.Image
        tsbSearch.Image = CType(resources.GetObject("tsbSearch.Image"), Image)
        tsbSearch.ImageTransparentColor = Color.Magenta
        tsbSearch.Name = "tsbSearch"
        tsbSearch.Size = New Size(34, 28)
        tsbSearch.Text = "ToolStripButton1"
        ' 
        ' tsbReplace
        ' 
        tsbReplace.DisplayStyle = ToolStripItemDisplayStyle.Image
        tsbReplace.Image = CType(resources.GetObject("tsbReplace.Image"), Image)
        tsbReplace.ImageTransparentColor = Color.Magenta
        tsbReplace.Name = "tsbReplace"
        tsbReplace.Size = New Size(34, 28)
        tsbReplace.Text = "ToolStripButton2"
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New Size(6, 33)
        ' 
        ' tsbOpenBrowser
        ' 
        tsbOpenBrowser.DisplayStyle = ToolStripItemDisplayStyle.Image
        tsbOpenBrowser.Image = CType(resources.GetObject("tsbOpenBrowser.Image"), Image)
        tsbOpenBrowser.ImageTransparentColor = Color.Magenta
        tsbOpenBrowser.Name = "tsbOpenBrowser"
        tsbOpenBrowser.Size = New Size(34, 28)
        tsbOpenBrowser.Text = "ToolStripButton1"
        ' 
        ' BtnLeftView
        ' 
        BtnLeftView.Dock = DockStyle.Right
        BtnLeftView.Location = New Point(419, 0)
        BtnLeftView.Name = "BtnLeftView"
        BtnLeftView.Size = New Size(17, 365)
        BtnLeftView.TabIndex = 1
        BtnLeftView.Text = "<<<"
        BtnLeftView.UseVisualStyleBackColor = True
        ' 
        ' Panel3
        ' 
        Panel3.Controls.Add(StatusStrip1)
        Panel3.Dock = DockStyle.Bottom
        Panel3.Location = New Point(0, 404)
        Panel3.Margin = New Padding(3, 2, 3, 2)
        Panel3.Name = "Panel3"
        Panel3.Size = New Size(636, 27)
        Panel3.TabIndex = 2
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.ImageScalingSize = New Size(24, 24)
        StatusStrip1.Items.AddRange(New ToolStripItem() {TslEncoding, ToolStripStatusLabel1, TslEOL})
        StatusStrip1.Location = New Point(0, -5)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Size = New Size(636, 32)
        StatusStrip1.TabIndex = 0
        StatusStrip1.Text = "StatusStrip1"
        ' 
        ' TslEncoding
        ' 
        TslEncoding.Name = "TslEncoding"
        TslEncoding.Size = New Size(86, 25)
        TslEncoding.Text = "Encoding"
        ' 
        ' ToolStripStatusLabel1
        ' 
        ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        ToolStripStatusLabel1.Size = New Size(19, 25)
        ToolStripStatusLabel1.Text = "/"
        ' 
        ' TslEOL
        ' 
        TslEOL.Name = "TslEOL"
        TslEOL.Size = New Size(43, 25)
        TslEOL.Text = "EOL"
        ' 
        ' ContextMenuStrip2
        ' 
        ContextMenuStrip2.ImageScalingSize = New Size(24, 24)
        ContextMenuStrip2.Items.AddRange(New ToolStripItem() {SelectAllToolStripMenuItem, ToolStripMenuItem7, CopyToolStripMenuItem, CutToolStripMenuItem, DeleteToolStripMenuItem, ToolStripMenuItem8, PasteToolStripMenuItem, ToolStripMenuItem9, UndoToolStripMenuItem, RedoToolStripMenuItem})
        ContextMenuStrip2.Name = "ContextMenuStrip2"
        ContextMenuStrip2.Size = New Size(151, 246)
        ' 
        ' SelectAllToolStripMenuItem
        ' 
        SelectAllToolStripMenuItem.Name = "SelectAllToolStripMenuItem"
        SelectAllToolStripMenuItem.Size = New Size(150, 32)
        SelectAllToolStripMenuItem.Text = "SelectAll"
        ' 
        ' ToolStripMenuItem7
        ' 
        ToolStripMenuItem7.Name = "ToolStripMenuItem7"
        ToolStripMenuItem7.Size = New Size(147, 6)
        ' 
        ' CopyToolStripMenuItem
        ' 
        CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        CopyToolStripMenuItem.Size = New Size(150, 32)
        CopyToolStripMenuItem.Text = "Copy"
        ' 
        ' CutToolStripMenuItem
        ' 
        CutToolStripMenuItem.Name = "CutToolStripMenuItem"
        CutToolStripMenuItem.Size = New Size(150, 32)
        CutToolStripMenuItem.Text = "Cut"
        ' 
        ' DeleteToolStripMenuItem
        ' 
        DeleteToolStripMenuItem.Name = "DeleteToolStripMenuItem"
        DeleteToolStripMenuItem.Size = New Size(150, 32)
        DeleteToolStripMenuItem.Text = "Delete"
        ' 
        ' ToolStripMenuItem8
        ' 
        ToolStripMenuItem8.Name = "ToolStripMenuItem8"
        ToolStripMenuItem8.Size = New Size(147, 6)
        ' 
        ' PasteToolStripMenuItem
        ' 
        PasteToolStripMenuItem.Name = "PasteToolStripMenuItem"
        PasteToolStripMenuItem.Size = New Size(150, 32)
        PasteToolStripMenuItem.Text = "Paste"
        ' 
        ' ToolStripMenuItem9
        ' 
        ToolStripMenuItem9.Name = "ToolStripMenuItem9"
        ToolStripMenuItem9.Size = New Size(147, 6)
        ' 
        ' UndoToolStripMenuItem
        ' 
        UndoToolStripMenuItem.Name = "UndoToolStripMenuItem"
        UndoToolStripMenuItem.Size = New Size(150, 32)
        UndoToolStripMenuItem.Text = "Undo"
        ' 
        ' RedoToolStripMenuItem
        ' 
        RedoToolStripMenuItem.Name = "RedoToolStripMenuItem"
        RedoToolStripMenuItem.Size = New Size(150, 32)
        RedoToolStripMenuItem.Text = "Redo"
        ' 
        ' SaveButtonTimer
        ' 
        SaveButtonTimer.Interval = 800
        ' 
        ' ShortcutViewTimer
        ' 
        ShortcutViewTimer.Interval = 800
        ' 
        ' F010_Main
        ' 
        AutoScaleDimensions = New SizeF(9F, 18F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(636, 431)
        Controls.Add(Panel2)
        Controls.Add(Panel3)
        Controls.Add(Panel1)
        Font = New Font("ＭＳ ゴシック", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        MainMenuStrip = MenuStrip1
        Margin = New Padding(3, 2, 3, 2)
        Name = "F010_Main"
        Text = "Form1"
        Panel1.ResumeLayout(False)
        Panel7.ResumeLayout(False)
        Panel8.ResumeLayout(False)
        Panel8.PerformLayout()
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        Panel2.ResumeLayout(False)
        Panel4.ResumeLayout(False)
        CType(WebView21, System.ComponentModel.ISupportInitialize).EndInit()
        Panel5.ResumeLayout(False)
        Panel9.ResumeLayout(False)
        Panel12.ResumeLayout(False)
        Panel12.PerformLayout()
        Panel11.ResumeLayout(False)
        Panel10.ResumeLayout(False)
        Panel13.ResumeLayout(False)
        Panel13.PerformLayout()
        ToolStrip3.ResumeLayout(False)
        ToolStrip3.PerformLayout()
        pnlShortcut.ResumeLayout(False)
        pnlShortcut.PerformLayout()
        ContextMenuStrip1.ResumeLayout(False)
        ToolStrip2.ResumeLayout(False)
        ToolStrip2.PerformLayout()
        Panel6.ResumeLayout(False)
        Panel6.PerformLayout()
        ToolStrip1.ResumeLayout(False)
        ToolStrip1.PerformLayout()
        Panel3.ResumeLayout(False)
        Panel3.PerformLayout()
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        ContextMenuStrip2.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

End Class
End Namespace
