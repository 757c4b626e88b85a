' Shows a four-row menu for the FEC1 adapter's TCP/IP settings (DHCP on or off, IP address, subnet
' mask and default gateway), read from and written to the registry key Comm\FEC1\Parms\Tcpip. Keys
' and the four soft buttons set an action on the shared menus object, and menuactions carries it
' out. Turning DHCP on or off is written and applied at once. Static address edits stay in the
' form's fields until the menu is quit; then only values that differ from their backups are
' written and the adapter is rebound. While DHCP is on, a one-second timer reloads the settings so
' the shown address follows the adapter.
Imports System.Net
Imports Microsoft.Win32
Imports System.Threading

Public Class MenuSetupRecordingPortsNetwork
    ''' <summary>
    ''' Passed to menus.presetmenu at load to pick the menu definition and title for this form.
    ''' </summary>
    Dim presetmenuindex As Integer = 62
    ''' <summary>
    ''' Per-form key statistics, keyed by the form's ToString text; key presses are recorded as they
    ''' arrive and saved when the form closes.
    ''' </summary>
    Dim stats As New stats.classStatsForm(Me.ToString())

    ''' <summary>
    ''' Reused on every header timer tick: drawHeader paints into it and it is handed to
    ''' picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)

    ''' <summary>
    ''' Runs only while DHCP is on. It is stopped during menuactions so a reload cannot replace
    ''' values while a dialog is open.
    ''' </summary>
    Private WithEvents timerUpdateIPSettings As New System.Windows.Forms.Timer

    ' TCP Comms Variables - MUST BE VARIABLES OF THE FORM
    Dim dhcpenabled As Boolean
    ''' <summary>
    ''' The values currently shown and edited. Menu rows 1 to 3 display these, and
    ''' UpdateIPSettingsInRegistry writes them.
    ''' </summary>
    Dim ipadd As New IPAddress(0)
    Dim subnet As New IPAddress(0)
    Dim gateway As New IPAddress(0)
    ''' <summary>
    ''' The last values loaded at form load or written to the registry. UpdateIPSettingsInRegistry
    ''' compares against these, so only changed settings are written and reported as changed. They
    ''' stay Nothing until the Load handler copies them.
    ''' </summary>
    Dim backupdhcpenabled As Boolean
    Dim backupipaddress As IPAddress
    Dim backupsubnet As IPAddress
    Dim backupgateway As IPAddress

    Public buttonheld As Boolean

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Layout
        Dim graphics As Graphics = Me.CreateGraphics
        layoutstdobjects(Me.picboxSoftA, Me.picboxSoftB, Me.picboxSoftC, Me.picboxSoftD, Me.labTitle, Me.picboxHeaderInfo, graphics)
        graphics.Dispose()

        ' Back colour
        Me.BackColor = backgroundcolour

        ' Interval in milliseconds between DHCP reloads.
        timerUpdateIPSettings.Interval = 1000

        LoadIPSettingsFromRegistry()
        ' Backups must match the loaded values before any edit, otherwise the first quit would
        ' rewrite unchanged settings and rebind the adapter.
        backupdhcpenabled = dhcpenabled
        backupipaddress = ipadd
        backupsubnet = subnet
        backupgateway = gateway

        ' Set Menu Language
        menus.presetmenu(presetmenuindex, Me.labTitle, True)

        ' Initialise Menu
        menus.item(0).flags = 1
        labTitle.Text = menus.title
        menus.curpos = 0

        menuupdate()
        ' Draws the header immediately instead of waiting for the first timer interval.
        timerUpdateHeader_Tick(sender, e)
        Me.timerUpdateHeader.Enabled = True
        ' With DHCP off the timer stays off, because a reload would overwrite static edits that
        ' are not yet saved.
        If dhcpenabled = True Then
            timerUpdateIPSettings.Enabled = True
        End If
    End Sub

    Public Sub menuupdate()
        ' -dhcpenabled And 1 turns the VB Boolean into 0 or 1 (True is -1, so -True is 1). DHCP on
        ' shows lang.values(3); DHCP off shows lang.values(2).
        menus.item(0).value = lang.values(2 + (-dhcpenabled And 1))
        menus.item(1).value = ipadd.ToString
        menus.item(2).value = subnet.ToString
        menus.item(3).value = gateway.ToString

        If dhcpenabled = True Then
            ' Flags 5 sets bit 4 as well as bit 1. menuactions ignores a selection on a row with
            ' bit 4 set, so the address rows are read-only while DHCP supplies them.
            menus.item(1).flags = 5
            menus.item(2).flags = 5
            menus.item(3).flags = 5
        Else
            menus.item(1).flags = 1
            menus.item(2).flags = 1
            menus.item(3).flags = 1
        End If
    End Sub

    ''' <summary>
    ''' Carries out the action left in menus.action by the key and button handlers, then redraws,
    ''' unless the action was quit.
    ''' </summary>
    Public Sub menuactions()
        Dim tempmenu As New classmenu
        Dim tmpstring As String = ""
        Dim tempbyte As Byte

        ' Both timers are paused so neither a header redraw nor a DHCP reload runs while a
        ' selection dialog is open.
        timerUpdateHeader.Enabled = False
        timerUpdateIPSettings.Enabled = False
        ' Snapshot of the menu state. It is restored after the action (except on quit) so that
        ' whatever the handlers change in menus is undone before the redraw.
        menus.backupto(tempmenu)

        ' From selected
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And classmenu.menuaction.selected) = classmenu.menuaction.selected Then
                Select Case menus.curpos

                    Case 0      ' DHCP
                        ' tempbyte is 1 when DHCP is on and 0 when off. autolist edits it, and any
                        ' nonzero result converts back to True.
                        tempbyte = -dhcpenabled And 1
                        alist.autolist(tempbyte, menus.item(menus.curpos).name, 2, 2)
                        dhcpenabled = tempbyte

                        ' Acts only on a real toggle. The registry is updated at once, and when
                        ' DHCP was turned on the adapter is rebound and given a second before the
                        ' settings are re-read.
                        If backupdhcpenabled <> dhcpenabled Then
                            UpdateIPSettingsInRegistry()

                            If dhcpenabled Then
                                RestartNetworkInterfaces()
                                Thread.Sleep(1000)
                            End If

                            Dim statetext() As String = {"off", "on"}

                            ' statetext is indexed with the same 0/1 conversion as tempbyte, so 1
                            ' logs "on".
                            syslog.add(classsyslog.types.info, "Network settings changed, DHCP turned " & statetext(-dhcpenabled And 1) & ".")

                            ' Reload the IP Settings
                            LoadIPSettingsFromRegistry()
                        End If

                    ' Each address row opens the shared ipaddressin dialog preloaded with the
                    ' current value. The field changes only when the dialog ends with enter; the
                    ' new value is kept in memory until quit.
                    Case 1      ' IP Address
                        ipaddressin.title = menus.item(menus.curpos).name
                        ipaddressin.caption = lang.names(101)
                        ipaddressin.address = ipadd
                        ipaddressin.showdialog()

                        If ipaddressin.action = classipaddressin.ipaddressinaction.enter Then
                            ipadd = ipaddressin.address
                        End If

                    Case 2      ' Subnet
                        ipaddressin.title = menus.item(menus.curpos).name
                        ipaddressin.caption = lang.names(101)
                        ipaddressin.address = subnet
                        ipaddressin.showdialog()

                        If ipaddressin.action = classipaddressin.ipaddressinaction.enter Then
                            subnet = ipaddressin.address
                        End If

                    Case 3      ' Gateway
                        ipaddressin.title = menus.item(menus.curpos).name
                        ipaddressin.caption = lang.names(101)
                        ipaddressin.address = gateway
                        ipaddressin.showdialog()

                        If ipaddressin.action = classipaddressin.ipaddressinaction.enter Then
                            gateway = ipaddressin.address
                        End If

                End Select
                ' Clearing the action here makes the final block restore and redraw instead of
                ' treating the call as a quit.
                menus.action = classmenu.menuaction.none
            ElseIf (menus.action And classmenu.menuaction.left + classmenu.menuaction.right) <> 0 Then
                ' Left right actions
                menus.action = classmenu.menuaction.none
            End If
        End If

        ' When quitting, UpdateIPSettingsInRegistry writes only the fields that differ from their
        ' backups. The adapter is rebound and logged only if something was written. Setting
        ' DialogResult closes the form when it is shown modally.
        If (menus.action And classmenu.menuaction.dma) = classmenu.menuaction.dma Then
        ElseIf (menus.action And classmenu.menuaction.quit) = classmenu.menuaction.quit Then

            ' Everytime the comms screens are quit the system gets set and deployed. This prevents the ACDs having the wrong ip address after a change.

            If UpdateIPSettingsInRegistry() Then
                RestartNetworkInterfaces()
                syslog.add(classsyslog.types.info, "Network settings changed.")
            End If

            Me.DialogResult = Windows.Forms.DialogResult.Cancel

        End If
        ' After a quit, the action is still quit, so the timers stay off and no redraw happens on
        ' the closing form.
        If menus.action <> classmenu.menuaction.quit Then
            menus.restorefrom(tempmenu)
            menuupdate()
            Dim graphics As Graphics = Me.CreateGraphics()
            menus.drawmenu(graphics)
            graphics.Dispose()
            Me.timerUpdateHeader.Enabled = True
            If dhcpenabled = True Then
                timerUpdateIPSettings.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Forwards the character to menus. If that produced an action, menuactions carries it out.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)
        menus.Menu_KeyPress(sender, e)
        If menus.action <> classmenu.menuaction.none Then
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' A key press only shows the matching soft button as pressed; the action itself runs on key
    ''' up.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Dim args As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                picboxSoftA_MouseDown(sender, args)
            Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up
                picboxSoftB_MouseDown(sender, args)
            Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down
                picboxSoftC_MouseDown(sender, args)
            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                picboxSoftD_MouseDown(sender, args)
        End Select

    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        Dim args As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        ' When buttonheld is set, the next key up is swallowed and the flag is cleared, so that
        ' release neither acts nor is recorded.
        If Not buttonheld Then
            stats.recordkey(e.KeyCode, PRILATEC.stats.statskeyheld.notheld)
            Select Case e.KeyCode
                Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                    picboxSoftA_MouseUp(sender, args)
                Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up
                    picboxSoftB_MouseUp(sender, args)
                Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down
                    picboxSoftC_MouseUp(sender, args)
                Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                    picboxSoftD_MouseUp(sender, args)
                Case Windows.Forms.Keys.Left
                    ' Left and right act only on rows whose flags have bit 2 set. menuactions then
                    ' just clears the action.
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Windows.Forms.Keys.Right
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If

    End Sub

    ''' <summary>
    ''' Soft button A quits the menu and triggers the save and rebind path in menuactions.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' Soft buttons B and C move the cursor and redraw at once, without going through menuactions.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.Menu_Up()
        Dim graphics As Graphics = Me.CreateGraphics()
        menus.drawmenu(graphics)
        graphics.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.Menu_Down()
        Dim graphics As Graphics = Me.CreateGraphics()
        menus.drawmenu(graphics)
        graphics.Dispose()
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' Release restores the button colour and then runs the click. The key up handler calls these
    ''' MouseUp handlers directly with a dummy left-button argument.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' A full repaint clears the form and redraws the frame and the menu, so the menu survives
    ''' invalidation.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub MenuSetupSystemCommsNetwork_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        stats.save()
    End Sub

    Public Function UpdateIPSettingsInRegistry() As Boolean
        Dim changed As Boolean = False
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("Comm\FEC1\Parms\Tcpip", True)

        If backupdhcpenabled <> dhcpenabled Then
            ' Stored as 1 or 0 using the same Boolean conversion as menuupdate.
            key.SetValue("EnableDHCP", -dhcpenabled And 1)
            backupdhcpenabled = dhcpenabled
            changed = True
        End If

        If Not dhcpenabled Then
            If backupipaddress.ToString <> ipadd.ToString Then
                key.SetValue("IPAddress", ipadd.ToString)
                backupipaddress = ipadd
                changed = True
            End If
            If backupsubnet.ToString <> subnet.ToString Then
                key.SetValue("SubnetMask", subnet.ToString)
                backupsubnet = subnet
                changed = True
            End If
            If backupgateway.ToString <> gateway.ToString Then
                key.SetValue("DefaultGateway", gateway.ToString)
                backupgateway = gateway
                changed = True
            End If
        End If

        key.Close()
        Return changed
    End Function

    ''' <summary>
    ''' The TCP server is stopped around the rebind and restarted afterwards, but only when
    ''' config.service.networkcomms is nonzero. WaitForExit blocks the UI thread until
    ''' NDISConfig.exe finishes rebinding FEC1.
    ''' </summary>
    Public Sub RestartNetworkInterfaces()
        If config.service.networkcomms <> 0 Then
            TCPServerStop()
        End If

        Dim proc As New Process
        proc = Process.Start("NDISConfig.exe", "adapter rebind FEC1")
        proc.WaitForExit()

        If config.service.networkcomms <> 0 Then
            TCPServerStart()
        End If
    End Sub

    ''' <summary>
    ''' Fills dhcpenabled, ipadd, subnet and gateway from the adapter key. It does not touch the
    ''' backups; only the Load handler copies these values into them.
    ''' </summary>
    Public Sub LoadIPSettingsFromRegistry()
        Dim zeroaddress() As Byte = {0, 0, 0, 0}
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("Comm\FEC1\Parms\Tcpip", True)

        ' A missing EnableDHCP value defaults to "1", so an absent setting is treated as DHCP on.
        dhcpenabled = CBool(key.GetValue("EnableDHCP", "1"))

        If dhcpenabled Then
            ' With no Ethernet link, all three addresses show as 0.0.0.0.
            If EthernetConnected() Then
                Try
                    ipadd = colourandconnect.stringarrayiptoipaddress(CType(key.GetValue("DHCPIPAddress", "0.0.0.0"), String()))
                Catch ex As Exception
                    ipadd = New IPAddress(zeroaddress)
                End Try

                ' The DHCP subnet and gateway are used only when the registry's DHCP address
                ' matches the address GetIPv4Address reports. Otherwise the reported address is
                ' shown and the subnet and gateway are zeroed.
                If GetIPv4Address() = ipadd.ToString Then
                    Try
                        subnet = colourandconnect.stringarrayiptoipaddress(CType(key.GetValue("DHCPSubnetMask", "0.0.0.0"), String()))
                    Catch ex As Exception
                        subnet = New IPAddress(zeroaddress)
                    End Try
                    Try
                        gateway = colourandconnect.stringarrayiptoipaddress(CType(key.GetValue("DHCPDefaultGateway", "0.0.0.0"), String()))
                    Catch ex As Exception
                        gateway = New IPAddress(zeroaddress)
                    End Try
                Else
                    ipadd = IPAddress.Parse(GetIPv4Address())
                    subnet = New IPAddress(zeroaddress)
                    gateway = New IPAddress(zeroaddress)
                End If
            Else
                ipadd = New IPAddress(zeroaddress)
                subnet = New IPAddress(zeroaddress)
                gateway = New IPAddress(zeroaddress)
            End If
        Else
            ' A static value may be stored as a single string or a multi-string, and only the
            ' first entry of a multi-string is used. A missing value leaves the field unchanged
            ' (0.0.0.0 until one is read).
            Dim value As Object = key.GetValue("IPAddress")
            If TypeOf value Is String Then
                Dim ipstring As String = CStr(value)
                ipadd = colourandconnect.stringiptoipaddress(ipstring)
            ElseIf TypeOf value Is String() Then
                Dim iparray() As String = CType(value, String())
                ipadd = colourandconnect.stringiptoipaddress(iparray(0))
            End If

            value = key.GetValue("SubnetMask")
            If TypeOf value Is String Then
                Dim subnetstring As String = CStr(value)
                subnet = colourandconnect.stringiptoipaddress(subnetstring)
            ElseIf TypeOf value Is String() Then
                Dim subnetarray() As String = CType(value, String())
                subnet = colourandconnect.stringiptoipaddress(subnetarray(0))
            End If

            value = key.GetValue("DefaultGateway")
            If TypeOf value Is String Then
                Dim gatewaystring As String = CStr(value)
                gateway = colourandconnect.stringiptoipaddress(gatewaystring)
            ElseIf TypeOf value Is String() Then
                Dim gatewayarray() As String = CType(value, String())
                gateway = colourandconnect.stringiptoipaddress(gatewayarray(0))
            End If
        End If
        key.Close()
    End Sub

    ''' <summary>
    ''' Refreshes the DHCP-supplied values once per interval and redraws the menu so the address
    ''' rows follow the adapter.
    ''' </summary>
    Private Sub timerUpdateIPSettings_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateIPSettings.Tick
        LoadIPSettingsFromRegistry()
        menuupdate()
        Dim g As Graphics = CreateGraphics()
        menus.drawmenu(g)
        g.Dispose()
    End Sub

End Class
