''' <summary>
''' Runs a "Record Service" menu screen in which a new service event is assembled and then copied
''' into the stored last-service record. Loading the form seeds newserviceevent from the last
''' recorded service, and setuptext and menuupdate fill the shared globals.menus list from it. Key
''' presses and soft-key clicks set globals.menus.action and call menuactions. That method edits one
''' field through the shared text-entry or list dialogs, or fills the engineer fields from an
''' authorisation file found on a single USB disk. After each action it restores and redraws the
''' menu, or it closes the form after saving the recommended service interval.
''' </summary>
Public Class MenuServiceToolsRecordservice

    ''' <summary>
    ''' Header image reused on every timer tick; it is 480 pixels wide and globals.headerheight
    ''' tall.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, globals.headerheight)
    ''' <summary>
    ''' The event being edited, which is copied into lastservice only when the record item is
    ''' chosen.
    ''' </summary>
    Public newserviceevent As New classMaintenance.classServiceInspection.classEvent
    ''' <summary>
    ''' When true, the next KeyUp is swallowed and this flag is cleared instead of acting on the
    ''' key.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' A temporary Graphics is needed only for layout measurement and is disposed straight
        ' after.
        Dim thissender = Me.CreateGraphics

        globals.layoutstdobjects(Me.picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, thissender)

        thissender.Dispose()


        Me.BackColor = globals.backgroundcolour


        'service engineer defaults to Joe Public unless previous service by user.
        If globals.maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.joepublic Then
            ' Only when the last service's authorisation was joepublic are its engineer, company
            ' and contact carried forward. The carried-forward report number is reset to "None".
            newserviceevent = _
            New classMaintenance.classServiceInspection.classEvent(Now, globals.maintenance.serviceinspection.lastservice.engineer, _
                                                classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.joepublic, _
                                                globals.maintenance.serviceinspection.lastservice.engineercompany, _
                                                globals.maintenance.serviceinspection.lastservice.engineercontact, _
                                                "None")
        Else

            ' Any other authorisation starts the new event with "-" in every text field, but still
            ' at joepublic. The user must re-enter the details or validate by USB.
            newserviceevent = _
            New classMaintenance.classServiceInspection.classEvent(Now, "-", _
                                                classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.joepublic, _
                                                "-", _
                                                "-", _
                                                "-")
        End If


        ' The menu must be built before the header is drawn, because the header uses
        ' labTitle.Text, which setuptext sets.
        setuptext(True)


        ' Draws the header once straight away so it does not stay blank until the first timer
        ' tick.
        timerUpdateHeader_Tick(sender, e)

        timerUpdateHeader.Enabled = True


    End Sub

    Public Sub menuupdate()

        ' Menu values follow the item order fixed in setuptext. Items 4 and 5 carry no value.
        globals.menus.item(0).value = newserviceevent.engineer
        globals.menus.item(1).value = newserviceevent.engineercompany
        globals.menus.item(2).value = newserviceevent.engineercontact
        globals.menus.item(3).value = newserviceevent.reportno

        ' Passes 99 rather than one of the indices 0 to 7 used when the interval list is built.
        globals.menus.item(6).value = globals.maintenance.serviceinspection.recommendedfrequencystring(99, False).ToLower

    End Sub

    Public Sub menuactions()

        ' Snapshot of the shared menu taken on entry and put back at the end unless the form is
        ' quitting.
        Dim backup As classmenu
        Dim returntocalling As Boolean


        'Create backup menu and return calling menu.
        backup = New classmenu
        returntocalling = False

        ' The header timer is paused while dialogs run and is re-enabled only on the non-quit
        ' path.
        timerUpdateHeader.Enabled = False
        globals.menus.backupto(backup)

        ' Items flagged inactive ignore select and left/right, although a quit action still
        ' reaches the quit handling below.
        If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuflag.inactive) = 0 Then

            If globals.menus.action And classmenu.menuaction.selected Then

                globals.alphain.title = globals.menus.title
                globals.alphain.caption = globals.menus.item(globals.menus.curpos).name
                globals.alphain.note = ""
                globals.alphain.allowcase = True
                ' All text fields share this 24-character limit and case setting; allowcase is
                ' switched back off after the Select.
                globals.alphain.maxtextlen = 24

                Select Case globals.menus.curpos

                    Case 0
                        'Engineer

                        globals.alphain.text = newserviceevent.engineer
                        globals.alphain.showdialog()
                        If globals.alphain.action = classalphain.alphainaction.enter Then
                            newserviceevent.engineer = globals.alphain.text
                            ' Editing any engineer detail by hand drops the authorisation back to
                            ' joepublic, so a USB-validated engineer loses that status once
                            ' edited.
                            newserviceevent.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.joepublic
                        End If

                    Case 1
                        'Company

                        globals.alphain.text = newserviceevent.engineercompany
                        globals.alphain.showdialog()
                        If globals.alphain.action = classalphain.alphainaction.enter Then
                            newserviceevent.engineercompany = globals.alphain.text
                            newserviceevent.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.joepublic
                        End If

                    Case 2
                        'Contact

                        globals.alphain.text = newserviceevent.engineercontact
                        globals.alphain.showdialog()
                        If globals.alphain.action = classalphain.alphainaction.enter Then
                            newserviceevent.engineercontact = globals.alphain.text
                            newserviceevent.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.joepublic
                        End If

                    Case 3
                        'Report no.

                        globals.alphain.text = newserviceevent.reportno
                        globals.alphain.showdialog()
                        If globals.alphain.action = classalphain.alphainaction.enter Then
                            ' The report number is not part of the engineer identity, so editing
                            ' it leaves the authorisation unchanged.
                            newserviceevent.reportno = globals.alphain.text
                        End If

                    Case 4
                        'verify engineer by USB

                        If validateengineerbyusb() = False Then
                            ' Every failure in validateengineerbyusb leads to this same message,
                            ' whatever step failed.
                            globals.msgpopup.showdialog(globals.lang.dialogs(9), "Unable to load Service Engineer Authorisation file.", "Quit,,,", 2, False, False, False, False, False)
                        End If

                    Case 5


                        'record service
                        globals.maintenance.serviceinspection.lastservice.copy(newserviceevent)
                        globals.maintenance.serviceinspection.lastservice.save()
                        globals.menus.action = classmenu.menuaction.quit
                        returntocalling = True

                    Case 6

                        'service interval

                        Dim servicenames(7) As String
                        Dim tempofs As Integer
                        Dim tempindex As Integer

                        tempofs = 0

                        For tempindex = 0 To 7

                            servicenames(tempindex) = globals.maintenance.serviceinspection.recommendedfrequencystring(CByte(tempindex), False).ToLower

                        Next

                        ' The list opens on the current interval. Whatever tempofs holds after the
                        ' list closes is stored, but only if the user made a selection.
                        tempofs = CInt(globals.maintenance.serviceinspection.recommendedfrequency)

                        globals.alist.autolistfromarray(tempofs, "Service Interval", servicenames, False)

                        If globals.alist.action = classalist.actionresult.selected Then
                            'user has made a choice
                            globals.maintenance.serviceinspection.recommendedfrequency = CType(tempofs, classMaintenance.classServiceInspection.enumrecommendedfreqency)
                        End If

                End Select

                globals.alphain.allowcase = False

            ElseIf globals.menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right) Then


                Dim tempcursor As Integer
                ' tempcursor is read here but not used further. Clearing the action lets this
                ' branch fall through to the restore and redraw.
                tempcursor = globals.menus.curpos


                globals.menus.action = classmenu.menuaction.none

            End If

        End If


        ' The dma action has no handling on this screen.
        If globals.menus.action And classmenu.menuaction.dma Then

        ElseIf globals.menus.action And classmenu.menuaction.quit Then


            'action confirmaed??
            Dim doaction As Boolean

            doaction = True

            If Not returntocalling Then
                ' Quitting without recording asks for confirmation. Only a dialog result of 4 lets
                ' the quit go ahead.
                If globals.msgpopup.showdialog(globals.lang.dialogs(9), _
                            "Are you sure you want to quit? This service will not be recorded!", _
                             "Quit,,Yes,No", 2, False, False, False, False, False) <> 4 Then
                    doaction = False
                End If
            End If
            If doaction Then
                ' The recommended interval is saved on every confirmed quit, whether or not the
                ' service was recorded.
                globals.maintenance.serviceinspection.save_recommendedfrequency()
                ' Cancel is used on both paths, so the caller cannot tell from DialogResult
                ' whether a service was recorded.
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Else
                ' A declined quit clears the action, so the restore and redraw below still run.
                globals.menus.action = classmenu.menuaction.none
            End If

        End If

        If globals.menus.action <> classmenu.menuaction.quit Then
            ' Restores the entry snapshot, then rebuilds titles and values from newserviceevent.
            ' This shows edits and USB-loaded details after each action.
            globals.menus.restorefrom(backup)
            setuptext(False)
            menuupdate()
            timerUpdateHeader_Tick(New Object, New EventArgs)
            Dim sender As Graphics = Me.CreateGraphics
            globals.menus.drawmenu(sender)
            sender.Dispose()
            timerUpdateHeader.Enabled = True

        End If

    End Sub


    'particular and vital note:  The defaults set below should be those for TORVANEX version..defaults for other versions are demonstrated in the Excel test list..

    Public Sub setuptext(Optional ByVal init As Boolean = False)

        ' Rebuilds the whole shared menu each time, because globals.menus is shared with other
        ' screens. The item indices here must match the Case numbers in menuactions and the
        ' indices in menuupdate.
        With globals.menus
            .title = "Record Service"
            .item(0).setup("Name", classmenu.menuflag.selectable, "")
            .item(1).setup("Company", classmenu.menuflag.selectable, "")
            .item(2).setup("Contact Details", classmenu.menuflag.selectable, "")
            .item(3).setup("Report No", classmenu.menuflag.selectable, "")
            ' Items 4 and 5 get flag 0 rather than selectable, unlike the other items.
            .item(4).setup("Validate Engineer by USB", 0, "")
            .item(5).setup("Record This Service/Inspection", 0, "")
            .item(6).setup("Service Interval", classmenu.menuflag.selectable, "")
            ' Seven items, numbered 0 to 6.
            .count = 7
        End With

        labTitle.Font = globals.stdfont
        labTitle.Text = globals.menus.title
        menuupdate()

    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        globals.menus.Menu_KeyPress(sender, e)
        ' Acts only when the shared key handler has set a non-zero action.
        If globals.menus.action Then menuactions()
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        ' A dummy left-button event at 0,0 so keys can reuse the soft-key mouse handlers.
        Dim newargs As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        ' Key down only changes the button colour. The action fires on key up, which mirrors a
        ' mouse press and release.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, newargs)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, newargs)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, newargs)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, newargs)
        End Select

    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        Dim newargs As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        If Not buttonheld Then

            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, newargs)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, newargs)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, newargs)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, newargs)
                Case Keys.Left
                    ' Left and right act only on items carrying the immediateproc flag, and none
                    ' of the items set up in setuptext carries it.
                    If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuflag.immediateproc) Then
                        globals.menus.action = classmenu.menuaction.left
                        menuactions()
                    End If

                Case Keys.Right
                    If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuflag.immediateproc) Then
                        globals.menus.action = classmenu.menuaction.right
                        menuactions()
                    End If

            End Select

        Else
            buttonheld = False
        End If


    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Soft key A always asks to quit, which goes through the confirmation in menuactions.
        globals.menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'softkey "up"
        globals.menus.Menu_Up()
        Dim thissender = Me.CreateGraphics
        globals.menus.drawmenu(thissender)
        thissender.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'softkey "down"
        globals.menus.Menu_Down()
        Dim thissender = Me.CreateGraphics
        globals.menus.drawmenu(thissender)
        thissender.Dispose()
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'softkey "enter"
        globals.menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        ' Releasing the button restores its colour and then performs the click.
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Button captions come from language key references 1, 6, 7 and 8 for soft keys A to D.
        globals.drawbutton(globals.lang.keyrefs(1), _
            e.Graphics, picboxSoftA, globals.stdfont, _
            globals.stdpen, globals.stdbrush, _
            globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        globals.drawbutton(globals.lang.keyrefs(6), _
            e.Graphics, picboxSoftB, globals.stdfont, _
            globals.stdpen, globals.stdbrush, _
            globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub


    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        globals.drawbutton(globals.lang.keyrefs(7), _
            e.Graphics, picboxSoftC, globals.stdfont, _
            globals.stdpen, globals.stdbrush, _
            globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub


    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        globals.drawbutton(globals.lang.keyrefs(8), _
            e.Graphics, picboxSoftD, globals.stdfont, _
            globals.stdpen, globals.stdbrush, _
            globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        ' Redraws the shared bitmap with the current title and reassigns it so the picture box
        ' shows the new content.
        colourandconnect.drawHeader(headerbitmap, Me.labTitle.Text)
        Me.picboxHeaderInfo.Image = headerbitmap

    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' A full repaint clears the form, draws the frame and then draws the menu over it.
        e.Graphics.Clear(Me.BackColor)
        globals.drawmenuframe(e.Graphics, True)
        globals.menus.drawmenu(e.Graphics)
    End Sub

    ''' <summary>
    ''' Returns True only when exactly one USB disk is present, an authorisation file is chosen, it
    ''' decrypts, passes its MD5 check and parses. On success it overwrites the engineer fields of
    ''' newserviceevent. Each step runs only if every earlier step succeeded.
    ''' </summary>
    Public Function validateengineerbyusb() As Boolean
        'Using key-drive, verifies service engineer

        Dim loc As String = ""
        Dim loadfile As String = ""
        Dim success As Boolean = True
        Dim files() As System.IO.FileInfo = Nothing




        'Find USB disk
        If colourandconnect.usbdisk.noofusbdisks(True) = 1 Then
            'good
        Else
            'error--no USB disk or TOO many
            success = False
        End If

        'Find USB disk name
        If success Then
            ' singleusbdiskname fills loc with the path that is searched below.
            If colourandconnect.usbdisk.singleusbdiskname(loc) Then
                'All good
            Else
                success = False
            End If
        End If

        If success Then
            'Find files on disk (if error just exit no msgcap)
            Dim di As New IO.DirectoryInfo(loc)
            Try
                ' A missing or unreadable folder is treated as a plain failure.
                files = di.GetFiles("*.sea")
            Catch ex As Exception
                success = False
            End Try

        End If

        'Ascertain filename
        If success Then

            Dim selected As Integer = 0

            ' With several .sea files the user picks one by name without extension. Cancelling the
            ' list fails validation, and no files at all also fails.
            If files.Length > 1 Then

                Dim list() As String
                ReDim list(files.Length - 1)
                Dim loopy As Integer
                'Move to an array for selection
                For loopy = 0 To files.Length - 1
                    list(loopy) = System.IO.Path.GetFileNameWithoutExtension(files(loopy).FullName)
                Next loopy

                globals.alist.autolistfromarray(selected, "Select File...", list, False)
                If globals.alist.action = classalist.actionresult.selected Then
                    loadfile = files(selected).FullName
                Else
                    success = False
                End If

            ElseIf files.Length = 1 Then
                loadfile = files(0).FullName
            Else
                success = False
            End If

        End If

        If success Then

            Dim loadedstring As String = ""
            Dim loadedchecksum As String = ""
            Dim loadedtext As String = ""

            Dim TheFile As IO.FileStream = Nothing
            Try
                'Using checksum Hash
                TheFile = New IO.FileStream(loadfile, IO.FileMode.Open, IO.FileAccess.Read)
                ' DES in its default mode decrypts the whole file through the CryptoStream.
                ' Padding or key errors are caught below and give False.
                Dim des As New System.Security.Cryptography.DESCryptoServiceProvider
                'Key is used to encrypt and decrypt. Save it in case you want to (simple) encrypt files without using checksum
                des.Key = System.Text.ASCIIEncoding.ASCII.GetBytes("PLACEKEY")
                des.IV = System.Text.ASCIIEncoding.ASCII.GetBytes("PLACE_IV")
                Dim cs As New Security.Cryptography.CryptoStream(TheFile, des.CreateDecryptor(), Security.Cryptography.CryptoStreamMode.Read)

                ' The buffer has indices 0 to 1024. A decrypted payload longer than 1025 bytes
                ' overruns it inside the Try and so gives False.
                Dim encarray(1024) As Byte
                Dim run As Integer
                Dim SecondThoughts As Boolean = False
                Dim counter As Integer = 0
                Do
                    ' counter also advances on the final -1 read. For a 100-byte payload it ends
                    ' at 101.
                    run = cs.ReadByte
                    If run <> -1 Then
                        encarray(counter) = CByte(run)
                    Else
                        SecondThoughts = True
                    End If
                    counter += 1
                Loop Until SecondThoughts = True

                cs.Close()

                ' Trims to counter-2, which is index 99 for 100 bytes, so exactly the bytes read
                ' remain. An empty payload gives counter 1 and an empty array.
                ReDim Preserve encarray(counter - 2)

                'With added checksum encode and decode are same. Checksum used to detect errors
                loadedstring = System.Text.ASCIIEncoding.ASCII.GetString(encarray, 0, encarray.Length)

                'process loaded
            Catch ex As Exception
                success = False
            Finally
                ' The FileStream is closed here even if the CryptoStream failed to close.
                If TheFile IsNot Nothing Then TheFile.Close()
            End Try

            If success Then

                'First test for basic fileformat intact
                If loadedstring.Length < 80 Then success = False

                If success Then
                    'Extract MD5
                    If loadedstring.Substring(0, 10) <> "[checksum=" Then
                        success = False
                    End If
                End If

                If success Then
                    'Extract MD5
                    If loadedstring.Substring(42, 1) = "]" Then
                        loadedchecksum = loadedstring.Substring("[checksum=".Length, 32)
                        loadedtext = loadedstring.Substring(45)
                    End If
                End If

                If success Then
                    'Produce MD5
                    Dim md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                    Dim testchecksum As String
                    ' The hash is taken over the text after the header only. It must match the
                    ' stored string exactly, including letter case.
                    testchecksum = globals.GetMd5Hash(md5, loadedtext)
                    'Test MD5 against text
                    If testchecksum <> loadedchecksum Then success = False
                End If

                'Parse values
                If success Then
                    ' The text is split on carriage returns, and each line is split on "=". The
                    ' value after the first "=" is used, trimmed. These steps run outside any Try,
                    ' so the text needs at least four lines, each with an "=".
                    Dim loadedvalues() As String = loadedtext.Split(Chr(&HD))
                    Dim details() As String

                    'Value 1

                    details = loadedvalues(0).Split(Chr(&H3D))

                    ' Lines are read by position: engineer, company, contact, then authorisation.
                    ' They are written straight into newserviceevent, so a later failure would
                    ' leave earlier fields changed.
                    newserviceevent.engineer = details(1).Trim

                    'Value 2

                    details = loadedvalues(1).Split(Chr(&H3D))
                    newserviceevent.engineercompany = details(1).Trim

                    'Value 3

                    details = loadedvalues(2).Split(Chr(&H3D))
                    newserviceevent.engineercontact = details(1).Trim

                    'Value 4

                    details = loadedvalues(3).Split(Chr(&H3D))
                    ' The match ignores case. Any value other than public, authorised or official
                    ' leaves the existing authorisation unchanged.
                    If details(1).Trim.ToLower = "public" Then
                        newserviceevent.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.joepublic
                    ElseIf details(1).Trim.ToLower = "authorised" Then
                        newserviceevent.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.authorised
                    ElseIf details(1).Trim.ToLower = "official" Then
                        newserviceevent.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.official
                    End If

                End If
            End If
        End If

        ' On failure, any fields already read from the file stay in newserviceevent.
        Return success

    End Function

End Class
