''' <summary>
''' The USB device-side serial link of the remote command protocol, opened by setSerialPorts when
''' ActiveSync is off. A link that is not there leaves the port closed: no data, writes fail.
''' </summary>
Module usbcomms
    Private USBPort As New IO.Ports.SerialPort("COM4", 115200, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)

    Public Sub USBCommsOpen()
        Try
            If Not USBPort.IsOpen Then USBPort.Open()
        Catch ex As Exception
        End Try
    End Sub

    Public Function USBCommsDataAvailable() As Boolean
        Try
            Return USBPort.IsOpen AndAlso USBPort.BytesToRead > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function USBCommsReadByte() As Byte
        Try
            Return CByte(USBPort.ReadByte())
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function USBCommsWrite(ByVal outstring As String) As Boolean
        Try
            USBPort.Write(outstring)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Function USBCommsWriteLine(ByVal outstring As String) As Boolean
        Return USBCommsWrite(outstring & vbCrLf)
    End Function
End Module
