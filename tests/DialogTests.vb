Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports PRILATEC

' Drives the program's modal dialogs: a timer, started before the dialog is shown, sends key
' messages to the dialog's focused control once it is up, as the keyboard would.
Module dialogdriver
    Private failure As Exception
    Private closed As Boolean

    ' Shows the dialog through show(); once a T is visible (and past msgpopup's 100 ms key guard)
    ' keys(form) runs, at each of the showings. A dialog the keys leave open is closed, so a fault fails
    ' instead of hanging.
    Sub drive(Of T As Form)(ByVal show As Action, ByVal keys As Action(Of T), Optional ByVal showings As Integer = 1)
        Dim timer As New Timer With {.Interval = 250}
        failure = Nothing
        AddHandler timer.Tick, Sub()
                                   Dim f As T = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                   If f Is Nothing OrElse Not f.Visible Then Return
                                   showings -= 1
                                   If showings = 0 Then timer.Stop()
                                   closed = False
                                   Dim closing As New FormClosingEventHandler(Sub() closed = True)
                                   AddHandler f.FormClosing, closing
                                   Try
                                       keys(f)
                                   Catch ex As Exception
                                       failure = ex
                                   End Try
                                   RemoveHandler f.FormClosing, closing
                                   If Not closed Then f.DialogResult = DialogResult.Abort
                               End Sub
        timer.Start()
        show()
        timer.Dispose()
        If failure IsNot Nothing Then Throw New Exception("in the dialog: " & failure.Message, failure)
    End Sub

    ' True while the dialog being driven has not begun to close.
    Function stillopen() As Boolean
        Return Not closed
    End Function

    ' One press and release of k (with the character c it types, if any) on the focused control.
    Sub press(ByVal f As Form, ByVal k As Keys, Optional ByVal c As Char = ChrW(0))
        Dim target As Control = If(f.ActiveControl, f)
        send(target, &H100, k)
        If c <> ChrW(0) Then send(target, &H102, AscW(c))
        send(target, &H101, k)
        Application.DoEvents()
    End Sub

    ' Types text: digits, letters and signs as the keys that produce them.
    Sub typein(ByVal f As Form, ByVal text As String)
        For Each c As Char In text
            Dim k As Keys = Keys.None
            If Char.IsLetterOrDigit(c) Then k = CType(AscW(Char.ToUpper(c)), Keys)
            If c = "-"c Then k = Keys.OemMinus
            If c = "."c Then k = Keys.OemPeriod
            If c = " "c Then k = Keys.Space
            press(f, k, c)
        Next
    End Sub

    ' Types text, then presses each key.
    Sub strokes(ByVal f As Form, ByVal text As String, ByVal ParamArray ks() As Keys)
        typein(f, text)
        For Each k As Keys In ks
            press(f, k)
        Next
    End Sub

    Private Sub send(ByVal target As Control, ByVal msg As Integer, ByVal wparam As Integer)
        Dim args() As Object = {Message.Create(target.Handle, msg, New IntPtr(wparam), IntPtr.Zero)}
        GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Sub

    ' Lets the dialog's own timers run for ms milliseconds.
    Sub wait(ByVal ms As Integer)
        Dim watch As Stopwatch = Stopwatch.StartNew
        While watch.ElapsedMilliseconds < ms
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    Sub english()
        If lang.loaded = "" Then
            lang.loadavailable(False)
            lang.loadlanguage("ENGLISH")
        End If
    End Sub
End Module

