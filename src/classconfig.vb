Imports System.Net

''' <summary>
''' The member values are used as the index that dateformatstring takes and as the Byte stored under
''' datetime_format, so renumbering them changes how saved settings read back.
''' </summary>
Public Enum enumdatetimeformats As Byte
    ddmm_yyyy = 0
    mmdd_yyyy = 1
End Enum

''' <summary>
''' The instrument's settings, one group per setup menu. Each value is a row of the CONFIG.SDF table
''' config (lookup, value), the lookup being group_member, e.g. record_mode.
''' </summary>
Public Class classconfig
    ''' <summary>
    ''' Every group's opendb opens this file. SQL.DB_Open returns at once when this is already the
    ''' open file, so nested load and save calls share one connection.
    ''' </summary>
    Public Const CONFIGDB As String = "\SDMemory\PRILATEC\Databases\CONFIG.SDF"
    Public service As New classservice
    Public record As New classrecord
    Public serial As New classserial
    Public glp As New classglp
    Public datetime As New classdatetime
    Public disp As New classdisp
    Public read As New classread
    Public temp As New classtemp
    Public calib As New classcalibration

    ' A stored value is read into value; False leaves it as it was.
    Friend Shared Function readvalue(ByVal lookup As String, ByRef value As String) As Boolean
        ' Only the first matching row is read. When this returns False, value has still been
        ' overwritten with "", because readtext clears its result first. The loaders here only use
        ' s after True, so their fields keep whatever they held before.
        Return SQL.Get_Text_Generic("value", "config", "lookup='" & lookup & "'", value)
    End Function
    ' Updates the row, or adds it when there is none yet.
    Friend Shared Sub writevalue(ByVal lookup As String, ByVal value As String)
        ' Reading first decides between UPDATE and INSERT, so a lookup keeps a single row as long
        ' as rows are only added here. The value always goes in as quoted text through
        ' FormatString: it's becomes 'it''s', and numbers are stored as their text. The Boolean
        ' results of both calls are dropped, so a failed write goes unnoticed.
        Dim stored As String = ""
        If readvalue(lookup, stored) Then
            SQL.Set_Text_Generic("value", "config", "lookup='" & lookup & "'", "'" & SQL.FormatString(value) & "'")
        Else
            SQL.Add_To_Table("config", "lookup,value", "'" & lookup & "','" & SQL.FormatString(value) & "'")
        End If
    End Sub
    ''' <summary>
    ''' When the settings file is already open, this returns without reopening; otherwise it opens
    ''' CONFIGDB in place of whatever file was open.
    ''' </summary>
    Friend Shared Sub opendb()
        SQL.DB_Open(True, CONFIGDB, "CONFIG_DB_PASSWORD")
    End Sub
    ''' <summary>
    ''' keepdbopen True leaves the file open for a caller that goes on using it. With False, DB_Open
    ''' clears SQL_Database_Filename, so the next opendb opens the file afresh instead of taking the
    ''' early return.
    ''' </summary>
    Friend Shared Sub closedb(ByVal keepdbopen As Boolean)
        If Not keepdbopen Then SQL.DB_Open(False, "", "")
    End Sub

    ''' <summary>
    ''' Loads every group but service, which power-up loads first, and switches to the stored
    ''' language (power-up starts in English).
    ''' </summary>
    Public Sub loadfromdatabase()
        ' The file is opened once here. Each load(True) below finds it already open and skips
        ' reopening, and its closedb(True) leaves it open for the next group. Each group reads
        ' only its own lookups, so the order of the loads does not change the values.
        opendb()
        record.load(True)
        serial.load(True)
        glp.load(True)
        datetime.load(True)
        disp.load(True)
        read.load(True)
        temp.load(True)
        calib.load(True)
        ' This closes the file that every load(True) above kept open.
        closedb(False)
        ' This runs after the database is closed. An empty stored language keeps the loaded one.
        ' The comparison ignores case, so "english" against a loaded "English" does not reload.
        If disp.language <> "" And disp.language.ToLower <> lang.loaded.ToLower Then lang.loadlanguage(disp.language)
    End Sub

    ' Factory settings of the groups of the READING, RECORDING and SYSTEM setup menus, stored.
    Public Sub initialise_reading()
        ' Fresh instances take their field initialisers as factory values. Any reference taken
        ' earlier to the old read or temp object keeps the old values, so holders must fetch these
        ' fields again after this call.
        read = New classread
        temp = New classtemp
        ' save(True) keeps the file open for the next save. The last save in each of these
        ' routines uses its default False and closes the file.
        read.save(True)
        temp.save()
    End Sub
    Public Sub initialise_recording()
        record = New classrecord
        serial = New classserial
        glp = New classglp
        record.save(True)
        serial.save(True)
        glp.save()
    End Sub
    Public Sub initialise_system()
        datetime = New classdatetime
        disp = New classdisp
        calib = New classcalibration
        datetime.save(True)
        disp.save(True)
        calib.save()
    End Sub

    ''' <summary>
    ''' True when the settings database at path (e.g. a backup's copy) was made by this platform.
    ''' </summary>
    Public Function checkcompatibility(ByVal path As String, ByVal platformid As String, ByVal keepdbopen As Boolean) As Boolean
        ' This opens path itself rather than CONFIGDB. A missing platformid row gives False, and
        ' AndAlso then skips the comparison. With keepdbopen True, the file at path stays open; a
        ' later opendb sees a different name and opens CONFIGDB in its place.
        Dim stored As String = ""
        SQL.DB_Open(True, path, "CONFIG_DB_PASSWORD")
        checkcompatibility = readvalue("platformid", stored) AndAlso stored = platformid
        closedb(keepdbopen)
    End Function

    ''' <summary>
    ''' loadfromdatabase leaves this group out, so it is loaded only through its own load.
    ''' </summary>
    Public Class classservice
        Public Enum debugmodes As Byte
            off = 0
            reading = 1
        End Enum
        ' Factory state, as the packing preset leaves it.
        Public activesyncenabled As Byte = 0
        Public autocalib As Byte = 1
        Public debugmode As debugmodes = debugmodes.off
        Public emulatedpol As Byte = 0
        Public fanmode As Byte = 0
        ''' <summary>
        ''' The value is written with ToString and read back with CSng, both under the current
        ''' culture, so "10.5" is written and parsed with the same decimal separator.
        ''' </summary>
        Public mincontroltemp As Single = 10.0
        Public maxcontroltemp As Single = 70.0
        Public networkcomms As Byte = 1
        Public recordtempdata As Byte = 0
        Public setupwizard As Byte = 1
        Public startupgreeting As String = ""
        Public startuplock As Byte = 0
        Public tecadjust As Byte = 0
        Public usezebraprinter As Byte = 0

        ''' <summary>addmissing stores the current value of every setting that has no row yet.</summary>
        Public Sub load(Optional ByVal keepdbopen As Boolean = False, Optional ByVal addmissing As Boolean = False)
            Dim s As String = ""
            opendb()
            ' If a stored text cannot be converted, such as "300" for a Byte, the conversion
            ' throws out of load before closedb runs, and the fields read so far stay changed.
            If readvalue("service_activesyncenabled", s) Then activesyncenabled = CByte(s)
            If readvalue("service_autocalib", s) Then autocalib = CByte(s)
            ' The Byte from CByte converts implicitly into the enum, so any number from 0 to 255
            ' is accepted, including ones that name no member.
            If readvalue("service_debugmode", s) Then debugmode = CByte(s)
            If readvalue("service_emulatedpol", s) Then emulatedpol = CByte(s)
            If readvalue("service_fanmode", s) Then fanmode = CByte(s)
            If readvalue("service_mincontroltemp", s) Then mincontroltemp = CSng(s)
            If readvalue("service_maxcontroltemp", s) Then maxcontroltemp = CSng(s)
            If readvalue("service_networkcomms", s) Then networkcomms = CByte(s)
            If readvalue("service_recordtempdata", s) Then recordtempdata = CByte(s)
            If readvalue("service_setupwizard", s) Then setupwizard = CByte(s)
            If readvalue("service_startupgreeting", s) Then startupgreeting = s
            If readvalue("service_startuplock", s) Then startuplock = CByte(s)
            If readvalue("service_tecadjust", s) Then tecadjust = CByte(s)
            If readvalue("service_usezebraprinter", s) Then usezebraprinter = CByte(s)
            ' save rewrites every lookup, not only the missing ones. Rows just read are updated
            ' with the same values, and absent rows are inserted with the field as it stands,
            ' which is still its initialiser. save(True) keeps the file open so that closedb below
            ' decides.
            If addmissing Then save(True)
            closedb(keepdbopen)
        End Sub
        Public Sub save(Optional ByVal keepdbopen As Boolean = False)
            opendb()
            writevalue("service_activesyncenabled", activesyncenabled.ToString)
            writevalue("service_autocalib", autocalib.ToString)
            ' CByte makes the enum store as "0" or "1". The enum's own ToString would give its
            ' name, "off", which CByte in load cannot convert.
            writevalue("service_debugmode", CByte(debugmode).ToString)
            writevalue("service_emulatedpol", emulatedpol.ToString)
            writevalue("service_fanmode", fanmode.ToString)
            writevalue("service_mincontroltemp", mincontroltemp.ToString)
            writevalue("service_maxcontroltemp", maxcontroltemp.ToString)
            writevalue("service_networkcomms", networkcomms.ToString)
            writevalue("service_recordtempdata", recordtempdata.ToString)
            writevalue("service_setupwizard", setupwizard.ToString)
            writevalue("service_startupgreeting", startupgreeting)
            writevalue("service_startuplock", startuplock.ToString)
            writevalue("service_tecadjust", tecadjust.ToString)
            writevalue("service_usezebraprinter", usezebraprinter.ToString)
            closedb(keepdbopen)
        End Sub
        ''' <summary>ActiveSync connects on its own over USB only while enabled.</summary>
        Public Sub activesyncenableupdateregistry()
            ' CreateSubKey opens the key when it exists and creates it otherwise. CInt makes
            ' SetValue store a DWORD rather than a string. Only the registry changes here: the
            ' field must already hold the wanted value, and nothing is written to the database.
            Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("ControlPanel\Comm")
            key.SetValue("AutoCnct", CInt(activesyncenabled))
            key.Close()
        End Sub
    End Class

    Public Class classrecord
        Public Enum sortorder As Byte
            oldestfirst = 0
            newestfirst = 1
        End Enum
        Public mode As Byte = 0 '0 none, 1 print, 2 save, 3 save and print, 4 statistics, 5 multi
        Public printer As Byte = 0 '0 none, 1 USB serial adapter, 2 USB printer, 3 PDF, 4 network
        Public printerbaud As Long = 9600
        Public printerwordlen As Byte = 1 '0 7E1, 1 8N1
        Public printeripaddress As IPAddress = IPAddress.Any
        Public limsformat As Byte = 0 '0 off, 1 CSV, 2 XML
        Public limsdest As Byte = 0 '0 USB serial, 1 network, 2 USB disk
        Public syslogfilter As Integer = 207
        Public syslogorder As sortorder = sortorder.oldestfirst
        Public multiinterval As Integer = 60 'seconds
        Public multiduration As Integer = 0 'minutes, 0 unlimited

        ''' <summary>
        ''' This copies all eleven fields. printeripaddress is a reference, so both objects then
        ''' share one IPAddress instance. ByRef is not needed to write the fields, since destination
        ''' is a class.
        ''' </summary>
        Public Sub copycontents(ByRef destination As classrecord)
            destination.mode = mode
            destination.printer = printer
            destination.printerbaud = printerbaud
            destination.printerwordlen = printerwordlen
            destination.printeripaddress = printeripaddress
            destination.limsformat = limsformat
            destination.limsdest = limsdest
            destination.syslogfilter = syslogfilter
            destination.syslogorder = syslogorder
            destination.multiinterval = multiinterval
            destination.multiduration = multiduration
        End Sub
        ''' <summary>
        ''' Or, unlike OrElse, evaluates every comparison. The address is compared with Equals, so
        ''' two separate IPAddress objects holding the same address count as equal. Every field that
        ''' copycontents copies is compared, so a copy followed by this call gives False.
        ''' </summary>
        Public Function different(ByRef comparedto As classrecord) As Boolean
            Return comparedto.mode <> mode Or comparedto.printer <> printer Or comparedto.printerbaud <> printerbaud _
                Or comparedto.printerwordlen <> printerwordlen Or Not comparedto.printeripaddress.Equals(printeripaddress) _
                Or comparedto.limsformat <> limsformat Or comparedto.limsdest <> limsdest Or comparedto.syslogfilter <> syslogfilter _
                Or comparedto.syslogorder <> syslogorder Or comparedto.multiinterval <> multiinterval Or comparedto.multiduration <> multiduration
        End Function
        Public Sub load(Optional ByVal keepdbopen As Boolean = False)
            Dim s As String = ""
            opendb()
            If readvalue("record_mode", s) Then mode = CByte(s)
            If readvalue("record_printer", s) Then printer = CByte(s)
            If readvalue("record_printerbaud", s) Then printerbaud = CLng(s)
            If readvalue("record_printerwordlen", s) Then printerwordlen = CByte(s)
            ' IPAddress.Parse throws on text that is not an address, which ends load before
            ' closedb.
            If readvalue("record_printeripaddress", s) Then printeripaddress = IPAddress.Parse(s)
            If readvalue("record_limsformat", s) Then limsformat = CByte(s)
            If readvalue("record_limsdest", s) Then limsdest = CByte(s)
            If readvalue("record_syslogfilter", s) Then syslogfilter = CInt(s)
            ' CByte gives the Byte that the enum takes implicitly. Any stored number, not only 0
            ' or 1, is accepted.
            If readvalue("record_syslogorder", s) Then syslogorder = CByte(s)
            If readvalue("record_multiinterval", s) Then multiinterval = CInt(s)
            If readvalue("record_multiduration", s) Then multiduration = CInt(s)
            closedb(keepdbopen)
        End Sub
        Public Sub save(Optional ByVal keepdbopen As Boolean = False)
            opendb()
            writevalue("record_mode", mode.ToString)
            writevalue("record_printer", printer.ToString)
            writevalue("record_printerbaud", printerbaud.ToString)
            writevalue("record_printerwordlen", printerwordlen.ToString)
            writevalue("record_printeripaddress", printeripaddress.ToString)
            writevalue("record_limsformat", limsformat.ToString)
            writevalue("record_limsdest", limsdest.ToString)
            writevalue("record_syslogfilter", syslogfilter.ToString)
            ' This is stored as its number, as with service_debugmode, so that CByte in load can
            ' read it back.
            writevalue("record_syslogorder", CByte(syslogorder).ToString)
            writevalue("record_multiinterval", multiinterval.ToString)
            writevalue("record_multiduration", multiduration.ToString)
            closedb(keepdbopen)
        End Sub
    End Class

    Public Class classserial
        Public baud As Long = 9600
        Public wordlen As Byte = 1 '0 7E1, 1 8N1

        ''' <summary>
        ''' Both fields are values, so the two objects share nothing afterwards.
        ''' </summary>
        Public Sub copycontents(ByRef destination As classserial)
            destination.baud = baud
            destination.wordlen = wordlen
        End Sub
        ''' <summary>
        ''' This compares the same two fields that copycontents copies, so a copy followed by this
        ''' call gives False.
        ''' </summary>
        Public Function different(ByRef comparedto As classserial) As Boolean
            Return comparedto.baud <> baud Or comparedto.wordlen <> wordlen
        End Function
        Public Sub load(Optional ByVal keepdbopen As Boolean = False)
            Dim s As String = ""
            opendb()
            ' printerbaud and baud are separate lookups, so the serial port and the printer port
            ' keep their own settings.
            If readvalue("serial_baud", s) Then baud = CLng(s)
            If readvalue("serial_wordlen", s) Then wordlen = CByte(s)
            closedb(keepdbopen)
        End Sub
        Public Sub save(Optional ByVal keepdbopen As Boolean = False)
            opendb()
            writevalue("serial_baud", baud.ToString)
            writevalue("serial_wordlen", wordlen.ToString)
            closedb(keepdbopen)
        End Sub
    End Class

    Public Class classglp
        Public batch As Byte = 0 '0 off, 1 numeric, 2 text, 3 date coded
        Public autoincr As Byte = 0
        Public loguser As Byte = 0
        Public rememberlast As Byte = 0 'bit 1 batch, bit 2 user

        ''' <summary>
        ''' This copies all four fields.
        ''' </summary>
        Public Sub copycontents(ByRef destination As classglp)
            destination.batch = batch
            destination.autoincr = autoincr
            destination.loguser = loguser
            destination.rememberlast = rememberlast
        End Sub
        Public Function different(ByRef comparedto As classglp) As Boolean
            Return comparedto.batch <> batch Or comparedto.autoincr <> autoincr Or comparedto.loguser <> loguser Or comparedto.rememberlast <> rememberlast
        End Function
        Public Sub load(Optional ByVal keepdbopen As Boolean = False)
            Dim s As String = ""
            opendb()
            ' The same pattern applies: a missing lookup keeps the field as it is.
            If readvalue("glp_batch", s) Then batch = CByte(s)
            If readvalue("glp_autoincr", s) Then autoincr = CByte(s)
            If readvalue("glp_loguser", s) Then loguser = CByte(s)
            If readvalue("glp_rememberlast", s) Then rememberlast = CByte(s)
            closedb(keepdbopen)
        End Sub
        Public Sub save(Optional ByVal keepdbopen As Boolean = False)
            opendb()
            writevalue("glp_batch", batch.ToString)
            writevalue("glp_autoincr", autoincr.ToString)
            writevalue("glp_loguser", loguser.ToString)
            writevalue("glp_rememberlast", rememberlast.ToString)
            closedb(keepdbopen)
        End Sub
    End Class

    Public Class classdatetime
        ''' <summary>
        ''' This is stored as the Byte 0 or 1 under datetime_format.
        ''' </summary>
        Public format As Byte = enumdatetimeformats.ddmm_yyyy
        Public summertime As Byte = 0

        ' Dates are stored as index 0 ("dd/MM/yy") and shown in the order of format.
        Public Function dateformatstring(ByVal index As Integer) As String
            ' Any index other than 1, such as 0 or 2, gives "dd/MM/yy".
            If index = enumdatetimeformats.mmdd_yyyy Then Return "MM/dd/yy"
            Return "dd/MM/yy"
        End Function
        Public Function currentdateformat() As String
            ' The result follows the current format field, so it changes as soon as format is
            ' edited, before any save.
            Return dateformatstring(format)
        End Function
        ''' <summary>A stored "dd/MM/yy..." text in the display order: "03/07/24 09:05" gives "07/03/24 09:05" month first.</summary>
        Public Function datestrformat(ByVal stored As String) As String
            ' Any format other than 0 swaps. The stored text must have a two-digit day at position
            ' 0 and a two-digit month at position 3. Texts under five characters cannot hold both
            ' and are returned unchanged. "03/07" gives "07/03", with Substring(5) empty.
            If format = enumdatetimeformats.ddmm_yyyy Or stored.Length < 5 Then Return stored
            Return stored.Substring(3, 2) & "/" & stored.Substring(0, 2) & stored.Substring(5)
        End Function
        Public Sub copycontents(ByRef destination As classdatetime)
            destination.format = format
            destination.summertime = summertime
        End Sub
        Public Function different(ByRef comparedto As classdatetime) As Boolean
            Return comparedto.format <> format Or comparedto.summertime <> summertime
        End Function
        Public Sub load(Optional ByVal keepdbopen As Boolean = False)
            Dim s As String = ""
            opendb()
            If readvalue("datetime_format", s) Then format = CByte(s)
            If readvalue("datetime_summertime", s) Then summertime = CByte(s)
            closedb(keepdbopen)
        End Sub
        Public Sub save(Optional ByVal keepdbopen As Boolean = False)
            opendb()
            writevalue("datetime_format", format.ToString)
            writevalue("datetime_summertime", summertime.ToString)
            closedb(keepdbopen)
        End Sub
    End Class

    Public Class classdisp
        Public header As Byte = 1
        Public reading As Byte = 0 'soft key style 0..3
        Public configuration As Byte = 1
        Public temp As Byte = 1
        Public od As Byte = 1
        Public language As String = "English"
        Public backlight As Integer = 100 '%

        ''' <summary>
        ''' Unlike the other groups, this one has no copycontents or different.
        ''' </summary>
        Public Sub load(Optional ByVal keepdbopen As Boolean = False)
            Dim s As String = ""
            opendb()
            If readvalue("disp_header", s) Then header = CByte(s)
            If readvalue("disp_reading", s) Then reading = CByte(s)
            If readvalue("disp_configuration", s) Then configuration = CByte(s)
            If readvalue("disp_temp", s) Then temp = CByte(s)
            If readvalue("disp_od", s) Then od = CByte(s)
            ' The language is kept as text and compared by loadfromdatabase after every load.
            If readvalue("disp_language", s) Then language = s
            If readvalue("disp_backlight", s) Then backlight = CInt(s)
            closedb(keepdbopen)
        End Sub
        Public Sub save(Optional ByVal keepdbopen As Boolean = False)
            opendb()
            writevalue("disp_header", header.ToString)
            writevalue("disp_reading", reading.ToString)
            writevalue("disp_configuration", configuration.ToString)
            writevalue("disp_temp", temp.ToString)
            writevalue("disp_od", od.ToString)
            writevalue("disp_language", language)
            writevalue("disp_backlight", backlight.ToString)
            closedb(keepdbopen)
        End Sub
    End Class

    Public Class classread
        Public response As Byte = 1 '0 fast (Av 6), 1 medium (Av 45), 2 average (Av 90)
        Public rfmipaddress As IPAddress = IPAddress.Any
        ''' <summary>
        ''' The equation is saved as written, and writevalue doubles any single quote for the
        ''' literal.
        ''' </summary>
        Public purityudequation As String = "degreez/brix*100"

        ' Seconds the sensor buffer must stay filled before the reading counts as stable.
        Public Function responseinseconds() As Double
            ' Every response other than 1 or 2, including 0 and any out-of-range stored value,
            ' gives 1.5 seconds.
            Select Case response
                Case 2 : Return 20
                Case 1 : Return 10
                Case Else : Return 1.5
            End Select
        End Function
        Public Sub load(Optional ByVal keepdbopen As Boolean = False)
            Dim s As String = ""
            opendb()
            If readvalue("read_response", s) Then response = CByte(s)
            ' A stored text that is not an address makes IPAddress.Parse throw, and load ends
            ' before closedb.
            If readvalue("read_rfmipaddress", s) Then rfmipaddress = IPAddress.Parse(s)
            If readvalue("read_purityudequation", s) Then purityudequation = s
            closedb(keepdbopen)
        End Sub
        Public Sub save(Optional ByVal keepdbopen As Boolean = False)
            opendb()
            writevalue("read_response", response.ToString)
            writevalue("read_rfmipaddress", rfmipaddress.ToString)
            writevalue("read_purityudequation", purityudequation)
            closedb(keepdbopen)
        End Sub
    End Class

    Public Class classtemp
        Public mode As Byte = 1 '0 off, 1 Peltier control of the sample temperature

        Public Sub load(Optional ByVal keepdbopen As Boolean = False)
            Dim s As String = ""
            opendb()
            ' Any stored Byte is accepted; only the meanings of 0 and 1 are noted on the field.
            If readvalue("temp_mode", s) Then mode = CByte(s)
            closedb(keepdbopen)
        End Sub
        Public Sub save(Optional ByVal keepdbopen As Boolean = False)
            opendb()
            writevalue("temp_mode", mode.ToString)
            closedb(keepdbopen)
        End Sub
    End Class

    Public Class classcalibration
        Public warningfreq As Integer = 0 'days between spans, 0 no warning

        Public Function overdue(ByVal lastspanday As System.DateTime) As Boolean
            ' MaxValue marks a span day that no span set (calib factorysettings).
            If warningfreq = 0 Or lastspanday = System.DateTime.MaxValue Then Return False
            ' This check also comes first because AddDays on MaxValue throws for any positive
            ' warningfreq. For example, with warningfreq 7 and a span at noon, the result is True
            ' from just after noon seven days later. Now is local time, so lastspanday must be
            ' local too.
            Return Now > lastspanday.AddDays(warningfreq)
        End Function
        Public Sub load(Optional ByVal keepdbopen As Boolean = False)
            Dim s As String = ""
            opendb()
            ' A stored 0 switches the warning off, since overdue then returns False at once.
            If readvalue("calib_warningfreq", s) Then warningfreq = CInt(s)
            closedb(keepdbopen)
        End Sub
        Public Sub save(Optional ByVal keepdbopen As Boolean = False)
            opendb()
            ' Every group's save ends with closedb, so the file closes here unless keepdbopen is
            ' True.
            writevalue("calib_warningfreq", warningfreq.ToString)
            closedb(keepdbopen)
        End Sub
    End Class
End Class
