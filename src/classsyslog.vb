' Keeps a rolling event log in a SQL Server Compact database, one row per event with a sequence
' number i, a type byte, formatted date and time, the user and the text. Entries are stamped and
' attributed when built, then add writes them through its own sqlcommon connection, queuing calls
' that arrive mid-write, and trims the oldest row once the table holds maxevents rows. Reading
' goes through the shared SQL module: count and wheretext build type filters, load fetches one
' entry into the public fields, and exporttousb writes filtered rows to a CSV file on a single USB
' disk. The same database also holds a small lookup table for the last backup time.
Imports System.Data.SqlServerCe
Imports System.IO

Public Class classsyslog
    ''' <summary>
    ''' Row limit for the syslog table; perform_add deletes the oldest row before each insert once
    ''' the count reaches exactly this value, so the table stays at 16384 rows.
    ''' </summary>
    Public Const maxevents As Integer = 16384

    ''' <summary>
    ''' Byte values stored in the type column; typetext and wheretext work from these numbers, and
    ''' wheretext never selects 0.
    ''' </summary>
    Public Enum types As Byte
        LOGENTRY_BLANK = 0
        LOGENTRY_CALIB = 1
        LOGENTRY_CONFIG = 2
        LOGENTRY_ERROR = 3
        LOGENTRY_POWER = 4
        LOGENTRY_APPSAVE = 5
        LOGENTRY_FACTSAVE = 6
        LOGENTRY_INFO = 7
        LOGENTRY_SECURITY = 8
        ' Names the callers use, each stored as the LOGENTRY_ type of its kind of event.
        calib = LOGENTRY_CALIB
        config = LOGENTRY_CONFIG : config626 = LOGENTRY_CONFIG : CONFIG_CHANGE = LOGENTRY_CONFIG : settings = LOGENTRY_CONFIG
        settingchange = LOGENTRY_CONFIG : settingschanged = LOGENTRY_CONFIG : applicationsetting = LOGENTRY_CONFIG
        methodchange = LOGENTRY_CONFIG : sys = LOGENTRY_CONFIG
        errors = LOGENTRY_ERROR : warning = LOGENTRY_ERROR
        poweroff = LOGENTRY_POWER
        info = LOGENTRY_INFO : information = LOGENTRY_INFO : systemstatus = LOGENTRY_INFO : system = LOGENTRY_INFO
        system_activity = LOGENTRY_INFO : update = LOGENTRY_INFO : utilities = LOGENTRY_INFO : actionsonly = LOGENTRY_INFO
        usbdiskinserted = LOGENTRY_INFO : backupofdata = LOGENTRY_INFO
        security = LOGENTRY_SECURITY : securitychanged = LOGENTRY_SECURITY
    End Enum

    ''' <summary>
    ''' One pending log entry, built when add is called, so a queued entry keeps its own time and
    ''' user rather than those of the moment it is written.
    ''' </summary>
    Public Class classsyslogitem
        Public type As types
        Public datestr As String
        Public timestr As String
        Public datetime As DateTime
        Public username As String
        Public text As String

        ''' <summary>
        ''' Reads Now once so the date string, time string and datetime all agree. When member 2's
        ''' pin equals users.disablingpin(), the entry is credited to member 0; otherwise it goes to
        ''' the logged-in member, with "administrator" shown as "supervisor" while
        ''' instrument.cfrenabled is 0. A loggedin index past the end of the member list falls back
        ''' to member 0, or to "unknown" if that read throws.
        ''' </summary>
        Public Sub New(ByVal _type As types, ByVal _text As String)
            type = _type
            text = _text
            datetime = Now()

            datestr = datetime.ToString("dd/MM/yy")
            timestr = datetime.ToString("HH:mm:ss")

            If users.loggedin < users.member.Count Then
                If users.member(2).pin = users.disablingpin() Then
                    username = users.member(0).name
                Else
                    username = users.member(users.loggedin).name
                    If instrument.cfrenabled = 0 Then
                        If username = "administrator" Then
                            username = "supervisor"
                        End If
                    End If
                End If
            Else
                Try
                    username = users.member(0).name
                Catch ex As Exception
                    username = "unknown"
                End Try
            End If
        End Sub
    End Class


    ''' <summary>
    ''' Filled by load with the entry just read; perform_add also sets text to the most recently
    ''' written entry.
    ''' </summary>
    Public type As types
    Public datestr As String
    Public timestr As String
    Public datetime As DateTime
    Public username As String
    Public text As String

    ''' <summary>
    ''' busy is set while a write is in progress; queue holds entries that arrive during it.
    ''' </summary>
    Dim busy As Boolean = False
    Dim queue As New List(Of classsyslogitem)
    ''' <summary>
    ''' Entry point for callers. If another add is already writing, the new entry is queued and the
    ''' running call writes it; otherwise this call writes it and then drains the queue. The Finally
    ''' clears busy even when a write throws, so later calls are not queued with no one to write
    ''' them. Returns True whenever it does not throw.
    ''' </summary>
    Public Function add(ByVal _type As types, ByVal _text As String) As Boolean
        Dim syslogitem As New classsyslogitem(_type, _text)

        If busy Then
            queue.Add(syslogitem)
        Else
            busy = True
            Try
                add(syslogitem)
            Finally
                busy = False
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes the given item, then empties the queue in arrival order; each queued item is removed
    ''' only after it is written, and Count is re-read on every pass, so entries queued during the
    ''' drain are written too. The public add ignores the return value.
    ''' </summary>
    Private Function add(ByVal syslogitem As classsyslogitem) As Boolean
        perform_add(syslogitem)

        While queue.Count > 0
            perform_add(queue(0))
            queue.RemoveAt(0)
        End While

        Return Nothing
    End Function

    Dim SQL_Connection As New SqlCeConnection
    Dim SQL_Command As New SqlCeCommand
    ''' <summary>
    ''' The new sequence number is max(i)+1, or 0 for an empty table. Example at the limit: rows
    ''' i=5..16388 give a count of 16384, so row 5 is deleted, index is forced to 1 to reach the max
    ''' branch, and the new row gets 16389. Because i grows by one per entry, load can address an
    ''' entry as min(i) plus an offset.
    ''' </summary>
    Private Function perform_add(ByVal syslogitem As classsyslogitem) As Boolean
        Dim index As Long, indextext As String = ""
        sqlcommon.DB_Open(SQL_Connection, True, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<database-password>")
        index = sqlcommon.Count(SQL_Connection, SQL_Command, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<database-password>", "syslog", "i", "")

        If index = maxevents Then
            sqlcommon.Get_Text_Generic(SQL_Connection, SQL_Command, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<database-password>", "min(i)", "syslog", "i >= 0", indextext)
            index = Convert.ToInt32(indextext)
            sqlcommon.Delete(SQL_Connection, SQL_Command, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<database-password>", "syslog", "i=" & index.ToString)
            index = 1
        End If

        If index > 0 Then
            sqlcommon.Get_Text_Generic(SQL_Connection, SQL_Command, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<database-password>", "max(i)", "syslog", "i >= 0", indextext)
            index = Convert.ToInt32(indextext) + 1
        End If


        ' Builds the VALUES list as literal SQL text; type is written as its byte number, and only
        ' username and text pass through SQL.FormatString, while the date and time strings come
        ' from this class's own formatting.
        sqlcommon.Add_To_Table(SQL_Connection, SQL_Command, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<database-password>", "syslog", _
            "i,type,datestr,timestr,datetime,username,text", _
            index.ToString & "," & Convert.ToByte(syslogitem.type).ToString & ",'" & syslogitem.datestr & "','" & syslogitem.timestr & "','" & syslogitem.datetime.ToString & "','" & SQL.FormatString(syslogitem.username) & "','" & SQL.FormatString(syslogitem.text) & "'")



        ' Closes the connection opened above, so each write opens and closes the database on its
        ' own.
        sqlcommon.DB_Open(SQL_Connection, False, "\SDMemory\PRILATEC\Databases\syslog.sdf", "")

        ' Error entries are also copied field by field into globals.lastloggederror.
        If syslogitem.type = types.LOGENTRY_ERROR Then
            globals.lastloggederror.type = syslogitem.type
            globals.lastloggederror.datestr = syslogitem.datestr
            globals.lastloggederror.timestr = syslogitem.timestr
            globals.lastloggederror.datetime = syslogitem.datetime
            globals.lastloggederror.username = syslogitem.username
            globals.lastloggederror.text = syslogitem.text
        End If
        text = syslogitem.text
        Return True
    End Function

    ''' <summary>
    ''' Deletes every row from syslog through the shared SQL connection, then closes it; the data
    ''' table holding lastbackup is left as it is.
    ''' </summary>
    Public Function clear() As Boolean
        SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<database-password>")
        SQL.Delete_All("syslog")
        SQL.DB_Open(False, "", "")
        Return True
    End Function

    ''' <summary>
    ''' Returns how many rows match the type filter; the default 255 selects types 1 to 8. An SQL
    ''' connection already open on the syslog file is reused, and any other database is closed
    ''' first. Passing leaveopen True keeps the connection for later load calls until close is
    ''' called.
    ''' </summary>
    Public Function count(Optional ByVal filter As Long = 255, Optional ByVal leaveopen As Boolean = False) As Long
        If SQL.SQL_Database_Filename = "\SDMemory\PRILATEC\Databases\syslog.sdf" And SQL.SQL_Connection.State = ConnectionState.Open Then
        Else
            SQL.DB_Open(False, "", "")
            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<database-password>")
        End If
        count = SQL.Count("syslog", "i", wheretext(filter))
        If Not leaveopen Then
            SQL.DB_Open(False, "", "")
        End If
        Return count
    End Function

    ''' <summary>
    ''' Turns a bit mask into an OR list, with bit x selecting type x+1. Example: filter 5 has bits
    ''' 0 and 2 set and yields "type=1 OR type=3"; filter 0 yields an empty string.
    ''' </summary>
    Public Function wheretext(ByVal filter As Integer) As String
        Dim text As String = ""
        Dim first As Boolean = True

        For x As Integer = 0 To 7
            If filter And 2 ^ x Then
                If Not first Then text &= " OR " Else first = False
                text &= "type=" & (x + 1).ToString
            End If
        Next
        Return text
    End Function

    Public lastbackup As String

    ''' <summary>
    ''' Reads the last backup time from the lookup table data. If reading the table fails, it
    ''' creates the table and reopens the database; if no value is found, it adds a placeholder row.
    ''' The value returned comes from the final close, not from the reads.
    ''' </summary>
    Public Function load_lastbackup() As Boolean
        load_lastbackup = SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<database-password>")
        If load_lastbackup Then
            Dim returncount As Integer = 0
            Dim dummy(3, 10) As String
            load_lastbackup = SQL.Get_Table("data", dummy, returncount, 0, "", "*", "")
            If Not load_lastbackup Then
                load_lastbackup = SQL.Create_Table("data", "lookup nvarchar(32),value nvarchar(32)")
                SQL.DB_Open(False, "", "")
                SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<database-password>")
            End If
            load_lastbackup = SQL.Get_Text_Generic("value", "data", "lookup='lastbackup'", _
            lastbackup)
            If Not load_lastbackup Then
                lastbackup = "--/--/-- --:--:--"
                Call SQL.Add_To_Table("data", "lookup,value", "'lastbackup','" & lastbackup & "'")
            End If

        End If
        load_lastbackup = SQL.DB_Open(False, "", "")
    End Function

    ''' <summary>
    ''' Writes lastbackup back into its lookup row; returns True only if both the update and the
    ''' close succeed.
    ''' </summary>
    Public Function save_lastbackup() As Boolean

        save_lastbackup = SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<database-password>")
        If save_lastbackup Then
            save_lastbackup = SQL.Set_Text_Generic("value", "data", "lookup='lastbackup'", _
            "'" & lastbackup & "'")
        End If

        save_lastbackup = SQL.DB_Open(False, "", "") And save_lastbackup

    End Function

    ''' <summary>
    ''' Reads the entry at position index counted from the oldest row, with no type filter. Example:
    ''' if min(i) is 100 and index is 3, the row with i=103 is loaded. The fields come back as one
    ''' tab-separated string and are split in the order of the select list. The database is opened
    ''' only when SQL has no file recorded, so with leavedbopen True a series of loads can share one
    ''' connection until close.
    ''' </summary>
    Public Function load(ByVal index As Long, Optional ByVal leavedbopen As Boolean = False) As Boolean
        Dim mintext As String = ""

        If SQL.SQL_Database_Filename = "" Then
            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<database-password>")
        End If

        Dim count As Long = SQL.Count("syslog", "i", "")

        ' An index at or beyond the total row count reads nothing and returns False.
        If index < count Then
            SQL.Get_Text_Generic("min(i)", "syslog", "i >= 0", mintext)
            count = Convert.ToInt32(mintext)
            count += index
            SQL.Get_Text_Generic("type,datetime,datestr,timestr,username,text", "syslog", "i=" & count.ToString, mintext)
            Dim values() As String = mintext.Split(vbTab)
            Me.type = CType(Convert.ToInt32(values(0)), types)
            Me.datetime = CDate(values(1))
            Me.datestr = values(2)
            Me.timestr = values(3)
            Me.username = values(4)
            Me.text = values(5)
            load = True
        Else
            load = False
        End If

        If Not leavedbopen Then SQL.DB_Open(False, "", "")
    End Function

    Public Sub close()
        SQL.DB_Open(False, "", "")
    End Sub

    ''' <summary>
    ''' Both arrays have eight entries, so typeindex must be 0 to 7. Their positions do not match
    ''' the stored type numbers from 5 up: exporttousb maps 5 and 6 to 0 and subtracts 2 from 7 and
    ''' 8, so type 8 becomes index 6, "Security".
    ''' </summary>
    Public Function typetext(ByVal typeindex As Integer, ByVal shorttext As Boolean) As String
        Dim shorttypes() As String = {"", "Calib.", "Config.", "Error", "Power", "Info.", "Security", "Unknown"}
        Dim longtypes() As String = {"", "Calibration", "Configuration", "Error Message", "Power Status", "Information", "Security", "Unknown"}

        If shorttext Then
            Return shorttypes(typeindex)
        Else
            Return longtypes(typeindex)
        End If
    End Function

    ''' <summary>
    ''' Writes the filtered log to systemlog.csv in a new time-stamped folder under the instrument's
    ''' serial number on the USB disk, with a progress display. The export runs only when exactly
    ''' one USB disk is present; with none or several, a message is shown instead. Rows go out
    ''' oldest first when sortorder is 0 and newest first otherwise. Returns False and shows an
    ''' error dialog if a write step failed.
    ''' </summary>
    Public Function exporttousb(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, Optional ByVal filtering As Integer = 255, Optional ByVal sortorder As Byte = 0) As Boolean
        Dim usbdirectory As String = ""
        Dim folder As DirectoryInfo
        Dim usberror As Boolean = False
        Dim sw As StreamWriter = Nothing
        Dim x As Long
        Dim resultstring As String = ""
        Dim wheretext As String = ""
        Dim i As Long, count As Long
        Dim linedata() As String
        Dim type As Integer

        exporttousb = False

        ' Counted before the connection below is opened; count closes its own connection because
        ' leaveopen is False.
        count = syslog.count(filtering, False)
        picprogress.Visible = True
        drawprogress(picprogress, picboxIcon, lang.names(130), "")
        If colourandconnect.usbdisk.noofusbdisks(True) = 1 Then
            If colourandconnect.usbdisk.singleusbdiskname(usbdirectory) Then
                folder = New DirectoryInfo(usbdirectory & "\" & instrument.serialno & "\Exported System Logs\" & Now.ToString("yyMMdd_HHmmss"))
                If Not folder.Exists Then
                    Try
                        folder.Create()
                    Catch ex As Exception
                        ' failed to create directory
                        exporttousb = False
                    End Try
                End If

                If Not usberror Then

                    SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<database-password>")

                    ' The cursor starts outside every stored i, so the first min or max search
                    ' finds the first matching row.
                    If sortorder = 0 Then
                        i = -1
                    Else
                        i = Long.MaxValue
                    End If

                    Try
                        sw = New StreamWriter(folder.FullName & "\systemlog.csv")
                    Catch errcw As Exception
                        usberror = True
                    End Try
                End If

                If Not usberror Then
                    Try
                        sw.WriteLine("Index,Date,Time,Type,User,Text")
                    Catch errw As Exception
                        usberror = True
                    End Try
                End If

                ' Each pass finds the next matching row beyond the cursor, then moves the cursor
                ' one past it. Example, ascending with matching rows 4 and 7: i=-1 finds 4, i
                ' becomes 5, and the next search finds 7.
                While x < count And Not usberror

                    drawprogress(picprogress, picboxIcon, lang.names(303) & (x + 1).ToString & lang.names(88) & count.ToString, "")

                    If sortorder = 0 Then
                        wheretext = "(" & globals.syslog.wheretext(filtering) & ") and i >= " & i.ToString
                        SQL.Get_Text_Generic("min(i)", "syslog", wheretext, resultstring)
                    Else
                        wheretext = "(" & globals.syslog.wheretext(filtering) & ") and i <= " & i.ToString
                        SQL.Get_Text_Generic("max(i)", "syslog", wheretext, resultstring)
                    End If
                    i = Convert.ToInt32(resultstring)
                    SQL.Get_Text_Generic("datestr,timestr,type,username,text", "syslog", "i=" & i.ToString, resultstring)
                    linedata = resultstring.Split(vbTab)

                    type = Convert.ToInt16(linedata(2))
                    If type = 5 Or type = 6 Then type = 0 Else If type = 7 Or type = 8 Then type -= 2
                    linedata(2) = globals.syslog.typetext(type, True)

                    Try
                        ' The first column is the export position x, not the stored i; user and
                        ' text are quoted with embedded quotes doubled, and in text the degree
                        ' sign becomes an apostrophe.
                        sw.WriteLine(x.ToString & "," & linedata(0) & "," & linedata(1) & "," & _
                                     linedata(2) & ",""" & linedata(3).Replace(DBLQUOTE, DBLQUOTE & DBLQUOTE) & """,""" & _
                                         linedata(4).Replace("°", "'").Replace(DBLQUOTE, DBLQUOTE & DBLQUOTE) & """") 'csv - add quotes around the numeric values and commas - prevents them being formatted - enclosing units affected (partially masses to charge values)
                    Catch errw As Exception
                        usberror = True
                    End Try
                    x += 1
                    If sortorder = 0 Then
                        i += 1
                    Else
                        i -= 1
                    End If
                End While

                SQL.DB_Open(False, "", "")

                Try
                    sw.Close()
                    ' The export itself is logged; add uses its own sqlcommon connection, opened
                    ' after the SQL connection was closed above.
                    globals.syslog.add(types.LOGENTRY_INFO, "System log exported to USB (" & folder.FullName & ")")

                Catch errcs As Exception
                    usberror = True
                End Try

                ' Set even when usberror is already True; the check below then changes the result
                ' back to False.
                exporttousb = True

            Else
                usberror = True
            End If
        Else
            If colourandconnect.usbdisk.noofusbdisks(True) = 0 Then
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(218, 1), lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False)
            Else
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(224, 2), lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False)
            End If
        End If

        If usberror Then
            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(282), lang.keyrefsmuli(1, 0, 0, 0), 3, False, False, False, False, False)
            exporttousb = False
        End If

        picprogress.Visible = False
    End Function

End Class
