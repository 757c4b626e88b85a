Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports PRILATEC

' The Data menu (saved results, system log, PDFs to USB), the maintenance jobs on the USB disk
' (backup, restore, software update), the calibration report and the service record.
Public Class DataTests
    ''' <summary>
    ''' The mount point that the program reads as its USB disk. The tests only write through it
    ''' while plugusb has the private folder mounted on it.
    ''' </summary>
    Const usb As String = "/USBDisk"
    Const user As String = "/SDMemory/PRILATEC/User"
    ''' <summary>
    ''' Holds what the tests put on the disk while it is plugged. unplugusb deletes it with all its
    ''' contents, so each plug starts with an empty disk.
    ''' </summary>
    Shared ReadOnly disk As String = Path.Combine(Path.GetTempPath(), "datatests-usb")
    ''' <summary>
    ''' Set only when plugusb had to create /USBDisk, so unplugusb removes the mount point in that
    ''' case alone and never removes one that was already there.
    ''' </summary>
    Shared madeusbroot As Boolean

    ' The USB disk is the root folder /USBDisk. The tests run as root in a mount namespace of their
    ' own, so a fresh private folder is mounted on it and the machine's /USBDisk is left alone.
    Private Sub plugusb()
        ' Unplugging first clears any mount and folder left by a test that stopped part way, so
        ' the bind mount below never stacks on an old one.
        unplugusb()
        Directory.CreateDirectory(disk)
        If Not Directory.Exists(usb) Then Directory.CreateDirectory(usb) : madeusbroot = True
        ' WaitForExit makes sure the mount is finished before the test writes or looks for files
        ' on the disk.
        Process.Start("mount", "--bind " & disk & " " & usb).WaitForExit()
    End Sub

    Private Sub unplugusb()
        ' A lazy unmount detaches the folder even if a file on it is still open. The shell
        ' discards the error umount prints when nothing is mounted, as on a first plug.
        Process.Start("sh", "-c ""umount -l " & usb & " 2>/dev/null""").WaitForExit()
        ' Directory.Delete without recursion succeeds only on an empty folder, which the mount
        ' point is once the unmount has run.
        If madeusbroot Then Directory.Delete(usb) : madeusbroot = False
        If Directory.Exists(disk) Then Directory.Delete(disk, True)
    End Sub

    ''' <summary>
    ''' Called at the start of each test, so the language, instrument and configuration are loaded
    ''' again after testsupport.freshdatabases instead of keeping values an earlier test left in
    ''' memory.
    ''' </summary>
    Private Sub fresh()
        testsupport.freshdatabases()
        lang.loadlanguage("ENGLISH")
        instrument.load()
        config.loadfromdatabase()
    End Sub

    <Fact>
    Public Sub saved_results_are_listed_newest_first_by_the_saved_results_screen_and_cleared()
        fresh()
        ' Clearing first makes the counts below exact, whatever earlier tests saved.
        optics.result.clearall()
        optics.result.batch = "first"
        optics.result.savetodatabase()
        optics.result.batch = "second"
        ' Only the second result carries this reading, so the two rows can be told apart by their
        ' reading column.
        optics.result.reading = 12.345
        optics.result.numformat = &H23
        optics.result.savetodatabase()
        ' noofsavedresults returns a Long, hence 2L.
        Assert.Equal(2L, optics.result.noofsavedresults())

        Dim f As New MenuDataSaved
        Try
            f.Show()
            ' DoEvents lets the form finish loading and filling its list before the rows are read.
            Application.DoEvents()
            Assert.Equal(2, f.listviewResults.Items.Count)
            ' Row 0 holds the batch saved last, so the screen sorts newest first. SubItems(2) is
            ' the batch column and SubItems(4) the reading column.
            Assert.Equal("second", f.listviewResults.Items(0).SubItems(2).Text)
            Assert.Equal("first", f.listviewResults.Items(1).SubItems(2).Text)
            ' Only the start of the reading is checked, so the test does not depend on how many
            ' decimals the number format gives.
            Assert.Contains("12.3", f.listviewResults.Items(0).SubItems(4).Text)
            Assert.Equal("Date", f.listviewResults.Columns(0).Text)
        Finally
            f.Close()
            ' The database is opened again after the screen closes, before more results are saved
            ' below.
            SQL.DB_Open(False, "", "")
        End Try

        ' Down to the next page, then Up past its top row, scrolls the page back, and only the new
        ' row stays selected.
        For n As Integer = 1 To 10
            ' Ten more copies of the last result make twelve rows, enough for stepping through
            ' them to cross a page.
            optics.result.savetodatabase()
        Next
        f = New MenuDataSaved
        Try
            f.Show()
            Application.DoEvents()
            ' One F3 press per row, then as many F2 presses, walks the selection down past the
            ' page's end and back up past its top. Any row left highlighted on the way would raise
            ' the count below.
            For n As Integer = 1 To f.listviewResults.Items.Count
                press(f, Keys.F3)
            Next
            For n As Integer = 1 To f.listviewResults.Items.Count
                press(f, Keys.F2)
            Next
            Assert.Equal(1, f.listviewResults.SelectedItems.Count)
        Finally
            f.Close()
            SQL.DB_Open(False, "", "")
        End Try

        ' The test ends with no saved results, so later tests start from an empty table.
        optics.result.clearall()
        Assert.Equal(0L, optics.result.noofsavedresults())
    End Sub

    <Fact>
    Public Sub system_log_screen_lists_by_filter_and_order_and_exports_csv_to_usb()
        fresh()
        syslog.add(classsyslog.types.config, "Record settings changed.")
        syslog.add(classsyslog.types.info, "Saved results cleared.")
        syslog.add(classsyslog.types.security, "User ""a"", logged in.")
        ' Filter and order live in the shared configuration record. They are kept here and put
        ' back in Finally whatever the assertions do.
        Dim filter = config.record.syslogfilter, order = config.record.syslogorder
        Dim f As New MenuDataSyslog
        Try
            ' Bit 1 is type 2 (configuration), bit 7 is type 8 (security).
            config.record.syslogfilter = 2 Or 128
            ' With order 1, the last event added (security) comes first and the configuration
            ' event second. The info event is left out by the filter.
            config.record.syslogorder = 1
            f.Show()
            Application.DoEvents()
            Assert.Equal(2, f.listviewEvents.Items.Count)
            Assert.Equal("Security", f.listviewEvents.Items(0).SubItems(2).Text)
            Assert.Equal("Record settings changed.", f.listviewEvents.Items(1).SubItems(4).Text)
        Finally
            f.Close()
            config.record.syslogfilter = filter
            config.record.syslogorder = order
        End Try

        ' With no disk the export only says so; its box keeps a whole progress picture to repaint.
        Dim wait As New PictureBox With {.Image = New Drawing.Bitmap(8, 8)}
        Dim box As New PictureBox With {.Width = 300, .Height = 80}
        ' answering closes the message with F1 so that exporttousb can return while nothing is
        ' mounted.
        answering(Of frmOBDAREX_Msgpopup)(Keys.F1, Sub() syslog.exporttousb(box, wait, 255, 0))
        Assert.Equal(300, box.Image.Width)

        plugusb()
        Try
            Assert.True(syslog.exporttousb(box, wait, 255, 0))
            ' The CSV is searched for in every folder under the export folder, because its
            ' subfolder is not fixed here. Single also proves that only one export was written.
            Dim csv = Directory.GetFiles(usb & "/" & instrument.serialno & "/Exported System Logs", "systemlog.csv", SearchOption.AllDirectories)
            Dim lines = File.ReadAllLines(csv.Single())
            Assert.Equal("Index,Date,Time,Type,User,Text", lines(0))
            ' The header plus the three events, in the order they were added, with indexes
            ' counting from 0.
            Assert.Equal(4, lines.Length)
            ' Date and time are matched by shape only. User and text are quoted, so commas inside
            ' them stay within one field.
            Assert.Matches("^0,\d\d/\d\d/\d\d,\d\d:\d\d:\d\d,Config\.,""[^""]*"",""Record settings changed\.""$", lines(1))
            Assert.StartsWith("1,", lines(2))
            Assert.Contains(",Info.,", lines(2))
            Assert.Contains(",Security,", lines(3))
            ' The export is logged after the file is closed.
            Assert.Equal(4L, syslog.count())
        Finally
            ' Unplugging in Finally leaves the machine's /USBDisk untouched even when an assertion
            ' fails.
            unplugusb()
        End Try
    End Sub

    <Fact>
    Public Sub system_log_options_on_a_new_instrument_keep_its_filter_and_the_selected_event()
        fresh()
        syslog.add(classsyslog.types.config, "Record settings changed.")
        syslog.add(classsyslog.types.info, "Saved results cleared.")
        Dim filter As Integer = config.record.syslogfilter
        Dim f As New MenuDataSyslog
        Try
            f.Show()
            Application.DoEvents()
            ' F3 before the options screen opens moves the selection to the second event, which
            ' the assertion below expects to survive the options screen.
            sendkey(f, &H100, Keys.F3)
            sendkey(f, &H101, Keys.F3)
            ' F4 on the log screen opens MenuDataSyslogOptions, and answering closes it with F1.
            answering(Of MenuDataSyslogOptions)(Keys.F1, Sub()
                                                             sendkey(f, &H100, Keys.F4)
                                                             sendkey(f, &H101, Keys.F4)
                                                         End Sub)
            Assert.True(f.listviewEvents.Items(1).Selected)
            ' Reading the record back from the database shows that the options screen stored no
            ' different filter.
            config.loadfromdatabase()
            Assert.Equal(filter, config.record.syslogfilter)
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub system_log_filter_packs_types_into_where_text_and_a_log_event_shows_all_captions()
        fresh()
        ' Each set bit n gives type n+1. So 5, with bits 0 and 2 set, gives types 1 and 3, joined
        ' by OR in bit order.
        Assert.Equal("type=1 OR type=3", syslog.wheretext(5))
        ' 64 Or 128 sets bits 6 and 7, which give types 7 and 8.
        Assert.Equal("type=7 OR type=8", syslog.wheretext(64 Or 128))
        ' No bits gives an empty text rather than a condition.
        Assert.Equal("", syslog.wheretext(0))
        ' Stored types 7 and 8 are shown as the 5th and 6th filter entries.
        Assert.Equal("Information", syslog.typetext(7 - 2, False))
        Dim f As New MenuDataSyslogEvent
        Try
            ' An event text is set before showing. The loop then checks only that every caption on
            ' the event screen was filled in.
            f.eventtext = "Record settings changed."
            f.Show()
            Application.DoEvents()
            For Each caption In {f.labTimeCaption, f.labDateCaption, f.labUserCaption, f.labTypeCaption, f.labTextCaption}
                Assert.NotEqual("", caption.Text)
            Next
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub pdfs_are_copied_then_moved_to_the_usb_disk_under_year_and_month()
        fresh()
        ' Only this test's PDF: earlier tests leave theirs.
        If Directory.Exists(user & "/PDFs") Then Directory.Delete(user & "/PDFs", True)
        Dim month = user & "/PDFs/2026/12"
        Directory.CreateDirectory(month)
        File.WriteAllText(month & "/PA1_report.pdf", "%PDF")
        plugusb()
        Try
            Assert.True(usbdisk.copypdf())
            ' AllDirectories with Single finds the one PDF under the timestamped run folder
            ' without knowing that folder's name.
            Dim copied = Directory.GetFiles(usb & "/" & instrument.serialno & "/Copied PDFs", "*.pdf", SearchOption.AllDirectories).Single()
            ' The run folder is named by two six-digit groups, and the year and month folders from
            ' the local PDFs folder are kept below it.
            Assert.Matches("/Copied PDFs/\d{6}_\d{6}/2026/12/PA1_report\.pdf$", copied)
            ' Copying leaves the local file in place.
            Assert.True(File.Exists(month & "/PA1_report.pdf"))

            Assert.True(usbdisk.movepdf())
            Dim moved = Directory.GetFiles(usb & "/" & instrument.serialno & "/Moved PDFs", "*.pdf", SearchOption.AllDirectories).Single()
            Assert.Matches("/Moved PDFs/\d{6}_\d{6}/2026/12/PA1_report\.pdf$", moved)
            ' Emptied year and month folders go too.
            Assert.False(Directory.Exists(user & "/PDFs/2026"))
            ' With the only PDF moved, the program sees no local PDFs left.
            Assert.False(pdfoutput.localfilesavailable)

            ' Copy PDFs on the data menu closes the menu once they are copied.
            Directory.CreateDirectory(month)
            File.WriteAllText(month & "/PA2_report.pdf", "%PDF")
            Dim closedby As DialogResult
            Using menu As New MenuData
                ' drive runs the modal menu and types F3, F3, F4 into it, and answering closes the
                ' message that follows with F1.
                answering(Of frmOBDAREX_Msgpopup)(Keys.F1, Sub() drive(Of MenuData)(Sub() closedby = menu.ShowDialog(), Sub(f) strokes(f, "", Keys.F3, Keys.F3, Keys.F4)))
            End Using
            ' ShowDialog returning Cancel is how the menu closes itself after the copy.
            Assert.Equal(DialogResult.Cancel, closedby)
        Finally
            unplugusb()
        End Try
    End Sub

    <Fact>
    Public Sub backup_to_usb_then_restore_brings_back_a_changed_setting()
        fresh()
        ' Mode 3 is saved to the database so that the backup holds it.
        config.record.mode = 3
        config.record.save()
        plugusb()
        Try
            Assert.True(usbdisk.backup(False))
            Assert.True(usbdisk.restoreavailable())
            ' On a fresh disk only this instrument's serial number has backups.
            Assert.Equal({instrument.serialno}, usbdisk.restoreoptionsinstr())
            Dim backups() As String = Nothing
            ' restoreoptionsbackup fills backups through its ByRef argument, and exactly one
            ' backup folder is expected.
            Assert.True(usbdisk.restoreoptionsbackup(instrument.serialno, backups))
            Dim folder = usb & "\" & instrument.serialno & "\Backups\" & backups.Single()
            Assert.True(File.Exists(folder & "/CONFIG.SDF"))

            ' Saving mode 0 makes the effect of the restore visible.
            config.record.mode = 0
            config.record.save()
            ' As the power-up restore does: the backup must suit this instrument, then it is copied back.
            Assert.True(usbdisk.clonefoldercompatible(folder & "\", True))
            Assert.True(usbdisk.restorefromfolder(folder))
            ' Mode is 3 again before any reload, so restorefromfolder also reloads the record in
            ' memory. The reload that follows shows the restored database holds it too.
            Assert.Equal(3, CInt(config.record.mode))
            config.loadfromdatabase()
            Assert.Equal(3, CInt(config.record.mode))
        Finally
            unplugusb()
            ' Mode 0 is saved again after unplugging, so the restored value does not stay in the
            ' database.
            config.record.mode = 0
            config.record.save()
        End Try
    End Sub

    <Fact>
    Public Sub software_update_is_offered_only_for_this_version_and_copies_the_update_folder()
        fresh()
        plugusb()
        Try
            Directory.CreateDirectory(usb & "/Update/sub")
            ' The file names only another version, so no update is offered even though the Update
            ' folder exists.
            File.WriteAllText(usb & "/Update/_compatibility.dat", "PRILATEC-99Z" & vbCrLf)
            Assert.False(usbdisk.updateavailable())
            ' updateavailable leaves its reader of the file to the garbage collector.
            GC.Collect()
            ' Waiting for pending finalizers lets that reader's file handle be released before the
            ' file is written again.
            GC.WaitForPendingFinalizers()
            File.WriteAllText(usb & "/Update/sub/file.bin", "x")
            Dim v = GetType(MenuMaintenance).Assembly.GetName().Version
            ' The second line is built from this assembly's version: the major part as two digits,
            ' then the letter A plus the minor part, so version 2.1 gives 02B. A matching second
            ' line is enough for the update to be offered.
            File.WriteAllText(usb & "/Update/_compatibility.dat", "PRILATEC-99Z" & vbCrLf & "PRILATEC-" & v.Major.ToString("00") & Chr(65 + v.Minor) & vbCrLf)
            Assert.True(usbdisk.updateavailable())

            ' The whole tree, subfolders and _compatibility.dat included, is copied to the local
            ' Update folder.
            usbdisk.updatesoftwaredcopyfolder(New DirectoryInfo(usb & "/Update"))
            Assert.Equal("x", File.ReadAllText(user & "/Update/sub/file.bin"))
            Assert.True(File.Exists(user & "/Update/_compatibility.dat"))
        Finally
            unplugusb()
            ' The local Update folder is removed so that no later test finds a copied update.
            If Directory.Exists(user & "/Update") Then Directory.Delete(user & "/Update", True)
        End Try
    End Sub

    <Fact>
    Public Sub calibration_report_pdf_holds_the_last_zero_and_span()
        fresh()
        ' These four strings are set on the current calibration only for the report, and each one
        ' is checked below as text in the PDF.
        calib.current.lastzerodate = "14/12/26 09:15"
        calib.current.lastzerodetails = "0.003 20.0 0.1"
        calib.current.lastspandate = "14/12/26 09:20"
        calib.current.lastspandetails = "34.626 20.1 0.2  (angular,none)"
        ' The name is the serial number, a yyMMdd_HHmmss timestamp, then _CalibReport.pdf.
        Dim name = instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_CalibReport.pdf"
        ' As the report screen's print key does with the PDF printer.
        Assert.True(pdfoutput.outputcalibreport("\SDMemory\PRILATEC\User\", name))
        ' The report lands somewhere under the local PDFs folder, so it is found by name in all
        ' subfolders.
        Dim pdf = Directory.GetFiles(user & "/PDFs", name, SearchOption.AllDirectories).Single()
        ' pdftotext with -layout and a dash for the output writes the page text to standard
        ' output, which is redirected here.
        Dim p = Process.Start(New ProcessStartInfo("pdftotext", "-layout """ & pdf & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Output is read to the end before WaitForExit, so a full pipe cannot keep the process
        ' from exiting.
        Dim text = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Assert.Contains(instrument.serialno, text)
        Assert.Contains("14/12/26 09:15", text)
        Assert.Contains("0.003 20.0 0.1", text)
        Assert.Contains("14/12/26 09:20", text)
        Assert.Contains("(angular,none)", text)
        Assert.Contains("Signed:", text)
        ' Deleting the PDF keeps it out of the folder that later PDF tests look at.
        File.Delete(pdf)
    End Sub

    <Fact>
    Public Sub service_record_saved_is_loaded_back()
        fresh()
        maintenance.load(0)
        Dim done As New Date(2026, 11, 30, 14, 5, 0)
        ' The texts hold an apostrophe, a comma and a space, so saving and loading must carry them
        ' through the database unchanged.
        maintenance.serviceinspection.lastservice = New classMaintenance.classServiceInspection.classEvent(done, "J O'Neil", classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.authorised, "Acme, Ltd", "0100 200", "R-17")
        maintenance.serviceinspection.lastservice.save()
        ' Replacing the event with a blank one makes the checks below depend on what load reads
        ' back, not on the object that was saved.
        maintenance.serviceinspection.lastservice = New classMaintenance.classServiceInspection.classEvent
        maintenance.load(0)
        Dim back = maintenance.serviceinspection.lastservice
        ' The date and time come back exact to the second.
        Assert.Equal(done, back.timedate)
        Assert.Equal("J O'Neil", back.engineer)
        Assert.Equal(classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.authorised, back.engineerauthorisation)
        Assert.Equal("Acme, Ltd", back.engineercompany)
        Assert.Equal("0100 200", back.engineercontact)
        Assert.Equal("R-17", back.reportno)
    End Sub
End Class
