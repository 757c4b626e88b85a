''' <summary>
''' Wraps the FTDI D2XX driver used for the USB-serial adaptors: the enums and constants mirror the
''' driver's arguments, the Declare functions call ftd2xx.dll directly, and classFTD2XX builds
''' helpers on them. Discovery runs from noofdevices, which counts adaptors through FT_ListDevices,
''' to finddevices, which fetches each adaptor's description by index and matches it against names.
''' The indexes it returns use the same numbering that FT_Open takes. Once a handle is open, the
''' comm helpers write text, read single bytes, query the receive queue and purge. Role assignment
''' compares a serial number with the three serials kept on instrument, and "-" is the cleared
''' value.
''' </summary>
Module D2XX_mod
    ' FTDI D2XX driver (ftd2xx.dll) declarations and the USB-serial adaptor helper.
    Public Enum FT_STATUS As Integer
        FT_OK = 0
        FT_INVALID_HANDLE
        FT_DEVICE_NOT_FOUND
        FT_DEVICE_NOT_OPENED
        FT_IO_ERROR
    End Enum
    Public Enum FT_BITS As Byte
        FT_BITS_7 = 7
        FT_BITS_8 = 8
    End Enum
    Public Enum FT_STOP As Byte
        FT_STOP_BITS_1 = 0
    End Enum
    Public Enum FT_PARITY As Byte
        FT_PARITY_NONE = 0
        FT_PARITY_EVEN = 2
    End Enum
    Public Enum FT_FLOW As Short
        FT_FLOW_NONE = 0
        FT_FLOW_DTR_DSR = &H200
    End Enum
    Public Enum FT_PURGE_ As Integer
        FT_PURGE_RX = 1
        FT_PURGE_TX = 2
    End Enum
    Public Const FT_LIST_NUMBER_ONLY As Integer = &H80000000
    Public Const FT_LIST_BY_INDEX As Integer = &H40000000
    Public Const FT_OPEN_BY_DESCRIPTION As Integer = 2

    ' FT_ListDevices takes a pointer to the count with FT_LIST_NUMBER_ONLY, and the index itself
    ' with FT_LIST_BY_INDEX.
    Private Declare Function FT_ListDevicesNumber Lib "ftd2xx.dll" Alias "FT_ListDevices" (ByRef numdevs As Integer, ByVal buffer As Byte(), ByVal flags As Integer) As FT_STATUS
    Private Declare Function FT_ListDevicesIndex Lib "ftd2xx.dll" Alias "FT_ListDevices" (ByVal index As IntPtr, ByVal buffer As Byte(), ByVal flags As Integer) As FT_STATUS
    Public Declare Function FT_Open Lib "ftd2xx.dll" (ByVal index As Integer, ByRef handle As Long) As FT_STATUS
    Public Declare Function FT_Close Lib "ftd2xx.dll" (ByVal handle As Long) As FT_STATUS
    Public Declare Function FT_SetBaudRate Lib "ftd2xx.dll" (ByVal handle As Long, ByVal baudrate As Integer) As FT_STATUS
    Public Declare Function FT_SetDataCharacteristics Lib "ftd2xx.dll" (ByVal handle As Long, ByVal wordlength As FT_BITS, ByVal stopbits As FT_STOP, ByVal parity As FT_PARITY) As FT_STATUS
    Public Declare Function FT_SetFlowControl Lib "ftd2xx.dll" (ByVal handle As Long, ByVal flowcontrol As FT_FLOW, ByVal xon As Byte, ByVal xoff As Byte) As FT_STATUS
    Public Declare Function FT_Purge Lib "ftd2xx.dll" (ByVal handle As Long, ByVal mask As FT_PURGE_) As FT_STATUS
    Public Declare Function FT_SetTimeouts Lib "ftd2xx.dll" (ByVal handle As Long, ByVal readtimeout As Integer, ByVal writetimeout As Integer) As FT_STATUS
    Public Declare Function FT_SetDtr Lib "ftd2xx.dll" (ByVal handle As Long) As FT_STATUS
    Public Declare Function FT_SetRts Lib "ftd2xx.dll" (ByVal handle As Long) As FT_STATUS
    Public Declare Function FT_Write Lib "ftd2xx.dll" (ByVal handle As Long, ByVal buffer As String, ByVal bytestowrite As Integer, ByRef byteswritten As Integer) As FT_STATUS
    Public Declare Function FT_Read Lib "ftd2xx.dll" (ByVal handle As Long, ByVal buffer As Byte(), ByVal bytestoread As Integer, ByRef bytesreturned As Integer) As FT_STATUS
    Public Declare Function FT_GetQueueStatus Lib "ftd2xx.dll" (ByVal handle As Long, ByRef rxbytes As Integer) As FT_STATUS

    ''' <summary>
    ''' Picks the binding by flags. With FT_LIST_NUMBER_ONLY the driver writes the device count back
    ''' into arg1. Otherwise arg1 is only read, as the index of the device to list, is passed by
    ''' value as a pointer-sized integer, and is left unchanged.
    ''' </summary>
    Public Function FT_ListDevices(ByRef arg1 As Integer, ByVal buffer As Byte(), ByVal flags As Integer) As FT_STATUS
        If (flags And FT_LIST_NUMBER_ONLY) <> 0 Then Return FT_ListDevicesNumber(arg1, buffer, flags)
        Return FT_ListDevicesIndex(New IntPtr(arg1), buffer, flags)
    End Function

    Public Class classFTD2XX
        ' Number of adaptors plugged in: all of them when filter is empty, else those whose
        ' description holds filter.
        Public Function noofdevices(ByVal filter As String) As Integer
            ' Starts at 0, and the call's status is not looked at, so the result is whatever count
            ' the driver leaves here.
            Dim numdevs As Integer = 0
            ' With a filter, the count is the length of finddevices' result. That call asks back
            ' here with an empty filter, which takes the count branch below, so the recursion
            ' stops after one level.
            If filter <> "" Then Return finddevices(filter).Length
            FT_ListDevices(numdevs, Nothing, FT_LIST_NUMBER_ONLY)
            Return numdevs
        End Function

        ' Indexes of the adaptors whose description holds one of names.
        Public Function finddevices(ByVal ParamArray names() As String) As Integer()
            Dim found As New List(Of Integer)
            ' The upper bound 64 gives 65 bytes. The buffer is cleared before each call so that
            ' the first zero byte marks the end of the description just read.
            Dim description(64) As Byte
            For i As Integer = 0 To noofdevices("") - 1
                Array.Clear(description, 0, description.Length)
                If FT_ListDevices(i, description, FT_LIST_BY_INDEX Or FT_OPEN_BY_DESCRIPTION) = FT_STATUS.FT_OK Then
                    Dim text As String = System.Text.Encoding.ASCII.GetString(description, 0, Array.IndexOf(description, CByte(0)))
                    ' A match is a substring test against each name: a description "USB Serial A"
                    ' with the name "Serial" keeps index i. With no names given nothing matches,
                    ' and an empty array is returned.
                    If names.Any(Function(name) text.Contains(name)) Then found.Add(i)
                End If
            Next
            Return found.ToArray
        End Function

        Public Function commwrite(ByVal handle As Long, ByVal text As String) As FT_STATUS
            Dim written As Integer
            Return FT_Write(handle, text, text.Length, written)
        End Function

        Public Function commreadbyte(ByVal handle As Long, ByVal buffer() As Byte) As FT_STATUS
            Dim bytesread As Integer
            ' Asks for one byte into buffer(0) and returns only the status. The count of bytes
            ' read is dropped, so the caller cannot tell from here whether a byte arrived.
            Return FT_Read(handle, buffer, 1, bytesread)
        End Function

        Public Sub commdatatoread(ByVal handle As Long, ByRef rxqueue As Integer)
            FT_GetQueueStatus(handle, rxqueue)
        End Sub

        Public Function commsDataAvailable(ByVal handle As Long) As Boolean
            Dim rxqueue As Integer
            commdatatoread(handle, rxqueue)
            ' rxqueue starts at 0, so the answer is False unless the driver reports waiting bytes.
            Return rxqueue > 0
        End Function

        Public Sub commsPurge(ByVal handle As Long)
            FT_Purge(handle, FT_PURGE_.FT_PURGE_RX Or FT_PURGE_.FT_PURGE_TX)
        End Sub

        ' An adaptor belongs to a role when its serial number is stored for that role.
        Public Function alreadyassigned(ByVal serial As String) As Boolean
            Return alreadyassignedto(serial) <> ""
        End Function

        Public Function alreadyassignedto(ByVal serial As String) As String
            ' Roles are checked in this order, so a serial stored for more than one role reports
            ' the first. The returned texts for the first two roles come from lang.names(40) and
            ' lang.names(39).
            If serial = instrument.ftdicomserialno Then Return lang.names(40)
            If serial = instrument.ftdiprintserialno Then Return lang.names(39)
            If serial = instrument.ftdirfmserialno Then Return "RFM"
            Return ""
        End Function

        Public Sub clearassignment(ByVal serial As String)
            ' Unlike alreadyassignedto, this clears every role holding the serial, writing "-" as
            ' the unassigned value.
            If serial = instrument.ftdicomserialno Then instrument.ftdicomserialno = "-"
            If serial = instrument.ftdiprintserialno Then instrument.ftdiprintserialno = "-"
            If serial = instrument.ftdirfmserialno Then instrument.ftdirfmserialno = "-"
        End Sub
    End Class
End Module
Module D2XX_imports
End Module
