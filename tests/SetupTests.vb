Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports PRILATEC
Imports Stopwatch = System.Diagnostics.Stopwatch

' Runs a chain of modal screens: each step waits until its form is the top modal form (seen on two
' ticks, past any key guard), then acts on it, mostly with keys sent as the keyboard sends them.
' A screen the steps do not expect is closed after a few seconds, so a fault fails and never hangs.
Module setupdriver
    ''' <summary>
    ''' Pairs the form type a step waits for with the action run on it. Because kind is tested with
    ''' IsInstanceOfType, a form derived from that type matches too.
    ''' </summary>
    Class setupstep
        Public kind As Type
        Public act As Action(Of Form)
    End Class

    ''' <summary>
    ''' Wraps a typed action in one taking Form. The cast inside cannot fail in runscreens, which
    ''' runs act only after kind matched the top form, and kind is T itself.
    ''' </summary>
    Function on_(Of T As Form)(ByVal act As Action(Of T)) As setupstep
        Return New setupstep With {.kind = GetType(T), .act = Sub(f) act(CType(f, T))}
    End Function

    ''' <summary>
    ''' Starts the timer, then calls show, which normally opens a modal dialog and blocks in its
    ''' message loop. Timer ticks arrive through that loop, so the steps run while show is still
    ''' blocked. After show returns, it rethrows the first captured failure and asserts that every
    ''' step ran.
    ''' </summary>
    Sub runscreens(ByVal show As Action, ByVal ParamArray steps() As setupstep)
        ' index is the next step to run. seen holds the matching form from the previous tick, so a
        ' step fires only when the same instance is on top on two ticks in a row. failure keeps
        ' only the first exception.
        Dim index As Integer = 0, seen As Form = Nothing, failure As Exception = Nothing
        ' Time since the last step fired or the last abort; it decides when an unmatched screen
        ' counts as unexpected.
        Dim idle As Stopwatch = Stopwatch.StartNew
        ' A Windows Forms timer ticks on the UI thread, so the handler may touch forms directly.
        ' At 120 ms, the two-tick wait takes roughly 120 to 240 ms.
        Dim timer As New Timer With {.Interval = 120}
        AddHandler timer.Tick, Sub()
                                   ' OpenForms lists forms in the order they opened, so the last
                                   ' visible modal one is the most recently shown dialog still
                                   ' open.
                                   Dim top As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso f.Modal)
                                   ' No modal dialog is up yet, for example while show is still
                                   ' building one, so there is nothing to match or abort.
                                   If top Is Nothing Then Return
                                   ' Only the current step can match. Once index reaches
                                   ' steps.Length, any modal form still open falls to the idle
                                   ' branch and is aborted after 4 s.
                                   If index < steps.Length AndAlso steps(index).kind.IsInstanceOfType(top) Then
                                       ' First sighting: remember the form and wait one more tick
                                       ' before acting on it.
                                       If top IsNot seen Then seen = top : Return
                                       Dim s As setupstep = steps(index)
                                       ' The step is consumed before its action runs, so a form
                                       ' the action opens is matched against the next step.
                                       ' Clearing seen makes that form, or a second Menu_ in the
                                       ' same chain, wait two ticks again.
                                       index += 1 : seen = Nothing : idle.Restart()
                                       ' Run after the tick returns, so the ticks go on in any screen the keys open.
                                       top.BeginInvoke(New Action(Sub()
                                                                      ' Exceptions are caught here instead of escaping
                                                                      ' into the dialog's message loop. The dialog the
                                                                      ' action failed on stays open until the idle branch
                                                                      ' aborts it.
                                                                      Try
                                                                          s.act(top)
                                                                      Catch ex As Exception
                                                                          ' Only the first failure is kept, because later ones
                                                                          ' usually follow from it.
                                                                          If failure Is Nothing Then failure = ex
                                                                      End Try
                                                                  End Sub))
                                   ElseIf idle.ElapsedMilliseconds > 4000 Then
                                       ' The message names the form and the step it waited at. For
                                       ' example, "at step 2" means steps 0 and 1 ran.
                                       If failure Is Nothing Then failure = New Exception("unexpected screen " & top.Name & " at step " & index)
                                       ' Restarted, so a second unexpected screen also gets 4 s
                                       ' before it is aborted.
                                       idle.Restart()
                                       ' Setting DialogResult on a modal form closes it, and its
                                       ' ShowDialog returns Abort, so the chain unwinds instead of
                                       ' hanging.
                                       top.DialogResult = DialogResult.Abort
                                   End If
                               End Sub
        ' Started before show, so the first tick can arrive inside the modal loop show enters.
        timer.Start()
        Try
            show()
        Finally
            ' Disposed even if show throws, so the timer cannot act on the dialogs of a later
            ' test.
            timer.Dispose()
        End Try
        ' Thrown here on the test's own call path, after show returned; the original is kept as
        ' the inner exception.
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
        ' Fails a chain that ended early: if show returned before all expected screens appeared,
        ' index is below steps.Length.
        Assert.Equal(steps.Length, index)
    End Sub

    ' One press and release of k (with the character it types) on the form's focused control.
    Sub presskey(ByVal f As Form, ByVal k As Keys, Optional ByVal c As Char = ChrW(0))
        ' ActiveControl is the focused control; when nothing has focus, the form itself gets the
        ' keys.
        Dim target As Control = If(f.ActiveControl, f)
        ' &H100, &H102 and &H101 are the Windows WM_KEYDOWN, WM_CHAR and WM_KEYUP messages, sent
        ' in the order a real keyboard produces them.
        sendtocontrol(target, &H100, k)
        ' ChrW(0) means no character, as for arrow and function keys, so no WM_CHAR is sent.
        If c <> ChrW(0) Then sendtocontrol(target, &H102, AscW(c))
        ' The key-down or character may close the form and dispose the control, for example Enter
        ' accepting a dialog; the key-up is then skipped.
        If Not target.IsDisposed Then sendtocontrol(target, &H101, k)
        ' Pumps pending messages so that work queued by the key handlers finishes before the next
        ' key is sent.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Sends each character of text, then each extra key. For example, typekeys(f, "123",
    ''' Keys.Enter) sends 1, 2 and 3 with their characters, then Enter without one.
    ''' </summary>
    Sub typekeys(ByVal f As Form, ByVal text As String, ByVal ParamArray ks() As Keys)
        For Each c As Char In text
            ' For letters and digits, the Keys value equals the upper-case character code: 'a'
            ' becomes 65, which is Keys.A, and '3' becomes 51, which is Keys.D3. The original
            ' character, case included, goes out as WM_CHAR.
            presskey(f, CType(AscW(Char.ToUpper(c)), Keys), c)
        Next
        For Each k As Keys In ks
            presskey(f, k)
        Next
    End Sub

    ''' <summary>
    ''' Calls the protected Control.WndProc through reflection, which dispatches virtually to the
    ''' control's own override. The message is handled at once, without passing through the message
    ''' queue.
    ''' </summary>
    Private Sub sendtocontrol(ByVal target As Control, ByVal msg As Integer, ByVal wparam As Integer)
        ' Reading target.Handle creates the window handle if the control does not have one yet;
        ' lParam is left zero.
        Dim args() As Object = {Message.Create(target.Handle, msg, New IntPtr(wparam), IntPtr.Zero)}
        GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Sub

    ' A fresh CONFIG.SDF as shipped, in English, nobody logged in, PINs on (administrator 777).
    Sub freshinstrument()
        ' Language loading runs only while lang.loaded is empty; after the first test, later tests
        ' keep the language already loaded.
        If lang.loaded = "" Then
            lang.loadavailable(False)
            lang.loadlanguage("ENGLISH")
        End If
        ' The databases are recreated from scratch, and then users and methods are read from them.
        testsupport.freshdatabases()
        users.loadfromdatabase()
        methods.loadfromdatabase()
        ' Index 2 is the member the tests log in as by typing 777 and whose failed-login count
        ' they check.
        users.member(2).pin = "777"
        ' Nobody is logged in, and the login time is cleared along with it.
        users.loggedin = 0
        users.timeloggedin = Date.MinValue
    End Sub

    ''' <summary>
    ''' Returns the new member's index, Count - 1, which relies on users.add appending at the end.
    ''' </summary>
    Function newuser(ByVal name As String, ByVal pin As String, ByVal rights As classusers.enumrights) As Integer
        Dim member As New classusers.classmember With {.name = name, .actualname = name, .pin = pin, .rights = rights}
        users.add(member)
        Return users.member.Count - 1
    End Function
