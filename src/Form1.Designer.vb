<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.components = New System.ComponentModel.Container()
        Me.pnl_Controls = New System.Windows.Forms.Panel()
        Me.pic_Video = New System.Windows.Forms.PictureBox()
        Me.chk_Enable1 = New System.Windows.Forms.CheckBox()
        Me.tk_Position1 = New System.Windows.Forms.TrackBar()
        Me.lbl_SlotIn1 = New System.Windows.Forms.Label()
        Me.txt_SlotIn1 = New System.Windows.Forms.TextBox()
        Me.lbl_SlotChange1 = New System.Windows.Forms.Label()
        Me.txt_SlotChange1 = New System.Windows.Forms.TextBox()
        Me.lbl_SlotRed1 = New System.Windows.Forms.Label()
        Me.txt_SlotRed1 = New System.Windows.Forms.TextBox()
        Me.lbl_SlotGreen1 = New System.Windows.Forms.Label()
        Me.txt_SlotGreen1 = New System.Windows.Forms.TextBox()
        Me.lbl_SlotBlue1 = New System.Windows.Forms.Label()
        Me.txt_SlotBlue1 = New System.Windows.Forms.TextBox()
        Me.chk_Enable2 = New System.Windows.Forms.CheckBox()
        Me.tk_Position2 = New System.Windows.Forms.TrackBar()
        Me.lbl_SlotIn2 = New System.Windows.Forms.Label()
        Me.txt_SlotIn2 = New System.Windows.Forms.TextBox()
        Me.lbl_SlotChange2 = New System.Windows.Forms.Label()
        Me.txt_SlotChange2 = New System.Windows.Forms.TextBox()
        Me.lbl_SlotRed2 = New System.Windows.Forms.Label()
        Me.txt_SlotRed2 = New System.Windows.Forms.TextBox()
        Me.lbl_SlotGreen2 = New System.Windows.Forms.Label()
        Me.txt_SlotGreen2 = New System.Windows.Forms.TextBox()
        Me.lbl_SlotBlue2 = New System.Windows.Forms.Label()
        Me.txt_SlotBlue2 = New System.Windows.Forms.TextBox()
        Me.tmr_Video = New System.Windows.Forms.Timer(Me.components)
        Me.pnl_Controls.SuspendLayout()
        CType(Me.pic_Video, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tk_Position1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tk_Position2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnl_Controls
        '
        Me.pnl_Controls.Controls.Add(Me.chk_Enable1)
        Me.pnl_Controls.Controls.Add(Me.tk_Position1)
        Me.pnl_Controls.Controls.Add(Me.lbl_SlotIn1)
        Me.pnl_Controls.Controls.Add(Me.txt_SlotIn1)
        Me.pnl_Controls.Controls.Add(Me.lbl_SlotChange1)
        Me.pnl_Controls.Controls.Add(Me.txt_SlotChange1)
        Me.pnl_Controls.Controls.Add(Me.lbl_SlotRed1)
        Me.pnl_Controls.Controls.Add(Me.txt_SlotRed1)
        Me.pnl_Controls.Controls.Add(Me.lbl_SlotGreen1)
        Me.pnl_Controls.Controls.Add(Me.txt_SlotGreen1)
        Me.pnl_Controls.Controls.Add(Me.lbl_SlotBlue1)
        Me.pnl_Controls.Controls.Add(Me.txt_SlotBlue1)
        Me.pnl_Controls.Controls.Add(Me.chk_Enable2)
        Me.pnl_Controls.Controls.Add(Me.tk_Position2)
        Me.pnl_Controls.Controls.Add(Me.lbl_SlotIn2)
        Me.pnl_Controls.Controls.Add(Me.txt_SlotIn2)
        Me.pnl_Controls.Controls.Add(Me.lbl_SlotChange2)
        Me.pnl_Controls.Controls.Add(Me.txt_SlotChange2)
        Me.pnl_Controls.Controls.Add(Me.lbl_SlotRed2)
        Me.pnl_Controls.Controls.Add(Me.txt_SlotRed2)
        Me.pnl_Controls.Controls.Add(Me.lbl_SlotGreen2)
        Me.pnl_Controls.Controls.Add(Me.txt_SlotGreen2)
        Me.pnl_Controls.Controls.Add(Me.lbl_SlotBlue2)
        Me.pnl_Controls.Controls.Add(Me.txt_SlotBlue2)
        Me.pnl_Controls.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnl_Controls.Location = New System.Drawing.Point(0, 0)
        Me.pnl_Controls.Name = "pnl_Controls"
        Me.pnl_Controls.Size = New System.Drawing.Size(210, 440)
        '
        'chk_Enable1
        '
        Me.chk_Enable1.AutoSize = True
        Me.chk_Enable1.Location = New System.Drawing.Point(8, 8)
        Me.chk_Enable1.Name = "chk_Enable1"
        Me.chk_Enable1.Text = "Enable 1"
        '
        'tk_Position1
        '
        Me.tk_Position1.Location = New System.Drawing.Point(8, 32)
        Me.tk_Position1.Maximum = 1000
        Me.tk_Position1.Name = "tk_Position1"
        Me.tk_Position1.Size = New System.Drawing.Size(194, 45)
        Me.tk_Position1.TickFrequency = 100
        '
        'lbl_SlotIn1
        '
        Me.lbl_SlotIn1.AutoSize = True
        Me.lbl_SlotIn1.Location = New System.Drawing.Point(8, 85)
        Me.lbl_SlotIn1.Name = "lbl_SlotIn1"
        Me.lbl_SlotIn1.Text = "Slot In 1"
        '
        'txt_SlotIn1
        '
        Me.txt_SlotIn1.Location = New System.Drawing.Point(112, 82)
        Me.txt_SlotIn1.Name = "txt_SlotIn1"
        Me.txt_SlotIn1.Size = New System.Drawing.Size(90, 20)
        '
        'lbl_SlotChange1
        '
        Me.lbl_SlotChange1.AutoSize = True
        Me.lbl_SlotChange1.Location = New System.Drawing.Point(8, 111)
        Me.lbl_SlotChange1.Name = "lbl_SlotChange1"
        Me.lbl_SlotChange1.Text = "Slot Change 1"
        '
        'txt_SlotChange1
        '
        Me.txt_SlotChange1.Location = New System.Drawing.Point(112, 108)
        Me.txt_SlotChange1.Name = "txt_SlotChange1"
        Me.txt_SlotChange1.Size = New System.Drawing.Size(90, 20)
        '
        'lbl_SlotRed1
        '
        Me.lbl_SlotRed1.AutoSize = True
        Me.lbl_SlotRed1.Location = New System.Drawing.Point(8, 137)
        Me.lbl_SlotRed1.Name = "lbl_SlotRed1"
        Me.lbl_SlotRed1.Text = "Slot Red 1"
        '
        'txt_SlotRed1
        '
        Me.txt_SlotRed1.Location = New System.Drawing.Point(112, 134)
        Me.txt_SlotRed1.Name = "txt_SlotRed1"
        Me.txt_SlotRed1.Size = New System.Drawing.Size(90, 20)
        '
        'lbl_SlotGreen1
        '
        Me.lbl_SlotGreen1.AutoSize = True
        Me.lbl_SlotGreen1.Location = New System.Drawing.Point(8, 163)
        Me.lbl_SlotGreen1.Name = "lbl_SlotGreen1"
        Me.lbl_SlotGreen1.Text = "Slot Green 1"
        '
        'txt_SlotGreen1
        '
        Me.txt_SlotGreen1.Location = New System.Drawing.Point(112, 160)
        Me.txt_SlotGreen1.Name = "txt_SlotGreen1"
        Me.txt_SlotGreen1.Size = New System.Drawing.Size(90, 20)
        '
        'lbl_SlotBlue1
        '
        Me.lbl_SlotBlue1.AutoSize = True
        Me.lbl_SlotBlue1.Location = New System.Drawing.Point(8, 189)
        Me.lbl_SlotBlue1.Name = "lbl_SlotBlue1"
        Me.lbl_SlotBlue1.Text = "Slot Blue 1"
        '
        'txt_SlotBlue1
        '
        Me.txt_SlotBlue1.Location = New System.Drawing.Point(112, 186)
        Me.txt_SlotBlue1.Name = "txt_SlotBlue1"
        Me.txt_SlotBlue1.Size = New System.Drawing.Size(90, 20)
        '
        'chk_Enable2
        '
        Me.chk_Enable2.AutoSize = True
        Me.chk_Enable2.Location = New System.Drawing.Point(8, 224)
        Me.chk_Enable2.Name = "chk_Enable2"
        Me.chk_Enable2.Text = "Enable 2"
        '
        'tk_Position2
        '
        Me.tk_Position2.Location = New System.Drawing.Point(8, 248)
        Me.tk_Position2.Maximum = 1000
        Me.tk_Position2.Name = "tk_Position2"
        Me.tk_Position2.Size = New System.Drawing.Size(194, 45)
        Me.tk_Position2.TickFrequency = 100
        '
        'lbl_SlotIn2
        '
        Me.lbl_SlotIn2.AutoSize = True
        Me.lbl_SlotIn2.Location = New System.Drawing.Point(8, 301)
        Me.lbl_SlotIn2.Name = "lbl_SlotIn2"
        Me.lbl_SlotIn2.Text = "Slot In 2"
        '
        'txt_SlotIn2
        '
        Me.txt_SlotIn2.Location = New System.Drawing.Point(112, 298)
        Me.txt_SlotIn2.Name = "txt_SlotIn2"
        Me.txt_SlotIn2.Size = New System.Drawing.Size(90, 20)
        '
        'lbl_SlotChange2
        '
        Me.lbl_SlotChange2.AutoSize = True
        Me.lbl_SlotChange2.Location = New System.Drawing.Point(8, 327)
        Me.lbl_SlotChange2.Name = "lbl_SlotChange2"
        Me.lbl_SlotChange2.Text = "Slot Change 2"
        '
        'txt_SlotChange2
        '
        Me.txt_SlotChange2.Location = New System.Drawing.Point(112, 324)
        Me.txt_SlotChange2.Name = "txt_SlotChange2"
        Me.txt_SlotChange2.Size = New System.Drawing.Size(90, 20)
        '
        'lbl_SlotRed2
        '
        Me.lbl_SlotRed2.AutoSize = True
        Me.lbl_SlotRed2.Location = New System.Drawing.Point(8, 353)
        Me.lbl_SlotRed2.Name = "lbl_SlotRed2"
        Me.lbl_SlotRed2.Text = "Slot Red 2"
        '
        'txt_SlotRed2
        '
        Me.txt_SlotRed2.Location = New System.Drawing.Point(112, 350)
        Me.txt_SlotRed2.Name = "txt_SlotRed2"
        Me.txt_SlotRed2.Size = New System.Drawing.Size(90, 20)
        '
        'lbl_SlotGreen2
        '
        Me.lbl_SlotGreen2.AutoSize = True
        Me.lbl_SlotGreen2.Location = New System.Drawing.Point(8, 379)
        Me.lbl_SlotGreen2.Name = "lbl_SlotGreen2"
        Me.lbl_SlotGreen2.Text = "Slot Green 2"
        '
        'txt_SlotGreen2
        '
        Me.txt_SlotGreen2.Location = New System.Drawing.Point(112, 376)
        Me.txt_SlotGreen2.Name = "txt_SlotGreen2"
        Me.txt_SlotGreen2.Size = New System.Drawing.Size(90, 20)
        '
        'lbl_SlotBlue2
        '
        Me.lbl_SlotBlue2.AutoSize = True
        Me.lbl_SlotBlue2.Location = New System.Drawing.Point(8, 405)
        Me.lbl_SlotBlue2.Name = "lbl_SlotBlue2"
        Me.lbl_SlotBlue2.Text = "Slot Blue 2"
        '
        'txt_SlotBlue2
        '
        Me.txt_SlotBlue2.Location = New System.Drawing.Point(112, 402)
        Me.txt_SlotBlue2.Name = "txt_SlotBlue2"
        Me.txt_SlotBlue2.Size = New System.Drawing.Size(90, 20)
        '
        'pic_Video
        '
        Me.pic_Video.BackColor = System.Drawing.Color.Black
        Me.pic_Video.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pic_Video.Location = New System.Drawing.Point(210, 0)
        Me.pic_Video.Name = "pic_Video"
        Me.pic_Video.Size = New System.Drawing.Size(430, 440)
        '
        'tmr_Video
        '
        Me.tmr_Video.Interval = 30
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(640, 440)
        Me.Controls.Add(Me.pic_Video)
        Me.Controls.Add(Me.pnl_Controls)
        Me.Name = "Form1"
        Me.pnl_Controls.ResumeLayout(False)
        Me.pnl_Controls.PerformLayout()
        CType(Me.pic_Video, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tk_Position1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tk_Position2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnl_Controls As System.Windows.Forms.Panel
    Friend WithEvents pic_Video As System.Windows.Forms.PictureBox
    Friend WithEvents chk_Enable1 As System.Windows.Forms.CheckBox
    Friend WithEvents tk_Position1 As System.Windows.Forms.TrackBar
    Friend WithEvents lbl_SlotIn1 As System.Windows.Forms.Label
    Friend WithEvents txt_SlotIn1 As System.Windows.Forms.TextBox
    Friend WithEvents lbl_SlotChange1 As System.Windows.Forms.Label
    Friend WithEvents txt_SlotChange1 As System.Windows.Forms.TextBox
    Friend WithEvents lbl_SlotRed1 As System.Windows.Forms.Label
    Friend WithEvents txt_SlotRed1 As System.Windows.Forms.TextBox
    Friend WithEvents lbl_SlotGreen1 As System.Windows.Forms.Label
    Friend WithEvents txt_SlotGreen1 As System.Windows.Forms.TextBox
    Friend WithEvents lbl_SlotBlue1 As System.Windows.Forms.Label
    Friend WithEvents txt_SlotBlue1 As System.Windows.Forms.TextBox
    Friend WithEvents chk_Enable2 As System.Windows.Forms.CheckBox
    Friend WithEvents tk_Position2 As System.Windows.Forms.TrackBar
    Friend WithEvents lbl_SlotIn2 As System.Windows.Forms.Label
    Friend WithEvents txt_SlotIn2 As System.Windows.Forms.TextBox
    Friend WithEvents lbl_SlotChange2 As System.Windows.Forms.Label
    Friend WithEvents txt_SlotChange2 As System.Windows.Forms.TextBox
    Friend WithEvents lbl_SlotRed2 As System.Windows.Forms.Label
    Friend WithEvents txt_SlotRed2 As System.Windows.Forms.TextBox
    Friend WithEvents lbl_SlotGreen2 As System.Windows.Forms.Label
    Friend WithEvents txt_SlotGreen2 As System.Windows.Forms.TextBox
    Friend WithEvents lbl_SlotBlue2 As System.Windows.Forms.Label
    Friend WithEvents txt_SlotBlue2 As System.Windows.Forms.TextBox
    Friend WithEvents tmr_Video As System.Windows.Forms.Timer
End Class
