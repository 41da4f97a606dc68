Namespace BRALATO
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class F040_Search
    Inherits System.Windows.Forms.Form

    'Form はコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.tabSearch = New DoubleBufferedTabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.txtSearch2 = New System.Windows.Forms.ComboBox()
        Me.lblSearch1 = New System.Windows.Forms.Label()
        Me.lblSearch2 = New System.Windows.Forms.Label()
        Me.txtSearch1 = New System.Windows.Forms.ComboBox()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkOption30 = New System.Windows.Forms.CheckBox()
        Me.chkOption3 = New System.Windows.Forms.CheckBox()
        Me.chkOption2 = New System.Windows.Forms.CheckBox()
        Me.chkOption1 = New System.Windows.Forms.CheckBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnReplaceAll = New System.Windows.Forms.Button()
        Me.btnReplaceSingle = New System.Windows.Forms.Button()
        Me.btnSearch = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.tabSearch.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Panel4)
        Me.Panel1.Controls.Add(Me.Panel3)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(451, 349)
        Me.Panel1.TabIndex = 0
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.tabSearch)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel4.Location = New System.Drawing.Point(0, 0)
        Me.Panel4.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(451, 170)
        Me.Panel4.TabIndex = 1
        '
        'tabSearch
        '
        Me.tabSearch.Controls.Add(Me.TabPage1)
        Me.tabSearch.Controls.Add(Me.TabPage2)
        Me.tabSearch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabSearch.Location = New System.Drawing.Point(0, 0)
        Me.tabSearch.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.tabSearch.Name = "tabSearch"
        Me.tabSearch.SelectedIndex = 0
        Me.tabSearch.Size = New System.Drawing.Size(451, 170)
        Me.tabSearch.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Location = New System.Drawing.Point(4, 28)
        Me.TabPage1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.TabPage1.Size = New System.Drawing.Size(443, 138)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "検索"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.txtSearch2)
        Me.TabPage2.Controls.Add(Me.lblSearch1)
        Me.TabPage2.Controls.Add(Me.lblSearch2)
        Me.TabPage2.Controls.Add(Me.txtSearch1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 34)
        Me.TabPage2.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.TabPage2.Size = New System.Drawing.Size(443, 132)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "置換"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'txtSearch2
        '
        Me.txtSearch2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Top) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearch2.FormattingEnabled = True
        Me.txtSearch2.Location = New System.Drawing.Point(18, 99)
        Me.txtSearch2.Name = "txtSearch2"
        Me.txtSearch2.Size = New System.Drawing.Size(419, 26)
        Me.txtSearch2.TabIndex = 1
        '
        'lblSearch1
        '
        Me.lblSearch1.AutoSize = True
        Me.lblSearch1.Location = New System.Drawing.Point(10, 13)
        Me.lblSearch1.Name = "lblSearch1"
        Me.lblSearch1.Size = New System.Drawing.Size(80, 18)
        Me.lblSearch1.TabIndex = 2
        Me.lblSearch1.Text = "検索文字"
        '
        'lblSearch2
        '
        Me.lblSearch2.AutoSize = True
        Me.lblSearch2.Location = New System.Drawing.Point(10, 73)
        Me.lblSearch2.Name = "lblSearch2"
        Me.lblSearch2.Size = New System.Drawing.Size(98, 18)
        Me.lblSearch2.TabIndex = 3
        Me.lblSearch2.Text = "置換後文字"
        '
        'txtSearch1
        '
        Me.txtSearch1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Top) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearch1.FormattingEnabled = True
        Me.txtSearch1.Location = New System.Drawing.Point(18, 39)
        Me.txtSearch1.Name = "txtSearch1"
        Me.txtSearch1.Size = New System.Drawing.Size(419, 26)
        Me.txtSearch1.TabIndex = 0
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.GroupBox1)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel3.Location = New System.Drawing.Point(0, 170)
        Me.Panel3.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(451, 179)
        Me.Panel3.TabIndex = 2
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.chkOption30)
        Me.GroupBox1.Controls.Add(Me.chkOption3)
        Me.GroupBox1.Controls.Add(Me.chkOption2)
        Me.GroupBox1.Controls.Add(Me.chkOption1)
        Me.GroupBox1.Location = New System.Drawing.Point(4, 9)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.GroupBox1.Size = New System.Drawing.Size(441, 153)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'chkOption30
        '
        Me.chkOption30.AutoSize = True
        Me.chkOption30.Location = New System.Drawing.Point(16, 109)
        Me.chkOption30.Name = "chkOption30"
        Me.chkOption30.Size = New System.Drawing.Size(295, 22)
        Me.chkOption30.TabIndex = 3
        Me.chkOption30.Text = "検索、置換後当画面を閉じる(E)"
        Me.chkOption30.UseVisualStyleBackColor = True
        '
        'chkOption3
        '
        Me.chkOption3.AutoSize = True
        Me.chkOption3.Location = New System.Drawing.Point(16, 80)
        Me.chkOption3.Name = "chkOption3"
        Me.chkOption3.Size = New System.Drawing.Size(367, 22)
        Me.chkOption3.TabIndex = 2
        Me.chkOption3.Text = "選択範囲 (「全て置換」の場合のみ有効)"
        Me.chkOption3.UseVisualStyleBackColor = True
        '
        'chkOption2
        '
        Me.chkOption2.AutoSize = True
        Me.chkOption2.Location = New System.Drawing.Point(16, 51)
        Me.chkOption2.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.chkOption2.Name = "chkOption2"
        Me.chkOption2.Size = New System.Drawing.Size(133, 22)
        Me.chkOption2.TabIndex = 1
        Me.chkOption2.Text = "正規表現(&X)"
        Me.chkOption2.UseVisualStyleBackColor = True
        '
        'chkOption1
        '
        Me.chkOption1.AutoSize = True
        Me.chkOption1.Location = New System.Drawing.Point(16, 22)
        Me.chkOption1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.chkOption1.Name = "chkOption1"
        Me.chkOption1.Size = New System.Drawing.Size(241, 22)
        Me.chkOption1.TabIndex = 0
        Me.chkOption1.Text = "大文字と小文字を区別(&C)"
        Me.chkOption1.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.btnClose)
        Me.Panel2.Controls.Add(Me.btnReplaceAll)
        Me.Panel2.Controls.Add(Me.btnReplaceSingle)
        Me.Panel2.Controls.Add(Me.btnSearch)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel2.Location = New System.Drawing.Point(451, 0)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(149, 349)
        Me.Panel2.TabIndex = 3
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(7, 129)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(131, 34)
        Me.btnClose.TabIndex = 3
        Me.btnClose.Text = "閉じる(&C)"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnReplaceAll
        '
        Me.btnReplaceAll.Location = New System.Drawing.Point(7, 89)
        Me.btnReplaceAll.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnReplaceAll.Name = "btnReplaceAll"
        Me.btnReplaceAll.Size = New System.Drawing.Size(131, 34)
        Me.btnReplaceAll.TabIndex = 2
        Me.btnReplaceAll.Text = "全て置換(&A)"
        Me.btnReplaceAll.UseVisualStyleBackColor = True
        '
        'btnReplaceSingle
        '
        Me.btnReplaceSingle.Location = New System.Drawing.Point(7, 49)
        Me.btnReplaceSingle.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnReplaceSingle.Name = "btnReplaceSingle"
        Me.btnReplaceSingle.Size = New System.Drawing.Size(131, 34)
        Me.btnReplaceSingle.TabIndex = 1
        Me.btnReplaceSingle.Text = "置換(&R)"
        Me.btnReplaceSingle.UseVisualStyleBackColor = True
        '
        'btnSearch
        '
        Me.btnSearch.Location = New System.Drawing.Point(7, 9)
        Me.btnSearch.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(131, 34)
        Me.btnSearch.TabIndex = 0
        Me.btnSearch.Text = "検索(&N)"
        Me.btnSearch.UseVisualStyleBackColor = True
        '
        'F040_Search
        '
        Me.AcceptButton = Me.btnSearch
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 18.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(600, 349)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel2)
        Me.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Name = "F040_Search"
        Me.Text = "F040_Search"
        Me.Panel1.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.tabSearch.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Panel2 As Panel
    Friend WithEvents btnSearch As Button
    Friend WithEvents tabSearch As DoubleBufferedTabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents chkOption2 As CheckBox
    Friend WithEvents chkOption1 As CheckBox
    Friend WithEvents lblSearch2 As Label
    Friend WithEvents lblSearch1 As Label
    Friend WithEvents btnClose As Button
    Friend WithEvents btnReplaceAll As Button
    Friend WithEvents btnReplaceSingle As Button
    Friend WithEvents txtSearch2 As ComboBox
    Friend WithEvents txtSearch1 As ComboBox
    Friend WithEvents chkOption3 As CheckBox
    Friend WithEvents chkOption30 As CheckBox
End Class
End Namespace
