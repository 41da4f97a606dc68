Namespace BRALATO
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class F020_Setting
    Inherits Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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
        Me.tabSetting = New TabControl()
        Me.tabDisplay = New TabPage()
        Me.tabEditor = New TabPage()
        Me.tabFile = New TabPage()
        Me.tabOther = New TabPage()
        Me.lblTheme = New Label()
        Me.cmbTheme = New ComboBox()
        Me.lblHighlightTheme = New Label()
        Me.cmbHighlightTheme = New ComboBox()
        Me.lblHighlightComment = New Label()
        Me.chkTableStripe = New CheckBox()
        Me.lblFontName = New Label()
        Me.cmbFontName = New ComboBox()
        Me.lblFontSize = New Label()
        Me.numFontSize = New NumericUpDown()
        Me.chkUnderline = New CheckBox()
        Me.lblUnderlineColor = New Label()
        Me.txtUnderlineColor = New TextBox()
        Me.btnUnderlineColor = New Button()
        Me.chkConvertMath = New CheckBox()
        Me.lblEncode = New Label()
        Me.cmbEncode = New ComboBox()
        Me.lblEol = New Label()
        Me.cmbEol = New ComboBox()
        Me.chkAutoCheck = New CheckBox()
        Me.lblCheckCycle = New Label()
        Me.numCheckCycle = New NumericUpDown()
        Me.chkDebugVisible = New CheckBox()
        Me.Panel1 = New Panel()
        Me.btnOK = New Button()
        Me.btnCancel = New Button()
        Me.tabSetting.SuspendLayout()
        Me.tabDisplay.SuspendLayout()
        Me.tabEditor.SuspendLayout()
        Me.tabFile.SuspendLayout()
        Me.tabOther.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.numFontSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numCheckCycle, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tabSetting
        '
        Me.tabSetting.Controls.Add(Me.tabDisplay)
        Me.tabSetting.Controls.Add(Me.tabEditor)
        Me.tabSetting.Controls.Add(Me.tabFile)
        Me.tabSetting.Controls.Add(Me.tabOther)
        Me.tabSetting.Dock = DockStyle.Fill
        Me.tabSetting.Location = New Point(0, 0)
        Me.tabSetting.Name = "tabSetting"
        Me.tabSetting.SelectedIndex = 0
        Me.tabSetting.Size = New Size(500, 254)
        Me.tabSetting.TabIndex = 0
        '
        'tabDisplay
        '
        Me.tabDisplay.Controls.Add(Me.lblTheme)
        Me.tabDisplay.Controls.Add(Me.cmbTheme)
        Me.tabDisplay.Controls.Add(Me.lblHighlightTheme)
        Me.tabDisplay.Controls.Add(Me.cmbHighlightTheme)
        Me.tabDisplay.Controls.Add(Me.lblHighlightComment)
        Me.tabDisplay.Controls.Add(Me.chkTableStripe)
        Me.tabDisplay.Location = New Point(4, 28)
        Me.tabDisplay.Name = "tabDisplay"
        Me.tabDisplay.Padding = New Padding(3)
        Me.tabDisplay.Size = New Size(492, 222)
        Me.tabDisplay.TabIndex = 0
        Me.tabDisplay.Text = "表示"
        Me.tabDisplay.UseVisualStyleBackColor = True
        '
        'tabEditor
        '
        Me.tabEditor.Controls.Add(Me.lblFontName)
        Me.tabEditor.Controls.Add(Me.cmbFontName)
        Me.tabEditor.Controls.Add(Me.lblFontSize)
        Me.tabEditor.Controls.Add(Me.numFontSize)
        Me.tabEditor.Controls.Add(Me.chkUnderline)
        Me.tabEditor.Controls.Add(Me.lblUnderlineColor)
        Me.tabEditor.Controls.Add(Me.txtUnderlineColor)
        Me.tabEditor.Controls.Add(Me.btnUnderlineColor)
        Me.tabEditor.Controls.Add(Me.chkConvertMath)
        Me.tabEditor.Location = New Point(4, 28)
        Me.tabEditor.Name = "tabEditor"
        Me.tabEditor.Padding = New Padding(3)
        Me.tabEditor.Size = New Size(492, 222)
        Me.tabEditor.TabIndex = 1
        Me.tabEditor.Text = "エディタ"
        Me.tabEditor.UseVisualStyleBackColor = True
        '
        'tabFile
        '
        Me.tabFile.Controls.Add(Me.lblEncode)
        Me.tabFile.Controls.Add(Me.cmbEncode)
        Me.tabFile.Controls.Add(Me.lblEol)
        Me.tabFile.Controls.Add(Me.cmbEol)
        Me.tabFile.Location = New Point(4, 28)
        Me.tabFile.Name = "tabFile"
        Me.tabFile.Padding = New Padding(3)
        Me.tabFile.Size = New Size(492, 222)
        Me.tabFile.TabIndex = 2
        Me.tabFile.Text = "ファイル"
        Me.tabFile.UseVisualStyleBackColor = True
        '
        'tabOther
        '
        Me.tabOther.Controls.Add(Me.chkAutoCheck)
        Me.tabOther.Controls.Add(Me.lblCheckCycle)
        Me.tabOther.Controls.Add(Me.numCheckCycle)
        Me.tabOther.Controls.Add(Me.chkDebugVisible)
        Me.tabOther.Location = New Point(4, 28)
        Me.tabOther.Name = "tabOther"
        Me.tabOther.Padding = New Padding(3)
        Me.tabOther.Size = New Size(492, 222)
        Me.tabOther.TabIndex = 3
        Me.tabOther.Text = "その他"
        Me.tabOther.UseVisualStyleBackColor = True
        '
        'lblTheme
        '
        Me.lblTheme.AutoSize = True
        Me.lblTheme.Location = New Point(16, 20)
        Me.lblTheme.Name = "lblTheme"
        Me.lblTheme.TabIndex = 0
        Me.lblTheme.Text = "テーマ:"
        '
        'cmbTheme
        '
        Me.cmbTheme.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbTheme.Items.AddRange(New Object() {"System", "Light", "Dark"})
        Me.cmbTheme.Location = New Point(170, 16)
        Me.cmbTheme.Name = "cmbTheme"
        Me.cmbTheme.Size = New Size(200, 26)
        Me.cmbTheme.TabIndex = 1
        '
        'lblHighlightTheme
        '
        Me.lblHighlightTheme.AutoSize = True
        Me.lblHighlightTheme.Location = New Point(16, 60)
        Me.lblHighlightTheme.Name = "lblHighlightTheme"
        Me.lblHighlightTheme.TabIndex = 2
        Me.lblHighlightTheme.Text = "コードのテーマ:"
        '
        'cmbHighlightTheme
        '
        Me.cmbHighlightTheme.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbHighlightTheme.Location = New Point(170, 56)
        Me.cmbHighlightTheme.Name = "cmbHighlightTheme"
        Me.cmbHighlightTheme.Size = New Size(300, 26)
        Me.cmbHighlightTheme.TabIndex = 3
        '
        'lblHighlightComment
        '
        Me.lblHighlightComment.AutoSize = True
        Me.lblHighlightComment.Location = New Point(170, 90)
        Me.lblHighlightComment.Name = "lblHighlightComment"
        Me.lblHighlightComment.TabIndex = 4
        Me.lblHighlightComment.Text = ""
        '
        'chkTableStripe
        '
        Me.chkTableStripe.AutoSize = True
        Me.chkTableStripe.Location = New Point(16, 126)
        Me.chkTableStripe.Name = "chkTableStripe"
        Me.chkTableStripe.TabIndex = 5
        Me.chkTableStripe.Text = "表を縞模様で表示する"
        '
        'lblFontName
        '
        Me.lblFontName.AutoSize = True
        Me.lblFontName.Location = New Point(16, 20)
        Me.lblFontName.Name = "lblFontName"
        Me.lblFontName.TabIndex = 0
        Me.lblFontName.Text = "フォント:"
        '
        'cmbFontName
        '
        Me.cmbFontName.Location = New Point(170, 16)
        Me.cmbFontName.Name = "cmbFontName"
        Me.cmbFontName.Size = New Size(300, 26)
        Me.cmbFontName.TabIndex = 1
        '
        'lblFontSize
        '
        Me.lblFontSize.AutoSize = True
        Me.lblFontSize.Location = New Point(16, 60)
        Me.lblFontSize.Name = "lblFontSize"
        Me.lblFontSize.TabIndex = 2
        Me.lblFontSize.Text = "サイズ:"
        '
        'numFontSize
        '
        Me.numFontSize.DecimalPlaces = 1
        Me.numFontSize.Location = New Point(170, 56)
        Me.numFontSize.Maximum = New Decimal(New Integer() {72, 0, 0, 0})
        Me.numFontSize.Minimum = New Decimal(New Integer() {7, 0, 0, 0})
        Me.numFontSize.Name = "numFontSize"
        Me.numFontSize.Size = New Size(80, 25)
        Me.numFontSize.TabIndex = 3
        Me.numFontSize.Value = New Decimal(New Integer() {7, 0, 0, 0})
        '
        'chkUnderline
        '
        Me.chkUnderline.AutoSize = True
        Me.chkUnderline.Location = New Point(16, 96)
        Me.chkUnderline.Name = "chkUnderline"
        Me.chkUnderline.TabIndex = 4
        Me.chkUnderline.Text = "選択範囲に下線を表示する"
        '
        'lblUnderlineColor
        '
        Me.lblUnderlineColor.AutoSize = True
        Me.lblUnderlineColor.Location = New Point(16, 134)
        Me.lblUnderlineColor.Name = "lblUnderlineColor"
        Me.lblUnderlineColor.TabIndex = 5
        Me.lblUnderlineColor.Text = "下線の色:"
        '
        'txtUnderlineColor
        '
        Me.txtUnderlineColor.Location = New Point(170, 130)
        Me.txtUnderlineColor.Name = "txtUnderlineColor"
        Me.txtUnderlineColor.Size = New Size(100, 25)
        Me.txtUnderlineColor.TabIndex = 6
        '
        'btnUnderlineColor
        '
        Me.btnUnderlineColor.Location = New Point(276, 128)
        Me.btnUnderlineColor.Name = "btnUnderlineColor"
        Me.btnUnderlineColor.Size = New Size(40, 29)
        Me.btnUnderlineColor.TabIndex = 7
        Me.btnUnderlineColor.Text = "..."
        '
        'chkConvertMath
        '
        Me.chkConvertMath.AutoSize = True
        Me.chkConvertMath.Location = New Point(16, 172)
        Me.chkConvertMath.Name = "chkConvertMath"
        Me.chkConvertMath.TabIndex = 8
        Me.chkConvertMath.Text = "貼り付け時に数式の \[ \] を $$ に変換する"
        '
        'lblEncode
        '
        Me.lblEncode.AutoSize = True
        Me.lblEncode.Location = New Point(16, 20)
        Me.lblEncode.Name = "lblEncode"
        Me.lblEncode.TabIndex = 0
        Me.lblEncode.Text = "文字コード:"
        '
        'cmbEncode
        '
        Me.cmbEncode.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbEncode.Items.AddRange(New Object() {"utf8_bom", "utf8_nobom", "utf16le_bom", "utf16le_nobom", "utf16be_bom", "utf16be_nobom", "sjis"})
        Me.cmbEncode.Location = New Point(170, 16)
        Me.cmbEncode.Name = "cmbEncode"
        Me.cmbEncode.Size = New Size(200, 26)
        Me.cmbEncode.TabIndex = 1
        '
        'lblEol
        '
        Me.lblEol.AutoSize = True
        Me.lblEol.Location = New Point(16, 60)
        Me.lblEol.Name = "lblEol"
        Me.lblEol.TabIndex = 2
        Me.lblEol.Text = "改行コード:"
        '
        'cmbEol
        '
        Me.cmbEol.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbEol.Items.AddRange(New Object() {"CrLf", "Lf", "Cr"})
        Me.cmbEol.Location = New Point(170, 56)
        Me.cmbEol.Name = "cmbEol"
        Me.cmbEol.Size = New Size(200, 26)
        Me.cmbEol.TabIndex = 3
        '
        'chkAutoCheck
        '
        Me.chkAutoCheck.AutoSize = True
        Me.chkAutoCheck.Location = New Point(16, 20)
        Me.chkAutoCheck.Name = "chkAutoCheck"
        Me.chkAutoCheck.TabIndex = 0
        Me.chkAutoCheck.Text = "起動時に新しいバージョンを確認する"
        '
        'lblCheckCycle
        '
        Me.lblCheckCycle.AutoSize = True
        Me.lblCheckCycle.Location = New Point(16, 60)
        Me.lblCheckCycle.Name = "lblCheckCycle"
        Me.lblCheckCycle.TabIndex = 1
        Me.lblCheckCycle.Text = "確認の間隔(日):"
        '
        'numCheckCycle
        '
        Me.numCheckCycle.Location = New Point(170, 56)
        Me.numCheckCycle.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.numCheckCycle.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numCheckCycle.Name = "numCheckCycle"
        Me.numCheckCycle.Size = New Size(80, 25)
        Me.numCheckCycle.TabIndex = 2
        Me.numCheckCycle.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'chkDebugVisible
        '
        Me.chkDebugVisible.AutoSize = True
        Me.chkDebugVisible.Location = New Point(16, 96)
        Me.chkDebugVisible.Name = "chkDebugVisible"
        Me.chkDebugVisible.TabIndex = 3
        Me.chkDebugVisible.Text = "デバッグメニューを表示する"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnOK)
        Me.Panel1.Controls.Add(Me.btnCancel)
        Me.Panel1.Dock = DockStyle.Bottom
        Me.Panel1.Location = New Point(0, 254)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New Size(500, 42)
        Me.Panel1.TabIndex = 1
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        Me.btnOK.Location = New Point(290, 6)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New Size(80, 29)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((AnchorStyles.Top Or AnchorStyles.Right), AnchorStyles)
        Me.btnCancel.Location = New Point(376, 6)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New Size(110, 29)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "キャンセル"
        '
        'F020_Setting
        '
        Me.AutoScaleDimensions = New SizeF(9.0!, 18.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(500, 296)
        Me.Controls.Add(Me.tabSetting)
        Me.Controls.Add(Me.Panel1)
        Me.Font = New Font("ＭＳ ゴシック", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CType(128, Byte))
        Me.Name = "F020_Setting"
        Me.Text = "設定"
        CType(Me.numFontSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numCheckCycle, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabSetting.ResumeLayout(False)
        Me.tabDisplay.ResumeLayout(False)
        Me.tabDisplay.PerformLayout()
        Me.tabEditor.ResumeLayout(False)
        Me.tabEditor.PerformLayout()
        Me.tabFile.ResumeLayout(False)
        Me.tabFile.PerformLayout()
        Me.tabOther.ResumeLayout(False)
        Me.tabOther.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tabSetting As TabControl
    Friend WithEvents tabDisplay As TabPage
    Friend WithEvents tabEditor As TabPage
    Friend WithEvents tabFile As TabPage
    Friend WithEvents tabOther As TabPage
    Friend WithEvents lblTheme As Label
    Friend WithEvents cmbTheme As ComboBox
    Friend WithEvents lblHighlightTheme As Label
    Friend WithEvents cmbHighlightTheme As ComboBox
    Friend WithEvents lblHighlightComment As Label
    Friend WithEvents chkTableStripe As CheckBox
    Friend WithEvents lblFontName As Label
    Friend WithEvents cmbFontName As ComboBox
    Friend WithEvents lblFontSize As Label
    Friend WithEvents numFontSize As NumericUpDown
    Friend WithEvents chkUnderline As CheckBox
    Friend WithEvents lblUnderlineColor As Label
    Friend WithEvents txtUnderlineColor As TextBox
    Friend WithEvents btnUnderlineColor As Button
    Friend WithEvents chkConvertMath As CheckBox
    Friend WithEvents lblEncode As Label
    Friend WithEvents cmbEncode As ComboBox
    Friend WithEvents lblEol As Label
    Friend WithEvents cmbEol As ComboBox
    Friend WithEvents chkAutoCheck As CheckBox
    Friend WithEvents lblCheckCycle As Label
    Friend WithEvents numCheckCycle As NumericUpDown
    Friend WithEvents chkDebugVisible As CheckBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
End Class
End Namespace
