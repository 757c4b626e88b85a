' Runs the instrument's power-up sequence as a modal splash form, loading one group of settings
' per tick of timerProgress and ending with DialogResult OK. The Load handler opens the
' polarimeter serial port, starts a stopwatch and starts the progress timer, while timerSpinner
' animates a spinner and a time-based progress bar. Holding F1 or Left during the first steps sets
' flags that later steps read: Left runs a settings backup/restore at step 2, and F1 held through
' step 10 offers a restore from USB or the service defaults dialog. setupregistry and
' restorememoryfromusb are helpers called from steps 9 and 10.
Imports System.IO.Ports
Public Class frmPowerUpLoading
    ''' <summary>
    ''' Set by F1 down and cleared by F1 up, so it reflects whether F1 is still held when each step
    ''' runs.
    ''' </summary>
    Dim defaultkeypressed As Boolean = False
    Dim backuprestorepressed As Boolean = False
    ''' <summary>
    ''' Measures elapsed power-up time for the progress bar; it is paused while the backup/restore
    ''' dialog is open.
    ''' </summary>
    Dim swstarted As New Stopwatch
    Dim appinfo As String = ""
    ''' <summary>
    ''' Index of the next step to run; it only increases, and keys are accepted only while it is 0
    ''' to 2.
    ''' </summary>
    Dim progress As Integer = 0

    Private Sub timerProgress_Tick_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerProgress.Tick
        ' Static, so it survives between ticks; it is set at step 3 only if F1 is held then.
        Static autodefdone As Boolean = False
        ' The timer is disabled while a step runs so that a step that blocks in a dialog or retry
        ' loop cannot be re-entered by further ticks.
        timerProgress.Enabled = False


        Select Case progress
            Case 0
                globals.config.service.load(False, True)
                polsensor.switchpoloff()
            Case 1
                globals.lang.loadavailable(False)
                globals.lang.loadlanguage("ENGLISH")
            Case 2
                If backuprestorepressed Then
                    swstarted.Stop()
                    globals.backuprestoresettings()
                    swstarted.Start()
                End If
                globals.instrument.load()
                tec.tempconsts.load()
                globals.instrument.cfrenabled = 255
                globals.maintenance.load(0, False)
                globals.maintenance.serviceinspection.load_recommendedfrequency()
                globals.syslog.load_lastbackup()
                If globals.instrument.usepeltier Then
                    Dim tryagain As Boolean = False
                    Do
                        tryagain = False
                        If tec.teccontrol.setup Then
                            tec.teccontrol.start()
                        Else
                            'Unable to communicate with TEC Driver Board
                            If globals.msgpopup.showdialog("System Message", "Unable to communicate with TEC.", ",,Ignore,Retry", 3, False, False, False, False, False) = 8 Then
                                tryagain = True
                            End If
                        End If
                    Loop While tryagain
                End If

            Case 3
                If defaultkeypressed Then autodefdone = True
                optics.calib.load()

            Case 4
                globals.methods.loadfromdatabase()

            Case 5
                globals.scales.loadfromdatabase()

            Case 6
                globals.tcs.loadfromdatabase()

            Case 7
                globals.config.loadfromdatabase()

            Case 8
                globals.users.loadfromdatabase()

            Case 9
                globals.methods.initselectedmethod()
                globals.setupzerospanmethods()
                setupregistry()
                colourandconnect.createpeltiericons()

            Case 10

                ' Both conditions are needed: F1 must have been held at step 3 and must still be
                ' held at step 10, since releasing it clears defaultkeypressed.
                If autodefdone = True And defaultkeypressed Then

                    ' A result of 4 runs the USB restore; any other choice opens the service
                    ' defaults dialog at level 3.
                    If globals.msgpopup.showdialog(globals.lang.dialogs(9), globals.lang.dialogsnext(481, 5), globals.lang.keyrefsmuli(New Integer() {1, 0, 42, 43}), 3, True, False, False, False, False) = 4 Then
                        restorememoryfromusb()
                    Else
                        MenuServiceToolsDefault.deflevel = 3
                        MenuServiceToolsDefault.ShowDialog()
                    End If

                End If

            Case 11
                timerSpinner.Enabled = False
                ' Setting DialogResult closes the modal form; progress still advances to 12 and
                ' the timer is re-enabled, but later ticks match no case.
                DialogResult = Windows.Forms.DialogResult.OK
        End Select
        progress = progress + 1
        timerProgress.Enabled = True


    End Sub

    Private Sub frmPowerUpLoading_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 And progress <= 2 Then
            defaultkeypressed = True
            ' This inner test is always true here, because the outer condition already limits
            ' progress to at most 2.
            If progress < 10 Then
                labSoftwareData.Text = "Default Request - " & appinfo
                labSoftwareData.Refresh()
            End If
            globals.autopoweron = False
        ElseIf e.KeyCode = Keys.Left And progress <= 2 Then
            backuprestorepressed = True
            labSoftwareData.Text = "Backup/Restore Request - " & appinfo
            labSoftwareData.Refresh()
        End If
    End Sub

    Private Sub frmPowerUpLoading_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Releasing a key only clears its own flag, so a request takes effect only if the key is
        ' still held when its step runs.
        If e.KeyCode = Keys.F1 And defaultkeypressed Then
            defaultkeypressed = False
            labSoftwareData.Text = "Autopower ON - " & appinfo
            labSoftwareData.Refresh()
            globals.autopoweron = True
        ElseIf e.KeyCode = Keys.Left And backuprestorepressed Then

            backuprestorepressed = False
            labSoftwareData.Text = "Backup/Restore Cancelled - " & appinfo
            labSoftwareData.Refresh()
        End If
    End Sub

    Private Sub frmPowerUpLoading_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Cursor.Hide()
        Dim lastcom As String
        ' The assembly full name has the form "Name, Version=..., Culture=...,
        ' PublicKeyToken=...", so parts 0 and 1 give the name and version.
        With System.Reflection.Assembly.GetExecutingAssembly.GetName.FullName
            lastcom = .ToString
        End With
        Dim lastcoms = lastcom.Split(","c)
        appinfo = "Application=" & lastcoms(0) & ", " & lastcoms(1)
        labSoftwareData.Text = appinfo
        swstarted.Reset()
        swstarted.Start()
        ' The port is opened here, before step 0 calls polsensor.switchpoloff; lines are
        ' CRLF-terminated and reads time out after 2000 ms.
        With globals.ComPol
            If .IsOpen = False Then
                .NewLine = vbCrLf
                .ReadTimeout = 2000
                .Open()
            End If
        End With
        ' Called directly so the first spinner frame and bar value appear before the first timer
        ' tick.
        timerSpinner_Tick(sender, e)
        picLogo.Image = My.Resources.bm_poweruplogo
        timerProgress.Enabled = True
    End Sub

    Private Sub timerSpinner_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerSpinner.Tick

        Static index As Integer = 0
        ' Maps 13 seconds to 100 percent, e.g. 6500 ms gives 6500 / 1000 / 13 * 100 = 50.
        BsProgressBar.value = swstarted.ElapsedMilliseconds / 1000 / 13 * 100

        Dim gfx As Graphics = Me.CreateGraphics()
        Dim trect, drect As Rectangle
        ' The spinner bitmap is a strip of 16-pixel frames; index 3 takes the source rectangle at
        ' x = 48, and the index wraps after frame 7, giving eight frames.
        drect = New Rectangle(16 * index, 0, 16, 16)
        trect = New Rectangle(56, 147, 16, 16)
        Dim bmpspinner As Bitmap = My.Resources.bm_tinywhiteonblack
        gfx.DrawImage(bmpspinner, trect, drect, GraphicsUnit.Pixel)
        bmpspinner.Dispose()
        gfx.Dispose()
        index += 1
        If index > 7 Then index = 0

    End Sub

    Private Sub setupregistry()
        Dim changedhappened As Boolean = False
        Dim regkey As Microsoft.Win32.RegistryKey
        Dim strResult As String


        regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\FTPD", True)
        strResult = CType(regkey.GetValue("UseAuthentication", ""), String)
        ' A missing value reads as "" and is rewritten; a non-numeric stored value would make CInt
        ' throw.
        If strResult = "" OrElse CInt(strResult) <> 1 Then
            regkey.SetValue("UseAuthentication", "1")
            changedhappened = True
        End If
        strResult = CType(regkey.GetValue("AllowAnonymous", ""), String)
        If strResult = "" OrElse CInt(strResult) <> 0 Then
            regkey.SetValue("AllowAnonymous", "0")
            changedhappened = True
        End If
        strResult = CType(regkey.GetValue("AllowAnonymousUpload", ""), String)
        If strResult = "" OrElse CInt(strResult) <> 0 Then
            regkey.SetValue("AllowAnonymousUpload", "0")
            changedhappened = True
        End If
        strResult = CType(regkey.GetValue("BaseDir", ""), String)
        ' Stored paths have no trailing backslash, so one is added before comparing.
        ' "\SDMemory\PRILATEC" therefore matches and is left unchanged.
        If strResult & "\" <> appPath Then
            ' The last character of appPath is dropped before storing, so on the next start the
            ' comparison above matches and nothing is rewritten.
            regkey.SetValue("BaseDir", appPath.Substring(0, appPath.Length - 1))
            changedhappened = True
        End If
        strResult = CType(regkey.GetValue("DefaultDir", ""), String)
        If strResult & "\" <> userPath Then
            regkey.SetValue("DefaultDir", userPath.Substring(0, userPath.Length - 1))
            changedhappened = True
        End If
        regkey.Close()

        ' The keyboard repeat rate and the FPGA file name below are corrected without setting
        ' changedhappened, so they never cause the FTP refresh.
        regkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("ControlPanel\Keybd", True)
        strResult = CType(regkey.GetValue("RepeatRate", ""), String)
        If strResult <> "0" Then
            regkey.SetValue("RepeatRate", "0")
        End If
        regkey.Close()

        ' Only a change to the FTP server keys triggers this block: it sets the login password
        ' from user member 2, refreshes the FTP0: service, waits for it to finish, then enables
        ' ActiveSync.
        If changedhappened Then
            Dim procTemp As System.Diagnostics.Process
            ' The account name depends on whether instrument.cfrenabled evaluates true; step 2
            ' sets it to 255 before this method runs at step 9.
            If globals.instrument.cfrenabled Then
                colourandconnect.NTLMSetUserInfo("administrator", globals.users.member(2).pin)
            Else
                colourandconnect.NTLMSetUserInfo("supervisor", globals.users.member(2).pin)
            End If

            procTemp = Process.Start("SERVICES", "REFRESH FTP0:")
            procTemp.WaitForExit()
            procTemp.Close()
            globals.config.service.activesyncenabled = 1
            globals.config.service.activesyncenableupdateregistry()
        End If

        regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Ident", True)
        strResult = CType(regkey.GetValue("FPGAFILENAME", ""), String)
        If strResult <> "\sdmemory\firmware\fpga.rbf" Then
            regkey.SetValue("FPGAFILENAME", "\sdmemory\firmware\fpga.rbf")
        End If
        regkey.Close()

    End Sub

    Private Sub restorememoryfromusb()

        Dim nextloop As Boolean
        Dim nobackup As Boolean
        Dim nothandled As Boolean = True
        Dim backupcancelled As Boolean = False
        Dim failedtorestore As Boolean = False
        Dim instruments As String()
        Dim backups() As String = New String() {""}
        Dim n, m As Integer


        ' The outer loop repeats only when the user picks the result-8 option on a failure
        ' message, which sets nothandled back to True.
        Do
            failedtorestore = False
            nobackup = False
            instruments = colourandconnect.usbdisk.restoreoptionsinstr

            If instruments.Length > 0 Then
                n = 0
                ' Picks an instrument, then one of its backups; if the backup query returns False
                ' or nothing is chosen, the instrument list is shown again.
                Do
                    m = 0
                    globals.alist.autolistfromarray(n, globals.lang.dialogs(491), instruments, False)
                    If globals.alist.action = classalist.actionresult.selected Then
                        If colourandconnect.usbdisk.restoreoptionsbackup(instruments(n), backups) Then
                            ' Adds one extra entry holding keyrefs(26), e.g. three backups grow to
                            ' four items, with the extra entry at index 3.
                            ReDim Preserve backups(backups.Length)
                            backups(backups.Length - 1) = globals.lang.keyrefs(26)
                            globals.alist.autolistfromarray(m, instruments(n), backups, False)
                            If globals.alist.action = classalist.actionresult.selected Then
                                ' Choosing the extra entry keeps the loop going back to the
                                ' instrument list; choosing a real backup sets nobackup and ends
                                ' the loop.
                                If globals.alist.items(m).ToString = globals.lang.keyrefs(26) Then
                                    nobackup = False
                                Else
                                    nobackup = True
                                End If
                            End If
                        End If
                    End If
                Loop Until nobackup Or globals.alist.action = classalist.actionresult.quit
                ' A restore happens only when a real backup was selected; quitting from either
                ' list marks the restore as cancelled.
                If globals.alist.action = classalist.actionresult.selected And globals.alist.items(m).ToString <> globals.lang.keyrefs(26) Then
                    Dim usbdiskname As String = ""
                    colourandconnect.usbdisk.singleusbdiskname(usbdiskname)

                    ' The compatibility check gets the backup folder with a trailing backslash,
                    ' while restorefromfolder gets the same path without one.
                    If colourandconnect.usbdisk.clonefoldercompatible(usbdiskname & "\" & instruments(n) & "\Backups\" & backups(m) & "\", True) Then
                        nextloop = colourandconnect.usbdisk.restorefromfolder(usbdiskname & "\" & instruments(n) & "\Backups\" & backups(m))
                    Else
                        nextloop = False
                        failedtorestore = True

                    End If
                Else
                    backupcancelled = True
                End If
            Else
                ' With no instruments on the USB disk, nothing is restored and control falls
                ' through to the generic failure message below.
                nextloop = False
            End If

            nothandled = False
            ' A cancelled selection exits without any message or log entry.
            If Not backupcancelled Then
                If nextloop Then
                    globals.msgpopup.showdialog(globals.lang.dialogs(9), globals.lang.dialogs(523), globals.lang.keyrefsmuli(New Integer() {1}), 2, False, False, False, False, False)
                    globals.syslog.add(classsyslog.types.config626, "Memory restored from backup. (" & backups(m) & ")")
                Else
                    ' failedtorestore separates an incompatible backup from a restore that failed
                    ' or found no instruments, and each gets its own message and log text.
                    If failedtorestore Then
                        If globals.msgpopup.showdialog(globals.lang.dialogs(9), globals.lang.dialogsnext(524, 1), globals.lang.keyrefsmuli(New Integer() {1, 0, 0, 24}), 3, False, False, False, False, False) = 8 Then
                            globals.syslog.add(classsyslog.types.config626, "Memory restored failed. (not compatible, " & backups(m) & ")")
                            nothandled = True
                        End If
                    Else
                        If globals.msgpopup.showdialog(globals.lang.dialogs(9), globals.lang.dialogs(526), globals.lang.keyrefsmuli(New Integer() {1, 0, 0, 24}), 3, False, False, False, False, False) = 8 Then
                            globals.syslog.add(classsyslog.types.config626, "Memory restored failed. (" & backups(m) & ")")
                            nothandled = True
                        End If
                    End If
                End If
            End If
        Loop Until nothandled = False

    End Sub

End Class
