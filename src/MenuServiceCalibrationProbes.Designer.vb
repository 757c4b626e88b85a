<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MenuServiceCalibrationProbes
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
        Me.picboxSoftD = New System.Windows.Forms.PictureBox
        Me.picboxHeaderInfo = New System.Windows.Forms.PictureBox
        Me.picboxSoftA = New System.Windows.Forms.PictureBox
        Me.timerUpdateHeader = New System.Windows.Forms.Timer
        Me.picboxSoftC = New System.Windows.Forms.PictureBox
        Me.picboxSoftB = New System.Windows.Forms.PictureBox
        Me.panelStd = New System.Windows.Forms.Panel
        Me.labStdCount = New System.Windows.Forms.Label
        Me.Label28 = New System.Windows.Forms.Label
        Me.labStdMean = New System.Windows.Forms.Label
        Me.Label30 = New System.Windows.Forms.Label
        Me.labStdMax = New System.Windows.Forms.Label
        Me.labStdMin = New System.Windows.Forms.Label
        Me.labStdSpread = New System.Windows.Forms.Label
        Me.Label19 = New System.Windows.Forms.Label
        Me.labStdTempRT = New System.Windows.Forms.Label
        Me.labStdConst = New System.Windows.Forms.Label
        Me.labStdName = New System.Windows.Forms.Label
        Me.labStdTemp = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.panelCombin = New System.Windows.Forms.Panel
        Me.labCombinPresser = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.labCombinTemp = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.panelPeltier = New System.Windows.Forms.Panel
        Me.Label9 = New System.Windows.Forms.Label
        Me.labTECReset = New System.Windows.Forms.Label
        Me.Label17 = New System.Windows.Forms.Label
        Me.labPCBTemp = New System.Windows.Forms.Label
        Me.Label21 = New System.Windows.Forms.Label
        Me.labFanPower = New System.Windows.Forms.Label
        Me.Label23 = New System.Windows.Forms.Label
        Me.labTHotLim = New System.Windows.Forms.Label
        Me.Label25 = New System.Windows.Forms.Label
        Me.labVOutMon = New System.Windows.Forms.Label
        Me.Label27 = New System.Windows.Forms.Label
        Me.labVOut = New System.Windows.Forms.Label
        Me.Label18 = New System.Windows.Forms.Label
        Me.labTECError = New System.Windows.Forms.Label
        Me.Label20 = New System.Windows.Forms.Label
        Me.labHeatPot = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.labPrevcount = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.labTAim = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.labTHot = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.labTCont = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.timerTempData = New System.Windows.Forms.Timer
        Me.panelStd.SuspendLayout()
        Me.panelCombin.SuspendLayout()
        Me.panelPeltier.SuspendLayout()
        Me.SuspendLayout()
        '
        'labTitle
        '
        Me.labTitle.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labTitle.ForeColor = System.Drawing.Color.Black
        Me.labTitle.Location = New System.Drawing.Point(0, 0)
        Me.labTitle.Name = "labTitle"
        Me.labTitle.Size = New System.Drawing.Size(288, 23)
        Me.labTitle.Text = "Menu Template"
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
        'panelStd
        '
        Me.panelStd.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.panelStd.Controls.Add(Me.labStdCount)
        Me.panelStd.Controls.Add(Me.Label28)
        Me.panelStd.Controls.Add(Me.labStdMean)
        Me.panelStd.Controls.Add(Me.Label30)
        Me.panelStd.Controls.Add(Me.labStdMax)
        Me.panelStd.Controls.Add(Me.labStdMin)
        Me.panelStd.Controls.Add(Me.labStdSpread)
        Me.panelStd.Controls.Add(Me.Label19)
        Me.panelStd.Controls.Add(Me.labStdTempRT)
        Me.panelStd.Controls.Add(Me.labStdConst)
        Me.panelStd.Controls.Add(Me.labStdName)
        Me.panelStd.Controls.Add(Me.labStdTemp)
        Me.panelStd.Controls.Add(Me.Label4)
        Me.panelStd.Controls.Add(Me.Label3)
        Me.panelStd.Controls.Add(Me.Label1)
        Me.panelStd.Controls.Add(Me.Label2)
        Me.panelStd.Location = New System.Drawing.Point(6, 37)
        Me.panelStd.Name = "panelStd"
        Me.panelStd.Size = New System.Drawing.Size(474, 179)
        '
        'labStdCount
        '
        Me.labStdCount.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labStdCount.ForeColor = System.Drawing.Color.Black
        Me.labStdCount.Location = New System.Drawing.Point(366, 140)
        Me.labStdCount.Name = "labStdCount"
        Me.labStdCount.Size = New System.Drawing.Size(85, 28)
        Me.labStdCount.Text = "-"
        '
        'Label28
        '
        Me.Label28.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label28.ForeColor = System.Drawing.Color.Black
        Me.Label28.Location = New System.Drawing.Point(230, 140)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(87, 28)
        Me.Label28.Text = "Count:"
        '
        'labStdMean
        '
        Me.labStdMean.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labStdMean.ForeColor = System.Drawing.Color.Black
        Me.labStdMean.Location = New System.Drawing.Point(139, 140)
        Me.labStdMean.Name = "labStdMean"
        Me.labStdMean.Size = New System.Drawing.Size(85, 28)
        Me.labStdMean.Text = "-"
        '
        'Label30
        '
        Me.Label30.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label30.ForeColor = System.Drawing.Color.Black
        Me.Label30.Location = New System.Drawing.Point(0, 140)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(74, 28)
        Me.Label30.Text = "Mean:"
        '
        'labStdMax
        '
        Me.labStdMax.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labStdMax.ForeColor = System.Drawing.Color.Black
        Me.labStdMax.Location = New System.Drawing.Point(366, 112)
        Me.labStdMax.Name = "labStdMax"
        Me.labStdMax.Size = New System.Drawing.Size(85, 28)
        Me.labStdMax.Text = "-"
        '
        'labStdMin
        '
        Me.labStdMin.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labStdMin.ForeColor = System.Drawing.Color.Black
        Me.labStdMin.Location = New System.Drawing.Point(230, 112)
        Me.labStdMin.Name = "labStdMin"
        Me.labStdMin.Size = New System.Drawing.Size(74, 28)
        Me.labStdMin.Text = "Max:"
        '
        'labStdSpread
        '
        Me.labStdSpread.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labStdSpread.ForeColor = System.Drawing.Color.Black
        Me.labStdSpread.Location = New System.Drawing.Point(139, 112)
        Me.labStdSpread.Name = "labStdSpread"
        Me.labStdSpread.Size = New System.Drawing.Size(85, 28)
        Me.labStdSpread.Text = "-"
        '
        'Label19
        '
        Me.Label19.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label19.ForeColor = System.Drawing.Color.Black
        Me.Label19.Location = New System.Drawing.Point(0, 112)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(74, 28)
        Me.Label19.Text = "Spread:"
        '
        'labStdTempRT
        '
        Me.labStdTempRT.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labStdTempRT.ForeColor = System.Drawing.Color.Black
        Me.labStdTempRT.Location = New System.Drawing.Point(139, 84)
        Me.labStdTempRT.Name = "labStdTempRT"
        Me.labStdTempRT.Size = New System.Drawing.Size(195, 28)
        Me.labStdTempRT.Text = "-"
        '
        'labStdConst
        '
        Me.labStdConst.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labStdConst.ForeColor = System.Drawing.Color.Black
        Me.labStdConst.Location = New System.Drawing.Point(139, 56)
        Me.labStdConst.Name = "labStdConst"
        Me.labStdConst.Size = New System.Drawing.Size(195, 28)
        Me.labStdConst.Text = "-"
        '
        'labStdName
        '
        Me.labStdName.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labStdName.ForeColor = System.Drawing.Color.Black
        Me.labStdName.Location = New System.Drawing.Point(139, 0)
        Me.labStdName.Name = "labStdName"
        Me.labStdName.Size = New System.Drawing.Size(195, 28)
        Me.labStdName.Text = "-"
        '
        'labStdTemp
        '
        Me.labStdTemp.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labStdTemp.ForeColor = System.Drawing.Color.Black
        Me.labStdTemp.Location = New System.Drawing.Point(139, 28)
        Me.labStdTemp.Name = "labStdTemp"
        Me.labStdTemp.Size = New System.Drawing.Size(195, 28)
        Me.labStdTemp.Text = "-"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(0, 84)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(74, 28)
        Me.Label4.Text = "temprt:"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(0, 56)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(74, 28)
        Me.Label3.Text = "Const:"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(74, 28)
        Me.Label1.Text = "Name:"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(0, 28)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(74, 28)
        Me.Label2.Text = "Temp:"
        '
        'panelCombin
        '
        Me.panelCombin.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.panelCombin.Controls.Add(Me.labCombinPresser)
        Me.panelCombin.Controls.Add(Me.Label7)
        Me.panelCombin.Controls.Add(Me.labCombinTemp)
        Me.panelCombin.Controls.Add(Me.Label10)
        Me.panelCombin.Controls.Add(Me.Label11)
        Me.panelCombin.Controls.Add(Me.Label12)
        Me.panelCombin.Location = New System.Drawing.Point(520, 188)
        Me.panelCombin.Name = "panelCombin"
        Me.panelCombin.Size = New System.Drawing.Size(474, 179)
        Me.panelCombin.Visible = False
        '
        'labCombinPresser
        '
        Me.labCombinPresser.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labCombinPresser.ForeColor = System.Drawing.Color.Black
        Me.labCombinPresser.Location = New System.Drawing.Point(139, 56)
        Me.labCombinPresser.Name = "labCombinPresser"
        Me.labCombinPresser.Size = New System.Drawing.Size(195, 28)
        Me.labCombinPresser.Text = "-"
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label7.ForeColor = System.Drawing.Color.Black
        Me.Label7.Location = New System.Drawing.Point(139, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(195, 28)
        Me.Label7.Text = "-"
        '
        'labCombinTemp
        '
        Me.labCombinTemp.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labCombinTemp.ForeColor = System.Drawing.Color.Black
        Me.labCombinTemp.Location = New System.Drawing.Point(139, 28)
        Me.labCombinTemp.Name = "labCombinTemp"
        Me.labCombinTemp.Size = New System.Drawing.Size(195, 28)
        Me.labCombinTemp.Text = "-"
        '
        'Label10
        '
        Me.Label10.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label10.ForeColor = System.Drawing.Color.Black
        Me.Label10.Location = New System.Drawing.Point(0, 56)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(119, 28)
        Me.Label10.Text = "Presser pos:"
        '
        'Label11
        '
        Me.Label11.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label11.ForeColor = System.Drawing.Color.Black
        Me.Label11.Location = New System.Drawing.Point(0, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(74, 28)
        Me.Label11.Text = "Name:"
        '
        'Label12
        '
        Me.Label12.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label12.ForeColor = System.Drawing.Color.Black
        Me.Label12.Location = New System.Drawing.Point(0, 28)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(74, 28)
        Me.Label12.Text = "Temp:"
        '
        'panelPeltier
        '
        Me.panelPeltier.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.panelPeltier.Controls.Add(Me.Label9)
        Me.panelPeltier.Controls.Add(Me.labTECReset)
        Me.panelPeltier.Controls.Add(Me.Label17)
        Me.panelPeltier.Controls.Add(Me.labPCBTemp)
        Me.panelPeltier.Controls.Add(Me.Label21)
        Me.panelPeltier.Controls.Add(Me.labFanPower)
        Me.panelPeltier.Controls.Add(Me.Label23)
        Me.panelPeltier.Controls.Add(Me.labTHotLim)
        Me.panelPeltier.Controls.Add(Me.Label25)
        Me.panelPeltier.Controls.Add(Me.labVOutMon)
        Me.panelPeltier.Controls.Add(Me.Label27)
        Me.panelPeltier.Controls.Add(Me.labVOut)
        Me.panelPeltier.Controls.Add(Me.Label18)
        Me.panelPeltier.Controls.Add(Me.labTECError)
        Me.panelPeltier.Controls.Add(Me.Label20)
        Me.panelPeltier.Controls.Add(Me.labHeatPot)
        Me.panelPeltier.Controls.Add(Me.Label13)
        Me.panelPeltier.Controls.Add(Me.labPrevcount)
        Me.panelPeltier.Controls.Add(Me.Label16)
        Me.panelPeltier.Controls.Add(Me.labTAim)
        Me.panelPeltier.Controls.Add(Me.Label6)
        Me.panelPeltier.Controls.Add(Me.labTHot)
        Me.panelPeltier.Controls.Add(Me.Label5)
        Me.panelPeltier.Controls.Add(Me.labTCont)
        Me.panelPeltier.Controls.Add(Me.Label8)
        Me.panelPeltier.Controls.Add(Me.Label15)
        Me.panelPeltier.Location = New System.Drawing.Point(523, 6)
        Me.panelPeltier.Name = "panelPeltier"
        Me.panelPeltier.Size = New System.Drawing.Size(474, 179)
        Me.panelPeltier.Visible = False
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label9.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label9.ForeColor = System.Drawing.Color.Black
        Me.Label9.Location = New System.Drawing.Point(247, 138)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(90, 22)
        Me.Label9.Text = "TEC Reset:"
        '
        'labTECReset
        '
        Me.labTECReset.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labTECReset.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.labTECReset.ForeColor = System.Drawing.Color.Black
        Me.labTECReset.Location = New System.Drawing.Point(343, 138)
        Me.labTECReset.Name = "labTECReset"
        Me.labTECReset.Size = New System.Drawing.Size(90, 22)
        Me.labTECReset.Text = "-"
        '
        'Label17
        '
        Me.Label17.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label17.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label17.ForeColor = System.Drawing.Color.Black
        Me.Label17.Location = New System.Drawing.Point(247, 116)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(90, 22)
        Me.Label17.Text = "PCB Temp:"
        '
        'labPCBTemp
        '
        Me.labPCBTemp.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labPCBTemp.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.labPCBTemp.ForeColor = System.Drawing.Color.Black
        Me.labPCBTemp.Location = New System.Drawing.Point(343, 116)
        Me.labPCBTemp.Name = "labPCBTemp"
        Me.labPCBTemp.Size = New System.Drawing.Size(90, 22)
        Me.labPCBTemp.Text = "-"
        '
        'Label21
        '
        Me.Label21.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label21.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label21.ForeColor = System.Drawing.Color.Black
        Me.Label21.Location = New System.Drawing.Point(247, 94)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(90, 22)
        Me.Label21.Text = "FanPower:"
        '
        'labFanPower
        '
        Me.labFanPower.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labFanPower.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.labFanPower.ForeColor = System.Drawing.Color.Black
        Me.labFanPower.Location = New System.Drawing.Point(343, 94)
        Me.labFanPower.Name = "labFanPower"
        Me.labFanPower.Size = New System.Drawing.Size(118, 22)
        Me.labFanPower.Text = "-"
        '
        'Label23
        '
        Me.Label23.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label23.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label23.ForeColor = System.Drawing.Color.Black
        Me.Label23.Location = New System.Drawing.Point(247, 72)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(90, 22)
        Me.Label23.Text = "THotLim:"
        '
        'labTHotLim
        '
        Me.labTHotLim.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labTHotLim.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.labTHotLim.ForeColor = System.Drawing.Color.Black
        Me.labTHotLim.Location = New System.Drawing.Point(343, 72)
        Me.labTHotLim.Name = "labTHotLim"
        Me.labTHotLim.Size = New System.Drawing.Size(90, 22)
        Me.labTHotLim.Text = "-"
        '
        'Label25
        '
        Me.Label25.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label25.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label25.ForeColor = System.Drawing.Color.Black
        Me.Label25.Location = New System.Drawing.Point(247, 50)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(90, 22)
        Me.Label25.Text = "VOutMon:"
        '
        'labVOutMon
        '
        Me.labVOutMon.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labVOutMon.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.labVOutMon.ForeColor = System.Drawing.Color.Black
        Me.labVOutMon.Location = New System.Drawing.Point(343, 50)
        Me.labVOutMon.Name = "labVOutMon"
        Me.labVOutMon.Size = New System.Drawing.Size(90, 22)
        Me.labVOutMon.Text = "-"
        '
        'Label27
        '
        Me.Label27.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label27.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label27.ForeColor = System.Drawing.Color.Black
        Me.Label27.Location = New System.Drawing.Point(247, 28)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(90, 22)
        Me.Label27.Text = "VOut:"
        '
        'labVOut
        '
        Me.labVOut.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labVOut.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.labVOut.ForeColor = System.Drawing.Color.Black
        Me.labVOut.Location = New System.Drawing.Point(343, 28)
        Me.labVOut.Name = "labVOut"
        Me.labVOut.Size = New System.Drawing.Size(90, 22)
        Me.labVOut.Text = "-"
        '
        'Label18
        '
        Me.Label18.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label18.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label18.ForeColor = System.Drawing.Color.Black
        Me.Label18.Location = New System.Drawing.Point(3, 138)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(90, 22)
        Me.Label18.Text = "TECError:"
        '
        'labTECError
        '
        Me.labTECError.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labTECError.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.labTECError.ForeColor = System.Drawing.Color.Black
        Me.labTECError.Location = New System.Drawing.Point(99, 138)
        Me.labTECError.Name = "labTECError"
        Me.labTECError.Size = New System.Drawing.Size(90, 22)
        Me.labTECError.Text = "-"
        '
        'Label20
        '
        Me.Label20.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label20.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label20.ForeColor = System.Drawing.Color.Black
        Me.Label20.Location = New System.Drawing.Point(3, 116)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(90, 22)
        Me.Label20.Text = "HeatPot%"
        '
        'labHeatPot
        '
        Me.labHeatPot.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labHeatPot.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.labHeatPot.ForeColor = System.Drawing.Color.Black
        Me.labHeatPot.Location = New System.Drawing.Point(99, 116)
        Me.labHeatPot.Name = "labHeatPot"
        Me.labHeatPot.Size = New System.Drawing.Size(90, 22)
        Me.labHeatPot.Text = "-"
        '
        'Label13
        '
        Me.Label13.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label13.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label13.ForeColor = System.Drawing.Color.Black
        Me.Label13.Location = New System.Drawing.Point(3, 94)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(90, 22)
        Me.Label13.Text = "Prevcount:"
        '
        'labPrevcount
        '
        Me.labPrevcount.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labPrevcount.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.labPrevcount.ForeColor = System.Drawing.Color.Black
        Me.labPrevcount.Location = New System.Drawing.Point(99, 94)
        Me.labPrevcount.Name = "labPrevcount"
        Me.labPrevcount.Size = New System.Drawing.Size(90, 22)
        Me.labPrevcount.Text = "-"
        '
        'Label16
        '
        Me.Label16.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label16.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label16.ForeColor = System.Drawing.Color.Black
        Me.Label16.Location = New System.Drawing.Point(3, 72)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(90, 22)
        Me.Label16.Text = "taim:"
        '
        'labTAim
        '
        Me.labTAim.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labTAim.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.labTAim.ForeColor = System.Drawing.Color.Black
        Me.labTAim.Location = New System.Drawing.Point(99, 72)
        Me.labTAim.Name = "labTAim"
        Me.labTAim.Size = New System.Drawing.Size(90, 22)
        Me.labTAim.Text = "-"
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label6.ForeColor = System.Drawing.Color.Black
        Me.Label6.Location = New System.Drawing.Point(3, 50)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(90, 22)
        Me.Label6.Text = "THot:"
        '
        'labTHot
        '
        Me.labTHot.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labTHot.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.labTHot.ForeColor = System.Drawing.Color.Black
        Me.labTHot.Location = New System.Drawing.Point(99, 50)
        Me.labTHot.Name = "labTHot"
        Me.labTHot.Size = New System.Drawing.Size(90, 22)
        Me.labTHot.Text = "-"
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Location = New System.Drawing.Point(3, 28)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(90, 22)
        Me.Label5.Text = "TCont:"
        '
        'labTCont
        '
        Me.labTCont.BackColor = System.Drawing.Color.FromArgb(CType(CType(176, Byte), Integer), CType(CType(176, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.labTCont.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.labTCont.ForeColor = System.Drawing.Color.Black
        Me.labTCont.Location = New System.Drawing.Point(99, 28)
        Me.labTCont.Name = "labTCont"
        Me.labTCont.Size = New System.Drawing.Size(90, 22)
        Me.labTCont.Text = "-"
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label8.ForeColor = System.Drawing.Color.Black
        Me.Label8.Location = New System.Drawing.Point(142, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(195, 28)
        Me.Label8.Text = "Peltier System"
        '
        'Label15
        '
        Me.Label15.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label15.ForeColor = System.Drawing.Color.Black
        Me.Label15.Location = New System.Drawing.Point(0, 0)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(74, 28)
        Me.Label15.Text = "Name:"
        '
        'timerTempData
        '
        Me.timerTempData.Enabled = True
        '
        'MenuServiceCalibrationProbes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.MidnightBlue
        Me.ClientSize = New System.Drawing.Size(1341, 554)
        Me.ControlBox = False
        Me.Controls.Add(Me.panelPeltier)
        Me.Controls.Add(Me.labTitle)
        Me.Controls.Add(Me.picboxSoftD)
        Me.Controls.Add(Me.picboxHeaderInfo)
        Me.Controls.Add(Me.picboxSoftA)
        Me.Controls.Add(Me.picboxSoftC)
        Me.Controls.Add(Me.picboxSoftB)
        Me.Controls.Add(Me.panelCombin)
        Me.Controls.Add(Me.panelStd)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "MenuServiceCalibrationProbes"
        Me.panelStd.ResumeLayout(False)
        Me.panelCombin.ResumeLayout(False)
        Me.panelPeltier.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents labTitle As System.Windows.Forms.Label
    Friend WithEvents picboxSoftD As System.Windows.Forms.PictureBox
    Friend WithEvents picboxHeaderInfo As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftA As System.Windows.Forms.PictureBox
    Friend WithEvents timerUpdateHeader As System.Windows.Forms.Timer
    Friend WithEvents picboxSoftC As System.Windows.Forms.PictureBox
    Friend WithEvents picboxSoftB As System.Windows.Forms.PictureBox
    Friend WithEvents panelStd As System.Windows.Forms.Panel
    Friend WithEvents labStdTempRT As System.Windows.Forms.Label
    Friend WithEvents labStdConst As System.Windows.Forms.Label
    Friend WithEvents labStdName As System.Windows.Forms.Label
    Friend WithEvents labStdTemp As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents panelCombin As System.Windows.Forms.Panel
    Friend WithEvents labCombinPresser As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents labCombinTemp As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents panelPeltier As System.Windows.Forms.Panel
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents labTECReset As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents labPCBTemp As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents labFanPower As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents labTHotLim As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents labVOutMon As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents labVOut As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents labTECError As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents labHeatPot As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents labPrevcount As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents labTAim As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents labTHot As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents labTCont As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents timerTempData As System.Windows.Forms.Timer
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents labStdMean As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents labStdMax As System.Windows.Forms.Label
    Friend WithEvents labStdMin As System.Windows.Forms.Label
    Friend WithEvents labStdSpread As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents labStdCount As System.Windows.Forms.Label
End Class
