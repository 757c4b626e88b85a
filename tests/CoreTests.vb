Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports PRILATEC

' The shared engine: the SQL layer under its callers, the language tables, the menu engine and the
' list picker, the system log and the usage statistics.
Public Class CoreTests
    ''' <summary>
    ''' The first test counts the spellings of config.sdf in this folder to show that the
    ''' case-insensitive name match in SqlCeConnection.Open reused one file instead of creating a
    ''' second.
    ''' </summary>
    Const databases As String = "/SDMemory/PRILATEC/Databases"

    <Fact>
    Public Sub users_load_from_a_missing_config_database_created_from_the_scripts_in_either_case()
        testsupport.freshdatabases()
        users.loadfromdatabase()
        ' Get_Table "*" gives the columns in the table's order: name, pin, tagid, prevpins, actualname, dob, rights, i.
        Assert.Equal(5, users.member.Count)
        ' Index 2 is the administrator row: its pin "000" has three digits, which agrees with the
        ' pin length of 3 asserted below, and rights 255 has all eight bits set.
        Assert.Equal("administrator", users.member(2).name)
        Assert.Equal("000", users.member(2).pin)
        Assert.Equal("Administrator", users.member(2).actualname)
        Assert.Equal(255, CInt(users.member(2).rights))
        Assert.Equal(2, CInt(users.member(2).i))
        Assert.Equal(3, CInt(users.pinlength))
        ' The lower-case spelling some callers use opens the same file.
        Dim result As String = ""
        ' When the exact path is missing, SqlCeConnection.Open takes any file in the folder whose
        ' name matches without regard to case. So this opens the script-filled database rather
        ' than creating an empty one.
        Assert.True(SQL.DB_Open(True, dbPath & "config.sdf", ""))
        Assert.True(SQL.Get_Text_Generic("lookup,value", "config", "lookup='users_pinlength'", result))
        ' The requested columns come back joined by a tab, so "lookup,value" gives
        ' "users_pinlength", a tab, then "3".
        Assert.Equal("users_pinlength" & vbTab & "3", result)
        ' A where clause that matches no row gives False, and so does a table that does not exist.
        Assert.False(SQL.Get_Text_Generic("value", "config", "lookup='no such row'", result))
        Dim table(1, 0) As String
        Assert.False(SQL.Get_Table("no_such_table", table, 0, 0, "", "*", ""))
        ' Passing False closes the database, after which the stored file name is empty.
        SQL.DB_Open(False, "", "")
        Assert.Equal("", SQL.SQL_Database_Filename)
        ' Exactly one file whose lower-cased name is config.sdf shows that both spellings used the
        ' same file.
        Assert.Single(Directory.GetFiles(databases).Where(Function(f) Path.GetFileName(f).ToLower = "config.sdf"))
    End Sub

    <Fact>
    Public Sub syslog_adds_counts_by_type_and_loads_events_also_while_sql_holds_the_file()
        testsupport.freshdatabases()
        users.loadfromdatabase()
        ' Empty log: no rows, Max/Min give -1, min(i) gives no row.
        Assert.Equal(0L, syslog.count())
        Dim text As String = ""
        SQL.DB_Open(True, dbPath & "syslog.sdf", "")
        ' On an empty table, Max and Min both return -1. The min(i) query yields no row, so
        ' Get_Text_Generic reports False.
        Assert.Equal(-1L, SQL.Max("syslog", "i", ""))
        Assert.Equal(-1L, SQL.Min("syslog", "i", ""))
        Assert.False(SQL.Get_Text_Generic("min(i)", "syslog", "i >= 0", text))
        Dim table(6, 0) As String
        Assert.False(SQL.Get_Table("syslog", table, 0, 0, "", "*", ""))
        SQL.DB_Open(False, "", "")

        ' The apostrophe must come back unchanged, both in lastloggederror and from load(0) below.
        syslog.add(classsyslog.types.errors, "it's broken")
        syslog.add(classsyslog.types.info, "second")
        ' count(, True) leaves SQL holding the log open; the next event is written beside it.
        Assert.Equal(2L, syslog.count(255, True))
        ' This event is added while count(, True) has left SQL holding syslog.sdf, and the count
        ' rising to 3 confirms it was written.
        syslog.add(classsyslog.types.calib, "third")
        Assert.Equal(3L, syslog.count(255, True))
        ' Errors is bit 4 (see the export test), so only the error event is counted here. Info and
        ' calib then take 1 and 64 between them, giving 2, while mask 2 matches none of the three.
        Assert.Equal(syslog.Count(4), 1L)
        Assert.Equal(syslog.count(1 Or 64), 2L)
        Assert.Equal(0L, syslog.count(2))
        ' The later info and calib events do not replace the last error text.
        Assert.Equal("it's broken", lastloggederror.text)

        ' load takes the row index i, which counts from 0 in the order events were added; after
        ' three events, index 3 finds nothing.
        Assert.True(syslog.load(0))
        Assert.Equal(classsyslog.types.LOGENTRY_ERROR, syslog.type)
        Assert.Equal("it's broken", syslog.text)
        ' No user has logged in here, only loaded, so the events carry "unknown user".
        Assert.Equal("unknown user", syslog.username)
        Assert.True(syslog.load(2))
        Assert.Equal("third", syslog.text)
        Assert.False(syslog.load(3))

        SQL.DB_Open(True, dbPath & "syslog.sdf", "")
        ' The call returns the row count; columns are tab-separated and every row ends with
        ' Chr(4), as the assertion below spells out for rows 1 and 2.
        Assert.Equal(2, SQL.Get_Text_GenericMulti("i,text", "syslog", "i > 0", text))
        SQL.DB_Open(False, "", "")
        Assert.Equal("1" & Chr(9) & "second" & Chr(4) & "2" & Chr(9) & "third" & Chr(4), text)
    End Sub

    <Fact>
    Public Sub syslog_last_backup_table_is_made_when_missing_and_keeps_the_saved_value()
        testsupport.freshdatabases()
        ' On fresh databases, load succeeds and gives the placeholder of dashes.
        Assert.True(syslog.load_lastbackup())
        Assert.Equal("--/--/-- --:--:--", syslog.lastbackup)
        ' The value is cleared between save and load, so the assertion shows that load reads back
        ' the stored text.
        syslog.lastbackup = "01/02/26 10:11:12"
        syslog.save_lastbackup()
        syslog.lastbackup = ""
        syslog.load_lastbackup()
        Assert.Equal("01/02/26 10:11:12", syslog.lastbackup)
    End Sub

    <Fact>
    Public Sub syslog_exports_the_filtered_events_as_csv_lines_to_the_usb_disk()
        testsupport.freshdatabases()
        users.loadfromdatabase()
        ' In the CSV below, the degree sign comes out as an apostrophe, and the comma stays inside
        ' the quoted field.
        syslog.add(classsyslog.types.errors, "lamp 20°C, off")
        syslog.add(classsyslog.types.info, "not exported")
        syslog.add(classsyslog.types.LOGENTRY_SECURITY, "pin")
        ' /USBDisk is created only when it is absent and deleted afterwards only in that case, so
        ' an existing folder is left in place.
        Dim plugged As Boolean = Not Directory.Exists("/USBDisk")
        Directory.CreateDirectory("/USBDisk")
        Try
            ' Errors (bit 2) and security (bit 7), newest first.
            Assert.True(syslog.exporttousb(New PictureBox, New PictureBox With {.Image = New Drawing.Bitmap(73, 73)}, 4 Or 128, 1))
            ' systemlog.csv can lie in any subfolder, so the file written last is taken, and its
            ' folder is deleted afterwards.
            Dim csv As String = Directory.GetFiles("/USBDisk", "systemlog.csv", SearchOption.AllDirectories).OrderBy(Function(f) File.GetLastWriteTime(f)).Last
            Dim lines() As String = File.ReadAllLines(csv)
            ' The header plus the two events kept by the mask 4 Or 128; the info event is dropped.
            Assert.Equal(3, lines.Length)
            Assert.Equal("Index,Date,Time,Type,User,Text", lines(0))
            Assert.EndsWith(",Security,""unknown user"",""pin""", lines(1))
            ' The error event, logged first, is the last line and carries index 1.
            Assert.StartsWith("1,", lines(2))
            Assert.EndsWith(",Error,""unknown user"",""lamp 20'C, off""", lines(2))
            ' Three events were logged, yet four are counted, so the export adds one event of its
            ' own.
            Assert.Equal(4L, syslog.count())
            Directory.Delete(Path.GetDirectoryName(csv), True)
        Finally
            If plugged Then Directory.Delete("/USBDisk", True)
        End Try
    End Sub

    <Fact>
    Public Sub english_is_available_and_gives_every_preset_menu_and_message_its_words()
        testsupport.freshdatabases()
        lang.loadavailable(False)
        Assert.Contains("English", lang.selectablelanguages_string(True))
        ' Both forms of the list of selectable languages have the same number of entries.
        Assert.Equal(lang.selectablelanguages_string(True).Length, lang.selectablelanguages_string(False).Length)
        ' Given in capitals, the name still loads the language reported as "English".
        lang.loadlanguage("ENGLISH")
        Assert.Equal("English", lang.loaded)
        Dim title As New Label
        ' The menus the screens preset.
        For Each n As Integer In {0, 9, 28, 29, 62}
            menus.presetmenu(n, title)
            Assert.NotEqual("", title.Text)
            For i As Integer = 0 To menus.count - 1
                Assert.True(menus.item(i).name <> "", "menu " & n & " item " & i)
            Next
        Next
        ' Soft key captions go to msgpopup as one comma list, so none may hold a comma.
        Assert.Equal("Quit,,,OK", lang.keyrefsmuli(1, 0, 0, 16))
        For Each k As Integer In {1, 9, 16, 18, 19, 27}
            Assert.True(lang.keyrefs(k) <> "" And Not lang.keyrefs(k).Contains(","), "keyref " & k)
        Next
        ' Every message the program builds with dialogsnext(start, more) has all its pieces.
        Dim pieces(,) As Integer = {{19, 1}, {31, 1}, {53, 1}, {55, 1}, {66, 1}, {69, 2}, {157, 1}, {187, 3}, {191, 2}, {195, 1}, {197, 1},
            {199, 2}, {209, 1}, {211, 2}, {214, 1}, {218, 1}, {224, 2}, {227, 1}, {239, 1}, {243, 1}, {246, 3}, {250, 1}, {345, 1}, {347, 3},
            {442, 1}, {445, 2}, {448, 1}, {475, 1}, {481, 5}, {514, 1}, {524, 1}, {556, 1}, {558, 1}, {565, 2}, {568, 1}, {570, 1},
            {578, 1}, {586, 1}, {588, 1}, {590, 1}}
        For p As Integer = 0 To pieces.GetUpperBound(0)
            For i As Integer = pieces(p, 0) To pieces(p, 0) + pieces(p, 1)
                Assert.True(lang.dialogs(i) <> "", "dialogs " & i)
            Next
        Next
        ' dialogsnext(224, 2) joins entries 224, 225 and 226 with single spaces.
        Assert.Equal(lang.dialogs(224) & " " & lang.dialogs(225) & " " & lang.dialogs(226), lang.dialogsnext(224, 2))
        ' An unknown language keeps the one loaded.
        Dim menutitle As String = lang.titles(1)
        lang.loadlanguage("Klingon")
        Assert.Equal("English", lang.loaded)
        Assert.Equal(menutitle, lang.titles(1))
    End Sub

    <Fact>
    Public Sub menu_moves_wrap_scroll_and_quick_select_by_digit_and_shortcut()
        testsupport.freshdatabases()
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        Dim title As New Label
        menus.presetmenu(29, title)     ' nine items
        ' Five Downs from item 0 reach item 5 with item 1 at the top, so five rows are in view:
        ' items 1 to 5, and later items 4 to 8.
        For i As Integer = 1 To 5 : menus.Menu_Down() : Next
        Assert.Equal(5, menus.curpos) : Assert.Equal(1, menus.toppos)
        menus.Menu_Down() : menus.Menu_Down() : menus.Menu_Down()
        Assert.Equal(8, menus.curpos) : Assert.Equal(4, menus.toppos)
        ' Down from the last item wraps to the first and resets the top. Up from the first wraps
        ' back to item 8 with top 4.
        menus.Menu_Down()
        Assert.Equal(0, menus.curpos) : Assert.Equal(0, menus.toppos)
        menus.Menu_Up()
        Assert.Equal(8, menus.curpos) : Assert.Equal(4, menus.toppos)
        ' Redrawn with the current position kept, or reset.
        menus.presetmenu(29, title, False)
        Assert.Equal(8, menus.curpos)
        menus.presetmenu(29, title)
        Assert.Equal(0, menus.curpos)

        Dim key As New KeyPressEventArgs("7"c)
        ' Digit 7 selects the seventh item, index 6, and scrolls it into view with item 2 at the
        ' top.
        menus.Menu_KeyPress(Nothing, key)
        Assert.Equal(classmenu.menuaction.selected, menus.action)
        Assert.Equal(6, menus.curpos) : Assert.Equal(2, menus.toppos)
        menus.Menu_KeyPress(Nothing, New KeyPressEventArgs("0"c))    ' item ten: there is none
        Assert.Equal(classmenu.menuaction.none, menus.action)
        Assert.Equal(6, menus.curpos)
        ' "*5" is a two-key shortcut. "*" is consumed and waits; "5" completes it, giving the dma
        ' action without moving the cursor.
        menus.dma = "*5"
        key = New KeyPressEventArgs("*"c)
        menus.Menu_KeyPress(Nothing, key)
        Assert.True(key.Handled)
        key = New KeyPressEventArgs("5"c)
        menus.Menu_KeyPress(Nothing, key)
        Assert.Equal(classmenu.menuaction.dma, menus.action)
        Assert.Equal(6, menus.curpos)

        Dim setting As Object = 2
        ' The setting wraps within 0 to 2: right from 2 gives 0, and left from 0 gives 2.
        menus.togglesetting(setting, 0, 2, classmenu.menuaction.right)
        Assert.Equal(0, CInt(setting))
        menus.togglesetting(setting, 0, 2, classmenu.menuaction.left)
        Assert.Equal(2, CInt(setting))

        ' clear also blanks item 0's name and flags, not only the count and the shortcut.
        menus.clear()
        Assert.Equal(0, menus.count) : Assert.Equal("", menus.dma)
        Assert.Equal("", menus.item(0).name) : Assert.Equal(0, CInt(menus.item(0).flags))
    End Sub

    <Fact>
    Public Sub list_picker_selects_by_keys_and_digits_and_quit_keeps_the_value()
        dialogdriver.english()
        Dim choice As Integer = 0
        Dim items() As String = {"zero", "one", "two", Chr(1) & "d" & Chr(2) & "off", "four"}
        ' Up from the first item wraps to the last; the greyed item is refused; Enter takes the item.
        Dim refused As Boolean
        ' Item 3 carries the Chr(1) and Chr(2) marks and is greyed. Up twice from item 0 wraps to
        ' 4 and then reaches 3, so F4 is refused and the dialog stays open. One more Up reaches
        ' item 2, and Enter takes it.
        drive(Of frmOBDAREX_ListDialog)(Sub() alist.autolistfromarray(choice, "List", items),
            Sub(f)
                press(f, Keys.Up) : press(f, Keys.Up) : press(f, Keys.F4)
                refused = stillopen()
                press(f, Keys.Up) : press(f, Keys.Enter)
            End Sub)
        Assert.True(refused, "a greyed item must not be selected")
        Assert.Equal(2, choice)
        ' Quit after moving leaves the value.
        drive(Of frmOBDAREX_ListDialog)(Sub() alist.autolistfromarray(choice, "List", items), Sub(f) strokes(f, "", Keys.Down, Keys.Escape))
        Assert.Equal(2, choice)
        Assert.Equal(classalist.actionresult.quit, alist.action)
        ' Digit 5 picks the fifth item.
        drive(Of frmOBDAREX_ListDialog)(Sub() alist.autolistfromarray(choice, "List", items), Sub(f) press(f, Keys.D5))
        Assert.Equal(4, choice)
        ' Quit also leaves an empty list.
        drive(Of frmOBDAREX_ListDialog)(Sub() alist.autolistfromarray(choice, "List", New String() {}), Sub(f) press(f, Keys.Escape))
        Assert.Equal(classalist.actionresult.quit, alist.action)
        ' autolist offers the language's values from a position.
        Dim resolution As Byte = 1
        ' The list starts at language value 29. The stored value 1 marks the first entry, Down
        ' moves to the second, lang.values(30), and Enter stores 2.
        drive(Of frmOBDAREX_ListDialog)(Sub() alist.autolist(resolution, "List", 29, 4), Sub(f) strokes(f, "", Keys.Down, Keys.Enter))
        Assert.Equal(2, CInt(resolution))
        Assert.Equal(lang.values(30), alist.items(1)) : Assert.NotEqual("", lang.values(30))
    End Sub

    <Fact>
    Public Sub stats_save_adds_each_use_to_the_stored_counts()
        ' Deleting stats.txt first makes every count below come from these two uses alone.
        If File.Exists("/SDMemory/PRILATEC/stats.txt") Then File.Delete("/SDMemory/PRILATEC/stats.txt")
        For use As Integer = 1 To 2
            ' The stats lines are keyed by "MenuData", the text after "Text: " in this name.
            Dim screen As New stats.classStatsForm("PRILATEC.MenuData, Text: MenuData")
            screen.recordkey(Keys.F4, stats.statskeyheld.notheld)
            screen.recordkey(Keys.F4, stats.statskeyheld.notheld)
            screen.recordkeypress(New KeyPressEventArgs("1"c), stats.statskeyheld.held)
            screen.save()
            stats.statsreadings.recordreading(use * 10.5F)
        Next
        Dim lines() As String = File.ReadAllLines("/SDMemory/PRILATEC/stats.txt")
        ' Two F4 presses in each of two uses give 4. The held "1" (character 49) gives 2, and each
        ' save adds one "shown".
        Assert.Contains("MenuData" & vbTab & "F4" & vbTab & "4", lines)
        Assert.Contains("MenuData" & vbTab & "char 49 held" & vbTab & "2", lines)
        Assert.Contains("MenuData" & vbTab & "shown" & vbTab & "2", lines)
        Assert.Contains("readings" & vbTab & "count" & vbTab & "2", lines)
        ' Readings of 10.5 and 21 give a count of 2, a sum of 31.5, a minimum of 10.5 and a
        ' maximum of 21.
        Assert.Contains("readings" & vbTab & "sum" & vbTab & "31.5", lines)
        Assert.Contains("readings" & vbTab & "min" & vbTab & "10.5", lines)
        Assert.Contains("readings" & vbTab & "max" & vbTab & "21", lines)
    End Sub
End Class
