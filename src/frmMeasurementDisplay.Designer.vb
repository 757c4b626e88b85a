<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMeasurementDisplay
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMeasurementDisplay))
        Me.picboxSoftA = New System.Windows.Forms.PictureBox
        Me.timerKeydown = New System.Windows.Forms.Timer
        Me.timerBackgroundTasksOneSecond = New System.Windows.Forms.Timer
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox
        Me.picboxSoftB = New System.Windows.Forms.PictureBox
        Me.picboxSoftC = New System.Windows.Forms.PictureBox
        Me.picboxSoftD = New System.Windows.Forms.PictureBox
        Me.labTitle = New System.Windows.Forms.Label
        Me.TimerHalfSecond = New System.Windows.Forms.Timer
        Me.PictureBoxWait = New System.Windows.Forms.PictureBox
        Me.BsVertProgressBar1 = New BSVertProgressBar
        Me.BsProgressBar = New BSProgressBar
        Me.SuspendLayout()
        '
        'picboxSoftA
        '
        Me.picboxSoftA.BackColor = System.Drawing.Color.MidnightBlue
        Me.picboxSoftA.Location = New System.Drawing.Point(0, 246)
        Me.picboxSoftA.Name = "picboxSoftA"
        Me.picboxSoftA.Size = New System.Drawing.Size(108, 25)
        '
        'timerKeydown
        '
        Me.timerKeydown.Interval = 2000
        '
        'timerBackgroundTasksOneSecond
        '
        Me.timerBackgroundTasksOneSecond.Enabled = True
        Me.timerBackgroundTasksOneSecond.Interval = 1000
        '
        'picboxHeaderInfo
        '
        Me.picboxHeaderInfo.Location = New System.Drawing.Point(294, 0)
        Me.picboxHeaderInfo.Name = "picboxHeaderInfo"
        Me.picboxHeaderInfo.Size = New System.Drawing.Size(186, 24)
        '
        'picboxSoftB
        '
        Me.picboxSoftB.Location = New System.Drawing.Point(114, 246)
        Me.picboxSoftB.Name = "picboxSoftB"
        Me.picboxSoftB.Size = New System.Drawing.Size(116, 25)
        '
        'picboxSoftC
        '
        Me.picboxSoftC.Location = New System.Drawing.Point(236, 246)
        Me.picboxSoftC.Name = "picboxSoftC"
        Me.picboxSoftC.Size = New System.Drawing.Size(116, 25)
        '
        'picboxSoftD
        '
        Me.picboxSoftD.Location = New System.Drawing.Point(361, 246)
        Me.picboxSoftD.Name = "picboxSoftD"
        Me.picboxSoftD.Size = New System.Drawing.Size(116, 25)
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.White
        Me.labTitle.Location = New System.Drawing.Point(0, 0)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "Measurement Display"
        '
        'TimerHalfSecond
        '
        Me.TimerHalfSecond.Interval = 333
        '
        'PictureBoxWait
        '
        Me.PictureBoxWait.Image = CType(resources.GetObject("PictureBoxWait.Image"), System.Drawing.Image)
        Me.PictureBoxWait.Location = New System.Drawing.Point(23, 61)
        Me.PictureBoxWait.Name = "PictureBoxWait"
        Me.PictureBoxWait.Size = New System.Drawing.Size(85, 75)
        Me.PictureBoxWait.Visible = False
        '
        'BsVertProgressBar1
        '
        Me.BsVertProgressBar1.BackColor = System.Drawing.Color.Black
        Me.BsVertProgressBar1.ForeColor = System.Drawing.Color.White
        Me.BsVertProgressBar1.Location = New System.Drawing.Point(450, 54)
        Me.BsVertProgressBar1.maximum = 100.0!
        Me.BsVertProgressBar1.Name = "BsVertProgressBar1"
        Me.BsVertProgressBar1.Size = New System.Drawing.Size(12, 85)
        Me.BsVertProgressBar1.TabIndex = 18
        '
        'BsProgressBar
        '
        Me.BsProgressBar.Location = New System.Drawing.Point(268, 61)
        Me.BsProgressBar.Name = "BsProgressBar"
        Me.BsProgressBar.Size = New System.Drawing.Size(154, 15)
        Me.BsProgressBar.TabIndex = 25
        Me.BsProgressBar.Visible = False
        '
        'frmMeasurementDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.MidnightBlue
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.BsProgressBar)
        Me.Controls.Add(Me.PictureBoxWait)
        Me.Controls.Add(Me.BsVertProgressBar1)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.ForeColor = System.Drawing.Color.White
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frmMeasurementDisplay"
        Me.Text = "Measurement Display"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    Friend WithEvents timerKeydown As System.Windows.Forms.Timer
    Friend WithEvents timerBackgroundTasksOneSecond As System.Windows.Forms.Timer
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents labTitle As System.Windows.Forms.Label
    Friend WithEvents TimerHalfSecond As System.Windows.Forms.Timer
    Friend WithEvents BsVertProgressBar1 As BSVertProgressBar
    Friend WithEvents PictureBoxWait As System.Windows.Forms.PictureBox
    Friend WithEvents BsProgressBar As BSProgressBar
End Class
