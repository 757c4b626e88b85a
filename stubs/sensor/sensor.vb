' Stand-in for the polarimeter sensor on the instrument's COM3 line: answers the commands of
' src/polsensor.vb on standard input/output (stubs/start.sh joins it to the pseudo-terminal COM3).
' Files in $INSTRUMENT_STUBS (default /SDMemory/PRILATEC/stubs): sensor-angle holds the rotation of
' the sample in the tube in degrees, optionally followed by the sample temperature (default 20),
' read at every reading; sensor-nv is the sensor's non-volatile memory.
' "sensor.exe --registry" instead seeds the OS registry keys that the program reads.
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32

Module sensor
    Dim folder As String = If(Environment.GetEnvironmentVariable("INSTRUMENT_STUBS"), "/SDMemory/PRILATEC/stubs")
    Dim nvfile As String = Path.Combine(folder, "sensor-nv")
    Dim input As Stream = Console.OpenStandardInput()
    Dim output As Stream = Console.OpenStandardOutput()
    Dim inv As CultureInfo = CultureInfo.InvariantCulture
    Dim nv As New Dictionary(Of String, String) From {{"serial", "PA00000"}, {"pcb", "1"}, {"mainpcbvers", "1"},
        {"build", "1"}, {"detector", "1"}, {"probeconst", "20000"}, {"probetype", "1"}, {"probevariant", "0"}, {"spancu", "1"},
        {"spanfc", "1"}, {"vledsp", "2.3"}, {"vledspfc", "2.3"}, {"wavconst", "0"}, {"ledcurrent", "100"}, {"absod", "0.5"}}
    Dim poweredon As Boolean
    Dim av As Integer = 6
    Dim polbuf As Integer
    Dim lastsample As String
    ' "Z" (low-level zero) makes the sensor measure from the angle it sees now.
    Dim zero As Double
    Dim lastangle As String = "0"

    Sub Main(ByVal args As String())
        If args.Length > 0 AndAlso args(0) = "--registry" Then
            seedregistry()
            Return
        End If
        If File.Exists(nvfile) Then
            For Each line In File.ReadAllLines(nvfile)
                If line.Contains("=") Then nv(line.Substring(0, line.IndexOf("="))) = line.Substring(line.IndexOf("=") + 1)
            Next
        End If
        ' The firmware's version, not kept in the memory: characters 4 to 6 are its number, 622
        ' that of the probe constant on a 0-40000 scale (20000 = 1.00).
        nv("version") = "V1.622"
        Do
            Select Case input.ReadByte()
                Case -1
                    Exit Do
                Case AscW("S"c)
                    Select Case input.ReadByte()
                        Case AscW("?"c) : reply(If(poweredon, "status=on", "status=off"))
                        Case AscW("1"c) : poweredon = True : reply("waking up...")
                        Case AscW("0"c) : poweredon = False : reply("waiting...")
                    End Select
                Case 5
                    output.Write(New Byte() {6, CByte(av), 1}, 0, 3)
                    output.Flush()
                Case AscW("R"c) : reply(reading())
                Case AscW("I"c)
                    For Each name In {"serial", "version", "pcb", "mainpcbvers", "build", "detector", "probeconst", "probetype",
                                      "probevariant", "spancu", "spanfc", "vledsp", "vledspfc", "wavconst"}
                        reply(name & "," & nv(name))
                    Next
                Case AscW("Z"c) : zero = number(lastangle) : reply("zero")
                Case 21
                    File.WriteAllLines(nvfile, nv.Select(Function(item) item.Key & "=" & item.Value))
                    reply("saved")
                Case AscW("A"c)
                    reply("av=" & av)
                    av = CInt(number(readline()))
                    reply("av=" & av)
                Case AscW("d"c)
                    Dim names() As String = {"spancu", "spanfc", "vledsp", "vledspfc", "wavconst"}
                    reply(names(0) & "=?")
                    For i = 0 To 4
                        nv(names(i)) = number(readline()).ToString(inv)
                        reply(names(i) & "=" & nv(names(i)))
                        If i < 4 Then reply(names(i + 1) & "=?")
                    Next
                Case 27 : escape(input.ReadByte())
            End Select
        Loop
    End Sub

    Sub escape(ByVal command As Integer)
        Select Case command
            Case AscW("Z"c) : reply("zero")
            Case AscW("N"c)
                reply("serial no?")
                Dim digits As String = ""
                For i = 1 To 5
                    digits &= ChrW(input.ReadByte())
                Next
                nv("serial") = nv("serial").Substring(0, 2) & digits
                reply("serial no: " & digits)
            Case AscW("L"c)
                reply("ledcurrent=" & nv("ledcurrent"))
                reply("change (Y/N)=?")
                If input.ReadByte() = AscW("Y"c) Then nv("ledcurrent") = CInt(number(readline())).ToString
                reply("ledcurrent=" & nv("ledcurrent"))
            Case AscW("p"c)
                reply("probeconst=" & nv("probeconst"))
                If input.ReadByte() = AscW("s"c) Then
                    ' "s" sets it, answered by the error (0 when kept, 1 off the scale) then the constant.
                    Dim value As Integer
                    Dim kept As Boolean = Integer.TryParse(readline(), value) AndAlso value >= 0 AndAlso value <= 40000
                    If kept Then nv("probeconst") = value.ToString
                    reply("error=" & If(kept, 0, 1))
                End If
                reply("probeconst=" & nv("probeconst"))
            Case AscW("I"c)
                reply("init=?")
                readline()
                reply("init done")
            Case AscW("A"c)
                ' LED auto set-up: 32 progress characters, CR LF, then the absorbance reached and
                ' the LED current.
                reply("absod=?")
                nv("absod") = number(readline()).ToString(inv)
                For i = 1 To 32
                    output.WriteByte(AscW("."c))
                    output.Flush()
                    Thread.Sleep(50)
                Next
                reply("")
                reply("absod=" & nv("absod"))
                reply("ledcurrent=" & nv("ledcurrent"))
        End Select
    End Sub

    ' One reading: the buffer count starts again when the sample changes and rises to the
    ' averaging value.
    Function reading() As String
        Dim sample As String = "0"
        Try
            sample = File.ReadAllText(Path.Combine(folder, "sensor-angle")).Trim()
        Catch ex As IOException
        End Try
        If sample <> lastsample Then polbuf = 0
        lastsample = sample
        polbuf = Math.Min(polbuf + 1, av)
        Dim values() As String = sample.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
        If values.Length > 0 Then lastangle = values(0)
        Dim angle As Double = If(values.Length > 0, number(values(0)), 0) - zero
        Dim temperature As Double = probe(If(values.Length > 1, number(values(1)), 20))
        Return String.Format(inv, "{0},{0},20,20,{1},{2},0,{3},0.1,0.1,0,0,{4},20", angle, nv("vledsp"), polbuf, nv("absod"), temperature)
    End Function

    ' The sample probe, a Pt100 (R/R0 = 1 + A t + B t^2): the probe constant scales its resistance
    ' by 0.95 + constant * 0.0000025 before it is read back as a temperature (to 0.001 °C).
    Function probe(ByVal t As Double) As Double
        Const a As Double = 0.003908, b As Double = -0.0000005775
        Dim r As Double = (1 + a * t + b * t * t) * (0.95 + CInt(nv("probeconst")) * 0.0000025)
        Return Math.Round((-a + Math.Sqrt(a * a - 4 * b * (1 - r))) / (2 * b), 3)
    End Function

    Function number(ByVal text As String) As Double
        Dim value As Double
        If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, value) Then Double.TryParse(text, NumberStyles.Float, inv, value)
        Return value
    End Function

    ' Text up to CR; a LF left from the previous line is skipped.
    Function readline() As String
        Dim text As String = ""
        Do
            Dim c As Integer = input.ReadByte()
            If c = 13 OrElse c < 0 Then Return text
            If c <> 10 Then text &= ChrW(c)
        Loop
    End Function

    Sub reply(ByVal text As String)
        Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(text & vbCrLf)
        output.Write(bytes, 0, bytes.Length)
        output.Flush()
    End Sub

    ' The keys of the instrument's OS that the program reads, with the values it keeps there;
    ' values already present stay.
    Sub seedregistry()
        Dim machine As RegistryKey = Registry.LocalMachine
        seed(machine, "Comm\FTPD", "UseAuthentication", 1)
        seed(machine, "Comm\FTPD", "AllowAnonymous", 0)
        seed(machine, "Comm\FTPD", "AllowAnonymousUpload", 0)
        seed(machine, "Comm\FTPD", "BaseDir", "\SDMemory\PRILATEC")
        seed(machine, "Comm\FTPD", "DefaultDir", "\SDMemory\PRILATEC\User")
        seed(Registry.CurrentUser, "ControlPanel\Keybd", "RepeatRate", 0)
        seed(machine, "Ident", "FPGAFILENAME", "\sdmemory\firmware\fpga.rbf")
        For Each layout In {"00000409=US", "00000809=United Kingdom", "00000407=German", "0000040c=French"}
            seed(machine, "System\CurrentControlSet\Control\Layouts\" & layout.Split("="c)(0), "Layout Text", layout.Split("="c)(1))
        Next
        seed(Registry.CurrentUser, "keyboard layout\Preload", "", "00000409")
        seed(machine, "Comm\FEC1\Parms\Tcpip", "EnableDHCP", 1)
        For Each name In {"IPAddress", "SubnetMask", "DefaultGateway"}
            seed(machine, "Comm\FEC1\Parms\Tcpip", name, New String() {"0.0.0.0"})
        Next
    End Sub

    Sub seed(ByVal root As RegistryKey, ByVal key As String, ByVal name As String, ByVal value As Object)
        Using subkey As RegistryKey = root.CreateSubKey(key)
            If subkey.GetValue(name) Is Nothing Then subkey.SetValue(name, value)
        End Using
    End Sub
End Module
