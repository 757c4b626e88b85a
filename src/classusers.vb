Imports System.Text

''' <summary>
''' Holds the user list and the login-security settings, and runs login, PIN changes and
''' persistence. Most methods act on the object referenced as users rather than on Me, so they
''' change that shared list and its settings whichever instance they are called on.
''' </summary>
Public Class classusers

    ''' <summary>
    ''' Position in this list is the identity used everywhere else. Index 0 is the "unknown user"
    ''' meaning nobody is logged in, and index 1 is the engineer. initialise adds administrator,
    ''' calibrator and operator at 2, 3 and 4, and later code tests those indices by number.
    ''' </summary>
    Public member As New List(Of classmember)

    Public protectionlevel As protectionlevels
    Public selectiontype As selectiontypes
    ''' <summary>
    ''' Digit count passed to the PIN entry dialogs; disablingpin also uses it for the length of its
    ''' string of zeros.
    ''' </summary>
    Public pinlength As Byte
    ''' <summary>
    ''' Maximum PIN age in days, measured from a member's dob; 0 turns the age check in login off.
    ''' </summary>
    Public maxage As Integer
    ''' <summary>
    ''' Minutes during which login pre-fills the name of the last user; 0 turns this off.
    ''' </summary>
    Public rememberlastuser As Integer
    Public prohibitrecycling As Byte
    ''' <summary>
    ''' Lockout multiplier: login refuses a member whose failedlogin count reaches userlockout * 5,
    ''' so a value of 1 locks after 5 failures, and 0 turns counting and lockout off.
    ''' </summary>
    Public userlockout As Byte
    Public fastchange As Byte
    Public pinresetonly As Byte
    Public keeploggedin As Integer

    ''' <summary>
    ''' Index into member of the current user; 0 means nobody is logged in.
    ''' </summary>
    Public loggedin As Integer
    Public lastloggedin As Integer
    ''' <summary>
    ''' Set on each successful login; login compares it with rememberlastuser.
    ''' </summary>
    Public timeloggedin As DateTime
    ''' <summary>
    ''' setpresetprotectionlevel fills in settings for low, med and high_cfr; custom leaves the
    ''' current values untouched.
    ''' </summary>
    Public Enum protectionlevels As Byte
        low
        med
        high_cfr
        custom
    End Enum

    Public Enum selectiontypes As Byte
        pinonly
        userpin
    End Enum

    ''' <summary>
    ''' Resets users and the database to the factory list. removeall empties both stores first. Each
    ''' add then gives its member i = max(i) + 1 and a fresh dob, so the five members land at
    ''' indices 0 to 4 in exactly the order that find, remove, login and changepin rely on.
    ''' </summary>
    Public Sub initialise()
        Dim member As classmember
        users.removeall()
        member = New classmember
        member.name = "unknown user"
        member.actualname = "Unknown user"
        member.rights = enumrights.NONE
        member.pin = ""
        users.add(member)

        member = New classmember
        member.name = "engineer"
        member.actualname = "Engineer"
        member.rights = enumrights.ALL
        member.pin = "*9129"
        users.add(member)

        member = New classmember
        member.name = "administrator"
        member.actualname = "Administrator"
        member.rights = enumrights.ALL
        member.pin = "000"
        users.add(member)

        member = New classmember
        member.name = "calibrator"
        member.actualname = "Calibrator"
        member.pin = "355"
        member.rights = enumrights.CHANGEPROD Or enumrights.SPAN
        users.add(member)

        member = New classmember
        member.name = "operator"
        member.actualname = "Operator"
        member.pin = "123"
        member.rights = enumrights.CHANGEPROD
        users.add(member)

        ' The low preset is applied before the save so that the stored config rows match the
        ' preset and not whatever was in memory.
        users.protectionlevel = protectionlevels.low
        setpresetprotectionlevel()

        users.loggedin = 0

        users.savesettingtodatabase()

    End Sub

    ''' <summary>
    ''' Copies only the ten policy settings; the member list, loggedin and the login times are left
    ''' as they are in dest.
    ''' </summary>
    Public Sub copysettings(ByRef dest As classusers)
        dest.protectionlevel = protectionlevel
        dest.selectiontype = selectiontype
        dest.pinlength = pinlength
        dest.maxage = maxage
        dest.rememberlastuser = rememberlastuser
        dest.prohibitrecycling = prohibitrecycling
        dest.userlockout = userlockout
        dest.fastchange = fastchange
        dest.pinresetonly = pinresetonly
        dest.keeploggedin = keeploggedin
    End Sub

    ''' <summary>
    ''' Compares the same ten settings that copysettings copies, so a copy followed by this check
    ''' returns False.
    ''' </summary>
    Public Function different(ByRef comparedto As classusers) As Boolean
        different = False
        If protectionlevel <> comparedto.protectionlevel Then
            different = True
        End If
        If selectiontype <> comparedto.selectiontype Then
            different = True
        End If
        If pinlength <> comparedto.pinlength Then
            different = True
        End If
        If maxage <> comparedto.maxage Then
            different = True
        End If
        If rememberlastuser <> comparedto.rememberlastuser Then
            different = True
        End If
        If prohibitrecycling <> comparedto.prohibitrecycling Then
            different = True
        End If
        If userlockout <> comparedto.userlockout Then
            different = True
        End If
        If fastchange <> comparedto.fastchange Then
            different = True
        End If
        If pinresetonly <> comparedto.pinresetonly Then
            different = True
        End If
        If keeploggedin <> comparedto.keeploggedin Then
            different = True
        End If
    End Function

    ''' <summary>
    ''' Bit flags combined with Or: the calibrator's CHANGEPROD Or SPAN is 1 + 2 = 3, and ALL = 255
    ''' sets every bit of the Byte.
    ''' </summary>
    Public Enum enumrights As Byte
        NONE = 0
        CHANGEPROD = 1
        SPAN = 2
        DATA = 4
        SETUP = 8
        MAINTENANCE = 16
        ALL = 255
    End Enum


    ''' <summary>
    ''' One user record as held in memory and as one row of the users table; i is the row key used
    ''' by save, edit and remove.
    ''' </summary>
    Public Class classmember

        Public i As Long
        Public name As String
        Public actualname As String
        Public pin As String
        Public tagid As String = ""
        ''' <summary>
        ''' New String(10) gives 11 slots, 0 to 10. Only slots 0 to 9 are written, copied and
        ''' compared, but changepin's history scan reads slot 10 when it reaches i = 10.
        ''' </summary>
        Public prevpins() As String = New String(10) {}
        Public rights As enumrights
        Public dob As DateTime
        ''' <summary>
        ''' Counts failed PIN attempts for lockout. It is not written by output, so it is not saved
        ''' to the table, and copycontents and different ignore it.
        ''' </summary>
        Public failedlogin As Byte

        ''' <summary>
        ''' Builds SQL text with a trailing comma after each field, then trims the last comma. With
        ''' includefieldnames it emits name='v',... pairs for Edit_Table; without it, it emits a
        ''' bare value list whose order matches the column list in add. includename False leaves out
        ''' the name field in either form.
        ''' </summary>
        Public Function output(ByVal includefieldnames As Boolean, Optional ByVal includename As Boolean = True) As String
            Dim index As Byte
            Dim returned As String = ""
            Dim tempval As Byte
            If includefieldnames = True Then
                If includename = True Then
                    returned = "name='" & SQL.FormatString(name) & "',"
                End If
                returned &= "actualname='" & SQL.FormatString(actualname) & "',"
                returned &= "pin='" & SQL.FormatString(pin) & "',"
                returned &= "tagid='" & SQL.FormatString(tagid) & "',"
                For index = 0 To 9
                    ' Chr(48 + index) is the digit character, so this produces the columns
                    ' prevpins0 to prevpins9.
                    returned &= "prevpins" & Chr(48 + index) & "='"
                    ' In VB a Nothing string compares equal to "", so both an empty and an unset
                    ' slot write as ''.
                    If prevpins(index) <> Nothing Then
                        returned &= SQL.FormatString(prevpins(index).ToString)
                    End If
                    returned &= "',"
                Next
                ' The enum is copied into a Byte so that the number, not the enum name, goes into
                ' the SQL.
                tempval = rights
                returned &= "rights=" & tempval.ToString & ","
                returned &= "dob='" & SQL.FormatDateAsString(dob) & "',"
                returned &= "i=" & i.ToString & ","
            Else
                If includename = True Then
                    returned = "'" & SQL.FormatString(name) & "',"
                End If
                returned &= "'" & SQL.FormatString(actualname) & "',"
                returned &= "'" & SQL.FormatString(pin) & "',"
                returned &= "'" & SQL.FormatString(tagid) & "',"
                For index = 0 To 9
                    returned &= "'"
                    If prevpins(index) <> Nothing Then
                        returned &= SQL.FormatString(prevpins(index).ToString)
                    End If
                    returned &= "',"
                Next
                tempval = rights
                returned &= tempval.ToString & ","
                returned &= "'" & SQL.FormatDateAsString(dob) & "',"
                returned &= i.ToString & ","
            End If
            returned = returned.Substring(0, returned.Length - 1)
            Return returned
        End Function

        ''' <summary>
        ''' Copies every persisted field, i included, but not failedlogin, so a member's
        ''' failed-attempt count survives an edit.
        ''' </summary>
        Public Sub copycontents(ByRef dest As classmember)
            Dim index As Byte
            dest.name = name
            dest.actualname = actualname
            dest.pin = pin
            For index = 0 To 9
                dest.prevpins(index) = prevpins(index)
            Next
            dest.tagid = tagid
            dest.rights = rights
            dest.dob = dob
            dest.i = i
        End Sub

        ''' <summary>
        ''' Returns True if any persisted field differs; failedlogin does not count. edit uses this
        ''' to skip writing unchanged records.
        ''' </summary>
        Public Function different(ByRef comparedto As classmember) As Boolean
            Dim index As Byte
            different = False
            If name <> comparedto.name Then
                different = True
            End If
            If actualname <> comparedto.actualname Then
                different = True
            End If
            If pin <> comparedto.pin Then
                different = True
            End If
            For index = 0 To 9
                If prevpins(index) <> comparedto.prevpins(index) Then
                    different = True
                End If
            Next
            If tagid <> comparedto.tagid Then
                different = True
            End If
            If rights <> comparedto.rights Then
                different = True
            End If
            If dob <> comparedto.dob Then
                different = True
            End If
            If i <> comparedto.i Then
                different = True
            End If

        End Function

        ''' <summary>
        ''' Updates this member's row by its key i, then closes the database unless the caller asked
        ''' to keep it open. It returns True whether or not the update worked.
        ''' </summary>
        Public Function save(Optional ByVal keepdbopen As Boolean = False) As Boolean
            Dim sendresultcode As Boolean

            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "CONFIG_DB_PASSWORD")
            SQL.Edit_Table("users", Me.output(True), "i='" & Me.i.ToString & "'")
            If keepdbopen = False Then
                SQL.DB_Open(False, "", "")
            End If
            sendresultcode = True

            ' When the administrator record is saved, its PIN is also pushed out as a network
            ' account password. The account name is "administrator" when instrument.cfrenabled is
            ' non-zero and "supervisor" otherwise.
            If Me.name = "administrator" Then
                If instrument.cfrenabled <> 0 Then
                    Dim adminuser As String = "administrator"
                    colourandconnect.NTLMSetUserInfo(adminuser, Me.pin)
                Else
                    Dim adminuser As String = "supervisor"
                    colourandconnect.NTLMSetUserInfo(adminuser, Me.pin)
                End If
            End If
            Return sendresultcode
        End Function


    End Class
    ''' <summary>
    ''' Tells drawlogged which message to show; unknown gives a text with no user name.
    ''' </summary>
    Public Enum drawlogged_result As Integer
        unknown
        loggedin
        loggedout
    End Enum

    ''' <summary>
    ''' Returns True on a successful login and sets loggedin, lastloggedin and timeloggedin. In
    ''' userpin mode a name is asked for first, and usertype ends at 1 if the name was found and at
    ''' 3 once the PIN also matches. In pinonly mode usertype starts at 1 and the PIN alone finds
    ''' the member.
    ''' </summary>
    Public Function login(ByVal title As String, ByVal headercolour As System.Drawing.Color, ByVal caption As String) As Boolean
        Dim tempstr As String = ""
        Dim rfidpin As Boolean
        Dim sendresultcode As Integer
        Dim usertype As Integer
        Dim result As Integer
        login = True
        usertype = 0
        Dim loginresult As Integer = 0
        ' The name dialog is only shown in userpin mode; in pinonly mode the PIN alone has to
        ' identify the member.
        If users.selectiontype = selectiontypes.userpin Then
            alphain.text = ""
            Dim currentdate As Date
            currentdate = Now
            Dim difference As TimeSpan
            difference = currentdate.Subtract(users.timeloggedin)

            ' Example: with rememberlastuser = 10, a new login 7 minutes after the last one starts
            ' with that user's name already filled in.
            If users.rememberlastuser > 0 And difference.TotalMinutes <= users.rememberlastuser Then
                alphain.text = users.member(users.lastloggedin).name
            End If

            alphain.title = title
            alphain.caption = caption
            alphain.maxtextlen = 14
            alphain.allowcase = False
            alphain.lcase = True
            alphain.allowrfid = True
            alphain.showdialog()
            ' RFID is allowed only while this dialog is open. loggedinrfid then says the user was
            ' identified by tag, which skips the PIN step below.
            alphain.allowrfid = False
            If alphain.action = classalphain.alphainaction.enter Then
                rfidpin = alphain.loggedinrfid
                Dim usernamefound As Boolean = False
                result = 1
                ' The search starts at 1, so "unknown user" can never be picked by name.
                While result < users.member.Count And usernamefound = False
                    If alphain.text = users.member(result).name Then
                        usernamefound = True
                    Else
                        result = result + 1
                    End If
                End While
                ' An unknown name leaves result at 0 and usertype at 0, so even a correct PIN
                ' later ends in the failed-login branch.
                If result < users.member.Count Then
                    usertype = 1
                Else
                    result = 0
                End If
            Else
                loginresult = -1
            End If

        Else
            usertype = 1
            result = 0
        End If
        ' Pressing cancel in the name dialog sets loginresult to -1, and an RFID login skips PIN
        ' entry altogether; both go to the final Else.
        If loginresult = 0 And rfidpin = False Then
            ' A named member with an empty PIN has to set one now, and the new PIN then stands in
            ' as the entered PIN so it matches below.
            If result > 0 And users.member(result).pin = "" Then
                Dim messagetext As New StringBuilder
                messagetext.AppendFormat(lang.dialogs(147) & lang.dialogs(148), users.member(result).name)
                msgpopup.showdialog(lang.dialogs(9), messagetext.ToString, "" & "," & "" & "," & "" & "," & lang.keyrefs(16), 2, False, False, False, False, False)
                EntryPassword.allowrfid = False
                If changepin(result) Then
                    tempstr = users.member(result).pin
                    sendresultcode = 1
                Else
                    sendresultcode = 0
                End If

            Else
                sendresultcode = passwordEntry(tempstr, title, lang.dialogs(1), users.pinlength, headercolour, True, True)
            End If
            If sendresultcode <> 0 Then
                ' In pinonly mode the member is found from the PIN itself. Index 3 is only
                ' searched when instrument.cfrenabled is non-zero.
                If users.selectiontype = selectiontypes.pinonly Then
                    result = find(tempstr, instrument.cfrenabled <> 0)
                End If
                ' Example: a found name gives usertype 1, and a matching PIN adds 2, giving 3, the
                ' only value that continues to a login.
                If result > 0 And users.member(result).pin = tempstr Then
                    usertype = usertype + 2
                End If
                If usertype = 3 Then
                    ' Lockout is checked only after a correct PIN. Example: userlockout = 1
                    ' refuses once failedlogin reaches 5, even if the PIN is right.
                    If users.userlockout > 0 And users.member(result).failedlogin >= (users.userlockout * 5) Then
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(195, 1), lang.keyrefs(1) & ",,,", 2, False, False, False, False, False)
                        login = False
                    Else
                        Dim difference As TimeSpan
                        difference = Now.Subtract(users.member(result).dob)
                        ' dob holds the time of the last PIN change. Example: maxage = 120 and a
                        ' PIN set 130 days ago forces a PIN change before login; indices 0 and 1
                        ' are never forced.
                        If users.maxage = 0 Or difference.Days <= users.maxage Or result < 2 Then
                            users.member(result).failedlogin = 0
                            users.loggedin = result
                            users.timeloggedin = Date.Now
                            users.lastloggedin = users.loggedin
                        Else
                            msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(197, 1), lang.keyrefs(1) & ",,,", 2, False, False, False, False, False)
                            If changepin(result) Then
                                users.member(result).failedlogin = 0
                                users.loggedin = result
                                users.timeloggedin = Date.Now
                                users.lastloggedin = users.loggedin
                            Else
                                login = False
                            End If
                        End If
                    End If
                Else
                    ' Only indices above 2 build up failures, so unknown user, engineer and
                    ' administrator are never counted. The count stops at 255 so the Byte cannot
                    ' overflow.
                    If (users.member(result).failedlogin < 255) And (result > 2) And users.userlockout > 0 Then
                        users.member(result).failedlogin += 1
                    End If
                    tempstr = lang.dialogs(144)
                    tempstr &= lang.dialogs(145)
                    tempstr &= lang.dialogs(146)
                    msgpopup.showdialog(lang.dialogs(9), tempstr, lang.keyrefs(1) & ",,,", 2, False, False, False, False, False)
                    Dim logstring As String
                    If result > 0 Then
                        If users.userlockout > 0 Then
                            logstring = "User " & users.member(result).name & " failed to login, PIN incorrect. (Attempt " & users.member(result).failedlogin.ToString & ")"
                        Else
                            logstring = "User " & users.member(result).name & " failed to login, PIN incorrect."
                        End If
                    Else
                        logstring = "User failed to login, PIN incorrect."
                    End If
                    syslog.add(classsyslog.types.security, logstring)
                    ' Any failure leaves nobody logged in, even if someone was logged in before
                    ' this call.
                    result = 0
                    users.loggedin = result
                    login = False
                    Exit Function
                End If
                ' Offers a PIN change right after a successful login when passwordEntry returned
                ' 2; it is never offered to indices 0 and 1.
                If ((users.loggedin > 1) And (sendresultcode = 2)) Then
                    changepin(users.loggedin)
                End If
            Else
                result = 0
                users.loggedin = result
                login = False
                Exit Function
            End If

        Else
            ' After an RFID login the function returns its default True without setting loggedin
            ' here.
            If rfidpin = False Then
                login = False
                Exit Function
            End If
        End If
    End Function

    ''' <summary>
    ''' Gives the new member the next key, max(i) + 1 (for example 7 gives 8), stamps dob with the
    ''' current time, inserts the row and then appends it to the in-memory list, so a new member
    ''' always takes the next index.
    ''' </summary>
    Public Function add(ByRef newmember As classmember) As Boolean
        SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "CONFIG_DB_PASSWORD")
        newmember.i = SQL.Max("users", "i", "") + 1
        newmember.dob = Now
        With newmember
            ' This column order has to match the value order that output(False) produces, field by
            ' field.
            SQL.Add_To_Table("users", "name" & "," & "actualname" & "," & "pin" & "," & "tagid" & "," & "prevpins0" & "," & "prevpins1" & "," & "prevpins2" & "," & "prevpins3" & "," & "prevpins4" & "," & "prevpins5" & "," & "prevpins6" & "," & "prevpins7" & "," & "prevpins8" & "," & "prevpins9" & "," & "rights" & "," & "dob" & "," & "i", .output(False))
        End With
        SQL.DB_Open(False, "", "")
        users.member.Add(newmember)
        add = True
    End Function

    ''' <summary>
    ''' Deletes a member by name from the list and from the table. Returns False if the name is not
    ''' found, and also for index 0. findname is called with cfrenabled False, so the member at
    ''' index 3 is never found here and cannot be removed.
    ''' </summary>
    Public Function remove(ByVal username As String) As Boolean

        Dim deleteduser As Integer
        Dim userindex As Integer
        userindex = users.findname(username, False)
        If userindex = 0 Then
            Return False
        End If
        deleteduser = users.member(userindex).i
        ' Removing an entry shifts later entries down by one, so loggedin is decremented to keep
        ' pointing at the same member. Example: removing index 4 while index 6 is logged in leaves
        ' loggedin at 5. Removing the logged-in member itself logs everyone out.
        If userindex < users.loggedin Then
            users.loggedin = users.loggedin - 1
            users.lastloggedin = users.lastloggedin - 1
        ElseIf userindex = users.loggedin Then
            users.loggedin = 0
            users.lastloggedin = 0
        End If
        ' The row key is read before the list entry is removed, so the matching table row can
        ' still be deleted afterwards.
        users.member.Remove(users.member(userindex))

        SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "CONFIG_DB_PASSWORD")
        SQL.Remove_From_Table("users", "i", deleteduser.ToString)
        SQL.DB_Open(False, "", "")

        remove = True
    End Function

    ''' <summary>
    ''' Empties both the in-memory list and the users table; initialise calls this before rebuilding
    ''' the defaults.
    ''' </summary>
    Public Function removeall() As Boolean
        users.member.Clear()

        SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "CONFIG_DB_PASSWORD")
        SQL.Delete_All("users")
        SQL.DB_Open(False, "", "")

        removeall = True
    End Function

    ''' <summary>
    ''' Rebuilds the member list from the users table and reads the ten settings from config rows.
    ''' Note the inverted result: it returns True when any read failed. A failed read leaves the old
    ''' value of that setting in place.
    ''' </summary>
    Public Function loadfromdatabase() As Boolean
        Dim errorthere As Boolean
        Dim index As Integer
        Dim totalfetched As Integer
        Dim readret As Boolean
        Dim tempstr As String = ""

        SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "CONFIG_DB_PASSWORD")
        users.member.Clear()
        ' Filled column first: columns 0 to 20 by rows 0 to 505.
        Dim userstable(20, 505) As String
        ' Rows are requested by "i", and position in the list decides identity. Row 0 always
        ' becomes unknown user and row 1 always becomes engineer, whatever the table holds for
        ' them; only their i is taken from the table.
        readret = SQL.Get_Table("users", userstable, 0, totalfetched, "i", "*", "")
        If readret Then
            For index = 0 To totalfetched - 1
                Dim member As classmember = New classmember
                Dim previndex As Integer
                If index = 0 Then
                    member.name = "unknown user"
                    member.actualname = "Unknown user"
                    member.pin = ""
                    member.rights = enumrights.NONE
                ElseIf index = 1 Then
                    member.name = "engineer"
                    member.actualname = "Engineer"
                    member.pin = "*9129"
                    member.rights = enumrights.ALL
                Else
                    ' The column order read here (name, pin, tagid, prevpins, actualname, dob,
                    ' rights, i) differs from the column order written in add.
                    member.name = userstable(0, index)
                    member.pin = userstable(1, index)
                    member.tagid = userstable(2, index)
                    For previndex = 0 To 9
                        member.prevpins(previndex) = userstable(3 + previndex, index)
                    Next
                    member.actualname = userstable(13, index)
                    If userstable(14, index) <> "" Then
                        member.dob = CType(userstable(14, index), Date)
                    Else
                        member.dob = Date.Now
                    End If
                    ' An empty rights cell gives no rights. A non-numeric cell makes
                    ' Convert.ToByte throw, and that exception is not caught here.
                    If userstable(15, index) <> "" Then
                        member.rights = Convert.ToByte(userstable(15, index))
                    Else
                        member.rights = enumrights.NONE
                    End If
                End If
                member.i = userstable(16, index)
                ' A tag that was stored as a single space comes back as an empty string.
                If member.tagid = " " Then
                    member.tagid = ""
                End If
                users.member.Add(member)
            Next
        Else
            errorthere = True
        End If

        ' Each setting is read as text from the config row whose lookup is the name given here,
        ' and converted to the field's numeric type.
        readret = SQL.Get_Text_Generic("value", "config", "lookup='users_protectionlevel'", tempstr)
        If readret Then
            users.protectionlevel = Convert.ToByte(tempstr)
        Else
            errorthere = True
        End If

        readret = SQL.Get_Text_Generic("value", "config", "lookup='users_selectiontype'", tempstr)
        If readret Then
            users.selectiontype = Convert.ToByte(tempstr)
        Else
            errorthere = True
        End If

        readret = SQL.Get_Text_Generic("value", "config", "lookup='users_pinlength'", tempstr)
        If readret Then
            users.pinlength = Convert.ToByte(tempstr)
        Else
            errorthere = True
        End If

        readret = SQL.Get_Text_Generic("value", "config", "lookup='users_maxage'", tempstr)
        If readret Then
            users.maxage = Convert.ToInt16(tempstr)
        Else
            errorthere = True
        End If

        readret = SQL.Get_Text_Generic("value", "config", "lookup='users_rememberlastuser'", tempstr)
        If readret Then
            users.rememberlastuser = Convert.ToInt16(tempstr)
        Else
            errorthere = True
        End If

        readret = SQL.Get_Text_Generic("value", "config", "lookup='users_prohibitrecycling'", tempstr)
        If readret Then
            users.prohibitrecycling = Convert.ToByte(tempstr)
        Else
            errorthere = True
        End If

        readret = SQL.Get_Text_Generic("value", "config", "lookup='users_userlockout'", tempstr)
        If readret Then
            users.userlockout = Convert.ToByte(tempstr)
        Else
            errorthere = True
        End If

        readret = SQL.Get_Text_Generic("value", "config", "lookup='users_fastchange'", tempstr)
        If readret Then
            users.fastchange = Convert.ToByte(tempstr)
        Else
            errorthere = True
        End If

        readret = SQL.Get_Text_Generic("value", "config", "lookup='users_pinresetonly'", tempstr)
        If readret Then
            users.pinresetonly = Convert.ToByte(tempstr)
        Else
            errorthere = True
        End If

        readret = SQL.Get_Text_Generic("value", "config", "lookup='users_keeploggedin'", tempstr)
        If readret Then
            users.keeploggedin = Convert.ToInt16(tempstr)
        Else
            errorthere = True
        End If

        SQL.DB_Open(False, "", "")
        loadfromdatabase = errorthere

    End Function

    ''' <summary>
    ''' Writes the ten policy settings as text into config rows keyed by lookup, the same rows that
    ''' loadfromdatabase reads.
    ''' </summary>
    Public Function savesettingtodatabase() As Boolean
        Dim returnvalue As Boolean
        Dim errorthere As Boolean
        Dim tempstr As String
        Dim tempval As Byte

        SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "CONFIG_DB_PASSWORD")

        ' The enums are copied into a Byte first, so the stored text is the number that
        ' loadfromdatabase can convert back.
        tempval = users.protectionlevel
        tempstr = tempval.ToString
        errorthere = SQL.Set_Text_Generic("value", "config", "lookup='users_protectionlevel'", tempstr)

        tempval = users.selectiontype
        tempstr = tempval.ToString
        errorthere = SQL.Set_Text_Generic("value", "config", "lookup='users_selectiontype'", tempstr)

        tempstr = users.pinlength.ToString
        errorthere = SQL.Set_Text_Generic("value", "config", "lookup='users_pinlength'", tempstr)

        tempstr = users.maxage.ToString
        errorthere = SQL.Set_Text_Generic("value", "config", "lookup='users_maxage'", tempstr)

        tempstr = users.rememberlastuser.ToString
        errorthere = SQL.Set_Text_Generic("value", "config", "lookup='users_rememberlastuser'", tempstr)

        tempstr = users.prohibitrecycling.ToString
        errorthere = SQL.Set_Text_Generic("value", "config", "lookup='users_prohibitrecycling'", tempstr)

        tempstr = users.userlockout.ToString
        errorthere = SQL.Set_Text_Generic("value", "config", "lookup='users_userlockout'", tempstr)

        tempstr = users.fastchange.ToString
        errorthere = SQL.Set_Text_Generic("value", "config", "lookup='users_fastchange'", tempstr)

        tempstr = users.pinresetonly.ToString
        errorthere = SQL.Set_Text_Generic("value", "config", "lookup='users_pinresetonly'", tempstr)

        tempstr = users.keeploggedin.ToString
        errorthere = SQL.Set_Text_Generic("value", "config", "lookup='users_keeploggedin'", tempstr)

        SQL.DB_Open(False, "", "")
        Return returnvalue

    End Function

    ''' <summary>
    ''' Overwrites all nine other settings from protectionlevel. Only high_cfr turns on PIN ageing
    ''' (120 days), recycling checks and lockout, and keeploggedin is 0 at that level.
    ''' </summary>
    Public Sub setpresetprotectionlevel()
        If users.protectionlevel = protectionlevels.low Then
            users.selectiontype = selectiontypes.pinonly
            users.pinlength = 3
            users.keeploggedin = 30
            users.maxage = 0
            users.rememberlastuser = 0
            users.prohibitrecycling = 0
            users.userlockout = 0
            users.fastchange = 0
            users.pinresetonly = 0
        ElseIf users.protectionlevel = protectionlevels.med Then
            users.selectiontype = selectiontypes.userpin
            users.pinlength = 4
            users.keeploggedin = 30
            users.maxage = 0
            users.rememberlastuser = 10
            users.prohibitrecycling = 0
            users.userlockout = 0
            users.fastchange = 0
            users.pinresetonly = 0
        ElseIf users.protectionlevel = protectionlevels.high_cfr Then
            users.selectiontype = selectiontypes.userpin
            users.pinlength = 4
            users.keeploggedin = 0
            users.maxage = 120
            users.rememberlastuser = 10
            users.prohibitrecycling = 1
            users.userlockout = 1
            users.fastchange = 1
            users.pinresetonly = 1
        End If
    End Sub

    ''' <summary>
    ''' testpin is a member index, not a PIN. The loop runs with index 2, jumps over 3, then runs
    ''' with 4 and stops, so the PIN is compared only with members 2 and 4, never with itself. It
    ''' returns True when no match is found.
    ''' </summary>
    Public Function checkpinuniqueness(ByVal testpin As Byte, Optional ByVal showcalibpin As Boolean = False) As Boolean
        Dim index As Byte
        Dim unique As Boolean = True
        index = 2
        Do
            If index = 3 Then
                index += 1
            End If
            If index <> testpin Then
                If users.member(index).pin = users.member(testpin).pin Then
                    unique = False
                End If
            End If
            index += 1
        Loop While index <= 4
        Return unique
    End Function

    ''' <summary>
    ''' Returns the first index whose PIN equals pin, or 0 if none does. Index 3 is only considered
    ''' when cfrenabled is True. An empty PIN matches index 0 and so also returns 0.
    ''' </summary>
    Public Function find(ByVal pin As String, Optional ByVal cfrenabled As Boolean = False) As Integer
        Dim index As Integer
        For index = 0 To users.member.Count - 1
            If index = 3 Then
                If cfrenabled = False Then
                    Continue For
                End If
            End If
            If users.member(index).pin = pin Then
                Return index
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Returns the index of the first member with this name, or 0 if there is none, skipping index
    ''' 3 unless cfrenabled is True. remove treats 0 as "not found".
    ''' </summary>
    Public Function findname(ByVal name As String, Optional ByVal cfrenabled As Boolean = False) As Integer
        Dim index As Integer
        For index = 0 To users.member.Count - 1
            If index = 3 Then
                If cfrenabled = False Then
                    Continue For
                End If
            End If
            If users.member(index).name = name Then
                Return index
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Asks for a new PIN entered twice and, if it passes the duplicate and history checks, stores
    ''' it. The current PIN goes to the front of the history, and the member is saved. Returns True
    ''' only when the PIN was stored.
    ''' </summary>
    Public Function changepin(ByRef userindex As Integer) As Boolean
        Dim returnvalue As Boolean
        Dim index As Byte
        Dim pin As String
        Dim messagetext As String
        index = 0
        Dim resultcode As Integer
        pin = ""
        ' enterpin already asks for the PIN twice, and in pinonly mode it also checks for
        ' duplicates; the checks below run again on its result.
        resultcode = enterpin(pin, userindex, lang.names(59))
        If resultcode <> 0 Then
            If users.selectiontype = selectiontypes.pinonly Then
                If duplicatepin(pin, userindex) = 0 Then
                    index = 255
                Else
                    messagetext = msgpopup.showdialog(lang.dialogs(9), lang.dialogs(5), lang.keyrefs(1) & ",,,", 2, False, False, False, False, False)
                    index = 0
                End If
            Else
                index = 255
            End If
            ' When recycling is prohibited and member 2 is being set to the disabling PIN, the
            ' history check is skipped and index keeps its value.
            If users.prohibitrecycling And (userindex = 2) And (pin = disablingpin()) Then
            ElseIf users.prohibitrecycling <> 0 Then
                Dim i As Byte = 0
                index = 0

                ' Scans history slots 0 to 9. And evaluates both sides, so slot 10 is read when i
                ' is 10, which is why the array has 11 slots.
                While (users.member(userindex).prevpins(i) <> pin) And (i < 10)
                    i += 1
                End While
                ' i reaches 10 only if no history slot matched. The PIN must also differ from the
                ' current one to be accepted.
                If i = 10 Then
                    If pin <> users.member(userindex).pin Then
                        index = 255
                    End If
                End If
            End If
            If index <> 0 Then

                If users.member(userindex).pin <> "" Then
                    ' Shifts the history one place: slot 8 moves into 9, and so on down to slot 0
                    ' moving into 1, so the oldest PIN in slot 9 is dropped. After this loop index
                    ' ends at 10, which still counts as success below.
                    For index = 1 To 9
                        users.member(userindex).prevpins(10 - index) = users.member(userindex).prevpins(9 - index)
                    Next
                    users.member(userindex).prevpins(0) = users.member(userindex).pin
                End If
                users.member(userindex).pin = pin
                ' dob is reset because login measures PIN age from it against maxage.
                users.member(userindex).dob = Now
                users.member(userindex).failedlogin = 0
                users.member(userindex).save()

                syslog.add(classsyslog.types.system, "User " & users.member(userindex).name & " PIN changed.")
                ' Setting the operator (index 4) or administrator (index 2) to the string of zeros
                ' shows a notice; pinsdisabled checks index 2 against the same string.
                If users.member(userindex).pin = disablingpin() Then
                    If userindex = 4 Then
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogs(124) & lang.dialogs(126), lang.keyrefs(1) & ",,,", 2, False, False, False, False, False)
                    ElseIf userindex = 2 Then

                        msgpopup.showdialog(lang.dialogs(9), lang.dialogs(124) & lang.dialogs(125), lang.keyrefs(1) & ",,,", 2, False, False, False, False, False)
                    End If
                End If

            Else


                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(199, 2), lang.keyrefs(1) & ",,,", 2, False, False, False, False, False)
            End If
            returnvalue = IIf(index <> 0, True, False)
        Else

        End If
        Return returnvalue

    End Function

    ''' <summary>
    ''' Writes newmember over the record at memberindex only when different finds a change, matching
    ''' the row by the stored member's i. Then it copies the values into the stored object. Always
    ''' returns True.
    ''' </summary>
    Public Function edit(ByRef newmember As classmember, ByVal memberindex As Integer) As Boolean

        If newmember.different(users.member(memberindex)) Then

            SQL.DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "CONFIG_DB_PASSWORD")
            With newmember
                SQL.Edit_Table("users", newmember.output(True), "i=" & users.member(memberindex).i.ToString)
            End With
            SQL.DB_Open(False, "", "")

            newmember.copycontents(users.member(memberindex))
        End If
        Return True

    End Function

    ''' <summary>
    ''' Shows the PIN dialog and then asks for confirmation. Returns True (-1) and sets entered only
    ''' when both entries match; cancel or a mismatch returns 0. In pinonly mode, a PIN that another
    ''' member already uses shows a popup, and only the popup's result 8 prompts again.
    ''' </summary>
    Public Function enterpin(ByRef entered As String, ByVal ignoreuser As Integer, ByRef title As String, Optional ByVal showchange As Boolean = False) As Integer
        Dim pins As String
        Dim returnvalue As Integer = 0
        Dim result As Integer
        Dim messagenum As Integer
        Dim continueloop As Integer = -1
        Dim checkreturn As Integer = -1
        Dim savedpin As String = ""
        ' continueloop and checkreturn are Integers used as Booleans, with -1 as True.
        While continueloop
            EntryPassword.title = title
            EntryPassword.pinlen = users.pinlength
            EntryPassword.caption = lang.dialogs(123)
            EntryPassword.showchange = showchange
            EntryPassword.allowoverride = False
            EntryPassword.allowrfid = False
            EntryPassword.ShowDialog()
            savedpin = EntryPassword.enteredpin
            ' Cancel makes the next check fail, so the loop ends without a PIN.
            If EntryPassword.result <> passwordentryresult.enter Then
                checkreturn = False
            End If
            If (checkreturn) Then
                If users.selectiontype = selectiontypes.pinonly Then
                    result = duplicatepin(savedpin, ignoreuser)
                    If result Then
                        messagenum = msgpopup.showdialog(lang.dialogs(9), lang.dialogs(5), lang.keyrefs(1) & ",,," & lang.keyrefs(16), 2, False, False, False, False, False)
                        If messagenum = 8 Then
                            continueloop = True
                        Else
                            continueloop = False
                            checkreturn = False
                        End If
                    Else
                        continueloop = False
                        checkreturn = True
                    End If
                Else
                    continueloop = False
                    checkreturn = True
                End If
            Else
                continueloop = False
                checkreturn = False
            End If
        End While

        ' The second entry reuses the same dialog with a new caption; its entry must match the
        ' first.
        If checkreturn Then
            EntryPassword.caption = lang.names(84)
            EntryPassword.ShowDialog()
            pins = EntryPassword.enteredpin
            If EntryPassword.result <> passwordentryresult.enter Then
                checkreturn = False
            End If
            If checkreturn Then
                If savedpin = pins Then
                    entered = pins
                    returnvalue = True
                Else
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogs(6), lang.keyrefs(1) & ",,,", 2, False, False, False, False, False)
                    returnvalue = False
                End If
            Else
            End If
        Else
            returnvalue = False
        End If

        Return returnvalue
    End Function

    ''' <summary>
    ''' Returns True (-1) if any member other than ignoreuser already has newpin. The search starts
    ''' at 1 so the unknown user's empty PIN is never a clash.
    ''' </summary>
    Public Function duplicatepin(ByVal newpin As String, ByVal ignoreuser As Integer) As Integer
        Dim index As Integer
        Dim errorthere As Integer = False
        For index = 1 To users.member.Count - 1
            If newpin = users.member(index).pin Then
                If index <> ignoreuser Then
                    errorthere = True
                End If
            End If
        Next
        Return errorthere

    End Function

    ''' <summary>
    ''' Same test against names, this time including index 0, so "unknown user" counts as taken.
    ''' </summary>
    Public Function duplicatename(ByVal newname As String, ByVal ignoreuser As Integer) As Integer
        Dim index As Integer
        Dim errorthere As Integer = False
        For index = 0 To users.member.Count - 1
            If newname = users.member(index).name Then
                If index <> ignoreuser Then
                    errorthere = True
                End If
            End If
        Next
        Return errorthere

    End Function

    ''' <summary>
    ''' Same test against actualname, again including index 0.
    ''' </summary>
    Public Function duplicateactualname(ByVal newname As String, ByVal ignoreuser As Integer) As Integer
        Dim index As Integer
        Dim errorthere As Integer = False
        For index = 0 To users.member.Count - 1
            If newname = users.member(index).actualname Then
                If index <> ignoreuser Then
                    errorthere = True
                End If
            End If
        Next
        Return errorthere

    End Function

    ''' <summary>
    ''' Draws a centred box with a user icon and the login state message, then pauses through
    ''' DozeMS(1000). The logged-out message still uses users.loggedin for its name.
    ''' </summary>
    Public Sub drawlogged(ByRef g As Graphics, ByVal loggedin As drawlogged_result)
        Dim r As Rectangle
        Dim s As New StringBuilder
        Dim size As SizeF

        If loggedin = drawlogged_result.loggedin Then
            s.AppendFormat(lang.dialogs(163), users.member(users.loggedin).name)
        ElseIf loggedin = drawlogged_result.loggedout Then
            s.AppendFormat(lang.dialogs(162), users.member(users.loggedin).name)
        Else
            s.Append(lang.dialogs(159))
        End If

        size = g.MeasureString(s.ToString, stdfont)
        ' 30 extra pixels leave room on the left for the 14-pixel-wide icon and its gap; the text
        ' itself is drawn 26 pixels in.
        size.Width = size.Width + 30
        ' The box is 4 pixels larger than the text on each side, centred on the screen.
        g.FillRectangle(stdinvbrush, screenwidth \ 2 - size.Width / 2 - 4, screenheight \ 2 - size.Height / 2 - 4, size.Width + 8, size.Height + 8)
        g.DrawRectangle(stdpen, screenwidth \ 2 - size.Width / 2 - 4, screenheight \ 2 - size.Height / 2 - 4, size.Width + 8, size.Height + 8)
        ' Selects one 14 × 20 icon from the sprite sheet, starting 60 pixels down.
        Dim iconrect As New Rectangle(0, 60, 14, 20)
        r = New Rectangle(screenwidth / 2 - size.Width / 2 + 2, screenheight / 2 - size.Height / 2 + 3, 14, 20)
        g.DrawImage(My.Resources.bm_usericons, r, iconrect, GraphicsUnit.Pixel)
        g.DrawString(s.ToString, stdfont, colourandconnect.stdbrushblack, screenwidth / 2 - size.Width / 2 + 26, screenheight / 2 - size.Height / 2)

        DozeMS(1000)
    End Sub

    ''' <summary>
    ''' A string of pinlength '0' characters; for example, pinlength 3 gives "000".
    ''' </summary>
    Public Function disablingpin() As String
        Return New String("0"c, users.pinlength)
    End Function

    ''' <summary>
    ''' PINs count as disabled when member 2's PIN equals the string of zeros. Lists with two
    ''' members or fewer are never disabled.
    ''' </summary>
    Public Function pinsdisabled() As Boolean
        If users.member.Count > 2 Then
            If users.member(2).pin = users.disablingpin Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sets foundat and returns True if the tag is known. A tag in the fixed list gives foundat 2,
    ''' but any member whose tagid matches overrides that with its index plus one, and the last such
    ''' member wins. Returns False with foundat -1 when there is no match.
    ''' </summary>
    Public Function findtagid(ByVal testtagid As String, ByRef foundat As Integer) As Boolean
        Dim index As Integer
        Dim presettagsread() As String = New String(9) {"001547634C", "001547634E", "0015476348", "001547635B", "0015476357", "0015476365", "0015476352", "001547635A", "0015476354", "0015476366"}
        Dim tagstest As String() = presettagsread
        foundat = -1
        If tagstest.Contains(testtagid) Then
            foundat = 2
        End If
        For index = 0 To users.member.Count - 1
            If users.member(index).tagid = testtagid Then
                ' Example: a tag stored on member 4 gives foundat 5, not 4.
                foundat = index + 1
            End If
        Next
        Return foundat >= 0
    End Function
End Class
