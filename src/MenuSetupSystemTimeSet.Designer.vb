<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MenuSetupSystemTimeSet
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.labTitle = New System.Windows.Forms.Label
        Me.timerUpdateHeader = New System.Windows.Forms.Timer
        Me.picboxSoftD = New System.Windows.Forms.PictureBox
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox
        Me.picboxSoftA = New System.Windows.Forms.PictureBox
        Me.picboxSoftC = New System.Windows.Forms.PictureBox
        Me.picboxSoftB = New System.Windows.Forms.PictureBox
        Me.txtHour0 = New System.Windows.Forms.TextBox
        Me.txtHour1 = New System.Windows.Forms.TextBox
        Me.txtMin1 = New System.Windows.Forms.TextBox
        Me.txtMin0 = New System.Windows.Forms.TextBox
        Me.txtMon0 = New System.Windows.Forms.TextBox
        Me.txtDay1 = New System.Windows.Forms.TextBox
        Me.txtDay0 = New System.Windows.Forms.TextBox
        Me.txtMon1 = New System.Windows.Forms.TextBox
        Me.txtYear1 = New System.Windows.Forms.TextBox
        Me.txtYear0 = New System.Windows.Forms.TextBox
        Me.labInstructions = New System.Windows.Forms.Label
        Me.labTimeA0 = New System.Windows.Forms.Label
        Me.labTimeA1 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.labTimeB0 = New System.Windows.Forms.Label
        Me.labTimeB1 = New System.Windows.Forms.Label
        Me.labDateA0 = New System.Windows.Forms.Label
        Me.labDateA1 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.labDateB0 = New System.Windows.Forms.Label
        Me.labDateB1 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.labDateC0 = New System.Windows.Forms.Label
        Me.labDateC1 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.White
        Me.labTitle.Location = New System.Drawing.Point(0, 0)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "Set Clock"
        '
        'timerUpdateHeader
        '
        Me.timerUpdateHeader.Enabled = True
        Me.timerUpdateHeader.Interval = 1000
        '
        'picboxSoftD
        '
        Me.picboxSoftD.Location = New System.Drawing.Point(361, 236)
        Me.picboxSoftD.Name = "picboxSoftD"
        Me.picboxSoftD.Size = New System.Drawing.Size(116, 25)
        '
        'picboxHeaderInfo
        '
        Me.picboxHeaderInfo.Location = New System.Drawing.Point(294, 0)
        Me.picboxHeaderInfo.Name = "picboxHeaderInfo"
        Me.picboxHeaderInfo.Size = New System.Drawing.Size(186, 24)
        '
        'picboxSoftA
        '
        Me.picboxSoftA.Location = New System.Drawing.Point(0, 236)
        Me.picboxSoftA.Name = "picboxSoftA"
        Me.picboxSoftA.Size = New System.Drawing.Size(108, 25)
        '
        'picboxSoftC
        '
        Me.picboxSoftC.Location = New System.Drawing.Point(236, 236)
        Me.picboxSoftC.Name = "picboxSoftC"
        Me.picboxSoftC.Size = New System.Drawing.Size(116, 25)
        '
        'picboxSoftB
        '
        Me.picboxSoftB.Location = New System.Drawing.Point(114, 236)
        Me.picboxSoftB.Name = "picboxSoftB"
        Me.picboxSoftB.Size = New System.Drawing.Size(116, 25)
        '
        'txtHour0
        '
        Me.txtHour0.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.txtHour0.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtHour0.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtHour0.ForeColor = System.Drawing.Color.Black
        Me.txtHour0.Location = New System.Drawing.Point(25, 169)
        Me.txtHour0.Name = "txtHour0"
        Me.txtHour0.Size = New System.Drawing.Size(26, 29)
        Me.txtHour0.TabIndex = 0
        Me.txtHour0.Text = "1"
        '
        'txtHour1
        '
        Me.txtHour1.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.txtHour1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtHour1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtHour1.ForeColor = System.Drawing.Color.Black
        Me.txtHour1.Location = New System.Drawing.Point(57, 169)
        Me.txtHour1.Name = "txtHour1"
        Me.txtHour1.Size = New System.Drawing.Size(26, 29)
        Me.txtHour1.TabIndex = 1
        Me.txtHour1.Text = "2"
        '
        'txtMin1
        '
        Me.txtMin1.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.txtMin1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMin1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtMin1.ForeColor = System.Drawing.Color.Black
        Me.txtMin1.Location = New System.Drawing.Point(153, 169)
        Me.txtMin1.Name = "txtMin1"
        Me.txtMin1.Size = New System.Drawing.Size(26, 29)
        Me.txtMin1.TabIndex = 3
        Me.txtMin1.Text = "4"
        '
        'txtMin0
        '
        Me.txtMin0.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.txtMin0.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMin0.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtMin0.ForeColor = System.Drawing.Color.Black
        Me.txtMin0.Location = New System.Drawing.Point(121, 169)
        Me.txtMin0.Name = "txtMin0"
        Me.txtMin0.Size = New System.Drawing.Size(26, 29)
        Me.txtMin0.TabIndex = 2
        Me.txtMin0.Text = "3"
        '
        'txtMon0
        '
        Me.txtMon0.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.txtMon0.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMon0.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtMon0.ForeColor = System.Drawing.Color.Black
        Me.txtMon0.Location = New System.Drawing.Point(303, 169)
        Me.txtMon0.Name = "txtMon0"
        Me.txtMon0.Size = New System.Drawing.Size(26, 29)
        Me.txtMon0.TabIndex = 6
        Me.txtMon0.Text = "6"
        '
        'txtDay1
        '
        Me.txtDay1.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.txtDay1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtDay1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtDay1.ForeColor = System.Drawing.Color.Black
        Me.txtDay1.Location = New System.Drawing.Point(239, 169)
        Me.txtDay1.Name = "txtDay1"
        Me.txtDay1.Size = New System.Drawing.Size(26, 29)
        Me.txtDay1.TabIndex = 5
        Me.txtDay1.Text = "1"
        '
        'txtDay0
        '
        Me.txtDay0.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.txtDay0.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtDay0.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtDay0.ForeColor = System.Drawing.Color.Black
        Me.txtDay0.Location = New System.Drawing.Point(207, 169)
        Me.txtDay0.Name = "txtDay0"
        Me.txtDay0.Size = New System.Drawing.Size(26, 29)
        Me.txtDay0.TabIndex = 4
        Me.txtDay0.Text = "1"
        '
        'txtMon1
        '
        Me.txtMon1.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.txtMon1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMon1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtMon1.ForeColor = System.Drawing.Color.Black
        Me.txtMon1.Location = New System.Drawing.Point(335, 169)
        Me.txtMon1.Name = "txtMon1"
        Me.txtMon1.Size = New System.Drawing.Size(26, 29)
        Me.txtMon1.TabIndex = 7
        Me.txtMon1.Text = "7"
        '
        'txtYear1
        '
        Me.txtYear1.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.txtYear1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtYear1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtYear1.ForeColor = System.Drawing.Color.Black
        Me.txtYear1.Location = New System.Drawing.Point(429, 169)
        Me.txtYear1.Name = "txtYear1"
        Me.txtYear1.Size = New System.Drawing.Size(26, 29)
        Me.txtYear1.TabIndex = 9
        Me.txtYear1.Text = "9"
        '
        'txtYear0
        '
        Me.txtYear0.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.txtYear0.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtYear0.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtYear0.ForeColor = System.Drawing.Color.Black
        Me.txtYear0.Location = New System.Drawing.Point(397, 169)
        Me.txtYear0.Name = "txtYear0"
        Me.txtYear0.Size = New System.Drawing.Size(26, 29)
        Me.txtYear0.TabIndex = 8
        Me.txtYear0.Text = "8"
        '
        'labInstructions
        '
        Me.labInstructions.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labInstructions.ForeColor = System.Drawing.Color.Black
        Me.labInstructions.Location = New System.Drawing.Point(21, 65)
        Me.labInstructions.Name = "labInstructions"
        Me.labInstructions.Size = New System.Drawing.Size(432, 52)
        Me.labInstructions.Text = "Label1"
        '
        'labTimeA0
        '
        Me.labTimeA0.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labTimeA0.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTimeA0.Location = New System.Drawing.Point(25, 134)
        Me.labTimeA0.Name = "labTimeA0"
        Me.labTimeA0.Size = New System.Drawing.Size(26, 29)
        Me.labTimeA0.Text = "h"
        '
        'labTimeA1
        '
        Me.labTimeA1.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labTimeA1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTimeA1.Location = New System.Drawing.Point(57, 134)
        Me.labTimeA1.Name = "labTimeA1"
        Me.labTimeA1.Size = New System.Drawing.Size(26, 29)
        Me.labTimeA1.Text = "h"
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label3.Location = New System.Drawing.Point(89, 134)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(26, 29)
        Me.Label3.Text = ":"
        '
        'labTimeB0
        '
        Me.labTimeB0.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labTimeB0.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTimeB0.Location = New System.Drawing.Point(121, 134)
        Me.labTimeB0.Name = "labTimeB0"
        Me.labTimeB0.Size = New System.Drawing.Size(26, 29)
        Me.labTimeB0.Text = "m"
        '
        'labTimeB1
        '
        Me.labTimeB1.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labTimeB1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTimeB1.Location = New System.Drawing.Point(153, 134)
        Me.labTimeB1.Name = "labTimeB1"
        Me.labTimeB1.Size = New System.Drawing.Size(26, 29)
        Me.labTimeB1.Text = "m"
        '
        'labDateA0
        '
        Me.labDateA0.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labDateA0.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labDateA0.Location = New System.Drawing.Point(207, 134)
        Me.labDateA0.Name = "labDateA0"
        Me.labDateA0.Size = New System.Drawing.Size(26, 29)
        Me.labDateA0.Text = "d"
        '
        'labDateA1
        '
        Me.labDateA1.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labDateA1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labDateA1.Location = New System.Drawing.Point(239, 134)
        Me.labDateA1.Name = "labDateA1"
        Me.labDateA1.Size = New System.Drawing.Size(26, 29)
        Me.labDateA1.Text = "d"
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label8.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label8.Location = New System.Drawing.Point(271, 134)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(26, 29)
        Me.Label8.Text = "/"
        '
        'labDateB0
        '
        Me.labDateB0.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labDateB0.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labDateB0.Location = New System.Drawing.Point(303, 134)
        Me.labDateB0.Name = "labDateB0"
        Me.labDateB0.Size = New System.Drawing.Size(26, 29)
        Me.labDateB0.Text = "m"
        '
        'labDateB1
        '
        Me.labDateB1.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labDateB1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labDateB1.Location = New System.Drawing.Point(335, 134)
        Me.labDateB1.Name = "labDateB1"
        Me.labDateB1.Size = New System.Drawing.Size(26, 29)
        Me.labDateB1.Text = "m"
        '
        'Label11
        '
        Me.Label11.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label11.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label11.Location = New System.Drawing.Point(365, 134)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(26, 29)
        Me.Label11.Text = "/"
        '
        'labDateC0
        '
        Me.labDateC0.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labDateC0.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labDateC0.Location = New System.Drawing.Point(397, 134)
        Me.labDateC0.Name = "labDateC0"
        Me.labDateC0.Size = New System.Drawing.Size(26, 29)
        Me.labDateC0.Text = "y"
        '
        'labDateC1
        '
        Me.labDateC1.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labDateC1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labDateC1.Location = New System.Drawing.Point(429, 134)
        Me.labDateC1.Name = "labDateC1"
        Me.labDateC1.Size = New System.Drawing.Size(26, 29)
        Me.labDateC1.Text = "y"
        '
        'Label14
        '
        Me.Label14.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label14.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label14.Location = New System.Drawing.Point(89, 169)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(26, 29)
        Me.Label14.Text = ":"
        '
        'Label15
        '
        Me.Label15.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label15.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label15.Location = New System.Drawing.Point(271, 169)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(26, 29)
        Me.Label15.Text = "/"
        '
        'Label16
        '
        Me.Label16.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label16.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label16.Location = New System.Drawing.Point(365, 169)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(26, 29)
        Me.Label16.Text = "/"
        '
        'MenuSetupSystemTimeSet
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.MidnightBlue
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.labDateC1)
        Me.Controls.Add(Me.labDateC0)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.labDateB1)
        Me.Controls.Add(Me.labDateB0)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.labDateA1)
        Me.Controls.Add(Me.labDateA0)
        Me.Controls.Add(Me.labTimeB1)
        Me.Controls.Add(Me.labTimeB0)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.labTimeA1)
        Me.Controls.Add(Me.labInstructions)
        Me.Controls.Add(Me.txtYear1)
        Me.Controls.Add(Me.txtYear0)
        Me.Controls.Add(Me.txtMon1)
        Me.Controls.Add(Me.txtMon0)
        Me.Controls.Add(Me.txtDay1)
        Me.Controls.Add(Me.txtDay0)
        Me.Controls.Add(Me.txtMin1)
        Me.Controls.Add(Me.txtMin0)
        Me.Controls.Add(Me.txtHour1)
        Me.Controls.Add(Me.txtHour0)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.Controls.Add(Me.labTimeA0)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "MenuSetupSystemTimeSet"
        Me.Text = "MenuSetupSystemTimeSet"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents labTitle As System.Windows.Forms.Label
    Friend WithEvents timerUpdateHeader As System.Windows.Forms.Timer
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents txtHour0 As System.Windows.Forms.TextBox
    Friend WithEvents txtHour1 As System.Windows.Forms.TextBox
    Friend WithEvents txtMin1 As System.Windows.Forms.TextBox
    Friend WithEvents txtMin0 As System.Windows.Forms.TextBox
    Friend WithEvents txtMon0 As System.Windows.Forms.TextBox
    Friend WithEvents txtDay1 As System.Windows.Forms.TextBox
    Friend WithEvents txtDay0 As System.Windows.Forms.TextBox
    Friend WithEvents txtMon1 As System.Windows.Forms.TextBox
    Friend WithEvents txtYear1 As System.Windows.Forms.TextBox
    Friend WithEvents txtYear0 As System.Windows.Forms.TextBox
    Friend WithEvents labInstructions As System.Windows.Forms.Label
    Friend WithEvents labTimeA0 As System.Windows.Forms.Label
    Friend WithEvents labTimeA1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents labTimeB0 As System.Windows.Forms.Label
    Friend WithEvents labTimeB1 As System.Windows.Forms.Label
    Friend WithEvents labDateA0 As System.Windows.Forms.Label
    Friend WithEvents labDateA1 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents labDateB0 As System.Windows.Forms.Label
    Friend WithEvents labDateB1 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents labDateC0 As System.Windows.Forms.Label
    Friend WithEvents labDateC1 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
End Class
