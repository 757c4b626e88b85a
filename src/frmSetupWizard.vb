' Runs a five-step setup wizard in which the right soft key (or F4/Enter) performs the current
' step and then advances the shared stage counter, and the third soft key steps back. The steps
' are: copying user guides and PC software from SD memory to a USB disk, editing the first stored
' method, setting the clock, and opening the recording setup; the fifth stage only shows a closing
' message. displayupdate rewrites the step labels from the stage, and the third key's Paint
' handler shows its label only when stepping back is allowed. A timer redraws the header bitmap,
' and keyboard keys are routed through the same MouseDown/MouseUp handlers as the soft keys.
Imports System.Windows.Forms

Public Class frmSetupWizard

    ''' <summary>
    ''' Current wizard step, 1 to 5 (STAGE_COPYTOUSB to STAGE_COMPLETE); displayupdate, the Click
    ''' handlers and picboxSoftC_Paint all read it.
    ''' </summary>
    Public stage As Byte = 1
    Private Const STAGE_COPYTOUSB As Byte = 1
    Private Const STAGE_MEAS As Byte = 2
    Private Const STAGE_CLOCK As Byte = 3
    Private Const STAGE_PRINTER As Byte = 4
    Private Const STAGE_COMPLETE As Byte = 5
    ''' <summary>
    ''' Header image kept for the form's lifetime and redrawn in place on each timer tick rather
    ''' than reallocated.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' When True, the next KeyUp is swallowed and only clears this flag, so that key release does
    ''' not trigger a click.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim formgraphics As Graphics = CreateGraphics()
        ' A temporary Graphics is created only for layoutstdobjects and is disposed straight
        ' after.
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, formgraphics)
        formgraphics.Dispose()
        labTitle.Font = stdfont
        labTitle.Text = lang.titles(32)
        picProgress.Visible = False
        ' Load resets the stage but does not fill the step labels; restart calls displayupdate to
        ' do that.
        stage = STAGE_COPYTOUSB
        Me.BackColor = backgroundcolour
        ' Calling the tick handler directly draws the header at once instead of waiting for the
        ' first timer interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' Re-enters the wizard at the copy step, applying the step label fonts before filling the
    ''' text.
    ''' </summary>
    Public Sub restart()
        labStep.Font = stdfont
        labStepTitle.Font = stdfontbold
        labStepDetails.Font = stdfont
        stage = STAGE_COPYTOUSB
        displayupdate()
    End Sub

    ''' <summary>
    ''' Fills the step counter and the title and detail labels for the current stage; a stage
    ''' outside 1 to 5 leaves the title and details unchanged.
    ''' </summary>
    Public Sub displayupdate()
        Dim whatstringbuilder As New System.Text.StringBuilder
        whatstringbuilder.Length = 0
        ' The trimmed format string receives the current stage as {0} and the total (5) as {1}; at
        ' stage 3 the arguments are "3" and "5".
        whatstringbuilder.AppendFormat(trimendofstring(lang.dialogs(409), 3), Me.stage.ToString, STAGE_COMPLETE.ToString)
        labStep.Text = whatstringbuilder.ToString

        If (stage = STAGE_COPYTOUSB) Then
            labStepTitle.Text = lang.dialogsnext(475, 1)
            labStepDetails.Text = lang.dialogsnext(514, 1)
        ElseIf (stage = STAGE_MEAS) Then
            labStepTitle.Text = lang.dialogsnext(53, 1)
            labStepDetails.Text = lang.dialogsnext(55, 1)
        ElseIf (stage = STAGE_CLOCK) Then
            labStepTitle.Text = lang.dialogs(65)
            labStepDetails.Text = lang.dialogsnext(66, 1)
        ElseIf (stage = STAGE_PRINTER) Then
            labStepTitle.Text = lang.dialogs(68)
            labStepDetails.Text = lang.dialogsnext(69, 2)
        ElseIf (stage = STAGE_COMPLETE) Then
            labStepTitle.Text = lang.dialogs(72)
            labStepDetails.Text = lang.dialogsnext(565, 2)
        End If
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

    End Sub

    ''' <summary>
    ''' Keys only recolour the soft key here; the click itself fires on KeyUp, matching how a real
    ''' press works.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Placeholder mouse arguments, because the MouseDown/MouseUp handlers require them but
        ' ignore their contents.
        Dim dummy As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case (e.KeyCode)
            Case (Keys.F1), (Keys.Escape) : Me.picboxSoftA_MouseDown(sender, dummy)
            Case (Keys.F2), (Keys.Up) : Me.picboxSoftB_MouseDown(sender, dummy)
            Case (Keys.F3), (Keys.Down) : Me.picboxSoftC_MouseDown(sender, dummy)
            Case (Keys.F4), (Keys.Enter) : Me.picboxSoftD_MouseDown(sender, dummy)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim dummy As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        ' A held button suppresses the mapped MouseUp, and with it the click, for exactly one
        ' release.
        If (Me.buttonheld = False) Then
            Select Case (e.KeyCode)
                Case (Keys.F1), (Keys.Escape) : Me.picboxSoftA_MouseUp(sender, dummy)
                Case (Keys.F2), (Keys.Up) : Me.picboxSoftB_MouseUp(sender, dummy)
                Case (Keys.F3), (Keys.Down) : Me.picboxSoftC_MouseUp(sender, dummy)
                Case (Keys.F4), (Keys.Enter) : Me.picboxSoftD_MouseUp(sender, dummy)
            End Select
        Else
            Me.buttonheld = False
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The header timer is stopped before setting DialogResult closes the dialog, so the header
        ' is no longer redrawn.
        timerUpdateHeader.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Steps back one stage but never below STAGE_MEAS, so the copy step cannot be reached again;
    ''' for example 3 goes to 2, while at 2 nothing happens.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If (Me.stage > STAGE_MEAS) Then
            Me.stage = Me.stage - 1
            Me.displayupdate()
            ' Refresh repaints the key so its label appears or disappears to match the new stage.
            Me.picboxSoftC.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Runs the action for the current stage, then advances one stage whatever the action's
    ''' outcome; at STAGE_COMPLETE it closes the wizard with OK instead.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If (Me.stage < STAGE_COMPLETE) Then
            Select Case (Me.stage)
                Case STAGE_COPYTOUSB : Me.CopyToUSB()
                Case STAGE_MEAS
                    ' Method item 0 is copied into the shared methodtoedit, which the editor
                    ' dialog works on before it is written back to slot 0.
                    methods.items(0).copycontents(methodtoedit)
                    MenuSetupMethodItem.allowadvanced = True
                    ' Deletion is blocked during the wizard; both flags are set back to True after
                    ' the dialog returns, so later uses of the same dialog allow it again.
                    MenuSetupMethodItem.allowdelete = False
                    MenuSetupMethodItem.headercolour = globalheadercolour
                    MenuSetupMethodItem.ShowDialog()
                    MenuSetupMethodItem.allowadvanced = True
                    MenuSetupMethodItem.allowdelete = True
                    ' The edited copy is stored and logged whether or not the dialog's result is
                    ' checked.
                    methods.edit(methodtoedit, 0)
                    syslog.add(classsyslog.types.applicationsetting, "Method " & methodtoedit.name & " altered. (" & methodtoedit.summary(True) & ")")
                Case STAGE_CLOCK
                    MenuSetupSystemTimeSet.ShowDialog()
                    headerinfowidth = 4
                    ' After the clock is set, the header time area is redrawn at once in the
                    ' success colour.
                    drawHeaderTime(headerinfographic, COLOUR_HEADER_SUCCESS)
                Case STAGE_PRINTER
                    MenuSetupRecording.ShowDialog()
            End Select
            Me.stage = Me.stage + 1
            Me.displayupdate()
            Me.picboxSoftC.Refresh()
        Else
            timerUpdateHeader.Enabled = False
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' A release restores the key colour and then performs the click, for both mouse and keyboard
    ''' presses.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        Me.picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        Me.picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        Me.picboxSoftC_Click(sender, e)
    End Sub

    ''' <summary>
    ''' The back label is drawn only where picboxSoftC_Click would act (stage above STAGE_MEAS);
    ''' otherwise the key stays blank.
    ''' </summary>
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        If (Me.stage > STAGE_MEAS) Then
            drawbutton(lang.keyrefs(26), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        Me.picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(22), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Clears to the background colour before drawing the menu frame, so the frame is drawn over a
    ''' clean surface.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub

    ''' <summary>
    ''' Gathers source files from SD memory, copies them under a folder named after the instrument
    ''' serial number on the USB disk, then reports the result; with no single USB disk it offers a
    ''' retry.
    ''' </summary>
    Private Sub CopyToUSB()
        Dim reenter As Boolean
        Dim allok As Boolean
        ' The file lists live outside the loop, but a retry happens only when no disk was found
        ' and so nothing was collected, which means a retry never adds duplicates.
        Dim userguidefilesinfo As List(Of IO.FileInfo)
        Dim userguidefiles As IO.FileInfo()
        Dim psfiles As List(Of IO.FileInfo)

        allok = True
        userguidefilesinfo = New List(Of IO.FileInfo)
        psfiles = New List(Of IO.FileInfo)
        reenter = False

        Do
            reenter = False
            Dim usbdiskname As String = ""

            ' When this reports True, usbdiskname is used as the destination root for every path
            ' built below.
            If (usbdisk.singleusbdiskname(usbdiskname) = True) Then

                Dim pn As String
                Dim userguidesdirinfo As IO.DirectoryInfo
                Dim pcsoftwaredirinfo As IO.DirectoryInfo
                Dim userguidedirs As IO.DirectoryInfo()
                Dim pcsoftwaredirs As IO.DirectoryInfo()
                Dim pcsoftwaredirnames As IO.FileInfo()

                userguidedirs = Nothing
                If (IO.Directory.Exists("\SDMemory\PRILATEC\User Guides") = True) Then
                    userguidesdirinfo = New IO.DirectoryInfo("\SDMemory\PRILATEC\User Guides")
                    ' Folders are matched on the first five characters of the model plus "0"; a
                    ' model "ABCDE12" gives the pattern "ABCDE0*". A model shorter than five
                    ' characters makes Substring throw.
                    pn = instrument.model.Substring(0, 5) & "0"
                    userguidedirs = userguidesdirinfo.GetDirectories(pn & "*")

                    'Setup file copy
                    ' User Guide
                    If (allok = True) Then
                        For Each userguidedir As IO.DirectoryInfo In userguidedirs
                            userguidefiles = userguidedir.GetFiles("*.pdf")
                            ' A guide folder contributes only when it holds exactly one PDF;
                            ' folders with none or several are skipped.
                            If (userguidefiles.Length = 1) Then
                                userguidefilesinfo.Add(userguidefiles(0))
                            End If
                        Next
                    End If
                End If

                ' Check the user software directory 
                If (IO.Directory.Exists("\SDMemory\PRILATEC\User Software") = True) Then
                    pcsoftwaredirinfo = New IO.DirectoryInfo("\SDMemory\PRILATEC\User Software")
                    pcsoftwaredirs = pcsoftwaredirinfo.GetDirectories()

                    For Each pcsoftwaredir As IO.DirectoryInfo In pcsoftwaredirs
                        pcsoftwaredirnames = pcsoftwaredir.GetFiles("*.*")
                        ' A software folder must hold exactly two files; the file taken is
                        ' whichever is not filedetails.dat, judged from the first entry:
                        ' [filedetails.dat, setup.exe] and [setup.exe, filedetails.dat] both give
                        ' setup.exe.
                        If (pcsoftwaredirnames.Length = 2) Then
                            If (pcsoftwaredirnames(0).Name.ToLower = "filedetails.dat") Then
                                psfiles.Add(pcsoftwaredirnames(1))
                            Else
                                psfiles.Add(pcsoftwaredirnames(0))
                            End If
                        End If
                    Next
                End If

                ' The progress box is shown before copying starts so updateProgressCopying has a
                ' visible surface to draw on.
                picProgress.Visible = True


                If (allok = True) Then
                    Try
                        ' Create the instruments instrument serial number directory 
                        If (IO.Directory.Exists(usbdiskname & "\" & instrument.serialno) = False) Then
                            IO.Directory.CreateDirectory(usbdiskname & "\" & instrument.serialno)
                        End If

                        If (IO.Directory.Exists(usbdiskname & "\" & instrument.serialno & "\" & "User Guides") = False) Then
                            IO.Directory.CreateDirectory(usbdiskname & "\" & instrument.serialno & "\" & "User Guides")
                        End If
                    Catch ex As Exception
                        allok = False
                    End Try
                End If

                ' Copy files to directory 
                If (allok = True) Then
                    For fileno As Integer = 0 To userguidefilesinfo.Count - 1
                        Try
                            ' Progress counts guides first: with 2 guides and 3 software files,
                            ' the guides show as 1 and 2 of 5.
                            updateProgressCopying(userguidefilesinfo(fileno).Name, fileno + 1, userguidefilesinfo.Count + psfiles.Count)
                            ' The True argument overwrites existing copies, so running the step
                            ' again replaces earlier files.
                            IO.File.Copy(userguidefilesinfo(fileno).FullName, usbdiskname & "\" & instrument.serialno & "\" & _
                                                          "User Guides" & "\" & userguidefilesinfo(fileno).Name, True)
                        Catch ex As Exception
                            ' A failed guide copy marks failure but the remaining guides are still
                            ' tried.
                            allok = False
                        End Try
                    Next
                End If

                If (allok = True) Then
                    ' Create the instruments instrument serial number directory 
                    Try
                        If (IO.Directory.Exists(usbdiskname & "\" & instrument.serialno) = False) Then
                            IO.Directory.CreateDirectory(usbdiskname & "\" & instrument.serialno)
                        End If

                        If (IO.Directory.Exists(usbdiskname & "\" & instrument.serialno & "\" & "PC Software") = False) Then
                            IO.Directory.CreateDirectory(usbdiskname & "\" & instrument.serialno & "\" & "PC Software")
                        End If
                    Catch ex As Exception
                        allok = False
                    End Try

                    For fileno As Integer = 0 To psfiles.Count - 1
                        Try
                            ' Software files continue the count after the guides; with the same 2
                            ' and 3, the last one shows as 5 of 5.
                            updateProgressCopying(psfiles(fileno).Name, userguidefilesinfo.Count + fileno + 1, userguidefilesinfo.Count + psfiles.Count)
                            IO.File.Copy(psfiles(fileno).FullName, usbdiskname & "\" & instrument.serialno & "\" & _
                                                          "PC Software" & "\" & psfiles(fileno).Name, True)
                        Catch ex As Exception
                            allok = False
                            ' Unlike the guide loop, the first failed software copy stops the
                            ' remaining ones.
                            Exit For
                        End Try

                    Next
                End If

                picProgress.Visible = False

                ' With empty source folders allok stays True, so the success popup appears even
                ' when nothing was copied.
                If (allok = True) Then
                    ' Lists both destination folders, each indented three spaces, beneath the
                    ' success message.
                    Dim pathinfo As String = "   " & usbdiskname & "\" & instrument.serialno & "\PC Software" & _
                                vbCrLf & "   " & usbdiskname & "\" & instrument.serialno & "\User Guides"
                    msgpopup.showdialog(lang.names(311), lang.dialogs(422) & vbCrLf & vbCrLf & pathinfo, lang.keyrefsmuli({1, 0, 0, 0}), 2, False, False, False, False, False)
                Else
                    msgpopup.showdialog(lang.names(311), lang.dialogsnext(227, 1), lang.keyrefsmuli({1, 0, 0, 0}), 3, False, False, False, False, False)
                End If

            Else
                ' Only a popup result of 8 repeats the disk lookup; any other result ends the step
                ' with nothing copied.
                If (msgpopup.showdialog(lang.names(311), lang.dialogsnext(218, 1), lang.keyrefsmuli({1, 0, 0, 24}), 2, False, False, False, False, False) = 8) Then
                    reenter = True
                End If
            End If

        Loop While (reenter = True)
    End Sub

    ''' <summary>
    ''' Draws straight onto the progress box through CreateGraphics, repainting the frame, the "n of
    ''' total" line and the file name on each call.
    ''' </summary>
    Private Sub updateProgressCopying(ByVal filename As String, ByVal fileno As Integer, ByVal nooffiles As Integer)
        Dim screengraphics As Graphics

        screengraphics = picProgress.CreateGraphics
        screengraphics.Clear(backgroundcolour)
        screengraphics.DrawRectangle(Pens.Black, 0, 0, picProgress.Width - 1, picProgress.Height - 1)
        Dim whatstringbuilder As New System.Text.StringBuilder
        whatstringbuilder.AppendFormat(lang.dialogs(477), fileno.ToString, nooffiles.ToString)
        screengraphics.DrawString(whatstringbuilder.ToString, stdfontbold, stdbrushblack, 16, 10)
        ' The name gets the width right of the 32-pixel indent less an 8-pixel margin; a 300-pixel
        ' box leaves 260 pixels for it.
        trimstring(screengraphics, stdfont, filename, "...", (picProgress.Width - 32 - 8))
        screengraphics.DrawString(filename, stdfont, stdbrushblack, 32, 42)
        screengraphics.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the same framed progress box as updateProgressCopying but with one fixed message and
    ''' no file counter.
    ''' </summary>
    Private Sub updateProgressBackingup()
        Dim screengraphics As Graphics

        screengraphics = picProgress.CreateGraphics
        screengraphics.Clear(backgroundcolour)
        screengraphics.DrawRectangle(New Pen(Color.Black), 0, 0, picProgress.Width - 1, picProgress.Height - 1)
        screengraphics.DrawString(lang.dialogs(234), stdfontbold, stdbrushblack, 16, 10)
    End Sub
End Class
