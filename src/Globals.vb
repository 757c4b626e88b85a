' Shared module behind the whole front end on Windows CE. It holds the program-wide constants,
' singleton objects, fonts, brushes, serial ports and TCP state that the forms use, plus helper
' routines built on them. Screen helpers draw with the 480 by 272 geometry, and the header
' routines advance the shared headerinfowidth cursor as each segment is drawn from left to right.
' Printing goes through sendstringtoprinter, which turns literal backslash-r and backslash-n pairs
' into control characters and routes the text to a USB, FTDI serial or network printer. FTDI
' handles must be opened by ftdi_openserialports before setSerialPorts configures them, and
' ftdi_closeserialports sets them back to 0; a small TCP server is polled by form timers and
' serves one client at a time.
Imports System.Threading
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports System.IO.Ports.SerialPort
Imports System.Security.Cryptography

Module globals
    ''' <summary>
    ''' keybd_event and mouse_event are imported from CoreDll.dll, the Windows CE system library, so
    ''' these declarations only resolve on a CE device; the MOUSEEVENTF constants below supply the
    ''' dwFlags values for mouse_event.
    ''' </summary>
    Public Declare Function keybd_event Lib "CoreDll.dll" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer) As Boolean
    Public Declare Sub mouse_event Lib "CoreDll.dll" (ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal cButtons As Integer, ByVal dwExtraInfo As Integer)
    ''' <summary>
    ''' Root folder for the application's data. dbPath and userPath are built from it by string
    ''' concatenation, so each must keep its trailing backslash for file names appended later to
    ''' land inside the folder.
    ''' </summary>
    Public Const appPath As String = "\SDMemory\PRILATEC\"
    Public Const instrSerNoPrefix As String = "PA"
    Public Const instrSerNoPrefixOld As String = "PX"
    ''' <summary>
    ''' backuprestoresettings treats every subfolder of dbPath as a named backup and every top-level
    ''' file as part of the live settings, so anything else placed here shows up in, or is copied
    ''' by, that menu.
    ''' </summary>
    Public Const dbPath As String = appPath & "Databases\"
    Public Const userPath As String = appPath & "User\"
    Public selectedlanguageinlocal As String = "english"
    Public Const MOUSEEVENTF_LEFTDOWN As Integer = 2
    Public Const MOUSEEVENTF_LEFTUP As Integer = 4
    Public autopoweron As Boolean = False
    Public Const USERFID As Boolean = True

    Public listcurpos As Integer
    Public listvalues As New ArrayList
    Public listtitle As String

    ''' <summary>
    ''' Left offsets in pixels; drawHeaderTime fills a segment C_Left wide, 60 pixels, behind the
    ''' clock text.
    ''' </summary>
    Friend Const C_Left As Integer = 60 '84 / 30-April-2018 - 80 / 05-Jun-2018
    Friend Const V_Left As Integer = 400
    Friend Const S_Left As Integer = 85

    'New variables set up to improve commonisation of code
    Public menus As New classmenu
    ''' <summary>
    ''' Indices into a menu setup table: titles at 0, item count at 1, items from 2 and flags from
    ''' 12, which leaves indices 2 to 11 for items.
    ''' </summary>
    Public Const MENUSETUP_TITLES As Byte = 0
    Public Const MENUSETUP_NOOFITEMS As Byte = 1
    Public Const MENUSETUP_ITEMS As Byte = 2
    Public Const MENUSETUP_FLAGS As Byte = 12

    'MENU flags
    Public Const MENU_FLAGS_NONE = &H0
    ''' <summary>
    ''' Menu flags are single bits meant to be combined with Or; togglesetting also reads the
    ''' MENU_FLAGS_DISABLED bit (4) of its action argument as the signal to step downwards instead
    ''' of upwards.
    ''' </summary>
    Public Const MENU_FLAGS_VALUE = &H1
    Public Const MENU_FLAGS_QUICKSEL = &H2
    Public Const MENU_FLAGS_DISABLED = &H4

    'soft keys
    Public Const SOFTA = &H1
    ''' <summary>
    ''' Soft key codes are single bits, A to D at 1, 2, 4 and 8, so several keys can share one
    ''' value. In backuprestoresettings a msgpopup result of 4, the SOFTC value, goes with the third
    ''' caption, Yes.
    ''' </summary>
    Public Const SOFTB = &H2
    Public Const SOFTC = &H4
    Public Const SOFTD = &H8
    Public Const SOFTRFID As Integer = &H40
    ''' <summary>
    ''' SOFTTICK's value &amp;H80 is also used by variabledisplay as a marker bit inside dform, set
    ''' once a non-zero integer digit has been written.
    ''' </summary>
    Public Const SOFTTICK As Integer = &H80
    Public Const SOFTFTDIEMPTY As Integer = &H100
    Public Const SOFTFTDISINGLE As Integer = &H200

    'alist flags
    Public alist As New classalist
    Public Const LIST_ACTION_NONE = &H0
    Public Const LIST_ACTION_QUIT = &H1
    Public Const LIST_ACTION_SELECTED = &H2
    Public Const LIST_ACTION_HELD = &H3

    'maximum values
    Public Const MAXSCALES As Integer = 100
    Public Const MAXTCS As Integer = 100
    Public Const MAXLIMITS As Integer = 3
    Public Const MAXUSERS As Integer = 500

    'password entry results
    Public Const PASSWORDENTRY_QUIT As Byte = 0
    Public Const PASSWORDENTRY_ENTER As Byte = 1
    Public Const PASSWORDENTRY_CHANGE As Byte = 2

    'method
    Public Const METHOD_NORMAL As Byte = 0
    Public Const METHOD_SPAN As Byte = 1
    Public Const METHOD_USERS As Byte = 2

    'serial word length
    Public Const WORDLEN_7EP As Byte = 0
    Public Const WORDLEN_8NP As Byte = 1

    'keyboard codes
    Public Const TAB As Integer = 9

    'on / off
    Public Const OFF As Byte = 0
    Public Const ON_ As Byte = 1
    Public Const DBLQUOTE As String = Chr(34)

    'users
    Public Const USER_NOTLOGGEDIN As Byte = 0
    Public Const USER_ENGINEER As Byte = 1
    Public Const USER_ADMIN As Byte = 2
    Public Const USER_CALIB As Byte = 3
    Public Const USER_OPERATOR As Byte = 4


    ''' <summary>
    ''' Program-wide singleton instances shared by every form and by the helpers in this module;
    ''' state set on one screen, such as methods.selected or users.loggedin, is what every other
    ''' routine sees.
    ''' </summary>
    Public software As New classsoftware
    Public instrument As New classinstrument
    Public numin As New classnumin
    Public alphain As New classalphain
    Public lang As New structlang
    Public msgpopup As New classmsgpopup
    Public config As New classconfig
    Public methods As New classmethods
    Public scales As New classscales
    Public tcs As New classtcs
    Public users As New classusers
    Public syslog As New classsyslog
    Public lastloggederror As New classsyslog
    Public ipaddressin As New classipaddressin
    Public maintenance As New classMaintenance

    ''' <summary>
    ''' Method record being edited; selectsettemp reads and writes its settemp field directly.
    ''' </summary>
    Public methodtoedit As New classmethods.classmethod

    'Common string definitions
    Public DISPSTATUSCURRENT As Byte = 0
    Public DISPSTATUSPREVIOUS As Byte = 1
    Public dispstatus As Byte
    Public printheader As Long = 0
    Public lastbatch As Integer


    Public Const MSGPOPUP_ICON_NONE As Byte = 0
    Public Const MSGPOPUP_ICON_BSLOGO As Byte = 1
    Public Const MSGPOPUP_ICON_INFO As Byte = 2
    Public Const MSGPOPUP_ICON_WARNING As Byte = 3
    Public Const MSGPOPUP_ICON_QUESTION As Byte = 4


    Public Const POWER_LED_OFF As Byte = 0
    Public Const POWER_LED_GREEN As Byte = 1
    Public Const POWER_LED_RED As Byte = 2
    Public Const POWER_LED_YELLOW As Byte = 3

    Public Const PRINTERMODE_NONE As Byte = 0
    Public Const PRINTERMODE_PRINT As Byte = 1
    Public Const PRINTERMODE_SAVE As Byte = 2
    Public Const PRINTERMODE_SAVEPRT As Byte = 3
    Public Const PRINTERMODE_STATS As Byte = 4
    Public Const PRINTSERIAL1NONE As Byte = 0
    Public Const PRINTSERIAL124 As Byte = 1
    Public Const PRINTSERIAL1CSV As Byte = 2
    Public Const PRINTPARALLELNONE As Byte = 0
    Public Const PRINTPARALLEL24 As Byte = 1

    Public Const SECMODE_NONE As Byte = 0
    Public Const SECMODE_SEC As Byte = 1
    Public Const SECMODE_EQUAL As Byte = 2

    Public Const RECURRENCE_SINGLE As Byte = 0
    Public Const RECURRENCE_CONT As Byte = 1
    Public Const RECURRENCE_AUTO As Byte = 2

    Public Const STABNONE As Byte = 0
    Public Const STABDELAY As Byte = 1
    Public Const STABREPEAT As Byte = 2
    Public Const STABSMART As Byte = 3
    Public Const STABPARAREAD As Byte = 0
    Public Const STABPARATEMP As Byte = 1
    Public Const STABPARAQUAL As Byte = 2
    Public Const STABPARARI As Byte = 3

    Public Const BATCH_OFF As Byte = 0
    Public Const BATCH_NUMBER As Byte = 1
    Public Const BATCH_TEXT As Byte = 2
    Public Const BATCH_DATEINC As Byte = 3

    Public Const LOGUSER_OFF As Byte = 0
    Public Const LOGUSER_NUMBER As Byte = 1
    Public Const LOGUSER_TEXT As Byte = 2
    Public Const LOGUSER_LOGIN As Byte = 3

    ''' <summary>
    ''' LPT status values are bit masks (busy 1, select 2, ack 4), so several can be tested on one
    ''' status byte with And.
    ''' </summary>
    Public LPTSTATUS_NONE As Byte = &H0
    Public LPTSTATUS_BUSY As Byte = &H1
    Public LPTSTATUS_SEL As Byte = &H2
    Public LPTSTATUS_ACK As Byte = &H4

    Public Const NO As Byte = 0
    Public Const YES As Byte = 1

    ''' <summary>
    ''' drawprogress compares stdfont.Name with stdwestfontface to choose its text font, so these
    ''' face names are used for comparisons and not only for display.
    ''' </summary>
    Public stdwestfontface As String = "Tahoma" 'DO NOT CHANGE
    Public stdwestnarrowfontface As String = "Arial Narrow" 'DO NOT CHANGE
    Public stdchinfontface As String = "MS Hei" 'DO NOT CHANGE THIS OR YOU WILL BREAK THE FONT CHECKING
    Public stdchinnarrowfontface As String = "MS Hei" 'DO NOT CHANGE THIS OR YOU WILL BREAK THE FONT CHECKING
    Public stdkorefontface As String = "Malgun Gothic" 'DO NOT CHANGE THIS OR YOU WILL BREAK THE FONT CHECKING
    Public stdkorenarrowfontface As String = "Malgun Gothic" 'DO NOT CHANGE THIS OR YOU WILL BREAK THE FONT CHECKING
    ''' <summary>
    ''' The Font objects below are built once from the Western face names when the module starts, so
    ''' later changes to these strings do not alter them.
    ''' </summary>
    Public stdfontface As String = stdwestfontface
    Public stdnarrowfontface As String = stdwestnarrowfontface
    Public stdsmallfontnotbold As New Drawing.Font(stdwestfontface, 9, FontStyle.Regular)
    Public stdsmallfont As New Drawing.Font(stdwestfontface, 9, FontStyle.Bold)
    Public stdsmallnarrowfont As New Drawing.Font(stdwestnarrowfontface, 12, FontStyle.Bold)
    Public stdnarrowfont As New Drawing.Font(stdwestnarrowfontface, 15, FontStyle.Bold)
    Public stdfont As New Drawing.Font(stdwestfontface, 15, FontStyle.Regular)
    Public stdfontbold As New Font(stdwestfontface, 15, FontStyle.Bold)

    ''' <summary>
    ''' The inverse brush and pen below copy backgroundcolour when the module starts; Color is a
    ''' value, so a later change to backgroundcolour does not reach them.
    ''' </summary>
    Public backgroundcolour As Color = colourandconnect.COLOUR_PALETTE_GOOSEGREY

    Public stdbrush As New SolidBrush(Color.White)
    Public disabledcolor As Color = Color.FromArgb(176, 176, 248)
    Public stddisabledbrush As New SolidBrush(disabledcolor)
    Public stdinvbrush As New SolidBrush(backgroundcolour)
    Public stdpen As New Pen(Color.Black)
    Public stdpeninv As New Pen(backgroundcolour)
    Public stddisabledpen As New Pen(disabledcolor)

    ''' <summary>
    ''' Display geometry used throughout: 480 by 272 pixels with 37-pixel header and footer bands.
    ''' layoutstdobjects, drawmenuframe and the popup routines position everything from these
    ''' values.
    ''' </summary>
    Public headerheight As Integer = 37
    Public screenwidth As Integer = 480
    Public screenheight As Integer = 272
    Public footerheight As Integer = 37
    Public Const softkeywidthcorrection As Integer = 3

    Public stdfontlangyoffset As Integer = 0

    Public headerinfoupdated As Boolean = False
    ''' <summary>
    ''' Running x cursor for header segments: drawHeaderUserLoggedIn, drawHeaderPeltierData and
    ''' drawHeaderTime each draw at this position and then add their own width. None of them resets
    ''' it, so it must be reset before a fresh header is drawn.
    ''' </summary>
    Public headerinfowidth As Integer
    ''' <summary>
    ''' Off-screen strip 240 by headerheight pixels; headerinfographic is a Graphics bound to it, so
    ''' header segments can be drawn here and copied to the screen in one step.
    ''' </summary>
    Public headerinfobitmap As New Drawing.Bitmap(240, headerheight)
    Public headerinfographic As Drawing.Graphics = Drawing.Graphics.FromImage(headerinfobitmap)
    Public globalheadercolour As Color = colourandconnect.COLOUR_HEADER_DANGER

    ''' <summary>
    ''' Each seven-segment array has 14 slots (0 to 13). init7segbitmaps fills 0 to 9 with digits,
    ''' 10 with minus, 11 with blank and 12 with the dot, and leaves 13 as Nothing.
    ''' </summary>
    Public bm7seglargeblueonwhite(13) As Drawing.Bitmap
    Public bm7seglargeblueonmid(13) As Drawing.Bitmap
    Public bm7seglargemidonmid(13) As Drawing.Bitmap
    Public bm7seglargemidonwhite(13) As Drawing.Bitmap
    Public bm7segsmallblueonwhite(13) As Drawing.Bitmap
    Public bm7segsmallblueonmid(13) As Drawing.Bitmap
    Public bm7segsmallmidonmid(13) As Drawing.Bitmap
    Public bm7segsmallmidonwhite(13) As Drawing.Bitmap

    ''' <summary>
    ''' ComPol is fixed at COM3, 19200 baud, 8 data bits, no parity and one stop bit. ComPort1
    ''' starts at COM2 9600 8N1, but setSerialPorts overwrites its baud rate, data bits and parity
    ''' from config.serial each time it runs.
    ''' </summary>
    Public ComPol As New IO.Ports.SerialPort("COM3", 19200, System.IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
    ''' <summary>
    ''' Private scratch port used only by TestPort, which replaces it with a new SerialPort on every
    ''' call and sets it back to Nothing afterwards.
    ''' </summary>
    Private ComPort As New IO.Ports.SerialPort
    Public ComPort1 As New IO.Ports.SerialPort("COM2", 9600, System.IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)

    ''' <summary>
    ''' TCP server state: tcpserver listens, mytcpclient and mytcpstream hold the single accepted
    ''' connection, and the two timers poll for new connections and drop an idle one.
    ''' </summary>
    Public tcpserver As TcpListener
    Public WithEvents tcpservertimercheckconnection As New System.Windows.Forms.Timer
    Public mytcpclient As TcpClient
    Public mytcpstream As NetworkStream
    Public WithEvents tcpservertimertimeout As New System.Windows.Forms.Timer

    Public pclseta4() As Byte = {&H1B, &H26, &H6C, &H32, &H36, &H41} '	Sets printer to Landscape A4
    ''' <summary>
    ''' Network printer connection used by sendstringtoprinter for printer 4; text is written only
    ''' while NetworkPrinterPort.Client reports Connected, so this must be connected before
    ''' printing.
    ''' </summary>
    Public NetworkPrintedStream As NetworkStream
    Public NetworkPrinterPort As TcpClient

    Public rfmtcpclient As New TcpClient
    Public process_remotedisp As Diagnostics.Process

    Public rfmcollectdata As New classRFMCSVDataCollection

    'RFID stuff to stop the time repeat issue

    'Purges the RF reader


    Public Sub rfidpurge()
        ' 16-byte scratch buffer whose contents are discarded; it only gives RFID_Read somewhere
        ' to put the data being drained.
        Dim info_to_purge(15) As Byte

        ' Keeps reading until the reader status comes back as 0, so this returns only once the
        ' reader reports nothing pending; while the status stays non-zero the loop keeps going.
        While (Declare_RFM340_DLL.RFID_Status <> 0)
            Declare_RFM340_DLL.RFID_Read(&H11, info_to_purge)
        End While

    End Sub
    '-------------------------------------------------------------
    Public Sub init7segbitmaps()

        ' All eight blocks below use the same slot order, so a digit value can index any of these
        ' arrays directly, and switching colour or size only means switching arrays.
        bm7seglargeblueonwhite(0) = My.Resources.Res_7_Segment.fbw0
        bm7seglargeblueonwhite(1) = My.Resources.Res_7_Segment.fbw1
        bm7seglargeblueonwhite(2) = My.Resources.Res_7_Segment.fbw2
        bm7seglargeblueonwhite(3) = My.Resources.Res_7_Segment.fbw3
        bm7seglargeblueonwhite(4) = My.Resources.Res_7_Segment.fbw4
        bm7seglargeblueonwhite(5) = My.Resources.Res_7_Segment.fbw5
        bm7seglargeblueonwhite(6) = My.Resources.Res_7_Segment.fbw6
        bm7seglargeblueonwhite(7) = My.Resources.Res_7_Segment.fbw7
        bm7seglargeblueonwhite(8) = My.Resources.Res_7_Segment.fbw8
        bm7seglargeblueonwhite(9) = My.Resources.Res_7_Segment.fbw9
        bm7seglargeblueonwhite(10) = My.Resources.Res_7_Segment.fbwminus
        bm7seglargeblueonwhite(11) = My.Resources.Res_7_Segment.fbwblank
        bm7seglargeblueonwhite(12) = My.Resources.Res_7_Segment.fbwdot

        bm7segsmallblueonwhite(0) = My.Resources.Res_7_Segment.sbw0
        bm7segsmallblueonwhite(1) = My.Resources.Res_7_Segment.sbw1
        bm7segsmallblueonwhite(2) = My.Resources.Res_7_Segment.sbw2
        bm7segsmallblueonwhite(3) = My.Resources.Res_7_Segment.sbw3
        bm7segsmallblueonwhite(4) = My.Resources.Res_7_Segment.sbw4
        bm7segsmallblueonwhite(5) = My.Resources.Res_7_Segment.sbw5
        bm7segsmallblueonwhite(6) = My.Resources.Res_7_Segment.sbw6
        bm7segsmallblueonwhite(7) = My.Resources.Res_7_Segment.sbw7
        bm7segsmallblueonwhite(8) = My.Resources.Res_7_Segment.sbw8
        bm7segsmallblueonwhite(9) = My.Resources.Res_7_Segment.sbw9
        bm7segsmallblueonwhite(10) = My.Resources.Res_7_Segment.sbwminus
        bm7segsmallblueonwhite(11) = My.Resources.Res_7_Segment.sbwblank
        bm7segsmallblueonwhite(12) = My.Resources.Res_7_Segment.sbwdot

        bm7seglargeblueonmid(0) = My.Resources.Res_7_Segment.fbd0
        bm7seglargeblueonmid(1) = My.Resources.Res_7_Segment.fbd1
        bm7seglargeblueonmid(2) = My.Resources.Res_7_Segment.fbd2
        bm7seglargeblueonmid(3) = My.Resources.Res_7_Segment.fbd3
        bm7seglargeblueonmid(4) = My.Resources.Res_7_Segment.fbd4
        bm7seglargeblueonmid(5) = My.Resources.Res_7_Segment.fbd5
        bm7seglargeblueonmid(6) = My.Resources.Res_7_Segment.fbd6
        bm7seglargeblueonmid(7) = My.Resources.Res_7_Segment.fbd7
        bm7seglargeblueonmid(8) = My.Resources.Res_7_Segment.fbd8
        bm7seglargeblueonmid(9) = My.Resources.Res_7_Segment.fbd9
        bm7seglargeblueonmid(10) = My.Resources.Res_7_Segment.fbdminus
        bm7seglargeblueonmid(11) = My.Resources.Res_7_Segment.fbdblank
        bm7seglargeblueonmid(12) = My.Resources.Res_7_Segment.fbddot

        bm7seglargemidonwhite(0) = My.Resources.Res_7_Segment.fdw0
        bm7seglargemidonwhite(1) = My.Resources.Res_7_Segment.fdw1
        bm7seglargemidonwhite(2) = My.Resources.Res_7_Segment.fdw2
        bm7seglargemidonwhite(3) = My.Resources.Res_7_Segment.fdw3
        bm7seglargemidonwhite(4) = My.Resources.Res_7_Segment.fdw4
        bm7seglargemidonwhite(5) = My.Resources.Res_7_Segment.fdw5
        bm7seglargemidonwhite(6) = My.Resources.Res_7_Segment.fdw6
        bm7seglargemidonwhite(7) = My.Resources.Res_7_Segment.fdw7
        bm7seglargemidonwhite(8) = My.Resources.Res_7_Segment.fdw8
        bm7seglargemidonwhite(9) = My.Resources.Res_7_Segment.fdw9
        bm7seglargemidonwhite(10) = My.Resources.Res_7_Segment.fdwminus
        bm7seglargemidonwhite(11) = My.Resources.Res_7_Segment.fdwblank
        bm7seglargemidonwhite(12) = My.Resources.Res_7_Segment.fdwdot

        bm7seglargemidonmid(0) = My.Resources.Res_7_Segment.fdd0
        bm7seglargemidonmid(1) = My.Resources.Res_7_Segment.fdd1
        bm7seglargemidonmid(2) = My.Resources.Res_7_Segment.fdd2
        bm7seglargemidonmid(3) = My.Resources.Res_7_Segment.fdd3
        bm7seglargemidonmid(4) = My.Resources.Res_7_Segment.fdd4
        bm7seglargemidonmid(5) = My.Resources.Res_7_Segment.fdd5
        bm7seglargemidonmid(6) = My.Resources.Res_7_Segment.fdd6
        bm7seglargemidonmid(7) = My.Resources.Res_7_Segment.fdd7
        bm7seglargemidonmid(8) = My.Resources.Res_7_Segment.fdd8
        bm7seglargemidonmid(9) = My.Resources.Res_7_Segment.fdd9
        bm7seglargemidonmid(10) = My.Resources.Res_7_Segment.fddminus
        bm7seglargemidonmid(11) = My.Resources.Res_7_Segment.fddblank
        bm7seglargemidonmid(12) = My.Resources.Res_7_Segment.fdddot

        bm7segsmallmidonwhite(0) = My.Resources.Res_7_Segment.sdw0
        bm7segsmallmidonwhite(1) = My.Resources.Res_7_Segment.sdw1
        bm7segsmallmidonwhite(2) = My.Resources.Res_7_Segment.sdw2
        bm7segsmallmidonwhite(3) = My.Resources.Res_7_Segment.sdw3
        bm7segsmallmidonwhite(4) = My.Resources.Res_7_Segment.sdw4
        bm7segsmallmidonwhite(5) = My.Resources.Res_7_Segment.sdw5
        bm7segsmallmidonwhite(6) = My.Resources.Res_7_Segment.sdw6
        bm7segsmallmidonwhite(7) = My.Resources.Res_7_Segment.sdw7
        bm7segsmallmidonwhite(8) = My.Resources.Res_7_Segment.sdw8
        bm7segsmallmidonwhite(9) = My.Resources.Res_7_Segment.sdw9
        bm7segsmallmidonwhite(10) = My.Resources.Res_7_Segment.sdwminus
        bm7segsmallmidonwhite(11) = My.Resources.Res_7_Segment.sdwblank
        bm7segsmallmidonwhite(12) = My.Resources.Res_7_Segment.sdwdot

        bm7segsmallblueonmid(0) = My.Resources.Res_7_Segment.sbd0
        bm7segsmallblueonmid(1) = My.Resources.Res_7_Segment.sbd1
        bm7segsmallblueonmid(2) = My.Resources.Res_7_Segment.sbd2
        bm7segsmallblueonmid(3) = My.Resources.Res_7_Segment.sbd3
        bm7segsmallblueonmid(4) = My.Resources.Res_7_Segment.sbd4
        bm7segsmallblueonmid(5) = My.Resources.Res_7_Segment.sbd5
        bm7segsmallblueonmid(6) = My.Resources.Res_7_Segment.sbd6
        bm7segsmallblueonmid(7) = My.Resources.Res_7_Segment.sbd7
        bm7segsmallblueonmid(8) = My.Resources.Res_7_Segment.sbd8
        bm7segsmallblueonmid(9) = My.Resources.Res_7_Segment.sbd9
        bm7segsmallblueonmid(10) = My.Resources.Res_7_Segment.sbdminus
        bm7segsmallblueonmid(11) = My.Resources.Res_7_Segment.sbdblank
        bm7segsmallblueonmid(12) = My.Resources.Res_7_Segment.sbddot

        bm7segsmallmidonmid(0) = My.Resources.Res_7_Segment.sdd0
        bm7segsmallmidonmid(1) = My.Resources.Res_7_Segment.sdd1
        bm7segsmallmidonmid(2) = My.Resources.Res_7_Segment.sdd2
        bm7segsmallmidonmid(3) = My.Resources.Res_7_Segment.sdd3
        bm7segsmallmidonmid(4) = My.Resources.Res_7_Segment.sdd4
        bm7segsmallmidonmid(5) = My.Resources.Res_7_Segment.sdd5
        bm7segsmallmidonmid(6) = My.Resources.Res_7_Segment.sdd6
        bm7segsmallmidonmid(7) = My.Resources.Res_7_Segment.sdd7
        bm7segsmallmidonmid(8) = My.Resources.Res_7_Segment.sdd8
        bm7segsmallmidonmid(9) = My.Resources.Res_7_Segment.sdd9
        bm7segsmallmidonmid(10) = My.Resources.Res_7_Segment.sddminus
        bm7segsmallmidonmid(11) = My.Resources.Res_7_Segment.sddblank
        bm7segsmallmidonmid(12) = My.Resources.Res_7_Segment.sdddot
    End Sub
    '-------------------------------------------------------------
    Public Enum enumButtonTypes
        left
        middleleft
        middleright
        right
    End Enum
    ''' <summary>
    ''' Centres loctext in the picture box by measuring it and splitting the spare width and height
    ''' evenly, then lifts it by one pixel. Example: 50 by 20 text in a 117 by 37 box is drawn at x
    ''' 33.5 and y 7.5.
    ''' </summary>
    Public Sub drawbutton(ByVal loctext As String, ByRef g As Drawing.Graphics, ByVal locpicturebox As PictureBox, ByVal locfont As Font, ByVal locpen As Pen, ByVal locbrush As Brush, Optional ByVal buttontype As enumButtonTypes = globals.enumButtonTypes.middleleft)
        Dim width As SizeF

        'Draw the button text centred in the picture box
        width = g.MeasureString(loctext, locfont)
        g.DrawString(loctext, locfont, locbrush, (locpicturebox.Width - width.Width) / 2, (locpicturebox.Height - width.Height) / 2 - 1)
    End Sub
    '-------------------------------------------------------------
    'Classically used to draw the line at the top of a menu page and the bottom line for a page
    Friend Sub drawmenuheader(ByVal g As Drawing.Graphics) '20121116a
        ' Two one-pixel black lines at y = headerheight and headerheight + 2 (37 and 39 with the
        ' defaults), spanning the full screen width.
        g.DrawLine(stdpen, 0, headerheight, screenwidth, headerheight)
        g.DrawLine(stdpen, 0, headerheight + 2, screenwidth, headerheight + 2)

    End Sub

    '-------------------------------------------------------------
    Friend Sub drawmenuframe(ByVal g As Drawing.Graphics, Optional ByVal drawheader As Boolean = True) '20121116a
        ' The header band covers y 0 to headerheight + 4 (0 to 41), and the footer band starts 4
        ' pixels above the footer (y 231) and runs to the bottom, so both bands reach 4 pixels
        ' past the areas laid out by layoutstdobjects.
        Using headerbrush As New SolidBrush(colourandconnect.COLOUR_HEADER_BACKGROUND)
            g.FillRectangle(headerbrush, 0, 0, 480, headerheight + 4) 'Header background 
            g.FillRectangle(headerbrush, 0, screenheight - footerheight - 4, 480, footerheight + 4) 'Footer background
        End Using
    End Sub

    '-------------------------------------------------------------
    Friend Sub togglesetting(ByRef variable As Microsoft.VisualBasic.VariantType, ByVal min As Microsoft.VisualBasic.VariantType, ByVal max As Microsoft.VisualBasic.VariantType, ByVal action As Integer)
        ' Cycles a setting by one. If action has the MENU_FLAGS_DISABLED bit (4) set, it steps
        ' down; otherwise it steps up. It wraps past either end. Example with min 0 and max 3: 3
        ' stepping up becomes 4, which is over max, so it wraps to 0; 0 stepping down becomes -1
        ' and wraps to 3.
        Dim localvar As Integer

        localvar = CInt(variable)
        If (action And MENU_FLAGS_DISABLED) Then
            localvar = localvar - 1
        Else
            localvar = localvar + 1
        End If
        If localvar > max Then localvar = min Else If localvar < min Then localvar = max
        variable = localvar

    End Sub

    ''' <summary>
    ''' Steps an Integer setting by stepchange, but an off-grid value is first snapped onto the grid
    ''' instead of stepped. With stepchange 5, a value of 7 becomes 5 when menus.action has the left
    ''' bit and 10 otherwise. Only a value already on a multiple is stepped, with action's
    ''' MENU_FLAGS_DISABLED bit choosing subtract or add. stepchange must not be zero, since it is
    ''' used with Mod and as a divisor.
    ''' </summary>
    Friend Sub togglesetting(ByRef variable As Integer, ByVal min As Integer, ByVal max As Integer, ByVal action As Integer, ByVal stepchange As Integer)
        Dim localvar As Integer

        localvar = variable
        ' VB's Mod keeps the sign of the dividend, so a negative off-grid value gives a negative
        ' remainder and is stepped rather than snapped.
        If variable Mod stepchange > 0 Then
            If menus.action And classmenu.menuaction.left Then
                localvar = Math.Floor(variable / stepchange) * stepchange
            Else
                localvar = Math.Ceiling(variable / stepchange) * stepchange
            End If
        Else
            If (action And MENU_FLAGS_DISABLED) Then
                localvar = localvar - stepchange
            Else
                localvar = localvar + stepchange
            End If
        End If
        ' Wrapping jumps to the opposite limit rather than clamping: with min 0, max 20 and step
        ' 5, a value of 20 stepping up becomes 25 and wraps to 0.
        If localvar > max Then localvar = min Else If localvar < min Then localvar = max
        variable = localvar

    End Sub
    ''' <summary>
    ''' Same snap, step and wrap rules as the Integer overload, for fractional settings. With step
    ''' 0.5, the value 1.2 snaps to 1.0 on left and to 1.5 otherwise, while 1.5 steps to 1.0 or 2.0.
    ''' </summary>
    Friend Sub togglesetting(ByRef variable As Single, ByVal min As Single, ByVal max As Single, ByVal action As Integer, ByVal stepchange As Single)
        Dim localvar As Single

        localvar = variable
        If variable Mod stepchange > 0 Then
            If menus.action And classmenu.menuaction.left Then
                localvar = Math.Floor((variable / stepchange)) * stepchange
            Else
                localvar = Math.Ceiling((variable / stepchange)) * stepchange
            End If
        Else
            If (action And MENU_FLAGS_DISABLED) Then
                localvar = localvar - stepchange
            Else
                localvar = localvar + stepchange
            End If
        End If
        If localvar > max Then localvar = min Else If localvar < min Then localvar = max
        variable = localvar

    End Sub

    '-------------------------------------------------------------
    Public Function disablingpin() As String
        ' Builds a string of zeros as long as users.pinlength, for example "0000" for a length of
        ' 4; login compares stored PINs against this value to decide whether to log a member in
        ' without a prompt.
        Return StrDup(users.pinlength, "0")
    End Function
    '-------------------------------------------------------------
    Public Sub layoutstdobjects(ByRef objpicboxSoftA As PictureBox, ByRef objpicboxSoftB As PictureBox, ByRef objpicboxSoftC As PictureBox, ByRef objpicboxSoftD As PictureBox, ByRef objlabTitle As Label, ByRef objpicboxHeaderInfo As PictureBox, ByRef g As Graphics) '20121116a
        Dim locsize As Size

        objpicboxSoftA.BackColor = colourandconnect.COLOUR_PALETTE_FLINTGREY
        objpicboxSoftB.BackColor = colourandconnect.COLOUR_PALETTE_FLINTGREY
        objpicboxSoftC.BackColor = colourandconnect.COLOUR_PALETTE_FLINTGREY
        objpicboxSoftD.BackColor = colourandconnect.COLOUR_PALETTE_FLINTGREY
        objlabTitle.BackColor = backgroundcolour
        objpicboxHeaderInfo.BackColor = backgroundcolour

        'Position soft key objects
        locsize = New Size(Math.Abs((screenwidth - (3 * 4)) / 4), footerheight) '20120127amended
        objpicboxSoftA.Size = locsize
        objpicboxSoftB.Size = locsize
        objpicboxSoftC.Size = locsize
        objpicboxSoftD.Size = locsize

        objpicboxSoftA.Left = (locsize.Width * 0) + (0 * 0)
        objpicboxSoftB.Left = (locsize.Width * 1) + (4 * 1) '20120110corrected
        objpicboxSoftC.Left = (locsize.Width * 2) + (4 * 2)
        objpicboxSoftD.Left = (locsize.Width * 3) + (4 * 3)

        ' All soft keys sit in the footer band, with their top at screenheight - footerheight (235
        ' with the defaults), and fill it to the bottom.
        objpicboxSoftA.Top = screenheight - footerheight
        objpicboxSoftB.Top = screenheight - footerheight
        objpicboxSoftC.Top = screenheight - footerheight
        objpicboxSoftD.Top = screenheight - footerheight

        'Position heading objects
        objpicboxHeaderInfo.Top = 0
        objpicboxHeaderInfo.Left = 0
        objpicboxHeaderInfo.Height = headerheight
        objpicboxHeaderInfo.Width = 480
        ' The title label is hidden; the header info picture box takes the full 480 by
        ' headerheight band instead.
        objlabTitle.Visible = False

    End Sub
    '-------------------------------------------------------------


    Public Function TestPort(ByVal Portnumber As Integer, ByVal Baudrate As String) As String
        Dim strTemp As String

        strTemp = ""
        Dim SendString As String = ""
        Dim ErrString As String = ""

        ComPort = New IO.Ports.SerialPort

        With ComPort
            ' The format pads the number to at least one digit, so 2 gives "COM2" and 10 gives
            ' "COM10".
            .PortName = String.Format("COM{0,1:D}", Portnumber)
            ' Baudrate arrives as a string and is converted on assignment; a non-numeric value
            ' therefore throws here, before the Try block, and reaches the caller.
            .BaudRate = Baudrate
            .Parity = 0  'Parity.None
            .DataBits = 8
            .StopBits = 1 'StopBits.One
            .ReadTimeout = 2000
        End With


        Try
            ComPort.Open()
            SendString = "A Test Message @ " & Baudrate & vbLf & vbCr
            ComPort.Write(SendString)
            ComPort.Close()
        Catch ex As System.TimeoutException
            ErrString = "NO ECHO"
        Catch ex As Exception
            ErrString = ex.Message
        Finally
            ' Closing again in Finally covers the failure paths that skipped the Close inside the
            ' Try; the field is then released so the next call starts from a new port object.
            ComPort.Close()
            ComPort = Nothing
        End Try
        TestPort = ErrString
    End Function


    ''' <summary>
    ''' Sizes a popup picture box to its text and centres it horizontally. The width is the measured
    ''' text width plus 16, capped at screenwidth - 16, so 200-pixel text gives a 216-pixel box at
    ''' Left 132. The width is measured before trimming; the text is then cut with "..." to fit 448
    ''' pixels and drawn inside a black border with an 8-pixel margin.
    ''' </summary>
    Public Sub drawPopupPicBox(ByRef pic As PictureBox, ByVal text As String, ByRef f As Font) '20120126amended
        Dim g As Graphics
        Dim stringsize As SizeF

        g = pic.CreateGraphics
        stringsize = g.MeasureString(text, f) '20120126amended
        trimstring(g, f, text, "...", screenwidth - 16 - 16) '20120126amended
        If stringsize.Width < screenwidth - 16 Then '20120126amended
            pic.Width = stringsize.Width + 16 '20120126amended
        Else
            pic.Width = screenwidth - 16
        End If
        pic.Left = (screenwidth / 2) - (pic.Width / 2)

        g.Clear(backgroundcolour)
        g.DrawRectangle(New Pen(Color.Black), 0, 0, pic.Width - 1, pic.Height - 1)
        DrawStringLeftAlign(g, text, f, colourandconnect.stdbrushblack, New RectangleF(8, 4, pic.Width - 16, pic.Height - 8))

    End Sub

    '-------------------------------------------------------------

    Public Sub drawPopupBox(ByRef pic As PictureBox, ByVal box As Rectangle, ByVal text As String, ByRef f As Font) '20120126amended
        ' Draws a bordered popup inside the rectangle box on pic's surface, with the text trimmed
        ' to fit box less its margins. pic is recentred on the screen using its current width,
        ' which is not changed. The text starts 8 pixels in from box's left edge and 4 from its
        ' top and is wrapped by DrawStringLeftAlign.
        Dim g As Graphics
        Dim stringsize As SizeF

        g = pic.CreateGraphics
        stringsize = g.MeasureString(text, f) '20120126amended
        trimstring(g, f, text, "...", box.Width - 16 - 16) '20120126amended

        If stringsize.Width > box.Width - 32 Then '20120126amended
            trimstring(text, text, box.Width - 32, enumtrimside.right, f, g) '20120126amended
        End If
        pic.Left = (screenwidth / 2) - (pic.Width / 2)

        g.FillRectangle(New SolidBrush(backgroundcolour), box)
        g.DrawRectangle(New Pen(Color.Black), box)
        DrawStringLeftAlign(g, text, f, colourandconnect.stdbrushblack, New RectangleF(box.X + 8, box.Y + 4, box.Width - 16, pic.Height - 8))

    End Sub
    '-------------------------------------------------------------
    Public Function wraptext(ByVal text As String, ByVal xpos As Integer, ByVal ypos As Integer, ByVal width As Integer, ByVal font As Font, ByVal brush As Brush, ByVal g As Graphics) As Boolean '20120126amended
        ' Draws text inside a rectangle width pixels wide and 200 tall at (xpos, ypos) and reports
        ' whether the text was wider than width. A wide string that contains spaces is left for
        ' DrawString to wrap at those spaces. One with no spaces is cut into chunks, each closed
        ' as soon as it grows wider than width - 20, and the chunks are joined with spaces so
        ' DrawString can break between them.
        Dim locsingleline As String
        Dim loclistoflines As String
        Dim locrectangle As RectangleF '20120126amended
        Dim hitlimit As Boolean
        Dim i As Integer

        locrectangle = New RectangleF(xpos, ypos, width, 200)

        hitlimit = False
        If stringwidth(text, font, g) > width Then '20120126amended
            If text.Contains(" ") = False Then
                locsingleline = ""
                loclistoflines = ""
                For i = 0 To text.Length - 1
                    locsingleline = locsingleline & text.Substring(i, 1)
                    If stringwidth(locsingleline, font, g) > width - 20 Then '20120126amended
                        ' The first chunk gets a trailing space and later ones a leading space, so
                        ' every chunk boundary carries a space for DrawString to wrap at.
                        If loclistoflines = "" Then
                            loclistoflines = locsingleline & " "
                        Else
                            loclistoflines = loclistoflines & " " & locsingleline
                        End If
                        locsingleline = ""
                    End If
                Next
                text = loclistoflines + locsingleline
            End If
            hitlimit = True
        End If
        g.DrawString(text, font, brush, locrectangle) '20120126amended
        Return hitlimit
    End Function
    '-------------------------------------------------------------

    Public Function dformToStringFormat(ByVal dform As Integer) As String
        ' Bits 4 to 7 of a display format hold the number of decimal places; this turns them into
        ' a .NET numeric format string. Example: &H23 has 2 in the high nibble, so the result is
        ' "0.00". A format with a zero high nibble gives "0", which rounds to a whole number.
        Dim resolution As Integer
        Dim locstring As String

        If dform And &HF0 Then
            resolution = (dform And &HF0) / 16
            locstring = "0." & StrDup(resolution, "0")
        Else
            locstring = "0"
        End If

        Return locstring
    End Function
    '-------------------------------------------------------------

    Public Function passwordEntry(ByRef entered As String, ByVal title As String, ByVal caption As String, ByVal pinlength As Byte, ByVal headercolour As Color, Optional ByVal showchange As Boolean = False, Optional ByVal allowoverride As Boolean = True) As passwordentryresult 'passwordentryresult
        ' Loads the EntryPassword form's public fields and then shows it modally, so every field
        ' must be set before ShowDialog. enteredpin is cleared first so an earlier entry cannot
        ' carry over, and the caller's string is overwritten only when the result is not quit.
        EntryPassword.enteredpin = ""
        EntryPassword.pinlen = pinlength
        EntryPassword.title = title : EntryPassword.caption = caption '20121110a
        EntryPassword.allowrfid = True : EntryPassword.showchange = showchange : EntryPassword.allowoverride = allowoverride : EntryPassword.headercolour = headercolour
        EntryPassword.ShowDialog()
        If EntryPassword.result <> passwordentryresult.quit Then entered = EntryPassword.enteredpin

        Return EntryPassword.result '20120802 added to return the result

    End Function

    '-------------------------------------------------------------
    Public Function trimendofstring(ByVal target As String, ByVal noofcharacters As Integer) As String
        ' Removes the last noofcharacters characters, so "abcdef" with 2 gives "abcd". A string no
        ' longer than noofcharacters is returned unchanged rather than emptied, so "ab" with 2
        ' stays "ab".
        If target.Length > noofcharacters Then 'clip off the last noofcharacters characters
            Return target.Substring(0, target.Length - noofcharacters)
        Else
            Return target
        End If
    End Function
    '-------------------------------------------------------------

    Enum enumtrimside
        left
        right
    End Enum

    ''' <summary>
    ''' Copies source into target, then removes one character per pass until target measures no
    ''' wider than maxwidth, and returns how many characters were removed. No ellipsis is added.
    ''' Each pass calls MeasureString again, so the cost grows with the number of characters
    ''' removed.
    ''' </summary>
    Public Function trimstring(ByRef target As String, ByVal source As String, ByVal maxwidth As Integer, ByVal trimside As enumtrimside, ByRef curfont As Font, ByRef g As Drawing.Graphics) As Integer '20090712rewritten to be cleaner
        Dim loctrimlength As Integer
        Dim locnooftrims As Integer

        loctrimlength = source.Length
        locnooftrims = 0
        target = source
        Do While (source.Length > 0) And (stringwidth(target, curfont, g) > maxwidth) '20090712rewritten to be cleaner
            If trimside = enumtrimside.left Then
                target = target.Substring(0, target.Length - 1)
            Else
                target = target.Substring(1)
            End If
            locnooftrims = locnooftrims + 1

        Loop
        Return locnooftrims

    End Function

    '-------------------------------------------------------------
    Public Function stringwidth(ByRef source As String, ByRef curfont As Font, ByRef g As Drawing.Graphics) As Integer '20090924amended

        ' MeasureString returns a Single; returning it as Integer rounds to a whole pixel, so
        ' width comparisons elsewhere in this module work in whole pixels.
        Return g.MeasureString(source, curfont).Width

    End Function
    '-------------------------------------------------------------
    Public Sub DrawStringLeftAlign(ByRef g As Drawing.Graphics, ByVal s As String, ByRef f As Font, ByRef b As SolidBrush, ByRef r As RectangleF)
        ' Word-wraps s by hand before drawing it into r. While s is wider than r, it finds how
        ' many characters fit and breaks at the last space in that span, dropping the space; with
        ' no space it hard-breaks just short of the width. The pieces are joined with spaces and
        ' drawn with NoClip, so DrawString's own wrapping at r.Width breaks at the inserted spaces
        ' and lines below r are not cut off.
        Dim localstring As String
        Dim locpos As Integer

        localstring = ""
        If stringwidth(s, f, g) > r.Width Then
            Do While stringwidth(s, f, g) > r.Width
                locpos = 0
                ' Grows the prefix one character at a time until it reaches the width or the
                ' second-to-last character; the next line backs off by one so the prefix fits.
                Do While (locpos < s.Length - 1) AndAlso (stringwidth(s.Substring(0, locpos), f, g) < r.Width)
                    locpos = locpos + 1
                Loop
                locpos = locpos - 1
                If s.Substring(0, locpos).Contains(" ") = False Then
                    localstring = localstring & s.Substring(0, locpos) & " "
                Else
                    ' Scans backwards for the space. The For variable keeps the space's index
                    ' after Exit For, so the piece ends just before the space and locpos + 1 skips
                    ' past it.
                    For locpos = locpos To 0 Step -1
                        If s.Substring(locpos, 1) = " " Then Exit For
                    Next
                    localstring = localstring & s.Substring(0, locpos) & " "
                    locpos = locpos + 1
                End If
                s = s.Substring(locpos)
            Loop
            localstring = localstring & s.Substring(0, s.Length)
        Else
            localstring = s
        End If
        g.DrawString(localstring, f, b, r, New StringFormat(StringFormatFlags.NoClip))

    End Sub
    '-------------------------------------------------------------
    Public Sub DrawStringRightAlign(ByRef g As Drawing.Graphics, ByVal s As String, ByRef f As Font, ByRef b As SolidBrush, ByRef r As RectangleF)
        ' Right-aligns s against the right edge of r. Text wider than r.Width is shortened with
        ' "..." by the trimstring Sub below. StringAlignment.Far applied at x = r.X + r.Width
        ' makes the string end at that x. Only r.X, r.Y and r.Width are used.
        Dim stringsize As SizeF
        Dim formatter As New StringFormat

        stringsize = g.MeasureString(s, f)
        formatter.Alignment = StringAlignment.Far
        trimstring(g, f, s, "...", r.Width)
        stringsize = g.MeasureString(s, f)
        g.DrawString(s, f, b, r.X + r.Width, r.Y, formatter)

    End Sub
    '-------------------------------------------------------------
    Public Sub DrawStringCenterAlign(ByRef g As Drawing.Graphics, ByVal s As String, ByRef f As Font, ByRef b As System.Drawing.Brush, ByRef r As RectangleF)
        ' Centres s on the point (r.X, r.Y) rather than inside r. After trimming to r.Width with
        ' "...", it starts drawing at r.X minus half the trimmed width. Example: r.X 240 and a
        ' 100-pixel string start at x 190.
        Dim stringsize As SizeF

        stringsize = g.MeasureString(s, f)
        trimstring(g, f, s, "...", r.Width)
        stringsize = g.MeasureString(s, f)
        g.DrawString(s, f, b, r.X - stringsize.Width / 2, r.Y)

    End Sub

    '-------------------------------------------------------------
    Public Sub trimstring(ByRef g As Drawing.Graphics, ByRef f As Font, ByRef s As String, ByVal trimaddstring As String, ByVal maxwidth As Integer)
        ' Shortens s in place, removing one character from the end per pass until the remainder
        ' plus the width of "..." fits in maxwidth, then appends "...". A string that already fits
        ' is left untouched. maxwidth must be at least the width of "..." in f, since the loop
        ' keeps removing characters until both pieces fit together.
        Dim stringsize As SizeF
        Dim addstringsize As SizeF

        stringsize = g.MeasureString(s, f)
        If stringsize.Width > maxwidth Then
            addstringsize = g.MeasureString("...", f)
            Do
                'trim the last character off the string
                s = s.Substring(0, s.Length - 1)
                stringsize = g.MeasureString(s, f)
            Loop Until addstringsize.Width + stringsize.Width <= maxwidth
            s = s & "..."

        End If

    End Sub
    '-------------------------------------------------------------
    Public Sub DozeMS(ByVal ms As Long)

        ' Blocks the calling thread, which is the UI thread when called from a form, for ms
        ' milliseconds; the Long argument is converted to the Integer that Thread.Sleep takes.
        System.Threading.Thread.Sleep(ms)

    End Sub
    '-------------------------------------------------------------
    Public Sub DrawPopupMessage(ByRef g As Drawing.Graphics, ByVal text As String, ByRef f As Font, Optional ByVal icon As String = "")
        ' Draws a message box centred on the screen: a background-filled rectangle with an 8-pixel
        ' border around the measured text, plus room for the warning bitmap when icon is not
        ' empty. Example: 200 by 20 text with no icon gives a box at (132, 118) sized 216 by 36.
        ' Only whether icon is empty matters; its content chooses nothing.
        Dim iconspace As Integer
        Dim stringsize As SizeF
        Dim borderwidth As Integer = 8

        stringsize = g.MeasureString(text, f)

        iconspace = 0
        If icon <> "" Then
            ' The bitmap's width plus 5 pixels is added to the text width, so the box grows by
            ' that amount and the text shifts right by the same amount.
            iconspace = My.Resources.Resources.bm_smallpling.Width + 5
            stringsize.Width = stringsize.Width + iconspace
        End If
        Using popupbrush As New SolidBrush(backgroundcolour)
            g.FillRectangle(popupbrush, CInt(screenwidth / 2 - stringsize.Width / 2 - borderwidth), CInt(screenheight / 2 - stringsize.Height / 2 - borderwidth), CInt(stringsize.Width + (borderwidth * 2)), CInt(stringsize.Height + (borderwidth * 2)))
        End Using
        g.DrawRectangle(Pens.Black, CInt(screenwidth / 2 - stringsize.Width / 2 - borderwidth), CInt(screenheight / 2 - stringsize.Height / 2 - borderwidth), CInt(stringsize.Width + (borderwidth * 2)), CInt(stringsize.Height + (borderwidth * 2)))
        If icon <> "" Then
            g.DrawImage(My.Resources.Resources.bm_smallpling, CInt(screenwidth / 2 - stringsize.Width / 2), CInt(screenheight / 2 - stringsize.Height / 2 + 4))
        End If
        g.DrawString(text, f, colourandconnect.stdbrushblack, CSng(screenwidth / 2 - (stringsize.Width / 2) + iconspace), CSng(screenheight / 2 - (stringsize.Height / 2)))

    End Sub
    '-------------------------------------------------------------

    Public Sub executeSetupWizard()
        ' Shows the language page modally first, then resets the wizard form through restart
        ' before showing it modally; each ShowDialog blocks until its form closes.
        frmSetupWizardLang.ShowDialog()
        frmSetupWizard.restart()
        frmSetupWizard.ShowDialog()

    End Sub

    '-------------------------------------------------------------
    Public Function String2Bytes(ByVal str As String) As Byte()
        ' Code page 437 maps each character to a single byte, so the array has one byte per
        ' character; this is the byte form sent to the USB printer.
        Dim encoding As Text.Encoding = Text.Encoding.GetEncoding("437")
        Dim bytes(-1) As Byte

        bytes = encoding.GetBytes(str)
        Return bytes

    End Function

    '-------------------------------------------------------------
    Public Function sendstringtoprinter(ByVal indata As String, Optional ByVal printer As Byte = 255) As Boolean
        ' Sends text to a printer after expanding escape pairs and replacing the degree sign with
        ' an apostrophe, and returns False when a send is known to have failed. Printer 255 means
        ' config.record.printer. 2 is the USB printer through Declare_RFM340_DLL, 1 the FTDI
        ' serial handle and 4 the network stream. Any other printer number sends nothing and
        ' returns True.
        Dim locfiledata As String
        Dim loctempstring As String
        Dim loctempchr As Char
        Dim locpos As Integer
        Dim locaddcharacter As Boolean
        Dim localoutcomestate As Boolean
        Dim locsendstring As String

        locpos = 0
        locaddcharacter = False
        locsendstring = ""
        locfiledata = ""
        loctempstring = ""
        localoutcomestate = True

        If printer = 255 Then printer = config.record.printer

        ' Callers write "\r\n" inside VB strings, which are literal backslash characters and not
        ' escapes; this loop turns backslash-r and backslash-n, in either case, into CR and LF.
        ' Any other character after a backslash is kept and the backslash dropped, so a doubled
        ' backslash yields one and a trailing lone backslash disappears. Example: the six
        ' characters A, backslash, r, backslash, n, B become A, CR, LF, B.
        Do While locpos < indata.Length
            loctempchr = CChar(indata.Substring(locpos, 1))
            If locaddcharacter Then
                If UCase(loctempchr) = "R" Then
                    loctempchr = vbCr
                ElseIf UCase(loctempchr) = "N" Then
                    loctempchr = vbLf
                End If
                locaddcharacter = False
            Else
                If loctempchr = "\" Then
                    locaddcharacter = True
                End If
            End If
            If locaddcharacter = False Then locsendstring = locsendstring & loctempchr
            locpos = locpos + 1
        Loop
        locsendstring = locsendstring.Replace("°", "'")

        If config.service.usezebraprinter Then
        Else
            If printer = 2 Then '20120219moved this part of the function out of sendstringtoprinter
                Dim totalbytes As Integer
                Dim data(-1) As Byte

                data = String2Bytes(locsendstring)
                ' USB_Printer_Print reports how many bytes it took; anything short of the full
                ' array counts as a failure, and nothing is resent.
                totalbytes = Declare_RFM340_DLL.USB_Printer_Print(data.Length, data)
                If totalbytes <> data.Length Then localoutcomestate = False

            ElseIf printer = 1 Then
                ' A zero handle means the FTDI printer port is not open, and the text is dropped
                ' with True still returned. On a write error the handle is closed and zeroed, so
                ' later calls skip it until ftdi_reconnectdevices opens it again.
                If ftdi_print_handle <> 0 Then
                    If ftdi.commwrite(ftdi_print_handle, locsendstring) <> FT_STATUS.FT_OK Then
                        msgpopup.showdialog("System Message", "Printer USB to Serial adaptor not found.", "Quit,,,", MSGPOPUP_ICON_WARNING, False, False, False, False, False)
                        FT_Close(ftdi_print_handle)
                        ftdi_print_handle = 0
                        localoutcomestate = False
                    End If
                End If
            ElseIf printer = 4 Then
                Try
                    ' The network printer receives ASCII-encoded text rather than code page 437,
                    ' so characters above 127 arrive as '?'. Any exception during the write makes
                    ' the result False.
                    If NetworkPrinterPort.Client.Connected Then
                        If NetworkPrintedStream.CanWrite Then
                            Dim bytestoprint() As Byte = System.Text.Encoding.ASCII.GetBytes(locsendstring)

                            NetworkPrintedStream.Write(bytestoprint, 0, bytestoprint.Length)

                        Else
                            localoutcomestate = False
                        End If
                    End If
                Catch ex As Exception
                    localoutcomestate = False
                End Try

            End If
        End If
        Return localoutcomestate

    End Function

    '-------------------------------------------------------------
    Public Sub sendformfeedtoprinter(ByRef printer As Byte) '20090305moved this functionality from sendstringtoprinter()
        ' Only printer 2, the USB printer, gets a form feed: a single byte 12, the ASCII form feed
        ' character. For any other printer number this does nothing.
        Dim totalbytes As Integer
        Dim data(-1) As Byte


        If printer = 2 Then '20090513corrected
            Dim message(0) As Byte '20120219moved this part of the function out of sendstringtoprinter
            message(0) = 12
            data = message
            totalbytes = Declare_RFM340_DLL.USB_Printer_Print(data.Length, data)

        End If

    End Sub
    '-------------------------------------------------------------

    Public Sub ftdi_reconnectdevices(ByVal robustreconnect As Boolean)
        ' Closes every FTDI handle, lets pending UI messages run, waits 1.5 seconds when
        ' robustreconnect is set, and then reopens the devices by serial number. setSerialPorts
        ' runs only if the COM or print handle was opened; it also reconfigures ComPort1 and may
        ' open the USB comms.
        ftdi_closeserialports()
        Application.DoEvents() '20120116added
        If robustreconnect = True Then Thread.Sleep(1500)
        Application.DoEvents() '20120116added
        ftdi_openserialports()
        Application.DoEvents() 'just to prevent flickering of header
        If ftdi_print_handle <> 0 Or ftdi_com_handle <> 0 Then setSerialPorts()
    End Sub

    '-------------------------------------------------------------
    Public Sub printoutdatacompact(ByRef sb As StringBuilder, ByVal time As String, ByVal vdate As String, ByVal selectedscale As String, ByVal stabstatus As String, ByVal reading As Single, ByVal numformat As Integer, ByVal temp As Single) '20111219
        '20111219changed from variabledisplay to formatreading() 
        sb.AppendFormat("Time:  {0} {1}\r\n", time, vdate)
        ' The three lines are each sent on their own, with the builder cleared after each, so sb
        ' is empty on return. The reading goes through formatreading and is right-aligned in 8
        ' characters, so 12.35 prints as "   12.35"; the temperature uses 5 characters with one
        ' decimal.
        sendstringtoprinter(sb.ToString, 255)
        sb.Length = 0
        sb.AppendFormat("Reading: ({0}) {1}{2,8}\r\n", selectedscale, stabstatus, formatreading(reading, numformat))
        sendstringtoprinter(sb.ToString, 255)
        sb.Length = 0
        sb.AppendFormat("Temp:    ('C)    {0,5:0.0}'C\r\n\r\n", temp) '20111219modified
        sendstringtoprinter(sb.ToString, 255)
        sb.Length = 0

    End Sub


    '-------------------------------------------------------------
    ''20120306modified to be more flexible
    Public Sub print24columnheader(ByVal printdate As Boolean, Optional ByVal showlimits As Boolean = True)

        ' Prints the 24-column report header in this order: model and serial number, the date if
        ' requested, last zero and span dates, overdue warnings, scale, TC and method lines for
        ' the selected method, then the optional limits, batch and operator lines. Scale and TC
        ' ids are replaced by their names only when the names are short enough to fit. Every line
        ' goes through sendstringtoprinter, which turns the literal \r\n pairs into line breaks.
        Dim locscalename As String
        Dim loctcname As String
        Dim tempstring As String
        Dim currentdate As String
        Dim sb As StringBuilder
        Dim showmethodname As Boolean
        Dim method As String

        locscalename = ""
        loctcname = ""
        currentdate = Now.ToString(config.datetime.currentdateformat)
        sb = New StringBuilder
        sb.AppendFormat("{0} Serial No {1}\r\n", instrument.model, instrument.serialno)
        sendstringtoprinter(sb.ToString)
        sb.Length = 0
        If printdate Then
            sb.AppendFormat("Date: {0}\r\n", currentdate)
            sendstringtoprinter(sb.ToString)
            sb.Length = 0
        End If
        sb.AppendFormat("Last Z: {0}\r\n", config.datetime.datestrformat(optics.calib.current.lastzerodate))
        sendstringtoprinter(sb.ToString)
        sb.Length = 0
        sb.AppendFormat("     S: {0}\r\n", config.datetime.datestrformat(optics.calib.current.lastspandate))
        sendstringtoprinter(sb.ToString)
        sb.Length = 0

        If maintenance.serviceinspection.overdue Then sendstringtoprinter("*** Service Overdue ***\r\n")
        If config.calib.overdue(optics.calib.current.lastspanday) Then sendstringtoprinter("*** Calib. Overdue ***\r\n")
        tempstring = ""
        If scales.items(scales.findindex(methods.items(methods.selected).scale, True)).equation = 100 And methods.items(methods.selected).range <> 3 Then tempstring = " +"
        Select Case methods.items(methods.selected).scaleequation
            Case 1, 100, 101
                If methods.items(methods.selected).multi <> 1 Then tempstring = tempstring & " x"
        End Select
        showmethodname = True
        method = ""
        ' For scale equations 1, 100 and 101 the printed scale label is decorated: a multiplier
        ' outside 0.99 to 1.01 is appended as "x M", and equation 100 with a range other than 3
        ' adds "+r". Example: id S1, multiplier 2.0, equation 100, range 1 gives "(S1+r)x2.0";
        ' multiplier 1.0 with the same settings gives "S1+r". Either decoration clears
        ' showmethodname, which stops the id being replaced by the scale's name.
        locscalename = scales.returnid(methods.selectedmethod.scale)
        Select Case methods.selectedmethod.scaleequation
            Case 1, 100, 101
                If methods.items(methods.selected).multi > 1.01 Or methods.items(methods.selected).multi < 0.99 Then
                    If methods.items(methods.selected).range <> 3 And methods.items(methods.selected).scaleequation = 100 Then
                        locscalename = "(" & locscalename & "+r)x" & methods.items(methods.selected).multi.ToString("0.0")
                    Else
                        locscalename = locscalename & " x " & methods.items(methods.selected).multi.ToString("0.0")
                    End If
                    showmethodname = False
                Else
                    If methods.items(methods.selected).range <> 3 And methods.items(methods.selected).scaleequation = 100 Then
                        locscalename = locscalename & "+r"
                        showmethodname = False
                    End If
                End If


        End Select
        ' The scale name replaces the id only if it is 13 characters or fewer, since "Scale:     "
        ' takes 11 of the 24 columns; the TC name below uses the stricter test of fewer than 13.
        If showmethodname Then
            If scales.findindex(locscalename, False) >= 0 Then
                method = scales.items(scales.findindex(locscalename, False)).name
                If method.Length <= 13 Then locscalename = method
            End If
        End If

        loctcname = optics.result.selectedtc
        If tcs.findindex(loctcname, False) >= 0 Then
            method = tcs.items(tcs.findindex(loctcname, False)).name
            If method.Length < 13 Then loctcname = method
        End If
        ' Method 0 prints only the scale and TC lines. A named method of up to 5 characters gets
        ' its scale and TC in brackets on the same line; a longer name moves them to an indented
        ' second line. When the scale label was decorated, the method name is printed alone,
        ' followed by the full scale and TC lines.
        If optics.result.selectedmethod = 0 Then
            sb.AppendFormat("Scale:     {0}\r\nTC:        {1}\r\n", locscalename, loctcname)

        Else
            If optics.result.selectedmethodname.Length <= 5 Then
                If showmethodname Then
                    sb.AppendFormat("Method:    {0} ({1} {2})\r\n", optics.result.selectedmethodname, optics.result.selectedscale, optics.result.selectedtc)

                Else
                    sb.AppendFormat("Method:    {0}\r\n", optics.result.selectedmethodname)
                    sb.AppendFormat("Scale:     {0}\r\nTC:        {1}\r\n", locscalename, loctcname)

                End If
            Else
                If showmethodname Then
                    sb.AppendFormat("Method:    {0}\r\n           ({1} {2})\r\n", optics.result.selectedmethodname, optics.result.selectedscale, optics.result.selectedtc)

                Else
                    sb.AppendFormat("Method:    {0}\r\n", optics.result.selectedmethodname)
                    sb.AppendFormat("Scale:     {0}\r\nTC:        {1}\r\n", locscalename, loctcname)

                End If
            End If
        End If
        sendstringtoprinter(sb.ToString)
        sb.Length = 0
        sendstringtoprinter("\r\n")
        ' The limits line appears only when showlimits is set and at least one of the low and high
        ' limits is non-zero.
        If showlimits Then If optics.result.limlo <> 0 Or optics.result.limhi <> 0 Then sendstringtoprinter("Limits:    Fail\r\n")

        If Not instrument.special_jaldevan Then 'the special build does not print batch, lot, treatment and operator
            If config.glp.batch Then
                ' The label loses one space for a 14-character batch: "Batch:     " is 11 columns
                ' and leaves 13 of the 24, while "Batch:    " is 10 columns and leaves 14. A
                ' longer batch runs past column 24.
                If optics.result.batch.Length <= 13 Then
                    sb.AppendFormat("Batch:     {0}\r\n", optics.result.batch)
                Else
                    sb.AppendFormat("Batch:    {0}\r\n", optics.result.batch)
                End If
                sendstringtoprinter(sb.ToString)
                sb.Length = 0
            End If
            If config.glp.loguser Then
                ' Same column fitting for the operator: up to 13 characters after an 11-column
                ' label, exactly 14 after a 10-column label, and anything longer on its own line
                ' below "Operator:".
                If optics.result.user.Length <= 13 Then
                    sb.AppendFormat("Operator:  {0}\r\n", optics.result.user)
                ElseIf optics.result.user.Length = 14 Then
                    sb.AppendFormat("Operator: {0}\r\n", optics.result.user)
                Else
                    sb.AppendFormat("Operator:\r\n{0}\r\n", optics.result.user)
                End If
                sendstringtoprinter(sb.ToString)
                sb.Length = 0
            End If
        Else
            special_jaldevan.special_jaldevan_outputextradetails24col()
        End If
    End Sub

    '-------------------------------------------------------------
    Public Sub printanalysisdata(ByRef printer As Byte, ByRef sb As StringBuilder, ByVal noofresults As Integer, ByVal title As String, ByVal dform As Integer, ByVal mean As Single, ByVal min As Single, ByVal max As Single, ByVal spread As Single, ByVal stddev As Single)
        ' Prints a statistics block under title: mean, standard deviation, minimum, maximum and
        ' spread, each formatted with dform through formatreading, then a blank line. The standard
        ' deviation gets one more decimal place because &H10 is added to the resolution nibble, so
        ' &H23 becomes &H33 with three decimals. With only one result it prints "-" instead. sb is
        ' cleared at the start and left empty.
        Dim variable As String

        sb.Length = 0
        sendstringtoprinter(title, printer)
        variable = formatreading(mean, dform)
        sb.AppendFormat("  Mean:     {0}\r\n", variable)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0
        variable = formatreading(stddev, dform + &H10)
        If noofresults > 1 Then
            sb.AppendFormat("  Std dev:  {0}\r\n", variable)
        Else
            sb.AppendFormat("  Std dev:  -\r\n", variable)

        End If
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0
        variable = formatreading(min, dform)
        sb.AppendFormat("  Min:      {0}\r\n", variable)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0
        variable = formatreading(max, dform)
        sb.AppendFormat("  Max:      {0}\r\n", variable)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0
        variable = formatreading(spread, dform)
        sb.AppendFormat("  Spread:   {0}\r\n", variable)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0
        sendstringtoprinter("\r\n", printer)

    End Sub
    '-------------------------------------------------------------
    Public Function printerthere() As Boolean

        ' Reports a printer as present on every call.
        Return True


    End Function

    '-------------------------------------------------------------
    Public Sub ftdi_closeserialports(Optional ByVal closecom As Boolean = True, Optional ByVal closeprint As Boolean = True, Optional ByVal closerfm As Boolean = True)
        ' Closes the chosen FTDI handles and sets each to 0, the value the rest of this module
        ' treats as not open. Handles already at 0 are skipped, so a second call does nothing. The
        ' close status is not acted on.
        Dim status As FT_STATUS

        If closecom Then
            If ftdi_com_handle <> 0 Then
                status = FT_Close(ftdi_com_handle)
                ftdi_com_handle = 0
            End If
        End If
        If closeprint Then
            If ftdi_print_handle <> 0 Then
                status = FT_Close(ftdi_print_handle)
                ftdi_print_handle = 0
            End If
        End If
        If closerfm Then
            If ftdi_rfm_handle <> 0 Then
                status = FT_Close(ftdi_rfm_handle)
                ftdi_rfm_handle = 0
            End If
        End If

    End Sub

    '-------------------------------------------------------------
    Public Sub ftdi_openserialports()
        ' Finds FTDI devices whose descriptions match the four names below and reads each one's
        ' serial number. It then opens at most one device per role by matching the serial numbers
        ' stored on instrument, in the order COM, printer, RFM. A matched device is removed from
        ' both lists so it cannot fill a second role. A role with no match keeps its handle
        ' unchanged.
        Dim ftdistatus As FT_STATUS
        Dim ftdiserialno(64) As Byte
        Dim ftdiports() As Integer
        Dim ftdiserialnos As List(Of String)
        Dim ftdihandles As List(Of Integer)
        Dim i As Integer
        Dim tempint As Integer

        If ftdi.noofdevices("") >= 1 Then
            Dim myarray(3) As String
            myarray(0) = "US232R"
            myarray(1) = "FT232R"
            myarray(2) = "USB-RS232 Cable"
            myarray(3) = "Chipi-X"
            ftdiports = ftdi.finddevices(myarray)
            ftdiserialnos = New List(Of String)
            ftdihandles = New List(Of Integer)
            For i = 0 To ftdiports.Length - 1
                ftdihandles.Add(ftdiports(i))
            Next
            For i = 0 To ftdihandles.Count - 1
                ftdistatus = FT_ListDevices(ftdihandles(i), ftdiserialno, &H40000001)
                If ftdistatus = FT_STATUS.FT_OK Then
                    ' The serial number comes back in a zero-terminated byte buffer, and the text
                    ' is taken up to the first zero byte.
                    ftdiserialnos.Add(System.Text.Encoding.ASCII.GetString(ftdiserialno, 0, Array.IndexOf(ftdiserialno, CByte(0))))
                End If
            Next
            For i = 0 To ftdiserialnos.Count - 1
                ' Exit For straight after the match is needed because RemoveAt shifts later
                ' entries and shortens the lists whose bounds the For loop computed at its start.
                If ftdiserialnos(i) = instrument.ftdicomserialno Then
                    tempint = ftdihandles(i)
                    ftdistatus = FT_Open(tempint, ftdi_com_handle)
                    ftdiserialnos.RemoveAt(i)
                    ftdihandles.RemoveAt(i)
                    Exit For
                End If
            Next
            For i = 0 To ftdiserialnos.Count - 1
                If ftdiserialnos(i) = instrument.ftdiprintserialno Then
                    tempint = ftdihandles(i)
                    ftdistatus = FT_Open(tempint, ftdi_print_handle)
                    ftdiserialnos.RemoveAt(i)
                    ftdihandles.RemoveAt(i)
                    Exit For
                End If
            Next
            For i = 0 To ftdiserialnos.Count - 1
                If ftdiserialnos(i) = instrument.ftdirfmserialno Then
                    tempint = ftdihandles(i)
                    ftdistatus = FT_Open(tempint, ftdi_rfm_handle)
                    ftdiserialnos.RemoveAt(i)
                    ftdihandles.RemoveAt(i)
                    Exit For
                End If
            Next
        End If

    End Sub

    '-------------------------------------------------------------
    Public Sub setSerialPorts()
        ' Configures each open FTDI handle and then the COM2 port. The COM and printer handles
        ' take baud and word length from config (7 data bits with even parity, or 8 data bits with
        ' no parity, one stop bit), no flow control, purged buffers and 3-second timeouts. Each
        ' step runs only if the previous one returned FT_OK, so the first failure skips the rest
        ' for that handle. The RFM handle is fixed at 9600 8N1 with DTR/DSR flow control and DTR
        ' and RTS raised.
        Dim ftdistatus As FT_STATUS

        If ftdi_com_handle <> 0 Then
            ftdistatus = FT_SetBaudRate(ftdi_com_handle, config.serial.baud)
            If ftdistatus = FT_STATUS.FT_OK Then
                If config.serial.wordlen = WORDLEN_7EP Then
                    ftdistatus = FT_SetDataCharacteristics(ftdi_com_handle, FT_BITS.FT_BITS_7, FT_STOP.FT_STOP_BITS_1, FT_PARITY.FT_PARITY_EVEN)
                Else
                    ftdistatus = FT_SetDataCharacteristics(ftdi_com_handle, FT_BITS.FT_BITS_8, FT_STOP.FT_STOP_BITS_1, FT_PARITY.FT_PARITY_NONE)
                End If
            End If
            If ftdistatus = FT_STATUS.FT_OK Then ftdistatus = FT_SetFlowControl(ftdi_com_handle, D2XX_mod.FT_FLOW.FT_FLOW_NONE, 0, 0)
            If ftdistatus = FT_STATUS.FT_OK Then ftdistatus = D2XX_mod.FT_Purge(ftdi_com_handle, FT_PURGE_.FT_PURGE_RX Or FT_PURGE_.FT_PURGE_TX) '20120316plumbed up-the-wall
            If ftdistatus = FT_STATUS.FT_OK Then ftdistatus = D2XX_mod.FT_SetTimeouts(ftdi_com_handle, 3000, 3000)
        End If

        If ftdi_print_handle <> 0 Then
            ftdistatus = FT_SetBaudRate(ftdi_print_handle, config.record.printerbaud)
            If ftdistatus = FT_STATUS.FT_OK Then
                If config.record.printerwordlen = WORDLEN_7EP Then
                    ftdistatus = FT_SetDataCharacteristics(ftdi_print_handle, FT_BITS.FT_BITS_7, FT_STOP.FT_STOP_BITS_1, FT_PARITY.FT_PARITY_EVEN)
                Else
                    ftdistatus = FT_SetDataCharacteristics(ftdi_print_handle, FT_BITS.FT_BITS_8, FT_STOP.FT_STOP_BITS_1, FT_PARITY.FT_PARITY_NONE)
                End If
            End If
            If ftdistatus = FT_STATUS.FT_OK Then ftdistatus = FT_SetFlowControl(ftdi_print_handle, D2XX_mod.FT_FLOW.FT_FLOW_NONE, 0, 0)
            If ftdistatus = FT_STATUS.FT_OK Then ftdistatus = D2XX_mod.FT_Purge(ftdi_print_handle, FT_PURGE_.FT_PURGE_RX Or FT_PURGE_.FT_PURGE_TX)  '20120316plumbed up-the-wall
            If ftdistatus = FT_STATUS.FT_OK Then ftdistatus = D2XX_mod.FT_SetTimeouts(ftdi_print_handle, 3000, 3000)
        End If

        If ftdi_rfm_handle <> 0 Then
            ftdistatus = FT_SetBaudRate(ftdi_rfm_handle, 9600)
            If ftdistatus = FT_STATUS.FT_OK Then ftdistatus = FT_SetDataCharacteristics(ftdi_rfm_handle, FT_BITS.FT_BITS_8, FT_STOP.FT_STOP_BITS_1, FT_PARITY.FT_PARITY_NONE)
            If ftdistatus = FT_STATUS.FT_OK Then ftdistatus = FT_SetFlowControl(ftdi_rfm_handle, D2XX_mod.FT_FLOW.FT_FLOW_DTR_DSR, 0, 0)
            If ftdistatus = FT_STATUS.FT_OK Then FT_SetDtr(ftdi_rfm_handle)
            If ftdistatus = FT_STATUS.FT_OK Then FT_SetRts(ftdi_rfm_handle)
            If ftdistatus = FT_STATUS.FT_OK Then ftdistatus = FT_Purge(ftdi_rfm_handle, FT_PURGE_.FT_PURGE_RX Or FT_PURGE_.FT_PURGE_TX)
            If ftdistatus = FT_STATUS.FT_OK Then ftdistatus = FT_SetTimeouts(ftdi_rfm_handle, 3000, 3000)
        End If

        ' ComPort1 is closed before its settings change and then reopened. Parity 2 is Parity.Even
        ' and 0 is Parity.None, matching the 7E and 8N word lengths used for the FTDI ports.
        With ComPort1
            If .IsOpen Then .Close()
            .NewLine = vbCrLf
            .ReadTimeout = 2000
            .BaudRate = config.serial.baud
            If config.serial.wordlen = WORDLEN_7EP Then
                .DataBits = 7
                .Parity = 2
            Else
                .DataBits = 8
                .Parity = 0
            End If
            .Open()
        End With

        ' USB comms are opened only when config.service.activesyncenabled is 0.
        If config.service.activesyncenabled = 0 Then usbcomms.USBCommsOpen()
    End Sub
    ''' <summary>
    ''' Reads characters until termchr (carriage return by default) or until 10 seconds have passed
    ''' since the call, polling every 50 ms; the terminator is not stored. With addlf it then waits
    ''' about 100 ms and discards one more byte, returning True only if that byte arrived; the
    ''' byte's value is not checked. On timeout it returns False and leaves whatever was read in
    ''' instring.
    ''' </summary>
    Public Function inputstring(ByRef instring As String, ByRef comport As IO.Ports.SerialPort, Optional ByVal termchr As Byte = 13, Optional ByVal addlf As Boolean = True) As Boolean
        Dim zchr As Byte
        Dim locendtime As Date

        instring = ""
        locendtime = Now.AddSeconds(10)
        With comport
            Do
                ' The 10-second limit covers the whole line, not each byte, so a slow sender can
                ' be cut off mid-line.
                While .BytesToRead = 0 And Now < locendtime
                    Thread.Sleep(50)
                End While
                If .BytesToRead > 0 Then
                    zchr = .ReadByte()
                    If zchr <> termchr Then instring = instring & Chr(zchr)
                End If
            Loop Until zchr = termchr Or Now > locendtime
            If zchr = termchr Then
                If addlf Then
                    With New Stopwatch
                        .Reset()
                        .Start()
                        Do
                            Thread.Sleep(50)
                        Loop Until .ElapsedMilliseconds >= 100
                    End With
                    If comport.BytesToRead > 0 Then
                        zchr = .ReadByte
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End With

    End Function

    ''' <summary>
    ''' Reads one line and converts it to a byte. An empty line from a timeout, non-digit text or a
    ''' value over 255 all give 0.
    ''' </summary>
    Public Sub inputbyte(ByRef inbyte As Integer, ByRef comport As IO.Ports.SerialPort)
        Dim locinstring As String

        locinstring = ""
        inputstring(locinstring, comport)
        Try
            inbyte = Convert.ToByte(locinstring)
        Catch ex As Exception
            inbyte = 0
        End Try

    End Sub

    ''' <summary>
    ''' Converts with ToInt16, so only -32768 to 32767 is accepted; anything else, including an
    ''' empty line after a timeout, gives 0.
    ''' </summary>
    Public Sub inputinteger(ByRef ininteger As Integer, ByRef comport As IO.Ports.SerialPort)
        Dim locinstring As String

        locinstring = ""
        inputstring(locinstring, comport)
        Try
            ininteger = Convert.ToInt16(locinstring)
        Catch ex As Exception
            ininteger = 0
        End Try

    End Sub

    Public Sub inputshort(ByRef inshort As Integer, ByRef comport As IO.Ports.SerialPort)

        inputinteger(inshort, comport)

    End Sub

    Public Sub inputdouble(ByRef indouble As Double, ByRef comport As IO.Ports.SerialPort)
        Dim locinstring As String

        locinstring = ""
        inputstring(locinstring, comport)
        indouble = Convert.ToDouble(locinstring)

    End Sub

    ''' <summary>
    ''' Same as inputdouble but for Single, so failures also throw to the caller.
    ''' </summary>
    Public Sub inputsingle(ByRef insingle As Single, ByRef comport As IO.Ports.SerialPort)
        Dim locinstring As String

        locinstring = ""
        inputstring(locinstring, comport)
        insingle = Convert.ToSingle(locinstring)

    End Sub

    Public Sub inputfloat(ByRef infloat As Single, ByRef comport As IO.Ports.SerialPort)

        inputsingle(infloat, comport)

    End Sub

    '-------------------------------------------------------------
    Public Function validateselectedmethod() As Boolean
        ' Checks methods.selected against the current method mode. Without methods, only index 0
        ' is valid. With methods and hidenom set, entries 0 and 1 are passed over: with two or
        ' more items the index must be from 2 to Count - 1, and with fewer than two only 0 is
        ' accepted. Otherwise any index inside the list is valid.
        If methods.usemethods Then
            If methods.hidenom Then
                If methods.items.Count >= 2 And methods.selected >= 2 And methods.selected < methods.items.Count Then Return True Else If methods.items.Count < 2 Then If methods.selected = 0 Then Return True Else Return False Else Return False
            Else
                If methods.selected >= 0 And methods.selected < methods.items.Count Then Return True Else Return False
            End If
        Else
            If methods.selected <> 0 Then Return False Else Return True
        End If

    End Function

    ''' <summary>
    ''' Picks the default method index for the current mode, then sends that method's set
    ''' temperature to the Peltier controller, so methods.items must already contain the chosen
    ''' index. With hidenom set, index 2 is used only when there are more than two items; otherwise
    ''' 0.
    ''' </summary>
    Public Sub setupdefaultselectedmethod()
        If methods.usemethods Then
            If methods.hidenom = 0 Then
                methods.selected = 0
            Else
                If methods.items.Count > 2 Then
                    methods.selected = 2
                Else
                    methods.selected = 0
                End If
            End If
        Else
            methods.selected = 0
        End If
        tec.changepeltiersetpoint(methods.items(methods.selected).settemp)

    End Sub

    ''' <summary>
    ''' When methods are turned off, item 1 mirrors item 0's scale, TC, resolution and tube length
    ''' so the two entries stay in step; methods.items needs at least two entries.
    ''' </summary>
    Public Sub setupzerospanmethods()
        If methods.usemethods = 0 Then
            methods.items(1).scale = methods.items(0).scale
            methods.items(1).tc = methods.items(0).tc
            methods.items(1).resol = methods.items(0).resol
            methods.items(1).tubelength = methods.items(0).tubelength
        End If

    End Sub

    ''' <summary>
    ''' The low three bits of numformat give the integer digit count n, and a reading is valid
    ''' within plus or minus 10^(n + 1), limits included. Example: &amp;H23 has n = 3, so anything
    ''' from -10000 to 10000 passes and 10000.1 fails.
    ''' </summary>
    Public Function validreading(ByVal reading As Double, ByVal numformat As Integer) As Boolean

        If reading > 10 ^ ((numformat And &H7) + 1) Or reading < (10 ^ ((numformat And &H7) + 1)) * -1 Then '20120726 Added "^" for 10 to the power of rather than bitwise AND
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Formats the reading with the decimal places in numformat, using the current culture. An
    ''' out-of-range reading is replaced by dashes of the same shape: &amp;H23 gives "---.--", with
    ''' n integer dashes, and the dot and decimal dashes appear only when the resolution is
    ''' non-zero.
    ''' </summary>
    Public Function formatreading(ByVal reading As Double, ByVal numformat As Integer) As String
        Dim integerdigits As String
        Dim resolndigits As String
        Dim locstring As String

        locstring = ""
        locstring = reading.ToString(dformToStringFormat(numformat))

        If validreading(reading, numformat) = False Then

            integerdigits = StrDup(numformat And &H7, "-")
            resolndigits = StrDup((numformat And &HF0) \ 16, "-")
            locstring = integerdigits
            If resolndigits <> "" Then locstring = locstring & "." & resolndigits

        End If
        Return locstring

    End Function
    '-------------------------------------------------------------
    Public Sub drawHeaderUserLoggedIn(ByRef g As Graphics, Optional ByVal update_headerinfowidth As Boolean = True)
        ' Draws the user segment of the header at headerinfowidth. The 22-pixel strip is in the
        ' success colour when a user is logged in or member 2's PIN equals users.disablingpin, and
        ' in the warning colour otherwise; a 14 by 20 icon is cut from row 40 or row 20 of the
        ' icon sheet. With update_headerinfowidth the cursor moves 4 before the icon and 18 after,
        ' 22 in all: starting at 100, the strip covers 100 to 122, the icon sits at 104 and the
        ' cursor ends at 122.
        Dim src As Rectangle
        Dim dst As Rectangle
        Dim ypos As Integer
        Dim enginner_pin As Boolean

        enginner_pin = False
        ' member(2) is read only when the list has more than two entries, so a short list cannot
        ' cause an index error here.
        If users.member.Count > 2 Then
            If users.member(2).pin = users.disablingpin Then enginner_pin = True
        End If
        If users.loggedin <> 0 Or enginner_pin Then
            g.FillRectangle(New SolidBrush(COLOUR_HEADER_SUCCESS), headerinfowidth, 0, 22, headerheight)
            If update_headerinfowidth Then headerinfowidth = headerinfowidth + 4
            ypos = 40
        Else
            g.FillRectangle(New SolidBrush(COLOUR_HEADER_WARNING), headerinfowidth, 0, 22, headerheight)
            If update_headerinfowidth Then headerinfowidth = headerinfowidth + 4
            ypos = 20
        End If
        src = New Rectangle(0, ypos, 14, 20)
        dst = New Rectangle(headerinfowidth, 10, 14, 20)
        g.DrawImage(My.Resources.Resources.bm_usericons, dst, src, GraphicsUnit.Pixel)
        If update_headerinfowidth Then headerinfowidth = headerinfowidth + 18

    End Sub

    ''' <summary>
    ''' Redraws the user segment at a fixed position without touching headerinfowidth. The strip
    ''' starts at x 4, and the 14 by 20 icon, from row 20 when nobody is logged in and row 40
    ''' otherwise, is drawn at (8, 10).
    ''' </summary>
    Public Sub redrawHeaderUserLoggedIn(ByRef g As Graphics)
        Dim src As Rectangle
        Dim dst As Rectangle
        Dim ypos As Integer
        If users.loggedin = USER_NOTLOGGEDIN Then
            g.FillRectangle(New SolidBrush(COLOUR_HEADER_WARNING), 4, 0, 22, headerheight)
            ypos = 20
        Else
            g.FillRectangle(New SolidBrush(COLOUR_HEADER_SUCCESS), 4, 0, 22, headerheight)
            ypos = 40
        End If
        dst = New Rectangle(0, ypos, 14, 20)
        src = New Rectangle(8, 10, 14, 20)
        g.DrawImage(My.Resources.Resources.bm_usericons, src, dst, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Draws the 120-pixel temperature segment at headerinfowidth and advances the cursor by
    ''' exactly 120 (8 + 12 + 18 + 38 + 44) across the status icon, the animated state icon, the set
    ''' point and the measured temperature. The status is recalculated only when config.temp.mode is
    ''' non-zero; otherwise it is forced to disabled, which falls into the danger colour.
    ''' </summary>
    Public Sub drawHeaderPeltierData(ByRef g As Graphics)
        ' Static, so it keeps its value between calls; it drives a four-frame animation through
        ' icons 1 to 4 while the controller is unstable.
        Static cnt As Integer

        If config.temp.mode <> 0 Then
            tec.teccontrol.calcstatus()
        Else
            tec.teccontrol.status = tec.classteccontrol.statuses.disabled
        End If
        Dim colour As SolidBrush
        Dim locindex As Integer
        ' locindex picks the icon column that matches the background: 2 for stable, 1 for not
        ' ready, starting up or unstable, and 0 for everything else.
        If tec.teccontrol.status = tec.classteccontrol.statuses.stable Then
            colour = New SolidBrush(colourandconnect.COLOUR_HEADER_SUCCESS)
            locindex = 2
        ElseIf tec.teccontrol.status = tec.classteccontrol.statuses.notready Or tec.teccontrol.status = tec.classteccontrol.statuses.startingup Or tec.teccontrol.status = tec.classteccontrol.statuses.unstable Then
            colour = New SolidBrush(colourandconnect.COLOUR_HEADER_WARNING)
            locindex = 1
        Else
            colour = New SolidBrush(colourandconnect.COLOUR_HEADER_DANGER)
            locindex = 0
        End If
        g.FillRectangle(colour, headerinfowidth, 0, 120, headerheight)
        headerinfowidth = headerinfowidth + 8
        g.DrawImage(bm_peltiericons(0, locindex), headerinfowidth, 10)
        headerinfowidth = headerinfowidth + 12
        Dim m As Integer
        ' State icon row: 5 for stable, 6 for not ready, starting up or an error, and 1 to 4 in
        ' turn while unstable; any other status leaves m at 0, the same row as the first icon.
        Select Case tec.teccontrol.status
            Case tec.classteccontrol.statuses.stable
                m = 5
            Case tec.classteccontrol.statuses.notready, tec.classteccontrol.statuses.startingup, tec.classteccontrol.statuses.errorprobes, tec.classteccontrol.statuses.errorcomms
                m = 6
            Case tec.classteccontrol.statuses.unstable
                If cnt = 0 Then
                    m = 1
                ElseIf cnt = 1 Then
                    m = 2
                ElseIf cnt = 2 Then
                    m = 3
                Else
                    m = 4
                End If
                cnt += 1 : If cnt > 3 Then cnt = 0
        End Select
        g.DrawImage(bm_peltiericons(m, locindex), headerinfowidth, 10)
        headerinfowidth = headerinfowidth + 18
        Dim locstr As String = "--.-"
        If Not methods Is Nothing Then
            ' The set point is shown only while methods.selected is a valid index; otherwise
            ' "--.-" stays.
            If methods.selected < methods.items.Count Then locstr = tec.teccontrol.setpoint.ToString("0.0")
        End If
        g.DrawString(locstr, stdsmallnarrowfont, stdbrush, headerinfowidth, 10)
        headerinfowidth = headerinfowidth + 38
        locstr = "-.-"
        ' -99.0 is the value this code treats as no reading for temperature channel 4, and it is
        ' shown as "-.-".
        If tec.teccontrol.tempdegc(4) <> -99.0 Then locstr = tec.teccontrol.tempdegc(4).ToString("0.0")
        g.DrawString(locstr, stdsmallnarrowfont, stdbrush, headerinfowidth, 10)
        headerinfowidth = headerinfowidth + 44

    End Sub


    ''' <summary>
    ''' Draws the clock segment as HH:mm. The background is filled C_Left (60) pixels wide, the text
    ''' starts 8 pixels in, and the cursor advances 56 in total.
    ''' </summary>
    Public Sub drawHeaderTime(ByRef g As Graphics, ByVal backcolour As Color)
        Dim locstr As String
        Dim stringsize As SizeF
        Dim locdatetime As Date = Now
        Dim bitmapwidth As Integer = headerinfobitmap.Width

        locstr = locdatetime.Hour.ToString("00") & ":" & locdatetime.Minute.ToString("00")

        stringsize = g.MeasureString(locstr, stdsmallnarrowfont)
        g.FillRectangle(New SolidBrush(backcolour), headerinfowidth, 0, C_Left, headerheight) '20120215
        headerinfowidth = headerinfowidth + 8
        g.DrawString(locstr, stdsmallnarrowfont, stdbrush, headerinfowidth, 10) '20120215amended
        headerinfowidth = headerinfowidth + 48
    End Sub


    ''' <summary>
    ''' Builds a string from arrayofbytes(startpos) through arrayofbytes(endpos) inclusive, one
    ''' character per byte through Chr, with endpos clamped to the last index. Example: a 10-byte
    ''' array with 2 and 20 gives bytes 2 to 9, eight characters. A startpos past endpos gives "".
    ''' </summary>
    Public Function convertarrayofbytestostring(ByRef arrayofbytes() As Byte, ByVal startpos As Integer, ByVal endpos As Integer) As String
        Dim locstring As String
        Dim i As Integer

        locstring = ""
        If endpos >= UBound(arrayofbytes) Then endpos = UBound(arrayofbytes)
        For i = startpos To endpos
            locstring = locstring & Chr(arrayofbytes(i))
        Next
        Return locstring
    End Function
    '-------------------------------------------------------------
    Public Function calcdform(ByVal dform As Integer) As Integer
        ' Works out a display format for optics.result.reading. The method's resolution shifts
        ' digits between the integer and decimal parts, and a non-negative reading gets one extra
        ' integer digit and the sign bit. Decimals are then traded for integer digits until the
        ' reading lies below 10^intdig minus half the last decimal step. Example: &H23 with
        ' resolution 1 and reading 1234.5 gives 4 integer digits, 2 decimals and the sign bit,
        ' &H2C; reading 99999.9 needs 5 integer digits and 1 decimal, &H1D.
        Dim intdig As Integer
        Dim resoldig As Integer
        Dim signdigit As Integer
        Dim intdigorig As Integer
        Dim resoldiginit As Integer
        Dim bsnumberrange As Double

        intdig = dform And &H7 '0..7 Integer digits
        signdigit = dform And &H8
        resoldig = (dform And &HF0) >> 4 '0..15Resolution digits


        ' With method resolution 1 nothing changes; resolution 2 moves one digit from the integer
        ' part to the decimal part, and resolution 0 moves one the other way.
        intdig = intdig + (1 - methods.items(methods.selected).resol)
        resoldig = resoldig + (methods.items(methods.selected).resol - 1)

        If optics.result.reading >= 0 Then
            intdig = intdig + 1
            signdigit = &H8
        ElseIf optics.result.reading < 0 And optics.result.reading > -1 And resoldig = 5 Then
            resoldig = resoldig - 1
        End If
        intdigorig = intdig
        resoldiginit = resoldig
        Dim bsnumvalid As Integer = 0
        Do While bsnumvalid = 0
            bsnumberrange = 10 ^ intdig
            ' 5 / 10^(resoldig + 1) is half the last decimal step, so bsnumberrange is the
            ' smallest value that rounds up to 10^intdig; intdig 4 and resoldig 2 give 9999.995.
            bsnumberrange = bsnumberrange - (5 / 10 ^ (resoldig + 1))
            If Math.Abs(optics.result.reading) >= bsnumberrange Then
                If resoldig > 0 Then
                    resoldig = resoldig - 1
                    intdig = intdig + 1
                Else
                    ' With no decimals left to trade, the loop stops and restores the digit counts
                    ' from before the loop.
                    bsnumvalid = -1
                    intdig = intdigorig
                    resoldig = resoldiginit
                End If
            Else
                bsnumvalid = -1
            End If
        Loop
        resoldig = resoldig << 4
        Dim locdform As Integer = intdig Or signdigit Or resoldig
        Return locdform

    End Function
    '-------------------------------------------------------------
    Public Sub updatereadresponse()
        ' Maps the response setting to an averaging count: 2 gives 90, 1 gives 45 and anything
        ' else gives 6. The count is stored in optics.Av and passed to polsensor.sendAv.
        If config.read.response = 2 Then '20120110amended
            optics.Av = 90
        ElseIf config.read.response = 1 Then
            optics.Av = 45
        Else
            optics.Av = 6
        End If
        polsensor.sendAv(optics.Av)
    End Sub
    '-------------------------------------------------------------

    Public Sub drawPolBufBar(ByVal peakav As Integer, ByRef bsprogressbar As BSVertProgressBar) 'reenable function 1204
        bsprogressbar.value = polsensor.pol.polbufperfull

    End Sub

    '-------------------------------------------------------------

    Public Sub variabledisplay(ByVal tf As Double, ByVal dform As Integer, ByRef outputstr As String) '20120215moved out of instrument code library
        ' Builds a fixed-width string from tf digit by digit, without .NET formatting. dform bits
        ' 0 to 2 give the integer digits (clamped to 1 to 6) and bits 4 to 6 the decimal places,
        ' and a clear bit 3 adds a leading sign column; leading zeros become spaces except in the
        ' units place. Example: 12.345 with &H23 rounds to 12.35 and gives "  12.35", made of a
        ' blank sign column, a blank hundreds digit, then 12.35. A value too large for the integer
        ' digits prints all dashes in the same shape.
        Dim j As Integer
        Dim k As Double
        Dim i As Integer
        Dim output(100) As Byte
        Dim len As Integer
        Dim sign As Integer
        Dim integerdigits As Integer
        Dim resoldigits As Integer

        len = 0
        ' Bit 7 is cleared here because it is used below as a marker that a significant digit has
        ' been written.
        dform = dform And &H7F
        integerdigits = dform And &H7
        If integerdigits > 6 Then
            integerdigits = 6
        ElseIf integerdigits = 0 Then
            integerdigits = 1
        End If
        resoldigits = (dform And &H70) / 16
        If tf < 0 Then
            sign = 1
            tf = tf * -1
        Else
            sign = 0
        End If
        j = 0
        ' Adds half of the last decimal step so the digit loop, which truncates, produces a
        ' rounded result; for two decimals that is 0.005.
        k = 0.5
        Do While j < resoldigits
            k = k / 10
            j = j + 1
        Loop
        tf = tf + k
        ' A negative value that rounds to zero loses its minus sign, so -0.001 with two decimals
        ' prints as 0.00 with no "-".
        If sign = 1 And tf < k * 2 Then
            sign = 0
        End If
        j = 1
        ' k ends as 10^integerdigits, the first value that no longer fits; 1000 for three digits.
        k = 10
        Do While j < integerdigits
            k = k * 10
            j = j + 1
        Loop
        If (dform And &H8) = 0 Then
            If sign = 0 Then
                output(len) = &H20
            Else
                output(len) = &H2D
            End If
            len = len + 1
        End If
        If tf >= k Then
            j = 1
            Do
                output(len) = &H2D
                len = len + 1
                j = j + 1
            Loop Until j = integerdigits + 1
            If resoldigits <> 0 Then
                output(len) = &H2E
                len = len + 1
                j = 1
                Do
                    output(len) = &H2D
                    len = len + 1
                    j = j + 1
                Loop Until j = resoldigits + 1
            End If
        Else
            j = 1
            Do
                k = k / 10
                If tf < k Then
                    ' -(j = integerdigits) turns True (-1) into 1, so the units place always
                    ' prints 0. Earlier places print 0 only once bit 7 (SOFTTICK's value) has been
                    ' set by a non-zero digit, and a space before that.
                    If (-(j = integerdigits) Or (dform And SOFTTICK)) Then
                        output(len) = &H30
                    Else
                        output(len) = &H20
                    End If
                    len = len + 1
                Else
                    ' Adding 48 before Fix gives the ASCII code of the digit; the digit's value
                    ' times k is then taken off tf.
                    i = Fix(tf / k + 48)
                    output(len) = CByte(i)
                    len = len + 1
                    tf = tf - ((i - &H30) * k)
                    dform = dform Or &H80
                End If
                j = j + 1
            Loop Until j = integerdigits + 1
            If resoldigits <> 0 Then
                output(len) = &H2E
                len = len + 1
                j = 1
                Do
                    tf = tf * 10
                    i = Fix(tf + &H30)
                    output(len) = CByte(i)
                    len = len + 1
                    ' tf - i + &H30 removes the digit just written, leaving the remaining fraction
                    ' for the next decimal place.
                    tf = tf - i + &H30
                    j = j + 1
                Loop Until j = resoldigits + 1
            End If
        End If
        output(len) = 0
        len = len + 1
        outputstr = ""
        ' The loop stops before the terminating zero byte, so the string holds exactly the
        ' characters written.
        For i = 0 To len - 2
            outputstr = outputstr & Chr(output(i))
        Next
    End Sub
    '----------------------------------------------------------------
    Private Function isonlynumbers(ByVal data As String) As Boolean
        ' True when every character is one of 0 to 9; an empty string also returns True.
        Dim i As Integer
        Dim datachars As String
        Dim charinstring As Boolean

        charinstring = False
        If data <> "" Then
            datachars = "0123456789"
            For i = 0 To data.Length - 1
                If datachars.Contains(data.Substring(i, 1)) = False Then charinstring = True
            Next
            Return Not charinstring
        Else
            Return True
        End If

    End Function
    ''20120720
    Public Function convertdatestrtodate(ByVal datestr As String, ByRef datevalue As Date) As Boolean
        ' Parses "dd/mm/yy HH:mm" (14 characters) or "dd/mm/yy HH:mm:ss" (17) by fixed positions:
        ' day at 0-1, month at 3-4, year at 6-7 taken as 2000 + yy, hour at 9-10, minute at 12-13
        ' and seconds at 15-16. Separators are not checked. Other lengths return False, and an
        ' out-of-range field such as month 13 throws inside the Try and returns False. When the
        ' length matches but a field is not all digits, datevalue is left unchanged and True is
        ' still returned.
        Dim locdate As Date


        Try
            If datestr.Length = "dd/mm/yy HH:mm".Length Then
                If isonlynumbers(datestr.Substring(6, 2)) And isonlynumbers(datestr.Substring(3, 2)) And isonlynumbers(datestr.Substring(0, 2)) And isonlynumbers(datestr.Substring(9, 2)) And isonlynumbers(datestr.Substring(12, 2)) Then
                    locdate = New Date(2000 + CInt(datestr.Substring(6, 2)), CInt(datestr.Substring(3, 2)), CInt(datestr.Substring(0, 2)), CInt(datestr.Substring(9, 2)), CInt(datestr.Substring(12, 2)), 0)
                    datevalue = locdate
                End If
                Return True
            ElseIf datestr.Length = "dd/mm/yy HH:mm:ss".Length Then
                If isonlynumbers(datestr.Substring(6, 2)) And isonlynumbers(datestr.Substring(3, 2)) And isonlynumbers(datestr.Substring(0, 2)) And isonlynumbers(datestr.Substring(9, 2)) And isonlynumbers(datestr.Substring(12, 2)) Then
                    locdate = New Date(2000 + CInt(datestr.Substring(6, 2)), CInt(datestr.Substring(3, 2)), CInt(datestr.Substring(0, 2)), CInt(datestr.Substring(9, 2)), CInt(datestr.Substring(12, 2)), CInt(datestr.Substring(15, 2)))
                    datevalue = locdate
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Normalises a padded number by skipping leading spaces, keeping one minus sign and skipping
    ''' any spaces between the sign and the digits. Example: "  -  12.3" becomes "-12.3" and "   7"
    ''' becomes "7". The input must contain a non-space character, since the scans stop only on one.
    ''' </summary>
    Public Function reformatbsnumberstring(ByVal indata As String) As String
        Dim locsign As String
        Dim i As Integer

        i = 0
        locsign = ""
        Do While indata.Substring(i, 1) = " "
            i = i + 1
        Loop
        If indata.Substring(i, 1) = "-" Then
            locsign = "-"
            i = i + 1
        End If
        indata = indata.Substring(i)
        i = 0
        Do While indata.Substring(i, 1) = " "
            i = i + 1
        Loop
        Return locsign & indata.Substring(i)

    End Function
    '-------------------------------------------------------------
    Public Function comportwaitforbyte(ByRef comport As IO.Ports.SerialPort) As Boolean
        ' Waits up to one second, polling every 50 ms, and returns whether at least one byte is
        ' waiting; nothing is read from the port.
        Dim locendtime As Date

        locendtime = Now.AddSeconds(1)
        While comport.BytesToRead = 0 And Now < locendtime
            Thread.Sleep(50)
        End While
        Return comport.BytesToRead > 0
    End Function
    '-------------------------------------------------------------
    Public Sub backuprestoresettings()
        ' Menu loop over the subfolders of dbPath, each one a named backup, with "Create new..."
        ' as the last entry. Creating copies the live files into a new folder; picking a backup
        ' offers restore or delete, each confirmed first. A restore replaces every live file
        ' except language.sdf and ends the loop, after which the instrument and calibration data
        ' are reloaded and the user is asked to power cycle. The loop repeats until the top list
        ' is quit.
        Dim locdirectoryinfo As DirectoryInfo
        Dim locdirectories() As DirectoryInfo
        Dim locdirectory_strings() As String
        Dim curpos As Integer
        Dim locactionpos As Integer
        Dim locfiles() As FileInfo
        Dim locdirectoryinfo1 As DirectoryInfo
        Dim locbackupname As String
        Dim locsourcedirectory As DirectoryInfo
        Dim locsourcedirectoryfiles() As FileInfo
        Dim locempty As FileInfo
        Dim locdirectoryinfo2 As DirectoryInfo
        Dim locdeldirectoryfiles() As FileInfo
        Dim locdeldirectoryFile As FileInfo
        Dim locrestored As Boolean

        locdirectoryinfo = New IO.DirectoryInfo(dbPath)
        locrestored = False
        locbackupname = ""

        Do

            locdirectories = locdirectoryinfo.GetDirectories
            Dim myoptions As String = ""
            For Each locdirectory As DirectoryInfo In locdirectories
                myoptions = myoptions & locdirectory.Name & vbTab
            Next
            myoptions = myoptions & "Create new..."
            ' The names are joined with tabs and split again so that "Create new..." is always the
            ' last entry; its index, Count - 1, identifies it below.
            locdirectory_strings = myoptions.Split(vbTab)
            curpos = 0
            alist.autolistfromarray(curpos, "Backup / Restore Settings", locdirectory_strings, False)

            If alist.action = classalist.actionresult.selected Then

                If curpos = locdirectory_strings.Count - 1 Then
                    'CREATE NEW
                    locfiles = locdirectoryinfo.GetFiles("*.*")
                    myoptions = ""
                    alphain.title = "Backup Name"
                    alphain.caption = "Name:"
                    ' The default name is the current time as yyMMdd-HHmmss, 13 characters, within
                    ' the 15-character limit.
                    alphain.text = Now.ToString("yyMMdd-HHmmss")
                    alphain.maxtextlen = 15
                    alphain.lcase = True
                    alphain.allowcase = False
                    alphain.showdialog()
                    If alphain.action = classalphain.alphainaction.enter Then
                        ' A name that already exists as a folder is refused with a message rather
                        ' than merged.
                        locdirectoryinfo1 = New IO.DirectoryInfo(locdirectoryinfo.FullName & alphain.text)
                        If locdirectoryinfo1.Exists = False Then
                            backupsettings(alphain.text)
                        Else
                            msgpopup.showdialog(lang.dialogs(9), "Backup already exists with this name.", "Quit,,,", 3, False, False, False, False, False)
                        End If
                    End If
                Else
                    locactionpos = 0
                    locbackupname = alist.items(curpos)
                    Dim tempstring_array() As String = New String() {"Restore from", "Delete backup"}
                    alist.autolistfromarray(locactionpos, locbackupname, tempstring_array, False)
                    If alist.action = classalist.actionresult.selected Then
                        ' The popup's soft keys are Quit, blank, Yes and No; a result of 4, the
                        ' SOFTC value, is the third key, Yes.
                        If msgpopup.showdialog(lang.dialogs(9), "Are you sure you want to " & tempstring_array(locactionpos).ToLower & " " & locbackupname & "?", "Quit,,Yes,No", 3, False, False, False, False, False) = 4 Then
                            If locactionpos = 0 Then
                                ' language.sdf is excluded from both the delete and the copy, so
                                ' the current language file survives a restore and a backup's copy
                                ' of it is never used.
                                locdeldirectoryfiles = locdirectoryinfo.GetFiles("*.*")
                                For Each locdeldirectoryFile In locdeldirectoryfiles
                                    If locdeldirectoryFile.Name <> "language.sdf" Then locdeldirectoryFile.Delete()
                                Next
                                locsourcedirectory = New IO.DirectoryInfo(dbPath & locdirectory_strings(curpos) & "\")
                                locsourcedirectoryfiles = locsourcedirectory.GetFiles()

                                For Each locempty In locsourcedirectoryfiles
                                    If locempty.Name <> "language.sdf" Then locempty.CopyTo(locdirectoryinfo.FullName & "\" & locempty.Name)
                                Next

                                ' Setting the quit action ends the outer loop straight after a
                                ' restore, so the reload below runs once.
                                alist.action = classalist.actionresult.quit
                                locrestored = True

                            Else
                                locdirectoryinfo2 = New IO.DirectoryInfo(dbPath & locbackupname)
                                locdeldirectoryfiles = locdirectoryinfo2.GetFiles("*.*")
                                For Each locdeldirectoryFile In locdeldirectoryfiles
                                    locdeldirectoryFile.Delete()
                                Next
                                locdirectoryinfo2.Delete()
                                syslog.add(classsyslog.types.sys, "Memory restoration deleted. (" & locbackupname & ")")
                            End If
                        End If
                    Else
                        ' Backing out of the restore/delete choice resets the action, so the outer
                        ' loop shows the backup list again instead of ending.
                        alist.action = classalist.actionresult.none
                    End If
                End If
            End If
        Loop Until alist.action = classalist.actionresult.quit

        If locrestored Then
            ' After a restore, the instrument settings and calibration are reloaded from the
            ' restored files and the calibration is sent to the sensor. The LED adjustment screen
            ' then runs with aimabsod 0.5 before the sensor settings are saved.
            instrument.load()
            optics.calib.load()
            polsensor.sendpolcalib()
            MenuServiceSettingsLEDAuto.aimabsod = 0.5
            MenuServiceSettingsLEDAuto.ShowDialog()
            polsensor.pol.savenv()
            syslog.add(classsyslog.types.sys, "Memory restored from backup. (" & locbackupname & ")")
            msgpopup.showdialog(lang.dialogs(9), "Settings restored.  Please restart instrument by unplugging and reconnecting the instrument to the power supply.", ",,,", 2, False, False, False, False, False)
        End If
    End Sub

    '-------------------------------------------------------------
    Public Sub backupsettings(ByVal backupname As String)
        ' Copies every top-level file of dbPath into a new subfolder named backupname; subfolders,
        ' and so earlier backups, are not copied. CopyTo without overwrite throws if a file
        ' already exists, which backuprestoresettings avoids by refusing names that already exist.
        Dim locdirectoryinfo As DirectoryInfo

        locdirectoryinfo = New IO.DirectoryInfo(dbPath)
        Dim locfiles() As FileInfo


        Dim locfile As FileInfo
        locfiles = locdirectoryinfo.GetFiles("*.*")

        'Create New
        locdirectoryinfo.CreateSubdirectory(backupname)
        For Each locfile In locfiles
            locfile.CopyTo(locdirectoryinfo.FullName & backupname & "\" & locfile.Name)
        Next
    End Sub

    '-------------------------------------------------------------
    Public Function GetIPv4Address() As String
        ' Resolves this host's addresses and returns the last IPv4 address in the list, or an
        ' empty string when there is none.
        Dim HostName As String = System.Net.Dns.GetHostName()
        Dim HostEntry As System.Net.IPHostEntry
        Dim Address As System.Net.IPAddress
        HostEntry = System.Net.Dns.GetHostEntry(HostName)
        GetIPv4Address = String.Empty

        'typically HostEntry.AddressList will contain both IPV4 and IPV6 addresses. Look for the IPV4 address.

        For Each Address In HostEntry.AddressList
            If Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                GetIPv4Address = Address.ToString()
            End If
        Next

    End Function
    '-------------------------------------------------------------
    Public Function EthernetConnected() As Boolean

        ' Treats the loopback address as the only sign of no network; any other result from
        ' GetIPv4Address counts as connected.
        Dim desktopip As String = "127.0.0.1"
        If GetIPv4Address() = desktopip Then
            Return False
        Else
            Return True
        End If
    End Function
    '-------------------------------------------------------------
    Private Sub tcpservertimercheckconnection_Tick() Handles tcpservertimercheckconnection.Tick

        ' Polled every 500 ms. A pending connection is accepted only while no client is held, so
        ' one client is served at a time and later ones wait in the listener queue.
        If tcpserver.Pending And IsNothing(mytcpclient) Then
            mytcpclient = tcpserver.AcceptTcpClient()
            mytcpstream = mytcpclient.GetStream()
        End If

    End Sub
    '-------------------------------------------------------------
    Private Sub tcpservertimertimeout_Tick() Handles tcpservertimertimeout.Tick
        ' Fires after 10 seconds without a read or write and drops the current client, which lets
        ' the connection poll accept the next one; it then disables itself until the next activity
        ' arms it again.
        If Not IsNothing(mytcpclient) Then
            mytcpstream.Close()
            mytcpstream = Nothing
            mytcpclient.Close()
            mytcpclient = Nothing
        End If
        tcpservertimertimeout.Enabled = False
    End Sub
    '-------------------------------------------------------------
    Public Function TCPServerStart() As Boolean
        ' Listens on port 23 at the address returned by GetIPv4Address; if that address is empty
        ' or invalid, Parse throws and False is returned. The timeout timer starts disabled and is
        ' first armed by a read or write.
        Dim portno As Integer = 23

        Try
            Dim ipAddress As Net.IPAddress = Net.IPAddress.Parse(GetIPv4Address())
            tcpserver = New TcpListener(ipAddress, portno)
            tcpserver.Start()
            tcpservertimercheckconnection.Interval = 500
            tcpservertimercheckconnection.Enabled = True
            tcpservertimertimeout.Interval = 10000
            tcpservertimertimeout.Enabled = False
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    '-------------------------------------------------------------
    Public Function TCPServerStop() As Boolean

        ' Stops listening and the connection poll; a client already accepted keeps its stream
        ' until the timeout timer closes it.
        If Not IsNothing(tcpserver) Then
            tcpserver.Stop()
            tcpserver = Nothing
            tcpservertimercheckconnection.Enabled = False
        End If

    End Function
    '-------------------------------------------------------------
    Public Function TCPDataAvailable() As Boolean

        ' Returns False when no stream is held; otherwise it reports DataAvailable without
        ' blocking.
        If IsNothing(mytcpstream) Then
            Return False
        Else
            Try
                Return mytcpstream.DataAvailable
            Catch ex As NullReferenceException
                Return False
            End Try
        End If

    End Function
    '-------------------------------------------------------------
    Public Function TCPReadData() As String
        ' Reads whatever has arrived, up to 2049 bytes, in a single Read call and returns "" when
        ' nothing was available, so a message split across packets can take several calls.
        Dim bytesread As Integer
        ' buffer(2048) holds 2049 bytes. Bytes read are decoded as ASCII and written back to the
        ' client.
        Dim buffer(2048) As Byte
        Dim locdataread As String

        locdataread = ""
        If TCPDataAvailable() Then
            bytesread = mytcpstream.Read(buffer, 0, buffer.Length)
            If bytesread <> 0 Then
                locdataread = Text.Encoding.ASCII.GetString(buffer, 0, bytesread)
                mytcpstream.Write(buffer, 0, bytesread)
            End If
        End If
        ' Switching the timer off and on restarts its 10-second countdown, so every call counts as
        ' activity even when nothing was read.
        tcpservertimertimeout.Enabled = False
        tcpservertimertimeout.Enabled = True
        Return locdataread

    End Function
    '-------------------------------------------------------------
    Public Function TCPReadByte() As Byte
        ' Busy-waits until a byte is available and then returns it; it needs a connected client,
        ' because mytcpstream is used without a Nothing check.
        Dim bytesread As Integer
        Dim buffer(1) As Byte
        Dim locdataread As String

        locdataread = ""
        Do While mytcpstream.DataAvailable = False
        Loop
        bytesread = mytcpstream.Read(buffer, 0, 1)
        tcpservertimertimeout.Enabled = False
        tcpservertimertimeout.Enabled = True
        Return buffer(0)

    End Function
    '-------------------------------------------------------------
    Public Sub TCPWrite(ByVal outstring As String)
        ' Uses ASCII encoding, so characters above 127 are sent as '?'. Any exception, for example
        ' when no client is connected, is swallowed, and the idle timeout is restarted either way.
        Dim buffer() As Byte = Text.Encoding.ASCII.GetBytes(outstring)

        Try
            mytcpstream.Write(buffer, 0, buffer.Length)
        Catch ex As Exception

        End Try
        tcpservertimertimeout.Enabled = False
        tcpservertimertimeout.Enabled = True

    End Sub
    '-------------------------------------------------------------
    Public Sub TCPWriteLine(ByVal outstring As String)

        ' Adds CR LF and sends the result through TCPWrite.
        Try

            TCPWrite(outstring & vbCrLf)
        Catch ex As Exception

        End Try

    End Sub
    '-------------------------------------------------------------
    Public Sub drawprogress(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, ByVal text As String, Optional ByVal titletext As String = "")
        ' Composes the progress panel on a new off-screen bitmap the size of picprogress, then
        ' assigns it and refreshes, so the control changes in one step. The icon is drawn at x -4,
        ' the background from x 69 to the right edge, a one-pixel border, the title at (70, 10)
        ' and the text at (70, 40). An empty titletext falls back to lang.names(120), and the text
        ' uses the small font unless stdfont is not the Western face, in which case stdfont is
        ' used.
        Dim g As Drawing.Graphics
        Dim bm As New Drawing.Bitmap(picprogress.Width, picprogress.Height)
        Dim locfont As Font

        g = System.Drawing.Graphics.FromImage(bm)
        If titletext = "" Then titletext = lang.names(120)
        g.DrawImage(picboxIcon.Image, -4, 0)
        g.FillRectangle(New SolidBrush(backgroundcolour), 69, 0, picprogress.Width - 69, picprogress.Height)
        g.DrawRectangle(stdpen, 0, 0, picprogress.Width - 1, picprogress.Height - 1)
        g.DrawString(titletext, stdfont, New SolidBrush(Color.Black), 70, 10)
        locfont = stdsmallfont
        If stdfont.Name <> stdwestfontface Then locfont = stdfont
        g.DrawString(text, locfont, New SolidBrush(Color.Black), 70, 40)
        picprogress.Image = bm
        picprogress.Refresh()
        g.Dispose()

    End Sub
    ''' <summary>
    ''' Asks for a set temperature for methodtoedit within config.service's minimum and maximum,
    ''' rounds it to one decimal and clamps it again, since rounding can move the value a tenth past
    ''' a limit. Nothing changes if the entry is not confirmed.
    ''' </summary>
    Public Sub selectsettemp()
        numin.showdialoglimitedrange(lang.names(52), lang.names(101), methodtoedit.settemp, 18, "", classnumin.states.positive, classnumin.states.positive, config.service.mincontroltemp, config.service.maxcontroltemp, False)
        If numin.action = classnumin.actionresults.entered Then
            methodtoedit.settemp = Math.Round(numin.value, 1)
            If methodtoedit.settemp > config.service.maxcontroltemp Then
                methodtoedit.settemp = config.service.maxcontroltemp
            ElseIf methodtoedit.settemp < config.service.mincontroltemp Then
                methodtoedit.settemp = config.service.mincontroltemp
            End If
        End If
    End Sub
    '-------------------------------------------------------------
    Public Sub editStringList(ByVal title As String, ByRef stringlist As String, ByVal maxnoitems As Integer, Optional ByVal note As String = "", Optional ByVal allowcase As Boolean = True, Optional ByVal lowercase As Boolean = False, Optional ByVal maxtextlen As Integer = 16) '20120315created new function - covers common coding
        ' Edits a tab-separated list through list and text-entry screens. The entry
        ' lang.values(35) is shown first, and only while the list has fewer than maxnoitems items;
        ' picking it adds a new item. Picking an existing item offers edit (first choice) or
        ' delete (second). The list is rebuilt with tabs when the user quits; "none" on input
        ' means an empty list, and an empty list comes back as "".
        Dim locoptions As String
        Dim locarray As New List(Of String) 'This is to have a list with no limits
        Dim locstring() As String
        Dim locpos As Integer
        Dim locselectedpos As Integer
        Dim loccurpos As Integer

        locoptions = ""
        locarray = New List(Of String)
        locstring = stringlist.Split(vbTab)

        alphain.caption = title & ":"
        alphain.allowcase = allowcase
        alphain.note = note
        alphain.maxtextlen = maxtextlen
        If stringlist <> "none" Then locarray.AddRange(locstring)

        Do
            locoptions = ""
            If locarray.Count < maxnoitems Then locoptions = lang.values(35) & vbTab
            For loccurpos = 0 To locarray.Count - 1
                locoptions = locoptions & locarray(loccurpos) & vbTab
            Next
            locoptions = locoptions.TrimEnd(vbTab)
            alist.showdialog(title, locoptions)

            If alist.action = classalist.actionresult.selected Then
                If alist.items(alist.curpos).ToString = lang.values(35) Then
                    alphain.title = lang.values(35) : alphain.lcase = lowercase : alphain.text = ""
                    If alphain.showdialog = DialogResult.OK Then locarray.Add(alphain.text)
                Else
                    For loccurpos = 0 To alist.items.Count - 1
                        ' Items are matched by text, so with duplicate entries the first match is
                        ' the one edited or deleted.
                        If alist.items(alist.curpos).ToString = locarray(loccurpos) Then
                            locselectedpos = loccurpos : Exit For
                        End If
                    Next

                    'CONTROL WHETHER TO EDIT OR DELETE ITEM
                    If alist.showdialog(alist.items(alist.curpos), lang.names(60) & vbTab & lang.names(61)) = DialogResult.OK Then
                        If alist.curpos = 0 Then
                            alphain.title = lang.names(60) : alphain.lcase = lowercase : alphain.text = locarray(locselectedpos)
                            If alphain.showdialog = DialogResult.OK Then locarray(locselectedpos) = alphain.text
                        Else
                            locarray.RemoveAt(locselectedpos)
                        End If
                        ' Resetting the action keeps the loop running after an edit or delete.
                        alist.action = classalist.actionresult.none
                    End If
                End If
            End If
        Loop Until alist.action = classalist.actionresult.quit
        stringlist = ""
        For locpos = 0 To locarray.Count - 1
            stringlist = stringlist & locarray(locpos) & vbTab
        Next
        stringlist = stringlist.TrimEnd(vbTab)

    End Sub
    '-------------------------------------------------------------

    Public Function format24coldata(ByVal parameter As String, ByVal value As String, ByVal parameterpos As Integer, ByVal valuepos As Integer) As String
        ' Lays out one parameter/value pair for a 24-column printout, with the parameter indented
        ' by parameterpos and the value starting at valuepos. If the parameter reaches valuepos or
        ' runs past column 24, or the value would run past column 24, the value moves to the next
        ' line, right-aligned to 24 columns. A value longer than 24 is split into its first 21
        ' characters plus "..." and the rest on a further line. Example: "Mean", 2, 12 and "12.34"
        ' give "  Mean      12.34" plus a literal \r\n for sendstringtoprinter to expand.
        Dim locstring As String
        Dim wraptovaluepos As Boolean

        locstring = ""
        wraptovaluepos = False

        locstring = StrDup(parameterpos, " ")
        If parameter.Length + parameterpos > 24 Then
            parameter = parameter.Substring(0, Math.Min(24, parameter.Length))
            wraptovaluepos = True
        End If

        If wraptovaluepos = False Then
            If parameterpos + parameter.Length > valuepos Then wraptovaluepos = True
        End If
        If wraptovaluepos = False Then
            If valuepos + value.Length > 24 Then wraptovaluepos = True
        End If
        locstring = locstring & parameter
        If wraptovaluepos = True Then
            locstring = locstring & "\r\n"
            If value.Length > 24 Then
                locstring = locstring & value.Substring(0, 21) & "...\r\n"
                locstring = locstring & value.Substring(21)
                value = ""
            Else
                locstring = locstring & StrDup(24 - value.Length, " ")
            End If
        Else
            locstring = locstring & StrDup(valuepos - locstring.Length, " ")
        End If
        locstring = locstring & value
        locstring = locstring & "\r\n"
        Return locstring

    End Function
    '-----------------------------------------------------------------------
    Public Function login(ByVal requiredright As classusers.enumrights, Optional ByVal title As String = "") As Boolean
        ' Returns True straight away if the current user already holds requiredright. For
        ' CHANGEPROD, a PIN on member 2 or member 4 equal to disablingpin() logs that member in
        ' without a prompt, member 2 being checked first; for SETUP only member 2 is checked.
        ' Otherwise the user is asked to log in. A login without the right shows a message, and
        ' any failure restores the previously logged-in user.
        Dim locloginok As Boolean
        Dim loclastuserid As Integer

        locloginok = False
        loclastuserid = users.loggedin
        If users.member(users.loggedin).rights And requiredright Then Return True
        If title = "" Then title = lang.titles(1)
        Dim diabling_pass As Boolean = False
        If requiredright = classusers.enumrights.CHANGEPROD Then
            If users.loggedin > 0 Then
                If users.member(users.loggedin).rights And requiredright Then
                    locloginok = True
                    diabling_pass = True
                End If
            End If

            If Not diabling_pass Then
                If users.member(2).pin = disablingpin() Then
                    locloginok = True
                    users.loggedin = 2
                    diabling_pass = True
                ElseIf users.member(4).pin = disablingpin() Then
                    locloginok = True
                    users.loggedin = 4
                    diabling_pass = True
                End If
            End If
        Else
            If requiredright = classusers.enumrights.SETUP Then
                If users.member(2).pin = disablingpin() Then
                    locloginok = True
                    users.loggedin = 2
                    diabling_pass = True
                End If
            End If
        End If

        If locloginok = False Then
            diabling_pass = users.login(title, COLOUR_HEADER_DANGER, lang.names(160) & ":")
            If diabling_pass Then
                If users.member(users.loggedin).rights And requiredright Then
                    diabling_pass = True
                Else
                    'set user level too low
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogs(128) & lang.dialogs(129), lang.keyrefs(1) & ",,,", 2, False, False, False, False, False)
                    diabling_pass = False
                    users.loggedin = loclastuserid
                End If
            End If
            If diabling_pass = False Then users.loggedin = loclastuserid
        End If
        Return diabling_pass

    End Function

    '-------------------------------------------------------------
    Public Function configureserial(ByRef baud As Long, ByRef wordlen As Byte) As Boolean
        ' Lets the user pick a baud rate from the four entries lang.values(29) to (32), starting
        ' on the entry that matches baud or on the first one. It then offers a word length from
        ' the two entries starting at lang.values(33), written straight into wordlen. baud is
        ' updated as soon as a rate is chosen, so quitting the word length list returns False with
        ' the new baud already set.
        Dim optionsindex As Integer
        Dim baudoptions() As String
        Dim baudindex As Integer

        Dim baudoptionsinternal(3) As String
        baudoptionsinternal(0) = lang.values(29)   '"1200"
        baudoptionsinternal(1) = lang.values(30)   '"2400"
        baudoptionsinternal(2) = lang.values(31)   '"4800"
        baudoptionsinternal(3) = lang.values(32)   '"9600"
        baudoptions = baudoptionsinternal

        optionsindex = -1
        For baudindex = 0 To UBound(baudoptions)
            ' Convert.ToInt32 requires these language entries to be plain digit strings, otherwise
            ' it throws.
            If Convert.ToInt32(baudoptions(baudindex)) = baud Then optionsindex = baudindex
        Next
        If optionsindex = -1 Then optionsindex = 0
        alist.autolist(optionsindex, menus.item(menus.curpos).name, 29, 4)
        If alist.action = classalist.actionresult.selected Then
            baud = Convert.ToInt32(lang.values(29 + optionsindex))
            alist.autolist(wordlen, menus.item(menus.curpos).name, 33, 2)
        End If
        Return alist.action = classalist.actionresult.selected

    End Function
    '-------------------------------------------------------------
    Public Sub drawVersionData(ByVal g As Graphics, ByVal y As Integer, ByVal caption As String, ByVal codeno As String, Optional ByVal version As String = "")
        ' Draws one version line. The caption goes at x 24 in stdfont, trimmed with "..." to 215
        ' pixels so it stops before the code column. The code number goes at x 225 in bold,
        ' trimmed to 247 pixels, and an optional version follows 10 pixels after the code.
        Dim smallfont As Font
        Dim codenofont As Font
        Dim locsize As SizeF

        smallfont = stdfont
        codenofont = stdfontbold

        trimstring(g, smallfont, caption, "...", screenwidth - 24 - 225 - 16)
        trimstring(g, codenofont, codeno, "...", screenwidth - 225 - 8)
        g.DrawString(caption, smallfont, colourandconnect.stdbrushblack, 24, y)

        g.DrawString(codeno, codenofont, colourandconnect.stdbrushblack, 225, y)

        If version <> "" Then
            locsize = g.MeasureString(codeno, codenofont)
            g.DrawString(version, smallfont, colourandconnect.stdbrushblack, 225 + locsize.Width + 10, y)

        End If

    End Sub
    ''' <summary>
    ''' Hashes the UTF-8 bytes of input with the given MD5 instance and returns them as lowercase
    ''' hex, two characters per byte, which makes 32 characters for MD5's 16-byte digest.
    ''' </summary>
    Public Function GetMd5Hash(ByVal md5Hash As MD5, ByVal input As String) As String

        Dim data As Byte()
        Dim dataLen As Integer
        data = md5Hash.ComputeHash(Text.Encoding.UTF8.GetBytes(input))
        dataLen = data.Length
        ' Create a new Stringbuilder to collect the bytes and create a string.
        Dim sBuilder As New StringBuilder()

        ' Loop through each byte of the hashed data and format each one as a hexadecimal string.
        For i As Integer = 0 To dataLen - 1
            sBuilder.Append(data(i).ToString("x2"))
        Next i

        ' Return the hexadecimal string.
        Return (sBuilder.ToString())

    End Function 'GetMd5Hash
    '============================================================================================================
End Module
