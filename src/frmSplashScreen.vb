' Shows the startup screen: it lays out the standard header and soft-key areas, paints the
' instrument artwork and model number, then, when a one-shot timer fires, brings the sensor up and
' reconciles calibration between sensor and instrument. Load sets up the controls and starts
' TimerOneTimeOnly. Paint redraws the artwork. The tick handler power-cycles the sensor while its
' readings stay blank, then either pushes calibration to it or compares values through
' checkpolinfo. After the optional unlock and setup wizard steps, setting DialogResult to OK
' closes the form when it is shown modally.
Option Strict Off
Option Explicit On 

Imports System.Drawing.Imaging

Public Class frmSplashScreen
    ''' <summary>
    ''' Sized 480 wide by headerheight, drawn once in Load and then used as the image of
    ''' picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Cursor.Hide()

        Me.BackColor = backgroundcolour

        Dim formgraphic As Graphics
        ' This Graphics is only needed while layoutstdobjects measures and positions the controls,
        ' so it is disposed straight after.
        formgraphic = Me.CreateGraphics
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, formgraphic)
        formgraphic.Dispose()

        globalheadercolour = COLOUR_HEADER_SUCCESS
        labTitle.Text = lang.names(120)
        If config.service.startupgreeting = "" Then
            labStatus.Text = lang.dialogs(208)
        Else
            labStatus.Text = config.service.startupgreeting
        End If

        labTitle.Font = stdfont
        labStatus.Font = stdfontbold
        ' The tick is handled by the message loop after Load returns, so the slow sensor start-up
        ' does not hold up the form's first display.
        TimerOneTimeOnly.Enabled = True

        ' The shared header drawing surface and its width counter are reset so drawHeader starts
        ' from a blank header.
        headerinfographic.Clear(Color.Black)
        headerinfowidth = 0
        drawHeader(headerbitmap, labTitle.Text)
        Me.picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub frmSplashScreen_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' The power LED and backlight are set again on every repaint, not only once at start-up.
        Power_LED(1)    'Set the Power LED status on.
        BackLight(config.disp.backlight)

        e.Graphics.Clear(Color.Black)

        'Form Area.
        Dim bgbrush As New SolidBrush(backgroundcolour)
        ' Leaves a 4-pixel black band below the header and above the footer. For example, with
        ' screenheight 272, headerheight 30 and footerheight 30, the fill starts at y 34 and is
        ' 204 high.
        e.Graphics.FillRectangle(bgbrush, 0, headerheight + 4, 480, screenheight - footerheight - headerheight - 8)
        bgbrush.Dispose()

        Dim picture As Bitmap
        If instrument.isADP() Then
            picture = My.Resources.bmSplashADP
        Else
            picture = My.Resources.bmSplashADS
        End If
        Dim ia As New ImageAttributes
        ' Using the top-left pixel's colour as both ends of the key makes every pixel of that
        ' colour transparent, so the artwork's background does not cover the form colour.
        ia.SetColorKey(picture.GetPixel(0, 0), picture.GetPixel(0, 0))
        Dim rec As Rectangle = New Rectangle(13, 79, picture.Width, picture.Height)

        Const INSTRUMENT_MODEL_FONT_SIZE As Single = 47
        Dim instrtypefont As New Font("Arial", INSTRUMENT_MODEL_FONT_SIZE, FontStyle.Bold)
        e.Graphics.DrawImage(picture, rec, 0, 0, picture.Width, picture.Height, GraphicsUnit.Pixel, ia)
        ' Drops the first three characters of the model, so "ADP430" is drawn as "430". A model
        ' shorter than three characters makes Substring throw.
        e.Graphics.DrawString(instrument.model.Substring(3), instrtypefont, stdbrushblack, 186, 91)
        instrtypefont.Dispose()
        ia.Dispose()
        picture.Dispose()
    End Sub

    Private Sub TimerOneTimeOnly_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerOneTimeOnly.Tick
        ' Disabled first so the start-up sequence runs once.
        TimerOneTimeOnly.Enabled = False
        syslog.add(classsyslog.types.info, "Instrument switched ON.")

        switchpolon()
        pol.collect()
        With pol

            ' Only a reading where all twelve fields are zero and the buffer is blocked counts as
            ' dead. Any change in one of them ends the loop, and there is no cap on the number of
            ' power cycles.
            While .phaseavg = 0 And .phase = 0 And .phasefreq = 0 And .level = 0 And .cvled = 0 And .polbufstatus = classPol.polbufstatuses.blocked And .leveldb = 0 And .absod = 0 And .odz = 0 And .od = 0 And .motorfluc = 0 And .motorv = 0
                'Something is seriously wrong.
                labStatus.Text = "Power cycling sensor - Off"
                switchpoloff()

                labStatus.Text = "Power cycling sensor - Waiting"
                dozems(1000)
                labStatus.Text = "Power cycling sensor - On"
                switchpolon()
                dozems(1000)

                syslog.add(classsyslog.types.warning, "Sensor startup reset executed.")
                labStatus.Text = "Power cycling sensor - Validating"
                .collect()
            End While

        End With

        ' A pending default request pushes calibration to the sensor and clears the flag.
        ' Otherwise the sensor's info is read and checked against the stored values.
        If pol.defaultrequested Then
            sendpolcalib()
            pol.defaultrequested = False
        Else
            pol.getinfo()
            checkpolinfo()
        End If

        If config.service.startuplock Then
            frmUnlockScreen.ShowDialog()
        End If

        ' The wizard flag is cleared and saved afterwards, so the wizard runs on a single
        ' start-up.
        If config.service.setupwizard <> 0 Then
            globalheadercolour = COLOUR_HEADER_DANGER
            executeSetupWizard()
            config.service.setupwizard = 0
            config.service.save(False)
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    Private Sub picboxHeaderInfo_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxHeaderInfo.Paint
    End Sub

    ''' <summary>
    ''' Builds a bit mask of mismatches: 1 is serial, 2 is current span, 4 is factory span, 8 is
    ''' current vledsp, 16 is factory vledsp and 32 is wavconst. Values within 0.00001 count as
    ''' equal. For example, a span and a wavconst mismatch give 2 Or 32 = 34, and any nonzero mask
    ''' prompts the user.
    ''' </summary>
    Private Sub checkpolinfo()
        Dim msgresult, Index As Integer
        Dim modellist() As String
        Dim ADPcount As Integer

        msgresult = 0

        ' Serials are compared only when both are at least 7 characters long, and then only
        ' characters 2 to 6, so the two-character prefix is ignored.
        If pol.serial.Length >= 7 And instrument.serialno.Length >= 7 Then
            If pol.serial.Substring(2, 5) <> instrument.serialno.Substring(2, 5) Then
                msgresult = msgresult Or 1
            End If
        End If


        If Math.Abs(pol.spancu - calib.current.spanconst) > 0.00001 Then
            msgresult = msgresult Or 2
        End If

        If Math.Abs(pol.spanfc - calib.factory.spanconst) > 0.00001 Then
            msgresult = msgresult Or 4
        End If

        If Math.Abs(pol.vledsp - calib.current.vledsp) > 0.00001 Then
            msgresult = msgresult Or 8
        End If

        If Math.Abs(pol.vledspfc - calib.factory.vledsp) > 0.00001 Then
            msgresult = msgresult Or 16
        End If

        If Math.Abs(pol.wavconst - calib.wavconst) > 0.00001 Then
            msgresult = msgresult Or 32
        End If

        If msgresult <> 0 Then
            'Import 61-A36 Calibration?
            If msgpopup.showdialog(lang.dialogs(9), "New 61-A36 detected, import calibration from 61-A36?", lang.keyrefsmuli(New Integer() {1, 0, 18, 19}), 3, False, False, False, False, False) = 4 Then
                If instrument.serialno = "PA00000" Then
                    Index = 0
                    modellist = {"ADP430", "ADP450", "ADS435", "ADS455", "ADS438", "ADS458"}
                    Dim i As Integer
                    ' Index stays 0 if the current model is not in the list.
                    For i = 0 To modellist.Count - 1
                        If instrument.model = modellist(i) Then Index = i
                    Next

                    Dim switch As Boolean = False
                    Dim i2 As Byte = 0

                    ' The list is shown again until the user confirms with 4. An answer of 1
                    ' quits, and any other answer reopens the list.
                    Do
                        switch = False
                        alist.autolistfromarray(Index, "Set Instrument Model...", modellist, False)
                        If alist.action = classalist.actionresult.selected Then
                            i2 = CByte(msgpopup.showdialog(lang.dialogs(9), "Confirm that this instrument is a " + modellist(Index) + ".", lang.keyrefsmuli(New Integer() {1, 0, 18, 19}), 7, False, False, False, False, False))
                            If i2 = 4 Then
                                switch = True
                            ElseIf i2 = 1 Then
                                alist.action = classalist.actionresult.quit
                            End If
                        End If
                    Loop Until switch = True Or alist.action = classalist.actionresult.quit

                    ' The model is only changed after a confirmed choice. Settings derived from it
                    ' are recomputed, and the value from polgetprobeconst is stored as
                    ' scalefactor(0).
                    If alist.action = classalist.actionresult.selected Then
                        instrument.model = modellist(Index)
                        instrument.setupmaxresol()
                        instrument.setupusepeltier()
                        instrument.save()

                        ADPcount = polgetprobeconst()
                        tempconsts.scalefactor(0) = ADPcount
                        tempconsts.save()

                    End If
                End If

                If pol.serial.Length >= 7 Then
                    ' The instrument serial becomes "PA" followed by the sensor serial's
                    ' characters 2 to 6.
                    instrument.serialno = "PA" + pol.serial.Substring(2, 5)
                End If
                calib.current.spanconst = pol.spancu
                calib.current.vledsp = pol.vledsp
                calib.factory.spanconst = pol.spanfc
                calib.factory.vledsp = pol.vledspfc
                calib.wavconst = pol.wavconst
                calib.save()
                instrument.save()
            Else
                sendpolcalib()

                MenuServiceSettingsLEDAuto.aimabsod = 0.5F
                MenuServiceSettingsLEDAuto.ShowDialog()
                savepolnv()
            End If
        End If

    End Sub

End Class