Public Class DialogTests
    Public Sub New()
        english()
    End Sub

    <Fact>
    Public Sub msgpopup_returns_the_soft_key_pressed_and_ignores_keys_without_caption()
        Dim openafterB As Boolean
        Dim result As Integer
        drive(Of frmOBDAREX_Msgpopup)(Sub() result = msgpopup.showdialog("Title", "Message", lang.keyrefsmuli(1, 0, 16, 5), 1),
            Sub(f)
                press(f, Keys.F2)
                openafterB = stillopen()
                press(f, Keys.F3)
            End Sub)
        Assert.True(openafterB, "B has no caption and must not close the popup")
        Assert.Equal(enumMsgPopupResponses.button_C, CType(result, enumMsgPopupResponses))
        drive(Of frmOBDAREX_Msgpopup)(Sub() result = msgpopup.showdialog("Title", "Message", "Quit,,Yes,No", 1), Sub(f) press(f, Keys.F4))
        Assert.Equal(8, result)
        drive(Of frmOBDAREX_Msgpopup)(Sub() result = msgpopup.showdialog("Title", "Message", "Quit,,,", 1), Sub(f) press(f, Keys.Escape))
        Assert.Equal(1, result)
    End Sub

    <Fact>
    Public Sub numin_keeps_to_dform_sign_and_limits_and_quit_keeps_the_value()
        Dim value As Double = 5
        ' dform &H23: two decimals; "-" refused in positive mode; a third decimal is not taken.
        drive(Of frmOBDAREX_NumericalEntry)(Sub() numin.showdialog("T", "C", value, &H23, "", classnumin.states.positive, classnumin.states.positive),
            Sub(f)
                typein(f, "-12.345")
                press(f, Keys.Enter)
            End Sub)
        Assert.Equal(12.34, value)
        ' dform threedigitsonly shows no decimals, but the states decide what is typed: the LED
        ' aim's negative..negativeexp take the point, off..off refuse it.
        drive(Of frmOBDAREX_NumericalEntry)(Sub() numin.showdialog("T", "C", value, classnumin.displaystyles.threedigitsonly, "", classnumin.states.negative, classnumin.states.negativeexp),
            Sub(f) strokes(f, "0.6", Keys.Enter))
        Assert.Equal(0.6, value)
        drive(Of frmOBDAREX_NumericalEntry)(Sub() numin.showdialog("T", "C", value, classnumin.displaystyles.threedigitsonly, "", classnumin.states.off, classnumin.states.off),
            Sub(f) strokes(f, "0.6", Keys.Enter))
        Assert.Equal(6.0, value)
        ' Out of range: the form comes back holding the limit, with the range in its note.
        Dim note As String = ""
        value = 5
        drive(Of frmOBDAREX_NumericalEntry)(Sub() numin.showdialoglimitedrange("T", "C", value, &H10, "", classnumin.states.positive, classnumin.states.positive, 1, 10),
            Sub(f)
                If note = "" Then typein(f, "15") : note = "shown"  Else note = numin.note
                press(f, Keys.Enter)
            End Sub, 2)
        Assert.Equal(10.0, value)
        Assert.Contains("10", note)
        Assert.Equal("", numin.note)
        drive(Of frmOBDAREX_NumericalEntry)(Sub() numin.showdialog("T", "C", value, &H23, "", classnumin.states.value, classnumin.states.limit),
            Sub(f)
                typein(f, "-7")
                press(f, Keys.F1)
            End Sub)
        Assert.Equal(10.0, value)
        Assert.Equal(classnumin.actionresults.quit, numin.action)
        ' A refused zero brings the form back with the value passed in, not one left from before.
        value = 5
        Dim shown As Integer = 0
        drive(Of frmOBDAREX_NumericalEntry)(Sub() numin.showdialoglimitedrange("T", "C", value, &H10, "", classnumin.states.positive, classnumin.states.positive, 0, 10, True),
            Sub(f)
                shown += 1
                If shown = 1 Then typein(f, "0")
                press(f, Keys.Enter)
            End Sub, 2)
        Assert.Equal(5.0, value)
    End Sub
    <Fact>
    Public Sub ipaddressin_takes_three_digit_fields_and_quit_keeps_the_address()
        ipaddressin.title = "T" : ipaddressin.caption = "C" : ipaddressin.note = ""
        ipaddressin.address = Net.IPAddress.Parse("10.0.0.1")
        ' A third digit moves to the next field; 256 is no byte and becomes 255; C steps on.
        drive(Of frmOBDAREX_IPEntry)(Sub() ipaddressin.showdialog(),
            Sub(f)
                typein(f, "192168256")
                press(f, Keys.F3)
                typein(f, "7")
                press(f, Keys.F4)
            End Sub)
        Assert.Equal(classipaddressin.ipaddressinaction.enter, ipaddressin.action)
        Assert.Equal("192.168.255.7", ipaddressin.address.ToString)
        drive(Of frmOBDAREX_IPEntry)(Sub() ipaddressin.showdialog(), Sub(f) strokes(f, "11", Keys.Escape))
        Assert.Equal(classipaddressin.ipaddressinaction.quit, ipaddressin.action)
        Assert.Equal("192.168.255.7", ipaddressin.address.ToString)
    End Sub

    <Fact>
    Public Sub pin_entry_takes_pinlen_digits_and_returns_enter_change_or_quit()
        Dim pin As String = "old"
        Dim tooshort As Boolean, nochange As Boolean
        Dim result As passwordentryresult
        ' Four digits at most; Enter with too few and C without the change key keep the form open.
        drive(Of EntryPassword)(Sub() result = passwordEntry(pin, "T", "C", 4, Drawing.Color.Empty, False, False),
            Sub(f)
                typein(f, "12")
                press(f, Keys.Enter)
                tooshort = stillopen()
                typein(f, "345")
                press(f, Keys.F3)
                nochange = stillopen()
                press(f, Keys.F4)
            End Sub)
        Assert.True(tooshort, "an incomplete PIN must not be entered")
        Assert.True(nochange, "C without showchange must do nothing")
        Assert.Equal(passwordentryresult.enter, result)
        Assert.Equal("1234", pin)
        drive(Of EntryPassword)(Sub() result = passwordEntry(pin, "T", "C", 3, Drawing.Color.Empty, True, False), Sub(f) strokes(f, "987", Keys.F3))
        Assert.Equal(passwordentryresult.change, result)
        Assert.Equal("987", pin)
        ' B clears; quit leaves the caller's PIN.
        drive(Of EntryPassword)(Sub() result = passwordEntry(pin, "T", "C", 3, Drawing.Color.Empty), Sub(f) strokes(f, "555", Keys.F2, Keys.F1))
        Assert.Equal(passwordentryresult.quit, result)
        Assert.Equal("987", pin)
    End Sub

    <Fact>
    Public Sub pin_entry_takes_a_paired_rfid_tag_as_that_users_pin_on_every_showing()
        testsupport.freshdatabases()
        users.loadfromdatabase()
        users.member(3).tagid = "0000001234"
        Dim tag As String = IO.Path.Combine(Environment.GetEnvironmentVariable("INSTRUMENT_STUBS"), "rfid-tag")
        Dim pin As String = ""
        Dim result As passwordentryresult
        Try
            drive(Of EntryPassword)(Sub() result = passwordEntry(pin, "T", "C", 3, Drawing.Color.Empty), Sub(f) strokes(f, "123", Keys.Enter))
            ' The reader is polled the whole time the prompt is up, not just at its first tick.
            drive(Of EntryPassword)(Sub() result = passwordEntry(pin, "T", "C", 3, Drawing.Color.Empty),
                Sub(f)
                    wait(1200)
                    IO.File.WriteAllText(tag, "0000001234")
                    wait(1200)
                End Sub)
            Assert.Equal(passwordentryresult.enter, result)
            Assert.Equal(users.member(3).pin, pin)
        Finally
            IO.File.Delete(tag)
            users.loadfromdatabase()
        End Try
    End Sub

    <Fact>
    Public Sub alphain_replaces_the_text_up_to_maxtextlen_and_refuses_blank()
        alphain.title = "T" : alphain.caption = "C" : alphain.note = "" : alphain.allowrfid = False
        alphain.text = "OLD" : alphain.maxtextlen = 5
        drive(Of frmOBDAREX_AlphaEntry)(Sub() alphain.showdialog(), Sub(f) strokes(f, "Ab1~xyz", Keys.Enter))
        Assert.Equal(classalphain.alphainaction.enter, alphain.action)
        Assert.Equal("Ab1xy", alphain.text)
        Dim blank As Boolean
        drive(Of frmOBDAREX_AlphaEntry)(Sub() alphain.showdialog(),
            Sub(f)
                typein(f, "  ")
                press(f, Keys.Enter)
                blank = stillopen()
                press(f, Keys.Escape)
            End Sub)
        Assert.True(blank, "text of spaces must be refused")
        Assert.Equal(classalphain.alphainaction.quit, alphain.action)
        Assert.Equal("Ab1xy", alphain.text)
    End Sub
End Class
