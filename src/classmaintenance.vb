''' <summary>
''' Keeps the instrument's service record: the last service inspection, which is stored in a
''' servicehistory table, and a recommended service interval, which is stored in a config table.
''' load fills a classEvent from the row chosen by i and hands it to
''' globals.maintenance.serviceinspection. When the table cannot be read, load first creates it and
''' seeds row 0 with a default event. classServiceInspection combines lastservice.timedate with
''' recommendedfrequency to give the due date, the overdue and due-soon checks, and a days-remaining
''' message. classEvent.output builds the field lists that every write uses, and load reads the
''' fields back in that same order.
''' </summary>
Public Class classMaintenance
    Public serviceinspection As New classServiceInspection
    ''' <summary>
    ''' Reads the row whose i matches the index. A new table is seeded at i=0 and save always edits
    ''' i=0, so 0 is where the saved record lives. Passing keepopen True leaves the instrument
    ''' database open for the caller.
    ''' </summary>
    Public Function load(ByVal i As Long, Optional ByVal keepopen As Boolean = False) As Boolean
        'loads the last service inspection detail data into the global class

        Dim a As Boolean
        Dim data As String = ""
        ' A fresh event carries classEvent's field defaults, so when the table has to be created,
        ' this default event is both stored and published.
        Dim details As New classServiceInspection.classEvent
        Dim details_data() As String


        'open the database
        SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\instrument.sdf", "<db-password>")

        'create an empty database
        Dim db(,) As String
        ReDim db(10, 10)
        Dim columns, records As Integer
        Dim dbstatus As Boolean
        ' The status goes into a Boolean, so the check against 0 is True when the table could not
        ' be read, and the code takes that to mean the table does not exist yet.
        dbstatus = SQL.Get_Table("servicehistory", db, columns, records, "", "*", "")
        If dbstatus = 0 Then
            'create the database file
            data = "i bigint, datetime float, date nvarchar(10), time nvarchar(8), engineer nvarchar(100), "
            data = data & "authorisation nvarchar(100), company nvarchar(100), contact nvarchar(100), reportno nvarchar(100)"
            dbstatus = SQL.Create_Table("servicehistory", data)
            ' Keys the seeded row as i=0, the same row that save edits.
            SQL.Add_To_Table("servicehistory", "i," & details.output(0), "0," & details.output(1))
        Else
            'grab the row for the given index
            SQL.Get_Text_Generic(details.output(0), "servicehistory", "i=" & i.ToString, data)
            'work out the datetime from the date and time strings
            details_data = data.Split(vbTab)
            ' Date and time are stored separately as dd/MM/yy and HH:mm:ss, so joining them with a
            ' space rebuilds the timestamp. If parsing fails, the time of loading is used instead.
            If globals.convertdatestrtodate(details_data(0) & " " & details_data(1), details.timedate) = False Then details.timedate = Now
            details.engineer = details_data(2)
            ' Authorisation is stored as its byte number, so text such as 2 converts back to
            ' official.
            details.engineerauthorisation = details_data(3)
            details.engineercompany = details_data(4)
            details.engineercontact = details_data(5)
            details.reportno = details_data(6)
        End If

        globals.maintenance.serviceinspection.lastservice = details
        If keepopen = False Then SQL.DB_Open(False, "", "")
        Return a
    End Function
    Public Class classServiceInspection
        Public lastservice As New classEvent
        ''' <summary>
        ''' Starts as none, and none keeps overdue, soon and the day count inactive until
        ''' load_recommendedfrequency reads a stored value.
        ''' </summary>
        Public recommendedfrequency As enumrecommendedfreqency = enumrecommendedfreqency.none
        ''' <summary>
        ''' A freq of 99 means use the current setting. For example, freq 3 with inenglish True
        ''' returns Quarterly. Values 1 to 7 map to English text or localised strings 456 to 462,
        ''' and anything else gives None or lang.values(7) with its first letter capitalised.
        ''' </summary>
        Public Function recommendedfrequencystring(Optional ByVal freq As Byte = 99, Optional ByVal inenglish As Boolean = False) As String
            If freq = 99 Then freq = CInt(recommendedfrequency)
            If inenglish = True Then
                Select Case freq
                    Case 1 : Return "Once a month"
                    Case 2 : Return "Once every 2 months"
                    Case 3 : Return "Quarterly"
                    Case 4 : Return "Once every six months"
                    Case 5 : Return "Annually"
                    Case 6 : Return "Once every 18 months"
                    Case 7 : Return "Once every 2 years"
                    Case Else : Return "None"
                End Select
            End If
            Select Case freq
                Case 1 : Return lang.dialogs(456)
                Case 2 : Return lang.dialogs(457)
                Case 3 : Return lang.dialogs(458)
                Case 4 : Return lang.dialogs(459)
                Case 5 : Return lang.dialogs(460)
                Case 6 : Return lang.dialogs(461)
                Case 7 : Return lang.dialogs(462)
                Case Else : Return lang.values(7).Substring(0, 1).ToUpper & lang.values(7).Substring(1)
            End Select
        End Function
        ''' <summary>
        ''' AddMonths clamps to the last day of the target month, so a service on the 31st plus one
        ''' month lands on the 30th of a 30-day month. Case Else covers year2 and also none or any
        ''' stored value outside 1 to 7, all giving two years.
        ''' </summary>
        Public Function duedate() As Date
            Select Case recommendedfrequency
                Case enumrecommendedfreqency.month1 : duedate = lastservice.timedate.AddMonths(1)
                Case enumrecommendedfreqency.month2 : duedate = lastservice.timedate.AddMonths(2)
                Case enumrecommendedfreqency.quarterly : duedate = lastservice.timedate.AddMonths(3)
                Case enumrecommendedfreqency.halfyear : duedate = lastservice.timedate.AddMonths(6)
                Case enumrecommendedfreqency.annually : duedate = lastservice.timedate.AddYears(1)
                Case enumrecommendedfreqency.month18 : duedate = lastservice.timedate.AddMonths(18)
                Case Else : duedate = lastservice.timedate.AddYears(2)
            End Select
        End Function
        ''' <summary>
        ''' Overdue only when an interval is set and now is strictly later than duedate. With none
        ''' it stays False, even though duedate still returns a value.
        ''' </summary>
        Public Function overdue() As Boolean
            If CInt(recommendedfrequency) > 0 Then
                If Date.Compare(Now, duedate) > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' For example, a 14-day period makes this True from two weeks before the due date onwards.
        ''' It stays True after the due date, so overdue items also count as soon.
        ''' </summary>
        Public Function soon(ByVal period As TimeSpan) As Boolean
            If CInt(recommendedfrequency) > 0 Then
                If Date.Compare(Now, duedate.Subtract(period)) > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' The overdue branch counts days from duedate to now and the other branch counts from now
        ''' to duedate, so both counts are non-negative. Short text uses fixed English strings,
        ''' while long text formats the count into a localised template.
        ''' </summary>
        Public Function daysuntilnextdue(Optional ByVal shorttext As Boolean = False) As String
            'returns a string with the number of days until next due date
            Dim sb As New System.Text.StringBuilder
            Dim days = ""
            If CInt(recommendedfrequency) > 0 Then
                If overdue() Then
                    If shorttext = True Then
                        days = "Overdue"
                    Else
                        sb.AppendFormat(globals.lang.dialogsnext(442, 1), DateDiff(DateInterval.Day, duedate, Now).ToString)
                        days = sb.ToString
                    End If
                Else
                    If shorttext = True Then
                        days = DateDiff(DateInterval.Day, Now, duedate).ToString & " days"
                    Else
                        sb.AppendFormat(globals.lang.dialogsnext(445, 2), DateDiff(DateInterval.Day, Now, duedate).ToString)
                        days = sb.ToString
                    End If
                End If
            Else
                If shorttext = True Then
                    days = "Not scheduled"
                Else
                    days = globals.lang.dialogsnext(448, 1)
                End If

            End If
            Return days
        End Function
        ''' <summary>
        ''' When no config row is found (status 0), this inserts one holding the current value, so
        ''' save_recommendedfrequency, which writes through a where clause on the same lookup, has a
        ''' row to target. A found value goes straight into the enum, and numbers outside 0 to 7
        ''' reach the Case Else branches elsewhere.
        ''' </summary>
        Public Function load_recommendedfrequency() As Boolean
            'load the recommended Frequency from the Config Table
            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "<db-password>")
            Dim data As String = ""
            Dim a As Boolean
            Dim status As Integer = SQL.Get_Text_Generic("value", "config", "lookup='service_recommendedservicefrequency'", data)
            If status = 0 Then
                status = SQL.Add_To_Table("config", "lookup,value", "'service_recommendedservicefrequency','" & CInt(recommendedfrequency).ToString & "'")
            Else
                recommendedfrequency = CInt(data)
            End If
            SQL.DB_Open(False, "", "")
            Return a
        End Function
        Public Function save_recommendedfrequency() As Boolean
            'save the recommended Frequency to the Config Table
            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "<db-password>")
            Dim data As String = ""
            Dim a As Boolean = SQL.Set_Text_Generic("value", "config", "lookup='service_recommendedservicefrequency'", CInt(recommendedfrequency).ToString)
            SQL.DB_Open(False, "", "")
            Return a
        End Function
        ''' <summary>
        ''' These numbers are what the config table stores and what the 1 to 7 cases expect, so
        ''' changing them changes the meaning of saved settings.
        ''' </summary>
        Public Enum enumrecommendedfreqency
            none = 0
            month1 = 1
            month2 = 2
            quarterly = 3
            halfyear = 4
            annually = 5
            month18 = 6
            year2 = 7
        End Enum
        Public Class classEvent
            Public timedate As Date = Now
            Public engineer As String = "-"
            Public engineerauthorisation As enumengineerauthorisation = enumengineerauthorisation.official
            Public engineercompany As String = "Example Instruments Ltd"
            Public engineercontact As String = "+44 (0) 1632 960000"
            Public reportno As String = "-"
            Public Enum enumengineerauthorisation As Byte
                joepublic = 0
                authorised = 1
                official = 2
            End Enum
            Public Sub New()

            End Sub
            Public Sub New(ByVal _timedate As Date, ByVal _engineer As String, ByVal _engineerauthorisation As enumengineerauthorisation, ByVal _engineercompany As String, ByVal _engineercontact As String, ByVal _reportno As String)
                timedate = _timedate
                engineer = _engineer
                engineerauthorisation = _engineerauthorisation
                engineercompany = _engineercompany
                engineercontact = _engineercontact
                reportno = _reportno
            End Sub
            Public Sub Copy(ByRef source As classEvent)
                Me.timedate = source.timedate
                Me.engineer = source.engineer
                Me.engineerauthorisation = source.engineerauthorisation
                Me.engineercompany = source.engineercompany
                Me.engineercontact = source.engineercontact
                Me.reportno = source.reportno
            End Sub
            ''' <summary>
            ''' Tab-separated, with timedate in the current culture's full format rather than the
            ''' dd/MM/yy and HH:mm:ss split used for the database.
            ''' </summary>
            Public Function OutputToString() As String
                'output the ADP info as a string
                Dim str As String = ""
                str = timedate.ToString & vbTab
                str = str & engineer & vbTab
                str = str & CByte(engineerauthorisation).ToString & vbTab
                str = str & engineercompany & vbTab
                str = str & engineercontact & vbTab
                str = str & reportno
                Return str
            End Function
            Public Function save() As Boolean
                SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\instrument.sdf", "<db-password>")
                SQL.Edit_Table("servicehistory", output(2), "i=0")
                SQL.DB_Open(False, "", "")
            End Function
            ''' <summary>
            ''' All three forms keep the same seven fields in the same order, which load relies on.
            ''' Any outputmode other than 0 or 1 gives the edit list. Text fields pass through
            ''' SQL.FormatString and are single-quoted. For example, a 14:07:09 time becomes
            ''' time='14:07:09'.
            ''' </summary>
            Public Function output(ByVal outputmode As Byte) As String
                'outputmode = 0 fieldslist; 1 datalist; 2 editlist
                Dim data As String = ""
                If outputmode = 0 Then
                    data = "date,time,engineer,authorisation,company,contact,reportno"
                ElseIf outputmode = 1 Then
                    data = "'" & timedate.ToString("dd/MM/yy") & "',"
                    data = data & "'" & timedate.ToString("HH:mm:ss") & "',"
                    data = data & "'" & SQL.FormatString(engineer) & "',"
                    data = data & "'" & CByte(engineerauthorisation).ToString & "',"
                    data = data & "'" & SQL.FormatString(engineercompany) & "',"
                    data = data & "'" & SQL.FormatString(engineercontact) & "',"
                    data = data & "'" & SQL.FormatString(reportno) & "'"
                Else
                    data = "date='" & timedate.ToString("dd/MM/yy") & "',"
                    data = data & "time='" & timedate.ToString("HH:mm:ss") & "',"
                    data = data & "engineer='" & SQL.FormatString(engineer) & "',"
                    data = data & "authorisation='" & CByte(engineerauthorisation).ToString & "',"
                    data = data & "company='" & SQL.FormatString(engineercompany) & "',"
                    data = data & "contact='" & SQL.FormatString(engineercontact) & "',"
                    data = data & "reportno='" & SQL.FormatString(reportno) & "'"
                End If
                Return data
            End Function
        End Class
    End Class
End Class
