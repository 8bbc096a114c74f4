<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormMain
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.btnDecrypt = New System.Windows.Forms.Button()
        Me.panel2 = New System.Windows.Forms.Panel()
        Me.btnEnd = New System.Windows.Forms.Button()
        Me.btnEncrypt = New System.Windows.Forms.Button()
        Me.btnRefOutputFolder = New System.Windows.Forms.Button()
        Me.label4 = New System.Windows.Forms.Label()
        Me.txtOutputFolder = New System.Windows.Forms.TextBox()
        Me.label2 = New System.Windows.Forms.Label()
        Me.label3 = New System.Windows.Forms.Label()
        Me.panel1 = New System.Windows.Forms.Panel()
        Me.chkUsePassword = New System.Windows.Forms.CheckBox()
        Me.btnRefInputFile = New System.Windows.Forms.Button()
        Me.txtInputFile = New System.Windows.Forms.TextBox()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslDate = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsslTime = New System.Windows.Forms.ToolStripStatusLabel()
        Me.panel2.SuspendLayout()
        Me.panel1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnDecrypt
        '
        Me.btnDecrypt.BackColor = System.Drawing.Color.RoyalBlue
        Me.btnDecrypt.ForeColor = System.Drawing.Color.White
        Me.btnDecrypt.Location = New System.Drawing.Point(87, 6)
        Me.btnDecrypt.Name = "btnDecrypt"
        Me.btnDecrypt.Size = New System.Drawing.Size(75, 25)
        Me.btnDecrypt.TabIndex = 6
        Me.btnDecrypt.Text = "復号"
        Me.btnDecrypt.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnDecrypt.UseVisualStyleBackColor = False
        '
        'panel2
        '
        Me.panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(231, Byte), Integer), CType(CType(237, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panel2.Controls.Add(Me.btnEnd)
        Me.panel2.Controls.Add(Me.btnDecrypt)
        Me.panel2.Controls.Add(Me.btnEncrypt)
        Me.panel2.Location = New System.Drawing.Point(491, 161)
        Me.panel2.Name = "panel2"
        Me.panel2.Size = New System.Drawing.Size(251, 37)
        Me.panel2.TabIndex = 6
        '
        'btnEnd
        '
        Me.btnEnd.BackColor = System.Drawing.Color.RoyalBlue
        Me.btnEnd.ForeColor = System.Drawing.Color.White
        Me.btnEnd.Location = New System.Drawing.Point(168, 6)
        Me.btnEnd.Name = "btnEnd"
        Me.btnEnd.Size = New System.Drawing.Size(75, 25)
        Me.btnEnd.TabIndex = 7
        Me.btnEnd.Text = "終了"
        Me.btnEnd.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnEnd.UseVisualStyleBackColor = False
        '
        'btnEncrypt
        '
        Me.btnEncrypt.BackColor = System.Drawing.Color.RoyalBlue
        Me.btnEncrypt.Enabled = False
        Me.btnEncrypt.ForeColor = System.Drawing.Color.White
        Me.btnEncrypt.Location = New System.Drawing.Point(6, 6)
        Me.btnEncrypt.Name = "btnEncrypt"
        Me.btnEncrypt.Size = New System.Drawing.Size(75, 25)
        Me.btnEncrypt.TabIndex = 5
        Me.btnEncrypt.Text = "暗号化"
        Me.btnEncrypt.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnEncrypt.UseVisualStyleBackColor = False
        '
        'btnRefOutputFolder
        '
        Me.btnRefOutputFolder.BackColor = System.Drawing.Color.RoyalBlue
        Me.btnRefOutputFolder.ForeColor = System.Drawing.Color.White
        Me.btnRefOutputFolder.Location = New System.Drawing.Point(652, 49)
        Me.btnRefOutputFolder.Name = "btnRefOutputFolder"
        Me.btnRefOutputFolder.Size = New System.Drawing.Size(55, 25)
        Me.btnRefOutputFolder.TabIndex = 7
        Me.btnRefOutputFolder.TabStop = False
        Me.btnRefOutputFolder.Text = "参照"
        Me.btnRefOutputFolder.UseVisualStyleBackColor = False
        '
        'label4
        '
        Me.label4.Location = New System.Drawing.Point(20, 48)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(122, 28)
        Me.label4.TabIndex = 6
        Me.label4.Text = "２．出力フォルダ"
        Me.label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtOutputFolder
        '
        Me.txtOutputFolder.BackColor = System.Drawing.Color.White
        Me.txtOutputFolder.Location = New System.Drawing.Point(162, 48)
        Me.txtOutputFolder.Name = "txtOutputFolder"
        Me.txtOutputFolder.Size = New System.Drawing.Size(470, 28)
        Me.txtOutputFolder.TabIndex = 5
        Me.txtOutputFolder.Text = "C:\kw21\client\kw21tmp"
        '
        'label2
        '
        Me.label2.BackColor = System.Drawing.Color.RoyalBlue
        Me.label2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.label2.ForeColor = System.Drawing.Color.White
        Me.label2.Location = New System.Drawing.Point(15, 6)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(128, 25)
        Me.label2.TabIndex = 5
        Me.label2.Text = "暗号化ツール"
        Me.label2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'label3
        '
        Me.label3.Location = New System.Drawing.Point(20, 10)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(122, 28)
        Me.label3.TabIndex = 3
        Me.label3.Text = "１．入力ファイル"
        Me.label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'panel1
        '
        Me.panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(231, Byte), Integer), CType(CType(237, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panel1.Controls.Add(Me.chkUsePassword)
        Me.panel1.Controls.Add(Me.btnRefOutputFolder)
        Me.panel1.Controls.Add(Me.label4)
        Me.panel1.Controls.Add(Me.txtOutputFolder)
        Me.panel1.Controls.Add(Me.btnRefInputFile)
        Me.panel1.Controls.Add(Me.label3)
        Me.panel1.Controls.Add(Me.txtInputFile)
        Me.panel1.Location = New System.Drawing.Point(15, 37)
        Me.panel1.Name = "panel1"
        Me.panel1.Size = New System.Drawing.Size(727, 118)
        Me.panel1.TabIndex = 4
        '
        'chkUsePassword
        '
        Me.chkUsePassword.AutoSize = True
        Me.chkUsePassword.Location = New System.Drawing.Point(162, 82)
        Me.chkUsePassword.Name = "chkUsePassword"
        Me.chkUsePassword.Size = New System.Drawing.Size(169, 25)
        Me.chkUsePassword.TabIndex = 8
        Me.chkUsePassword.Text = "パスワードを入力する"
        Me.chkUsePassword.UseVisualStyleBackColor = True
        '
        'btnRefInputFile
        '
        Me.btnRefInputFile.BackColor = System.Drawing.Color.RoyalBlue
        Me.btnRefInputFile.ForeColor = System.Drawing.Color.White
        Me.btnRefInputFile.Location = New System.Drawing.Point(652, 11)
        Me.btnRefInputFile.Name = "btnRefInputFile"
        Me.btnRefInputFile.Size = New System.Drawing.Size(55, 25)
        Me.btnRefInputFile.TabIndex = 4
        Me.btnRefInputFile.TabStop = False
        Me.btnRefInputFile.Text = "参照"
        Me.btnRefInputFile.UseVisualStyleBackColor = False
        '
        'txtInputFile
        '
        Me.txtInputFile.BackColor = System.Drawing.Color.White
        Me.txtInputFile.Location = New System.Drawing.Point(162, 10)
        Me.txtInputFile.Name = "txtInputFile"
        Me.txtInputFile.Size = New System.Drawing.Size(470, 28)
        Me.txtInputFile.TabIndex = 0
        Me.txtInputFile.Text = "C:\kw21\client\kw21tmp\KENPO15.$uenc"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.AutoSize = False
        Me.StatusStrip1.Font = New System.Drawing.Font("メイリオ", 10.5!)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.tsslDate, Me.tsslTime})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 204)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(757, 26)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 7
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.AutoSize = False
        Me.ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
        Me.ToolStripStatusLabel1.BorderSides = CType((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.ToolStripStatusLabel1.Font = New System.Drawing.Font("メイリオ", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(590, 21)
        Me.ToolStripStatusLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tsslDate
        '
        Me.tsslDate.AutoSize = False
        Me.tsslDate.BackColor = System.Drawing.SystemColors.Control
        Me.tsslDate.BorderSides = CType((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsslDate.Name = "tsslDate"
        Me.tsslDate.Size = New System.Drawing.Size(96, 21)
        Me.tsslDate.Text = "2015/10/22"
        Me.tsslDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tsslTime
        '
        Me.tsslTime.AutoSize = False
        Me.tsslTime.BackColor = System.Drawing.SystemColors.Control
        Me.tsslTime.BorderSides = CType((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsslTime.Name = "tsslTime"
        Me.tsslTime.Size = New System.Drawing.Size(55, 21)
        Me.tsslTime.Text = "16:59"
        Me.tsslTime.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FormMain
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 21.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(209, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(241, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(757, 230)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.panel2)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.panel1)
        Me.Font = New System.Drawing.Font("メイリオ", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.MaximizeBox = False
        Me.Name = "FormMain"
        Me.Text = "暗号化ツール（UENCRPT）"
        Me.panel2.ResumeLayout(False)
        Me.panel1.ResumeLayout(False)
        Me.panel1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents btnDecrypt As System.Windows.Forms.Button
    Private WithEvents panel2 As System.Windows.Forms.Panel
    Private WithEvents btnEnd As System.Windows.Forms.Button
    Private WithEvents btnEncrypt As System.Windows.Forms.Button
    Private WithEvents btnRefOutputFolder As System.Windows.Forms.Button
    Private WithEvents label4 As System.Windows.Forms.Label
    Private WithEvents txtOutputFolder As System.Windows.Forms.TextBox
    Private WithEvents label2 As System.Windows.Forms.Label
    Private WithEvents label3 As System.Windows.Forms.Label
    Private WithEvents panel1 As System.Windows.Forms.Panel
    Private WithEvents btnRefInputFile As System.Windows.Forms.Button
    Private WithEvents txtInputFile As System.Windows.Forms.TextBox
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslDate As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsslTime As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents chkUsePassword As System.Windows.Forms.CheckBox

End Class
