' Declares the managed entry points the application uses to reach native code. These are Windows
' CE system calls in CoreDll for time, event registration, input injection, window lookup and the
' performance counter, plus many hardware functions exported by the DLL whose path is held in HAL.
' Apart from MouseClick, which scales panel coordinates and sends a press and a release through
' mouse_event, the functions here have no managed body, so their behaviour lives in the native
' libraries. Arrays passed ByVal and parameters passed ByRef are how native code hands data back,
' so callers must allocate buffers before calling. A few public fields hold values shared across
' the program.
Imports System.Runtime.InteropServices
''' <summary>
''' Module members are shared and can be called without qualification anywhere in the project, so
''' these declarations act as global functions.
''' </summary>
Module Declare_RFM340_DLL

    ''' <summary>
    ''' Every DllImport that names HAL binds to this absolute path on the device. The library is
    ''' loaded when the first such function is called, so a wrong path only shows up then, as a
    ''' failure on that call rather than at startup.
    ''' </summary>
    Public Const HAL As String = "\SDMemory\PRILATEC\RFM340-DLL.DLL"
    ''' <summary>
    ''' Public module field, so a single value is visible to and shared by every part of the
    ''' program.
    ''' </summary>
    Public FPGAFilename As String

#Region "Declaration for GetSystem Call"

    ''' <summary>
    ''' Sequential layout keeps the eight 16-bit fields in declaration order, matching the native
    ''' SYSTEMTIME that GetSystemTime, SetSystemTime, RTC_Read and RTC_Write exchange by reference.
    ''' Reordering or retyping a field would shift every later value.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential)> _
    Structure SYSTEMTIME
        Dim Year As UInt16
        Dim Month As UInt16
        Dim DayOfWeek As UInt16
        Dim Day As UInt16
        Dim Hour As UInt16
        Dim Minute As UInt16
        Dim Second As UInt16
        ''' <summary>
        ''' Last of eight UInt16 fields, giving a 16-byte structure whose field offsets the native
        ''' side relies on.
        ''' </summary>
        Dim Milliseconds As UInt16
    End Structure

    ''' <summary>
    ''' The structure is passed by reference as a pointer, so the Win32 call fills the caller's
    ''' variable in place with the current time in UTC.
    ''' </summary>
    <DllImport("CoreDll.dll", CharSet:= CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Function GetSystemTime( _
        ByRef lpSystemTime As SYSTEMTIME) As UInt32
    End Function

    ''' <summary>
    ''' Sets the system clock from the structure, read as UTC. SetLastError lets
    ''' Marshal.GetLastWin32Error report the cause when the call fails.
    ''' </summary>
    <DllImport("CoreDll.dll", CharSet:= CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Function SetSystemTime( _
        ByRef lpSystemTime As SYSTEMTIME) As UInt32
    End Function

#End Region

#Region "Registry Stuff"
    ''' <summary>
    ''' Numeric control-line modes. Com_Open takes DTR and RTS as plain Integers, so these values
    ''' reach the native side unchanged.
    ''' </summary>
    Public Const DTR_CONTROL_DISABLE As Integer = 0
    Public Const DTR_CONTROL_ENABLE As Integer = 1
    Public Const DTR_CONTROL_HANDSHAKE As Integer = 2
    Public Const RTS_CONTROL_DISABLE As Integer = 0
    Public Const RTS_CONTROL_ENABLE As Integer = 1
    Public Const RTS_CONTROL_HANDSHAKE As Integer = 2
    ''' <summary>
    ''' Only RTS has a toggle mode with value 3; there is no DTR counterpart.
    ''' </summary>
    Public Const RTS_CONTROL_TOGGLE As Integer = 3

    ''' <summary>
    ''' Event codes for CeRunAppAtEvent's lWhichEvent. They are declared Long (64-bit) while that
    ''' parameter is Integer, so passing one involves an implicit narrowing conversion. Every value
    ''' here fits in an Integer.
    ''' </summary>
    Public Const NOTIFICATION_EVENT_NONE As Long = 0
    Public Const NOTIFICATION_EVENT_TIME_CHANGE As Long = 1
    Public Const NOTIFICATION_EVENT_SYNC_END As Long = 2
    Public Const NOTIFICATION_EVENT_ON_AC_POWER As Long = 3
    Public Const NOTIFICATION_EVENT_OFF_AC_POWER As Long = 4
    Public Const NOTIFICATION_EVENT_NET_CONNECT As Long = 5
    Public Const NOTIFICATION_EVENT_NET_DISCONNECT As Long = 6
    Public Const NOTIFICATION_EVENT_DEVICE_CHANGE As Long = 7
    Public Const NOTIFICATION_EVENT_IR_DISCOVERED As Long = 8
    Public Const NOTIFICATION_EVENT_RS232_DETECTED As Long = 9
    Public Const NOTIFICATION_EVENT_RESTORE_END As Long = 10
    Public Const NOTIFICATION_EVENT_WAKEUP As Long = 11
    Public Const NOTIFICATION_EVENT_TZ_CHANGE As Long = 12
    Public Const NOTIFICATION_EVENT_MACHINE_NAME_CHANGE As Long = 13
    Public Const NOTIFICATION_EVENT_RNDIS_FN_DETECTED As Long = 14
    Public Const NOTIFICATION_EVENT_INTERNET_PROXY_CHANGE As Long = 15

    ''' <summary>
    ''' Registers the named application to be launched when the given event occurs. VBByRefStr
    ''' passes the string by reference, so changes made by native code are reflected in the caller's
    ''' String variable.
    ''' </summary>
    <Runtime.InteropServices.DllImport("Coredll", _
     CharSet:=Runtime.InteropServices.CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
      Public Function CeRunAppAtEvent(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef pwszAppName As String, _
        ByVal lWhichEvent As Integer) As Boolean
    End Function
#End Region

#Region "Mouse-Klick-Steuerung"
    ''' <summary>
    ''' Press and release bits for mouse_event. MouseClick ORs each with the move-and-absolute flags
    ''' so the click lands on a fixed position instead of moving relative to the cursor.
    ''' </summary>
    Public Const MOUSEEVENTF_LEFTDOWN As Integer = 2
    Public Const MOUSEEVENTF_LEFTUP As Integer = 4

    ''' <summary>
    ''' Simulates a left click at pixel (x, y). It scales the point into mouse_event's absolute
    ''' coordinate space, then sends a down and an up event at the same point. Without the up event
    ''' the button would stay pressed.
    ''' </summary>
    Public Sub MouseClick(ByVal x As Integer, ByVal y As Integer)
        Dim absX, absY As Long
        ' Per-axis scale factors from pixels to absolute mouse units. The axes use different
        ' factors, so x and y cannot be swapped.
        Const screenX As Double = 136.53125
        Const screenY As Double = 240.9375
        ' Combines the move bit (&H1) with the absolute bit (&H8000), so dx and dy are treated as
        ' absolute coordinates and the cursor goes there before the button event.
        Const absolute_move As Long = &H8001

        ' The Double product is rounded when stored into the Long. For example, x = 100 gives
        ' 13653.125, stored as 13653, and y = 50 gives 12046.875, stored as 12047.
        absX = x * screenX
        absY = y * screenY
        ' absX and absY are Long but mouse_event takes Integer, so they are narrowed implicitly on
        ' the call.
        Call mouse_event(MOUSEEVENTF_LEFTDOWN Or absolute_move, absX, absY, 0, 0)
        ' Uses the same coordinates as the press, so the pair forms a click at one point rather
        ' than a drag.
        Call mouse_event(MOUSEEVENTF_LEFTUP Or absolute_move, absX, absY, 0, 0)
    End Sub

    ''' <summary>
    ''' Injects a keyboard event for virtual key bVk. A press and a release each need a separate
    ''' call, told apart by dwFlags.
    ''' </summary>
    <DllImport("coredll.dll", CharSet:= CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Function keybd_event(ByVal bVk As Byte, ByVal bScan As Byte, _
                                ByVal dwFlags As Integer, _
                                ByVal dwExtraInfo As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Declared as Sub, so no native return value reaches the caller. MouseClick is the only caller
    ''' within this module.
    ''' </summary>
    <DllImport("coredll.dll", CharSet:= CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Sub mouse_event(ByVal dwFlags As Integer, ByVal dx As Integer, _
                           ByVal dy As Integer, ByVal cButtons As Integer, _
                           ByVal dwExtraInfo As Integer)
    End Sub
#End Region

#Region "Read Systeminfo"
    '-----------------RFM340 DLL-------------------------------
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Version(ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
    End Function
    ''' <summary>
    ''' Like Version, returns its three-part number through ByRef Integers that the native side
    ''' writes through pointers. The Integer result is separate from those outputs.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function OSBuild(ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function KeyBuild(ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
    End Function
    '-----------------Systemrelevante Funktionen--------------------------
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Last_Error() As Integer
    End Function
    ''' <summary>
    ''' P/Invoke turns no native status into an exception, so callers of Hardware_Open and the other
    ''' HAL functions must check the returned value themselves.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Hardware_Open() As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Hardware_Close() As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Hardware_Debug() As Integer
    End Function

    '----------------Serielle Kommunikation-----------------------------
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Com_Open(ByVal ComPort As Integer, ByVal BaudRate As Integer, ByVal DTR As Integer, ByVal RTS As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Com_Close(ByVal ComPort As Integer) As Integer
    End Function
    ''' <summary>
    ''' ThreadCount and MessageLength are outputs written by the DLL. The return value is a separate
    ''' result.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Com_Status(ByVal ComPort As Integer, ByRef ThreadCount As Integer, ByRef MessageLength As Integer) As Integer
    End Function
    ''' <summary>
    ''' buff is passed ByVal but marshals as a pointer to its first element. The array's own length
    ''' does not cross to native code, so Length is the only count the DLL sees.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Com_Write(ByVal ComPort As Integer, ByVal Length As Integer, ByVal buff() As Byte) As Integer
    End Function
    ''' <summary>
    ''' Length is ByRef, so the DLL can both read it and replace it. buff must be allocated before
    ''' the call because native code writes into it in place.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Com_Read(ByVal ComPort As Integer, ByRef Length As Integer, ByVal buff() As Byte) As Integer
    End Function
    '----------------Detektor-Funktionen--------------------------------
    Enum ModeType As Short
        ''' <summary>
        ''' The enum is Short-based, so Mode crosses to native code as a 16-bit value. Read, at -1,
        ''' is &amp;HFFFF in 16 bits.
        ''' </summary>
        Read = -1
        Normal = 0
        Write = 1
    End Enum
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Detector_Type(ByVal Type As Short) As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Detector_Version() As Integer
    End Function
    ''' <summary>
    ''' Ident, Read1, Read2 and Read3 are Short arrays passed as pointers, so the DLL can fill them
    ''' in place, and they must exist before the call. Sizes travel separately in IdentSize and Size
    ''' because array bounds are not passed. FilePath is raw bytes rather than a String, so the
    ''' caller chooses the text encoding and any terminator.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Detector_Read(ByVal Mode As ModeType, ByVal IdentSize As Short, ByVal Ident() As Short, ByVal Size As Short, ByVal Read1() As Short, ByVal Read2() As Short, ByVal Read3() As Short, ByVal Length As Short, ByVal FilePath() As Byte) As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Detector_Scan_Setup(ByVal AveragingCount As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Detector_Scan_Count() As Integer
    End Function
    ''' <summary>
    ''' Dark and Meas are filled in place by the DLL. No length is passed for either, so they must
    ''' already be at least as large as what the native side writes.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Detector_Scan_Read(ByVal Dark() As Short, ByVal Meas() As Short) As Integer
    End Function
    ''' <summary>
    ''' EntryPoint makes this managed name call the export Detector_Scan_Config. Renaming the VB
    ''' function is harmless, but the EntryPoint string must match the DLL export exactly.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, EntryPoint:="Detector_Scan_Config", CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Detector_Scan_Read_Config(ByVal Dark() As Short, ByVal Meas() As Short) As Integer
    End Function
    ''' <summary>
    ''' FilePath is a Byte array with a Short length, so CharSet.Unicode, which affects only String
    ''' parameters, applies no conversion to it.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Detector_FileName(ByVal Length As Short, ByVal FilePath() As Byte) As Integer
    End Function
    ''' <summary>
    ''' Same signature as Detector_Read, but bound to the separate export Detector_ReadV.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Detector_ReadV(ByVal Mode As ModeType, ByVal IdentSize As Short, ByVal Ident() As Short, ByVal Size As Short, ByVal Read1() As Short, ByVal Read2() As Short, ByVal Read3() As Short, ByVal Length As Short, ByVal FilePath() As Byte) As Integer
    End Function

    ''' <summary>
    ''' All three parameters are ByRef outputs written by the DLL, independent of the returned
    ''' Integer.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
   Function Detector_Status(ByRef Status As Integer, ByRef Busy As Integer, ByRef Finish As Integer) As Integer
    End Function
    ''' <summary>
    ''' The read value arrives through the ByRef Integer Data, so the DLL writes a full 32-bit value
    ''' into the caller's variable.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Detector_Eprom_Read_Byte(ByVal Address As Integer, ByRef Data As Integer) As Integer
    End Function
    ''' <summary>
    ''' Data goes by value here, so nothing comes back except the returned status.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Detector_Eprom_Write_Byte(ByVal Address As Integer, ByVal Data As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Detector_DtoA_Write(ByVal Address As Integer, ByVal Data As Integer) As Integer
    End Function
    ''' <summary>
    ''' Reads back through ByRef Data, mirroring the Address/Data pair of Detector_DtoA_Write.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Detector_DtoA_Read(ByVal Address As Integer, ByRef Data As Integer) As Integer
    End Function
    '--------------------RFID-Funktionen--------------------------------
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function RFID_Open() As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function RFID_Close() As Integer
    End Function
    ''' <summary>
    ''' Data must be allocated before the call. Length is passed by value, so the DLL cannot report
    ''' a different count through it.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function RFID_Read(ByVal Length As Integer, ByVal Data() As Byte) As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function RFID_Status() As Integer
    End Function
    '------------------FPGA-relevante Funktionen------------------------------
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function FPGA_Load() As Integer
    End Function
    ''' <summary>
    ''' With CharSet.Unicode, File is marshaled as a pointer to null-terminated UTF-16 text. Length
    ''' is passed separately and is not derived from the string.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function FPGA_Load_File(ByVal Length As Integer, ByVal File As String) As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
        setlastError:=True)> _
    Function FPGA_Status() As Integer
    End Function
    ''' <summary>
    ''' Returns an Integer rather than a Boolean, so callers compare the value themselves.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function FPGA_IsLoaded() As Integer
    End Function
    '------------------Power Control-------------------------------------
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Power_LED(ByVal State As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Power_Fail() As Integer
    End Function
    '----------------------------Aux-------------------------------------
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Aux_Output(ByVal Aux1 As Integer, ByVal Aux2 As Integer, ByVal Aux3 As Integer) As Integer
    End Function

    '----------------------------Peltier--------------------------------
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Peltier_Output(ByVal Status As Integer) As Integer
    End Function

    '--------------------------UART-Multiplexer-------------------------
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Uart1_232() As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Uart1_485() As Integer
    End Function
    ''' <summary>
    ''' Uart1_Mode takes the mode as an argument, while the parameterless Uart1_232 and Uart1_485
    ''' carry the choice in which function is called. The Uart2 and Uart12 groups follow the same
    ''' pattern.
    ''' </summary>
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Uart1_Mode(ByVal Mode As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Uart2_232() As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Uart2_485() As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Uart2_Mode(ByVal Mode As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Uart12_Enable() As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Uart12_Disable() As Integer
    End Function
    <Runtime.InteropServices.DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Uart12_Mode(ByVal Mode As Integer) As Integer
    End Function
    '-----------------------LPT_Funktionen----------------------------------
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Power_LCD(ByVal Mode As Integer) As Integer
    End Function
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function BackLight(ByVal Value As Integer) As Integer
    End Function
    ''' <summary>
    ''' Buffer is sent as raw bytes through a pointer, and Length gives the count because the
    ''' array's own length does not reach native code. LPT_Print takes the same pair.
    ''' </summary>
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function USB_Printer_Print(ByVal Length As Integer, ByVal Buffer() As Byte) As Integer
    End Function
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function LPT_Print(ByVal Length As Integer, ByVal Buffer() As Byte) As Integer
    End Function
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function LPT_Status() As Integer
    End Function
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function LPT_Reset() As Integer
    End Function
    '------------------------------RTC interne Funktionen----------------------
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function RTC_Write(ByRef st As SYSTEMTIME) As Boolean
    End Function
    ''' <summary>
    ''' RTC_Read and RTC_Write share the SYSTEMTIME layout of the CoreDll time calls, so one
    ''' structure type serves both clocks. Their Boolean results are marshaled as a 4-byte native
    ''' BOOL.
    ''' </summary>
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function RTC_Read(ByRef st As SYSTEMTIME) As Boolean
    End Function

    '-----------------------------I2C-------------------------------------
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function I2C_Read(ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByRef Data As Byte) As Integer
    End Function

    '----------------------------I2C-------------------------------------
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function I2C_Write(ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByVal Data As Byte) As Integer
    End Function

    '----------------------------TEC-------------------------------------------
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function TEC_Status(ByRef OpenStatus As Short, ByRef TecCommand As Short, ByRef TECAck As Short, ByRef TECHandles As Short) As Integer
    End Function
    ''' <summary>
    ''' TECCommand and RXBuffer are byte arrays paired with Short lengths. Reply has no length
    ''' parameter, so the caller must allocate it large enough for whatever the DLL writes.
    ''' </summary>
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function TEC_Send_Command(ByVal LengthOfCommand As Short, ByVal TECCommand() As Byte, ByVal LengthofRXBuffer As Short, ByVal RXBuffer() As Byte, ByVal Reply() As Byte) As Integer
    End Function
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function TEC_Reset() As Integer
    End Function
    ''' <summary>
    ''' Takes the same command and receive buffers as TEC_Send_Command but has no Reply array. The
    ''' parameter named TECCommand carries this function's command bytes.
    ''' </summary>
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function POL_Send_Command(ByVal LengthOfCommand As Short, ByVal TECCommand() As Byte, ByVal LengthofRXBuffer As Short, ByVal RXBuffer() As Byte) As Integer
    End Function
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function POL_Status(ByRef OpenStatus As Short, ByRef POLCommand As Short, ByRef POLAck As Short, ByRef POLHandles As Short) As Integer
    End Function
    ''' <summary>
    ''' Config is read through a ByRef Short and written by value in POL_Config_Write, so the pair
    ''' exchanges one 16-bit value.
    ''' </summary>
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function POL_Config_Read(ByRef Config As Short) As Integer
    End Function
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function POL_Config_Write(ByVal Config As Short) As Integer
    End Function
    '--------------------------Spezielle Strong-ARM Funktionen------------------
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Modem_X_Setup() As Integer
    End Function
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Modem_X_Start(ByVal ComPOrt As Integer, ByVal Baudrate As Integer) As Integer
    End Function
    ''' <summary>
    ''' Status, Block and Count are all outputs written by the DLL, separate from the returned
    ''' Integer.
    ''' </summary>
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Modem_X_Status(ByRef Status As Integer, ByRef Block As Integer, ByRef Count As Integer) As Integer
    End Function
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Modem_X_Stop() As Integer
    End Function
    ''' <summary>
    ''' Declared as Sub with no arguments, so any native result is discarded. Mouse_Show is declared
    ''' the same way.
    ''' </summary>
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
          setlastError:=True)> _
    Sub Mouse_Hide()
    End Sub
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
          setlastError:=True)> _
    Sub Mouse_Show()
    End Sub

    '------------------Spezielle Intel-Funktionen-----------------------------
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function FPGA_Control(ByVal ReadWrite As Integer, ByVal Address As Integer, ByRef Data As Integer) As Integer
    End Function
    ''' <summary>
    ''' FPGA_Control's ByRef Data lets one call carry a value in and bring one back. FPGA_CS takes a
    ''' single Integer level.
    ''' </summary>
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function FPGA_CS(ByVal HighLow As Integer) As Integer
    End Function

#End Region

#Region "CoreDLL Functions"
    ''' <summary>
    ''' Writes the current counter into lpPerformanceCount. VB's Long is 64 bits, matching the
    ''' native 64-bit count, so the value is not truncated. The difference between two readings
    ''' gives elapsed ticks.
    ''' </summary>
    <DllImport("CoreDll.dll")> _
    Public Function QueryPerformanceCounter(ByRef lpPerformanceCount As Long) As Integer
    End Function

#End Region

#Region "User32 Functions"
    ''' <summary>
    ''' Values for ShowWindow's visible argument: 0 hides the window and 1 shows it.
    ''' </summary>
    Public Const SW_HIDE As Integer = 0
    Public Const SW_SHOW As Integer = 1
    Public Const GW_CHILD As Integer = 5

    ''' <summary>
    ''' Returns the handle of the top-level window matching the class or title, or IntPtr.Zero if
    ''' none matches. Passing Nothing for an argument leaves that criterion unused.
    ''' </summary>
    <DllImport("coredll.dll")> _
    Public Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Takes handles as Int32 but returns IntPtr, so a result must be converted, for example with
    ''' ToInt32, before it is passed back as a parent or previous child.
    ''' </summary>
    <DllImport("coredll.dll")> _
    Public Function FindWindowEx(ByVal hWnd1 As Int32, ByVal hWnd2 As Int32, ByVal lpsz1 As String, ByVal lpsz2 As String) As IntPtr
    End Function

    ''' <summary>
    ''' hWnd is an IntPtr here, unlike FindWindowEx's Int32 handles, so handles stored as Integer
    ''' must be wrapped in a new IntPtr before being shown or hidden.
    ''' </summary>
    <DllImport("coredll.dll")> _
    Public Function ShowWindow(ByVal hWnd As IntPtr, ByVal visible As Int32) As IntPtr
    End Function

    ''' <summary>
    ''' Module-level handle fields shared across the program. They are Integer, matching
    ''' FindWindowEx's Int32 parameters rather than the IntPtr it returns.
    ''' </summary>
    Public hWndTmp As Integer
    Public hWndChild As Integer


#End Region


#Region "Message Queue Functions"
    '-----------------------Message Queue-------------------------------
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function MessageQueue_Start(ByRef Status As Integer) As Integer
    End Function
    ''' <summary>
    ''' MessageQueue_Start reports through its ByRef Status as well as its return value. Stop and
    ''' Status take no arguments and return only an Integer.
    ''' </summary>
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function MessageQueue_Stop() As Integer
    End Function
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function MessageQueue_Status() As Integer
    End Function

#Region "USB Functions"
    '-----------------------USB_Funktion--------------------------------
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
          setlastError:=True)> _
    Function Get_Device_LPT1() As Integer
    End Function
    ''' <summary>
    ''' Like Get_Device_LPT1, each Get_Device_* call takes no arguments and returns an Integer whose
    ''' meaning is left to the caller.
    ''' </summary>
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Get_Device_DSK1() As Integer
    End Function
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Get_Device_SD_CARD() As Integer
    End Function
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Get_Device_USB_DISK() As Integer
    End Function
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Get_Device_FTDI() As Integer
    End Function
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function Get_Device_Keyboard() As Integer
    End Function

#End Region

#Region "BRIVONOR_OS_Functions"
    ''' <summary>
    ''' Returns Boolean, marshaled as a 4-byte native BOOL, unlike the Integer status most HAL
    ''' functions here return.
    ''' </summary>
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function BRIVONOR_EnableActiveSync() As Boolean
    End Function
    ''' <summary>
    ''' Counterpart of BRIVONOR_EnableActiveSync, with the same Boolean result.
    ''' </summary>
    <DllImport(HAL, CharSet:=CharSet.Unicode, _
            setlastError:=True)> _
    Function BRIVONOR_DisableActiveSync() As Boolean
    End Function
#End Region

#End Region

End Module