End Module

' Setup as a new user meets it: the main menu's rights, methods, users and PINs, recording and the
' stored settings, and the scale and TC catalogues the methods name.
Public Class SetupTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every Fact starts from fresh databases.
    ''' </summary>
    Public Sub New()
        freshinstrument()
    End Sub

    <Fact>
    Public Sub main_menu_opens_setup_only_for_a_user_with_the_setup_right()
        Dim opened As Integer = 0
        ' Starts at -1, so the assert also shows whether that step ran at all.
        Dim afterrefusal As Integer = -1
        users.loggedin = 4 ' the operator: change method only
        ' Key 3 asks for a PIN. 123 is refused with a popup answered by F1, and the menu returns.
        ' Then 777 opens setup, and Escape twice closes setup and then the menu.
        runscreens(Sub() Global.PRILATEC.My.MyProject.Forms.Menu_.ShowDialog(),
            on_(Of Menu_)(Sub(f) typekeys(f, "3")),
            on_(Of EntryPassword)(Sub(f) typekeys(f, "123", Keys.Enter)),
            on_(Of frmOBDAREX_Msgpopup)(Sub(f) presskey(f, Keys.F1)),
            on_(Of Menu_)(Sub(f)
                              ' Read before the second attempt, showing that the refused PIN left
                              ' user 4 logged in.
                              afterrefusal = users.loggedin
                              typekeys(f, "3")
                          End Sub),
            on_(Of EntryPassword)(Sub(f) typekeys(f, "777", Keys.Enter)),
            on_(Of MenuSetup)(Sub(f)
                                  opened += 1
                                  presskey(f, Keys.Escape)
                              End Sub),
            on_(Of Menu_)(Sub(f) presskey(f, Keys.Escape)))
        Assert.Equal(4, afterrefusal)
        Assert.Equal(1, opened)
        ' Entering 777 switched the logged-in user to member 2.
        Assert.Equal(2, users.loggedin)
    End Sub

    <Fact>
    Public Sub methods_added_edited_and_deleted_are_kept_in_the_database()
        Dim m As New classmethods.classmethod
        ' Copied from method 0, so every field the test does not set holds a valid value.
        methods.copycontents(methods.items(0), m)
        m.name = "sucrose" : m.scale = "iss (°z)" : m.tc = "sugar" : m.settemp = 25 : m.resol = 2
        methods.add(m)
        Dim edited As New classmethods.classmethod
        ' A copy is edited, not the stored item, so edited can later be compared with what the
        ' database returns.
        methods.copycontents(methods.items(methods.findindex("sucrose")), edited)
        edited.limits.items.Add(New classmethods.classmethod.classlimits.classlimititem With {.parameter = 0, .lower = -5, .upper = 90})
        edited.stability.mode = classmethods.classmethod.classstability.STABDELAY : edited.stability.noof = 7
        methods.edit(edited, methods.findindex("sucrose"))
        ' Index 2 is sucrose: the fresh database holds two methods, as the counts below show.
        methods.usemethods = 1 : methods.selected = 2
        methods.savesettingstodatabase()

        ' Reloading replaces memory with the database contents, so the asserts below check what
        ' was stored.
        methods.loadfromdatabase()
        Dim loaded As classmethods.classmethod = methods.items(methods.findindex("sucrose"))
        Assert.Equal(3, methods.items.Count)
        Assert.Equal("iss (°z)", loaded.scale)
        Assert.Equal("sugar", loaded.tc)
        Assert.Equal(25.0F, loaded.settemp)
        Assert.Equal(2, CInt(loaded.resol))
        Assert.Single(loaded.limits.items)
        Assert.Equal(90.0F, loaded.limits.items(0).upper)
        Assert.Equal(7, CInt(loaded.stability.noof))
        ' different finds no field that changed in the round trip.
        Assert.False(edited.different(loaded))
        Assert.Equal(2, CInt(methods.selected))
        Assert.Equal("sucrose", methods.selectedmethod.name)

        ' Deleting the selected method falls back to the default one, also after a reload.
        methods.remove("sucrose")
        ' remove takes effect in memory before any reload.
        Assert.Equal(-1, methods.findindex("sucrose"))
        methods.loadfromdatabase()
        Assert.Equal(2, methods.items.Count)
        Assert.Equal(-1, methods.findindex("sucrose"))
        ' The selection fell back from 2 to 0.
        Assert.Equal(0, CInt(methods.selected))

        ' A method added with limits keeps its lower and upper limit.
        edited.name = "glucose"
        ' edited still carries the limit with lower -5 added above, now under a new name.
        methods.add(edited)
        methods.loadfromdatabase()
        Assert.Equal(-5.0F, methods.items(methods.findindex("glucose")).limits.items(0).lower)
        ' Removed again so the other tests see two methods.
        methods.remove("glucose")
    End Sub

    <Fact>
    Public Sub a_method_renamed_then_deleted_in_the_editor_is_deleted_by_its_stored_name()
        Dim m As New classmethods.classmethod
        methods.copycontents(methods.items(0), m)
        m.name = "dextrose"
        ' dextrose becomes the third method, index 2.
        methods.add(m)
        methods.usemethods = 1
        ' The method editor screens are opened with the scale and TC catalogues loaded.
        scales.loadfromdatabase()
        tcs.loadfromdatabase()
        Dim renamed As String = ""
        ' Key 5 opens the item editor, Enter opens the name entry, and "dex" renames the method in
        ' the editor. Up then Enter chooses Delete, the popup is answered with F3, and Escape
        ' leaves the list.
        runscreens(Sub() Global.PRILATEC.My.MyProject.Forms.MenuSetup.listMethods(),
            on_(Of frmOBDAREX_ListDialog)(Sub(f) typekeys(f, "5")),
            on_(Of MenuSetupMethodItem)(Sub(f) presskey(f, Keys.Enter)),
            on_(Of frmOBDAREX_AlphaEntry)(Sub(f) typekeys(f, "dex", Keys.Enter)),
            on_(Of MenuSetupMethodItem)(Sub(f)
                                            ' methodtoedit holds the editor's working copy,
                                            ' already renamed, while the stored method is still
                                            ' called dextrose.
                                            renamed = methodtoedit.name
                                            typekeys(f, "", Keys.Up, Keys.Enter) ' Delete
                                        End Sub),
            on_(Of frmOBDAREX_Msgpopup)(Sub(f) presskey(f, Keys.F3)),
            on_(Of frmOBDAREX_ListDialog)(Sub(f) presskey(f, Keys.Escape)))
        Assert.Equal("dex", renamed)
        ' The deletion already shows in memory before the reload below.
        Assert.Equal(2, methods.items.Count)
        methods.loadfromdatabase()
        Assert.Equal(2, methods.items.Count)
        ' The last log entry names the stored name, dextrose, not the edited dex.
        Assert.True(syslog.load(syslog.count() - 1))
        Assert.StartsWith("Method dextrose deleted.", syslog.text)
    End Sub

    <Fact>
    Public Sub method_settings_turn_methods_off_back_to_the_mode_of_method_zero()
        ' Methods on with method 1 selected, so turning them off must reset the selection.
        methods.usemethods = 1 : methods.selected = 1 : methods.hidenom = 0
        Dim greyed As Boolean
        runscreens(Sub() Global.PRILATEC.My.MyProject.Forms.MenuSetupMethodSettings.ShowDialog(),
            on_(Of MenuSetupMethodSettings)(Sub(f)
                                                ' Down moves to the second row, where Right switches
                                                ' it on; Up returns to the first row, where Left
                                                ' switches it off.
                                                presskey(f, Keys.Down)
                                                presskey(f, Keys.Right) ' hide built-in: on
                                                presskey(f, Keys.Up)
                                                presskey(f, Keys.Left) ' use methods: off
                                                ' Bit 4 in the flags of menu rows 1 and 2 is read
                                                ' while the screen is still open.
                                                greyed = (menus.item(1).flags And 4) <> 0 And (menus.item(2).flags And 4) <> 0
                                                presskey(f, Keys.Escape)
                                            End Sub))
        Assert.True(greyed, "with methods off, the other two settings are greyed")
        Assert.Equal(0, CInt(methods.usemethods))
        Assert.Equal(0, CInt(methods.selected))
        ' hidenom keeps the value set before methods were turned off.
        Assert.Equal(1, CInt(methods.hidenom))
    End Sub

    <Fact>
    Public Sub a_new_user_is_kept_and_logs_in_with_the_pin()
        ' Together these two rights have the value 9, as the assert below checks.
        Dim jane As Integer = newuser("jane", "468", classusers.enumrights.CHANGEPROD Or classusers.enumrights.SETUP)
        users.member(jane).tagid = "0A1B2C3D4E"
        users.member(jane).save(False)
        users.loadfromdatabase()
        Assert.Equal("jane", users.member(jane).name)
        Assert.Equal("468", users.member(jane).pin)
        Assert.Equal(9, CInt(users.member(jane).rights))
        Dim owner As Integer
        ' The owner reported is one more than the list index, jane + 1.
        users.findtagid("0A1B2C3D4E", owner)
        Assert.Equal(jane + 1, owner)

        ' Set again because loadfromdatabase above replaced member 2's PIN with the stored one.
        users.member(2).pin = "777"
        Dim ok As Boolean
        ' The result is captured inside show; the PIN 468 alone selects jane.
        runscreens(Sub() ok = users.login("Login", Color.Red, "PIN:"),
            on_(Of EntryPassword)(Sub(f) typekeys(f, "468", Keys.Enter)))
        Assert.True(ok)
        Assert.Equal(jane, users.loggedin)
        ' Called outside runscreens, so it opens no dialog; the logged-in jane holds the SETUP
        ' right.
        Assert.True(login(classusers.enumrights.SETUP, "Setup"))

        users.remove("jane")
        users.loadfromdatabase()
        ' Back to the five members of the fresh database; removing the logged-in user leaves
        ' nobody logged in.
        Assert.Equal(5, users.member.Count)
        Assert.Equal(0, users.loggedin)
    End Sub

    <Fact>
    Public Sub pin_change_refuses_a_duplicate_a_mismatch_and_a_recycled_pin()
        Dim jane As Integer = newuser("jane", "468", classusers.enumrights.CHANGEPROD)
        users.prohibitrecycling = 1
        Dim result As Boolean = True
        ' In PIN-only selection a PIN names its user, so another user's PIN is refused.
        runscreens(Sub() result = users.changepin(jane),
            on_(Of EntryPassword)(Sub(f) typekeys(f, "123", Keys.Enter)),
            on_(Of frmOBDAREX_Msgpopup)(Sub(f) presskey(f, Keys.F1)))
        Assert.False(result)
        ' A mismatch: 111 is entered, then 112 as the confirmation.
        runscreens(Sub() result = users.changepin(jane),
            on_(Of EntryPassword)(Sub(f) typekeys(f, "111", Keys.Enter)),
            on_(Of EntryPassword)(Sub(f) typekeys(f, "112", Keys.Enter)),
            on_(Of frmOBDAREX_Msgpopup)(Sub(f) presskey(f, Keys.F1)))
        Assert.False(result)
        Assert.Equal("468", users.member(jane).pin)
        ' Two matching entries are accepted without a popup.
        runscreens(Sub() result = users.changepin(jane),
            on_(Of EntryPassword)(Sub(f) typekeys(f, "555", Keys.Enter)),
            on_(Of EntryPassword)(Sub(f) typekeys(f, "555", Keys.Enter)))
        Assert.True(result)
        ' The replaced PIN is kept as the first previous PIN.
        Assert.Equal("468", users.member(jane).prevpins(0))
        ' 468 is now a previous PIN, so with prohibitrecycling set it is refused.
        runscreens(Sub() result = users.changepin(jane),
            on_(Of EntryPassword)(Sub(f) typekeys(f, "468", Keys.Enter)),
            on_(Of EntryPassword)(Sub(f) typekeys(f, "468", Keys.Enter)),
            on_(Of frmOBDAREX_Msgpopup)(Sub(f) presskey(f, Keys.F1)))
        Assert.False(result)
        users.loadfromdatabase()
        ' The reload shows that only the accepted change to 555 was stored.
        Assert.Equal("555", users.member(jane).pin)
    End Sub

    <Fact>
    Public Sub five_wrong_pins_lock_a_user_out_and_the_administrator_is_not_counted()
        Dim jane As Integer = newuser("jane", "468", classusers.enumrights.SETUP)
        ' userpin selection asks for the name first, then the PIN.
        users.selectiontype = classusers.selectiontypes.userpin
        users.userlockout = 1
        users.rememberlastuser = 0
        ' One more wrong PIN brings the count to 5.
        users.member(jane).failedlogin = 4
        Dim ok As Boolean = True
        runscreens(Sub() ok = users.login("Login", Color.Red, "User:"),
            on_(Of frmOBDAREX_AlphaEntry)(Sub(f) typekeys(f, "jane", Keys.Enter)),
            on_(Of EntryPassword)(Sub(f) typekeys(f, "999", Keys.Enter)),
            on_(Of frmOBDAREX_Msgpopup)(Sub(f) presskey(f, Keys.F1)))
        Assert.False(ok)
        Assert.Equal(5, CInt(users.member(jane).failedlogin))
        ' Even the correct PIN is refused now that the count has reached 5.
        runscreens(Sub() ok = users.login("Login", Color.Red, "User:"),
            on_(Of frmOBDAREX_AlphaEntry)(Sub(f) typekeys(f, "jane", Keys.Enter)),
            on_(Of EntryPassword)(Sub(f) typekeys(f, "468", Keys.Enter)),
            on_(Of frmOBDAREX_Msgpopup)(Sub(f) presskey(f, Keys.F1)))
        Assert.False(ok)
        Assert.Equal(0, users.loggedin)
        ' Member 2 is logged in by name with a wrong PIN; its count must stay 0.
        runscreens(Sub() ok = users.login("Login", Color.Red, "User:"),
            on_(Of frmOBDAREX_AlphaEntry)(Sub(f) typekeys(f, "administrator", Keys.Enter)),
            on_(Of EntryPassword)(Sub(f) typekeys(f, "999", Keys.Enter)),
            on_(Of frmOBDAREX_Msgpopup)(Sub(f) presskey(f, Keys.F1)))
        Assert.False(ok)
        Assert.Equal(0, CInt(users.member(2).failedlogin))
    End Sub

    <Fact>
    Public Sub security_level_presets_and_custom_settings_are_reloaded()
        Dim before As New classusers
        users.protectionlevel = classusers.protectionlevels.high_cfr
        ' The high_cfr preset sets the selection type, PIN length and keeploggedin checked below.
        users.setpresetprotectionlevel()
        Assert.Equal(classusers.selectiontypes.userpin, CType(users.selectiontype, classusers.selectiontypes))
        Assert.Equal(4, CInt(users.pinlength))
        Assert.Equal(0, users.keeploggedin)
        users.protectionlevel = classusers.protectionlevels.custom
        users.maxage = 30 : users.userlockout = 1 : users.pinlength = 5
        users.savesettingtodatabase()
        ' Copied after saving, so before equals what is stored.
        users.copysettings(before)
        users.protectionlevel = classusers.protectionlevels.low
        ' The low preset changes the settings in memory only.
        users.setpresetprotectionlevel()
        Assert.True(users.different(before))
        users.loadfromdatabase()
        Assert.False(users.different(before))
        ' Five characters, the pinlength of 5 reloaded above.
        Assert.Equal("00000", users.disablingpin())
    End Sub

    <Fact>
    Public Sub user_rights_screen_sets_the_right_bits_in_memory()
        Dim jane As Integer = newuser("jane", "468", classusers.enumrights.NONE)
        ' Set before the screen opens, telling it which member to edit.
        Global.PRILATEC.My.MyProject.Forms.MenuSetupUsersRights.userindex = jane
        runscreens(Sub() Global.PRILATEC.My.MyProject.Forms.MenuSetupUsersRights.ShowDialog(),
            on_(Of MenuSetupUsersRights)(Sub(f)
                                             ' Right on the first row turns on change method;
                                             ' three Downs reach setup.
                                             presskey(f, Keys.Right) ' change method
                                             typekeys(f, "", Keys.Down, Keys.Down, Keys.Down, Keys.Right) ' setup
                                             ' The next row is switched on and then off, leaving
                                             ' its bit clear.
                                             typekeys(f, "", Keys.Down, Keys.Right, Keys.Left) ' maintenance on and off
                                             presskey(f, Keys.Escape)
                                         End Sub))
        Assert.Equal(classusers.enumrights.CHANGEPROD Or classusers.enumrights.SETUP, users.member(jane).rights)
        users.loadfromdatabase()
        ' The reload gives NONE again, so the screen's changes were not stored.
        Assert.Equal(classusers.enumrights.NONE, users.member(jane).rights)
    End Sub

    <Fact>
    Public Sub recording_refuses_to_quit_a_print_mode_without_a_printer_then_saves_the_change()
        config.loadfromdatabase()
        ' A print mode with printer 0, which the screen refuses to leave.
        config.record.mode = 1 : config.record.printer = 0 : config.record.limsformat = 0
        Dim stillopen, headerticks As Boolean
        runscreens(Sub() Global.PRILATEC.My.MyProject.Forms.MenuSetupRecording.ShowDialog(),
            on_(Of MenuSetupRecording)(Sub(f) presskey(f, Keys.Escape)),
            on_(Of frmOBDAREX_Msgpopup)(Sub(f) presskey(f, Keys.F4)),
            on_(Of MenuSetupRecording)(Sub(f)
                                           ' Still open after the refused Escape, because
                                           ' DialogResult is None.
                                           stillopen = f.DialogResult = DialogResult.None
                                           headerticks = f.timerUpdateHeader.Enabled
                                           presskey(f, Keys.Left)
                                           presskey(f, Keys.Escape)
                                       End Sub))
        Assert.True(stillopen)
        Assert.True(headerticks, "the refused quit must start the header clock again")
        Assert.Equal(0, CInt(config.record.mode))
        ' Set to 5 in memory, so the reload can show that 0 was saved.
        config.record.mode = 5
        config.loadfromdatabase()
        Assert.Equal(0, CInt(config.record.mode))
    End Sub

    <Fact>
    Public Sub set_up_wizard_takes_the_tenth_language_with_the_0_key()
        ' Adds nine languages, Language2 to Language10, to the language database, making ten with
        ' English; the DB_Open below closes it.
        DB_Open(True, structlang.languagefile, "")
        For i As Integer = 2 To 10
            Add_To_Table("language", "lang,arr,i,text", "'Language" & i & "','info',0,'Language" & i & "'")
        Next
        DB_Open(False, "", "")
        ' Reloaded so the list includes the added languages.
        lang.loadavailable(False)
        Try
            runscreens(Sub() Call New frmSetupWizardLang().ShowDialog(),
                on_(Of frmSetupWizardLang)(Sub(f) presskey(f, Keys.D0, "0"c)))
            Assert.Equal("Language10", config.disp.language)
        Finally
            ' Restores fresh databases and English whether the test passed or not.
            testsupport.freshdatabases()
            lang.loadavailable(False)
            lang.loadlanguage("ENGLISH")
        End Try
    End Sub

    <Fact>
    Public Sub network_settings_show_a_static_address_without_a_stored_mask_or_gateway()
        Dim tcpip As String = "Comm\FEC1\Parms\Tcpip"
        Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(tcpip, True)
            ' DHCP off with no mask or gateway stored. Passing False to DeleteValue means a
            ' missing value raises no error.
            key.SetValue("EnableDHCP", 0)
            key.DeleteValue("SubnetMask", False)
            key.DeleteValue("DefaultGateway", False)
        End Using
        Dim shown As String = ""
        Try
            runscreens(Sub() Call New MenuSetupRecordingPortsNetwork().ShowDialog(),
                on_(Of MenuSetupRecordingPortsNetwork)(Sub(f)
                                                           ' Menu rows 2 and 3 are read while the screen is
                                                           ' open.
                                                           shown = menus.item(2).value & " " & menus.item(3).value
                                                           presskey(f, Keys.Escape)
                                                       End Sub))
        Finally
            Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(tcpip, True)
                key.SetValue("EnableDHCP", 1)
                ' Restored as one-element string arrays, that is, multi-string values.
                key.SetValue("SubnetMask", {"0.0.0.0"})
                key.SetValue("DefaultGateway", {"0.0.0.0"})
            End Using
        End Try
        Assert.Equal("0.0.0.0 0.0.0.0", shown)
    End Sub

    <Fact>
    Public Sub setting_groups_are_saved_and_reloaded_unchanged()
        config.loadfromdatabase()
        ' Each group gets values that differ from its defaults.
        config.record.mode = 3 : config.record.printer = 4 : config.record.printeripaddress = Net.IPAddress.Parse("192.168.1.50")
        config.serial.baud = 4800 : config.serial.wordlen = 0
        config.glp.batch = 1 : config.glp.loguser = 3
        config.datetime.format = 1
        config.disp.reading = 1 : config.read.response = 2
        ' Each group is saved on its own.
        config.record.save() : config.serial.save() : config.glp.save() : config.datetime.save()
        config.disp.save(False) : config.read.save()
        Dim record As New classconfig.classrecord, serial As New classconfig.classserial
        Dim glp As New classconfig.classglp, datetime As New classconfig.classdatetime
        ' Copies are taken after saving, so they match the database.
        config.record.copycontents(record) : config.serial.copycontents(serial)
        config.glp.copycontents(glp) : config.datetime.copycontents(datetime)
        ' Changed only in memory after the copy; the reload below brings back .50.
        config.record.printeripaddress = Net.IPAddress.Parse("192.168.1.51")
        Assert.True(config.record.different(record))
        config.loadfromdatabase()
        Assert.False(config.record.different(record))
        Assert.False(config.serial.different(serial))
        Assert.False(config.glp.different(glp))
        Assert.False(config.datetime.different(datetime))
        Assert.Equal(1, CInt(config.disp.reading))
        Assert.Equal(2, CInt(config.read.response))
        ' Format 1 gives the month-first two-digit-year pattern.
        Assert.Equal("MM/dd/yy", config.datetime.currentdateformat())
    End Sub

    <Fact>
    Public Sub scales_and_tcs_are_found_by_name_and_by_id()
        scales.loadfromdatabase()
        tcs.loadfromdatabase()
        ' True searches by name; returnid gives the stored id, which findindex with False looks up
        ' by id.
        Dim z As Integer = scales.findindex("iss (°z)", True)
        Assert.True(z >= 0)
        Assert.Equal(z, scales.findindex(scales.returnid("iss (°z)"), False))
        Assert.Equal(101, scales.items(z).equation)
        ' A name passed as an id matches nothing.
        Assert.Equal(-1, scales.findindex("iss (°z)", False))
        Assert.Equal(-1, scales.findindex("no scale", True))
        Dim sugar As Integer = tcs.findindex("sugar", True)
        Assert.True(sugar >= 0)
        Assert.Equal(sugar, tcs.findindex(tcs.returnid("sugar"), False))
        Assert.Equal(-1, tcs.findindex("no tc", True))
    End Sub

    <Fact>
    Public Sub an_empty_menu_can_be_drawn_again()
        Dim backup As New classmenu
        ' The menu state is backed up, then restored after drawing.
        menus.backupto(backup)
        ' The 480 by 272 bitmap is only a surface to draw on.
        Using picture As New Bitmap(480, 272), g As Graphics = Graphics.FromImage(picture)
            menus.count = 0 : menus.curpos = 0 : menus.toppos = 0
            menus.drawmenu(g)
            ' Drawn twice with no items; the test passes if neither call throws.
            menus.drawmenu(g)
        End Using
        ' Later tests see the menu as it was.
        menus.restorefrom(backup)
    End Sub
End Class
