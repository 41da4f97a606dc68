Namespace BRALATO
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F990_About
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        PictureBox1 = New PictureBox()
        Panel1_Top = New Panel()
        LblTargetFremwork = New Label()
        lnkVectorPage = New LinkLabel()
        Label4 = New Label()
        BtToClipboard = New Button()
        LblMail = New Label()
        Label3 = New Label()
        Label2 = New Label()
        Label1 = New Label()
        LblCopyright = New Label()
        LbllVar = New Label()
        LblTitle2 = New Label()
        LblTitle1 = New Label()
        Panel3_Bottom = New Panel()
        BtOk = New Button()
        CType(PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        Panel1_Top.SuspendLayout()
        Panel3_Bottom.SuspendLayout()
        SuspendLayout()
        ' 
        ' PictureBox1
        ' 
        PictureBox1.Location = New Point(12, 11)
        PictureBox1.Margin = New Padding(3, 2, 3, 2)
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(100, 100)
        PictureBox1.TabIndex = 0
        PictureBox1.TabStop = False
        ' 
        ' Panel1_Top
        ' 
        Panel1_Top.Controls.Add(LblTargetFremwork)
        Panel1_Top.Controls.Add(lnkVectorPage)
        Panel1_Top.Controls.Add(Label4)
        Panel1_Top.Controls.Add(BtToClipboard)
        Panel1_Top.Controls.Add(LblMail)
        Panel1_Top.Controls.Add(Label3)
        Panel1_Top.Controls.Add(Label2)
        Panel1_Top.Controls.Add(Label1)
        Panel1_Top.Controls.Add(LblCopyright)
        Panel1_Top.Controls.Add(LbllVar)
        Panel1_Top.Controls.Add(LblTitle2)
        Panel1_Top.Controls.Add(LblTitle1)
        Panel1_Top.Controls.Add(PictureBox1)
        Panel1_Top.Dock = DockStyle.Fill
        Panel1_Top.Location = New Point(0, 0)
        Panel1_Top.Margin = New Padding(3, 2, 3, 2)
        Panel1_Top.Name = "Panel1_Top"
        Panel1_Top.Size = New Size(412, 252)
        Panel1_Top.TabIndex = 1
        ' 
        ' LblTargetFremwork
        ' 
        LblTargetFremwork.AutoSize = True
        LblTargetFremwork.Font = New Font("Meiryo UI", 9F)
        LblTargetFremwork.Location = New Point(320, 92)
        LblTargetFremwork.Name = "LblTargetFremwork"
        LblTargetFremwork.Size = New Size(45, 15)
        LblTargetFremwork.TabIndex = 12
        LblTargetFremwork.Text = "Label5"
        ' 
        ' lnkVectorPage
        ' 
        lnkVectorPage.AutoSize = True
        lnkVectorPage.Location = New Point(35, 226)
        lnkVectorPage.Name = "lnkVectorPage"
        lnkVectorPage.Size = New Size(65, 12)
        lnkVectorPage.TabIndex = 11
        lnkVectorPage.TabStop = True
        lnkVectorPage.Text = "LinkLabel1"
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Font = New Font("BIZ UDゴシック", 9F, FontStyle.Bold, GraphicsUnit.Point, CByte(128))
        Label4.Location = New Point(21, 206)
        Label4.Name = "Label4"
        Label4.Size = New Size(65, 12)
        Label4.TabIndex = 10
        Label4.Text = "公開サイト"
        ' 
        ' BtToClipboard
        ' 
        BtToClipboard.Location = New Point(240, 180)
        BtToClipboard.Name = "BtToClipboard"
        BtToClipboard.Size = New Size(162, 23)
        BtToClipboard.TabIndex = 9
        BtToClipboard.Text = "クリップボードにコピー"
        BtToClipboard.UseVisualStyleBackColor = True
        ' 
        ' LblMail
        ' 
        LblMail.AutoSize = True
        LblMail.Location = New Point(35, 185)
        LblMail.Name = "LblMail"
        LblMail.Size = New Size(29, 12)
        LblMail.TabIndex = 8
        LblMail.Text = "mail"
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Font = New Font("BIZ UDゴシック", 9F, FontStyle.Bold)
        Label3.Location = New Point(21, 164)
        Label3.Name = "Label3"
        Label3.Size = New Size(41, 12)
        Label3.TabIndex = 7
        Label3.Text = "連絡先"
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(35, 143)
        Label2.Name = "Label2"
        Label2.Size = New Size(29, 12)
        Label2.TabIndex = 6
        Label2.Text = "山本"
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Font = New Font("BIZ UDゴシック", 9F, FontStyle.Bold)
        Label1.Location = New Point(21, 122)
        Label1.Name = "Label1"
        Label1.Size = New Size(29, 12)
        Label1.TabIndex = 5
        Label1.Text = "制作"
        ' 
        ' LblCopyright
        ' 
        LblCopyright.AutoSize = True
        LblCopyright.Font = New Font("Meiryo UI", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        LblCopyright.Location = New Point(128, 77)
        LblCopyright.Name = "LblCopyright"
        LblCopyright.Size = New Size(63, 15)
        LblCopyright.TabIndex = 4
        LblCopyright.Text = "Copyright"
        ' 
        ' LbllVar
        ' 
        LbllVar.AutoSize = True
        LbllVar.Font = New Font("Meiryo UI", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        LbllVar.Location = New Point(320, 77)
        LbllVar.Name = "LbllVar"
        LbllVar.Size = New Size(26, 15)
        LbllVar.TabIndex = 3
        LbllVar.Text = "Var"
        ' 
        ' LblTitle2
        ' 
        LblTitle2.AutoSize = True
        LblTitle2.Font = New Font("BIZ UDゴシック", 18F, FontStyle.Bold, GraphicsUnit.Point, CByte(128))
        LblTitle2.Location = New Point(118, 41)
        LblTitle2.Name = "LblTitle2"
        LblTitle2.Size = New Size(250, 24)
        LblTitle2.TabIndex = 2
        LblTitle2.Text = "マークダウンビューア"
        ' 
        ' LblTitle1
        ' 
        LblTitle1.AutoSize = True
        LblTitle1.Font = New Font("BIZ UDゴシック", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        LblTitle1.Location = New Point(118, 25)
        LblTitle1.Name = "LblTitle1"
        LblTitle1.Size = New Size(55, 16)
        LblTitle1.TabIndex = 1
        LblTitle1.Text = "山本式"
        ' 
        ' Panel3_Bottom
        ' 
        Panel3_Bottom.Controls.Add(BtOk)
        Panel3_Bottom.Dock = DockStyle.Bottom
        Panel3_Bottom.Location = New Point(0, 252)
        Panel3_Bottom.Margin = New Padding(3, 2, 3, 2)
        Panel3_Bottom.Name = "Panel3_Bottom"
        Panel3_Bottom.Size = New Size(412, 33)
        Panel3_Bottom.TabIndex = 2
        ' 
        ' BtOk
        ' 
        BtOk.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        BtOk.Location = New Point(338, 4)
        BtOk.Margin = New Padding(3, 2, 3, 2)
        BtOk.Name = "BtOk"
        BtOk.Size = New Size(64, 21)
        BtOk.TabIndex = 0
        BtOk.Text = "OK"
        BtOk.UseVisualStyleBackColor = True
        ' 
        ' F990_About
        ' 
        AutoScaleDimensions = New SizeF(6F, 12F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(412, 285)
        Controls.Add(Panel1_Top)
        Controls.Add(Panel3_Bottom)
        Font = New Font("BIZ UDゴシック", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        Margin = New Padding(3, 2, 3, 2)
        Name = "F990_About"
        Text = "F990_About"
        CType(PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        Panel1_Top.ResumeLayout(False)
        Panel1_Top.PerformLayout()
        Panel3_Bottom.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents Panel1_Top As Panel
    Friend WithEvents Panel3_Bottom As Panel
    Friend WithEvents BtOk As Button
    Friend WithEvents LblCopyright As Label
    Friend WithEvents LbllVar As Label
    Friend WithEvents LblTitle2 As Label
    Friend WithEvents LblTitle1 As Label
    Friend WithEvents BtToClipboard As Button
    Friend WithEvents LblMail As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents lnkVectorPage As LinkLabel
    Friend WithEvents Label4 As Label
    Friend WithEvents LblTargetFremwork As Label
End Class
End Namespace
