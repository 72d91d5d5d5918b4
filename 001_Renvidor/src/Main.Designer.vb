<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.UploadBtn = New System.Windows.Forms.Button()
        Me.TbStatus = New System.Windows.Forms.TextBox()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.TbUsername = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TbPassword = New System.Windows.Forms.TextBox()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.BatteriBar = New System.Windows.Forms.ProgressBar()
        Me.labelBattaryLevel = New System.Windows.Forms.Label()
        Me.labelBattaryCharged = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.CheckBatteryWorker = New System.ComponentModel.BackgroundWorker()
        Me.BrimeliaLink = New System.Windows.Forms.TextBox()
        Me.SeRuterLink = New System.Windows.Forms.LinkLabel()
        Me.SuspendLayout()
        '
        'UploadBtn
        '
        Me.UploadBtn.Location = New System.Drawing.Point(368, 155)
        Me.UploadBtn.Name = "UploadBtn"
        Me.UploadBtn.Size = New System.Drawing.Size(125, 43)
        Me.UploadBtn.TabIndex = 0
        Me.UploadBtn.Text = "Upload"
        Me.UploadBtn.UseVisualStyleBackColor = True
        '
        'TbStatus
        '
        Me.TbStatus.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TbStatus.Location = New System.Drawing.Point(319, 246)
        Me.TbStatus.Name = "TbStatus"
        Me.TbStatus.Size = New System.Drawing.Size(221, 13)
        Me.TbStatus.TabIndex = 3
        Me.TbStatus.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(380, 227)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(100, 13)
        Me.ProgressBar1.TabIndex = 4
        Me.ProgressBar1.Visible = False
        '
        'TbUsername
        '
        Me.TbUsername.Location = New System.Drawing.Point(405, 65)
        Me.TbUsername.Name = "TbUsername"
        Me.TbUsername.Size = New System.Drawing.Size(100, 20)
        Me.TbUsername.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(323, 68)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(54, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Brimelia ID:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(323, 101)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(76, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Adgangskode:"
        '
        'TbPassword
        '
        Me.TbPassword.Location = New System.Drawing.Point(405, 98)
        Me.TbPassword.Name = "TbPassword"
        Me.TbPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TbPassword.Size = New System.Drawing.Size(100, 20)
        Me.TbPassword.TabIndex = 7
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'BatteriBar
        '
        Me.BatteriBar.Location = New System.Drawing.Point(380, 320)
        Me.BatteriBar.Name = "BatteriBar"
        Me.BatteriBar.Size = New System.Drawing.Size(100, 23)
        Me.BatteriBar.TabIndex = 9
        Me.BatteriBar.Visible = False
        '
        'labelBattaryLevel
        '
        Me.labelBattaryLevel.AutoSize = True
        Me.labelBattaryLevel.Location = New System.Drawing.Point(486, 330)
        Me.labelBattaryLevel.Name = "labelBattaryLevel"
        Me.labelBattaryLevel.Size = New System.Drawing.Size(0, 13)
        Me.labelBattaryLevel.TabIndex = 10
        '
        'labelBattaryCharged
        '
        Me.labelBattaryCharged.AutoSize = True
        Me.labelBattaryCharged.Location = New System.Drawing.Point(164, 330)
        Me.labelBattaryCharged.Name = "labelBattaryCharged"
        Me.labelBattaryCharged.Size = New System.Drawing.Size(0, 13)
        Me.labelBattaryCharged.TabIndex = 11
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(294, 329)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(75, 13)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Batteri niveau:"
        Me.Label3.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(78, 330)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(66, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Batteri lader:"
        Me.Label4.Visible = False
        '
        'CheckBatteryWorker
        '
        '
        'BrimeliaLink
        '
        Me.BrimeliaLink.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.BrimeliaLink.Location = New System.Drawing.Point(319, 265)
        Me.BrimeliaLink.Name = "BrimeliaLink"
        Me.BrimeliaLink.Size = New System.Drawing.Size(221, 13)
        Me.BrimeliaLink.TabIndex = 13
        Me.BrimeliaLink.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'SeRuterLink
        '
        Me.SeRuterLink.AutoSize = True
        Me.SeRuterLink.Location = New System.Drawing.Point(402, 265)
        Me.SeRuterLink.Name = "SeRuterLink"
        Me.SeRuterLink.Size = New System.Drawing.Size(44, 13)
        Me.SeRuterLink.TabIndex = 14
        Me.SeRuterLink.TabStop = True
        Me.SeRuterLink.Text = "Se ruter"
        Me.SeRuterLink.Visible = False
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(572, 372)
        Me.Controls.Add(Me.SeRuterLink)
        Me.Controls.Add(Me.BrimeliaLink)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.labelBattaryCharged)
        Me.Controls.Add(Me.labelBattaryLevel)
        Me.Controls.Add(Me.BatteriBar)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TbPassword)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TbUsername)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.TbStatus)
        Me.Controls.Add(Me.UploadBtn)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Main"
        Me.Text = "Brimelia uploader"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents UploadBtn As System.Windows.Forms.Button
    Friend WithEvents TbStatus As System.Windows.Forms.TextBox
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents TbUsername As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TbPassword As System.Windows.Forms.TextBox
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents BatteriBar As System.Windows.Forms.ProgressBar
    Friend WithEvents labelBattaryLevel As System.Windows.Forms.Label
    Friend WithEvents labelBattaryCharged As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents CheckBatteryWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents BrimeliaLink As System.Windows.Forms.TextBox
    Friend WithEvents SeRuterLink As System.Windows.Forms.LinkLabel

End Class
