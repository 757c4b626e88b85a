<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOBDAREX_NumericalEntry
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
        Me.txtValue = New System.Windows.Forms.TextBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.labNoteCaption = New System.Windows.Forms.Label
        Me.labNote = New System.Windows.Forms.Label
        Me.labCaption = New System.Windows.Forms.Label
        Me.labTitle = New System.Windows.Forms.Label
        Me.timerKeydown = New System.Windows.Forms.Timer
        Me.picboxSoftD = New System.Windows.Forms.PictureBox
        Me.picboxSoftC = New System.Windows.Forms.PictureBox
        Me.picboxSoftB = New System.Windows.Forms.PictureBox
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox
        Me.timerUpdateHeader = New System.Windows.Forms.Timer
        Me.picboxSoftA = New System.Windows.Forms.PictureBox
        Me.paneltxtValue = New System.Windows.Forms.Panel
        Me.paneltxtValue.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtValue
        '
        Me.txtValue.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtValue.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtValue.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.txtValue.ForeColor = System.Drawing.Color.White
        Me.txtValue.Location = New System.Drawing.Point(3, 1)
        Me.txtValue.Name = "txtValue"
        Me.txtValue.Size = New System.Drawing.Size(264, 29)
        Me.txtValue.TabIndex = 20
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Black
        Me.PictureBox1.Location = New System.Drawing.Point(63, 190)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(397, 1)
        '
        'labNoteCaption
        '
        Me.labNoteCaption.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.labNoteCaption.ForeColor = System.Drawing.Color.Black
        Me.labNoteCaption.Location = New System.Drawing.Point(9, 179)
        Me.labNoteCaption.Name = "labNoteCaption"
        Me.labNoteCaption.Size = New System.Drawing.Size(51, 19)
        Me.labNoteCaption.Text = "Note"
        '
        'labNote
        '
        Me.labNote.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.labNote.ForeColor = System.Drawing.Color.Black
        Me.labNote.Location = New System.Drawing.Point(21, 201)
        Me.labNote.Name = "labNote"
        Me.labNote.Size = New System.Drawing.Size(396, 22)
        Me.labNote.Text = "Label2"
        '
        'labCaption
        '
        Me.labCaption.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labCaption.ForeColor = System.Drawing.Color.Black
        Me.labCaption.Location = New System.Drawing.Point(0, 115)
        Me.labCaption.Name = "labCaption"
        Me.labCaption.Size = New System.Drawing.Size(155, 65)
        Me.labCaption.Text = "Label1"
        Me.labCaption.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.White
        Me.labTitle.Location = New System.Drawing.Point(2, 2)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "Numerical Entry"
        Me.labTitle.Visible = False
        '
        'timerKeydown
        '
        Me.timerKeydown.Interval = 2000
        '
        'picboxSoftD
        '
        Me.picboxSoftD.Location = New System.Drawing.Point(359, 246)
        Me.picboxSoftD.Name = "picboxSoftD"
        Me.picboxSoftD.Size = New System.Drawing.Size(116, 25)
        '
        'picboxSoftC
        '
        Me.picboxSoftC.Location = New System.Drawing.Point(235, 246)
        Me.picboxSoftC.Name = "picboxSoftC"
        Me.picboxSoftC.Size = New System.Drawing.Size(116, 25)
        '
        'picboxSoftB
        '
        Me.picboxSoftB.Location = New System.Drawing.Point(116, 246)
        Me.picboxSoftB.Name = "picboxSoftB"
        Me.picboxSoftB.Size = New System.Drawing.Size(116, 25)
        '
        'picboxHeaderInfo
        '
        Me.picboxHeaderInfo.Location = New System.Drawing.Point(293, 2)
        Me.picboxHeaderInfo.Name = "picboxHeaderInfo"
        Me.picboxHeaderInfo.Size = New System.Drawing.Size(186, 24)
        '
        'timerUpdateHeader
        '
        Me.timerUpdateHeader.Enabled = True
        Me.timerUpdateHeader.Interval = 1000
        '
        'picboxSoftA
        '
        Me.picboxSoftA.Location = New System.Drawing.Point(2, 246)
        Me.picboxSoftA.Name = "picboxSoftA"
        Me.picboxSoftA.Size = New System.Drawing.Size(108, 25)
        '
        'paneltxtValue
        '
        Me.paneltxtValue.BackColor = System.Drawing.Color.White
        Me.paneltxtValue.Controls.Add(Me.txtValue)
        Me.paneltxtValue.Location = New System.Drawing.Point(161, 115)
        Me.paneltxtValue.Name = "paneltxtValue"
        Me.paneltxtValue.Size = New System.Drawing.Size(270, 29)
        '
        'frmOBDAREX_NumericalEntry
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(480, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me.paneltxtValue)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.labNoteCaption)
        Me.Controls.Add(Me.labNote)
        Me.Controls.Add(Me.labCaption)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frmOBDAREX_NumericalEntry"
        Me.Text = "frmOBDAREX_NumericalEntry"
        Me.paneltxtValue.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtValue As System.Windows.Forms.TextBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents labNoteCaption As System.Windows.Forms.Label
    Friend WithEvents labNote As System.Windows.Forms.Label
    Friend WithEvents labCaption As System.Windows.Forms.Label
    Friend WithEvents labTitle As System.Windows.Forms.Label
    Friend WithEvents timerKeydown As System.Windows.Forms.Timer
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents timerUpdateHeader As System.Windows.Forms.Timer
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    Friend WithEvents paneltxtValue As System.Windows.Forms.Panel
End Class
