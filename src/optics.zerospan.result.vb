' Zeroes and span-calibrates the polarimeter sensor, and defines the result record that is stored
' in and read back from the results database. zeropol sets the zero offset, and directcalibration
' asks the user for a span target and then hands off to executespan, which derives
' calib.current.spanconst from a fresh reading. classresult holds one measurement and turns it
' into SQL column lists, value lists, assignment lists, serial text and display strings.
' fromstring rebuilds a record by field position, so column order must stay the same across
' output, fromstring and the database. The code works on shared module state: polsensor.pol,
' calib.current, methods.selected and the module-level result.
Imports System.IO
Imports System.Text
Partial Module optics

    ''' <summary>
    ''' The first call after program load does a low-level zero and clears phaseavg; later calls
    ''' collect fresh data and do a high-level zero. Either way, a stored offset larger than 1.0 in
    ''' magnitude forces a low-level zero. The offset is then recomputed and the zero is stamped
    ''' with the user and time.
    ''' </summary>
    Sub zeropol()
        ' Static keeps this flag for the life of the process, so only the very first zero takes
        ' the low-level path.
        Static firstzero As Boolean = True   'first time since program load
        If firstzero Then
            polsensor.pol.lowlevelzero()
            polsensor.pol.phaseavg = 0.0F
            firstzero = False
        Else
            polsensor.pol.collect()
            polsensor.pol.highlevelzero()
        End If

        ' This tests the offset saved by the previous zero, because the new one is only computed
        ' below. For example, a stored -1.4 forces a fresh low-level zero on this call.
        If Math.Abs(phaseavgzerooff) > 1.0R Then
            polsensor.pol.lowlevelzero()
            polsensor.pol.phaseavg = 0.0F
        End If

        ' For example, phaseavg 0.3 with an OD correction of 0.1 gives an offset of -0.2.
        phaseavgzerooff = -(polsensor.pol.phaseavg) + odphasecorrection(polsensor.pol.absod)
        polsensor.pol.od = 0.0F 'reset OD to 0

        ' The zero is attributed to users.member(users.loggedin), as in executespan.
        calib.current.lastzeroby = users.member(users.loggedin).name
        ' The date uses configured format index 0 and is followed by a 24-hour time, so the stamp
        ' reads as the date, a space, then HH:mm.
        Dim td As DateTime = Now
        calib.current.lastzerodate = td.ToString(config.datetime.dateformatstring(0)) & " " & td.ToString("HH:mm")
    End Sub

    ''' <summary>
    ''' Runs the whole span calibration. It copies the active geometry into method slot 1 and loops
    ''' a confirm/edit dialog until it is accepted or cancelled. It then switches to averaged
    ''' response, backs up the calibration, waits for enough buffered data, computes and saves the
    ''' span, and pushes it to the sensor. It restores the response setting and the selected method
    ''' at the end.
    ''' </summary>
    Sub directcalibration(ByVal mode As Integer)
        Dim result2 As Double
        ' Both values are saved here so they can be restored on exit, including after a cancel.
        Dim oldmethodnumber As Integer = methods.selected
        Dim readresponse As Integer = config.read.response
        Dim processcancelled As Boolean = False
        ' Slot 1 is the calibration method. It takes resolution and tube length from the active
        ' method, or from slot 0 when methods are not in use.
        If methods.usemethods = usemethodstype.yes Then
            methods.items(1).resol = methods.selectedmethod().resol
            methods.items(1).tubelength = methods.selectedmethod().tubelength
        Else
            methods.items(1).resol = methods.items(0).resol
            methods.items(1).tubelength = methods.items(0).tubelength
        End If
        methods.selected = 1 'CALIBRATION METHOD
        Dim cancelled As Boolean
        Dim msgresult As Integer
        Dim title As String = lang.names(7)
        Dim messagetext As String
        Dim temp As Double
        ' The span aim is shown in the scale's units: with spanaim 10 and consts(1) 2 the dialog
        ' shows 20. The divide below turns 20 back into 10.
        numin.value = calib.current.spanaim * scales.items(scales.findindex(methods.selectedmethod().scale, True)).consts(1)
        ' A result of 1 cancels the whole process, and 4 edits the value and loops to show it
        ' again. Any other result leaves the loop with processcancelled still False, so the
        ' calibration goes ahead.
        Do
            numin.dform = calcnumformat(scales.items(scales.findindex(methods.selectedmethod().scale, True)).dform, methods.selectedmethod.resol)
            messagetext = numin.value.ToString(dformToStringFormat(numin.dform))
            messagetext = LTrim(messagetext)    'this trims the left hand spaces off
            Dim sb As New StringBuilder
            sb.AppendFormat(lang.dialogs(43), messagetext, scales.items(scales.findindex(methods.selectedmethod().scale, True)).id & " " & tcs.items(tcs.findindex(methods.selectedmethod().tc, True)).id)
            messagetext = sb.ToString
            ' This requires a "(" in the formatted text. InStr is 1-based, so subtracting 1 gives
            ' the 0-based index where the line break is inserted before the bracket.
            messagetext = messagetext.Substring(0, InStr(messagetext, "(") - 1) & Chr(13) & Chr(10) & messagetext.Substring(InStr(messagetext, "(") - 1)
            ' Apostrophes in scale ids are shown as degree signs.
            messagetext = messagetext.Replace("'", "°")
            msgresult = msgpopup.showdialog(title, messagetext, lang.keyrefsmuli(1, 0, 27, 16), 2, False, False, False, False, False)
            temp = calib.current.spanaim

            If msgresult = 1 Then   'cancel
                cancelled = True
                processcancelled = True
            ElseIf msgresult = 4 Then
                messagetext = lang.names(102) & " "
                messagetext &= scales.items(scales.findindex(methods.selectedmethod().scale, True)).id
                messagetext &= "  " & lang.names(90) & " "
                messagetext &= tcs.items(tcs.findindex(methods.selectedmethod().tc, True)).id
                numin.dform = calcnumformat(scales.items(scales.findindex(methods.selectedmethod().scale, True)).dform, methods.selectedmethod.resol)
                numin.title = title
                numin.caption = lang.dialogs(12)
                numin.note = messagetext
                Try
                    numin.minst = classnumin.states.negative
                    numin.maxst = classnumin.states.negativeexp
                    ' Entry is limited to -1040..1040. The value later passed to executespan is
                    ' numin.value itself; result2 only gets a copy when the entry is confirmed.
                    numin.showdialoglimitedrange(-1040, 1040, False)
                    If numin.action = classnumin.actionresults.entered Then
                        result2 = numin.value
                    End If
                Catch ex As Exception
                    msgpopup.showdialog(lang.dialogs(9), "Calibration error - Check scale.", ",,," & lang.keyrefs(16), 3, False, False, False, False, False)
                    numin.action = classnumin.actionresults.quit
                End Try
                ' The note is cleared so that later numeric entries do not carry the scale text.
                numin.note = ""
            Else
                cancelled = True
            End If
        Loop Until cancelled

        If Not processcancelled Then
            If methods.usemethods = usemethodstype.yes Then methods.selected = 1
            'turn on average reading and save existing setting
            If config.read.response < 2 Then
                config.read.response = 2    'average
                Call updatereadresponse()
            End If
            ' The calibration is backed up before executespan changes calib.current.
            calib.backup()
            Dim sresult As DialogResult
            polsensor.pol.collect()
            ' While the buffer status is below 3, a wait dialog is shown, and only an OK from it
            ' lets the span go ahead.
            If polsensor.pol.polbufstatus < 3 Then
                sresult = MenuCalibSpanWait.ShowDialog
            Else
                sresult = DialogResult.OK
            End If

            If sresult = DialogResult.OK Then
                'use the entered values instead of collected ones
                executespan(numin.value)
                ' Converts back to base units using the same consts(1) factor that was applied
                ' when the dialog opened.
                calib.current.spanaim = numin.value / scales.items(scales.findindex(methods.items(methods.selected).scale, True)).consts(1)
                calib.save()

                ' Recalculates with the new constant before it is sent to the sensor.
                calcpol(True, True)
                polsensor.sendpolcalib() 'DO POL

                ' saved = 5 marks this result as a calibration; savetodatabase sets 3 instead.
                result.saved = 5
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(13), lang.keyrefsmuli(1, 0, 0, 0), 5, False, False, False, False, False)
            Else
                messagetext = ""
            End If
            If readresponse <> config.read.response Then
                config.read.response = CByte(readresponse)
                Call updatereadresponse()
            End If
        End If

        ' Runs on every path, so the user's method selection is never left on calibration slot 1.
        methods.selected = CByte(oldmethodnumber)

    End Sub
    ''' <summary>
    ''' Computes the span constant. It first sets the constant to 1 so that calcpol returns an
    ''' uncorrected reading, then collects fresh data, records the LED and temperature, and
    ''' calculates. The constant is spanaim × multi ÷ reading: for a target of 20, multi 1 and a
    ''' reading of 19.6 it is about 1.0204. With Double division, a reading of 0 gives Infinity or
    ''' NaN rather than an exception.
    ''' </summary>
    Sub executespan(ByVal spanaim As Double)
        'assumes number of readings has already been collected
        Dim temp1 As String
        Dim valueasstringin As String = ""
        Dim temp As String = ""
        ' This must come before calcpol, otherwise the old constant would scale the reading used
        ' as the divisor.
        calib.current.spanconst = 1.0R 'set to one for the calibration
        polsensor.pol.collect()

        calib.current.vledsp = polsensor.pol.cvled
        instrument.wavecorrspantemp = polsensor.pol.temps(1)

        calcpol(True, True)
        calib.current.spanconst = spanaim * methods.items(methods.selected).multi / result.reading
        calib.current.lastspanday = Now
        calib.current.lastspandate = calib.current.lastspanday.ToString(config.datetime.dateformatstring(0)) & " " & calib.current.lastspanday.ToString("HH:mm")
        calib.current.lastspanby = users.member(users.loggedin).name

        ' The target is formatted with the selected scale's format and resolution, and leading
        ' padding is trimmed.
        valueasstringin = spanaim.ToString(dformToStringFormat(calcnumformat(scales.items(scales.findindex(methods.selectedmethod().scale, True)).dform, methods.selectedmethod.resol)))
        valueasstringin = LTrim(valueasstringin)    'this trims the left hand spaces off
        ' The details hold the target, temperature 0 and OD to one decimal, plus the scale and tc
        ' ids. The log line adds the phase to three decimals before closing the bracket.
        temp1 = valueasstringin & " " & result.temp(0).ToString("0.0") & " " & result.od.ToString("0.0") & _
            "  (" & scales.items(scales.findindex(methods.items(methods.selected).scale, True)).id & _
                "," & tcs.items(tcs.findindex(methods.items(methods.selected).tc, True)).id
        calib.current.lastspandetails = temp1 & ")"
        syslog.add(classsyslog.types.calib, "Span " & temp1 & "," & workings.phase.ToString("0.000") & ")")
    End Sub

    Partial Public Class classresult
        ''' <summary>
        ''' temp and misc each have six elements (0..5) and eqconsts has seven. output and
        ''' fromstring use only temp and misc 0..4, while copycontents copies all six.
        ''' </summary>
        Public i As Long
        Public saved As Byte
        Public reading As Double
        Public numformat As Integer
        Public temp(5) As Single
        Public misc(5) As Double
        Public batch, user, time, vdate As String
        Public method As New classmethods.classmethod
        Public selectedmethod As Byte
        Public selectedmethodname As String
        Public selectedscale As String
        Public selectedtc As String
        Public equation As Byte
        Public limitcount As Byte
        Public limlo As Byte
        Public limhi As Byte
        Public secreading As Double
        Public secnumformat As Integer
        Public selectedsecscale As String
        Public selectedsectc As String
        Public eqconsts(6) As Single
        Public tubelength As Single
        Public od As Single
        Public stabstatus As String
        Public datenum As DateTime
        Public lastzero As String
        Public lastspan As String
        Public software As String
        Public serialno As String
        Public servicestatus As String = ""

        ''' <summary>
        ''' Formats the stored date string through the configured date format.
        ''' </summary>
        Public Function rdate() As String
            rdate = config.datetime.datestrformat(vdate)
        End Function

        ''' <summary>
        ''' Returns tubelength divided by 100, so a stored 200 gives 2.0.
        ''' </summary>
        Public Function tubelengthdm() As Single
            tubelengthdm = tubelength / 100
        End Function
        ''' <summary>
        ''' Copies each field from source into the existing arrays of destination, so the two
        ''' records do not share array storage. It does not copy method, lastzero, lastspan,
        ''' software, serialno or servicestatus.
        ''' </summary>
        Public Sub copycontents(ByRef source As classresult, ByRef destination As classresult)
            Dim i As Byte
            destination.i = source.i
            destination.saved = source.saved
            destination.reading = source.reading
            destination.numformat = source.numformat
            destination.tubelength = source.tubelength
            For i = 0 To 5
                destination.temp(i) = source.temp(i)
                destination.misc(i) = source.misc(i)
                destination.eqconsts(i) = source.eqconsts(i)
            Next i
            destination.eqconsts(6) = source.eqconsts(6)
            destination.batch = source.batch
            destination.user = source.user
            destination.datenum = source.datenum
            destination.time = source.time
            destination.vdate = source.vdate
            destination.selectedmethod = source.selectedmethod
            destination.selectedmethodname = source.selectedmethodname
            destination.selectedscale = source.selectedscale
            destination.selectedtc = source.selectedtc
            destination.equation = source.equation
            destination.limitcount = source.limitcount
            destination.limlo = source.limlo
            destination.limhi = source.limhi
            destination.secreading = source.secreading
            destination.secnumformat = source.secnumformat
            destination.selectedsecscale = source.selectedsecscale
            destination.selectedsectc = source.selectedsectc
            destination.od = source.od
            destination.stabstatus = source.stabstatus
        End Sub

        ''' <summary>
        ''' Has three modes. columnsonly gives the column header list, and dataonly gives the
        ''' matching values in the same order for an insert. Any other mode gives name=value
        ''' assignments. The assignment form leaves out batch and writes od twice, as quality and as
        ''' od. Adding a field means changing the column list, the values list and the fromstring
        ''' positions together.
        ''' </summary>
        Public Function output(ByVal outputmode As outputmodes, Optional ByVal includeindex As Boolean = True) As String
            Dim i2 As Byte
            output = ""
            If outputmode = outputmodes.columnsonly Then
                output = "i,reading,numformat,temp_0,temp_1,temp_2,temp_3,temp_4,"
                output &= "misc_0,misc_1,misc_2,misc_3,misc_4,batch,[user],time,date,"
                output &= "selectedmethod,selectedmethodname,selectedscale,selectedtc,"
                output &= "equation,limitcount,limlo,limhi,secreading,secnumformat,"
                output &= "selectedsecscale,selectedsectc,"
                output &= "eqconsts_0,eqconsts_1,eqconsts_2,eqconsts_3,eqconsts_4,eqconsts_5,eqconsts_6,"
                output &= "tubelength,od,stabstat"
            ElseIf outputmode = outputmodes.dataonly Then
                ' Leaving out the index lets a caller build a value list without the i column.
                If includeindex Then output = i.ToString & ","
                output &= reading.ToString & ","
                output &= numformat.ToString & ","
                For i2 = 0 To 4
                    output &= temp(i2).ToString & ","
                Next i2
                For i2 = 0 To 4
                    output &= misc(i2).ToString & ","
                Next i2
                ' Free-text fields go through SQL.FormatString inside quotes. time, vdate and
                ' stabstatus are quoted as they are.
                output &= "'" & SQL.FormatString(batch) & "',"
                output &= "'" & SQL.FormatString(user) & "',"
                output &= "'" & time & "',"
                output &= "'" & vdate & "',"
                output &= selectedmethod.ToString & ","
                output &= "'" & SQL.FormatString(selectedmethodname) & "',"
                output &= "'" & SQL.FormatString(selectedscale) & "',"
                output &= "'" & SQL.FormatString(selectedtc) & "',"
                output &= equation.ToString & ","
                output &= limitcount.ToString & ","
                output &= limlo.ToString & ","
                output &= limhi.ToString & ","
                output &= secreading.ToString & ","
                output &= secnumformat.ToString & ","
                output &= "'" & SQL.FormatString(selectedsecscale) & "',"
                output &= "'" & SQL.FormatString(selectedsectc) & "',"
                For i2 = 0 To 6
                    output &= eqconsts(i2).ToString & ","
                Next i2
                output &= tubelength.ToString & ","
                output &= od.ToString & ","
                output &= "'" & stabstatus & "'"
            Else
                If includeindex Then output = "i=" & i.ToString & ","
                output &= "reading=" & reading.ToString & ","
                output &= "numformat=" & numformat.ToString & ","
                For i2 = 0 To 4
                    ' Chr(48 + i2) gives the digit characters '0' to '4' for the column suffix.
                    output &= "temp_" & Chr(48 + i2) & "=" & temp(i2).ToString & ","
                Next i2
                output &= "quality=" & od.ToString & ","
                For i2 = 0 To 4
                    output &= "misc_" & Chr(48 + i2) & "=" & misc(i2).ToString & ","
                Next i2
                output &= "[user]='" & SQL.FormatString(user) & "',"
                output &= "time='" & time & "',"
                output &= "date='" & vdate & "',"
                output &= "selectedmethod=" & selectedmethod.ToString & ","
                output &= "selectedmethodname='" & SQL.FormatString(selectedmethodname) & "',"
                output &= "selectedscale='" & SQL.FormatString(selectedscale) & "',"
                output &= "selectedtc='" & SQL.FormatString(selectedtc) & "',"
                output &= "equation=" & equation.ToString & ","
                output &= "limitcount=" & limitcount.ToString & ","
                output &= "limlo=" & limlo.ToString & ","
                output &= "limhi=" & limhi.ToString & ","
                output &= "secreading=" & secreading.ToString & ","
                output &= "secnumformat=" & secnumformat.ToString & ","
                output &= "selectedsecscale='" & SQL.FormatString(selectedsecscale) & "',"
                output &= "selectedsectc='" & SQL.FormatString(selectedsectc) & "',"
                For i2 = 0 To 6
                    output &= "eqconsts_" & Chr(48 + i2) & "=" & eqconsts(i2).ToString & ","
                Next i2
                output &= "tubelength=" & tubelength.ToString & ","
                output &= "od=" & od.ToString & ","
                output &= "stabstaus='" & stabstatus & "'"
            End If
        End Function

        ''' <summary>
        ''' Writes one value per CRLF-terminated line in a fixed order. reading, tubelength and misc
        ''' use E6 format, while temperatures, OD and eqconsts use one decimal. Only eqconsts 0..5
        ''' are sent.
        ''' </summary>
        Public Function outputresulttoserial() As String
            Dim i2 As Byte
            outputresulttoserial = reading.ToString("E6") & vbCrLf
            outputresulttoserial = outputresulttoserial & numformat.ToString() & vbCrLf
            outputresulttoserial &= od.ToString("0.0") & vbCrLf
            outputresulttoserial &= tubelength.ToString("E6") & vbCrLf
            outputresulttoserial &= stabstatus & vbCrLf

            For i2 = 0 To 5
                outputresulttoserial &= eqconsts(i2).ToString("0.0") & vbCrLf
            Next i2
            ' A fixed "0" line fills the concentration position.
            outputresulttoserial &= "0" & vbCrLf 'for now no conc value

            For i2 = 0 To 4
                outputresulttoserial &= temp(i2).ToString("0.0") & vbCrLf
            Next i2

            For i2 = 0 To 4
                outputresulttoserial &= misc(i2).ToString("E6") & vbCrLf
            Next i2

            outputresulttoserial &= batch & vbCrLf
            outputresulttoserial &= user & vbCrLf
            outputresulttoserial &= time & vbCrLf
            outputresulttoserial &= vdate & vbCrLf

            outputresulttoserial &= selectedmethodname & vbCrLf
            outputresulttoserial &= selectedscale & vbCrLf
            outputresulttoserial &= selectedtc & vbCrLf

            outputresulttoserial &= limitcount.ToString() & vbCrLf
            outputresulttoserial &= limlo.ToString() & vbCrLf
            outputresulttoserial &= limhi.ToString() & vbCrLf
        End Function

        ''' <summary>
        ''' Sets i to the current row count before inserting, so the new row's index equals that
        ''' count: with 12 rows the new one gets i = 12. The saved flag is set on the module-level
        ''' result, not on this instance.
        ''' </summary>
        Public Function savetodatabase() As Boolean
            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\results.sdf", "<database-password>")
            i = SQL.Count("results", "i", "")
            SQL.Add_To_Table("results", output(outputmodes.columnsonly), output(outputmodes.dataonly))
            optics.result.saved = 3
            SQL.DB_Open(False, "", "")
        End Function

        ''' <summary>
        ''' Removes every row from the results table.
        ''' </summary>
        Public Function clearall() As Boolean
            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\results.sdf", "<database-password>")
            SQL.Delete_All("results")
            SQL.DB_Open(False, "", "")
        End Function

        ''' <summary>
        ''' Selects the columns in output's header order for row i and splits the returned text on
        ''' tabs. fromstring then reads the fields by position. keepopen leaves the connection open
        ''' for repeated loads, as exporttousb does; closedatabase closes it.
        ''' </summary>
        Public Function loadfromdatabase(ByVal i As Long, Optional ByVal keepopen As Boolean = False) As Boolean
            Dim temp As String = ""
            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\results.sdf", "<database-password>")
            SQL.Get_Text_Generic(output(outputmodes.columnsonly), "results", "i=" & i.ToString, temp)
            fromstring(temp.Split(vbTab))
            If Not keepopen Then SQL.DB_Open(False, "", "")
        End Function

        ''' <summary>
        ''' The range is inclusive at both ends. Parsing goes through the same positional
        ''' fromstring.
        ''' </summary>
        Public Function loadmultifromdatabase(ByVal istart As Long, ByVal iend As Long, Optional ByVal keepopen As Boolean = False) As Boolean
            Dim temp As String = ""
            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\results.sdf", "<database-password>")
            SQL.Get_Text_GenericMulti(output(outputmodes.columnsonly), "results", "i>=" & istart.ToString & " and i<=" & iend.ToString, temp)
            fromstring(temp.Split(vbTab))
            If Not keepopen Then SQL.DB_Open(False, "", "")
        End Function

        Public Sub closedatabase()
            SQL.DB_Open(False, "", "")
        End Sub

        ''' <summary>
        ''' With keepopen set, the connection stays open for a following load.
        ''' </summary>
        Public Function noofsavedresults(Optional ByVal keepopen As Boolean = False) As Long
            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\results.sdf", "<database-password>")
            noofsavedresults = SQL.Count("results", "i", "")

            If Not keepopen Then SQL.DB_Open(False, "", "")
        End Function
        ''' <summary>
        ''' Fills entries 0..7, so the caller's array needs at least eight elements. Entry 7 holds
        ''' the method name when methods are in use, and otherwise the scale (with degree signs)
        ''' followed by the tc.
        ''' </summary>
        Public Sub tostringarray(ByRef stringarray() As String)
            stringarray(0) = vdate
            stringarray(1) = time
            stringarray(2) = batch
            stringarray(3) = user
            stringarray(4) = formatreading(reading, numformat)
            stringarray(5) = temp(0).ToString("0.0")
            stringarray(6) = od.ToString("0.0")
            If methods.usemethods = usemethodstype.yes Then
                stringarray(7) = selectedmethodname
            Else
                stringarray(7) = selectedscale.Replace("'", "°") & " " & selectedtc
            End If
        End Sub
        ''' <summary>
        ''' Field positions 0..38 follow the columnsonly order. An unparsable reading becomes
        ''' 999999, and an unparsable misc or eqconsts value keeps its previous value. Any other bad
        ''' field throws to the caller.
        ''' </summary>
        Public Sub fromstring(ByRef stringarray() As String)
            'note does not use the vdate and vtime which are used for the readings and history databases.
            Dim ii As Integer
            i = Convert.ToInt64(stringarray(0))

            Try
                reading = Convert.ToSingle(stringarray(1))
            Catch ex As Exception
                reading = 999999
            End Try

            numformat = Convert.ToInt16(stringarray(2))
            For ii = 0 To 4
                temp(ii) = Convert.ToSingle(stringarray(3 + ii))
            Next
            For ii = 0 To 4
                Try
                    misc(ii) = Convert.ToSingle(stringarray(8 + ii))
                Catch ex As Exception

                End Try
            Next

            batch = stringarray(13)
            user = stringarray(14)
            time = stringarray(15)
            vdate = stringarray(16)

            selectedmethod = Convert.ToByte(stringarray(17))
            selectedmethodname = stringarray(18)
            selectedscale = stringarray(19)
            selectedtc = stringarray(20)

            equation = Convert.ToByte(stringarray(21))
            limitcount = Convert.ToByte(stringarray(22))
            limlo = Convert.ToByte(stringarray(23))
            limhi = Convert.ToByte(stringarray(24))

            secreading = Convert.ToSingle(stringarray(25))
            secnumformat = Convert.ToInt16(stringarray(26))
            selectedsecscale = stringarray(27)
            selectedsectc = stringarray(28)

            For ii = 0 To 6
                Try
                    eqconsts(ii) = Convert.ToSingle(stringarray(29 + ii))
                Catch ex As Exception

                End Try
            Next
            tubelength = Convert.ToSingle(stringarray(36))
            od = Convert.ToSingle(stringarray(37))
            stabstatus = stringarray(38)
        End Sub

        ''' <summary>
        ''' Checks each limit of the selected method. Limit n (0-based) owns bit n of limlo and
        ''' limhi. If a limit at index 2 matches the parameter and limlo is 4, bit 2 is set and the
        ''' result is True. The flags are read from the module-level result.
        ''' </summary>
        Public Function limitfailed(ByVal parameter As classmethods.classmethod.classlimits.parameters) As Boolean
            Dim i1 As Byte
            limitfailed = False
            For i1 = 1 To methods.items(methods.selected).limits.items.Count
                If methods.items(methods.selected).limits.items(i1 - 1).parameter = parameter Then
                    If (result.limlo And (1 << (i1 - 1))) <> 0 Or (result.limhi And (1 << (i1 - 1))) <> 0 Then
                        limitfailed = True
                    End If
                End If
            Next i1
        End Function

        ''' <summary>
        ''' Exports results to a CSV file in a timestamped folder under the serial number on the USB
        ''' disk, and only when exactly one disk is attached. Rows are read one by one into the
        ''' module-level result, starting at the first index with the filter date, or at 0 when
        ''' there is no filter. Each row is written with its index. Any write error shows a message,
        ''' and the method returns True only when no error was flagged.
        ''' </summary>
        Public Function exporttousb(ByRef picprogress As PictureBox, ByVal filterdate As String, ByVal _noofsavedresults As Long, ByRef picboxIcon As PictureBox) As Boolean
            Dim s, temp2 As String
            Dim i As Integer
            Dim error2, retstatus As Boolean
            Dim sw As StreamWriter = Nothing
            Dim pi As Integer = 0
            temp2 = ""
            retstatus = False
            error2 = False
            picprogress.Visible = True
            drawprogress(picprogress, picboxIcon, lang.names(130), "")
            Dim exportdirectory As DirectoryInfo
            ' With no disk, or with more than one, a message says which case applies and nothing
            ' is written.
            If usbdisk.noofusbdisks(True) = 1 Then
                If usbdisk.singleusbdiskname(temp2) Then  'only proceed if one drive is attached
                    exportdirectory = New System.IO.DirectoryInfo(temp2 & "\" & instrument.serialno & "\Exported Results\" & Now.ToString("yyMMdd_HHmmss"))
                    If Not exportdirectory.Exists Then
                        Try
                            exportdirectory.Create()
                        Catch ex As Exception
                            retstatus = False
                        End Try
                    End If

                    Try
                        sw = New StreamWriter(exportdirectory.FullName & "\results.csv")
                    Catch ex As Exception
                        error2 = True
                    End Try

                    If Not error2 Then
                        If filterdate <> "" Then
                            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\results.sdf", "<database-password>")
                            ' The export starts at the lowest index with the matching date and
                            ' continues through consecutive indexes.
                            i = SQL.Min("results", "i", "date='" & SQL.FormatString(filterdate) & "'")
                        End If

                        ' The header is the CSV column list prefixed with an index column.
                        s = "index," & result.outputcsv(True, True, False)
                        Try
                            sw.WriteLine(s)
                        Catch ex As Exception
                            error2 = True
                        End Try
                    End If

                    ' Stops early on the first write failure. Otherwise it writes exactly
                    ' _noofsavedresults rows.
                    While pi < _noofsavedresults And Not error2
                        drawprogress(picprogress, picboxIcon, lang.names(231) & (pi + 1).ToString & lang.names(88) & _noofsavedresults.ToString, "")
                        result.loadfromdatabase(i, True)
                        s = i.ToString & "," & result.outputcsv(False, True, False)
                        Try
                            sw.WriteLine(s)
                        Catch ex As Exception
                            error2 = True
                        End Try
                        i += 1
                        pi += 1
                    End While

                    Try
                        sw.Close()
                        syslog.add(classsyslog.types.info, "Saved results exported to USB (" & exportdirectory.FullName & ")")
                    Catch ex As Exception
                        error2 = True
                    End Try
                    SQL.DB_Open(False, "", "")

                    retstatus = True

                Else
                    error2 = False
                End If
            Else
                If usbdisk.noofusbdisks(True) = 0 Then
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(218, 1), lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False)
                Else
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(224, 2), lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False)
                End If

            End If

            ' This runs after the progress display, so the error message is shown here.
            If error2 Then 'message does not show so check here
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(282), lang.keyrefsmuli(1, 0, 0, 0), 3, False, False, False, False, False)
                retstatus = False
            End If

            picprogress.Visible = False
            Return retstatus

        End Function

        Public Function formattedreading() As String
            Return formatreading(reading, numformat)
        End Function
    End Class

End Module
