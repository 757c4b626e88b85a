<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MenuDataSyslogEvent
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
        Me.labTitle = New System.Windows.Forms.Label()
        Me.picboxSoftD = New System.Windows.Forms.PictureBox()
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox()
        Me.picboxSoftA = New System.Windows.Forms.PictureBox()
        Me.timerUpdateHeader = New System.Windows.Forms.Timer()
        Me.picboxSoftC = New System.Windows.Forms.PictureBox()
        Me.picboxSoftB = New System.Windows.Forms.PictureBox()
        Me.labTimeCaption = New System.Windows.Forms.Label()
        Me.labDateCaption = New System.Windows.Forms.Label()
        Me.labUserCaption = New System.Windows.Forms.Label()
        Me.labTypeCaption = New System.Windows.Forms.Label()
        Me.labTextCaption = New System.Windows.Forms.Label()
        Me.labText = New System.Windows.Forms.Label()
        Me.labDate = New System.Windows.Forms.Label()
        Me.labType = New System.Windows.Forms.Label()
        Me.labUser = New System.Windows.Forms.Label()
        Me.labTime = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.White
        Me.labTitle.Location = New System.Drawing.Point(0, 0)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "System Log Entry"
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
        'timerUpdateHeader
        '
        Me.timerUpdateHeader.Enabled = True
        Me.timerUpdateHeader.Interval = 1000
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
        'labTimeCaption
        '
        Me.labTimeCaption.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTimeCaption.ForeColor = System.Drawing.Color.Black
        Me.labTimeCaption.Location = New System.Drawing.Point(10, 54)
        Me.labTimeCaption.Name = "labTimeCaption"
        Me.labTimeCaption.Size = New System.Drawing.Size(94, 25)
        Me.labTimeCaption.Text = "Time:"
        '
        'labDateCaption
        '
        Me.labDateCaption.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labDateCaption.ForeColor = System.Drawing.Color.Black
        Me.labDateCaption.Location = New System.Drawing.Point(275, 54)
        Me.labDateCaption.Name = "labDateCaption"
        Me.labDateCaption.Size = New System.Drawing.Size(87, 25)
        Me.labDateCaption.Text = "Date:"
        '
        'labUserCaption
        '
        Me.labUserCaption.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labUserCaption.ForeColor = System.Drawing.Color.Black
        Me.labUserCaption.Location = New System.Drawing.Point(10, 86)
        Me.labUserCaption.Name = "labUserCaption"
        Me.labUserCaption.Size = New System.Drawing.Size(94, 25)
        Me.labUserCaption.Text = "User:"
        '
        'labTypeCaption
        '
        Me.labTypeCaption.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTypeCaption.ForeColor = System.Drawing.Color.Black
        Me.labTypeCaption.Location = New System.Drawing.Point(275, 86)
        Me.labTypeCaption.Name = "labTypeCaption"
        Me.labTypeCaption.Size = New System.Drawing.Size(87, 25)
        Me.labTypeCaption.Text = "Type:"
        '
        'labTextCaption
        '
        Me.labTextCaption.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTextCaption.ForeColor = System.Drawing.Color.Black
        Me.labTextCaption.Location = New System.Drawing.Point(10, 124)
        Me.labTextCaption.Name = "labTextCaption"
        Me.labTextCaption.Size = New System.Drawing.Size(94, 25)
        Me.labTextCaption.Text = "Text:"
        '
        'labText
        '
        Me.labText.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labText.ForeColor = System.Drawing.Color.Black
        Me.labText.Location = New System.Drawing.Point(110, 124)
        Me.labText.Name = "labText"
        Me.labText.Size = New System.Drawing.Size(364, 89)
        Me.labText.Text = "Label6"
        Me.labText.Visible = False
        '
        'labDate
        '
        Me.labDate.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labDate.ForeColor = System.Drawing.Color.Black
        Me.labDate.Location = New System.Drawing.Point(368, 54)
        Me.labDate.Name = "labDate"
        Me.labDate.Size = New System.Drawing.Size(102, 25)
        Me.labDate.Text = "02/10/12"
        '
        'labType
        '
        Me.labType.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labType.ForeColor = System.Drawing.Color.Black
        Me.labType.Location = New System.Drawing.Point(368, 86)
        Me.labType.Name = "labType"
        Me.labType.Size = New System.Drawing.Size(102, 25)
        Me.labType.Text = "Security"
        '
        'labUser
        '
        Me.labUser.ForeColor = System.Drawing.Color.Black
        Me.labUser.Location = New System.Drawing.Point(110, 93)
        Me.labUser.Name = "labUser"
        Me.labUser.Size = New System.Drawing.Size(159, 25)
        Me.labUser.Text = "mwmwmwmwmwmwmw"
        '
        'labTime
        '
        Me.labTime.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTime.ForeColor = System.Drawing.Color.Black
        Me.labTime.Location = New System.Drawing.Point(110, 54)
        Me.labTime.Name = "labTime"
        Me.labTime.Size = New System.Drawing.Size(130, 25)
        Me.labTime.Text = "02/10/12"
        '
        'MenuToolsSyslogEvent
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.labUser)
        Me.Controls.Add(Me.labTime)
        Me.Controls.Add(Me.labType)
        Me.Controls.Add(Me.labDate)
        Me.Controls.Add(Me.labText)
        Me.Controls.Add(Me.labTextCaption)
        Me.Controls.Add(Me.labTypeCaption)
        Me.Controls.Add(Me.labUserCaption)
        Me.Controls.Add(Me.labDateCaption)
        Me.Controls.Add(Me.labTimeCaption)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "MenuToolsSyslogEvent"
        Me.Text = "MenuToolsSyslogEvent"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents labTitle As System.Windows.Forms.Label
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    Friend WithEvents timerUpdateHeader As System.Windows.Forms.Timer
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents labTimeCaption As System.Windows.Forms.Label
    Friend WithEvents labDateCaption As System.Windows.Forms.Label
    Friend WithEvents labUserCaption As System.Windows.Forms.Label
    Friend WithEvents labTypeCaption As System.Windows.Forms.Label
    Friend WithEvents labTextCaption As System.Windows.Forms.Label
    Friend WithEvents labText As System.Windows.Forms.Label
    Friend WithEvents labDate As System.Windows.Forms.Label
    Friend WithEvents labType As System.Windows.Forms.Label
    Friend WithEvents labUser As System.Windows.Forms.Label
    Friend WithEvents labTime As System.Windows.Forms.Label
End Class
