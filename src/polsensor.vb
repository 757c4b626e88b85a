' Drives a polarimeter sensor over the serial port ComPol with short command strings, or emulates
' it with timed delays and fake values when config.service.emulatedpol is nonzero. The shared
' instance pol holds the latest readings and sensor info. start runs a background loop that calls
' collect about every 500 ms, then calcpol, then possibly a one-time autozero, and sets updated.
' collect also watches the sample count polbuf with two stopwatches to rate the buffer as blocked,
' unstable or stable. The module-level routines each flush stale input, write a command and read
' the reply lines through inputstringcompol, so replies must arrive in the order the code reads
' them.
Option Explicit On 

Module polsensor

  ''' <summary>
  ''' Single shared instance used by the polling thread and by the module routines;
  ''' clearbuffertimers goes through polsensor.pol, so it always acts on this instance.
  ''' </summary>
  Public pol As New classPol
  Class classPol
    ''' <summary>
    ''' Within this module the loop sets running and paused, and emulated getinfo sets finished.
    ''' </summary>
    Enum statuses As Byte
      notready = 0
      startingup = 1
      running = 2
      paused = 3
      finished = 4
      errorcomms = 5
    End Enum
    ''' <summary>
    ''' notset follows clearbuffertimers, blocked means the cleared timer is stopped, unstable means
    ''' it runs but is under the response time, and stable means it has passed it.
    ''' </summary>
    Enum polbufstatuses As Byte
      notset = 0
      blocked = 1
      unstable = 2
      stable = 3
    End Enum
    Public polbuf As Integer
    Public level As Single, cvled As Single, phase As Single, phaseavg As Single
    Public degree As Single, reading As Single
    ''' <summary>
    ''' Three elements, indexes 0 to 2; collect copies temps(0) into temps(2).
    ''' </summary>
    Public temps(2) As Single
    Public leveldb As Single
    Public absod As Single, od As Single, odz As Single
    Public motorv As Single, motorfluc As Single
    Public phasefreq As Single
    Public serial As String, version As String, pcb As Integer
    Public mainpcbvers As Integer
    Public detector As Integer, probeconst As Integer, probetype As Integer, probevariant As Integer
    Public vledsp As Single, vledspfc As Single
    Public spancu As Double, spanfc As Double, ledcurrent As Integer, wavconst As Single
    Public running As Boolean
    Public defaultrequested As Boolean
    Public polsetled As Boolean
    Public trdPolarimeter As System.Threading.Thread
    Public updated As Boolean
    Public pause As Boolean
    Public forcenew As Boolean = False
    Public finish As Boolean = False
    Public status As statuses = statuses.notready
    Public polbufstatus As polbufstatuses = polbufstatuses.notset
    ''' <summary>
    ''' Percent of the response time the buffer has been filling, kept within 0 to 100.
    ''' </summary>
    Public polbufperfull As Single = 0
    ''' <summary>
    ''' Starting at Int32.MaxValue makes the first nonzero reading count as a shrink, so that first
    ''' collect starts timerBufferCleared.
    ''' </summary>
    Public lastpolbuf As Integer = Int32.MaxValue
    Public timerBufferCleared As New System.Diagnostics.Stopwatch
    Public timerBufferFull As New System.Diagnostics.Stopwatch
    ''' <summary>
    ''' Clears pause first, so calling this again while a thread exists only resumes the loop. A new
    ''' thread is created only when none is recorded, and it runs as a background thread so it does
    ''' not keep the process alive.
    ''' </summary>
    Public Sub start()
      pause = False
      If trdPolarimeter Is Nothing Then
        trdPolarimeter = New Threading.Thread(New Threading.ThreadStart(AddressOf ThreadTaskPolarimeter))
        trdPolarimeter.IsBackground = True
        trdPolarimeter.Start()
      End If
    End Sub
    Public Sub ThreadTaskPolarimeter()
      Dim returncode As Integer
      Dim timer1 As New System.Diagnostics.Stopwatch
      ' This runs on the polling thread itself, and the CurrentThread test in clearbuffertimers
      ' keeps it from pausing and waiting on its own thread.
      clearbuffertimers()
      Do
        ' clearbuffertimers waits for this paused status before it touches the shared timers.
        Do While pause
          status = statuses.paused
          System.Threading.Thread.Sleep(50)
        Loop
        status = statuses.running
        timer1.Reset()
        timer1.Start()
        returncode = pol.collect()
        calcpol(pol.forcenew, True)
        ' The autozero runs once, on the first stable buffer while autozero is AUTOZERODETECT. The
        ' forced recalculation applies the new zero, and AUTOZERODONE keeps later cycles from
        ' zeroing again.
        If autozero = AUTOZERODETECT AndAlso pol.polbufstatus = classPol.polbufstatuses.stable Then
          zeropol()
          calcpol(True, True)
          autozero = AUTOZERODONE
        End If
        'end of loop if took too long for a polarimeter cycle and >X milliseconds passed
        Do While timer1.Elapsed.TotalMilliseconds < 500 And Not finish
          System.Threading.Thread.Sleep(50)
        Loop
        updated = True
      Loop Until finish
      ' Clearing the reference lets start create a new thread later; finish must be False again by
      ' then, or the new loop ends after one pass.
      trdPolarimeter = Nothing
    End Sub

    ''' <summary>
    ''' Returns False when the serial read or the parse fails. The buffer-status logic below still
    ''' runs either way, using whatever polbuf holds.
    ''' </summary>
    Public Function collect() As Boolean
      Dim indata As String = ""
      collect = True
      If config.service.emulatedpol <> 0 Then
        DozeMS(50)
        fakedata(0)
      End If
      If config.service.emulatedpol = 0 Then
        flushcompol()
        ComPol.Write("R")
        collect = inputstringcompol(indata)
      End If
      If collect And config.service.emulatedpol = 0 Then
        ' Strips leading control characters (codes below 32) left before the data.
        Do While indata.Length > 0 AndAlso Asc(indata.Substring(0, 1)) < 32
          indata = indata.Substring(1, indata.Length - 1)
        Loop
        ' Expects at least 14 comma-separated fields converted implicitly to numbers. Fewer fields
        ' or a non-numeric field throws, giving False, and fields assigned before the failure keep
        ' their new values.
        Dim Buffer() As String = indata.Split(",")
        Try 'to parse the input data
          phaseavg = Buffer(0) : phase = Buffer(1) : phasefreq = Buffer(2)
          level = Buffer(3) : cvled = Buffer(4) : polbuf = Buffer(5)
          leveldb = Buffer(6) : absod = Buffer(7) : odz = Buffer(8) : od = Buffer(9)
          motorfluc = Buffer(10) : motorv = Buffer(11)
          temps(0) = Buffer(12) : temps(1) = Buffer(13) : temps(2) = temps(0)
        Catch ex As Exception
          collect = False
        End Try
      End If
      'set polbufstatus
      If polbuf = 0 Then 'Buffer is completely cleared...
        ' A count of zero stops timerBufferCleared and sets it to zero, which makes the status
        ' blocked below.
        timerBufferCleared.Stop() 'stop the cleared timer if it was running and
        timerBufferCleared.Reset() ' reset it to zero
        result.saved = 0
      ElseIf lastpolbuf = 0 And polbuf > 0 Then
        'smaller buffer size was just achieved -> reset buffer timers...
        timerBufferCleared.Reset()
        timerBufferCleared.Start()
        result.saved = 0
      ElseIf lastpolbuf > polbuf Then
        '...or if the buffer got smaller (in research method: "Minimum number of Samples"
        ' => reset timerBufferCleared...
        timerBufferCleared.Reset()
        ' Any drop in the count restarts the clock, so 40 then 25 restarts it, while 25 then 26
        ' leaves it running.
        timerBufferCleared.Start()
        result.saved = 0
      End If
      'start/stop the timerBufferFull
      If timerBufferCleared.Elapsed.TotalSeconds >= config.read.responseinseconds() And Not timerBufferFull.IsRunning Then
        'cleared buffer long enough to evaluate => start timerBufferFull
        timerBufferFull.Reset()
        ' timerBufferFull starts once the buffer has been filling for the response time, and stops
        ' and resets when the cleared timer falls back below it, for example after a restart.
        timerBufferFull.Start()
      ElseIf timerBufferCleared.Elapsed.TotalSeconds < config.read.responseinseconds() And timerBufferFull.IsRunning Then
        'Buffer Full is stopped if cleared buffer < evaluations seconds: 
        timerBufferFull.Stop()
        timerBufferFull.Reset()
      End If
      ' Stored before the status decision so the next call compares against this reading.
      lastpolbuf = polbuf
      ' With a response time of 30 s, 12 s elapsed gives unstable at 40 percent and 31 s gives
      ' stable. Exactly 30 s fails the strict test and lands in the unstable branch.
      If timerBufferCleared.Elapsed.TotalSeconds > config.read.responseinseconds() Then
        polbufstatus = polbufstatuses.stable
        polbufperfull = 100
      Else
        If Not timerBufferCleared.IsRunning Then
          polbufstatus = polbufstatuses.blocked
          polbufperfull = 0
        Else
          polbufstatus = polbufstatuses.unstable
          polbufperfull = CSng((timerBufferCleared.Elapsed.TotalSeconds / config.read.responseinseconds()) * 100)
          ' The cap covers the case where elapsed time equals the response time exactly.
          If polbufperfull > 100 Then polbufperfull = 100
        End If
      End If
    End Function

    ''' <summary>
    ''' Returns only whether a reply line was read, not what the reply said.
    ''' </summary>
    Public Function lowlevelzero() As Boolean
      Dim returncode As Boolean
      Dim indata As String = ""
      If config.service.emulatedpol <> 0 Then
        DozeMS(200)
        Return True
      End If
      flushcompol()
      ComPol.Write("Z")
      DozeMS(50)
      returncode = inputstringcompol(indata)
      DozeMS(50)
      Return returncode
    End Function
    Public Function highlevelzero() As Boolean
      Dim returncode As Boolean
      Dim indata As String = ""
      If config.service.emulatedpol <> 0 Then
        DozeMS(400)
        highlevelzero = True
      Else
        flushcompol()
        ComPol.Write(Chr(27) & "Z")
        DozeMS(50)
        returncode = inputstringcompol(indata)
        DozeMS(50)
        flushcompol()
        highlevelzero = returncode
      End If
    End Function
    ''' <summary>
    ''' After "I" the sensor sends 14 lines of the form name,value, and element 1 of each is stored
    ''' in the order read. Only the last read's result is returned. A line without a comma throws to
    ''' the caller, since nothing here catches it.
    ''' </summary>
    Public Function getinfo() As Boolean
      Dim returncode As Boolean
      Dim indata As String = ""
      Dim buffer() As String
      If config.service.emulatedpol <> 0 Then
        'fake some data for the sensor
        DozeMS(100)
        fakedata(1)
        getinfo = True
      Else
        flushcompol()
        ComPol.Write("I")
        DozeMS(50)
        returncode = inputstringcompol(indata)
        buffer = indata.Split(",")
        serial = buffer(1)
        returncode = inputstringcompol(indata)
        buffer = indata.Split(",")
        version = buffer(1)
        returncode = inputstringcompol(indata)
        buffer = indata.Split(",")
        pcb = buffer(1)
        returncode = inputstringcompol(indata)
        buffer = indata.Split(",")
        mainpcbvers = buffer(1)
        ' The fifth reply line is read and discarded.
        returncode = inputstringcompol(indata)
        returncode = inputstringcompol(indata)
        buffer = indata.Split(",")
        detector = buffer(1)
        returncode = inputstringcompol(indata)
        buffer = indata.Split(",")
        probeconst = buffer(1)
        returncode = inputstringcompol(indata)
        buffer = indata.Split(",")
        probetype = buffer(1)
        returncode = inputstringcompol(indata)
        buffer = indata.Split(",")
        probevariant = buffer(1)
        returncode = inputstringcompol(indata)
        buffer = indata.Split(",")
        spancu = buffer(1)
        returncode = inputstringcompol(indata)
        buffer = indata.Split(",")
        spanfc = buffer(1)
        returncode = inputstringcompol(indata)
        buffer = indata.Split(",")
        vledsp = buffer(1)
        returncode = inputstringcompol(indata)
        buffer = indata.Split(",")
        vledspfc = buffer(1)
        returncode = inputstringcompol(indata)
        buffer = indata.Split(",")
        wavconst = buffer(1)
        getinfo = returncode
      End If

    End Function
    ''' <summary>
    ''' Sends control byte 21, as savepolnv does, but returns the read result.
    ''' </summary>
    Public Function savenv() As Boolean
      Dim returncode As Boolean
      Dim indata As String = ""
      If config.service.emulatedpol <> 0 Then
        DozeMS(100)
        Return True
      End If
      flushcompol()
      DozeMS(50)
      ComPol.Write(Chr(21))
      DozeMS(50)
      returncode = inputstringcompol(indata)
      Return returncode
    End Function
    ''' <summary>
    ''' The ByRef parameter shadows the field ledcurrent, so only the caller's variable changes. The
    ''' value is the text after "=" in the first reply. The emulated path returns True without
    ''' setting it, and the serial path returns True regardless of the reads.
    ''' </summary>
    Public Function getledcurrent(ByRef ledcurrent As Integer) As Boolean
      Dim returncode As Boolean
      Dim indata As String = ""
      If config.service.emulatedpol <> 0 Then
        DozeMS(600)
        Return True
      End If
      DozeMS(400)
      flushcompol()
      ComPol.Write(Chr(27) & "L")
      DozeMS(50)
      returncode = inputstringcompol(indata)
      Dim values() As String = indata.Split("=")
      ledcurrent = values(1)
      returncode = inputstringcompol(indata)
      ComPol.Write("N")
      returncode = inputstringcompol(indata)
      flushcompol()
      getledcurrent = True
    End Function

    ''' <summary>
    ''' When another thread is running the loop, it pauses the loop and waits for paused status
    ''' before resetting the shared timers, then resumes the loop only if it paused it here.
    ''' </summary>
    Public Sub clearbuffertimers()
      ' reset the Polbuffer F/E timers and reload their initial values
      Dim restart As Boolean = False
      Dim trd As System.Threading.Thread = polsensor.pol.trdPolarimeter
      If polsensor.pol.status = statuses.running AndAlso trd IsNot Nothing AndAlso trd.IsAlive AndAlso trd IsNot System.Threading.Thread.CurrentThread Then
        restart = True
        polsensor.pol.pause = True
        ' Also stops waiting if the thread has ended, so a dead thread cannot hang this call.
        While polsensor.pol.status <> statuses.paused AndAlso trd.IsAlive
          System.Threading.Thread.Sleep(50)
        End While
      End If
      polsensor.pol.polbufperfull = 0
      polsensor.pol.polbufstatus = classPol.polbufstatuses.notset
      'set the saved flag so that the VI value will change immediately
      If methods.selectedmethod().stability.mode = 0 Then
        result.saved = 0
      Else
        result.saved = 1
      End If
      pol.timerBufferCleared.Reset()
      pol.timerBufferCleared.Start()
      pol.timerBufferFull.Reset()
      'Reset timerInStabTol.
      teccontrol.timerInStabTol.Reset()
      If restart Then pol.pause = False
    End Sub

    ''' <summary>
    ''' Mode 0 produces readings and mode 1 produces sensor info. Rnd returns values in [0,1), so
    ''' phaseavg drifts by at most ±0.0005 per call and temps(0) varies by ±0.01 around 20.
    ''' </summary>
    Private Sub fakedata(ByVal mode As Integer)
      If mode = 0 Then
        'fake data for the polarimeter
        phaseavg += (Rnd() - 0.5) * 0.001
        phase = 0
        phasefreq = 20
        level = 20
        cvled = 2.3
        polbuf += 1
        ' The fake count rises by one per cycle until it reaches Av.
        If polbuf > Av Then polbuf = Av
        leveldb = 0
        absod = 1.0
        odz = 0.1
        od = 0.1
        motorfluc = 0
        motorv = 0
        temps(0) = 20 + (Rnd() - 0.5) * 0.02
        temps(1) = 20
        temps(2) = 20
      ElseIf mode = 1 Then
        'fake some info about the polarimeter
        serial = instrument.serialno
        version = ""
        pcb = 0
        mainpcbvers = 0
        status = classPol.statuses.finished
        detector = 0
        probeconst = 0
        probetype = 0
        probevariant = 0
        spancu = 1.0
        spanfc = 1.0
        vledsp = 2.3
        vledspfc = 2.3
        wavconst = 1
      End If
    End Sub
  End Class
  'functions and subs order
  '   flushcompol
  '   inputstringcompol
  '   readinbytecompol
  '   switchpolon     
  '   switchpoloff  
  '   sendAv
  '   sendserialno                                     
  '   savepolnv                   
  '   polgetledcurrent    
  '   polsetledcurrent   
  '   polgetprobeconst 
  '   polsetprobeconst
  '   polInitPCB        
  '   polbypass
  Public Sub flushcompol()
    ' Dropping stale input ensures the next reply read belongs to the command just written.
    ComPol.DiscardInBuffer()
  End Sub

  Public Function inputstringcompol(ByRef indata As String) As Boolean
    ' On success the last character, the line terminator, is cut off; an empty reply is left as it
    ' is.
    inputstringcompol = inputstring(indata, ComPol, 10, False)
    If inputstringcompol Then
      If indata.Length > 0 Then indata = indata.Substring(0, indata.Length - 1)
    End If
  End Function

  ''' <summary>
  ''' Polls every 50 ms for up to 1 s, then reads one byte if any arrived.
  ''' </summary>
  Private Function readinbytecompol(ByRef indata As Byte) As Boolean
    Dim timeout As DateTime
    timeout = Now.AddSeconds(1)
    Do While ComPol.BytesToRead = 0 And Now < timeout
      Threading.Thread.Sleep(50)
    Loop
    If ComPol.BytesToRead > 0 Then
      indata = ComPol.ReadByte()
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Starts at AUTOZERODETECT so the polling loop zeroes once the buffer first turns stable.
  ''' </summary>
  Public autozero As Byte = AUTOZERODETECT

  Public Const AUTOZERODETECT As Byte = 0
  Public Const AUTOZEROEXECUTE As Byte = 1
  Public Const AUTOZERODONE As Byte = 2

  'Sub switchpolon
  'Function to switch on the polarimeter
  Public Function switchpolon() As Boolean
    Dim Buf As Integer
    Dim indata As String = ""
    Dim Buffer As Byte
    Dim IsOn As Boolean = False
    Dim retstr As Boolean
    Dim av As Byte = 0
    Dim en As Byte = 0
    If config.service.emulatedpol <> 0 Then
      DozeMS(1000)
      Return True
    End If
    ' This repeats until the sensor answers "status=on" or replies "waking up..." to S1, for 10
    ' s at most: a sensor that never answers leaves pol.running False.
    Dim asking As New System.Diagnostics.Stopwatch
    asking.Start()
    Do
      flushcompol()
      ComPol.Write("S?")
      DozeMS(25)
      retstr = inputstringcompol(indata)
      ' Replies are matched exactly; any other text repeats the loop with a fresh flush.
      If indata = "status=off" Then
        'polarimeter off -> go to online status
        ComPol.Write("S1")
        DozeMS(25)
        retstr = inputstringcompol(indata)
        If indata = "waking up..." Then IsOn = True
      ElseIf indata = "status=on" Then
        IsOn = True
        pol.running = True
      End If
    Loop Until IsOn Or asking.Elapsed.TotalSeconds >= 10
    'send null => returns sensor status
    If indata = "waking up..." Then
      ' After "waking up..." the routine sends ENQ (5) until the sensor answers ACK (6), for 10 s
      ' at most. If the first loop ended on "status=on", this block is skipped.
      IsOn = False
      Dim timer As New System.Diagnostics.Stopwatch
      timer.Start()
      Do
        flushcompol()
        ComPol.Write(Chr(5))        '<ENQ>Request
        Buf += 1
        If readinbytecompol(Buffer) Then
          If Buffer = 6 Then
            'Detect old ADP200 or PRILATEC instrument
            If readinbytecompol(av) Then
              readinbytecompol(en)
            End If
            ' The pause and the flush drop anything else the sensor sends while starting.
            DozeMS(250)
            flushcompol()
            IsOn = True
            pol.running = True
          End If
        End If
      Loop Until IsOn Or (timer.Elapsed.TotalSeconds >= 10)                  'failed to finish in 10 seconds
    End If
    ' pol.running is set True on ACK, or when the sensor already reports that it is on.
    Return pol.running
  End Function
  'Sub switchpoloff
  'polarimeter Off
  Public Function switchpoloff() As Boolean
    Dim retstr As Boolean
    Dim indata As String = ""
    If config.service.emulatedpol <> 0 Then
      ' switching on/off from the software is for 2400
      ' not necessary for the new electronics, only power has to be cut off
      DozeMS(300)
      switchpoloff = True
      Exit Function
    End If
    ' The reply to "S?" is read with no delay; if it is not exactly "status=off", "S0" is sent and
    ' "waiting..." is expected.
    flushcompol()
    ComPol.Write("S?")
    retstr = inputstringcompol(indata)
    If indata <> "status=off" Then
      'polarimeter not off -> turn sensor off
      ComPol.Write("S0")
      DozeMS(50)
      retstr = inputstringcompol(indata)
      If indata = "waiting..." Then
        pol.running = False
        Return True
      Else
        ' Demo mode is switched on only if four dialogs in a row return 8, 4, 2 and 8. Any other
        ' answer ends the chain, and the function returns the Boolean default False.
        If msgpopup.showdialog("System Message", "Internal Communication Failure" & vbNewLine & "The polarimeter sensor has failed to turn off.", "Quit, , , ", 3, False, False, False, False, False) = 8 Then
          If msgpopup.showdialog("System Message", "Internal Communication Failure" & vbNewLine & "The polarimeter sensor has failed to turn off.", "Quit, , , ", 3, False, False, False, False, False) = 4 Then
            If msgpopup.showdialog("System Message", "Internal Communication Failure" & vbNewLine & "The polarimeter sensor has failed to turn off.", "Quit, , , ", 3, False, False, False, False, False) = 2 Then
              If msgpopup.showdialog("System Message", "Internal Communication Failure" & vbNewLine & "The polarimeter sensor has failed to turn off.", "Quit, , , ", 3, False, False, False, False, False) = 8 Then
                'enough, quit
                msgpopup.showdialog("System Message", "Demonstration mode activated.", ", , ,OK", 2, False, False, False, False, False)
                ' Saving emulatedpol = 1 sends every routine in this module down its emulated path
                ' from then on.
                config.service.emulatedpol = 1
                config.service.save(True)
                switchpoloff = False
              End If
            End If
          End If
        End If
      End If
    Else
      switchpoloff = True
    End If
  End Function
  'Sub sendav
  'set Averaging
  Public Function sendAv(ByVal new_av As Integer) As Boolean
    Dim indata As String = ""
    Dim retstr As Boolean
    If config.service.emulatedpol <> 0 Then
      DozeMS(600)
      Return True
    End If
    ' Reads the prompt after "A", then sends the number ending in CR; the result is that of the
    ' last read.
    DozeMS(400)
    flushcompol()
    ComPol.Write("A")
    DozeMS(50)
    retstr = inputstringcompol(indata)
    'Send the requested averaging value
    ComPol.Write(new_av.ToString() & vbCr)
    retstr = inputstringcompol(indata)
    flushcompol()
    Return retstr
  End Function
  'Sub sendserialno
  'set Serial number
  Public Function sendserialno(ByVal new_serial As String) As Boolean
    Dim retstr As Boolean
    Dim i As Integer
    Dim indata As String = ""
    If config.service.emulatedpol <> 0 Then
      DozeMS(200)
      Return True
    End If
    flushcompol()
    ComPol.Write(Chr(27) & "N")
    DozeMS(50)
    retstr = inputstringcompol(indata)
    ' The first two characters of the serial are not sent. For "AB12345" the sensor gets "12345",
    ' and reply characters 11 to 15 must read "12345".
    ComPol.Write(new_serial.Substring(2))
    retstr = inputstringcompol(indata)
    ' Replies shorter than 16 characters fail. A serial shorter than 7 characters makes the
    ' Substring calls throw.
    If indata.Length < 16 Then Return False
    For i = 0 To 4
      If indata.Substring(i + 11, 1) <> new_serial.Substring(2 + i, 1) Then retstr = False
    Next
    Return retstr
  End Function

  'Sub savepolnv'
  Public Sub savepolnv()
    Dim retstr As Boolean
    Dim indata As String = ""
    If config.service.emulatedpol <> 0 Then
      DozeMS(200)
      Exit Sub
    End If
    flushcompol()
    DozeMS(50)
    ComPol.Write(Chr(21))
    DozeMS(50)
    ' Same exchange as pol.savenv, but the read result is discarded.
    retstr = inputstringcompol(indata)
  End Sub

  'Function polgetledcurrent
  'read ledcurrent from sensor
  Public Function polgetledcurrent() As Integer
    Dim retstr As Integer
    Dim indata As String = ""
    Dim values() As String
    If config.service.emulatedpol <> 0 Then
      DozeMS(200)
      Return 100
    End If
    DozeMS(400)
    flushcompol()
    ComPol.Write(Chr(27))
    ComPol.Write("L")
    DozeMS(50)
    retstr = retstr = inputstringcompol(indata)
    values = indata.Split("=")
    ' The text after "=" must fit in Int16, or the conversion throws. The emulated path returns
    ' 100.
    polgetledcurrent = Convert.ToInt16(values(1))
    retstr = retstr = inputstringcompol(indata)
    ComPol.Write("N")
    retstr = retstr = inputstringcompol(indata)
    flushcompol()
  End Function
  'Sub polsetledcurrent
  'set ledcurrent in sensor
  Public Sub polsetledcurrent(ByVal ledcurrent As Byte)
    Dim retstr As Integer
    Dim indata As String = ""
    If config.service.emulatedpol <> 0 Then
      DozeMS(200)
      Exit Sub
    End If
    DozeMS(400)
    flushcompol()
    ComPol.Write(Chr(27))
    ComPol.Write("L")
    DozeMS(50)
    ' Two reply lines are read before "Y" and the value, which is sent with WriteLine's newline.
    retstr = inputstringcompol(indata)
    retstr = inputstringcompol(indata)
    ComPol.Write("Y")
    ComPol.WriteLine(ledcurrent.ToString)
    retstr = inputstringcompol(indata)
    flushcompol()
  End Sub
  'Function polgetprobeconst
  'read probeconst from sensor
  Public Function polgetprobeconst() As Integer
    Dim retstr As Boolean
    Dim values() As String
    Dim probeconst As Integer
    Dim indata As String = ""
    If config.service.emulatedpol <> 0 Then
      DozeMS(600)
      Return 20000
    End If
    probeconst = 0
    DozeMS(400)
    flushcompol()
    ComPol.Write(Chr(27))
    ComPol.Write("p")
    DozeMS(50)
    retstr = inputstringcompol(indata)
    ComPol.Write("?")
    retstr = inputstringcompol(indata)
    values = indata.Split("=")
    ' Reply "name=value" is parsed as Int16, so values above 32767 throw. The emulated path
    ' returns 20000.
    probeconst = Convert.ToInt16(values(1))
    flushcompol()
    Return probeconst
  End Function
  'Function polsetprobeconst
  'set probeconst in sensor
  Public Function polsetprobeconst(ByVal tc As Integer) As Boolean
    Dim retstr As Integer
    Dim values() As String
    Dim indata As String = ""
    If config.service.emulatedpol <> 0 Then
      DozeMS(600)
      Return True
    End If
    DozeMS(400)
    flushcompol()
    ComPol.Write(Chr(27))
    ComPol.Write("p")
    DozeMS(50)
    polsetprobeconst = inputstringcompol(indata)
    ComPol.Write("s")
    ComPol.Write(tc.ToString() & vbCr)
    polsetprobeconst = inputstringcompol(indata)
    values = indata.Split("=")
    ' The result is True when the echoed value is nonzero: a reply ending "=20000" gives True and
    ' "=0" gives False. The read results assigned before it are overwritten.
    retstr = Convert.ToInt16(values(1))
    polsetprobeconst = inputstringcompol(indata)
    flushcompol()
    Return CBool(retstr)
  End Function
  'Procedure polInitPCB
  Public Sub polInitPCB()
    Dim retstr As Boolean
    Dim indata As String = ""
    If config.service.emulatedpol <> 0 Then
      DozeMS(200)
      Exit Sub
    End If
    DozeMS(400)
    flushcompol()
    ComPol.Write(Chr(27))
    ComPol.Write("I")
    DozeMS(50)
    retstr = inputstringcompol(indata)
    ' After ESC "I" the value 255 is sent as a text line.
    ComPol.WriteLine("255")
    retstr = inputstringcompol(indata)
  End Sub
  'Sub sendpolcalib
  'update all cal. consts and factory value in the sensor
  Public Sub sendpolcalib()
    Dim retstr As Integer
    Dim indata As String = ""
    If config.service.emulatedpol <> 0 Then
      DozeMS(800)
      Exit Sub
    End If
    ' The serial number goes first and its result is ignored. Then, after "d", the five values are
    ' each sent as a text line in the current culture after reading the sensor's prompt lines.
    ' savepolnv stores them in the sensor.
    sendserialno(instrument.serialno)
    DozeMS(400)
    flushcompol()
    ComPol.Write("d")
    DozeMS(50)
    retstr = inputstringcompol(indata)
    ComPol.WriteLine(calib.current.spanconst.ToString)
    retstr = inputstringcompol(indata)
    retstr = inputstringcompol(indata)
    ComPol.WriteLine(calib.factory.spanconst.ToString)
    retstr = inputstringcompol(indata)
    retstr = inputstringcompol(indata)
    ComPol.WriteLine(calib.current.vledsp.ToString)
    retstr = inputstringcompol(indata)
    retstr = inputstringcompol(indata)
    ComPol.WriteLine(calib.factory.vledsp.ToString)
    retstr = inputstringcompol(indata)
    retstr = inputstringcompol(indata)
    ComPol.WriteLine(calib.wavconst.ToString)
    retstr = inputstringcompol(indata)
    savepolnv()
    flushcompol()
  End Sub
  Public Sub polbypass(ByRef port As Object)
    Dim Buffer As Byte
    ' Relays bytes both ways without sleeping. Buffer holds the last byte moved in either
    ' direction, so the relay ends once a byte of value 2 passes.
    Do
      'Direct com from the analyzer to the polarimeter
      If frmMeasurementDisplay.serialinterface_DataAvailable(port) Then
        Buffer = frmMeasurementDisplay.serialinterface_ReadByte(port)
        ComPol.Write(Chr(Buffer))
      End If
      If ComPol.BytesToRead > 0 Then
        Buffer = ComPol.ReadByte()
        frmMeasurementDisplay.serialinterface_write(port, Chr(Buffer))
      End If
    Loop Until Buffer = 2
  End Sub
End Module
