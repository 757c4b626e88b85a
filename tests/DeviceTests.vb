Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports PRILATEC
Imports WinKeys = System.Windows.Forms.Keys

' The jobs that go through the device stand-ins: the serial (FTDI adaptor) printer and its roles,
' the remote commands on an adaptor, on the USB port COM4 and over TCP, RFID log-in and pairing,
' the refractometer (RFM) link, the clock and the versions the devices report. The USB printer
' and COM2 are in MeasurementTests.

Public Class DeviceTests
    ''' <summary>
    ''' Folder named by the INSTRUMENT_STUBS environment variable, where the device files live: the
    ''' adaptor list, per-adaptor .in and .out files, the tag, the printer output and the clock.
    ''' Tests feed a device by writing its .in file and check what the program sent by reading its
    ''' .out file.
    ''' </summary>
    Private Shared ReadOnly stubs As String = Environment.GetEnvironmentVariable("INSTRUMENT_STUBS")
    Private Shared ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' One line per plugged adaptor, serial number then description. Its content decides which
    ''' adaptors the program finds when it opens the ports.
    ''' </summary>
    Private Shared ReadOnly adaptersfile As String = Path.Combine(stubs, "ftdi-adapters")

    Private Shared Sub loadall()
        testsupport.loadall()
        ' Method 0 on the angular scale with no temperature correction and tube length 200, with
        ' phase 1.5 and 20 degrees, makes calcpol produce the reading the printer test expects as
        ' 1.50 at 20.0.
        methods.selected = 0
        methods.items(0).scale = "angular (°a)"
        methods.items(0).tc = "none"
        methods.items(0).tubelength = 200
        pol.absod = 0.1
        pol.cvled = calib.current.vledsp
        pol.temps(0) = 20
        workings.phase = 1.5
        calcpol(True, False)
    End Sub

    ' Plugs in the adaptors given as "serial description" and opens the roles stored in instrument.
    Private Shared Sub plug(ParamArray lines() As String)
        ' Ports are closed before the list changes. The per-adaptor .in and .out files are then
        ' deleted, so each plug starts with empty files, and ftdi_openserialports takes the roles
        ' afresh from the serial numbers set in instrument.
        ftdi_closeserialports()
        File.WriteAllLines(adaptersfile, lines)
        For Each f As String In Directory.GetFiles(stubs, "ftdi-FT*")
            File.Delete(f)
        Next
        ftdi_openserialports()
    End Sub

    Private Shared Sub unplugall()
        ftdi_closeserialports()
        ' Every role is set to "-", the value clearassignment also leaves, and the default list of
        ' four adaptors is written back, so a later test starts with no role held.
        instrument.ftdicomserialno = "-" : instrument.ftdiprintserialno = "-" : instrument.ftdirfmserialno = "-"
        File.WriteAllLines(adaptersfile, {"FT000001 US232R", "FT000002 FT232R", "FT000003 USB-RS232 Cable", "FT000004 Chipi-X"})
    End Sub

    Private Shared Function stubfile(ByVal name As String) As String
        Dim p As String = Path.Combine(stubs, name)
        ' A file that was never written reads as empty, so output can be compared even when
        ' nothing was sent.
        Return If(File.Exists(p), File.ReadAllText(p), "")
    End Function

    Private Shared Sub presenttag(ByVal id As String)
        Threading.Thread.Sleep(20)
        ' Each call overwrites the tag file with one id and a line feed.
        File.WriteAllText(Path.Combine(stubs, "rfid-tag"), id & vbLf)
    End Sub

    ' Runs a member of the measurement display, as its keys and timers do.
    Private Shared Function md(ByVal name As String, ParamArray args() As Object) As Object
        Dim f As Form = Global.PRILATEC.My.MyProject.Forms.frmMeasurementDisplay
        ' Reflection reaches private members of the default form instance. An exception thrown by
        ' the member arrives wrapped in a TargetInvocationException, and a Sub returns Nothing.
        Return f.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(f, args)
    End Function

    ' The remote command interpreter on port, as the measurement display's timer runs it.
    Private Shared Sub remote(ByVal port As Object)
        ' The interpreter runs with the status paused, and pause is cleared afterwards so the next
        ' step does not start paused.
        pol.status = classPol.statuses.paused
        md("serialinterface", port)
        pol.pause = False
    End Sub

    Private Shared Function detailsline() As String
        ' The serial number without its first two characters, as the adaptor and TCP answers give
        ' it. The COM4 answer carries the whole number.
        Return " " & software.appcode & " " & instrument.model & " No." & instrument.serialno.Substring(2)
    End Function

    ' While body runs, every tick of a 200 ms timer calls each(form) for the open forms of type T.
    Private Shared Sub whileopen(Of T As Form)(ByVal onform As Action(Of T), ByVal body As Action)
        ' A Windows Forms timer ticks only while messages are pumped, so body must show a modal
        ' form or call Application.DoEvents for onform to run.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' ToList takes a copy, so forms closed by onform do not change
                                   ' the collection being walked. Hidden forms are skipped.
                                   For Each f As T In Application.OpenForms.OfType(Of T)().ToList()
                                       If f.Visible Then onform(f)
                                   Next
                               End Sub
        timer.Start()
        Try
            body()
        Finally
            ' Disposing stops the timer, so no tick reaches the forms of a later test.
            timer.Dispose()
        End Try
    End Sub

    Private Shared Sub quitpopups(ByVal body As Action)
        ' Every message popup that appears while body runs is closed with Cancel.
        whileopen(Of frmOBDAREX_Msgpopup)(Sub(f) f.DialogResult = DialogResult.Cancel, body)
    End Sub

    Private Shared Function waitfor(ByVal condition As Func(Of Boolean), ByVal ms As Integer) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Messages are pumped every 20 ms so that timers and form events go on while waiting.
        Do Until condition() OrElse sw.ElapsedMilliseconds > ms
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        ' The condition is tested once more, so a result that arrives just as the time runs out
        ' still counts.
        Return condition()
    End Function

    <Fact>
    Public Sub serial_printer_prints_the_24_column_record_on_its_adaptor()
        loadall()
        Try
            ' The print role is given before plug, because roles are taken when the ports are
            ' opened.
            instrument.ftdiprintserialno = "FT000002"
            plug("FT000002 FT232R")
            config.record.printer = 1
            config.record.mode = 1
            result.stabstatus = stabstatusvalue(2)
            Assert.NotEqual(0L, ftdi_print_handle)
            ' Popups shown while printing are cancelled, and printresult returns whether the print
            ' went through.
            quitpopups(Sub() Assert.True(CBool(md("printresult"))))
            Dim lines() As String = stubfile("ftdi-FT000002.out").Split({vbCrLf}, StringSplitOptions.None)
            ' The degree sign in the scale name comes out as an apostrophe, so angular (°a) prints
            ' as angular ('a).
            Assert.Contains("Reading:   ('a) 1.50", lines)
            Assert.Contains("Temp:      20.0'C", lines)
            Assert.Contains("Scale:     angular ('a)", lines)
            ' Every line fits 24 columns, the empty piece after the last CRLF included.
            Assert.All(lines, Sub(l) Assert.True(l.Length <= 24, l))
        Finally
            unplugall()
        End Try
    End Sub

    <Fact>
    Public Sub serial_printer_pulled_out_fails_once_with_a_message_then_sends_nothing()
        loadall()
        Try
            instrument.ftdiprintserialno = "FT000002"
            plug("FT000002 FT232R")
            ' The \r and \n escapes in the text reach the adaptor as CR and LF.
            Assert.True(sendstringtoprinter("a\rb\n", 1))
            Assert.Equal("a" & vbCr & "b" & vbLf, stubfile("ftdi-FT000002.out"))
            ' An empty adaptor list pulls the adaptor out while its handle is still open.
            File.WriteAllText(adaptersfile, "")
            Dim messages As Integer = 0
            whileopen(Of frmOBDAREX_Msgpopup)(Sub(f)
                                                  messages += 1
                                                  f.DialogResult = DialogResult.Cancel
                                              End Sub,
                                              Sub() Assert.False(sendstringtoprinter("x", 1)))
            ' The failure shows exactly one message and drops the handle to 0.
            Assert.Equal(1, messages)
            Assert.Equal(0L, ftdi_print_handle)
            ' With the handle gone nothing is sent and the call counts as done.
            File.WriteAllText(adaptersfile, "FT000002 FT232R")
            Assert.True(sendstringtoprinter("y", 1))
            ' The output is unchanged, since the y never reached the adaptor.
            Assert.Equal("a" & vbCr & "b" & vbLf, stubfile("ftdi-FT000002.out"))
        Finally
            unplugall()
        End Try
    End Sub

    <Fact>
    Public Sub printer_text_escapes_and_the_degree_sign_reach_the_usb_printer()
        loadall()
        Dim out As String = Path.Combine(stubs, "usb-printer.out")
        If File.Exists(out) Then File.Delete(out)
        config.service.usezebraprinter = 0
        ' Traced: \R gives CR, ° gives an apostrophe, \\ gives one backslash and \N gives LF, so
        ' T:\R20°C\\\N arrives as T:, CR, 20'C\, LF.
        Assert.True(sendstringtoprinter("T:\R20°C\\\N", 2))
        Assert.Equal("T:" & vbCr & "20'C\" & vbLf, File.ReadAllText(out))
        ' No printer and the PDF printer send nothing here.
        Assert.True(sendstringtoprinter("z", 0))
        Assert.True(sendstringtoprinter("z", 3))
        Assert.Equal("T:" & vbCr & "20'C\" & vbLf, File.ReadAllText(out))
    End Sub

    <Fact>
    Public Sub adaptors_take_their_roles_by_serial_number_and_known_description()
        loadall()
        Try
            instrument.ftdicomserialno = "FT000004"
            instrument.ftdiprintserialno = "FT000001"
            instrument.ftdirfmserialno = "FT000007"
            ' The line starting with # is not an adaptor, and the rest are three devices. Of
            ' those, only FT000007 has a description outside the known list.
            plug("# unplugged line", "FT000001 US232R", "FT000007 Some Other Device", "FT000004 Chipi-X")
            ' An empty text counts all three devices. Chipi counts only the one whose description
            ' contains it.
            Assert.Equal(3, ftdi.noofdevices(""))
            Assert.Equal(1, ftdi.noofdevices("Chipi"))
            ' finddevices gives the list positions of adaptors with a known description: US232R is
            ' 0, the other device 1 and Chipi-X 2, hence 0 and 2.
            Assert.Equal({0, 2}, ftdi.finddevices("US232R", "FT232R", "USB-RS232 Cable", "Chipi-X"))
            Assert.NotEqual(0L, ftdi_com_handle)
            Assert.NotEqual(0L, ftdi_print_handle)
            ' An adaptor of another kind takes no role.
            Assert.Equal(0L, ftdi_rfm_handle)
            ' Writing on the COM handle lands in the .out file of FT000004, the adaptor that holds
            ' that role.
            Assert.True(ftdi.commwrite(ftdi_com_handle, "c") = FT_STATUS.FT_OK)
            Assert.Equal("c", stubfile("ftdi-FT000004.out"))
            Assert.True(ftdi.alreadyassigned("FT000001"))
            ' alreadyassignedto names the role by a language text: text 39 for the printer role,
            ' 40 for the COM role.
            Assert.Equal(lang.names(39), ftdi.alreadyassignedto("FT000001"))
            Assert.Equal(lang.names(40), ftdi.alreadyassignedto("FT000004"))
            Assert.False(ftdi.alreadyassigned("FT000009"))
            ' Clearing one serial number frees only its own role, and the COM role stays on
            ' FT000004.
            ftdi.clearassignment("FT000001")
            Assert.Equal("-", instrument.ftdiprintserialno)
            Assert.Equal("FT000004", instrument.ftdicomserialno)
            ' One adaptor serves one role only: COM comes first.
            instrument.ftdiprintserialno = "FT000004"
            plug("FT000004 Chipi-X")
            Assert.NotEqual(0L, ftdi_com_handle)
            Assert.Equal(0L, ftdi_print_handle)
        Finally
            unplugall()
        End Try
    End Sub

    <Fact>
    Public Sub remote_commands_are_answered_on_the_host_adaptor()
        loadall()
        Try
            instrument.ftdicomserialno = "FT000003"
            plug("FT000003 USB-RS232 Cable")
            ' The command goes into the adaptor's .in file, which the program reads as received
            ' data.
            File.WriteAllText(Path.Combine(stubs, "ftdi-FT000003.in"), ChrW(18) & "1")
            Assert.True(ftdi.commsDataAvailable(ftdi_com_handle))
            remote("USB Serial")
            ' The answer is the details line ended by CRLF, and answering consumed the input.
            Assert.Equal(detailsline() & vbCrLf, stubfile("ftdi-FT000003.out"))
            Assert.False(ftdi.commsDataAvailable(ftdi_com_handle))
        Finally
            unplugall()
        End Try
    End Sub

    ' ESC ^S on the host adaptor, with the host answering "1" to each record (32 lines after the
    ' count line) as it arrives: every saved result is delivered.
    <Fact>
    Public Sub saved_results_download_on_the_host_adaptor_record_by_record()
        loadall()
        Try
            instrument.ftdicomserialno = "FT000003"
            plug("FT000003 USB-RS232 Cable")
            setSerialPorts()
            For Each reading As Single In {1.5F, 2.5F, 3.5F}
                result.reading = reading
                result.savetodatabase()
            Next
            File.WriteAllText(Path.Combine(stubs, "ftdi-FT000003.in"), ChrW(27) & ChrW(19))
            ' The host runs on a background thread while remote blocks the test's thread. It stops
            ' after three answers or 10 s, and as a background thread it cannot keep the test run
            ' alive.
            Dim host As New Threading.Thread(Sub()
                                                 Dim answered As Integer = 0
                                                 Dim sw As Stopwatch = Stopwatch.StartNew()
                                                 Do While answered < 3 AndAlso sw.ElapsedMilliseconds < 10000
                                                     ' Worked: the count line and one whole record of 32
                                                     ' CRLF-ended lines split into 1 + 32 + 1 = 34
                                                     ' pieces, and (34 - 2) \ 32 = 1, so the first answer
                                                     ' is sent. Before that record is complete the
                                                     ' quotient stays 0.
                                                     If (stubfile("ftdi-FT000003.out").Split({vbCrLf}, StringSplitOptions.None).Length - 2) \ 32 > answered Then
                                                         File.AppendAllText(Path.Combine(stubs, "ftdi-FT000003.in"), "1")
                                                         answered += 1
                                                     End If
                                                     Threading.Thread.Sleep(20)
                                                 Loop
                                             End Sub) With {.IsBackground = True}
            host.Start()
            remote("USB Serial")
            Dim lines() As String = stubfile("ftdi-FT000003.out").Split({vbCrLf}, StringSplitOptions.None)
            Assert.Equal("3", lines(0))
            ' The count line, 32 lines for each of the three records, and the empty piece after
            ' the final CRLF.
            Assert.Equal(1 + 3 * 32 + 1, lines.Length)
            Assert.Equal({1.5F.ToString("E6"), 2.5F.ToString("E6"), 3.5F.ToString("E6")}, {lines(1), lines(33), lines(65)})
        Finally
            unplugall()
        End Try
    End Sub

    <Fact>
    Public Sub remote_commands_are_answered_on_the_usb_port_com4()
        loadall()
        setSerialPorts()
        ' COM4-host is the far end of the program's COM4: what the host writes the program reads,
        ' and the reverse.
        Using host As New IO.Ports.SerialPort("COM4-host", 115200)
            host.ReadTimeout = 3000
            host.NewLine = vbCrLf
            host.Open()
            host.Write(ChrW(18) & "2")
            ' remote is called only once the program reports the command as waiting.
            Assert.True(waitfor(Function() usbcomms.USBCommsDataAvailable(), 2000))
            remote("USB")
            Assert.Equal(" " & software.appcode & " " & instrument.model & " No." & instrument.serialno, host.ReadLine())
        End Using
    End Sub

    <Fact>
    Public Sub remote_commands_are_answered_over_tcp_and_eot_closes_the_client()
        loadall()
        ' The program listens on its network address; here the listener is on 127.0.0.1 and the
        ' program's own timer accepts the client.
        tcpserver = New TcpListener(IPAddress.Loopback, 0)
        tcpserver.Start()
        Try
            ' The accept timer checks every 100 ms. The 10 s timeout is longer than any wait in
            ' this test, so it does not drop the client.
            tcpservertimercheckconnection.Interval = 100
            tcpservertimercheckconnection.Enabled = True
            tcpservertimertimeout.Interval = 10000
            Using client As New TcpClient()
                client.Connect(IPAddress.Loopback, CType(tcpserver.LocalEndpoint, IPEndPoint).Port)
                ' mytcpstream is set once the timer has accepted the client.
                Assert.True(waitfor(Function() mytcpstream IsNot Nothing, 3000))
                Dim stream As NetworkStream = client.GetStream()
                stream.ReadTimeout = 3000
                Dim reader As New StreamReader(stream, Text.Encoding.ASCII)
                stream.Write({18, 49}, 0, 2)
                Assert.True(waitfor(Function() md("TCPDataAvailable"), 2000))
                remote("TCP")
                Assert.Equal(detailsline(), reader.ReadLine())
                stream.Write({4}, 0, 1)
                Assert.True(waitfor(Function() md("TCPDataAvailable"), 2000))
                remote("TCP")
                ' After EOT the program answers, releases its client and closes the connection, so
                ' the next read ends the stream with Nothing.
                Assert.Equal("Closing.", reader.ReadLine())
                Assert.Null(mytcpclient)
                Assert.Null(reader.ReadLine())
            End Using
            ' A client that goes while a command waits for its number is let go, and the display's
            ' timer goes on.
            Using client As New TcpClient()
                client.Connect(IPAddress.Loopback, CType(tcpserver.LocalEndpoint, IPEndPoint).Port)
                Assert.True(waitfor(Function() mytcpstream IsNot Nothing, 3000))
                ' The client is disposed right after these bytes, with nothing more to follow.
                client.GetStream().Write({80, 67}, 0, 2)
                Assert.True(waitfor(Function() md("TCPDataAvailable"), 2000))
            End Using
            If Not ComPort1.IsOpen Then ComPort1.Open()
            pol.status = classPol.statuses.paused
            ' One run of the half-second tick handles the pending TCP data and lets the departed
            ' client go.
            md("TimeHalfSecond_Tick", Nothing, EventArgs.Empty)
            ' Stopping the display's timer keeps it from running on by itself during later tests.
            Global.PRILATEC.My.MyProject.Forms.frmMeasurementDisplay.TimerHalfSecond.Enabled = False
            Assert.Null(mytcpclient)
            Assert.False(pol.pause)
        Finally
            tcpservertimercheckconnection.Enabled = False
            tcpservertimertimeout.Enabled = False
            tcpserver.Stop()
            ' The listener is shared, so it is cleared for the tests that run after this one.
            tcpserver = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub rfid_tag_logs_its_user_in_and_out_on_the_measurement_display()
        loadall()
        If Not ComPort1.IsOpen Then ComPort1.Open()
        ' User 4 gets the tag, and no one is logged in at the start.
        users.member(4).tagid = "0A1B2C3D4E"
        users.keeploggedin = 30
        users.loggedin = 0
        ' Purging first drops any tag an earlier test left pending.
        rfidpurge()
        presenttag("0A1B2C3D4E")
        ' One tick reads the pending tag and logs its user in.
        md("TimeHalfSecond_Tick", Nothing, EventArgs.Empty)
        Assert.Equal(4, users.loggedin)
        ' Nothing pending: no change.
        md("TimeHalfSecond_Tick", Nothing, EventArgs.Empty)
        Assert.Equal(4, users.loggedin)
        presenttag("0A1B2C3D4E")
        ' Presenting the same tag while its user is logged in logs that user out.
        md("TimeHalfSecond_Tick", Nothing, EventArgs.Empty)
        ' Each tick starts the display's timer again, which would take the tags of later tests.
        Global.PRILATEC.My.MyProject.Forms.frmMeasurementDisplay.TimerHalfSecond.Enabled = False
        Assert.Equal(0, users.loggedin)
        ' A tag that is pending is thrown away when the display returns.
        presenttag("0A1B2C3D4E")
        rfidpurge()
        Assert.Equal(0, RFID_Status())
    End Sub

    <Fact>
    Public Sub rfid_tag_enters_the_pin_of_its_user_every_time_the_pin_entry_opens()
        loadall()
        users.member(3).tagid = "55AA55AA55"
        ' Two rounds show that the tag works on every opening of the entry, not only the first.
        For Each attempt As Integer In {1, 2}
            Dim pin As String = ""
            Dim answer As passwordentryresult
            ' The tag is held to the reader after the entry has polled once; 3 s later it quits.
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Dim presented As Boolean = False
            whileopen(Of EntryPassword)(Sub(f)
                                            If Not presented AndAlso sw.ElapsedMilliseconds > 700 Then
                                                presenttag("55AA55AA55")
                                                presented = True
                                            ElseIf sw.ElapsedMilliseconds > 3700 Then
                                                f.DialogResult = DialogResult.Cancel
                                            End If
                                        End Sub,
                                        Sub() answer = passwordEntry(pin, "Record result", "Enter PIN:", 3, Drawing.Color.Empty))
            ' enter means the tag ended the entry, since the timer's cancel comes only after 3.7
            ' s. The PIN filled in is user 3's.
            Assert.Equal(passwordentryresult.enter, answer)
            Assert.Equal(users.member(3).pin, pin)
        Next
    End Sub

    <Fact>
    Public Sub rfid_pairing_takes_a_new_tag_and_refuses_one_held_by_another_user()
        loadall()
        users.member(3).tagid = ""
        users.member(4).tagid = ""
        Dim pair = Function(index As Integer, tag As String)
                       ' The default form instance is shown both times, so userindex is set before
                       ' each ShowDialog.
                       Dim f As MenuSetupUsersUserPairRFID = Global.PRILATEC.My.MyProject.Forms.MenuSetupUsersUserPairRFID
                       f.userindex = index
                       Dim sw As Stopwatch = Stopwatch.StartNew()
                       Dim presented As Boolean = False
                       ' The tag is held to the reader once the screen is up; after 3 s it quits.
                       whileopen(Of MenuSetupUsersUserPairRFID)(Sub(x)
                                                                    ' The tag is written on the first tick that finds
                                                                    ' the screen visible.
                                                                    If Not presented Then
                                                                        presenttag(tag)
                                                                        presented = True
                                                                    ElseIf sw.ElapsedMilliseconds > 3000 Then
                                                                        x.DialogResult = DialogResult.Cancel
                                                                    End If
                                                                End Sub, Sub() f.ShowDialog())
                       Return f.result
                   End Function
        Assert.Equal(MenuSetupUsersUserPairRFID.results.pairsuccessful, pair(4, "0123456789"))
        Assert.Equal("0123456789", users.member(4).tagid)
        ' The same tag for user 3 is refused because user 4 already holds it, and user 3 is left
        ' with no tag.
        Assert.Equal(MenuSetupUsersUserPairRFID.results.notunique, pair(3, "0123456789"))
        Assert.Equal("", users.member(3).tagid)
    End Sub

    <Fact>
    Public Sub rfm_readings_come_from_the_set_address_or_the_rfm_adaptor()
        loadall()
        ' The purity scale's constants choose how readings arrive. consts(1) is set back to 0 in
        ' Finally.
        Dim purity As classscales.classscale = scales.items(scales.findindex("purity", True))
        Dim rfm As New classRFMCSVDataCollection
        Try
            ' With consts(1) at 2 readings come as datagrams. The value 1, used further down,
            ' takes lines from the RFM adaptor.
            purity.consts(1) = 2
            purity.consts(3) = &H20
            purity.consts(4) = 2
            config.read.rfmipaddress = IPAddress.Loopback
            rfm.start()
            Using sender As New UdpClient()
                Dim send = Sub(line As String)
                               Dim b() As Byte = System.Text.Encoding.ASCII.GetBytes(line)
                               ' Datagrams go to UDP port 11000 on the loopback address, where the
                               ' collector started above receives them.
                               sender.Send(b, b.Length, New IPEndPoint(IPAddress.Loopback, 11000))
                           End Sub
                ' Spaces around the fields, and between the minus sign and the digits, are
                ' tolerated: this line gives -12.5 in eqconsts(3).
                send("S1; 20.0 ;-   12.5")
                Assert.True(waitfor(Function() rfm.updated, 3000))
                ' Compared to three decimal places.
                Assert.Equal(-12.5, result.eqconsts(3), 3)
                ' Datagrams from any other address than the one set are dropped.
                rfm.updated = False
                config.read.rfmipaddress = IPAddress.Parse("127.0.0.2")
                send("S2;20.0;7.25")
                Assert.False(waitfor(Function() rfm.updated, 1000))
            End Using
            ' Interface 1: lines from the RFM adaptor, delimiter tab.
            instrument.ftdirfmserialno = "FT000001"
            plug("FT000001 US232R")
            purity.consts(1) = 1
            purity.consts(3) = &H10
            ' One tab-separated line ended by CRLF, whose third field gives 33.75.
            File.WriteAllText(Path.Combine(stubs, "ftdi-FT000001.in"), "S3" & vbTab & "20.0" & vbTab & "33.75" & vbCrLf)
            Assert.True(waitfor(Function() rfm.updated, 3000))
            Assert.Equal(33.75, result.eqconsts(3), 3)
        Finally
            ' finish asks the collector to stop, and the wait lets it end before the constants and
            ' adaptors are reset.
            rfm.finish = True
            waitfor(Function() Not rfm.running, 2000)
            purity.consts(1) = 0
            unplugall()
        End Try
    End Sub

    <Fact>
    Public Sub clock_set_goes_to_the_device_clock_and_a_bad_date_is_refused()
        loadall()
        Dim clock As String = Path.Combine(stubs, "clock")
        ' The clock file appears only once a time is accepted, so it is removed first.
        If File.Exists(clock) Then File.Delete(clock)
        config.datetime.format = enumdatetimeformats.ddmm_yyyy
        Dim f As MenuSetupSystemTimeSet = Global.PRILATEC.My.MyProject.Forms.MenuSetupSystemTimeSet
        Dim setclock = Sub(digits As String)
                           ' The boxes in order are hour, minute, day, month and year, two digits
                           ' each, which matches the day-month format set above.
                           Dim boxes() As TextBox = {f.txtHour0, f.txtHour1, f.txtMin0, f.txtMin1, f.txtDay0, f.txtDay1, f.txtMon0, f.txtMon1, f.txtYear0, f.txtYear1}
                           For i As Integer = 0 To 9
                               boxes(i).Text = digits(i)
                           Next
                           ' The soft key's click handler is called directly, as a press would
                           ' call it.
                           f.GetType().GetMethod("picboxSoftD_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {Nothing, EventArgs.Empty})
                       End Sub
        Dim done As Boolean
        whileopen(Of MenuSetupSystemTimeSet)(Sub(x)
                                                 ' The steps run once, on the first tick with the
                                                 ' screen up.
                                                 If done Then Return
                                                 done = True
                                                 quitpopups(Sub()
                                                                ' Day 31 does not exist in month 02, so this time is
                                                                ' refused, its message is cancelled, and no clock
                                                                ' file is written.
                                                                setclock("0915310227")
                                                                Assert.False(File.Exists(clock))
                                                                setclock("0915200627")
                                                            End Sub)
                                             End Sub, Sub() f.ShowDialog())
        ' The accepted digits reach the device clock with a four-digit year, zero seconds and the
        ' word local.
        Assert.Equal("2027-06-20 09:15:00 local" & vbLf, File.ReadAllText(clock))
    End Sub

    ' Help, Software: the versions the hardware layer, the OS build, the keypad and the TEC board report.
    <Fact>
    Public Sub software_information_holds_the_versions_the_devices_report()
        loadall()
        ' Collecting TEC data first makes the board's reported versions available to the checks
        ' below.
        tec.collecttempdata(0)
        Assert.Equal("1.4 Rev. 2, 6.0 Rev. 3", instrument.software(False, True, True))
        Assert.Equal("2.1.0", instrument.softwareinfo.keypad.outputcodever)
        Assert.Equal("1 Rev. 2", instrument.softwareinfo.tecboard.outputcodever & " Rev. " & instrument.softwareinfo.tecboard.outputrev)
    End Sub
End Class
