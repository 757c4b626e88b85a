' Holds the instrument's list of measurement methods and keeps it in step with the methods table
' and four config rows of the configuration database. Each method carries scale, temperature
' setpoint, stability, limit and secondary-display settings. loadfromdatabase fills items from the
' table, while add, edit and remove change both the list and the table, using each method's i as
' the row key. Most outer members work on the shared methods instance rather than Me. The selected
' index is clamped after loading and adjusted after removals, and changes to it push the chosen
' method's settemp to tec.changepeltiersetpoint.
Imports System.Math
Public Class classmethods
    ''' <summary>
    ''' These four values are stored as bytes in config rows and tested as flags (any nonzero byte
    ''' counts as True). When hidenom is set and there are more than two methods, index 2 becomes
    ''' the default selection, which skips the two entries that initialise creates.
    ''' </summary>
    Public usemethods, selected, hidenom, selectmeth As Byte 'usemethods: system configured to use methods.  selected: index number of currently selected method
    Public items As New List(Of classmethod) 'the list of methods
    Public Const MAXMETHODS As Byte = 200
    Public Const METHODITEM_NORMAL As Byte = 0, METHODITEM_SPAN As Byte = 1
    Public Class classmethod
        Public stability As New classstability
        Public limits As New classlimits
        Public i As Long
        Public name, scale, tc As String
        Public settemp As Single
        ''' <summary>
        ''' Declared with seven elements (0 to 6), but output, loadfromdatabase and the outer
        ''' copycontents handle only 0 to 5. The different method and the inner copycontents loop
        ''' over all seven.
        ''' </summary>
        Public eqconsts(6) As Single
        Public resol As Byte
        Enum secomodes As Byte
            none = 0
            sec
            equal
        End Enum
        Public secmode As secomodes
        Public secscale, sectc As String
        Public secresol As Byte
        Public multi As Single
        Public tubelength As Single
        Public range As Integer
        ''' <summary>
        ''' Fills text fields with "-" placeholders and sets settemp to 20 and resol to 1. All other
        ''' numeric fields start at zero, including tubelength, which returntubelentext reports as
        ''' not applicable.
        ''' </summary>
        Public Sub New()
            name = "-"
            scale = "-"
            tc = "-"
            settemp = 20.0
            stability.mode = 0
            stability.parameter = 0
            resol = 1
        End Sub
        ''' <summary>
        ''' Builds a .NET numeric format string with one more decimal place than resol. For example,
        ''' resol 1 gives "0.00" and resol 3 gives "0.0000".
        ''' </summary>
        Public Function returndegaformat() As String
            Dim s As String
            s = "0" + ".0" + New String("0"c, CInt(resol))
            Return s
        End Function
        Public Class classstability
            Public mode As Byte
            Public parameter As Byte
            Public value As Single
            Public noof As Byte
            Public Const STABNONE As Byte = 0
            Public Const STABDELAY As Byte = 1
            Public Const STABSMART As Byte = 2
            ''' <summary>
            ''' Copies the four stored fields; the constants are shared and need no copying.
            ''' </summary>
            Public Sub copy(ByVal source As classstability)
                Me.mode = source.mode
                Me.parameter = source.parameter
                Me.value = source.value
                Me.noof = source.noof
            End Sub
            ''' <summary>
            ''' Maps mode 0, 1 and 2 (STABNONE, STABDELAY, STABSMART) to localised text from
            ''' lang.values entries 41, 42 and 44. Any mode above 2 falls back to the entry for
            ''' none.
            ''' </summary>
            Public Function modeString() As String
                Dim names(2) As String
                names(0) = lang.values(41)
                names(1) = lang.values(42)
                names(2) = lang.values(44)
                If Me.mode <= 2 Then
                    Return names(mode)
                End If
                Return names(0)
            End Function
            Public Function modeStringEnglish() As String
                Dim names(2) As String
                names(0) = "none"
                names(1) = "delay"
                names(2) = "smart"
                If Me.mode <= 2 Then
                    Return names(mode)
                End If
                Return names(0)
            End Function
        End Class
        ''' <summary>
        ''' The database keeps three limit slots per method. Empty slots are written with parameter
        ''' notset (99) and dropped again on load, so items holds only the slots actually in use.
        ''' </summary>
        Public Class classlimits
            Public count As Byte
            Enum parameters As Byte
                reading = 0
                temp = 1
                od = 2
                notset = 99
            End Enum
            Public Class classlimititem
                Public parameter As parameters
                Public lower, upper As Single
            End Class
            Public items As New List(Of classlimititem)
        End Class
        ''' <summary>
        ''' Looks the scale name up in the shared scales list on every call rather than caching the
        ''' result, so a renamed or removed scale changes what is returned.
        ''' </summary>
        Public Function returnscale() As classscales.classscale
            Return scales.items(scales.findindex(Me.scale, True))
        End Function
        Public Function scaleequation() As Integer
            Return scales.items(scales.findindex(Me.scale, True)).equation
        End Function
        ''' <summary>
        ''' A tubelength of zero or the method name "span" gives the not-applicable text, localised
        ''' unless inenglish is set. Otherwise the length is rounded to whole millimetres: 199.6
        ''' becomes "200", or "200mm" with showunits.
        ''' </summary>
        Public Function returntubelentext(Optional ByVal inenglish As Boolean = False, Optional ByVal showunits As Boolean = True) As String
            Dim s As String = ""
            'handle span exception (tubelength set to zero or method name 'span') 
            If Me.tubelength.ToString = "0" Or Me.name = "span" Then
                If inenglish Then
                    s = "n/a"
                Else
                    s = lang.values(157)
                End If
            Else
                s = Me.tubelength.ToString("0")
                If showunits Then
                    s = s & "mm"
                End If
                Return s
            End If
            Return s
        End Function
        ''' <summary>
        ''' With checkbasiconly set, only resol, scale and tc are compared, plus the always-checked
        ''' tubelength, range and multi. Every comparison runs even after f is set. Limits are
        ''' compared slot by slot, so the same limits in a different order count as different.
        ''' </summary>
        Public Function different(ByRef comparedto As classmethod, Optional ByVal checkbasiconly As Boolean = False) As Boolean 'returns true if contents are different
            Dim f As Boolean
            Dim i As Integer
            f = False
            If comparedto.resol <> Me.resol Then f = True
            If comparedto.scale <> Me.scale Then f = True
            If comparedto.tc <> Me.tc Then f = True
            If Not checkbasiconly Then
                If comparedto.name <> Me.name Then f = True
                If comparedto.secmode <> Me.secmode Then f = True
                If comparedto.secresol <> Me.secresol Then f = True
                If comparedto.secscale <> Me.secscale Then f = True
                If comparedto.sectc <> Me.sectc Then f = True
                If comparedto.settemp <> Me.settemp Then f = True
                For i = 0 To UBound(comparedto.eqconsts)
                    If comparedto.eqconsts(i) <> Me.eqconsts(i) Then f = True
                Next
                If comparedto.limits.items.Count <> Me.limits.items.Count Then
                    f = True
                Else
                    For i = 0 To limits.items.Count - 1
                        If comparedto.limits.items(i).lower <> Me.limits.items(i).lower Then f = True
                        If comparedto.limits.items(i).upper <> Me.limits.items(i).upper Then f = True
                        If comparedto.limits.items(i).parameter <> Me.limits.items(i).parameter Then f = True
                    Next
                End If
                'now check stability
                If comparedto.stability.mode <> Me.stability.mode Then f = True
                If comparedto.stability.noof <> Me.stability.noof Then f = True
                If comparedto.stability.parameter <> Me.stability.parameter Then f = True
                If comparedto.stability.value <> Me.stability.value Then f = True
                If comparedto.i <> Me.i Then f = True
            End If
            ' Compared after rounding to whole millimetres, so 200.3 and 199.8 both give "200" and
            ' count as equal.
            If comparedto.tubelength.ToString("0") <> Me.tubelength.ToString("0") Then f = True
            If comparedto.range <> Me.range Then f = True
            If comparedto.multi <> Me.multi Then f = True
            Return f
        End Function
        ''' <summary>
        ''' Writes output(True) as the field list for the row whose i matches this method.
        ''' keepdbopen lets a caller save several methods without reopening the database each time.
        ''' The result is True whatever the table call does.
        ''' </summary>
        Public Function save(Optional ByVal keepdbopen As Boolean = False) As Boolean 'saves the method to the database
            DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "DB_PASSWORD")
            Edit_Table("methods", output(True), "i=" & Me.i.ToString)
            If Not keepdbopen Then
                DB_Open(False, "", "")
            End If
            Return True
        End Function
        ''' <summary>
        ''' Produces two layouts. includefieldnames gives field=value pairs for an update. Without
        ''' it, bare values come out in the exact column order that add passes to Add_To_Table. Text
        ''' fields are passed through FormatString and wrapped in single quotes. Missing limit slots
        ''' up to three are padded with notset entries.
        ''' </summary>
        Public Function output(ByVal includefieldnames As Boolean, Optional ByVal includename As Boolean = True) As String 'returns method info in table friendly format.
            Dim s As String = ""
            Dim templimit As New classlimits.classlimititem
            ' templimit2 serves as the filler for every empty limit slot. It is reused across
            ' iterations, which is harmless because its values are appended to s before the next
            ' slot is built.
            Dim templimit2 As New classlimits.classlimititem
            Dim x As Byte
            If includefieldnames Then
                If includename Then s = "name='" & FormatString(Me.name) & "',"
                s = s & "scale='" & FormatString(Me.scale) & "',"
                s = s & "tc='" & FormatString(Me.tc) & "',"
                s = s & "settemp=" & Me.settemp.ToString & ","
                s = s & "resol=" & Me.resol.ToString & ","
                s = s & "stab_mode=" & Me.stability.mode.ToString & ","
                s = s & "stab_parameter=" & Me.stability.parameter.ToString & ","
                s = s & "stab_value=" & Me.stability.value.ToString & ","
                s = s & "stab_noof=" & Me.stability.noof.ToString & ","
                For x = 0 To 2
                    If x < Me.limits.items.Count Then
                        templimit = Me.limits.items.Item(x)
                    Else
                        ' Switching templimit to the filler before writing notset and zeros keeps
                        ' the method's own limit objects unchanged, since templimit may still
                        ' point at a real limit from an earlier slot.
                        templimit = templimit2
                        templimit.parameter = classmethod.classlimits.parameters.notset
                        templimit.upper = 0
                        templimit.lower = 0
                    End If
                    ' Chr(x + Asc("0")) turns slot 0, 1, 2 into the column suffix, for example
                    ' limits_1_upper.
                    s = s & "limits_" & Chr(x + Asc("0")) & "_parameter=" & CByte(templimit.parameter).ToString & ","
                    s = s & "limits_" & Chr(x + Asc("0")) & "_upper=" & templimit.upper.ToString & ","
                    s = s & "limits_" & Chr(x + Asc("0")) & "_lower=" & templimit.lower.ToString & ","
                Next
                For x = 0 To 5
                    s = s & "eqconst_" & Chr(x + Asc("0")) & "=" & eqconsts(x).ToString & ","
                Next
                s = s & "secmode=" & CByte(Me.secmode).ToString & ","
                s = s & "secscale='" & FormatString(Me.secscale) & "',"
                s = s & "sectc='" & FormatString(Me.sectc) & "',"
                s = s & "secresol=" & Me.secresol.ToString & ","
                s = s & "i=" & Me.i.ToString & ","
                s = s & "tubelength=" & Me.tubelength.ToString & ","
                s = s & "range=" & Me.range.ToString & ","
                s = s & "multi=" & Me.multi.ToString & ","
            Else
                If includename Then s = "'" & FormatString(Me.name) & "',"
                s = s & "'" & FormatString(Me.scale) & "',"
                s = s & "'" & FormatString(Me.tc) & "',"
                s = s & Me.settemp.ToString & ","
                s = s & Me.resol.ToString & ","
                s = s & Me.stability.mode.ToString & ","
                s = s & Me.stability.parameter.ToString & ","
                s = s & Me.stability.value.ToString & ","
                s = s & Me.stability.noof.ToString & ","
                For x = 0 To 2
                    If x < Me.limits.items.Count Then
                        templimit = Me.limits.items.Item(x)
                    Else
                        templimit = templimit2
                        templimit.parameter = classmethod.classlimits.parameters.notset
                        templimit.upper = 0
                        templimit.lower = 0
                    End If
                    ' In the unnamed layout the order is parameter, lower, upper, matching add's
                    ' column list. The named layout above may use any order.
                    s = s & CByte(templimit.parameter).ToString & ","
                    s = s & templimit.lower.ToString & ","
                    s = s & templimit.upper.ToString & ","
                Next
                For x = 0 To 5
                    s = s & eqconsts(x).ToString & ","
                Next
                s = s & CByte(Me.secmode).ToString & ","
                s = s & "'" & FormatString(Me.secscale) & "',"
                s = s & "'" & FormatString(Me.sectc) & "',"
                s = s & secresol.ToString & ","
                s = s & i.ToString & ","
                s = s & tubelength.ToString & ","
                s = s & range.ToString & ","
                s = s & multi.ToString & ","
            End If
            ' Drops the trailing comma left by the last field. Every branch appends at least one
            ' field, so s is never empty here.
            s = s.Substring(0, s.Length - 1)
            Return s
        End Function
        ''' <summary>
        ''' Makes new limit objects so dest does not share list entries with Me, and copies
        ''' stability field by field for the same reason. The eqconsts loop runs to dest's upper
        ''' bound.
        ''' </summary>
        Public Sub copycontents(ByRef dest As classmethod)
            Dim x As Integer
            Dim templimit As classlimits.classlimititem
            dest.name = Me.name
            dest.resol = Me.resol
            dest.scale = Me.scale
            dest.tc = Me.tc
            dest.secmode = Me.secmode
            dest.secresol = Me.secresol
            dest.secscale = Me.secscale
            dest.sectc = Me.sectc
            dest.settemp = Me.settemp
            For x = 0 To UBound(dest.eqconsts)
                dest.eqconsts(x) = Me.eqconsts(x)
            Next
            dest.limits.items.Clear()
            For x = 0 To Me.limits.items.Count - 1
                templimit = New classlimits.classlimititem
                templimit.lower = Me.limits.items(x).lower
                templimit.upper = Me.limits.items(x).upper
                templimit.parameter = Me.limits.items(x).parameter
                dest.limits.items.Add(templimit)
            Next
            dest.stability.mode = Me.stability.mode
            dest.stability.noof = Me.stability.noof
            dest.stability.parameter = Me.stability.parameter
            dest.stability.value = Me.stability.value
            dest.i = Me.i
            dest.tubelength = Me.tubelength
            dest.range = Me.range
            dest.multi = Me.multi
        End Sub
        ''' <summary>
        ''' Returns comma-separated text. settemp is included only when instrument.usepeltier is
        ''' set, and multi only for SCALEI_A or SCALEI_UDS equations. The range text is added for
        ''' SCALEI_A alone, so other equations leave a trailing comma.
        ''' </summary>
        Public Function summary(Optional ByVal includename As Boolean = True) As String 'returns a string summarising method
            Dim stabs(2) As String
            stabs(0) = "none"
            stabs(1) = "delay"
            stabs(2) = "smart"
            ' The range value indexes this table directly and must be 0 to 6. For example, 3 gives
            ' "-89 to +89 (std)", the value initialise assigns.
            Dim ranges(6) As String
            ranges(0) = "-359 to -181"
            ranges(1) = "-269 to -91"
            ranges(2) = "-179 to -1"
            ranges(3) = "-89 to +89 (std)"
            ranges(4) = "+1 to +179"
            ranges(5) = "+91 to +269"
            ranges(6) = "+181 to +359"
            Dim s As String
            s = ""
            If includename Then s = Me.name & ","
            s = s & scales.items(scales.findindex(Me.scale, True)).id & ","
            s = s & tcs.items(tcs.findindex(Me.tc, True)).id & ","
            If instrument.usepeltier Then
                s = s & Me.settemp.ToString("0.0") & ","
            End If
            ' The mode value indexes stabs directly, so it must be 0 to 2.
            s = s & stabs(stability.mode) & ","
            If limits.items.Count = 0 Then s = s & "none," Else s = s & "set,"
            Dim eq As Integer = scales.items(scales.findindex(Me.scale, True)).equation
            If eq = SCALEI_A Or eq = SCALEI_UDS Then
                s = s & Me.multi.ToString & ","
            End If
            If eq = SCALEI_A Then s = s & ranges(range)
            Return s
        End Function
        ''' <summary>
        ''' Any mode other than none or delay is reported as smart. For example, noof 10 and value
        ''' 0.2 give "smart (temperature within 0.2 over 10 seconds)".
        ''' </summary>
        Public Function stabilitysummary() As String
            Dim s As String = ""
            If Me.stability.mode = classstability.STABNONE Then
                s = "none"
            ElseIf Me.stability.mode = classstability.STABDELAY Then
                s = "delay (" & stability.noof.ToString & " seconds)"
            Else
                s = "smart (temperature within " & stability.value.ToString & " over " & stability.noof.ToString & " seconds)"
            End If
            Return s
        End Function
        Public Function limitssummary() As String
            Dim x As Integer
            Dim s As String = ""
            ' Each limit's parameter indexes this array, so it must be 0 to 3. loadfromdatabase
            ' never keeps entries with parameter 99.
            Dim temp(3) As String
            temp(0) = "reading"
            temp(1) = "temp"
            temp(2) = "od"
            temp(3) = "free"
            If Me.limits.items.Count = 0 Then
                s = "none"
            Else
                For x = 0 To Me.limits.items.Count - 1
                    ' Two limits come out as, for example, "reading 1.5 to 2, temp 19 to 21", with
                    ' the separator omitted after the last one.
                    s = s & temp(Me.limits.items.Item(x).parameter) & " " & Me.limits.items.Item(x).lower.ToString & " to " & Me.limits.items.Item(x).upper.ToString
                    If x < Me.limits.items.Count - 1 Then s = s & ", "
                Next
            End If
            Return s
        End Function
    End Class
    ''' <summary>
    ''' When selected is past the end of the list, a fresh default method is returned that belongs
    ''' to no list. Changes made to it are neither kept nor saved.
    ''' </summary>
    Public Function selectedmethod() As classmethod 'returns a pointer to the currently selected method
        If methods.selected < methods.items.Count Then
            Return methods.items.Item(methods.selected)
        Else
            Return New classmethod
        End If
    End Function
    Public Function loadfromdatabase() As Boolean 'loads methods from the database
        Dim value As String = ""
        ' Indexed as field, then record. The field numbers below follow the methods table's column
        ' order.
        Dim tablevalues(40, 200) As String
        Dim numrecords As Integer
        Dim numfields As Integer
        Dim i, y As Integer
        Dim worked As Boolean
        Dim newmethod As classmethod
        Dim newlimit As classmethod.classlimits.classlimititem
        DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "DB_PASSWORD")
        'clear method array so they can be read from the database
        methods.items.Clear()
        ' Columns 0 to 5 hold name through stab_parameter. Columns 6 to 14 hold three limit slots
        ' as parameter, lower, upper triplets, and 15 to 29 hold the remaining scalar fields.
        ' eqconsts 4 and 5 come last, at 30 and 31.
        If Get_Table("methods", tablevalues, numfields, numrecords, "i", "*", "") Then
            worked = True
            For i = 0 To numrecords - 1
                newmethod = New classmethod
                newmethod.name = tablevalues(0, i)
                newmethod.scale = tablevalues(1, i)
                newmethod.tc = tablevalues(2, i)
                newmethod.settemp = CSng(tablevalues(3, i))
                newmethod.stability.mode = CByte(tablevalues(4, i))
                newmethod.stability.parameter = CByte(tablevalues(5, i))
                newmethod.limits.items.Clear()
                For y = 0 To 2
                    newlimit = New classmethod.classlimits.classlimititem
                    newlimit.parameter = CByte(tablevalues(6 + (y * 3), i))
                    newlimit.lower = CSng(tablevalues(7 + (y * 3), i))
                    newlimit.upper = CSng(tablevalues(8 + (y * 3), i))
                    ' Slots written as notset (99) are skipped, so a method saved with one limit
                    ' reloads with exactly one.
                    If newlimit.parameter < 99 Then newmethod.limits.items.Add(newlimit)
                Next
                newmethod.stability.value = CSng(tablevalues(15, i))
                newmethod.stability.noof = CByte(tablevalues(16, i))
                newmethod.resol = CByte(tablevalues(17, i))
                ' Only eqconsts 0 to 3 sit here, at columns 18 to 21. Entries 4 and 5 are read
                ' near the end of the record.
                For y = 0 To 3
                    newmethod.eqconsts(y) = CSng(tablevalues(18 + y, i))
                Next
                newmethod.secmode = CByte(tablevalues(22, i))
                newmethod.secscale = tablevalues(23, i)
                newmethod.sectc = tablevalues(24, i)
                newmethod.secresol = CByte(tablevalues(25, i))
                newmethod.i = CLng(tablevalues(26, i))
                newmethod.multi = CSng(tablevalues(27, i))
                newmethod.tubelength = CSng(tablevalues(28, i))
                newmethod.range = CInt(tablevalues(29, i))
                newmethod.eqconsts(4) = CSng(tablevalues(30, i))
                newmethod.eqconsts(5) = CSng(tablevalues(31, i))
                methods.items.Add(newmethod)
            Next
        End If
        ' If a config row cannot be read, its previous value is kept. Each stored text must
        ' convert to a byte.
        If Get_Text_Generic("value", "config", "lookup='methods_usemethods'", value) Then
            methods.usemethods = Convert.ToByte(value)
        End If
        If Get_Text_Generic("value", "config", "lookup='methods_selected'", value) Then
            methods.selected = Convert.ToByte(value)
        End If
        If Get_Text_Generic("value", "config", "lookup='methods_hidenom'", value) Then
            methods.hidenom = Convert.ToByte(value)
        End If
        If Get_Text_Generic("value", "config", "lookup='methods_selectmeth'", value) Then
            methods.selectmeth = Convert.ToByte(value)
        End If
        ' A stored selection beyond the loaded list is reset to the default. That default is index
        ' 2 when hidenom is set and more than two methods exist, otherwise 0.
        If methods.selected >= methods.items.Count Then
            If hidenom Then
                If methods.items.Count > 2 Then
                    methods.selected = 2
                Else
                    methods.selected = 0
                End If
            Else
                methods.selected = 0
            End If
        End If
        DB_Open(False, "", "")
        Return worked
    End Function
    ''' <summary>
    ''' Writes the four config flags as their byte values in text form.
    ''' </summary>
    Public Function savesettingstodatabase() As Boolean 'saves overall settings to the database...
        Dim worked As Boolean
        DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "DB_PASSWORD")
        Set_Text_Generic("value", "config", "lookup='methods_selectmeth'", methods.selectmeth.ToString)
        Set_Text_Generic("value", "config", "lookup='methods_usemethods'", methods.usemethods.ToString)
        Set_Text_Generic("value", "config", "lookup='methods_selected'", methods.selected.ToString)
        Set_Text_Generic("value", "config", "lookup='methods_hidenom'", methods.hidenom.ToString)
        DB_Open(False, "", "")
        Return worked
    End Function
    ''' <summary>
    ''' Scans the list in order and returns the first method whose name equals methodname. With
    ''' methods normal and span, "span" gives 1 and any unknown name gives -1.
    ''' </summary>
    Public Function findindex(ByVal methodname As String) As Integer 'Returns the index of a method with a given name, or -1 if can't find it.
        Dim i As Integer
        Dim found As Boolean
        i = 0
        found = False
        Do
            If i = methods.items.Count Then
                found = True
            ElseIf methodname = methods.items.Item(i).name Then
                found = True
            Else
                i = i + 1
            End If
        Loop Until found
        If i = methods.items.Count Then
            Return -1
        End If
        Return i
    End Function
    Public Function remove(ByVal methodname As String) As Boolean
        Dim index As Integer = methods.findindex(methodname)
        ' The list index and the table key differ, so the row's i is read before the list entry is
        ' removed.
        Dim dorder As Integer = CInt(methods.items.Item(index).i)
        methods.items.Remove(methods.items.Item(index))
        DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "DB_PASSWORD")
        Remove_From_Table("methods", "i", dorder.ToString)
        DB_Open(False, "", "")
        ' Removing the selected method reselects the default. Removing one before it shifts
        ' selected down so it still points at the same method: with selected 3, removing index 1
        ' gives 2.
        If index = methods.selected Then
            initselectedmethod()
        ElseIf index < methods.selected Then
            methods.selected = methods.selected - 1
        End If
        ' Runs after the selection has been adjusted. In the reselect branch initselectedmethod
        ' has already pushed the setpoint, so this repeats it.
        tec.changepeltiersetpoint(methods.items.Item(methods.selected).settemp)
        Return True
    End Function
    ''' <summary>
    ''' Gives the new method an i one above the table's current maximum, so its row key differs from
    ''' every existing row. It then inserts the values in the column order that output(False, True)
    ''' produces.
    ''' </summary>
    Public Function add(ByRef newmethod As classmethod) As Boolean 'adds method newmethod to the database... and the arrayes items()
        DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "DB_PASSWORD")
        newmethod.i = Max("methods", "i", "") + 1
        Add_To_Table("methods", "name,scale,tc,settemp,resol,stab_mode,stab_parameter,stab_value,stab_noof,limits_0_parameter,limits_0_lower,limits_0_upper,limits_1_parameter,limits_1_lower,limits_1_upper,limits_2_parameter,limits_2_lower,limits_2_upper,eqconst_0,eqconst_1,eqconst_2,eqconst_3,eqconst_4,eqconst_5,secmode,secscale,sectc,secresol,i,tubelength,range,multi", _
                     newmethod.output(False, True))
        DB_Open(False, "", "")
        methods.items.Add(newmethod) 'add new method to the array...
        ' When hidenom is set and a third method now exists, a selection of 0 or 1 moves to 2, and
        ' that method's setpoint is pushed.
        If methods.hidenom And (methods.selected < 2) And (methods.items.Count > 2) Then
            methods.selected = 2
            tec.changepeltiersetpoint(methods.items.Item(methods.selected).settemp)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Writes only when newmethod differs from the stored method under a full comparison. The row
    ''' is found by the stored i, but the update and the copy both take i from newmethod, so list
    ''' and table keep the same key.
    ''' </summary>
    Public Function edit(ByRef newmethod As classmethod, ByVal methodindex As Integer) As Boolean
        If newmethod.different(methods.items.Item(methodindex)) Then
            DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "DB_PASSWORD")
            Edit_Table("methods", newmethod.output(True, True), "i=" & methods.items.Item(methodindex).i)
            DB_Open(False, "", "")
            methods.copycontents(newmethod, methods.items.Item(methodindex))
        End If
        Return True
    End Function
    ''' <summary>
    ''' Same fields as the inner copycontents, but only eqconsts 0 to 5 are copied, matching what is
    ''' saved and loaded.
    ''' </summary>
    Public Sub copycontents(ByRef source As classmethod, ByRef destination As classmethod)
        Dim templimit As classmethod.classlimits.classlimititem
        destination.i = source.i
        destination.name = source.name
        destination.scale = source.scale
        destination.tc = source.tc
        destination.settemp = source.settemp
        destination.resol = source.resol
        destination.stability.mode = source.stability.mode
        destination.stability.parameter = source.stability.parameter
        destination.stability.value = source.stability.value
        destination.stability.noof = source.stability.noof
        destination.limits.items.Clear()
        For Each templimit In source.limits.items
            Dim newlimit As New classmethod.classlimits.classlimititem
            newlimit.parameter = templimit.parameter
            newlimit.lower = templimit.lower
            newlimit.upper = templimit.upper
            destination.limits.items.Add(newlimit)
        Next
        For i As Integer = 0 To 5
            destination.eqconsts(i) = source.eqconsts(i)
        Next
        destination.secmode = source.secmode
        destination.secscale = source.secscale
        destination.sectc = source.sectc
        destination.secresol = source.secresol
        destination.tubelength = source.tubelength
        destination.range = source.range
        destination.multi = source.multi
    End Sub
    ''' <summary>
    ''' When methods are not in use, the selection is always 0. When they are and hidenom is set,
    ''' index 2 is used if more than two methods exist. The setpoint push needs at least one method
    ''' in the list.
    ''' </summary>
    Public Sub initselectedmethod() 'initialises the selected method to the default method on power up
        If methods.usemethods Then
            If methods.hidenom = 0 Then
                methods.selected = 0
            Else
                If methods.items.Count > 2 Then
                    methods.selected = 2
                Else
                    methods.selected = 0
                End If
            End If
        Else
            methods.selected = 0
        End If
        tec.changepeltiersetpoint(methods.items.Item(methods.selected).settemp)
    End Sub
    ''' <summary>
    ''' Empties the methods table and list, then adds the two fixed methods "normal" and "span"
    ''' through add so both reach the database. Finally it clears all four flags and saves them.
    ''' </summary>
    Public Sub initialise() 'resets all settings (on first loading of the system)
        DB_Open(True, "\SDMemory\PRILATEC\Databases\CONFIG.SDF", "DB_PASSWORD")
        Delete_All("Methods")
        methods.items.Clear()
        Dim m As New classmethod
        ' add replaces i with one more than the table's largest i, so this value is not what gets
        ' stored.
        m.i = 0
        m.name = "normal"
        ' The normal method's scale and tc depend on instrument.isADP. The span method further
        ' down always uses the angular scale.
        If instrument.isADP Then
            m.scale = "angular (°a)"
            m.tc = "none"
        Else
            m.scale = "iss (°z)"
            m.tc = "sugar"
        End If
        m.range = 3
        m.tubelength = 200
        m.multi = 1
        m.settemp = 20.0
        m.resol = 1
        m.stability.mode = classmethod.classstability.STABNONE
        m.secmode = classmethod.secomodes.none
        ' The secondary display starts as a copy of the primary scale and tc, at the instrument's
        ' maximum resolution.
        m.secscale = m.scale
        m.sectc = m.tc
        m.secresol = instrument.maxresol
        methods.add(m)
        m = New classmethod
        m.i = 1
        ' The name "span" makes returntubelentext report not applicable even though tubelength is
        ' 200.
        m.name = "span"
        m.scale = "angular (°a)"
        m.tc = "quartz"
        m.range = 3
        m.tubelength = 200
        m.multi = 1
        m.settemp = 20.0
        m.resol = 1
        m.stability.mode = classmethod.classstability.STABNONE
        m.stability.parameter = 1
        m.stability.value = 0
        m.stability.noof = 0
        methods.add(m)
        ' With only two methods present, add's hidenom check cannot have moved the selection, and
        ' these resets put it back to 0 in any case.
        methods.hidenom = 0
        methods.selected = 0
        methods.selectmeth = 0
        methods.usemethods = 0
        methods.savesettingstodatabase()
    End Sub
End Class
