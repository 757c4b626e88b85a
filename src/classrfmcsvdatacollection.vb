Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Flags are shared with the worker thread. Set pause to hold it and finish to stop it; running
''' goes False once it has stopped.
''' </summary>
Public Class classRFMCSVDataCollection
    Public running, pause, updated, finish, connectiontest As Boolean
    Public received As String = ""
    Private listener As UdpClient
    Private groupEP As IPEndPoint
    Public Sub start()
        'starts a worker thread to constantly parse received data
        Dim rfm_cdc_handle As New Thread(AddressOf RFMDataCSVCollection_Worker)
        running = True
        finish = False
        pause = False
        connectiontest = False
        ' Listens on UDP port 11000 on all interfaces. Calling start again while a listener holds
        ' that port fails to bind.
        groupEP = New IPEndPoint(IPAddress.Any, 11000)
        listener = New UdpClient(groupEP)
        rfm_cdc_handle.IsBackground = True
        rfm_cdc_handle.Start()
    End Sub
    Public Function csvdelimitercharacter(ByVal setting As Integer) As Char
        Select Case setting
            Case 1 : Return ControlChars.Tab
            Case 2 : Return ";"c
            Case 3 : Return " "c
            Case Else : Return ","c
        End Select
    End Function
    Public Function csvdelimiter(ByVal setting As Integer) As Char
        ' The upper nibble picks the delimiter and the lower nibble the equation: &H21 gives ";"
        ' and equation 1.
        Return csvdelimitercharacter((setting And &HF0) >> 4)
    End Function
    Public Function csvequation(ByVal setting As Integer) As String
        Return setting And &HF
    End Function
    'this worker reads in RFM Calculated Data over the USB port or the network and places the value within the Optics.Result structure
    Private Sub RFMDataCSVCollection_Worker()
        Dim dataready As Boolean = False
        Dim data(512) As Byte
        Dim dataindex As Integer = 0
        Do
            Dim paused As Boolean = False
            ' After a pause, input buffered in the meantime is discarded so stale readings are not
            ' parsed.
            Do
                Thread.Sleep(250)
                If pause = True Then paused = True
            Loop While pause = True
            ' Read on each pass so a change of interface takes effect without a restart: 1 is USB,
            ' 2 is network.
            Dim [interface] As Integer = globals.scales.items(globals.scales.findindex("purity", True)).consts(1)
            If paused = True Then
                If [interface] = 1 Then
                    ftdi.commsPurge(ftdi_rfm_handle)
                ElseIf [interface] = 2 Then
                    Do While listener.Client.Available > 0
                        Dim receiveBytes As [Byte]() = listener.Receive(groupEP)
                    Loop
                End If
            End If
            dataready = False
            If [interface] = 2 Then
                If listener.Client.Available > 0 Then
                    data = listener.Receive(groupEP)
                    Dim v As Integer = -1
                    If data.Length > 0 Then
                        ' Datagrams from any address other than the configured one are dropped.
                        If groupEP.Address.Equals(config.read.rfmipaddress) Then
                            dataready = True
                            dataindex = data.Length()
                        End If
                    End If
                End If
            ElseIf [interface] = 1 Then
                'read in and convert the data to the general rfmconsole structure, byte (data) at a time...
                Dim rfmdata(1) As Byte, res As D2XX_mod.FT_STATUS
                ' A datagram received before a change of interface left data at its own size.
                ReDim Preserve data(512)
                Do While ftdi.commsDataAvailable(ftdi_rfm_handle)
                    res = ftdi.commreadbyte(ftdi_rfm_handle, rfmdata)
                    If res = D2XX_mod.FT_STATUS.FT_OK Then
                        ' NUL, CR and LF are not stored; LF completes a line.
                        If rfmdata(0) <> &H0 And rfmdata(0) <> &HD And rfmdata(0) <> &HA Then
                            data(dataindex) = rfmdata(0)
                            ' The index stops at length minus 2, so an over-long line keeps
                            ' overwriting the last slot instead of running past the buffer.
                            If dataindex < data.Length - 2 Then dataindex = dataindex + 1
                        End If
                    End If
                    If rfmdata(0) = &HA Then
                        dataready = True
                        Exit Do
                    End If
                Loop
            End If
            If dataready = True Then
                received = System.Text.Encoding.ASCII.GetString(data, 0, dataindex)
                Dim csvparts() As String = received.Split(csvdelimiter(globals.scales.items(globals.scales.findindex("purity", True)).consts(3)))
                Dim v As Integer
                For v = 0 To csvparts.Length - 1
                    csvparts(v) = csvparts(v).Trim(" "c)
                Next
                Dim index As Integer = globals.scales.items(globals.scales.findindex("purity", True)).consts(4)
                If csvparts.Length > index Then
                    If csvparts(index) <> "" Then
                        'this is a problem for certain sample results.
                        If csvparts(index).Length > 2 Then
                            ' Turns "-   12.5" into "-12.5" so CDbl can parse it.
                            If csvparts(index).Substring(0, 1) = "-" And csvparts(index).Substring(1, 1) = " " Then
                                Dim q As Integer = 1
                                Do While csvparts(index).Substring(q, 1) = " " And q < csvparts(index).Length - 1
                                    q = q + 1
                                Loop
                                csvparts(index) = "-" & csvparts(index).Substring(q)
                            End If
                        End If
                        ' A value that does not convert is ignored, and updated is not set.
                        Try
                            ' During a connection test only updated is set, and result is left
                            ' unchanged.
                            If connectiontest = False Then
                                'assign the parsed value to the 3rd equation constant -> used as the 'Test Value' during a log
                                'in general the gathered test value is sent through there, but the RFM Console USB Data Output is expected to be assigned within one of the RFM Parameters as part of a normal CSV Export
                                result.eqconsts(3) = CDbl(csvparts(index))
                                calcpol(True, False)
                            End If
                            updated = True
                        Catch ex As Exception
                            'catch-all for any unexpected error associated with this section
                        End Try
                    End If
                End If
                ' Reset only after a complete line, so a partial USB line carries over to the next
                ' pass.
                dataindex = 0
            End If
        Loop While finish = False
        listener.Close()
        running = False
    End Sub
End Class
