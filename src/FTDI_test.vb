' Collects a number from the user through a modal entry form and reports FTDI device counts on a
' test form. classnumin's fields are the channel to that form: callers set title, caption, note,
' value and the entry modes, show the dialog, then read action and value back. The range-limited
' variants re-show the dialog until an entered value lies within min..max and is not a refused
' zero, adding a range hint to the note once. frmFTDI_Test writes device counts from two sources
' into Label1.
Imports PRILATEC.D2XX_mod

#Region "Numericalentry.vb"
Public Class classnumin
    Public title As String
    Public caption As String
    Public minst As states
    Public maxst As states
    Public action As actionresults
    Public value As Double
    Public dform As Integer
    Public note As String
    ''' <summary>
    ''' Defaults to the success header colour; none of the calls here change it.
    ''' </summary>
    Public headercolour As Color = colourandconnect.COLOUR_HEADER_SUCCESS

    Enum states As Byte
        negative = 1
        decimalpoint = 2
        exponent = 3
        negativeexp = 4
        blank = 5
        ' Modes passed as both minst and maxst: off = digits only, positive = point, value..limit(exclusive) = sign and point;
        ' scientificnotation and dd are widened by the entry form to negative..negativeexp and negative..decimalpoint.
        off = 0
        ''' <summary>
        ''' These members reuse existing values, so positive, limit and limitexclusive all equal 2
        ''' and value equals 1; comparisons cannot tell them apart.
        ''' </summary>
        positive = decimalpoint
        value = negative
        limit = decimalpoint
        limitexclusive = decimalpoint
        scientificnotation = 6
        dd = 7
    End Enum

    Enum actionresults As Byte
        quit = 0
        entered = 1
    End Enum

    ''' <summary>
    ''' The overloads below read action after this returns to decide whether value was accepted.
    ''' </summary>
    Function showdialog() As System.Windows.Forms.DialogResult
        Return frmOBDAREX_NumericalEntry.ShowDialog()
    End Function

    Function showdialog(ByVal _title As String, ByVal _caption As String, ByRef _value As Double, _
        ByVal _dform As Integer, ByVal _note As String, ByVal _minst As classnumin.states, _
        ByVal _maxst As classnumin.states) As DialogResult

        title = _title
        caption = _caption
        minst = _minst
        maxst = _maxst
        dform = _dform
        value = _value
        note = _note
        Dim result As DialogResult = showdialog()
        ' The ByRef argument changes only when action is entered, so on quit the caller keeps its
        ' original number.
        If action = classnumin.actionresults.entered Then _value = value
        Return result

    End Function

    ''' <summary>
    ''' Uses the fields already set on this instance, so title, caption, modes, value and note must
    ''' be assigned before the call.
    ''' </summary>
    Function showdialoglimitedrange(ByVal min As Double, ByVal max As Double, _
        Optional ByVal dontallowzero As Boolean = False) As DialogResult

        Dim savedvalue As Double
        Dim correction As Boolean
        Dim prevnote As String
        Dim limitnotealreadyset As Boolean

        ' Saved before clamping, so a refused zero falls back to the pre-dialog value, not the
        ' clamped one.
        savedvalue = value
        limitnotealreadyset = False
        prevnote = Me.note
        ' The initial value is clamped before showing, e.g. min 1, max 10 and value 15 open the
        ' dialog at 10.
        If value < min Then
            value = min
        ElseIf value > max Then
            value = max
        End If
        Do
            showdialoglimitedrange = showdialog()
            If action = classnumin.actionresults.entered Then
                correction = False
                ' An out-of-range entry is clamped and the dialog shown again with the clamped
                ' value; with dontallowzero, entering 0 restores savedvalue and also repeats.
                If value < min Then
                    value = min
                    correction = True
                ElseIf value > max Then
                    value = max
                    correction = True
                ElseIf value = 0 And dontallowzero Then
                    value = savedvalue
                    correction = True
                End If
                ' The hint is added only on the first correction, so repeated corrections do not
                ' append it again; it is written to globals.numin.note, which is this instance's
                ' note only when this instance is globals.numin.
                If correction And Not limitnotealreadyset Then
                    Dim sb As New System.Text.StringBuilder
                    ' Language string 298 receives min and max as its two format arguments.
                    sb.AppendFormat(globals.lang.dialogs(298), min.ToString, max.ToString)
                    If prevnote <> "" Then
                        globals.numin.note = prevnote & vbCrLf & sb.ToString
                    Else
                        globals.numin.note = sb.ToString
                    End If
                    limitnotealreadyset = True
                End If
            End If
        Loop While correction And action = classnumin.actionresults.entered

        ' Restores the caller's note so the range hint does not carry into later dialogs.
        Me.note = prevnote

    End Function

    ''' <summary>
    ''' Sets every field itself, then runs the same correction loop as the overload above.
    ''' </summary>
    Function showdialoglimitedrange(ByVal _title As String, ByVal _caption As String, _
    ByRef _value As Double, ByVal _dform As Integer, ByVal _note As String, _
    ByVal _minst As classnumin.states, ByVal _maxst As classnumin.states, _
    ByVal min As Double, ByVal max As Double, _
    Optional ByVal dontallowzero As Boolean = False) As DialogResult

        Dim savedvalue As Double
        Dim correction As Boolean
        Dim prevnote As String
        Dim limitnotealreadyset As Boolean

        ' Taken from _value, so a refused zero restores the value the caller passed in.
        savedvalue = _value
        limitnotealreadyset = False
        prevnote = _note
        title = _title
        caption = _caption
        minst = _minst
        maxst = _maxst
        dform = _dform
        value = _value
        note = _note

        If value < min Then
            value = min
        ElseIf value > max Then
            value = max
        End If
        Do
            showdialoglimitedrange = showdialog()
            If action = classnumin.actionresults.entered Then
                correction = False
                If value < min Then
                    value = min
                    correction = True
                ElseIf value > max Then
                    value = max
                    correction = True
                ElseIf value = 0 And dontallowzero Then
                    value = savedvalue
                    correction = True
                End If
                If correction And Not limitnotealreadyset Then
                    Dim sb As New System.Text.StringBuilder
                    sb.AppendFormat(globals.lang.dialogs(298), min.ToString, max.ToString)
                    ' Here the range hint comes first and the caller's note follows it, the
                    ' reverse of the other overload.
                    globals.numin.note = sb.ToString
                    If _note <> "" Then
                        globals.numin.note &= vbCrLf & _note
                    End If
                    limitnotealreadyset = True
                End If
            End If
        Loop While correction And action = classnumin.actionresults.entered

        ' Written back only on entered; a quit leaves the caller's variable as passed, even if it
        ' was outside the range.
        If action = classnumin.actionresults.entered Then _value = value
        note = prevnote

    End Function

End Class

#End Region

Public Class frmFTDI_Test

    Private Sub frmFTDI_Test_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim SernumBuffer(64) As Byte
        Dim numDevs As Int32
        Dim Status As D2XX_mod.FT_STATUS

        ' With FT_LIST_NUMBER_ONLY the D2XX call returns just the count in numDevs, so no buffer
        ' argument is needed.
        Status = FT_ListDevices(numDevs, Nothing, D2XX_mod.FT_LIST_NUMBER_ONLY)
        Label1.Text = "returns=" & Status.ToString & ", numDevs=" & numDevs

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        colourandconnect.ftdi.noofdevices("")
        ' Shows the count returned by colourandconnect.ftdi.noofdevices for comparison with the
        ' FT_ListDevices result.
        Label1.Text = "returns=" & colourandconnect.ftdi.noofdevices("").ToString

    End Sub
End Class
